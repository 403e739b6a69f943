''' <summary>
''' Holds the user, organisation and UTC expiry of an accepted licence.
''' </summary>
Public Class License
    Public Property LicenseUser As String
    Public Property Organisation As String
    Public Property ExpiresUtc As Date
End Class
