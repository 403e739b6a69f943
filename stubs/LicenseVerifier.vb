' Stand-in for the licence check. The real check verifies a licence signed with the maker's key,
' which is not part of this code and can't be had, so this stand-in refuses every licence.
Public NotInheritable Class LicenseVerifier
    ''' <summary>
    ''' Returns the licence that the text holds once it is verified, or Nothing when it is refused.
    ''' </summary>
    Public Shared Function Verify(licenseText As String) As License
        Return Nothing
    End Function
End Class
