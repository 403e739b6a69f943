Public Module AppInfo
    ''' <summary>
    ''' The program's assembly version, for example "Version 1.0.0".
    ''' </summary>
    Public Function GetAppVersionString() As String
        Return "Version " & GetType(AppInfo).Assembly.GetName().Version.ToString(3)
    End Function
End Module
