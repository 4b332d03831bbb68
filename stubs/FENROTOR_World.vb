' Stand-in for the FENROTOR_World licence library, which no registry serves: only the members that
' md_Commands calls. It refuses every licence check: Licensed, CheckLicenseOrTrial and
' EnterActivationKey throw and never return a value.

Namespace FENROTOR_World

    Public Class LicenseOptions
        Public Property ProductName As String
        Public Property iCode As String
        Public Property AppPath As String
        Public Property ProductVersion As Version
        Public Property TrialMode As Integer
        Public Property AcadAppCOM As Object
        Public Property TrialLimit As Integer
        Public Property AlternativeMessage1 As String
        Public Property UseComputerNameAsID As Boolean
        Public Property IsPurchasedTrial As Boolean
        Public Property NoNetworkLicense As Boolean
    End Class

    Public Class License
        Public Property Name As String
        Public Property Version As Version

        Public Shared Function NewLicense(options As LicenseOptions, secretKey As String) As License
            Return New License With {.Name = options.ProductName, .Version = options.ProductVersion}
        End Function

        Public Shared Function NewLicense(licenseID As String, secretKey As String) As License
            Return New License With {.Name = licenseID}
        End Function

        Public Shared Sub Load_License_MY_FromFile(path As String)
            IO.File.ReadAllBytes(path)
        End Sub

        Public Shared Sub Load_License_MY(path As String)
        End Sub

        Public Shared Sub ActivateApps(secretKey As String, windowHandle As Integer, showMessage As Boolean)
        End Sub

        Public Function Licensed(noMessage As Boolean, option2 As Boolean, option3 As Boolean) As String
            Throw Refused()
        End Function

        Public Function CheckLicenseOrTrial(option1 As Boolean, option2 As Integer, option3 As Boolean) As String
            Throw Refused()
        End Function

        Public Function EnterActivationKey(key As String, option2 As Integer) As String
            Throw Refused()
        End Function

        Private Shared Function Refused() As UnauthorizedAccessException
            Return New UnauthorizedAccessException("The licence is refused.")
        End Function
    End Class

End Namespace
