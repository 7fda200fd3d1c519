' Loads an authenticated license from a .lic file under the user's local application data folder.
' While no valid license exists, it keeps showing the licensing library's evaluation dialog. The
' user's choice either continues a trial, cancels, or opens the install form; blnCancel and
' blnInstall record the last two choices for the caller, and Evaluate returns the dialog result.
' The file path, provider and current license are Shared, so every instance uses the same provider
' and license. A valid final license starts a background re-authentication.
Option Explicit
Imports Infralution.Licensing.Forms
Imports Microsoft.Win32
Public Class EvaluateLic

    ''' <summary>
    ''' Both flags are reset at the start of each Evaluate call and are set only by the matching
    ''' dialog choice.
    ''' </summary>
    Public blnCancel As Boolean
    Public blnInstall As Boolean

    ''' <summary>
    ''' The parameter XML is handed to the license provider exactly as written.
    ''' </summary>
    Private Const LICENSE_PARAMETERS As String = "<AuthenticatedLicenseParameters>  <EncryptedLicenseParameters>    <ProductName>Excel Multi-Find</ProductName>    <RSAKeyValue>      <Modulus>oV5Ie+I+vbXdD/XEkiEEe5VMBN3/B8D/a9iDhCmP+srHceh6aQB59AbzEcEdn3/u5oGguRCG9JejooRok2qRM/8hd/HHMFCJqpk32lztLUrir4YrOrAA3vczIEg141QwwgunxmgdiDVx+tjj1TQ/uOhIPQOzT+OHh0OC/4b8TJ0=</Modulus>      <Exponent>AQAB</Exponent>    </RSAKeyValue>    <DesignSignature>WRlNq3kDsRsgifGkEbZYYF3R3BGC6ptsBjbFt1igFCMYjtL1tyhy+6dL5wInNyxjDNKS5GmHRNS3HmgaQblOS91N26SE5dQDYYYxCQ5praUaQawxNqZvktocdtbNJnmdPOYsyFeLBe2ofciD8+grrLocnVY5W9b8rGEnVwbjhc0=</DesignSignature>    <RuntimeSignature>mdbLCYhbGg2pJzmUJenpKl11ZZzlG57rH+uYk6MTKQ7uADpMsakqf9HHmbw4PF1Acn38IVB8UN+k0sfnft5W78q5qYntuDYiusB84gFzshtd/wiNP4roWY0a2HBpRwd5vulQ4PX5Sblt298Hc7DcCK0WjtcHgIwM9xOBQtoLqho=</RuntimeSignature>    <KeyStrength>7</KeyStrength>    <ChecksumProductInfo>True</ChecksumProductInfo>  </EncryptedLicenseParameters>  <BlockTerminalServices>True</BlockTerminalServices>  <DisableExpiredLicenses>False</DisableExpiredLicenses>  <AuthenticationServerURL>http://valmetro.com.au/authenticate/authenticationService.asmx</AuthenticationServerURL>  <ServerRSAKeyValue>    <Modulus>s6kOa+QKULOGWydTBUMxf4WBpiuzlWmC/By7/gqF7/B98ss/co2TLghXFys2LhRU23N5T4ztkMpBJIiD0P8dcCu0ebUjU+dFwaG+yAh9H5EMgA23Xo2A2XugfLxYtJjvOBJ3LnPPSlQF1xr+7JHL0jSCGfliuA6KmlBR2Kxy9RE=</Modulus>    <Exponent>AQAB</Exponent>  </ServerRSAKeyValue></AuthenticatedLicenseParameters>"

    ''' <summary>
    ''' The license file path is per user, so each Windows account has its own license file.
    ''' </summary>
    Private Shared _licenseFile As String = _
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & _
        "\valmetro\valmetro_XLFind.lic"

    ' Provider for authenticated licenses
    Private Shared _licenseProvider As New AuthenticatedLicenseProvider(LICENSE_PARAMETERS, _
        _licenseFile)

    ' the license being used
    Private Shared _license As AuthenticatedLicense
    Public Function Evaluate()

        ' If a valid license already exists, the loop body never runs and this keeps its default
        ' value, which is what Evaluate then returns.
        Dim result As EvaluationDialogResult = Nothing

        blnCancel = False
        blnInstall = False

        Try

            _license = _licenseProvider.GetLicense()
            ' Or evaluates both sides, so the AndAlso guard is needed to avoid reading Status on
            ' Nothing; the loop repeats until the license is Valid or the user picks Evaluate or
            ' Cancel.
            While _license Is Nothing Or (_license IsNot Nothing AndAlso _license.Status <> AuthenticatedLicenseStatus.Valid)
                ' license not valid - do they want to evaluate?
                Dim monitor As New RegistryEvaluationMonitor("valmetro_XLFind_1")
                Dim evaluateForm As New EvaluationDialog()
                ' TopMost keeps the dialog above the Excel window that called it.
                evaluateForm.TopMost = True

                result = evaluateForm.ShowDialog(monitor)
                Select Case result

                    ' Choosing Evaluate leaves the loop with the license still missing or invalid.
                    Case EvaluationDialogResult.Evaluate
                        ' allow trial to continue
                        Exit While

                    Case EvaluationDialogResult.Cancel
                        blnCancel = True
                        Exit While

                    Case EvaluationDialogResult.Install
                        blnInstall = True
                        Dim licInstall As New AuthenticatedLicenseInstallForm()
                        ' The install form returns the resulting license; if it is still not
                        ' Valid, the loop runs again and the evaluation dialog reappears.
                        _license = licInstall.ShowDialog(_licenseProvider, _license)

                End Select

            End While

            ' Start a background re-authentication with the server
            ' if a valid license was found.
            If _licenseProvider.IsValid(_license) Then
                _licenseProvider.StartBackgroundReauthentication()
            End If


        Catch ex As Exception

            ' Errors are reported but not rethrown, so Evaluate still returns whatever result and
            ' flags were set before the failure.
            MsgBox("Error - Evaluation Class: " & ex.Message)


        End Try

        ' No return type is declared, so the dialog result is returned as Object.
        Evaluate = result

    End Function
End Class
