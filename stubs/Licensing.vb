' Stand-in for the licensing library (Infralution.Licensing.Forms), which is commercial and served by
' no registry. It holds the members that EvaluateLic calls. The licence parameters stay opaque: they
' are encrypted and nothing here reads them. The authentication server can't be reached from here:
' its stand-in refuses every key and nothing goes over the network, so no licence is ever valid and
' the trial stays in force.
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32

Namespace Infralution.Licensing.Forms

    Public Enum AuthenticatedLicenseStatus
        Valid
        Unauthenticated
    End Enum

    Public Class AuthenticatedLicense
        Public Property Status As AuthenticatedLicenseStatus
    End Class

    Public Class AuthenticatedLicenseProvider
        Private ReadOnly _licenseFile As String
        Private _license As AuthenticatedLicense

        ''' <summary>The parameters are encrypted licence data; the stand-in keeps nothing of them.</summary>
        Public Sub New(ByVal parameters As String, ByVal licenseFile As String)
            _licenseFile = licenseFile
        End Sub

        ''' <summary>
        ''' Nothing while there is no licence file. A file's licence needs the server's word, which
        ''' the stand-in never gives, so it is not authenticated.
        ''' </summary>
        Public Function GetLicense() As AuthenticatedLicense
            _license = If(File.Exists(_licenseFile), New AuthenticatedLicense With {.Status = AuthenticatedLicenseStatus.Unauthenticated}, Nothing)
            Return _license
        End Function

        Public Function IsValid(ByVal license As AuthenticatedLicense) As Boolean
            Return license IsNot Nothing AndAlso license.Status = AuthenticatedLicenseStatus.Valid
        End Function

        ''' <summary>The server refuses again, so the licence checked is no longer authenticated.</summary>
        Public Sub StartBackgroundReauthentication()
            If _license IsNot Nothing AndAlso Authenticate(Nothing) Is Nothing Then _license.Status = AuthenticatedLicenseStatus.Unauthenticated
        End Sub

        ''' <summary>The authentication server's stand-in: it refuses every key, and writes no licence file.</summary>
        Friend Function Authenticate(ByVal key As String) As AuthenticatedLicense
            Return Nothing
        End Function
    End Class

    ''' <summary>Records the trial's first use under HKCU, by the monitor's id.</summary>
    Public Class RegistryEvaluationMonitor
        Public Const KeyPath As String = "Software\EvaluationMonitor\"
        Public ReadOnly FirstUseDate As Date

        Public Sub New(ByVal id As String)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(KeyPath & id)
                Dim firstUse As Object = key.GetValue("FirstUse")
                If firstUse Is Nothing Then
                    FirstUseDate = Date.Today
                    key.SetValue("FirstUse", FirstUseDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
                Else
                    FirstUseDate = Date.ParseExact(CStr(firstUse), "yyyy-MM-dd", CultureInfo.InvariantCulture)
                End If
            End Using
        End Sub

        Public ReadOnly Property DaysInUse As Integer
            Get
                Return (Date.Today - FirstUseDate).Days + 1
            End Get
        End Property
    End Class

    Public Enum EvaluationDialogResult
        Evaluate
        Install
        Cancel
    End Enum

    Public Class EvaluationDialog
        Inherits Form

        Public Const TrialDays As Integer = 30
        Private ReadOnly _message As New Label With {.Location = New Drawing.Point(12, 12), .AutoSize = True}
        Private ReadOnly _evaluate As New Button With {.Text = "Evaluate", .Location = New Drawing.Point(12, 60)}
        Private ReadOnly _install As New Button With {.Text = "Install", .Location = New Drawing.Point(100, 60)}
        Private ReadOnly _cancel As New Button With {.Text = "Cancel", .Location = New Drawing.Point(188, 60)}
        Private _result As EvaluationDialogResult = EvaluationDialogResult.Cancel

        Public Sub New()
            Text = "Evaluation"
            ClientSize = New Drawing.Size(280, 100)
            FormBorderStyle = FormBorderStyle.FixedDialog
            Controls.AddRange({_message, _evaluate, _install, _cancel})
            AddHandler _evaluate.Click, Sub() Answer(EvaluationDialogResult.Evaluate)
            AddHandler _install.Click, Sub() Answer(EvaluationDialogResult.Install)
            AddHandler _cancel.Click, Sub() Answer(EvaluationDialogResult.Cancel)
        End Sub

        ''' <summary>Evaluate is offered only within the trial period; closing the dialog cancels.</summary>
        Public Overloads Function ShowDialog(ByVal monitor As RegistryEvaluationMonitor) As EvaluationDialogResult
            Dim used As Integer = monitor.DaysInUse
            Dim inTrial As Boolean = used <= TrialDays
            _evaluate.Visible = inTrial
            _message.Text = If(inTrial, String.Format("Day {0} of your {1} day trial.", used, TrialDays),
                                        String.Format("Your {0} day trial has ended.", TrialDays))
            _result = EvaluationDialogResult.Cancel
            ShowDialog()
            Return _result
        End Function

        Private Sub Answer(ByVal result As EvaluationDialogResult)
            _result = result
            Close()
        End Sub
    End Class

    Public Class AuthenticatedLicenseInstallForm
        Inherits Form

        Private ReadOnly _key As New TextBox With {.Location = New Drawing.Point(12, 30), .Width = 256}
        Private ReadOnly _install As New Button With {.Text = "Install", .Location = New Drawing.Point(100, 60)}
        Private ReadOnly _cancel As New Button With {.Text = "Cancel", .Location = New Drawing.Point(188, 60)}
        Private _provider As AuthenticatedLicenseProvider
        Private _license As AuthenticatedLicense

        Public Sub New()
            Text = "Install Licence"
            ClientSize = New Drawing.Size(280, 100)
            FormBorderStyle = FormBorderStyle.FixedDialog
            Controls.AddRange({New Label With {.Text = "Licence key:", .Location = New Drawing.Point(12, 10), .AutoSize = True}, _key, _install, _cancel})
            AddHandler _install.Click, AddressOf Install
            AddHandler _cancel.Click, Sub() Close()
        End Sub

        ''' <summary>Gives the licence that the server authenticated, else the one handed in.</summary>
        Public Overloads Function ShowDialog(ByVal provider As AuthenticatedLicenseProvider, ByVal license As AuthenticatedLicense) As AuthenticatedLicense
            _provider = provider
            _license = license
            ShowDialog()
            Return _license
        End Function

        Private Sub Install(ByVal sender As Object, ByVal e As EventArgs)
            If _key.Text.Trim() = "" Then
                MessageBox.Show("Please enter a licence key.", Text)
                Return
            End If
            Dim authenticated As AuthenticatedLicense = _provider.Authenticate(_key.Text.Trim())
            If authenticated Is Nothing Then
                MessageBox.Show("The authentication server did not accept this licence key.", Text)
            Else
                _license = authenticated
            End If
            Close()
        End Sub
    End Class

End Namespace
