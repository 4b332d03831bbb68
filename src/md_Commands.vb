' Exposes license operations to BricsCAD LISP as functions registered by LispFunction attributes,
' each reading positional values from the ResultBuffer and answering with a TypedValue of T, nil,
' text or void. Creating, checking and activating a license by ID each first require one argument
' to match LicenseKeys.AccessCode(), then build a License object with LicenseKeys.SecretKey().
' l+ActivateApps runs the license-file loader before activating apps. networkLicenseChanged keeps
' a shared message history so repeated status messages print once. Option Compare Text makes every
' = and <> string comparison here case-insensitive.
Option Compare Text

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Runtime

Public Class md_Commands

    'Network License checker
    Private Shared networkLicenceReferences As New List(Of String)


    ''' <summary>
    ''' Prints a message only when it differs from the previous one, so the sequence "A", "A", "B",
    ''' "A" prints A, B, A; because of Option Compare Text, "Lost" and "LOST" count as the same
    ''' message.
    ''' </summary>
    Public Shared Sub networkLicenseChanged(msg As String)
        If networkLicenceReferences Is Nothing OrElse networkLicenceReferences.Count = 0 OrElse networkLicenceReferences.Last <> msg Then
            ' Needs an active document; with none open, MdiActiveDocument is Nothing and this line
            ' throws.
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(msg & vbLf) 'New line every time a change happens
            networkLicenceReferences.Add(msg)
        End If
    End Sub

    Shared IDHandles As New Dictionary(Of String, Boolean)


    ''' <summary>
    ''' Optional first argument is a license file path; with none or an empty one, both loaders get
    ''' Nothing and the result is T.
    ''' </summary>
    <LispFunction("l+ActivateMYLicenseMY")>
    Public Shared Function lisp_Activate_MYLicenseMY(args As ResultBuffer) As Object

        Try
            Dim strFilename As String = ""

            If Not args Is Nothing Then
                Try
                    ' Only Teigha exceptions are caught here; an empty buffer makes the index
                    ' throw a System exception, which the outer handler turns into nil.
                    strFilename = args.AsArray()(0).Value
                Catch ex As Teigha.Runtime.Exception
                End Try
            End If

            'Didn't submitted a new MyLicense file
            If strFilename = "" Then
                LicenseKeys.LoadLicenseFile(Nothing)
                FENROTOR_World.License.Load_License_MY(Nothing)

                Return New TypedValue(LispDataType.T_atom)
            Else
                ' The License type loads the file first, but the returned T or nil depends only on
                ' LicenseKeys.LoadLicenseFile.
                FENROTOR_World.License.Load_License_MY_FromFile(strFilename)
                'Activate the exact license file MyLicense.MY
                If LicenseKeys.LoadLicenseFile(strFilename) Then
                    Return New TypedValue(LispDataType.T_atom)
                Else
                    Return New TypedValue(LispDataType.Nil)
                End If
            End If

        Catch ex As System.Exception
            Return New TypedValue(LispDataType.Nil)

        End Try


    End Function


    <LispFunction("l+ActivateApps")>
    Public Shared Function lisp_Activate_Apps(args As ResultBuffer) As Object

        ' Its result is not checked, so activation below proceeds even when the file load returned
        ' nil.
        lisp_Activate_MYLicenseMY(args)

        Dim noMessage As Boolean

        If Not noMessage Then
            ' Passes the main window handle as a 32-bit integer alongside the secret key.
            FENROTOR_World.License.ActivateApps(LicenseKeys.SecretKey(), Application.MainWindow.Handle.ToInt32, False)
        End If


        Return New TypedValue(LispDataType.Void)

    End Function

    ''' <summary>
    ''' Positional arguments: 0 product name, 1 iCode, 2 access code, 3 serial key or nil, 4
    ''' version, 5 trial mode, 6 trial limit, 7 to 9 messages, 10 computer-name flag, 11 purchased
    ''' trial, 12 no network license.
    ''' </summary>
    <LispFunction("l+CreateLicense")>
    Public Shared Function lisp_RegisterApp(args As ResultBuffer) As Object


        'Options for the License
        Dim License_Options As FENROTOR_World.LicenseOptions = New FENROTOR_World.LicenseOptions

        Dim ProductName As String
        Dim iCode As String
        Dim strAppPath As String
        Dim SerialKey As String


        Dim TrialMode As Integer
        Dim TrialLimit As Integer

        Dim AlternativeMessage1 As String
        Dim AlternativeMessage2 As String
        Dim AlternativeMessage3 As String

        Dim UseComputerNameAsID As Boolean = False
        Dim IsPurchasedTrial As Boolean
        Dim NoNetworkLicense As Boolean

        strAppPath = ""
        iCode = ""

        Try
            ProductName = args.AsArray()(0).Value
            iCode = args.AsArray()(1).Value
            strAppPath = args.AsArray()(2).Value


        Catch ex As System.Exception

        End Try

        ' A wrong or missing access code returns nil without writing anything to the editor.
        If strAppPath = LicenseKeys.AccessCode() Then

            SerialKey = ""

            Try
                ' A nil in position 3 leaves the serial key empty; the key is stored in AppPath
                ' below.
                If Not (args.AsArray()(3) = New TypedValue(LispDataType.Nil)) Then SerialKey = args.AsArray()(3).Value

            Catch ex As System.Exception

            End Try

            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            Dim ed As Editor = Nothing

            If Not doc Is Nothing Then ed = doc.Editor

            Dim strProductVersion As String = ""

            Try
                strProductVersion = args.AsArray()(4).Value
            Catch ex As System.Exception

            End Try

            ' An omitted or empty version falls back to the default version string.
            If strProductVersion = "" Then strProductVersion = LicenseStrings.DefaultProductVersion()

            AlternativeMessage1 = ""
            AlternativeMessage2 = ""
            AlternativeMessage3 = ""

            ' Reads stop at the first missing or unconvertible value, e.g. with 8 arguments the
            ' trial mode, trial limit and first message are set while the flags keep False.
            Try
                TrialMode = args.AsArray()(5).Value
                TrialLimit = args.AsArray()(6).Value
                AlternativeMessage1 = args.AsArray()(7).Value
                AlternativeMessage2 = args.AsArray()(8).Value
                AlternativeMessage3 = args.AsArray()(9).Value
                UseComputerNameAsID = args.AsArray()(10).Value
                IsPurchasedTrial = args.AsArray()(11).Value
                NoNetworkLicense = args.AsArray()(12).Value


            Catch ex As System.Exception

            End Try


            License_Options.ProductName = ProductName
            License_Options.iCode = iCode
            License_Options.AppPath = SerialKey
            License_Options.ProductVersion = New Version(strProductVersion)
            License_Options.TrialMode = TrialMode
            License_Options.AcadAppCOM = Application.AcadApplication

            License_Options.TrialLimit = TrialLimit

            If AlternativeMessage1 <> "" Then
                License_Options.AlternativeMessage1 = AlternativeMessage1
            Else
                AlternativeMessage1 = ""
            End If

            If AlternativeMessage2 <> "" Then
                License_Options.AlternativeMessage1 = AlternativeMessage2
            Else
                AlternativeMessage2 = ""
            End If

            If AlternativeMessage3 <> "" Then
                License_Options.AlternativeMessage1 = AlternativeMessage3
            Else
                AlternativeMessage3 = ""
            End If


            License_Options.UseComputerNameAsID = UseComputerNameAsID
            License_Options.IsPurchasedTrial = IsPurchasedTrial
            License_Options.NoNetworkLicense = NoNetworkLicense


            Try
                ' Success writes the license details only when an editor exists and returns T; any
                ' exception writes the error text with its message and returns nil.
                Dim LicenseObj As FENROTOR_World.License = FENROTOR_World.License.NewLicense(License_Options, LicenseKeys.SecretKey())
                If Not ed Is Nothing Then
                    ed.WriteMessage(My.Resources.str_LicenseDetails)
                    ed.WriteMessage(vbLf & "The License successfully created for: " & LicenseObj.Name & " " & LicenseObj.Version.ToString & " " & vbLf & LicenseKeys.AboutText())
                    ed.WriteMessage(My.Resources.str_LicenseTip)
                End If

                Return New TypedValue(LispDataType.T_atom)
            Catch ex As System.Exception
                If Not ed Is Nothing Then ed.WriteMessage(My.Resources.str_LicenseError & ex.Message)
                Return New TypedValue(LispDataType.Nil)


            End Try

        Else
            Return New TypedValue(LispDataType.Nil)
        End If

    End Function

    ''' <summary>
    ''' Arguments: 0 license ID, 1 access code, 2 optional no-message flag; a missing required
    ''' argument falls to the outer Catch and returns nil.
    ''' </summary>
    <LispFunction("l+CheckLicense")>
    Public Shared Function lisp_Licensed(args As ResultBuffer) As Object

        Try


            Dim License_ID As String = args.AsArray()(0).Value
            Dim strProductVersion As String = args.AsArray()(1).Value


            Dim NoMessage As Boolean = False

            Try
                NoMessage = args.AsArray()(2).Value
            Catch        'In this case, the argument is optional and missing
            End Try

            If strProductVersion <> LicenseKeys.AccessCode() Then Return New TypedValue(LispDataType.Nil)

            Dim LicenseObj As FENROTOR_World.License = FENROTOR_World.License.NewLicense(License_ID, LicenseKeys.SecretKey())


            ' The full license is tested first, so a licensed user gets the plain text without the
            ' trial prefix.
            If LicenseObj.Licensed(NoMessage, False, True) = LicenseKeys.LicensedResult() Then
                Return New TypedValue(LispDataType.Text, LicenseKeys.LicensedText())
            End If

            ' Only reached when the full check fails; a passing license-or-trial check returns the
            ' trial text followed by the licensed text.
            If LicenseObj.CheckLicenseOrTrial(True, 0, True) = LicenseKeys.LicensedResult() Then
                Return New TypedValue(LispDataType.Text, My.Resources.str_Trial + LicenseKeys.LicensedText())
            End If


            Return New TypedValue(LispDataType.Nil)

        Catch ex As System.Exception
            Return New TypedValue(LispDataType.Nil)


        End Try

    End Function
    ''' <summary>
    ''' Same access-code gate as the check; returns the licensed text when EnterActivationKey("", 0)
    ''' equals the secret key, otherwise nil.
    ''' </summary>
    <LispFunction("l+ActivateLicense")>
    Public Shared Function lisp_Activate(args As ResultBuffer) As Object
        Try
            Dim License_ID As String = args.AsArray()(0).Value
            Dim strProductVersion As String = args.AsArray()(1).Value

            If strProductVersion <> LicenseKeys.AccessCode() Then Return New TypedValue(LispDataType.Nil)

            Dim LicenseObj As FENROTOR_World.License = FENROTOR_World.License.NewLicense(License_ID, LicenseKeys.SecretKey())


            If LicenseObj.EnterActivationKey("", 0) = LicenseKeys.SecretKey() Then
                Return New TypedValue(LispDataType.Text, LicenseKeys.LicensedText())
            Else


                Return New TypedValue(LispDataType.Nil)
            End If
        Catch ex As System.Exception
            Return New TypedValue(LispDataType.Nil)


        End Try
    End Function

End Class
