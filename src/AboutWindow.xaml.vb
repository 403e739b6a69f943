Partial Public Class AboutWindow
    Inherits Window

    Public Sub New()
        InitializeComponent()
        ' Runs after InitializeComponent, because that call creates the VersionText element this
        ' line writes to.
        VersionText.Text = AppInfo.GetAppVersionString()
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
