' Provides shared helpers for the add-in: a licence purchase prompt, access to a Jet database
' file, and a timer that reports how long it has been running. GetInstallPath picks the folder,
' starting from a default under local application data and using the current user's "Installed"
' registry value when it can be read. GetConnectionString builds a Jet OLE DB string from that
' folder and stores the file path in strDbFile, which OpenConnection then reads. ExecuteSQL and
' ExecuteSQLReturn open and dispose a fresh connection for each command, while OpenReader runs on
' a connection the caller already holds.
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports System.IO
Imports Microsoft.Office.Interop.Excel
Imports System.Security.Cryptography
Imports System.Diagnostics


Module General
    Public lTimer As Long
    ''' <summary>
    ''' Full path of the database file; it is Nothing until GetConnectionString runs and is
    ''' overwritten on each call.
    ''' </summary>
    Private strDbFile As String

    ''' <summary>
    ''' Returns the Process started for the purchase page on Yes, and Nothing on No; after an
    ''' exception the result is never assigned, so Nothing is returned as well.
    ''' </summary>
    Public Function Lic_Message() As Object
        Try
            Dim response As Integer = 0
            Dim pProcess As Process = Nothing
            response = MsgBox("If you wish to continue using 'valmetro Excel Multi-Find'" & vbCrLf & "Then you will need to purchase a licence key" & vbCrLf & "Buy a Licence Key...", MsgBoxStyle.Question + MsgBoxStyle.YesNo)
            If response = vbYes Then
                pProcess = Process.Start("http://www.valmetro.example/buy.html")
            Else
                pProcess = Nothing
            End If
            Lic_Message = pProcess
        Catch ex As Exception
            MsgBox("Error Returning response on Exit " & ex.Message())
        End Try
    End Function

    'DATABASE FUNCTIONS
    Public Function OpenConnection() As OleDbConnection
        Try
            ' GetConnectionString also sets strDbFile, so it must run before the permission below is
            ' built from that path.
            Dim OleDbConn As OleDbConnection = New OleDbConnection(GetConnectionString)

            ' If this demand is denied it throws into the catch, so the connection is never opened
            ' and Nothing is returned.
            Dim permission As New System.Security.Permissions.FileIOPermission(System.Security.Permissions.FileIOPermissionAccess.Read _
                                                                               Or System.Security.Permissions.FileIOPermissionAccess.Write, strDbFile)
            permission.Demand()
            OleDbConn.Open()
            OpenConnection = OleDbConn
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("Database connection failed: " & ex.Message)
            OpenConnection = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The connection must already be open; on failure the error is shown and Nothing is returned,
    ''' so callers have to check before reading.
    ''' </summary>
    Public Function OpenReader(ByVal sqlText As String, ByVal linkToDB As OleDbConnection) As OleDbDataReader
        Try
            Dim oleDbComm As New OleDbCommand(sqlText, linkToDB)
            OpenReader = oleDbComm.ExecuteReader()
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("Database query failed: " & ex.Message)
            OpenReader = Nothing
        End Try
    End Function
    Public Sub ExecuteSQL(ByVal cmd As OleDbCommand)
        Try
            ' The Using block closes this per-call connection once the command returns or throws.
            Using conn = OpenConnection()
                cmd.Connection = conn
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' The caller reports the failure and stops, rather than going on as if the write was made.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Returns the first column of the first row; errors are not caught here and go straight to the
    ''' caller.
    ''' </summary>
    Public Function ExecuteSQLReturn(ByVal cmd As OleDbCommand) As Object
        Using conn = OpenConnection()
            cmd.Connection = conn
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function GetConnectionString() As String
        Dim builder As OleDbConnectionStringBuilder = New OleDbConnectionStringBuilder
        Try
            builder("Provider") = "Microsoft.Jet.OLEDB.4.0"
            ' The file name is appended with no separator, so the install path has to end with
            ' one, as the default path does.
            strDbFile = GetInstallPath() & "dbSearch.mdb"
            builder("Data Source") = strDbFile
            builder("Persist Security Info") = False
        Catch ex As Exception
            MsgBox("Error creating database connection string " & ex.Message)
        End Try

        ' If a step above failed, the string holds only the keys set before it.
        GetConnectionString = builder.ConnectionString

    End Function
    Public Function GetInstallPath() As String
        Dim regKey As Microsoft.Win32.RegistryKey
        regKey = Microsoft.Win32.Registry.CurrentUser
        GetInstallPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\valmetro Excel MultiFind\"
        regKey = regKey.OpenSubKey("Software\valmetro\valmetro Excel MultiFind")
        If Not (regKey Is Nothing) Then
            Try
                ' GetValue gives Nothing when the value is absent, so ToString throws, the catch
                ' shows the message and the default path is kept.
                GetInstallPath = regKey.GetValue("Installed").ToString()
            Catch ex As Exception
                MsgBox("Cannot read install file path: " & ex.ToString())
            End Try
            regKey.Close()
        Else
            MsgBox("Registry key does not exist")
        End If
    End Function


End Module

''' <summary>
''' Enabled is shadowed with Overloads, so the stopwatch only follows it when it is set through a
''' myTimer reference.
''' </summary>
Public Class myTimer
    Inherits System.Timers.Timer

    Public Event MyTimerElapsed(ByVal sender As Object, ByVal e As EventMyTimerElapsed)
    Private mDurationTimer As New Stopwatch

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overloads Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
            ' The stopwatch is never reset, so Duration adds up across enabled periods: running 5
            ' s, stopping, then running 3 s reports 8 s.
            If Value = True Then
                mDurationTimer.Start()
            Else
                mDurationTimer.Stop()
            End If
        End Set
    End Property

    Private Sub MyTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles MyBase.Elapsed
        ' Raised on the thread the base timer's Elapsed uses, which is a thread pool thread unless
        ' SynchronizingObject is set.
        RaiseEvent MyTimerElapsed(Me, New EventMyTimerElapsed(e.SignalTime, mDurationTimer.Elapsed))
    End Sub
End Class

Public Class EventMyTimerElapsed
    Inherits EventArgs

    Public SignalTime As DateTime
    Public Duration As TimeSpan

    Public Sub New(ByVal sTime As DateTime, ByVal dur As TimeSpan)
        SignalTime = sTime
        Duration = dur
    End Sub
End Class
