Imports System.IO
Imports System.Reflection
Imports Excel_MultiFind
Imports Infralution.Licensing.Forms
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays a user at the start (stubs/ExcelHost): the add-in set up on a new database and a fresh
''' trial, the sample sheet open, and each dialog that comes up answered with the button queued for
''' it. A dialog that nothing was queued for is closed and fails the test, as does an answer left over.
''' </summary>
Public NotInheritable Class Session
    Implements IDisposable

    Public Shared ReadOnly Folder As String = Path.GetDirectoryName(GetType(Session).Assembly.Location) & Path.DirectorySeparatorChar
    Public ReadOnly Host As ExcelHost.ExcelHost
    ''' <summary>Each dialog answered: its message (or title) and its visible buttons.</summary>
    Public ReadOnly Dialogs As New List(Of String)
    Private ReadOnly _answers As New Queue(Of String())
    Private ReadOnly _unexpected As New List(Of String)
    Private ReadOnly _ticker As New Timer With {.Interval = 20}

    Public Sub New()
        File.Delete(Folder & "dbSearch.mdb")
        Registry.CurrentUser.DeleteSubKeyTree(RegistryEvaluationMonitor.KeyPath, False)
        ExcelHost.ExcelHost.Setup(Folder & "ExcelMultiFind.dll")
        Host = New ExcelHost.ExcelHost(Folder & "sample.csv")
        Host.Show()
        AddHandler _ticker.Tick, AddressOf AnswerDialog
        _ticker.Start()
    End Sub

    Public ReadOnly Property Sheet As Microsoft.Office.Interop.Excel.Worksheet
        Get
            Return Host.ExcelApp.ActiveSheet
        End Get
    End Property

    ''' <summary>Queues the answer to the next dialog: a button, after typing into its text box when given.</summary>
    Public Sub Answer(ByVal button As String, Optional ByVal typed As String = Nothing)
        _answers.Enqueue({button, typed})
    End Sub

    ''' <summary>Clicks the ribbon's button and gives the search window, if it is open.</summary>
    Public Function ClickRibbon() As frmFindAll
        All(Of Button)(Host).First(Function(b) b.Text = "Find and Color").PerformClick()
        Return Application.OpenForms.OfType(Of frmFindAll)().FirstOrDefault(Function(w) Not w.IsDisposed)
    End Function

    ''' <summary>The search window, opened with the trial's Evaluate.</summary>
    Public Function OpenWindow() As frmFindAll
        Answer("Evaluate")
        Return ClickRibbon()
    End Function

    ''' <summary>Selects a range as a user would in the grid, then clicks the window's button.</summary>
    Public Sub ClickWith(ByVal address As String, ByVal button As Button)
        Sheet.Range(address).Select()
        button.PerformClick()
    End Sub

    ''' <summary>A user's click on a list's item, or a mouse resting on a control ("OnMouseHover").</summary>
    Public Shared Sub Raise(ByVal control As Control, ByVal handler As String, Optional ByVal item As Object = Nothing)
        If item IsNot Nothing Then CType(control, ListBox).SelectedItem = item
        GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
    End Sub

    Public Shared Function Items(ByVal list As ListBox) As String()
        Return list.Items.Cast(Of Object)().Select(Function(i) CStr(i)).ToArray()
    End Function

    ''' <summary>A column of a query on the add-in's database, read through its own connection.</summary>
    Public Shared Function Column(ByVal sql As String, ByVal name As String) As String()
        Dim reader As System.Data.OleDb.OleDbDataReader = OpenReader(sql, OpenConnection())
        Dim values As New List(Of String)
        While reader.Read()
            values.Add(CStr(reader.Item(name)))
        End While
        Return values.ToArray()
    End Function

    ''' <summary>Every control of a type within a parent, at any depth.</summary>
    Public Shared Function All(Of T As Control)(ByVal parent As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each child As Control In parent.Controls
            If TypeOf child Is T Then found.Add(CType(child, T))
            found.AddRange(All(Of T)(child))
        Next
        Return found
    End Function

    Private Sub AnswerDialog(ByVal sender As Object, ByVal e As EventArgs)
        Dim dialog As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
        If dialog Is Nothing Then Return
        ' Mono's message box draws its text itself; other dialogs are known by their title.
        Dim message As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim buttons = All(Of Button)(dialog).Where(Function(b) b.Visible).Select(Function(b) b.Text.Replace("&", ""))
        Dim seen As String = If(message Is Nothing, dialog.Text, CStr(message.GetValue(dialog))) & " [" & String.Join(", ", buttons) & "]"
        Dialogs.Add(seen)
        If _answers.Count = 0 Then
            _unexpected.Add(seen)
            dialog.Close()
            Return
        End If
        Dim answer() As String = _answers.Dequeue()
        If answer(1) IsNot Nothing Then All(Of TextBox)(dialog).First().Text = answer(1)
        ' Clicked from the dialog's own message loop, so that this timer is free for a dialog that the click opens.
        dialog.BeginInvoke(New Action(AddressOf All(Of Button)(dialog).First(Function(b) b.Text.Replace("&", "") = answer(0)).PerformClick))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _ticker.Dispose()
        For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
            form.Dispose()
        Next
        Assert.Empty(_unexpected)
        Assert.Empty(_answers)
    End Sub
End Class
