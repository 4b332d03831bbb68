Public Module LicenseStrings

    ' The plug-in assembly's own version, used when l+CreateLicense is given none.
    Public Function DefaultProductVersion() As String
        Return GetType(LicenseStrings).Assembly.GetName().Version.ToString()
    End Function

End Module
