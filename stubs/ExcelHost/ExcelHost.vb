' The start: a stand-in that plays the add-in's setup and Excel, neither of which can run here.
' Setup's part: the Installed value that General.GetInstallPath reads points at the add-in's folder,
' dbSearch.mdb is made there from dbSearch.sql when missing, and the add-in is registered through its
' ComRegisterFunction, as regasm would. Excel's part: opens the sheet from the CSV file named on the
' command line and shows it in a grid (values and fills, kept current; the grid's selection is the
' Selection; a click on a column header selects the whole column), loads every add-in registered
' under Excel's Addins key with LoadBehavior 3, hands it the application and shows its ribbon buttons.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports Microsoft.Win32
Imports Mono.Data.Sqlite
Imports Excel = Microsoft.Office.Interop.Excel

Public Class ExcelHost
    Inherits Form

    Public Const InstallKey As String = "Software\valmetro\valmetro Excel MultiFind"

    Public ReadOnly ExcelApp As New Excel._Application
    Public ReadOnly Addins As New List(Of ADXAddinModule)
    Private ReadOnly _grid As New DataGridView With {.Dock = DockStyle.Fill, .VirtualMode = True, .ReadOnly = True,
        .AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.ColumnHeaderSelect}
    Private ReadOnly _ribbon As New TabControl With {.Dock = DockStyle.Top, .Height = 90}
    Private _syncingSelection As Boolean

    <STAThread>
    Public Shared Sub Main(ByVal args() As String)
        Setup(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ExcelMultiFind.dll"))
        Application.Run(New ExcelHost(args(0)))
    End Sub

    ''' <summary>What the add-in's setup does: install folder, database and registration.</summary>
    Public Shared Sub Setup(ByVal addinPath As String)
        Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(addinPath)) & Path.DirectorySeparatorChar
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(InstallKey)
            key.SetValue("Installed", folder)
        End Using
        If Not File.Exists(folder & "dbSearch.mdb") Then
            Using conn As New SqliteConnection("Data Source=" & folder & "dbSearch.mdb"),
                  cmd As New SqliteCommand(File.ReadAllText(folder & "dbSearch.sql"), conn)
                conn.Open()
                cmd.ExecuteNonQuery()
            End Using
        End If
        For Each t As Type In Assembly.LoadFrom(addinPath).GetExportedTypes()
            For Each method As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                If method.IsDefined(GetType(ComRegisterFunctionAttribute), False) Then method.Invoke(Nothing, {t})
            Next
        Next
    End Sub

    Public Sub New(ByVal csvPath As String)
        Text = "Excel - " & Path.GetFileName(csvPath)
        ClientSize = New Drawing.Size(800, 500)
        Dim sheet As Excel.Worksheet = Excel.Worksheet.Open(ExcelApp, csvPath)
        Dim used As Excel.Range = sheet.UsedRange
        For column As Integer = 1 To used.Column + CInt(used.Columns.Count) + 2
            _grid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = sheet.Cells(1, column).Address.Split("$"c)(1),
                                                                   .SortMode = DataGridViewColumnSortMode.NotSortable})
        Next
        _grid.RowCount = used.Row + CInt(used.Rows.Count) + 10
        For Each row As DataGridViewRow In _grid.Rows
            row.HeaderCell.Value = CStr(row.Index + 1)
        Next
        AddHandler _grid.CellValueNeeded, Sub(s, e) e.Value = sheet.Cells(e.RowIndex + 1, e.ColumnIndex + 1).Value
        AddHandler _grid.CellFormatting, AddressOf ShowFill
        AddHandler _grid.SelectionChanged, AddressOf GridSelectionChanged
        AddHandler ExcelApp.SheetChange, Sub(sh, target) _grid.Invalidate()
        AddHandler ExcelApp.SheetSelectionChange, AddressOf ShowSelection
        Controls.Add(_grid)
        Controls.Add(_ribbon)
        LoadAddins()
    End Sub

    ''' <summary>Loads what Excel loads at start, through CreateObject(ProgId), and shows its ribbon.</summary>
    Private Sub LoadAddins()
        Using addinsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(ADXAddinModule.ExcelAddinsKey)
            If addinsKey Is Nothing Then Return
            For Each progId As String In addinsKey.GetSubKeyNames()
                If CInt(addinsKey.OpenSubKey(progId).GetValue("LoadBehavior", 0)) <> 3 Then Continue For
                Dim addin As ADXAddinModule = CType(CreateObject(progId), ADXAddinModule)
                addin.HostApplication = ExcelApp
                Addins.Add(addin)
                For Each tab As ADXRibbonTab In addin.GetContainer().Components.OfType(Of ADXRibbonTab)()
                    Dim page As New TabPage(If(tab.IdMso = "TabData", "Data", tab.Caption))
                    For Each group As ADXRibbonGroup In tab.Controls
                        Dim box As New GroupBox With {.Text = group.Caption, .Dock = DockStyle.Left, .Width = 140}
                        For Each ribbonButton As ADXRibbonButton In group.Controls
                            Dim button As New Button With {.Text = ribbonButton.Caption, .Dock = DockStyle.Top}
                            AddHandler button.Click, Sub() ribbonButton.PerformClick()
                            box.Controls.Add(button)
                        Next
                        page.Controls.Add(box)
                    Next
                    _ribbon.TabPages.Add(page)
                Next
            Next
        End Using
    End Sub

    Private Sub ShowFill(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
        Dim interior As Excel.Interior = ExcelApp.ActiveSheet.Cells(e.RowIndex + 1, e.ColumnIndex + 1).Interior
        If CInt(interior.ColorIndex) <> -4142 Then e.CellStyle.BackColor = Drawing.ColorTranslator.FromOle(CInt(interior.Color))
    End Sub

    ''' <summary>The grid's selection becomes Excel's: whole columns, or the block of the selected cells.</summary>
    Private Sub GridSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        If _syncingSelection OrElse _grid.SelectedCells.Count = 0 Then Return
        _syncingSelection = True
        Dim sheet As Excel.Worksheet = ExcelApp.ActiveSheet
        If _grid.SelectedColumns.Count > 0 Then
            Dim columns = _grid.SelectedColumns.Cast(Of DataGridViewColumn)().Select(Function(c) c.Index + 1)
            ExcelApp.Selection = sheet.Range(sheet.Cells(1, columns.Min()), sheet.Cells(Excel.Worksheet.RowCount, columns.Max()))
        Else
            Dim cells = _grid.SelectedCells.Cast(Of DataGridViewCell)()
            ExcelApp.Selection = sheet.Range(sheet.Cells(cells.Min(Function(c) c.RowIndex) + 1, cells.Min(Function(c) c.ColumnIndex) + 1),
                                             sheet.Cells(cells.Max(Function(c) c.RowIndex) + 1, cells.Max(Function(c) c.ColumnIndex) + 1))
        End If
        _syncingSelection = False
    End Sub

    ''' <summary>A selection made by code (Range.Select) shows in the grid.</summary>
    Private Sub ShowSelection(ByVal sh As Object, ByVal target As Excel.Range)
        If _syncingSelection OrElse target.Rows.Count > _grid.RowCount Then Return
        _syncingSelection = True
        _grid.ClearSelection()
        For Each cell As Excel.Range In target
            If cell.Row <= _grid.RowCount AndAlso cell.Column <= _grid.ColumnCount Then _grid.Rows(cell.Row - 1).Cells(cell.Column - 1).Selected = True
        Next
        _syncingSelection = False
    End Sub
End Class
