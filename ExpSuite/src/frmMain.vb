Option Strict Off
Option Explicit On

''' <summary>
''' The main window: the item list, the status, the progress bar, the output indicators, the result list
''' and the commands that call the experiment's handlers.
''' </summary>
Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Runs in virtual mode: the grid holds no cell values of its own. It asks mItems for each
    ''' value in CellValueNeeded and hands edits back in CellValuePushed.
    ''' </summary>
    Friend WithEvents grdItems As New DataGridView
    Friend WithEvents mnuMain As New MenuStrip
    Friend mnuResults As New ToolStripMenuItem("&Results")
    Friend lblStatus As New ToolStripStatusLabel
    Friend prgProgress As New ToolStripProgressBar
    Friend lblOutL As New ToolStripStatusLabel("L")
    Friend lblOutR As New ToolStripStatusLabel("R")
    ''' <summary>
    ''' Drives ShowLink every 250 ms, so the indicators follow the connection flags set elsewhere
    ''' without any call into this form.
    ''' </summary>
    Friend WithEvents tmrLink As New Timer With {.Interval = 250}
    ''' <summary>
    ''' Set in Load from ItemList. Because it is WithEvents, the assignment hooks RebuildColumns,
    ''' mItems_ItemChanged, SelectIndex and SetOptimalColWidth to this list's events.
    ''' </summary>
    Private WithEvents mItems As clsItemList
    ''' <summary>
    ''' One entry per output channel, index 0 left and 1 right. Any non-zero value paints that
    ''' channel's indicator as busy.
    ''' </summary>
    Private mlOutputStatus(1) As Integer
    ''' <summary>
    ''' True while RunCommand's action runs. In that time RunCommand refuses a second command, and
    ''' SelectionChanged leaves ItemIndex alone.
    ''' </summary>
    Private mblnBusy As Boolean
    ''' <summary>
    ''' Set while the grid and ItemIndex are being matched to each other, so the event that one
    ''' change raises on the other side does not write back.
    ''' </summary>
    Private mblnSyncing As Boolean

    Public Sub New()
        Text = "ExpSuite"
        Size = New Size(1000, 650)
        KeyPreview = True
        Dim mnu As ToolStripMenuItem
        mnu = AddMenu("&File")
        AddItem(mnu, "Open Settings...", AddressOf OpenSettings)
        AddItem(mnu, "Save Settings...", AddressOf SaveSettings)
        AddItem(mnu, "Open Item List...", AddressOf OpenItemList)
        AddItem(mnu, "Save Item List...", AddressOf SaveItemList)
        AddItem(mnu, "Exit", Sub() Close())
        mnu = AddMenu("&Experiment")
        AddItem(mnu, "Create Item List", Sub() RunCommand(Sub()
                                                             CallExp("Events", "OnCreateItemList")
                                                             ItemList.SetOptimalColWidth()
                                                         End Sub))
        AddItem(mnu, "Create All Stimuli", Sub() RunCommand(Sub() CallExp("Events", "OnCreateAllStimuli")))
        AddItem(mnu, "Stimulate Selected", AddressOf StimulateSelected)
        AddItem(mnu, "Stimulate All", Sub() RunCommand(Sub() CallExp("Events", "OnStimulateAll")))
        AddItem(mnu, "Start Experiment", AddressOf StartExperiment)
        AddItem(mnu, "Snapshot", Sub() RunCommand(Sub() CallExp("Events", "OnSnapshot")))
        ' Cancel sets the flag directly instead of going through RunCommand, which refuses any
        ' command while one is busy. The returned item takes the shortcut.
        AddItem(mnu, "Cancel", Sub() gblnCancel = True).ShortcutKeys = Keys.Control Or Keys.Pause
        mnu = AddMenu("&Output")
        AddItem(mnu, "Connect", Sub() RunCommand(Sub() ShowError(Output.Connect())))
        AddItem(mnu, "Disconnect", AddressOf DisconnectOutput)
        mnu = AddMenu("&Setup")
        AddItem(mnu, "Settings...", Sub() RunCommand(Sub() frmSettings.ShowDialog(Me)))
        AddItem(mnu, "Options...", Sub() RunCommand(Sub() frmOptions.ShowDialog(Me)))
        mnuMain.Items.Add(mnuResults)
        Dim tls As New ToolStrip
        ' Each toolbar button clicks the menu item with the same text, so it runs the same handler
        ' through RunCommand. Only trailing dots are dropped from the button text, e.g.
        ' "Settings..." shows as "Settings".
        For Each szCmd As String In New String() {"Create Item List", "Stimulate Selected", "Start Experiment", "Connect", "Settings..."}
            ' The local copy gives each button's lambda its own text to look up.
            Dim szName As String = szCmd
            tls.Items.Add(szName.TrimEnd("."c), Nothing, Sub() FindItem(szName).PerformClick())
        Next
        ' Like the menu's Cancel, this bypasses RunCommand, so it still works while a command is
        ' busy.
        tls.Items.Add("Cancel", Nothing, Sub() gblnCancel = True)
        Dim sts As New StatusStrip
        lblStatus.Spring = True
        lblStatus.TextAlign = ContentAlignment.MiddleLeft
        For Each lbl As ToolStripStatusLabel In New ToolStripStatusLabel() {lblOutL, lblOutR}
            lbl.BorderSides = ToolStripStatusLabelBorderSides.All
            lbl.AutoSize = False
            ' The fixed width keeps both indicators the same small box whatever their letter.
            lbl.Width = 24
        Next
        sts.Items.AddRange(New ToolStripItem() {lblStatus, prgProgress, lblOutL, lblOutR})
        grdItems.Dock = DockStyle.Fill
        grdItems.VirtualMode = True
        grdItems.AllowUserToAddRows = False
        grdItems.AllowUserToDeleteRows = False
        grdItems.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grdItems.RowHeadersWidth = 60
        ' The fill control is added first. WinForms docks the last-added controls first, so the
        ' status strip, menu and toolbar take their edges and the grid gets what is left.
        Controls.Add(grdItems)
        Controls.Add(tls)
        Controls.Add(mnuMain)
        Controls.Add(sts)
        MainMenuStrip = mnuMain
    End Sub

    Private Function AddMenu(ByVal szText As String) As ToolStripMenuItem
        Dim mnu As New ToolStripMenuItem(szText)
        mnuMain.Items.Add(mnu)
        Return mnu
    End Function

    ''' <summary>
    ''' The action is wrapped in a lambda to fit the menu item's click handler. The item is returned
    ''' so the caller can set more on it, such as the Cancel shortcut.
    ''' </summary>
    Private Function AddItem(ByVal mnu As ToolStripMenuItem, ByVal szText As String, ByVal action As Action) As ToolStripMenuItem
        Dim itm As New ToolStripMenuItem(szText, Nothing, Sub() action())
        mnu.DropDownItems.Add(itm)
        Return itm
    End Function

    ''' <summary>The menu item with the text szText.</summary>
    Friend Function FindItem(ByVal szText As String) As ToolStripMenuItem
        ' Only the top-level menus and their direct drop-down items are searched. The first exact
        ' text match wins, and Nothing is returned when none matches.
        For Each mnu As ToolStripMenuItem In mnuMain.Items
            For Each itm As ToolStripItem In mnu.DropDownItems
                If itm.Text = szText Then Return itm
            Next
        Next
        Return Nothing
    End Function

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Hooks the list's events before the first RebuildColumns, so later list changes reach the
        ' grid.
        mItems = ItemList
        RebuildColumns()
        UpdateTitle()
        tmrLink.Start()
    End Sub

    ''' <summary>Runs a command: clears gblnCancel, shows exceptions; one command at a time.</summary>
    Private Sub RunCommand(ByVal action As Action)
        ' A refused command leaves gblnCancel as it is, so it cannot clear a cancel meant for the
        ' running command.
        If mblnBusy Then
            SetStatus("Busy: please wait or cancel the running command.")
            Return
        End If
        mblnBusy = True
        ' Cleared per command, so a cancel left from an earlier command does not stop this one at
        ' once.
        gblnCancel = False
        ' Under Mono the drop-down of a clicked menu item keeps the mouse while the command runs; released,
        ' one click on the toolbar's Cancel counts.
        For Each mnu As ToolStripMenuItem In mnuMain.Items
            mnu.DropDown.Capture = False
        Next
        Try
            ' An exception from the action ends in a message box, and the Finally block resets the
            ' busy flag in every case.
            action()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        Finally
            mblnBusy = False
            ' The command may have changed the type or the items' status, so the title is rebuilt
            ' and every row is repainted afterwards.
            UpdateTitle()
            grdItems.Invalidate()
        End Try
    End Sub

    ''' <summary>Ctrl+Pause, the shortcut of Experiment > Cancel, cancels the running command (Mono does not run that shortcut).</summary>
    Private Sub frmMain_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ' KeyPreview, set in the constructor, lets the form see this key before the focused
        ' control does.
        If e.KeyData = (Keys.Control Or Keys.Pause) Then gblnCancel = True
    End Sub

    ''' <summary>Shows a non-empty error text to the user.</summary>
    Private Sub ShowError(ByVal varRet As Object)
        ' Takes a handler's return value as it comes: Nothing or an empty text means success and
        ' shows nothing.
        If varRet IsNot Nothing AndAlso Len(CStr(varRet)) <> 0 Then MsgBox(CStr(varRet), MsgBoxStyle.Exclamation)
    End Sub

    Private Sub StimulateSelected()
        RunCommand(Sub()
                       ' The handler gets the current item index followed by 0 and two empty
                       ' texts.
                       Dim varArgs() As Object = {ItemList.ItemIndex, 0, "", ""}
                       ShowError(CallExpArgs("Events", "OnStimulateSelected", varArgs))
                   End Sub)
    End Sub

    ''' <summary>Opens the subject's window for the current type and runs the experiment from the selected item.</summary>
    Private Sub StartExperiment()
        RunCommand(Sub()
                       If ItemList.ItemCount = 0 Then
                           MsgBox("The item list is empty.", MsgBoxStyle.Exclamation)
                           Return
                       End If
                       ' Remembered before OnExpShow, so the run starts from the row that was
                       ' selected when the command began, whatever the show handler does to the
                       ' index.
                       Dim lRow As Integer = ItemList.ItemIndex
                       Dim varArgs() As Object = {INISettings.glExpType, INISettings.grectExp, frmExp.EXPFLAGS.None}
                       ' Kept in a local, so the cleanup below works on the same instance the show
                       ' handler opened.
                       Dim frm As frmExp = frmExp
                       CallExpArgs("Events", "OnExpShow", varArgs)
                       If Not frm.Visible Then Return ' OnExpShow has told the user why
                       Try
                           ItemList.ItemIndex = lRow
                           Dim varRun() As Object = {lRow}
                           ShowError(CallExpArgs("Events", "OnStartExperiment", varRun))
                       Finally
                           If Not frm.IsDisposed Then
                               ' Only a normal window's bounds are stored, so the saved rectangle
                               ' is never that of a maximized or minimized window.
                               If frm.WindowState = FormWindowState.Normal Then
                                   INISettings.grectExp = New RECT With {.Left = frm.Left, .Top = frm.Top, .Width = frm.Width, .Height = frm.Height}
                               End If
                               frm.Hide()
                           End If
                       End Try
                   End Sub)
    End Sub

    Private Sub DisconnectOutput()
        RunCommand(Sub()
                       Output.Disconnect()
                       ' With both flags cleared, the next ShowLink tick paints the indicators
                       ' grey unless a channel is still marked busy.
                       gblnConnectLeft = False
                       gblnConnectRight = False
                       CallExp("Events", "OnDisconnect")
                   End Sub)
    End Sub

    Private Sub OpenSettings()
        Dim dlg As New OpenFileDialog With {.Filter = "Settings (*.ini)|*.ini|All files|*.*"}
        ' The file dialog runs before RunCommand, so cancelling it starts no command and leaves
        ' gblnCancel untouched.
        If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
        RunCommand(Sub()
                       Dim szErr As String = INISettings.LoadSettings(dlg.FileName)
                       If Len(szErr) = 0 Then
                           ' Only after a successful load does the experiment get OnSet and does
                           ' the file become the last settings. The first error, from the load or
                           ' from saving the options, is shown.
                           CallExp("EventsSettings", "OnSet")
                           INIOptions.gszLastSettings = dlg.FileName
                           szErr = INIOptions.SaveOptions()
                       End If
                       ShowError(szErr)
                   End Sub)
    End Sub

    Private Sub SaveSettings()
        ' The save dialog proposes the last settings file used.
        Dim dlg As New SaveFileDialog With {.Filter = "Settings (*.ini)|*.ini|All files|*.*", .FileName = INIOptions.gszLastSettings}
        If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
        RunCommand(Sub()
                       Dim szErr As String = INISettings.SaveSettings(dlg.FileName)
                       If Len(szErr) = 0 Then
                           INIOptions.gszLastSettings = dlg.FileName
                           szErr = INIOptions.SaveOptions()
                       End If
                       ShowError(szErr)
                   End Sub)
    End Sub

    Private Sub OpenItemList()
        Dim dlg As New OpenFileDialog With {.Filter = "Item list (*.csv)|*.csv|All files|*.*"}
        If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
        RunCommand(Sub()
                       ShowError(ItemList.LoadCSV(dlg.FileName))
                       ItemList.SetOptimalColWidth()
                   End Sub)
    End Sub

    Private Sub SaveItemList()
        Dim dlg As New SaveFileDialog With {.Filter = "Item list (*.csv)|*.csv|All files|*.*"}
        If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
        RunCommand(Sub() ShowError(ItemList.SaveCSV(dlg.FileName)))
    End Sub

    Private Sub UpdateTitle()
        Dim szType As String = ""
        ' The type name is shown only when the type number lies inside gszExpTypeNames. Otherwise
        ' the title ends in "ExpSuite - " with nothing after it.
        If gszExpTypeNames IsNot Nothing AndAlso INISettings.glExpType >= 0 AndAlso INISettings.glExpType <= UBound(gszExpTypeNames) Then szType = gszExpTypeNames(INISettings.glExpType)
        Text = "ExpSuite - " & szType
    End Sub

    ''' <summary>Shows a status line.</summary>
    Public Sub SetStatus(ByVal szText As String)
        ' Line breaks become spaces so the one-line label shows the whole text, e.g. "a" & vbCrLf
        ' & "b" becomes "a  b".
        lblStatus.Text = Replace(Replace(szText, vbCr, " "), vbLf, " ")
    End Sub

    ''' <summary>Sets the progress bar, 0..100.</summary>
    Public Sub SetProgressbar(ByVal sPercent As Single)
        ' Clamped before rounding because the bar throws outside 0..100: -3 gives 0, 150 gives
        ' 100, and 42.6 gives 43.
        prgProgress.Value = CInt(Math.Max(0, Math.Min(100, sPercent)))
    End Sub

    ''' <summary>Output indicator of channel lChannel (0 left, 1 right): 1 busy, 0 idle.</summary>
    Public Sub SetOutputStatus(ByVal lChannel As Integer, ByVal lStatus As Integer)
        ' Channel numbers other than 0 and 1 are ignored.
        If lChannel < 0 Or lChannel > 1 Then Return
        mlOutputStatus(lChannel) = lStatus
        ' Repaints at once instead of waiting up to 250 ms for the timer.
        ShowLink()
    End Sub

    ''' <summary>Colours of the output indicators: busy orange, linked green, else grey.</summary>
    Private Sub ShowLink() Handles tmrLink.Tick
        Dim ablnLink() As Boolean = {gblnConnectLeft, gblnConnectRight}
        Dim lbl() As ToolStripStatusLabel = {lblOutL, lblOutR}
        For lX As Integer = 0 To 1
            ' Busy wins over linked: a connected channel with a non-zero status shows orange.
            lbl(lX).BackColor = IIf(mlOutputStatus(lX) <> 0, Color.Orange, IIf(ablnLink(lX), Color.LightGreen, SystemColors.Control))
        Next
    End Sub

    ''' <summary>Fills the result list with the ";"-separated entries of szList.</summary>
    Public Sub SetResultList(ByVal szList As String)
        mnuResults.DropDownItems.Clear()
        ' Blank entries are skipped, so "Mean;;Slope;" gives two items.
        For Each szEntry As String In Split(szList, ";")
            If Len(Trim(szEntry)) = 0 Then Continue For
            ' The handler name keeps only the letters and digits of the entry, e.g. "Mean (dB)"
            ' calls the Result member "MeandB", while the menu shows the entry as given.
            Dim szMember As String = New String(szEntry.Where(Function(c) Char.IsLetterOrDigit(c)).ToArray())
            ' Doubling "&" shows the character itself instead of underlining the next letter as a
            ' mnemonic.
            mnuResults.DropDownItems.Add(szEntry.Replace("&", "&&"), Nothing, Sub() RunCommand(Sub() ShowError(CallExp("Result", szMember))))
        Next
    End Sub

    ' ---- the item-list grid ----

    Private Sub RebuildColumns() Handles mItems.ListChanged
        If mItems Is Nothing Then Return
        ' Columns are rebuilt only when their count differs from the list's. Otherwise only the
        ' row count and the painting are renewed.
        If grdItems.Columns.Count <> mItems.ColCount Then
            grdItems.Rows.Clear()
            grdItems.Columns.Clear()
            For lX As Integer = 0 To mItems.ColCount - 1
                Dim col As clsItemList.ItemColumn = mItems.Column(lX)
                ' The unit is appended in brackets unless it is empty or contains "*", e.g. name
                ' "Level" with unit "dB" gives "Level [dB]".
                Dim lCol As Integer = grdItems.Columns.Add("c" & lX, col.szName & IIf(Len(col.szUnit) <> 0 And Not col.szUnit.Contains("*"), " [" & col.szUnit & "]", ""))
                grdItems.Columns(lCol).Visible = (col.lFlags And clsItemList.ItemListFlags.ifHidden) = 0
                grdItems.Columns(lCol).SortMode = DataGridViewColumnSortMode.NotSortable
            Next
        End If
        ' The grid refuses rows while it has no columns, hence the check.
        If grdItems.Columns.Count > 0 Then grdItems.RowCount = mItems.ItemCount
        grdItems.Invalidate()
        ' Moves the grid's current cell to the list's index after the rows may have changed.
        SelectIndex()
    End Sub

    Private Sub grdItems_CellValueNeeded(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs) Handles grdItems.CellValueNeeded
        ' Rows or columns beyond the list, e.g. during a rebuild, stay empty instead of reading
        ' past the list.
        If e.RowIndex < mItems.ItemCount And e.ColumnIndex < mItems.ColCount Then e.Value = mItems.ItemByIndex(e.RowIndex, e.ColumnIndex)
    End Sub

    Private Sub grdItems_CellValuePushed(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs) Handles grdItems.CellValuePushed
        ' An emptied cell is stored as an empty text.
        mItems.ItemByIndex(e.RowIndex, e.ColumnIndex) = CStr(IIf(e.Value Is Nothing, "", e.Value))
    End Sub

    Private Sub grdItems_RowPrePaint(ByVal sender As Object, ByVal e As DataGridViewRowPrePaintEventArgs) Handles grdItems.RowPrePaint
        If e.RowIndex >= mItems.ItemCount Then Return
        Dim clr As Color = SystemColors.Window
        ' Row colour follows the item status; any other status keeps the window colour.
        Select Case mItems.ItemStatus(e.RowIndex)
            Case clsItemList.Status.Processing : clr = Color.LightYellow
            Case clsItemList.Status.FinishedOK : clr = Color.Honeydew
            Case clsItemList.Status.FinishedError : clr = Color.MistyRose
        End Select
        grdItems.Rows(e.RowIndex).DefaultCellStyle.BackColor = clr
        ' Row headers show 1-based numbers, with the item's message as tooltip.
        grdItems.Rows(e.RowIndex).HeaderCell.Value = TStr(e.RowIndex + 1)
        grdItems.Rows(e.RowIndex).HeaderCell.ToolTipText = mItems.ItemMessage(e.RowIndex)
    End Sub

    Private Sub mItems_ItemChanged(ByVal lRow As Integer) Handles mItems.ItemChanged
        ' Rows beyond the grid's row count are ignored.
        If lRow < grdItems.RowCount Then grdItems.InvalidateRow(lRow)
    End Sub

    Private Sub SelectIndex() Handles mItems.IndexChanged
        Dim lRow As Integer = mItems.ItemIndex
        ' Also returns when the index lies outside the grid's rows, e.g. -1 when nothing is
        ' selected.
        If mblnSyncing Or lRow < 0 Or lRow >= grdItems.RowCount Then Return
        mblnSyncing = True
        Try
            ' The current cell goes to the first visible column, because a hidden column's cell
            ' cannot become current. With no visible column, First throws and the exception is
            ' swallowed below.
            grdItems.CurrentCell = grdItems.Rows(lRow).Cells(grdItems.Columns.Cast(Of DataGridViewColumn).First(Function(col) col.Visible).Index)
        Catch ex As InvalidOperationException
        Finally
            mblnSyncing = False
        End Try
    End Sub

    Private Sub grdItems_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles grdItems.SelectionChanged
        If mItems Is Nothing Then Return
        ' Starts reversed so that the first selected row sets both ends.
        Dim lFirst As Integer = Integer.MaxValue, lLast As Integer = -1
        For Each row As DataGridViewRow In grdItems.SelectedRows
            lFirst = Math.Min(lFirst, row.Index)
            lLast = Math.Max(lLast, row.Index)
        Next
        ' With no full row selected, the current cell's row is used alone.
        If lLast < 0 And grdItems.CurrentCell IsNot Nothing Then lFirst = grdItems.CurrentCell.RowIndex : lLast = lFirst
        If lLast < 0 Then Return
        ' For example, rows 5, 2 and 7 selected give first 2 and last 7.
        mItems.SelectedItemFirst = lFirst
        mItems.SelectedItemLast = lLast
        ' While a command runs, or while SelectIndex is moving the grid, the list's index stays as
        ' it is, so a running command keeps its item index.
        If Not (mblnBusy Or mblnSyncing) Then
            mblnSyncing = True
            mItems.ItemIndex = lFirst
            mblnSyncing = False
        End If
    End Sub

    Private Sub SetOptimalColWidth() Handles mItems.OptimalColWidthRequested
        grdItems.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.DisplayedCells)
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Cancel is raised before disconnecting, so a command still checking the flag stops.
        gblnCancel = True
        Output.Disconnect()
    End Sub
End Class
