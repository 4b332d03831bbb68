' The product's keys, read from a licence file of Name=Value lines (see README.md). They are kept
' out of the code: a key that no loaded file gave throws instead of giving Nothing.
Public Module LicenseKeys

    Private keys As New Dictionary(Of String, String)

    ' Nothing means MyLicense.MY beside the plug-in's DLL. False when the file is not there.
    Public Function LoadLicenseFile(path As String) As Boolean
        If path Is Nothing Then path = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(LicenseKeys).Assembly.Location), "MyLicense.MY")
        If Not IO.File.Exists(path) Then Return False

        Dim loaded As New Dictionary(Of String, String)
        For Each line In IO.File.ReadAllLines(path)
            Dim equals = line.IndexOf("="c)
            If equals > 0 Then loaded(line.Substring(0, equals).Trim()) = line.Substring(equals + 1).Trim()
        Next
        keys = loaded
        Return True
    End Function

    Public Function SecretKey() As String
        Return keys("SecretKey")
    End Function

    Public Function AccessCode() As String
        Return keys("AccessCode")
    End Function

    Public Function LicensedResult() As String
        Return keys("LicensedResult")
    End Function

    Public Function LicensedText() As String
        Return keys("LicensedText")
    End Function

    Public Function AboutText() As String
        Return keys("AboutText")
    End Function

End Module
