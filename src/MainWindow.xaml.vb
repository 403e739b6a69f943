' Handles the main window's menu and button events for three file workflows: importing a ZIP of
' GEM classes into a grid, saving those classes as an Excel display definition, and loading a
' definition workbook to generate a display file. _gemImport carries the imported classes to the
' save handler. _displayDefinition and _definitionGemClasses carry a loaded workbook to the
' generate handler. Generation is enabled only after a successful load. Each file handler shows a
' dialog, sets a wait cursor, reports failures in a message box and restores the cursor in
' Finally.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits Window
    Private ReadOnly _vm As New MainViewModel()
    ''' <summary>
    ''' Is never Nothing, even before any ZIP is opened. It is replaced only when ReadZip returns,
    ''' so a failed import keeps the previous result.
    ''' </summary>
    Private _gemImport As New GemClassImportResult()
    ''' <summary>
    ''' Stays Nothing until a workbook loads successfully, which is why GenerateDisplay_Click checks
    ''' it first.
    ''' </summary>
    Private _displayDefinition As DisplayDefinition
    ''' <summary>
    ''' Comes from the same workbook as _displayDefinition, and both are assigned together so
    ''' generation always pairs matching data.
    ''' </summary>
    Private _definitionGemClasses As New List(Of GemClassDefinition)()

    Public Sub New()
        InitializeComponent()
        _vm.AppVersion = AppInfo.GetAppVersionString()
        _vm.Status = "Ready."
        ' Set after the initial property values so the first binding already sees the version and
        ' status.
        DataContext = _vm
    End Sub

    Private Sub License_Enter_Click(sender As Object, e As RoutedEventArgs)
        Dim app = TryCast(Application.Current, App)
        If app Is Nothing Then Return
        ' Status first holds the message returned by the dialog. When a license is present, the
        ' summary below overwrites it.
        _vm.Status = app.ReplaceLicenseViaDialog()
        If app.CurrentLicense IsNot Nothing Then
            _vm.Status = $"Licensed to {app.CurrentLicense.LicenseUser} - {app.CurrentLicense.Organisation}, expires {app.CurrentLicense.ExpiresUtc:dd-MMM-yyyy}."
        End If
        ' Raised once, after the final assignment, so the view shows only the last status text.
        _vm.Notify(NameOf(_vm.Status))
    End Sub

    Private Sub About_Click(sender As Object, e As RoutedEventArgs)
        Dim aboutWin As New AboutWindow() With {.Owner = Me}
        aboutWin.ShowDialog()
    End Sub

    Private Sub Exit_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub OpenGemClassesZip_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog() With {
            .Title = "Open DeltaV Live GEM Classes ZIP",
            .Filter = "ZIP files (*.zip)|*.zip",
            .CheckFileExists = True,
            .Multiselect = False
        }
        If dialog.ShowDialog(Me) <> True Then Exit Sub

        Mouse.OverrideCursor = Cursors.Wait
        Try
            ' Assigned before the grid and label are updated, so a throwing read leaves both
            ' showing the earlier import.
            _gemImport = GemClassReader.ReadZip(dialog.FileName)
            GemClassesDataGrid.ItemsSource = _gemImport.GemClasses
            LoadedFilesText.Text = Path.GetFileName(dialog.FileName) & " — " & _gemImport.GemClasses.Count.ToString() & " GEM Classes loaded."
            ' Warnings take precedence, so the "no supported files" notice appears only when there
            ' are no warnings and no classes.
            If _gemImport.Warnings.Count > 0 Then
                MessageBox.Show(Me, String.Join(Environment.NewLine, _gemImport.Warnings), "GEM Class Import Warnings", MessageBoxButton.OK, MessageBoxImage.Warning)
            ElseIf _gemImport.GemClasses.Count = 0 Then
                MessageBox.Show(Me, "The ZIP contains no supported GEM Class files.", "GEM Class Import", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "Unable to open the GEM Classes ZIP." & Environment.NewLine & ex.Message, "GEM Class Import", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    Private Sub SaveDefinitionAs_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New SaveFileDialog() With {
            .Title = "Save Display Definition Excel",
            .Filter = "Excel workbook (*.xlsx)|*.xlsx",
            .DefaultExt = ".xlsx",
            .AddExtension = True,
            .FileName = "DisplayDefinition.xlsx",
            .OverwritePrompt = True
        }
        If dialog.ShowDialog(Me) <> True Then Exit Sub

        Mouse.OverrideCursor = Cursors.Wait
        Try
            ' Writes the classes from the last successful import.
            DisplayDefinitionExporter.Save(dialog.FileName, _gemImport.GemClasses)
            MessageBox.Show(Me, "Display definition saved.", "DVLiveDisplays", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "Unable to save the display definition." & Environment.NewLine & ex.Message, "DVLiveDisplays", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    Private Sub LoadDefinition_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog() With {
            .Title = "Load Display Definition Excel",
            .Filter = "Excel workbook (*.xlsx)|*.xlsx",
            .CheckFileExists = True,
            .Multiselect = False
        }
        If dialog.ShowDialog(Me) <> True Then Exit Sub

        Mouse.OverrideCursor = Cursors.Wait
        Try
            ' The metadata is read first because Read needs it to resolve the workbook's GEM
            ' instances.
            Dim definitions = DisplayDefinitionReader.ReadGemMetadata(dialog.FileName)
            Dim definition = DisplayDefinitionReader.Read(dialog.FileName, definitions)
            ' Fields are assigned only after both reads succeed, so a failed load keeps any
            ' earlier definition and the generate controls stay enabled.
            _displayDefinition = definition
            _definitionGemClasses = definitions
            DisplayDevicesDataGrid.ItemsSource = definition.Devices
            LoadedDefinitionText.Text = Path.GetFileName(dialog.FileName) & " — " & definition.GeneralInfo("Display Name") & " — " & definition.Devices.Count.ToString() & " GEM instances."
            ' These are enabled here and never disabled again in this class.
            GenerateDisplayButton.IsEnabled = True
            GenerateDisplayMenuItem.IsEnabled = True
        Catch ex As Exception
            MessageBox.Show(Me, "Unable to load the display definition." & Environment.NewLine & ex.Message, "DVLiveDisplays", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    Private Sub GenerateDisplay_Click(sender As Object, e As RoutedEventArgs)
        If _displayDefinition Is Nothing Then Exit Sub

        ' The default file name comes from the display name with invalid file-name characters
        ' replaced. For example, "Tank A/B" becomes "Tank A_B".
        Dim defaultFileName = _displayDefinition.GeneralInfo("Display Name").Trim()
        For Each c In Path.GetInvalidFileNameChars()
            defaultFileName = defaultFileName.Replace(c, "_"c)
        Next

        Dim dialog As New SaveFileDialog() With {
            .Title = "Generate DeltaV Live Display",
            .Filter = "DeltaV Live Display (*.di.ahc)|*.di.ahc",
            .DefaultExt = ".di.ahc",
            .FileName = defaultFileName,
            .OverwritePrompt = True
        }

        If dialog.ShowDialog(Me) <> True Then Exit Sub

        Mouse.OverrideCursor = Cursors.Wait
        Try
            ' Uses the definition and metadata pair from the last successful load.
            DisplayXmlGenerator.Save(dialog.FileName, _displayDefinition, _definitionGemClasses)
            MessageBox.Show(Me, "Display XML generated.", "DVLiveDisplays", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "Unable to generate the Display XML." & Environment.NewLine & ex.Message, "DVLiveDisplays", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub
End Class
