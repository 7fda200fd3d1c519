Imports Excel_MultiFind
Imports Infralution.Licensing.Forms
Imports Microsoft.Win32

' The sample sheet:  A1 Item    B1 Note
'                    A2 Apple   B2 Pineapple
'                    A3 apple   B3 apple pie
'                    A4 Banana
'                    A5 APPLE   B5 Green Apple
'                    A6 Cherry  B6 banana split
Public Class JobTests

    ''' <summary>
    ''' Session records the trial dialog by its title, because it is not a message box, followed by
    ''' its visible buttons. When the trial has ended, the Evaluate button is left out.
    ''' </summary>
    Private Const Evaluation As String = "Evaluation [Evaluate, Install, Cancel]"

    <Fact>
    Public Sub RegisteringMakesExcelLoadTheAddinAndUnregisteringStopsIt()
        Using s As New Session()
            ' 3 is Office's LoadBehavior for an add-in that loads at startup. The key is named
            ' after the add-in's module under Excel's add-ins key.
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(AddinExpress.MSO.ADXAddinModule.ExcelAddinsKey & "\Excel_MultiFind.AddinModule")
                Assert.Equal(3, key.GetValue("LoadBehavior"))
            End Using
            Assert.IsType(Of AddinModule)(Assert.Single(s.Host.Addins))
            ' Session's own host stays open, so a second host on the same sheet is needed to show
            ' that no add-in loads after unregistering.
            AddinModule.AddinUnregister(GetType(AddinModule))
            Using host As New ExcelHost.ExcelHost(Session.Folder & "sample.csv")
                Assert.Empty(host.Addins)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RibbonButtonOnTheDataTabShowsOneWindowTopRight()
        Using s As New Session()
            ' The host has exactly one tab, Data, holding exactly one group, and that group is
            ' labelled Multi-Find.
            Dim page As TabPage = Assert.Single(Session.All(Of TabPage)(s.Host))
            Assert.Equal("Data", page.Text)
            Assert.Equal("Multi-Find", Assert.Single(Session.All(Of GroupBox)(page)).Text)
            Dim window As frmFindAll = s.OpenWindow()
            Assert.True(window.Visible)
            Dim area As Rectangle = Screen.FromPoint(window.Location).WorkingArea
            ' The window sits 20 pixels in from the right of the screen's working area and 180
            ' below its top. For example, with a working area from 0 to 1920 and a window 400
            ' wide, it is placed at (1500, 180).
            Assert.Equal(New Point(area.Right - (window.Width + 20), area.Top + 180), window.Location)
            ' A second click returns the same window. Dialogs still holds only the one trial
            ' dialog answered by OpenWindow, so the licence check runs once per session.
            Assert.Same(window, s.ClickRibbon())
            Assert.Equal({Evaluation}, s.Dialogs)
        End Using
    End Sub

    <Fact>
    Public Sub LicenceInstallIsRefusedAndTheDialogComesBack()
        Using s As New Session()
            ' The queue plays a sequence of answers. Install opens Install Licence, and installing
            ' an empty key brings a prompt; after OK the same dialog returns. A typed key is
            ' refused, and after OK the trial dialog comes back, where Evaluate opens the window.
            ' The expected Dialogs list below checks that same sequence.
            s.Answer("Install")
            s.Answer("Install", "")
            s.Answer("OK")
            s.Answer("Install", "ABCD-1234-EFGH")
            s.Answer("OK")
            s.Answer("Evaluate")
            Assert.True(s.ClickRibbon().Visible)
            Assert.Equal({Evaluation, "Install Licence [Install, Cancel]", "Please enter a licence key. [OK]", "Install Licence [Install, Cancel]",
                          "The authentication server did not accept this licence key. [OK]", Evaluation}, s.Dialogs)
        End Using
    End Sub

    <Theory, InlineData(False, Evaluation), InlineData(True, "Evaluation [Install, Cancel]")>
    Public Sub LicenceCancelOffersToBuyAndClosesTheWindowAndAnEndedTrialOffersNoEvaluate(ByVal ended As Boolean, ByVal dialog As String)
        Using s As New Session()
            If ended Then
                ' Session deletes the evaluation tree on start. Writing FirstUse exactly TrialDays
                ' ago therefore makes this trial the one that has ended, and its dialog then
                ' offers no Evaluate.
                Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(RegistryEvaluationMonitor.KeyPath & "valmetro_XLFind_1")
                    key.SetValue("FirstUse", Date.Today.AddDays(-EvaluationDialog.TrialDays).ToString("yyyy-MM-dd"))
                End Using
            End If
            ' Cancel on the licence dialog brings the offer to buy, and No declines it. After that
            ' no window is open, so ClickRibbon gives Nothing.
            s.Answer("Cancel")
            s.Answer("No")
            Assert.Null(s.ClickRibbon())
            Assert.Equal(dialog, s.Dialogs(0))
            Assert.StartsWith("If you wish to continue using", s.Dialogs(1))
        End Using
    End Sub

    <Fact>
    Public Sub AddKeepsVisibleTrimmedValuesWithoutDuplicatesUnderTheCaseSetting()
        Using s As New Session()
            Dim w As frmFindAll = s.OpenWindow()
            ' The padding is trimmed on Add, so A4 still counts as Banana.
            s.Sheet.Range("A4").Value = "  Banana  "
            ' With the case setting off, A2:A6 holds Apple, apple, Banana, APPLE and Cherry. Only
            ' the first spelling of each is kept, giving Apple, Banana, Cherry.
            s.ClickWith("A2:A6", w.cmdAdd)
            Assert.Equal({"Apple", "Banana", "Cherry"}, Session.Items(w.lstItems))
            ' B2:B4 adds Pineapple and apple pie. The empty B4 adds nothing.
            s.ClickWith("B2:B4", w.cmdAdd)
            Assert.Equal({"Apple", "Banana", "Cherry", "Pineapple", "apple pie"}, Session.Items(w.lstItems))
            ' The list and the rows of tblItems match item for item, in the same order.
            Assert.Equal(Session.Items(w.lstItems), Session.Column("SELECT txtItems FROM tblItems", "txtItems"))

            w.cmdClear.PerformClick()
            w.btnCase.Checked = True
            s.ClickWith("A2:A3", w.cmdAdd)
            ' With case on, A2:A3 adds Apple and apple. A3:A5 then skips the repeated apple and
            ' adds Banana and APPLE.
            s.ClickWith("A3:A5", w.cmdAdd)
            Assert.Equal({"Apple", "apple", "Banana", "APPLE"}, Session.Items(w.lstItems))
            Assert.Equal(Session.Items(w.lstItems), Session.Column("SELECT txtItems FROM tblItems", "txtItems"))
        End Using
    End Sub

    ''' <summary>
    ''' Each row gives the case setting, the fuzzy setting, every address found for the items apple
    ''' and Banana over A1:B6, and the addresses left after clicking apple. For example, with fuzzy
    ''' on and case off, apple also matches Pineapple, apple pie and Green Apple, and Banana also
    ''' matches banana split.
    ''' </summary>
    Public Shared ReadOnly Modes As New TheoryData(Of Boolean, Boolean, String(), String()) From {
        {False, False, {"$A$2", "$A$3", "$A$4", "$A$5"}, {"$A$2", "$A$3", "$A$5"}},
        {True, False, {"$A$3", "$A$4"}, {"$A$3"}},
        {False, True, {"$A$2", "$A$3", "$A$4", "$A$5", "$B$2", "$B$3", "$B$5", "$B$6"}, {"$A$2", "$A$3", "$A$5", "$B$2", "$B$3", "$B$5"}},
        {True, True, {"$A$3", "$A$4", "$B$2", "$B$3"}, {"$A$3", "$B$2", "$B$3"}}}

    <Theory, MemberData(NameOf(Modes))>
    Public Sub FindListsTheMatchesOfEachModeAndAnItemsClickOnlyItsOwn(ByVal caseSensitive As Boolean, ByVal fuzzy As Boolean, ByVal found() As String, ByVal foundForApple() As String)
        Using s As New Session()
            Dim w As frmFindAll = s.OpenWindow()
            s.ClickWith("A3:A4", w.cmdAdd)
            w.btnCase.Checked = caseSensitive
            w.btnMatch.Checked = fuzzy
            ' Selecting only A1 makes the search cover the sheet's used area, stored as $A$1:$B$6.
            s.ClickWith("A1", w.cmdFind)
            ' The found list is sorted before comparing, because only the set of addresses is
            ' checked here. After an item's click, the addresses are compared in the order they
            ' are listed.
            Assert.Equal(found, Session.Items(w.lstFound).OrderBy(Function(a) a))
            Assert.Equal({"$A$1:$B$6"}, Session.Column("SELECT txtRange FROM tblAddress", "txtRange"))
            Session.Raise(w.lstItems, "OnClick", "apple")
            Assert.Equal(foundForApple, Session.Items(w.lstFound))
        End Using
    End Sub

    <Fact>
    Public Sub FindCutsAWholeColumnToItsLastValueAndWarnsOfSeveral()
        Using s As New Session()
            Dim w As frmFindAll = s.OpenWindow()
            s.ClickWith("A2", w.cmdAdd)
            s.Answer("No")
            ' Dialogs(0) is the trial dialog. Answering No to the two-column warning leaves
            ' tblAddress empty.
            s.ClickWith("A:B", w.cmdFind)
            Assert.StartsWith("Multiple column selection is not recommended", s.Dialogs(1))
            Assert.Empty(Session.Column("SELECT txtRange FROM tblAddress", "txtRange"))
            ' A whole column is cut to its last value, A6, so A:A becomes $A$1:$A$6. The item
            ' Apple matches A2, A3 and A5 in that range.
            s.ClickWith("A:A", w.cmdFind)
            Assert.Equal({"$A$1:$A$6"}, Session.Column("SELECT txtRange FROM tblAddress", "txtRange"))
            Assert.Equal({"$A$2", "$A$3", "$A$5"}, Session.Items(w.lstFound))
        End Using
    End Sub

    <Fact>
    Public Sub SearchNewRangeReloadsOnYesReusesOnNoAndStopsOnCancel()
        Using s As New Session()
            Dim w As frmFindAll = s.OpenWindow()
            s.ClickWith("A3", w.cmdAdd)
            s.ClickWith("A2:A3", w.cmdFind)
            Assert.Equal({"$A$2", "$A$3"}, Session.Items(w.lstFound))
            ' With B2:B3 selected, each Find asks about the new range. Cancel stops the search and
            ' leaves the list empty. No reuses the stored A2:A3 and finds apple there again. Yes,
            ' with fuzzy on, loads B2:B3, where Pineapple and apple pie contain apple. That makes
            ' three such dialogs in all.
            s.Answer("Cancel")
            s.ClickWith("B2:B3", w.cmdFind)
            Assert.Empty(w.lstFound.Items)
            s.Answer("No")
            w.cmdFind.PerformClick()
            Assert.Equal({"$A$2", "$A$3"}, Session.Items(w.lstFound))
            w.btnMatch.Checked = True
            s.Answer("Yes")
            w.cmdFind.PerformClick()
            Assert.Equal({"$B$2", "$B$3"}, Session.Items(w.lstFound))
            Assert.Equal({"$B$2:$B$3"}, Session.Column("SELECT txtRange FROM tblAddress", "txtRange"))
            Assert.Equal(Evaluation, s.Dialogs(0))
            Assert.Equal(3, s.Dialogs.Skip(1).Count(Function(d) d.StartsWith("Search New Range ...")))
        End Using
    End Sub

    <Fact>
    Public Sub AddressClickSelectsTheCellAndHighlightsItsItem()
        Using s As New Session()
            Dim w As frmFindAll = s.OpenWindow()
            s.ClickWith("A2:A6", w.cmdAdd)
            s.ClickWith("A1", w.cmdFind)
            ' The found list holds Apple's and Banana's cells. Clicking $A$4 selects that cell in
            ' the sheet and selects Banana in the item list.
            Session.Raise(w.lstFound, "OnClick", "$A$4")
            Assert.Equal("$A$4", s.Host.ExcelApp.Selection.Address)
            Assert.Equal("Banana", w.lstItems.SelectedItem)
        End Using
    End Sub

    <Fact>
    Public Sub ColorFillsTheListedCellsAndUndoGivesBackTheirFirstFill()
        Using s As New Session()
            Dim w As frmFindAll = s.OpenWindow()
            ' A2 is given a red fill before the search, so undo can be checked against a fill
            ' other than none.
            s.Sheet.Range("A2").Interior.Color = ColorTranslator.ToOle(Color.Red)
            s.ClickWith("A2", w.cmdAdd)
            s.ClickWith("A2:A6", w.cmdFind)
            w.ColorDialog1.Color = Color.Yellow
            ' OK answers the colour dialog, which keeps the yellow set just above.
            s.Answer("OK")
            w.cmdColor.PerformClick()
            For Each address As String In {"A2", "A3", "A5"}
                ' Only the cells where Apple was found (A2, A3 and A5) are filled. A4 keeps -4142,
                ' Excel's value for no fill.
                Assert.Equal(ColorTranslator.ToOle(Color.Yellow), CInt(s.Sheet.Range(address).Interior.Color))
            Next
            Assert.Equal(-4142, s.Sheet.Range("A4").Interior.ColorIndex)
            ' 65535 is yellow as an OLE colour: red 255 plus green 255 times 256, with blue 0.
            Assert.Equal({"65535", "65535", "65535"}, Session.Column("SELECT lngColorNew FROM tblData WHERE lngColorNew IS NOT NULL", "lngColorNew"))

            ' Undo restores each cell's fill from before the colouring: red for A2 and no fill for
            ' A3 and A5.
            w.cmdUndo.PerformClick()
            Assert.Equal(ColorTranslator.ToOle(Color.Red), CInt(s.Sheet.Range("A2").Interior.Color))
            Assert.Equal(-4142, s.Sheet.Range("A3").Interior.ColorIndex)
            Assert.Equal(-4142, s.Sheet.Range("A5").Interior.ColorIndex)
        End Using
    End Sub

    <Fact>
    Public Sub ClearEmptiesBothListsAndCloseHidesTheWindowWithItsOptionsReset()
        Using s As New Session()
            Dim w As frmFindAll = s.OpenWindow()
            s.ClickWith("A2", w.cmdAdd)
            s.ClickWith("A2:A6", w.cmdFind)
            w.cmdClear.PerformClick()
            Assert.Empty(w.lstItems.Items)
            Assert.Empty(w.lstFound.Items)

            s.ClickWith("A2", w.cmdAdd)
            w.btnCase.Checked = True
            w.btnMatch.Checked = True
            ' Close only hides the window. Its case and match options are reset and its item list
            ' is emptied, and the next ribbon click returns the same instance.
            w.cmdCancel.PerformClick()
            Assert.False(w.Visible)
            Assert.False(w.btnCase.Checked Or w.btnMatch.Checked)
            Assert.Empty(w.lstItems.Items)
            Assert.Same(w, s.ClickRibbon())
        End Using
    End Sub

    <Fact>
    Public Sub ButtonsShowTheirToolTips()
        Using s As New Session()
            Dim w As frmFindAll = s.OpenWindow()
            ' The tip's text is read from private fields, that is, the form's toolTip1 and the
            ' tooltip_window field of Mono's ToolTip. OnMouseHover is called directly so that each
            ' tip shows at once.
            Dim toolTip As ToolTip = GetType(frmFindAll).GetField("toolTip1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(w)
            Dim tipWindow As Control = GetType(ToolTip).GetField("tooltip_window", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(toolTip)
            For Each tip In {(w.cmdClear, "Clear list"), (w.cmdCancel, "Close"), (w.cmdColor, "Color Cells"), (w.cmdAdd, "Add Search Items"), (w.cmdUndo, "Undo Color"), (w.cmdFind, "Search")}
                Session.Raise(tip.Item1, "OnMouseHover")
                Assert.Equal(tip.Item2, tipWindow.Text)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AMissingDatabaseIsReportedAndNothingIsAdded()
        Using s As New Session()
            Dim w As frmFindAll = s.OpenWindow()
            ' The database is deleted after the window has opened, so the failure comes on Add.
            ' The reported text carries the OleDbException message from Open, and the item list
            ' stays empty.
            IO.File.Delete(Session.Folder & "dbSearch.mdb")
            s.Answer("OK")
            s.ClickWith("A2", w.cmdAdd)
            Assert.Equal("Database connection failed: Could not find file '" & Session.Folder & "dbSearch.mdb'. [OK]", s.Dialogs(1))
            Assert.Empty(w.lstItems.Items)
        End Using
    End Sub

End Class
