' Drives a Windows Forms search tool inside Excel. The user collects search terms from selected
' cells into lstItems, finds the cells whose values match those terms, and then colors those cells
' or restores their fill. Shared state lives in an OLE DB database reached through OpenConnection,
' OpenReader and ExecuteSQL. tblItems is refilled with the terms on each Add. tblData holds one
' row per scanned cell with its value, address and original fill, and tblAddress records the sheet
' and range of the scan. cmdFind_Click fills tblData and reads matches from one of four saved
' queries chosen by btnCase and btnMatch; cmdColor_Click, cmdUndo_Click and lstItems_Click read
' that data back and expect the stored sheet to be the active sheet.
#Region " Imports "

Imports AddinExpress.MSO
Imports Excel = Microsoft.Office.Interop.Excel

#End Region

Public Class frmFindAll

#Region "Private member declarations"

    ''' <summary>
    ''' A single ToolTip is shared by all six MouseHover handlers at the end of the form.
    ''' </summary>
    Private toolTip1 As New System.Windows.Forms.ToolTip

#End Region

#Region "Methods"

#Region "Add Items"
    ''' <summary>
    ''' Collects the trimmed values of the visible selected cells and drops duplicates under the
    ''' current case option. It then merges the terms into lstItems and rewrites tblItems from
    ''' scratch, so the table holds the same terms as the list.
    ''' </summary>
    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click

        Try

            Dim oCmd As System.Data.OleDb.OleDbCommand = Nothing
            Dim Conn As System.Data.OleDb.OleDbConnection = Nothing
            Dim sSQL As String

            'Clear existing items in database from previous searches
            'Open connection and delete item fromt items table
            Conn = OpenConnection()
            ' Without a connection the selection is never read, and the list stays unchanged.
            If Conn Is Nothing Then Return

            ' tblItems is emptied first because both branches below insert the full set of terms,
            ' not only the new ones.
            sSQL = "Delete * FROM tblItems "
            oCmd = New System.Data.OleDb.OleDbCommand(sSQL, Conn)
            ExecuteSQL(oCmd)
            Conn.Close()

            'Get selected range from excel:
            '--------------------------------
            sSQL = "INSERT INTO tblItems (txtItems) VALUES (@Item)"

            Dim Addin As AddinModule = AddinModule.CurrentInstance
            ' SpecialCells limits the scan to visible cells, so rows hidden by a filter add no
            ' terms. If the selection is not a cell range, CType throws and the Catch shows the
            ' message.
            Dim myRange As Excel.Range = CType(Addin.ExcelApp.Selection, Excel.Range).SpecialCells(Excel.XlCellType.xlCellTypeVisible)

            Dim sMyCell As Object = Nothing
            Dim ListA As New System.Collections.Generic.List(Of String)
            Dim Mycell As Excel.Range
            Dim sTemp As String

            For Each sMyCell In myRange
                Mycell = CType(sMyCell, Excel.Range)
                sTemp = Trim(CStr(Mycell.Value))
                ' Empty cells and empty strings are skipped; a cell holding 0 is kept.
                If CStr(Mycell.Value) <> "" Then ListA.Add(sTemp)   'Load any string
            Next

            ' btnCase is either checked or not, so one branch always assigns ListB. Example: cells
            ' 'Apple', 'apple' and 'Pear' give two terms with case off and three with case on.
            Dim ListB As List(Of String) = Nothing
            'Get rid of any duplicates
            If btnCase.Checked = True Then
                'case sensitive
                ListB = ListA.Distinct().ToList()
            ElseIf btnCase.Checked = False Then
                'not case sensitive
                ListB = ListA.Distinct(StringComparer.CurrentCultureIgnoreCase).ToList()
            End If

            'If list is empty fill it with x selected from list:
            If lstItems.Items.Count = 0 Then

                ' With an empty list, each distinct term goes to both the listbox and tblItems in
                ' the same order.
                For Each Item As String In ListB
                    lstItems.Items.Add(Item)

                    'Add Item to tblItems   
                    oCmd = New System.Data.OleDb.OleDbCommand(sSQL)
                    'Parameterised Queries with OleDbParameter Instances
                    oCmd.Parameters.AddWithValue("@Item", Item)
                    ExecuteSQL(oCmd)
                Next

            'if list is not empty..check for new items and add them:
            ElseIf lstItems.Items.Count > 0 Then

                ' With a non-empty list, the new terms are appended and RemoveDuplicates rebuilds
                ' the listbox after each one. A term already listed under the current case rule
                ' therefore collapses into one entry. Example with case off: a list holding
                ' 'Apple', plus a selection of 'apple' and 'Pear', ends with two entries.
                For Each Item As String In ListB
                    lstItems.Items.Add(Item)
                    RemoveDuplicates()
                Next
                'get total items in list
                For z As Integer = 0 To lstItems.Items.Count - 1
                    ' tblItems was emptied above, so every listbox entry, old and new, is inserted
                    ' again here.
                    oCmd = New System.Data.OleDb.OleDbCommand(sSQL)
                    'Parameterised Queries with OleDbParameter Instances
                    oCmd.Parameters.AddWithValue("@Item", CStr(lstItems.Items(z)))
                    ExecuteSQL(oCmd)
                Next

            End If

        Catch ex As Exception
            ' Any failure ends here with only the message shown, and tblItems may already have
            ' been emptied by then.
            MsgBox(ex.Message)
        End Try

    End Sub

#End Region

#Region " Remove duplicates "

    ''' <summary>
    ''' Rebuilds lstItems with duplicates removed under the btnCase rule, then selects the first
    ''' entry. Clearing the listbox drops any earlier selection, which is why index 0 is set again.
    ''' </summary>
    Private Sub RemoveDuplicates()

        Try
            Dim tmpList As New List(Of String)

            'Add all items in listbox to a new list:
            For i As Integer = 0 To lstItems.Items.Count - 1
                tmpList.Add(CStr(lstItems.Items(i)))
            Next

            ' As in cmdAdd_Click, the two btnCase branches cover both states, so sList is always
            ' assigned.
            Dim sList As List(Of String) = Nothing
            'Get rid of any duplicates
            If btnCase.Checked = True Then
                'case sensitive
                sList = tmpList.Distinct().ToList()
            ElseIf btnCase.Checked = False Then
                'not case sensitive
                sList = tmpList.Distinct(StringComparer.CurrentCultureIgnoreCase).ToList()
            End If

            'Clear listbox:
            lstItems.Items.Clear()

            'Create a new listbox without duplicate items:
            For Each Item As String In sList
                lstItems.Items.Add(Item)
            Next

            'Select first item in listbox , default action 
            With Me.lstItems
                ' SelectedIndex is set only when an entry exists, because index 0 is out of range
                ' on an empty list.
                If .Items.Count > 0 Then
                    .SelectedIndex = 0
                End If
            End With

        Catch ex As Exception
            ' A failure here leaves the listbox as far as it got: possibly cleared, possibly
            ' partly refilled.
            MsgBox("Error Removing Duplicates " & ex.Message)
        End Try

    End Sub

#End Region

#Region " OnLoad "

    'Moves Form to top right of screen
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)

        ' The screen is picked from the form's current location. The form is then placed 20 pixels
        ' inside the working area's right edge and 180 pixels below its top. For a working area
        ' whose right edge is 1920 and a form width of 300, the left edge lands at 1600.
        Dim oScreen As Screen = Screen.FromPoint(Me.Location)
        Me.Location = New Point(oScreen.WorkingArea.Right - (Me.Width + 20), oScreen.WorkingArea.Top + 180)
        ' Base OnLoad raises the Load event, so frmFindAll_Load runs after the form has been
        ' moved.
        MyBase.OnLoad(e)

    End Sub

#End Region

#Region " Form Load "

    ''' <summary>
    ''' Runs the evaluation check first. When blnCancel is set, the form shows the licence message
    ''' and closes. Otherwise the case option starts unchecked and, unless blnInstall is set, the
    ''' progress bar starts hidden.
    ''' </summary>
    Private Sub frmFindAll_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            'Check Evaluation Period if any
            Dim Eval As New EvaluateLic
            Eval.Evaluate()

            If Eval.blnCancel Then
                Lic_Message()
                Me.Close()
                Exit Sub
            End If

            If Eval.blnInstall Then
                btnCase.Checked = False
                Exit Sub
            Else
                btnCase.Checked = False
                ProgressBar1.Visible = False
            End If

        Catch ex As Exception
            MsgBox("Error loading..." & ex.Message)
        End Try

    End Sub

#End Region

#Region " Clear list "

    ''' <summary>
    ''' Only the two listboxes are cleared. The rows in tblItems, tblData and tblAddress stay until
    ''' the next Add or a new-range search.
    ''' </summary>
    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click
        lstItems.Items.Clear()
        lstFound.Items.Clear()
    End Sub

#End Region

#Region " Find Items "

    ''' <summary>
    ''' Scans the visible cells of the selection into tblData; when a single cell is selected it
    ''' scans the sheet's used range instead. It then lists the addresses returned by the saved
    ''' query that matches the case and fuzzy options. A later search can reuse the stored cell data
    ''' instead of scanning again.
    ''' </summary>
    Private Sub cmdFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFind.Click

        Dim oCmd As System.Data.OleDb.OleDbCommand = Nothing
        Dim oConn As System.Data.OleDb.OleDbConnection = Nothing
        Dim oReader As System.Data.OleDb.OleDbDataReader = Nothing
        Dim sSQL As String
        Dim sAddress As String
        Dim oCell As Excel.Range = Nothing
        ' lCount counts the cells stored so far and iCount counts progress checkpoints. Together
        ' with lTimer they drive the progress bar and the long-search prompt.
        Dim lCount As Long = 0
        Dim iCount As Integer = 1
        Dim blnFuzzy As Boolean = False

        Try

            Dim Addin As AddinModule = AddinModule.CurrentInstance
            Dim oRng As Excel.Range = CType(Addin.ExcelApp.Selection, Excel.Range).SpecialCells(Excel.XlCellType.xlCellTypeVisible)

            Dim sMyCell As Object
            Dim sKey As String
            Dim lTotal As Long
            Dim sSheet As String
            Dim sRange As String
            Dim dblPercent As Double
            Dim iReply As Integer

            If oRng.Cells.Count > 1 Then

                'check if user selected full columns by mistake..
                If oRng.Rows.Count > 1000000 And oRng.Columns.Count > 1 Then
                    Select Case MsgBox("Multiple column selection is not recommended" & vbCrLf & _
                        "Try using 'Ctl + Shift + Down Arrow' keys to select, it's much faster" & vbCrLf & _
                        "Do you want to continue with the current selection...", vbQuestion + vbYesNo)
                        Case vbNo
                            Exit Sub
                    End Select
                ElseIf oRng.Rows.Count > 1000000 And oRng.Columns.Count = 1 Then
                    'User probably wants to select the whole column
                    Dim currCol As Long = oRng.Column
                    With Addin.ExcelApp
                        ' Rebuilds the range from row 1 down to the last non-empty cell, found by
                        ' End(xlUp) from row 1048576 of the same column. Only visible cells are
                        ' kept, so the blank cells below the data are not scanned.
                        oRng = .Range(.Cells(1, currCol), .Cells(1048576, currCol).End(Excel.XlDirection.xlUp)).SpecialCells(Excel.XlCellType.xlCellTypeVisible)
                    End With

                End If
            ElseIf oRng.Cells.Count = 1 Then
                'Make sure user hasn't selected single empty cell
                Dim ActSheet As Excel.Worksheet = Addin.ExcelApp.ActiveSheet
                ' A single selected cell widens the search to the visible part of the active
                ' sheet's used range.
                oRng = ActSheet.UsedRange.SpecialCells(Excel.XlCellType.xlCellTypeVisible)
            End If

            sMyCell = Nothing
            'Exit sub if list is empty
            If lstItems.Items.Count = 0 Then Exit Sub

            'Start timer for long searches....
            Dim myCTimer As New myTimer
            ' The timer raises MyTimerElapsed once per 1000 ms interval. That handler bumps
            ' lTimer, which the scan loop reads to pace the progress bar.
            With myCTimer
                .Interval = 1000
                .Enabled = True
                AddHandler myCTimer.MyTimerElapsed, New myTimer.MyTimerElapsedEventHandler(AddressOf MyTimerElapsed)
            End With

            ' lTimer is reset for each search, so the checkpoints below count from the start of
            ' this search.
            lTimer = 0

            Try

                Dim ActSheet As Excel.Worksheet = Addin.ExcelApp.ActiveSheet
                Dim oShtName As String = ""
                Dim oRange As String = ""
                sRange = oRng.Address
                sSheet = ActSheet.Name

                'Clear found items ....
                lstFound.Items.Clear()

                ' The loop keeps the last row read. A non-empty oShtName therefore means an
                ' earlier search stored its sheet and range.
                sSQL = "SELECT txtSheet, txtRange FROM tblAddress "

                oConn = OpenConnection()
                If oConn Is Nothing Then Exit Sub
                oReader = OpenReader(sSQL, oConn)

                While oReader.Read()

                    oShtName = CStr(oReader.Item("txtSheet"))
                    oRange = CStr(oReader.Item("txtRange"))

                End While
                oReader.Close()
                oConn.Close()

                Dim blnLoad As Boolean = True

                ' No is the default button. Yes is the only answer that reaches Case Else, and it
                ' clears the old data and stores the new range before scanning again.
                If oShtName <> "" Then
                    'Check user wants to reload data for a new range:
                    'Pass Selcted range to tblAddress table only once per run:

                    Select Case MsgBox("Search New Range ..." & vbCrLf & _
                    "Selecting [No] will reload 'Cell Address' list ", vbQuestion + vbYesNoCancel + vbDefaultButton2)
                        Case vbNo
                            'Keep the stored data, only reload the 'Cell Address' list
                            blnLoad = False

                        Case vbCancel
                            'exit sub
                            Exit Sub

                        Case Else
                            'Clear tblData, clear Cell Address listbox
                            ClearDB()
                            'Insert New range address:
                            InsertAddress(sSheet, sRange)

                    End Select

                ElseIf oShtName = "" Then
                    ' On the first search the range is stored without calling ClearDB first.
                    InsertAddress(sSheet, sRange)
                End If

                If blnLoad Then

                    'Loop Through selection:---------
                    lTotal = oRng.Cells.Count
                    ProgressBar1.Visible = True
                    ProgressBar1.Value = 5

                    ' Each visible cell becomes one tblData row holding its trimmed value, its
                    ' address, and its current ColorIndex and Color. cmdUndo_Click later writes
                    ' those fill values back.
                    For Each sMyCell In oRng
                        lCount = lCount + 1
                        oCell = CType(sMyCell, Excel.Range)
                        sKey = Trim(CStr(oCell.Value))

                        sSQL = "INSERT INTO tblData (txtItem, txtAddress, lngColorIndex,lngColorOriginal) VALUES (@Item,@Address,@Index,@Color)"
                        'Add Info to tblData : sKEY, Cell Address and Intereior Index: 
                        oCmd = New System.Data.OleDb.OleDbCommand(sSQL)
                        'Parameterised Queries with OleDbParameter Instances
                        oCmd.Parameters.AddWithValue("@Item", sKey)
                        oCmd.Parameters.AddWithValue("@Address", oCell.Address)
                        oCmd.Parameters.AddWithValue("@Index", oCell.Interior.ColorIndex)
                        oCmd.Parameters.AddWithValue("@Color", oCell.Interior.Color)
                        ExecuteSQL(oCmd)


                        'increase Progress bar:
                        If lTimer = iCount * 5 Then
                            ' Checkpoints fall when lTimer reaches 5, 10, 15 and so on. At each
                            ' one the bar shows the share of cells done; for example, 250 of 1000
                            ' cells gives 25.
                            dblPercent = Math.Round((lCount / lTotal) * 100, 0)
                            ProgressBar1.Value = CInt(dblPercent)
                            ProgressBar1.Update()
                            'get user to confirm long searches:
                            If iCount = 60 Then
                                ' The 60th checkpoint, near 300 timer ticks, asks once whether to
                                ' continue. No stops the scan but keeps the rows already stored,
                                ' and the query below still runs.
                                iReply = MsgBox("Continue with search...", vbQuestion + vbYesNo)
                                If iReply = vbNo Then
                                    Exit For
                                End If
                            End If
                            iCount = iCount + 1
                        End If
                    Next
                    ' The bar is forced to 100 and hidden whether the loop finished or was
                    ' stopped.
                    If ProgressBar1.Value <> 100 Then ProgressBar1.Value = 100
                    ProgressBar1.Visible = False

                End If

                'Add found items to a list box
                'Open Database---------------------------------------
                'Get Case/Fuzzy settings before searching....
                oConn = OpenConnection()
                If oConn Is Nothing Then Exit Sub
                ' Exactly one branch matches each combination of the two checkboxes. Only the
                ' both-checked branch reads the extra columns and sets blnFuzzy.
                If btnCase.Checked = False And btnMatch.Checked = False Then
                    'Both options unchecked...Regular Search
                    sSQL = "SELECT txtAddress FROM qryFound" 'default
                    oReader = OpenReader(sSQL, oConn)
                ElseIf btnCase.Checked = True And btnMatch.Checked = False Then
                    'Case sensitive checked
                    sSQL = "SELECT txtAddress FROM qryFound_CS"
                    oReader = OpenReader(sSQL, oConn)
                ElseIf btnCase.Checked = False And btnMatch.Checked = True Then
                    'Fuzzy search checked
                    sSQL = "SELECT txtAddress FROM qryFound_Fuzzy"
                    oReader = OpenReader(sSQL, oConn)
                ElseIf btnCase.Checked = True And btnMatch.Checked = True Then
                    'Both checked
                    sSQL = "SELECT txtAddress, txtItems, STRNG FROM qryFound_Fuzzy_CS WHERE ((StrComp([txtItems],[STRNG],0)= 0 ))"
                    blnFuzzy = True
                    oReader = OpenReader(sSQL, oConn)
                End If

                While oReader.Read()
                    If blnFuzzy Then
                        Dim sSearchItem As String = CStr(oReader.Item("txtItems"))
                        Dim sFound As String = CStr(oReader.Item("STRNG"))
                        ' For the both-checked query, a row is kept when the found string occurs
                        ' inside the search term, ignoring case. For txtItems 'Apple pie' and
                        ' STRNG 'apple', InStr returns 1 and the address is listed.
                        If InStr(sSearchItem, sFound, CompareMethod.Text) > 0 Then
                            sAddress = CStr(oReader.Item("txtAddress"))
                            lstFound.Items.Add(sAddress)
                        End If
                    ElseIf Not blnFuzzy Then
                        sAddress = CStr(oReader.Item("txtAddress"))
                        lstFound.Items.Add(sAddress)
                    End If
                End While
                oReader.Close()
                oConn.Close()

            Catch ex As OleDb.OleDbException

                ' Only OLE DB errors are reported here. Other exceptions pass through Finally to
                ' the outer Catch.
                MsgBox("Error adding records: " & ex.Message)

            Finally
                ' The timer stops however the search ends, also on Cancel and on errors.
                myCTimer.Enabled = False
            End Try

            'Alert user if no record are found....
            If lstFound.Items.Count = 0 Then
                ' This is also reached after an OleDbException, so the user may see both messages.
                MsgBox("No records found... Make sure range is Selected or use 'Search Sheet'", MsgBoxStyle.Exclamation)
            End If

        Catch ex As Exception
            MsgBox("Error Finding matching items: " & ex.Message)
        End Try

    End Sub

#End Region

#Region " Clear dbase "

    'Clear database values from the tblData and tblAddress query tables:
    Private Sub Cleardb()

        ' Empties tblData and then tblAddress, each over its own connection, so the next scan and
        ' the stored range start fresh. The Close calls are guarded because callers elsewhere
        ' treat a Nothing connection as possible.
        Try

            Dim oCmd As System.Data.OleDb.OleDbCommand = Nothing
            Dim Conn As System.Data.OleDb.OleDbConnection = Nothing

            'Open connection and delete previous results from tblData
            Conn = OpenConnection()
            Dim sSQL As String = "Delete * FROM tblData "
            oCmd = New System.Data.OleDb.OleDbCommand(sSQL, Conn)
            ExecuteSQL(oCmd)
            If Not Conn Is Nothing Then Conn.Close()

            'Open connection and delete previous results from tblAddress
            Conn = OpenConnection()
            sSQL = "Delete * FROM tblAddress "
            oCmd = New System.Data.OleDb.OleDbCommand(sSQL, Conn)
            ExecuteSQL(oCmd)
            If Not Conn Is Nothing Then Conn.Close()

        Catch ex As Exception
            MsgBox("Error clearing old data: " & ex.Message)
        End Try

    End Sub

#End Region

#Region " Update Address "

    ''' <summary>
    ''' Stores the sheet name and range address of the scan as a tblAddress row. cmdFind_Click,
    ''' cmdColor_Click and cmdUndo_Click read that row back to learn which sheet the last scan came
    ''' from.
    ''' </summary>
    Private Sub InsertAddress(ByVal sSheet As String, ByVal sRng As String)

        Try

            'Add Info to tblAddress : sheet and Range: 
            Dim oCmd As System.Data.OleDb.OleDbCommand = Nothing
            Dim Conn As System.Data.OleDb.OleDbConnection = Nothing

            Dim sSQL As String = "INSERT INTO tblAddress (txtSheet, txtRange) VALUES (@Sheet,@Range)"
            oCmd = New System.Data.OleDb.OleDbCommand(sSQL, Conn)
            oCmd.Parameters.AddWithValue("@Sheet", sSheet)
            oCmd.Parameters.AddWithValue("@Range", sRng)
            ExecuteSQL(oCmd)

        Catch ex As Exception
            MsgBox("Error updating sheet ranges: " & ex.Message)
        End Try


    End Sub

#End Region

#Region " Timer "

    ''' <summary>
    ''' Within this form, lTimer is reset and read only by cmdFind_Click.
    ''' </summary>
    Private Sub MyTimerElapsed(ByVal sender As Object, ByVal e As EventMyTimerElapsed)
        lTimer = lTimer + 1
    End Sub

#End Region

#Region " Color selected "

    ''' <summary>
    ''' Paints every address in lstFound with the color picked in ColorDialog1, then records the
    ''' applied color in tblData.lngColorNew.
    ''' </summary>
    Private Sub cmdColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdColor.Click

        Dim sSheet As String
        Dim sAddress As String
        Dim MyColor As Long
        Dim sSQL As String

        Try

            If lstFound.Items.Count < 1 Then
                Exit Sub
            End If

            Dim oReader As System.Data.OleDb.OleDbDataReader = Nothing
            Dim Conn As System.Data.OleDb.OleDbConnection = Nothing

            Dim Addin As AddinModule = AddinModule.CurrentInstance
            Dim ActSheet As Excel.Worksheet = Addin.ExcelApp.ActiveSheet

            'Make Sure Original Worsheet is Selected before we color in selected range
            'Get Sheetname from tblAddress:
            sSheet = ""
            sSQL = "SELECT txtSheet FROM tblAddress "

            Conn = OpenConnection()
            If Conn Is Nothing Then Exit Sub
            oReader = OpenReader(sSQL, Conn)

            While oReader.Read()
                sSheet = CStr(oReader.Item("txtSheet"))
            End While
            oReader.Close()
            Conn.Close()

            ' Coloring stops when no scan is stored or the active sheet is not the scanned one.
            ' The listed addresses carry no sheet name, so they resolve against whichever sheet is
            ' active.
            If sSheet <> ActSheet.Name Or sSheet = "" Then Exit Sub

            DialogResult = ColorDialog1.ShowDialog
            If DialogResult = Windows.Forms.DialogResult.OK Then
                ' The button takes the chosen color as a marker; Cancel and Undo set it back to
                ' Transparent.
                cmdColor.BackColor = ColorDialog1.Color
                Dim rng As Excel.Range = Nothing
                Dim i As Integer
                For i = 0 To lstFound.Items.Count - 1
                    sAddress = CStr(lstFound.Items(i))
                    rng = Addin.ExcelApp.Range(sAddress)
                    ' Excel takes an OLE color, so ColorTranslator.ToOle converts the .NET color;
                    ' pure red (255, 0, 0) becomes 255.
                    rng.Interior.Color = ColorTranslator.ToOle(ColorDialog1.Color)

                    ' Reading the color back stores the value that Excel actually applied.
                    MyColor = CLng(rng.Interior.Color)

                    ' Create SQL UPDATE Statement.
                    sSQL = "UPDATE tblData SET lngColorNew='" & _
                     CStr(MyColor) & _
                     "'WHERE txtAddress = @Address"

                    ' Only the address is a parameter; the color number is built into the SQL text
                    ' as a quoted string.
                    Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL)
                    'Parameterised Queries with OleDbParameter Instances
                    cmd.Parameters.AddWithValue("@Address", sAddress)
                    ExecuteSQL(cmd)

                Next

            End If

        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        End Try

    End Sub


#End Region

#Region " Undo "

    ''' <summary>
    ''' Restores the original fill of the cells returned by the query for the current options. A
    ''' stored ColorIndex of -4142 is written back as a ColorIndex; any other row gets its stored
    ''' Color.
    ''' </summary>
    Private Sub cmdUndo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUndo.Click

        Try
            Dim MyIndex As Long
            Dim MyColor As Long
            Dim sSQL As String
            Dim sSheet As String
            Dim sAddress As String

            Dim Addin As AddinModule = AddinModule.CurrentInstance
            Dim ActSheet As Excel.Worksheet = Addin.ExcelApp.ActiveSheet
            Dim myRange As Excel.Range

            Dim oReader As System.Data.OleDb.OleDbDataReader = Nothing
            Dim oConn As System.Data.OleDb.OleDbConnection = Nothing

            'Get Sheetname from tblAddress:
            sSheet = ""
            sSQL = "SELECT txtSheet FROM tblAddress "

            oConn = OpenConnection()
            If oConn Is Nothing Then Exit Sub
            oReader = OpenReader(sSQL, oConn)

            While oReader.Read()
                sSheet = CStr(oReader.Item("txtSheet"))
            End While
            oReader.Close()
            oConn.Close()
            'If they don't match then exit this procedure.
            If sSheet <> ActSheet.Name Then Exit Sub

            ' The checkboxes are read now, not at search time. Changing them after a search
            ' therefore restores the cells of a different query.
            If Not btnCase.Checked And Not btnMatch.Checked Then
                sSQL = "SELECT txtAddress, lngColorOriginal, lngColorIndex FROM qryfound "
            ElseIf btnCase.Checked And Not btnMatch.Checked Then
                sSQL = "SELECT txtAddress, lngColorOriginal, lngColorIndex FROM qryfound_Cs "
            ElseIf Not btnCase.Checked And btnMatch.Checked Then
                sSQL = "SELECT txtAddress, lngColorOriginal, lngColorIndex FROM qryfound_Fuzzy "
            ElseIf btnCase.Checked And btnMatch.Checked Then
                sSQL = "SELECT txtAddress, lngColorOriginal, lngColorIndex FROM qryfound_Fuzzy_CS "
            End If

            oConn = OpenConnection()
            If oConn Is Nothing Then Exit Sub
            oReader = OpenReader(sSQL, oConn)
            While oReader.Read()

                sAddress = CStr(oReader.Item("txtAddress"))
                MyColor = CLng(oReader.Item("lngColorOriginal"))
                MyIndex = CLng(oReader.Item("lngColorIndex"))
                myRange = Addin.ExcelApp.Range(sAddress)
                If MyIndex = -4142 Then
                    myRange.Interior.ColorIndex = -4142
                ElseIf MyIndex <> -4142 Then
                    myRange.Interior.Color = MyColor
                End If
            End While
            oReader.Close()
            oConn.Close()

            ' Resetting the button color undoes the marker set by cmdColor_Click.
            cmdColor.BackColor = Color.Transparent

        Catch ex As Exception
            ' Every failure, including a connection or query error, is reported as nothing to
            ' undo.
            MsgBox("Nothing to Undo...", vbExclamation)

        End Try
    End Sub

#End Region

#Region " Close "

    ''' <summary>
    ''' Hides the form rather than closing it, so the instance and the database rows survive. The
    ''' lists and options are reset so the next showing starts empty.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Try

            'Clear lists when hidden
            lstFound.Items.Clear()
            lstItems.Items.Clear()
            btnMatch.Checked = False
            btnCase.Checked = False
            cmdColor.BackColor = Color.Transparent

            Me.Hide()

        Catch ex As Exception
            MsgBox("Error on close: " & ex.Message)
        End Try

    End Sub

#End Region

#Region " Found Click "

    ''' <summary>
    ''' Selects the cell of the clicked address on the active sheet. It then assigns the cell's text
    ''' to lstItems.SelectedItem, so the matching search term is highlighted when an entry equals
    ''' that text.
    ''' </summary>
    Private Sub lstFound_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstFound.Click

        Dim sItem As String
        Dim sitemvalue As String
        Dim i As Integer
        Try
            If lstFound.Items.Count = 0 Then
                MsgBox("No items to select...", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            If lstFound.SelectedItem = Nothing Then
                MsgBox("Please select item in list...", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            Dim Addin As AddinModule = AddinModule.CurrentInstance
            Dim oSh As Excel.Worksheet = Addin.ExcelApp.ActiveSheet

            sItem = Nothing
            ' The loop exits on its first pass whenever something is selected, so sItem is the
            ' first selected address.
            For i = 0 To Me.lstFound.Items.Count - 1
                If Me.lstFound.SelectedIndex > -1 Then
                    sItem = CStr(Me.lstFound.SelectedItems(i))
                    Exit For
                End If
            Next

            ' The address has no sheet part, so the active sheet decides which cell is selected
            ' and read.
            oSh.Range(sItem).Select()
            sitemvalue = CStr(oSh.Range(sItem).Value)

            lstItems.SelectedItem = sitemvalue

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

#End Region

#Region " Clear list tool tip "

    ''' <summary>
    ''' Each of the six hover handlers shows a fixed label for its own button on the shared
    ''' toolTip1.
    ''' </summary>
    Private Sub cmdClear_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdClear.MouseHover

        Try
            toolTip1.Show("Clear list", cmdClear)
        Catch ex As Exception
            MsgBox("Tool Tip Error : " & ex.Message)
        End Try

    End Sub

#End Region

#Region " Close tool tip "

    Private Sub cmdCancel_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.MouseHover

        Try
            toolTip1.Show("Close", cmdCancel)
        Catch ex As Exception
            MsgBox("Tool Tip Error : " & ex.Message)
        End Try

    End Sub

#End Region

#Region " Color cells tool tip "

    Private Sub cmdColor_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdColor.MouseHover

        Try
            toolTip1.Show("Color Cells", cmdColor)
        Catch ex As Exception
            MsgBox("Tool Tip Error : " & ex.Message)
        End Try

    End Sub

#End Region

#Region " Add Item tool tip "

    Private Sub cmdAdd_MouseHover(sender As Object, e As EventArgs) Handles cmdAdd.MouseHover

        Try
            toolTip1.Show("Add Search Items", cmdAdd)
        Catch ex As Exception
            MsgBox("Tool Tip Error : " & ex.Message)
        End Try

    End Sub

#End Region

#Region " Undo Color Tool tip "

    Private Sub cmdUndo_MouseHover(sender As Object, e As EventArgs) Handles cmdUndo.MouseHover

        Try
            toolTip1.Show("Undo Color", cmdUndo)
        Catch ex As Exception
            MsgBox("Tool Tip Error : " & ex.Message)
        End Try

    End Sub

#End Region

#Region " Search Items Tooltip "

    Private Sub cmdFind_MouseHover(sender As Object, e As EventArgs) Handles cmdFind.MouseHover

        Try
            toolTip1.Show("Search", cmdFind)
        Catch ex As Exception
            MsgBox("Tool Tip Error : " & ex.Message)
        End Try

    End Sub

#End Region

#Region " Search Items Click "

    ''' <summary>
    ''' Fills lstFound, sorted by address, with the addresses that the current options' query
    ''' returns for the clicked search term. It returns early when the list is empty or nothing is
    ''' selected.
    ''' </summary>
    Private Sub lstItems_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstItems.Click

        Dim oReader As System.Data.OleDb.OleDbDataReader
        Dim Conn As System.Data.OleDb.OleDbConnection
        Dim sAddress As Object
        Dim sSelItem As String
        Dim SQLA, SQLB, SQLC, SQLD As String
        Try

            If lstItems.Items.Count = 0 Then Exit Sub

            'Get selected item from lstitems and search for matching ranges
            oReader = Nothing
            Conn = Nothing
            If lstItems.SelectedIndex = -1 Then
                'Nothing selected..just exit...
                Exit Sub
            End If
            lstFound.Items.Clear()

            sSelItem = CStr(lstItems.SelectedItem)
            'Double single quotes so the item stays inside the SQL string literal
            sSelItem = Replace(sSelItem, "'", "''")

            ' Open database
            Conn = OpenConnection()
            If Conn Is Nothing Then Exit Sub
            'Get Case/Fuzzy settings before searching....
            If Not btnCase.Checked And Not btnMatch.Checked Then
                'Both options unchecked...Regular Search
                SQLA = "SELECT txtAddress FROM qryFound WHERE txtItem='" + sSelItem + "'" + "ORDER BY qryFound.txtAddress"
                ' The plain search filters with '=' on txtItem, while the other three branches
                ' call StrComp with 0, a binary comparison that requires an exact match including
                ' case.
                oReader = OpenReader(SQLA, Conn)
            ElseIf btnCase.Checked And Not btnMatch.Checked Then
                'Case sensitive checked
                SQLB = "SELECT txtAddress FROM qryFound_CS WHERE ((StrComp('" & sSelItem & "',[txtItems],0)= 0 ))" & "ORDER BY qryFound_CS.txtAddress "
                oReader = OpenReader(SQLB, Conn)
            ElseIf Not btnCase.Checked And btnMatch.Checked Then
                'Fuzzy search checked
                SQLC = "SELECT txtAddress FROM qryFound_Fuzzy WHERE ((StrComp('" & sSelItem & "',[txtItems],0)= 0 ))" & "ORDER BY qryFound_Fuzzy.txtAddress "
                oReader = OpenReader(SQLC, Conn)
            ElseIf btnCase.Checked And btnMatch.Checked Then
                'Both checked
                SQLD = "SELECT qryFound_Fuzzy_CS.STRNG, qryFound_Fuzzy_CS.txtAddress FROM qryFound_Fuzzy_CS WHERE ((StrComp('" & sSelItem & "',[STRNG],0)= 0 ))" & "ORDER BY qryFound_Fuzzy_CS.txtAddress "
                ' With both options on, the term is compared with STRNG instead of txtItems.
                oReader = OpenReader(SQLD, Conn)
            End If

            While oReader.Read()
                sAddress = oReader.Item("txtAddress")
                lstFound.Items.Add(sAddress)
            End While
            oReader.Close()
            Conn.Close()

        Catch ex As Exception
            MsgBox("Search Error..." & ex.Message)
        End Try
    End Sub


#End Region

#End Region

End Class
