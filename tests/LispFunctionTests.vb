' Calls md_Commands' LISP functions as the command line does, behind the licence checks, and reads
' what the editor wrote to standard output. One class: the console and the loaded keys are shared.
Public Class LispFunctionTests

    ''' <summary>
    ''' T and NilValue carry no Value, so Assert.Equal matches them only against results whose Value
    ''' is Nothing.
    ''' </summary>
    Private Shared ReadOnly T As New TypedValue(LispDataType.T_atom)
    Private Shared ReadOnly NilValue As New TypedValue(LispDataType.Nil)
    ''' <summary>
    ''' The access code is a fresh GUID for each run, so only the written licence file can supply
    ''' it.
    ''' </summary>
    Private Shared ReadOnly AccessCode As String = Guid.NewGuid().ToString()
    ''' <summary>
    ''' Shared initializers run in declaration order, so AccessCode is set before this line writes
    ''' it into the file; moving this field above it would write an empty code.
    ''' </summary>
    Private Shared ReadOnly LicenseFile As String = WriteLicenseFile("AccessCode=" & AccessCode, "SecretKey=" & Guid.NewGuid().ToString(),
        "LicensedResult=" & Guid.NewGuid().ToString(), "LicensedText=Licensed", "AboutText=About the test product")

    Private Shared Function WriteLicenseFile(ParamArray lines As String()) As String
        ' Each call gets its own new temp directory, so later files never overwrite this one. The
        ' file takes the name that LoadLicenseFile looks for by default.
        Dim path = IO.Path.Combine(IO.Directory.CreateTempSubdirectory().FullName, "MyLicense.MY")
        IO.File.WriteAllLines(path, lines)
        Return path
    End Function

    Private Shared Function Text(value As String) As TypedValue
        Return New TypedValue(LispDataType.Text, value)
    End Function

    ''' <summary>
    ''' With no arguments Nothing is passed instead of an empty buffer, as CommandLine does.
    ''' </summary>
    Private Shared Function Run(lispFunction As Func(Of ResultBuffer, Object), ParamArray args As TypedValue()) As Object
        Return lispFunction(If(args.Length = 0, Nothing, New ResultBuffer(args)))
    End Function

    ''' <summary>
    ''' Console.Out is put back in Finally, so a throwing action leaves later tests writing to the
    ''' real console.
    ''' </summary>
    Private Shared Function Written(action As Action) As String
        Dim output As New IO.StringWriter
        Dim original = Console.Out
        Console.SetOut(output)
        Try
            action()
        Finally
            Console.SetOut(original)
        End Try
        Return output.ToString()
    End Function

    <Fact>
    Public Sub ActivateMYLicenseMY_LoadsTheGivenFile()
        Assert.Equal(T, Run(AddressOf md_Commands.lisp_Activate_MYLicenseMY))
        ' The .missing suffix names a path in the fresh temp directory that was never written.
        Assert.Equal(NilValue, Run(AddressOf md_Commands.lisp_Activate_MYLicenseMY, Text(LicenseFile & ".missing")))
        Assert.Equal(T, Run(AddressOf md_Commands.lisp_Activate_MYLicenseMY, Text(LicenseFile)))
    End Sub

    <Fact>
    Public Sub ActivateApps_WithTheLicenseFile_GivesVoid()
        Assert.Equal(New TypedValue(LispDataType.Void), Run(AddressOf md_Commands.lisp_Activate_Apps, Text(LicenseFile)))
    End Sub

    <Fact>
    Public Sub CreateLicense_OnlyBehindTheAccessCode()
        ' The key dictionary is shared and one test below replaces it with a file lacking
        ' AccessCode, so each test that needs the keys reloads them first.
        LicenseKeys.LoadLicenseFile(LicenseFile)
        Dim result As Object = Nothing
        ' "Prod" and "2.1", the first and fifth arguments, are the values the expected success
        ' line shows.
        Dim output = Written(Sub() result = Run(AddressOf md_Commands.lisp_RegisterApp, Text("Prod"), Text("IC"), Text(AccessCode), NilValue, Text("2.1")))
        Assert.Equal(T, result)
        Assert.Contains(vbLf & "License details:", output)
        Assert.Contains("The License successfully created for: Prod 2.1", output)
        Assert.Contains("About the test product", output)
        Assert.Contains(vbLf & "Tip: ", output)

        output = Written(Sub() result = Run(AddressOf md_Commands.lisp_RegisterApp, Text("Prod"), Text("IC"), Text("wrong"), NilValue, Text("2.1")))
        Assert.Equal(NilValue, result)
        Assert.Equal("", output)

        ' A file without an access code must not open the gate to a call with no third argument.
        LicenseKeys.LoadLicenseFile(WriteLicenseFile("SecretKey=x"))
        ' Assert.Throws expects the KeyNotFoundException raised by LicenseKeys' dictionary indexer
        ' for a name the loaded file lacks.
        Assert.Throws(Of KeyNotFoundException)(Function() Run(AddressOf md_Commands.lisp_RegisterApp, Text("Prod"), Text("IC")))
    End Sub

    <Fact>
    Public Sub CheckLicense_IsRefused()
        LicenseKeys.LoadLicenseFile(LicenseFile)
        ' The FENROTOR_World stub throws on every licence check, so both the matching access code
        ' and a missing one are expected to give Nil.
        Assert.Equal(NilValue, Run(AddressOf md_Commands.lisp_Licensed, Text("ID"), Text(AccessCode)))
        Assert.Equal(NilValue, Run(AddressOf md_Commands.lisp_Licensed, Text("ID")))
    End Sub

    <Fact>
    Public Sub ActivateLicense_IsRefused()
        LicenseKeys.LoadLicenseFile(LicenseFile)
        Assert.Equal(NilValue, Run(AddressOf md_Commands.lisp_Activate, Text("ID"), Text(AccessCode)))
    End Sub

    <Fact>
    Public Sub NetworkLicenseChanged_PrintsEachNewNoticeOnce()
        Assert.Equal("msg" & vbLf, Written(Sub() md_Commands.networkLicenseChanged("msg")))
        ' The empty output on the repeat means no other test may send "msg" to this handler before
        ' this one.
        Assert.Equal("", Written(Sub() md_Commands.networkLicenseChanged("msg")))
    End Sub

End Class
