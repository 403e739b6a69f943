Class App
    ''' <summary>
    ''' Nothing until a licence has been accepted.
    ''' </summary>
    Public Property CurrentLicense As License

    ''' <summary>
    ''' Asks for a licence file and hands its text to the licence check. A refused licence leaves
    ''' CurrentLicense as it was. The returned text is shown in the status bar.
    ''' </summary>
    Public Function ReplaceLicenseViaDialog() As String
        Dim dialog As New OpenFileDialog() With {
            .Title = "Enter License",
            .Filter = "License files (*.lic)|*.lic",
            .CheckFileExists = True,
            .Multiselect = False
        }
        If dialog.ShowDialog(MainWindow) <> True Then Return "License entry cancelled. The license is unchanged."

        Try
            Dim accepted = LicenseVerifier.Verify(File.ReadAllText(dialog.FileName))
            If accepted Is Nothing Then Return "The license was refused. The license is unchanged."
            CurrentLicense = accepted
            Return "License accepted."
        Catch ex As IOException
            Return "Unable to read the license file. " & ex.Message
        End Try
    End Function
End Class
