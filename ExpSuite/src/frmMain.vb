Option Strict Off
Option Explicit On

''' <summary>
''' The main window: the item list, the status, the progress bar, the output indicators, the result list
''' and the commands that call the experiment's handlers.
''' </summary>
Public Class frmMain
    Inherits Form

    ''' <summary>The item-list grid (virtual mode: the cells are read from and written to ItemList).</summary>
    Friend WithEvents grdItems As New DataGridView
    ''' <summary>The result list filled by SetResultList.</summary>
    Friend WithEvents lstResults As New ListBox
    Private WithEvents mItems As clsItemList
    Private WithEvents tmrLinks As New Timer With {.Interval = 500}
    Private mnuMain As New MenuStrip
    Private pnlCommands As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .Padding = New Padding(2)}
    Private stsMain As New StatusStrip
    Private lblStatus As New ToolStripStatusLabel With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    Private lblOutput() As ToolStripStatusLabel = {New ToolStripStatusLabel, New ToolStripStatusLabel}
    Private prgMain As New ToolStripProgressBar With {.Minimum = 0, .Maximum = 100}
    ''' <summary>The commands by caption; each returns "" or an error text (or a value that is not shown).</summary>
    Private mCommands As New Dictionary(Of String, Func(Of Object))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Buttons and menu items that are disabled while a command runs (Cancel is not among them).</summary>
    Private mCommandItems As New List(Of Object)
    Private mlOutputStatus(1) As Integer
    Private mszColumns As String
    Private mblnBusy As Boolean
    Private mblnSync As Boolean
    Private mblnCloseAfterCommand As Boolean

    Public Sub New()
        Text = "ExpSuite"
        Size = New Size(1100, 700)
        StartPosition = FormStartPosition.CenterScreen
        KeyPreview = True

        With grdItems
            .Dock = DockStyle.Fill
            .VirtualMode = True
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .RowHeadersWidth = 56
            .EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
            .BackgroundColor = SystemColors.Window
        End With
        Dim lblResults As New Label With {.Text = "Results", .Dock = DockStyle.Top, .Height = 20, .TextAlign = ContentAlignment.MiddleLeft}
        lstResults.Dock = DockStyle.Fill
        lstResults.IntegralHeight = False
        Dim split As New SplitContainer With {.Dock = DockStyle.Fill, .FixedPanel = FixedPanel.Panel2}
        split.Panel1.Controls.Add(grdItems)
        split.Panel2.Controls.Add(lstResults)
        split.Panel2.Controls.Add(lblResults)

        Dim mnuFile As New ToolStripMenuItem("&File")
        Dim mnuExp As New ToolStripMenuItem("&Experiment")
        Dim mnuOutput As New ToolStripMenuItem("&Output")
        Dim mnuTools As New ToolStripMenuItem("&Tools")
        mnuMain.Items.AddRange(New ToolStripItem() {mnuFile, mnuExp, mnuOutput, mnuTools})
        AddCommand(mnuFile, "Open Settings...", Function() OpenSaveSettings(False), False)
        AddCommand(mnuFile, "Save Settings...", Function() OpenSaveSettings(True), False)
        AddCommand(mnuFile, "Open Item List...", Function() OpenSaveItemList(False), False)
        AddCommand(mnuFile, "Save Item List...", Function() OpenSaveItemList(True), False)
        AddCommand(mnuExp, "Create Item List", Function() CallExp("Events", "OnCreateItemList"))
        AddCommand(mnuExp, "Create All Stimuli", Function() CallExp("Events", "OnCreateAllStimuli"))
        AddCommand(mnuExp, "Stimulate Selected", AddressOf StimulateSelected)
        AddCommand(mnuExp, "Stimulate All", Function() CallExp("Events", "OnStimulateAll"))
        AddCommand(mnuExp, "Start Experiment", AddressOf StartExperiment)
        AddCommand(mnuExp, "Snapshot", Function() CallExp("Events", "OnSnapshot"))
        AddCommand(mnuOutput, "Connect", Function() Output.Connect())
        AddCommand(mnuOutput, "Disconnect", AddressOf Disconnect)
        mnuExp.DropDownItems.Add(New ToolStripMenuItem("Cancel (Esc)", Nothing, Sub() CancelCommand()))
        Dim btnCancel As New Button With {.Text = "Cancel", .AutoSize = True}
        AddHandler btnCancel.Click, Sub() CancelCommand()
        pnlCommands.Controls.Add(btnCancel)
        AddCommand(mnuTools, "Settings...", Function() frmSettings.ShowDialog(Me))
        AddCommand(mnuTools, "Options...", Function() frmOptions.ShowDialog(Me))
        Dim mnuExit As New ToolStripMenuItem("E&xit", Nothing, Sub() Close())
        mnuFile.DropDownItems.Add(mnuExit)

        stsMain.Items.Add(lblStatus)
        For lX As Integer = 0 To 1
            lblOutput(lX).BorderSides = ToolStripStatusLabelBorderSides.All
            stsMain.Items.Add(lblOutput(lX))
        Next
        stsMain.Items.Add(prgMain)

        ' Docking goes from the last control added to the first: menu, status, buttons, then the rest.
        Controls.Add(split)
        Controls.Add(pnlCommands)
        Controls.Add(stsMain)
        Controls.Add(mnuMain)
        MainMenuStrip = mnuMain
        split.SplitterDistance = Math.Max(100, split.Width - 220)

        BindItemList()
        UpdateOutput()
        tmrLinks.Start()
    End Sub

    ''' <summary>Adds a command to the menu mnu and, when blnButton, as a button.</summary>
    Private Sub AddCommand(ByVal mnu As ToolStripMenuItem, ByVal szCaption As String, ByVal fn As Func(Of Object), Optional ByVal blnButton As Boolean = True)
        mCommands(szCaption) = fn
        Dim mi As New ToolStripMenuItem(szCaption, Nothing, Sub() RunCommand(szCaption))
        mnu.DropDownItems.Add(mi)
        mCommandItems.Add(mi)
        If Not blnButton Then Return
        Dim btn As New Button With {.Text = szCaption.TrimEnd("."c), .AutoSize = True}
        AddHandler btn.Click, Sub() RunCommand(szCaption)
        pnlCommands.Controls.Add(btn)
        mCommandItems.Add(btn)
    End Sub

    ''' <summary>
    ''' Runs the command szCommand (its menu caption): clears gblnCancel, calls the handler and shows a
    ''' returned error text or an exception. Other commands are disabled meanwhile; Cancel stays enabled.
    ''' </summary>
    Friend Sub RunCommand(ByVal szCommand As String)
        Dim fn As Func(Of Object) = Nothing
        If mCommands.TryGetValue(szCommand, fn) Then Execute(szCommand.TrimEnd("."c), fn)
    End Sub

    Private Sub Execute(ByVal szTitle As String, ByVal fn As Func(Of Object))
        If mblnBusy Then Return
        mblnBusy = True
        EnableCommands(False)
        gblnCancel = False
        Try
            Dim varRet As Object = fn()
            If TypeOf varRet Is String AndAlso Len(varRet) <> 0 Then MsgBox(varRet, MsgBoxStyle.Exclamation, szTitle)
        Catch ex As Exception
            MsgBox(szTitle & ": " & ex.Message, MsgBoxStyle.Critical, szTitle)
        Finally
            mblnBusy = False
            EnableCommands(True)
            UpdateTitle()
            UpdateOutput()
        End Try
        If mblnCloseAfterCommand Then Close()
    End Sub

    Private Sub EnableCommands(ByVal blnEnabled As Boolean)
        For Each item As Object In mCommandItems
            item.Enabled = blnEnabled
        Next
        lstResults.Enabled = blnEnabled
    End Sub

    Private Sub CancelCommand()
        gblnCancel = True
        If mblnBusy Then SetStatus("Cancelling...")
    End Sub

    Private Function StimulateSelected() As Object
        If ItemList.ItemCount = 0 Then Return "The item list is empty."
        Dim varArgs() As Object = {ItemList.ItemIndex, 0, "", ""}
        Return CallExpArgs("Events", "OnStimulateSelected", varArgs)
    End Function

    ''' <summary>Shows the subject's window (OnExpShow) and runs the experiment from the selected row (OnStartExperiment).</summary>
    Private Function StartExperiment() As Object
        If ItemList.ItemCount = 0 Then Return "The item list is empty."
        Dim lRow As Integer = ItemList.ItemIndex
        Dim frm As frmExp = frmExp
        Dim varArgs() As Object = {INISettings.glExpType, INISettings.grectExp, frmExp.EXPFLAGS.None}
        CallExpArgs("Events", "OnExpShow", varArgs)
        If Not frm.Visible Then Return "" ' OnExpShow has told the user why
        Try
            ItemList.ItemIndex = lRow
            Return CallExp("Events", "OnStartExperiment", lRow)
        Finally
            If Not frm.IsDisposed Then
                If frm.WindowState = FormWindowState.Normal Then
                    INISettings.grectExp = New RECT With {.Left = frm.Left, .Top = frm.Top, .Width = frm.Width, .Height = frm.Height}
                End If
                frm.Hide()
            End If
        End Try
    End Function

    Private Function Disconnect() As Object
        Output.Disconnect()
        gblnConnectLeft = False
        gblnConnectRight = False
        Return CallExp("Events", "OnDisconnect")
    End Function

    ''' <summary>Asks for a file name; "" when the user cancels.</summary>
    Private Function AskFile(ByVal blnSave As Boolean, ByVal szFilter As String, Optional ByVal szFile As String = "") As String
        Dim dlg As FileDialog
        If blnSave Then dlg = New SaveFileDialog Else dlg = New OpenFileDialog
        Using dlg
            dlg.Filter = szFilter & "|All files (*.*)|*.*"
            If Len(szFile) <> 0 Then
                dlg.InitialDirectory = IO.Path.GetDirectoryName(szFile)
                dlg.FileName = IO.Path.GetFileName(szFile)
            End If
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return ""
            Return dlg.FileName
        End Using
    End Function

    ''' <summary>Opens or saves the settings file and remembers it in the options as the last one.</summary>
    Private Function OpenSaveSettings(ByVal blnSave As Boolean) As Object
        Dim szFile As String = AskFile(blnSave, "Settings (*.ini)|*.ini", INIOptions.gszLastSettings)
        If Len(szFile) = 0 Then Return ""
        Dim szErr As String = If(blnSave, INISettings.SaveSettings(szFile), INISettings.LoadSettings(szFile))
        If Len(szErr) <> 0 Then Return szErr
        INIOptions.gszLastSettings = szFile
        Return INIOptions.SaveOptions()
    End Function

    Private Function OpenSaveItemList(ByVal blnSave As Boolean) As Object
        Dim szFile As String = AskFile(blnSave, "Item lists (*.csv)|*.csv")
        If Len(szFile) = 0 Then Return ""
        If blnSave Then Return ItemList.SaveCSV(szFile)
        Dim szErr As String = ItemList.LoadCSV(szFile)
        ItemList.SetOptimalColWidth()
        Return szErr
    End Function

    ''' <summary>Shows a status line.</summary>
    Public Sub SetStatus(ByVal szText As String)
        lblStatus.Text = Replace(Replace(szText, vbCrLf, " "), vbLf, " ")
    End Sub

    ''' <summary>Sets the progress bar, 0..100.</summary>
    Public Sub SetProgressbar(ByVal sPercent As Single)
        prgMain.Value = CInt(Math.Max(0, Math.Min(100, sPercent)))
    End Sub

    ''' <summary>Output indicator of channel lChannel (0 left, 1 right): 1 busy, 0 idle.</summary>
    Public Sub SetOutputStatus(ByVal lChannel As Integer, ByVal lStatus As Integer)
        If lChannel < 0 Or lChannel > 1 Then Return
        mlOutputStatus(lChannel) = lStatus
        UpdateOutput()
    End Sub

    ''' <summary>Fills the result list with the ";"-separated entries of szList.</summary>
    Public Sub SetResultList(ByVal szList As String)
        lstResults.Items.Clear()
        For Each szEntry As String In Split(szList, ";")
            If Len(Trim(szEntry)) <> 0 Then lstResults.Items.Add(Trim(szEntry))
        Next
    End Sub

    ''' <summary>
    ''' Runs the result-list entry szEntry: calls the experiment's Result member named by the entry's letters
    ''' and digits ("Re-Calc Thr &amp; Std" -> ReCalcThrStd) and shows a non-empty returned text.
    ''' </summary>
    Friend Sub RunResult(ByVal szEntry As String)
        Dim szMember As New String(szEntry.Where(Function(c) Char.IsLetterOrDigit(c)).ToArray())
        Execute(szEntry, Function() CallExp("Result", szMember))
    End Sub

    Private Sub lstResults_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lstResults.MouseClick
        Dim lX As Integer = lstResults.IndexFromPoint(e.Location)
        If lX >= 0 Then RunResult(CStr(lstResults.Items(lX)))
    End Sub

    Private Sub lstResults_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles lstResults.KeyDown
        If e.KeyCode = Keys.Enter AndAlso lstResults.SelectedIndex >= 0 Then RunResult(CStr(lstResults.SelectedItem))
    End Sub

    ''' <summary>Shows the link (gblnConnectLeft/Right) and the busy state of each output channel.</summary>
    Private Sub UpdateOutput()
        Dim blnLink() As Boolean = {gblnConnectLeft, gblnConnectRight}
        For lX As Integer = 0 To 1
            Dim szText As String = IIf(lX = 0, "Left: ", "Right: ") & IIf(blnLink(lX), "linked", "off")
            If mlOutputStatus(lX) = 1 Then szText &= ", busy"
            lblOutput(lX).Text = szText
            If mlOutputStatus(lX) = 1 Then
                lblOutput(lX).BackColor = Color.Orange
            ElseIf blnLink(lX) Then
                lblOutput(lX).BackColor = Color.LightGreen
            Else
                lblOutput(lX).BackColor = SystemColors.Control
            End If
        Next
    End Sub

    Private Sub tmrLinks_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrLinks.Tick
        UpdateOutput()
    End Sub

    ''' <summary>Window title: the experiment type name and the settings file.</summary>
    Private Sub UpdateTitle()
        Dim szText As String = "ExpSuite"
        If INISettings.glExpType >= 0 AndAlso INISettings.glExpType <= GetUbound(gszExpTypeNames) Then
            If Len(gszExpTypeNames(INISettings.glExpType)) <> 0 Then szText &= " - " & gszExpTypeNames(INISettings.glExpType)
        End If
        If Len(INIOptions.gszLastSettings) <> 0 Then szText &= " [" & IO.Path.GetFileName(INIOptions.gszLastSettings) & "]"
        Text = szText
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        BindItemList()
        UpdateTitle()
        ItemList.SetOptimalColWidth()
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Escape And mblnBusy Then CancelCommand()
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If mblnBusy Then
            ' A handler is still running (it pumps messages): let it end first.
            gblnCancel = True
            mblnCloseAfterCommand = True
            e.Cancel = True
        End If
        MyBase.OnFormClosing(e)
    End Sub

    '--------------------------------------------------------------------------------------------------
    ' The item-list grid
    '--------------------------------------------------------------------------------------------------

    Private Sub BindItemList()
        If mItems Is ItemList Then Return
        mItems = ItemList
        mszColumns = Nothing
        mItems_ListChanged()
    End Sub

    ''' <summary>Builds the grid's columns when the item list's columns changed; then the rows.</summary>
    Private Sub mItems_ListChanged() Handles mItems.ListChanged
        If mItems Is Nothing Then Return
        Dim szColumns As String = ""
        For lX As Integer = 0 To mItems.ColCount - 1
            szColumns &= mItems.Column(lX).szName & "|" & CInt(mItems.Column(lX).lFlags) & vbTab
        Next
        mblnSync = True
        Try
            If szColumns <> mszColumns Then
                mszColumns = szColumns
                grdItems.RowCount = 0
                grdItems.Columns.Clear()
                grdItems.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Status", .HeaderText = "Status", .ReadOnly = True, .MinimumWidth = 70, .SortMode = DataGridViewColumnSortMode.NotSortable})
                For lX As Integer = 0 To mItems.ColCount - 1
                    Dim col As clsItemList.ItemColumn = mItems.Column(lX)
                    If (col.lFlags And clsItemList.ItemListFlags.ifHidden) = 0 Then
                        grdItems.Columns.Add(New DataGridViewTextBoxColumn With {.Name = col.szName, .HeaderText = col.szName, .ToolTipText = col.szUnit, .Tag = lX, .SortMode = DataGridViewColumnSortMode.NotSortable})
                    End If
                Next
                grdItems.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.ColumnHeader)
            End If
            If grdItems.RowCount <> mItems.ItemCount Then grdItems.RowCount = mItems.ItemCount
        Finally
            mblnSync = False
        End Try
        grdItems.Invalidate()
    End Sub

    Private Sub mItems_ItemChanged(ByVal lRow As Integer) Handles mItems.ItemChanged
        If lRow >= 0 And lRow < grdItems.RowCount Then grdItems.InvalidateRow(lRow)
    End Sub

    ''' <summary>Selects the current item's row (the selected range is left to the user).</summary>
    Private Sub mItems_IndexChanged() Handles mItems.IndexChanged
        Dim lRow As Integer = mItems.ItemIndex
        If mblnSync Or lRow < 0 Or lRow >= grdItems.RowCount Or grdItems.ColumnCount = 0 Then Return
        If grdItems.CurrentCell IsNot Nothing AndAlso grdItems.CurrentCell.RowIndex = lRow Then Return
        mblnSync = True
        Try
            Dim lCol As Integer = 0
            If grdItems.CurrentCell IsNot Nothing Then lCol = grdItems.CurrentCell.ColumnIndex
            grdItems.CurrentCell = grdItems.Rows(lRow).Cells(lCol)
        Catch ex As InvalidOperationException
            ' the cell being edited holds an invalid value: the selection stays
        Finally
            mblnSync = False
        End Try
    End Sub

    Private Sub mItems_OptimalColWidthRequested() Handles mItems.OptimalColWidthRequested
        grdItems.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
        For Each col As DataGridViewColumn In grdItems.Columns
            If col.Width > 300 Then col.Width = 300
        Next
    End Sub

    ''' <summary>The user's selection sets ItemIndex (current row) and SelectedItemFirst/Last.</summary>
    Private Sub grdItems_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles grdItems.SelectionChanged
        If mblnSync Or mItems Is Nothing OrElse grdItems.CurrentCell Is Nothing Then Return
        Dim lRow As Integer = grdItems.CurrentCell.RowIndex
        Dim lFirst As Integer = Integer.MaxValue, lLast As Integer = -1
        For Each cell As DataGridViewCell In grdItems.SelectedCells
            lFirst = Math.Min(lFirst, cell.RowIndex)
            lLast = Math.Max(lLast, cell.RowIndex)
        Next
        If lLast < 0 Then lFirst = lRow : lLast = lRow
        mItems.SelectedItemFirst = lFirst
        mItems.SelectedItemLast = lLast
        mblnSync = True
        mItems.ItemIndex = lRow
        mblnSync = False
    End Sub

    Private Sub grdItems_CellValueNeeded(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs) Handles grdItems.CellValueNeeded
        If mItems Is Nothing OrElse e.RowIndex >= mItems.ItemCount Then Return
        Dim varCol As Object = grdItems.Columns(e.ColumnIndex).Tag
        If varCol IsNot Nothing Then
            e.Value = mItems.ItemByIndex(e.RowIndex, CInt(varCol))
        Else
            Select Case mItems.ItemStatus(e.RowIndex)
                Case clsItemList.Status.Processing : e.Value = "Processing"
                Case clsItemList.Status.FinishedOK : e.Value = "OK"
                Case clsItemList.Status.FinishedError : e.Value = Trim("Error " & mItems.ItemMessage(e.RowIndex))
                Case Else : e.Value = ""
            End Select
        End If
    End Sub

    Private Sub grdItems_CellValuePushed(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs) Handles grdItems.CellValuePushed
        Dim varCol As Object = grdItems.Columns(e.ColumnIndex).Tag
        If varCol Is Nothing OrElse e.RowIndex >= mItems.ItemCount Then Return
        mItems.ItemByIndex(e.RowIndex, CInt(varCol)) = If(e.Value Is Nothing, "", CStr(e.Value))
    End Sub

    ''' <summary>Colours the rows by their status.</summary>
    Private Sub grdItems_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs) Handles grdItems.CellFormatting
        If mItems Is Nothing OrElse e.RowIndex < 0 OrElse e.RowIndex >= mItems.ItemCount Then Return
        Select Case mItems.ItemStatus(e.RowIndex)
            Case clsItemList.Status.Processing : e.CellStyle.BackColor = Color.LightYellow
            Case clsItemList.Status.FinishedOK : e.CellStyle.BackColor = Color.Honeydew
            Case clsItemList.Status.FinishedError : e.CellStyle.BackColor = Color.MistyRose
        End Select
    End Sub

    ''' <summary>Row numbers (1-based) in the row headers.</summary>
    Private Sub grdItems_RowPostPaint(ByVal sender As Object, ByVal e As DataGridViewRowPostPaintEventArgs) Handles grdItems.RowPostPaint
        Dim rc As New Rectangle(e.RowBounds.Left, e.RowBounds.Top, grdItems.RowHeadersWidth - 4, e.RowBounds.Height)
        TextRenderer.DrawText(e.Graphics, TStr(e.RowIndex + 1), grdItems.Font, rc, grdItems.RowHeadersDefaultCellStyle.ForeColor, TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)
    End Sub
End Class
