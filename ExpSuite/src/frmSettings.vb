Option Strict Off
Option Explicit On

''' <summary>Callback of the settings form without arguments.</summary>
Public Delegate Sub SettingsCallback()
''' <summary>Callback of the settings form for a change from lOld to lNew.</summary>
Public Delegate Sub SettingsChangeCallback(ByVal lOld As Integer, ByVal lNew As Integer)

''' <summary>
''' The settings dialog: experiment type, constants, variables, signal channels, audio, data directories.
''' The controls are built in code. OK checks and applies the values to INISettings and calls the OnSet
''' callback; Cancel discards them. gblnSettingsForm is True while the form is shown.
''' </summary>
Public Class frmSettings
    Inherits Form

    Friend tabSettings As New TabControl
    Friend tabExperiment As New TabPage("Experiment")
    Friend tabConstants As New TabPage("Constants")
    Friend tabVariables As New TabPage("Variables")
    Friend tabSignal As New TabPage("Signal")
    Friend tabAudio As New TabPage("Audio")
    Friend tabDirectories As New TabPage("Data Directories")
    Friend cmdOK As New Button With {.Text = "OK"}
    Friend cmdCancel As New Button With {.Text = "Cancel"}

    Friend cboExpType As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend txtPreStimBreak As New TextBox
    Friend txtPreStimVisu As New TextBox
    Friend txtPostStimVisu As New TextBox
    Friend txtInterStimBreak As New TextBox
    Friend txtRepetition As New TextBox
    Friend chkExpOnTop As New CheckBox With {.Text = "Keep the subject's window on top"}

    Friend grdConst As DataGridView = NewGrid("Value")
    Friend grdVar As DataGridView = NewGrid("Values (separated by "";"")")
    Friend grdDirs As DataGridView = NewGrid("Path")

    Friend lstChannelsL As New ListBox
    Friend lstChannelsR As New ListBox
    Friend cmdAddL As New Button With {.Text = "Add"}
    Friend cmdAddR As New Button With {.Text = "Add"}
    Friend cmdRemoveL As New Button With {.Text = "Remove"}
    Friend cmdRemoveR As New Button With {.Text = "Remove"}
    Friend lblAmp As New Label
    Friend txtAmpL As New TextBox
    Friend txtAmpR As New TextBox
    Friend lblOffset As New Label
    Friend txtOffsetL As New TextBox
    Friend txtOffsetR As New TextBox
    Friend lblTHR As New Label
    Friend lblMCL As New Label
    Friend lblPhDur As New Label
    Friend lblPhDurQuantized As New Label
    Friend lblSignal As New Label
    Friend lblPhDurL As New Label
    Friend lblPhDurR As New Label
    Friend lblBandwidth As New Label
    Friend lblCenterFreq As New Label
    Friend lblSPLOffset As New Label
    Friend txtPhDurL As New TextBox
    Friend txtPhDurR As New TextBox
    Friend txtTHRL As New TextBox
    Friend txtTHRR As New TextBox
    Friend txtMCLL As New TextBox
    Friend txtMCLR As New TextBox
    Friend txtBandwidthL As New TextBox
    Friend txtBandwidthR As New TextBox
    Friend txtCenterFreqL As New TextBox
    Friend txtCenterFreqR As New TextBox
    Friend txtSPLOffsetL As New TextBox
    Friend txtSPLOffsetR As New TextBox

    Friend cboOutput As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend txtSamplingRate As New TextBox
    Friend chkTriggerChannel As New CheckBox With {.Text = "Use the trigger channel"}
    Friend chkShowStimulus As New CheckBox With {.Text = "Show each electric stimulus"}

    ' The experiment registers its callbacks once (Events.OnLoad); they outlive a closed default instance.
    Private Shared mOnSet As SettingsCallback
    Private Shared mOnLoad As SettingsCallback
    Private Shared mOnChange As SettingsCallback
    Private Shared mOnExpType As SettingsChangeCallback
    Private Shared mOnOutputDevice As SettingsChangeCallback

    ''' <summary>
    ''' Maps each combo index to its type number, since unnamed types are left out. For example,
    ''' names "A", "", "C" give {0, 2}, so combo entry 1 stands for type 2.
    ''' </summary>
    Private mlTypes As New List(Of Integer)
    ''' <summary>
    ''' The type and output device chosen now, against the pair in force when the dialog opened. The
    ''' callbacks and OnFormClosed compare the two.
    ''' </summary>
    Private mlExpType As Integer
    Private mlOrigExpType As Integer
    Private mlOutput As Integer
    Private mlOrigOutput As Integer
    ''' <summary>
    ''' True while code fills the controls, so the change handlers neither store values nor raise
    ''' callbacks.
    ''' </summary>
    Private mblnFill As Boolean
    ''' <summary>
    ''' Set by OK. Without it, closing reports the type and device back to their originals.
    ''' </summary>
    Private mblnApplied As Boolean
    ''' <summary>Working copies of the channel lists, per side (0 = left, 1 = right).</summary>
    Private mPar(1) As List(Of FreqParameter)
    ''' <summary>
    ''' mlst and mtxt are indexed by side like mPar. Each mtxt row holds the seven fields in the
    ''' order of mszField, ParField and StoreField's cases.
    ''' </summary>
    Private mlst(1) As ListBox
    Private mtxt(1)() As TextBox
    Private Shared ReadOnly mszSide() As String = {"left", "right"}
    Private Shared ReadOnly mszField() As String = {"amplitude", "THR", "MCL", "phase duration", "bandwidth", "centre frequency", "SPL offset"}

    Public Sub New()
        Text = "Settings"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(560, 520)
        tabSettings.SetBounds(5, 5, 550, 470)
        tabSettings.TabPages.AddRange(New TabPage() {tabExperiment, tabConstants, tabVariables, tabSignal, tabAudio, tabDirectories})
        cmdOK.SetBounds(370, 485, 85, 26)
        cmdCancel.SetBounds(465, 485, 85, 26)
        Controls.AddRange(New Control() {tabSettings, cmdOK, cmdCancel})
        AcceptButton = cmdOK
        CancelButton = cmdCancel

        AddRow(tabExperiment, 0, "Experiment type:", cboExpType, 300)
        AddRow(tabExperiment, 1, "Pre-stimulus break (ms):", txtPreStimBreak)
        AddRow(tabExperiment, 2, "Pre-stimulus visual cue (ms):", txtPreStimVisu)
        AddRow(tabExperiment, 3, "Post-stimulus visual cue (ms):", txtPostStimVisu)
        AddRow(tabExperiment, 4, "Inter-stimulus break (ms):", txtInterStimBreak)
        AddRow(tabExperiment, 5, "Repetitions:", txtRepetition)
        AddRow(tabExperiment, 6, "", chkExpOnTop, 300)
        tabConstants.Controls.Add(grdConst)
        tabVariables.Controls.Add(grdVar)
        tabDirectories.Controls.Add(grdDirs)
        ' Only name and path are shown for directories; the unit and description columns stay
        ' hidden.
        grdDirs.Columns(2).Visible = False
        grdDirs.Columns(3).Visible = False
        grdDirs.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

        mlst(0) = lstChannelsL : mlst(1) = lstChannelsR
        mtxt(0) = New TextBox() {txtAmpL, txtTHRL, txtMCLL, txtPhDurL, txtBandwidthL, txtCenterFreqL, txtSPLOffsetL}
        mtxt(1) = New TextBox() {txtAmpR, txtTHRR, txtMCLR, txtPhDurR, txtBandwidthR, txtCenterFreqR, txtSPLOffsetR}
        Dim lblCh As Label() = {New Label With {.Text = "Left channels"}, New Label With {.Text = "Right channels"}}
        Dim cmdAdd As Button() = {cmdAddL, cmdAddR}
        Dim cmdRemove As Button() = {cmdRemoveL, cmdRemoveR}
        For lSide As Integer = 0 To 1
            Dim lX As Integer = 190 + lSide * 150
            lblCh(lSide).SetBounds(lX, 8, 130, 18)
            mlst(lSide).SetBounds(lX, 28, 130, 70)
            cmdAdd(lSide).SetBounds(lX, 100, 62, 24)
            cmdRemove(lSide).SetBounds(lX + 68, 100, 62, 24)
            tabSignal.Controls.AddRange(New Control() {lblCh(lSide), mlst(lSide), cmdAdd(lSide), cmdRemove(lSide)})
            ' Per-iteration copies, so each handler keeps its own side and field.
            Dim lS As Integer = lSide
            AddHandler mlst(lSide).SelectedIndexChanged, Sub() ShowChannel(lS)
            AddHandler cmdAdd(lSide).Click, Sub() AddChannel(lS)
            AddHandler cmdRemove(lSide).Click, Sub() RemoveChannel(lS)
            For lF As Integer = 0 To 6
                Dim lFi As Integer = lF
                ' Typing into a channel field stores the value in that side's working copy at
                ' once.
                AddHandler mtxt(lSide)(lF).TextChanged, Sub() StoreField(lS, lFi)
            Next
        Next
        AddSignalRow(0, lblAmp, "Amplitude (dB)", txtAmpL, txtAmpR)
        AddSignalRow(1, lblSignal, "Electric signal:", Nothing, Nothing)
        AddSignalRow(2, lblTHR, "THR", txtTHRL, txtTHRR)
        AddSignalRow(3, lblMCL, "MCL", txtMCLL, txtMCLR)
        AddSignalRow(4, lblPhDur, "Phase duration", txtPhDurL, txtPhDurR)
        AddSignalRow(5, lblPhDurQuantized, "(of one phase)", Nothing, Nothing)
        lblPhDurL.Text = "µs" : lblPhDurR.Text = "µs"
        ' The µs labels sit just right of the 90 px phase-duration boxes at 190 and 340.
        lblPhDurL.SetBounds(283, txtPhDurL.Top + 3, 40, 20)
        lblPhDurR.SetBounds(433, txtPhDurR.Top + 3, 40, 20)
        tabSignal.Controls.AddRange(New Control() {lblPhDurL, lblPhDurR})
        AddSignalRow(6, lblBandwidth, "Bandwidth", txtBandwidthL, txtBandwidthR)
        AddSignalRow(7, lblCenterFreq, "Centre frequency", txtCenterFreqL, txtCenterFreqR)
        AddSignalRow(8, lblSPLOffset, "SPL offset (dB)", txtSPLOffsetL, txtSPLOffsetR)
        AddSignalRow(9, lblOffset, "Time offset", txtOffsetL, txtOffsetR)

        AddRow(tabAudio, 0, "Output device:", cboOutput, 300)
        ' The combo lists the GENMODE names in value order. Start, OutputChanged and OKClick treat
        ' a name's index as its value.
        cboOutput.Items.AddRange([Enum].GetNames(GetType(STIM.GENMODE)))
        AddRow(tabAudio, 1, "Sampling rate (Hz):", txtSamplingRate)
        AddRow(tabAudio, 2, "", chkTriggerChannel, 300)
        AddRow(tabAudio, 3, "", chkShowStimulus, 300)

        AddHandler cboExpType.SelectedIndexChanged, AddressOf ExpTypeChanged
        AddHandler cboOutput.SelectedIndexChanged, AddressOf OutputChanged
        AddHandler cmdOK.Click, AddressOf OKClick
        AddHandler cmdCancel.Click, Sub() Close()
        ' Hooked last, after every tab is built, so each text box, check box and grid on any page
        ' raises the change callback.
        HookChanges(Me)
    End Sub

    Public Sub SetOnSetCallback(ByVal cb As SettingsCallback)
        mOnSet = cb
    End Sub

    Public Sub SetOnLoadCallback(ByVal cb As SettingsCallback)
        mOnLoad = cb
    End Sub

    Public Sub SetOnChangeCallback(ByVal cb As SettingsCallback)
        mOnChange = cb
    End Sub

    Public Sub SetOnExpTypeCallback(ByVal cb As SettingsChangeCallback)
        mOnExpType = cb
    End Sub

    Public Sub SetOnOutputDeviceChangeCallback(ByVal cb As SettingsChangeCallback)
        mOnOutputDevice = cb
    End Sub

    ''' <summary>Refreshes the constants shown.</summary>
    Public Sub UpdateConstants()
        ' Wrapped in the fill flag so the refill raises no change callback.
        mblnFill = True
        FillGrid(grdConst, True, False)
        mblnFill = False
    End Sub

    ''' <summary>
    ''' Checks szValue against the flags and limits of a constant or variable (each space-separated
    ''' element when vfVectorized). Returns "" or what is wrong with it.
    ''' </summary>
    Friend Shared Function CheckValue(ByVal szValue As String, ByVal Flags As VariableFlags, Optional ByVal dMin As Double = 0, Optional ByVal dMax As Double = 0) As String
        ' All numeric flags together. A value with none of them is accepted as any non-empty text.
        Const vfNumber As VariableFlags = VariableFlags.vfNumeric Or VariableFlags.vfInteger Or VariableFlags.vfDouble Or VariableFlags.vfNonNegative Or VariableFlags.vfNonZero Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit Or VariableFlags.vfBounded
        szValue = Trim(szValue & "")
        ' An empty value fails only when it is required.
        If Len(szValue) = 0 Then Return IIf((Flags And VariableFlags.vfRequired) <> 0, "a value is required.", "")
        If (Flags And vfNumber) = 0 Then Return ""
        ' Vectorized values are split on single spaces. The empty pieces from double spaces are
        ' skipped below, so "1  2" checks 1 and 2.
        Dim aszX() As String = IIf((Flags And VariableFlags.vfVectorized) <> 0, Split(szValue, " "), New String() {szValue})
        For Each szX As String In aszX
            Dim dX As Double
            If Len(szX) = 0 And aszX.Length > 1 Then Continue For
            ' Parsed with invariant culture, so "1,5" is refused as not a number while "1.5"
            ' passes.
            If Not Double.TryParse(szX, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dX) Then Return """" & szX & """ is not a number."
            ' For example, "1.5" with vfInteger gives "1.5 is not a whole number."
            If (Flags And VariableFlags.vfInteger) <> 0 And dX <> Math.Round(dX) Then Return TStr(dX) & " is not a whole number."
            If (Flags And VariableFlags.vfNonNegative) <> 0 And dX < 0 Then Return "the value must not be negative."
            If (Flags And VariableFlags.vfNonZero) <> 0 And dX = 0 Then Return "the value must not be zero."
            ' vfBounded applies both limits, while vfMinLimit and vfMaxLimit each apply only their
            ' own. Both limits default to 0.
            If (Flags And (VariableFlags.vfMinLimit Or VariableFlags.vfBounded)) <> 0 And dX < dMin Then Return "the value must be at least " & TStr(dMin) & "."
            If (Flags And (VariableFlags.vfMaxLimit Or VariableFlags.vfBounded)) <> 0 And dX > dMax Then Return "the value must be at most " & TStr(dMax) & "."
        Next
        Return ""
    End Function

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' Start is guarded by gblnSettingsForm. The first show raises both Load and
        ' VisibleChanged, but fills the controls only once.
        Start()
    End Sub

    ''' <summary>A dialog shown again (not disposed) loads its values again.</summary>
    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        MyBase.OnVisibleChanged(e)
        ' gblnSettingsForm is cleared on close, so a later show of the same instance fills the
        ' controls again.
        If Visible And Not gblnSettingsForm Then Start()
    End Sub

    ''' <summary>Without OK, a changed type or output device is reported back to the experiment as changed again.</summary>
    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        If Not mblnApplied Then
            ' Called with the pair swapped, current then original, so the experiment undoes a
            ' change made through the combos. After OK the two agree and nothing is sent.
            If mlExpType <> mlOrigExpType And mOnExpType IsNot Nothing Then mOnExpType(mlExpType, mlOrigExpType)
            If mlOutput <> mlOrigOutput And mOnOutputDevice IsNot Nothing Then mOnOutputDevice(mlOutput, mlOrigOutput)
        End If
        ' Reset for the next show of this instance.
        mlExpType = mlOrigExpType
        mlOutput = mlOrigOutput
        gblnSettingsForm = False
        MyBase.OnFormClosed(e)
    End Sub

    Private Sub Start()
        If gblnSettingsForm Then Return
        gblnSettingsForm = True
        mblnApplied = False
        ' The experiment's load callback runs before anything is read, so the definitions it sets
        ' up are the ones shown.
        If mOnLoad IsNot Nothing Then mOnLoad()
        ' Everything below sets controls whose change handlers must stay silent; the flag is
        ' cleared at the end.
        mblnFill = True
        cboExpType.Items.Clear()
        mlTypes.Clear()
        For lX As Integer = 0 To GetUbound(gszExpTypeNames)
            If Len(gszExpTypeNames(lX)) <> 0 Then
                mlTypes.Add(lX)
                cboExpType.Items.Add(gszExpTypeNames(lX))
            End If
        Next
        mlExpType = glExpType : mlOrigExpType = glExpType
        ' A type without a listed name gives -1 here and leaves the combo empty.
        cboExpType.SelectedIndex = mlTypes.IndexOf(glExpType)
        txtPreStimBreak.Text = TStr(glPreStimBreak)
        txtPreStimVisu.Text = TStr(glPreStimVisu)
        txtPostStimVisu.Text = TStr(glPostStimVisu)
        txtInterStimBreak.Text = TStr(glInterStimBreak)
        txtRepetition.Text = TStr(glRepetition)
        chkExpOnTop.Checked = gblnExpOnTop
        FillGrid(grdConst, True, False)
        FillGrid(grdVar, False, False)
        ' Fresh lists, so channel edits touch only these copies until OK.
        mPar(0) = New List(Of FreqParameter)
        mPar(1) = New List(Of FreqParameter)
        If gfreqParL IsNot Nothing Then mPar(0).AddRange(gfreqParL)
        If gfreqParR IsNot Nothing Then mPar(1).AddRange(gfreqParR)
        ListChannels(0) : ListChannels(1)
        txtOffsetL.Text = TStr(glOffsetL)
        txtOffsetR.Text = TStr(glOffsetR)
        mlOutput = gStimOutput : mlOrigOutput = gStimOutput
        cboOutput.SelectedIndex = gStimOutput
        txtSamplingRate.Text = TStr(glSamplingRate)
        chkTriggerChannel.Checked = gblnUseTriggerChannel
        chkShowStimulus.Checked = gblnShowStimulus
        grdDirs.Rows.Clear()
        ' Tag -1 tells the work directory apart from the data directories, whose Tag is their
        ' index. OKClick writes each row back by that Tag.
        grdDirs.Rows(grdDirs.Rows.Add("Work Directory", STIM.WorkDir)).Tag = -1
        For lX As Integer = 0 To DataDirectory.Count - 1
            grdDirs.Rows(grdDirs.Rows.Add(DataDirectory.Name(lX), DataDirectory.Path(lX))).Tag = lX
        Next
        mblnFill = False
    End Sub

    ''' <summary>
    ''' Lists the constants (without the hidden ones) or the variables; blnKeep keeps the values typed so far,
    ''' e.g. after the experiment changed the definitions for a new type.
    ''' </summary>
    Private Sub FillGrid(ByVal grd As DataGridView, ByVal blnConst As Boolean, ByVal blnKeep As Boolean)
        ' Keyed by the definition's index rather than the row, so a typed value stays with its
        ' definition when rows come and go in a refill.
        Dim szTyped As New Dictionary(Of Integer, String)
        If blnKeep Then
            For Each row As DataGridViewRow In grd.Rows
                szTyped(row.Tag) = CStr(row.Cells(1).Value & "")
            Next
        End If
        grd.Rows.Clear()
        For lX As Integer = 0 To GetUbound(IIf(blnConst, gconstExp, gvarExp))
            Dim szName As String, szUnit As String, szDesc As String, szValue As String, Flags As VariableFlags
            If blnConst Then
                With gconstExp(lX)
                    szName = .szName : szUnit = .szUnit : szDesc = .szDescription : Flags = .Flags
                    szValue = TStr(.varValue)
                End With
            Else
                With gvarExp(lX)
                    szName = .szName : szUnit = .szUnit : szDesc = .szDescription : Flags = .Flags
                    ' Variable values are shown joined with ";", the separator OKClick splits on.
                    szValue = IIf(.varValue Is Nothing, "", Join(.varValue, ";"))
                End With
            End If
            ' Unnamed and hidden definitions get no row, so row number and definition index can
            ' differ; row.Tag keeps the index.
            If Len(szName) = 0 Or (Flags And VariableFlags.vfHidden) <> 0 Then Continue For
            If szTyped.ContainsKey(lX) Then szValue = szTyped(lX)
            Dim row As DataGridViewRow = grd.Rows(grd.Rows.Add(szName, szValue, szUnit, szDesc))
            row.Tag = lX
            ' Disabled definitions show greyed and cannot be edited.
            row.ReadOnly = (Flags And VariableFlags.vfDisabled) <> 0
            If row.ReadOnly Then row.DefaultCellStyle.ForeColor = SystemColors.GrayText
        Next
    End Sub

    Private Sub ListChannels(ByVal lSide As Integer)
        mlst(lSide).Items.Clear()
        For lX As Integer = 1 To mPar(lSide).Count
            mlst(lSide).Items.Add("Channel " & TStr(lX))
        Next
        ' Selecting the last channel raises SelectedIndexChanged, which shows it. An empty list
        ' calls ShowChannel directly to clear and disable the fields.
        If mPar(lSide).Count > 0 Then mlst(lSide).SelectedIndex = mPar(lSide).Count - 1 Else ShowChannel(lSide)
    End Sub

    ''' <summary>Shows the fields of the selected channel of side lSide; without a channel the fields are disabled.</summary>
    Private Sub ShowChannel(ByVal lSide As Integer)
        Dim lCh As Integer = mlst(lSide).SelectedIndex
        ' The flag is saved and restored rather than cleared, so a call inside Start's fill leaves
        ' it set for the rest of Start.
        Dim blnFill As Boolean = mblnFill
        ' Setting Text fires StoreField and the change callback; the flag keeps both quiet.
        mblnFill = True
        For lF As Integer = 0 To 6
            mtxt(lSide)(lF).Enabled = lCh >= 0
            mtxt(lSide)(lF).Text = If(lCh >= 0, TStr(ParField(mPar(lSide)(lCh), lF)), "")
        Next
        mblnFill = blnFill
    End Sub

    ''' <summary>A new channel starts from the experiment's signal defaults of its side.</summary>
    Private Sub AddChannel(ByVal lSide As Integer)
        mPar(lSide).Add(gSignalDefault(lSide))
        ListChannels(lSide)
        RaiseChange()
    End Sub

    Private Sub RemoveChannel(ByVal lSide As Integer)
        If mlst(lSide).SelectedIndex < 0 Then Return
        ' Removing a channel renumbers the later ones, and the last remaining channel becomes
        ' selected.
        mPar(lSide).RemoveAt(mlst(lSide).SelectedIndex)
        ListChannels(lSide)
        RaiseChange()
    End Sub

    ''' <summary>Keeps a field typed into the selected channel (numbers only; OK refuses the rest).</summary>
    Private Sub StoreField(ByVal lSide As Integer, ByVal lField As Integer)
        Dim lCh As Integer = mlst(lSide).SelectedIndex
        If mblnFill Or lCh < 0 Then Return
        ' Text that is not a number leaves the stored value as it was; CheckAll refuses it on OK.
        If Len(CheckValue(mtxt(lSide)(lField).Text, VariableFlags.vfRequired Or VariableFlags.vfNumeric)) = 0 Then
            Dim fp As FreqParameter = mPar(lSide)(lCh)
            ' Val reads the leading number, with a point as decimal separator.
            Dim sX As Single = CSng(Val(mtxt(lSide)(lField).Text))
            Select Case lField
                Case 0 : fp.sAmp = sX
                Case 1 : fp.sTHR = sX
                Case 2 : fp.sMCL = sX
                Case 3 : fp.sPhDur = sX
                Case 4 : fp.sBandwidth = sX
                Case 5 : fp.sCenterFreq = sX
                Case 6 : fp.sSPLOffset = sX
            End Select
            ' The changed copy is written back into the list, which is needed when FreqParameter
            ' is a structure, because the list then hands out copies.
            mPar(lSide)(lCh) = fp
        End If
    End Sub

    Private Shared Function ParField(ByVal fp As FreqParameter, ByVal lField As Integer) As Single
        Return (New Single() {fp.sAmp, fp.sTHR, fp.sMCL, fp.sPhDur, fp.sBandwidth, fp.sCenterFreq, fp.sSPLOffset})(lField)
    End Function

    Private Sub ExpTypeChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Ignored while filling, and while nothing is selected.
        If mblnFill Or cboExpType.SelectedIndex < 0 Then Return
        Dim lOld As Integer = mlExpType
        mlExpType = mlTypes(cboExpType.SelectedIndex)
        ' Reselecting the same type does nothing.
        If lOld = mlExpType Then Return
        If mOnExpType IsNot Nothing Then mOnExpType(lOld, mlExpType)
        ' The callback may have changed the constants and variables for the new type, so the grids
        ' are refilled and the typed values kept.
        RefreshDefinitions()
    End Sub

    Private Sub OutputChanged(ByVal sender As Object, ByVal e As EventArgs)
        If mblnFill Or cboOutput.SelectedIndex < 0 Then Return
        Dim lOld As Integer = mlOutput
        ' The combo index is taken as the device number.
        mlOutput = cboOutput.SelectedIndex
        If lOld = mlOutput Then Return
        If mOnOutputDevice IsNot Nothing Then mOnOutputDevice(lOld, mlOutput)
        RefreshDefinitions()
    End Sub

    ''' <summary>Shows the definitions the experiment may have changed in a callback, keeping the values typed.</summary>
    Private Sub RefreshDefinitions()
        mblnFill = True
        FillGrid(grdConst, True, True)
        FillGrid(grdVar, False, True)
        mblnFill = False
        RaiseChange()
    End Sub

    Private Sub HookChanges(ByVal ctl As Control)
        For Each c As Control In ctl.Controls
            If TypeOf c Is TextBox Then AddHandler c.TextChanged, Sub() RaiseChange()
            If TypeOf c Is CheckBox Then AddHandler DirectCast(c, CheckBox).CheckedChanged, Sub() RaiseChange()
            If TypeOf c Is DataGridView Then AddHandler DirectCast(c, DataGridView).CellValueChanged, Sub() RaiseChange()
            ' Recursive, so controls inside tab pages are reached too.
            HookChanges(c)
        Next
    End Sub

    Private Sub RaiseChange()
        ' Quiet while mblnFill is set, so only user edits reach the experiment.
        If Not mblnFill And mOnChange IsNot Nothing Then mOnChange()
    End Sub

    ''' <summary>Returns "" when every value may be applied, else the first refusal (and shows its tab).</summary>
    Private Function CheckAll() As String
        Dim szErr As String
        Dim txt() As TextBox = {txtPreStimBreak, txtPreStimVisu, txtPostStimVisu, txtInterStimBreak, txtRepetition, txtSamplingRate}
        Dim szTxt() As String = {"Pre-stimulus break", "Pre-stimulus visual cue", "Post-stimulus visual cue", "Inter-stimulus break", "Repetitions", "Sampling rate"}
        For lX As Integer = 0 To txt.Length - 1
            ' All six must be whole and not negative. Only the sampling rate, index 5, must also
            ' be non-zero, so 0 repetitions passes.
            szErr = CheckValue(txt(lX).Text, VariableFlags.vfRequired Or VariableFlags.vfInteger Or VariableFlags.vfNonNegative Or IIf(lX = 5, VariableFlags.vfNonZero, 0))
            ' The field's parent is the Experiment or Audio tab, which Refuse brings to the front.
            If Len(szErr) <> 0 Then Return Refuse(txt(lX).Parent, szTxt(lX) & ": " & szErr)
        Next
        For lSide As Integer = 0 To 1
            For lF As Integer = 0 To 6
                ' Channel fields are required numbers only while a channel of that side is
                ' selected; without one they pass with flags 0.
                szErr = CheckValue(mtxt(lSide)(lF).Text, IIf(mlst(lSide).SelectedIndex >= 0, VariableFlags.vfRequired Or VariableFlags.vfNumeric, 0))
                If Len(szErr) <> 0 Then Return Refuse(tabSignal, "Signal, " & mszSide(lSide) & " " & mszField(lF) & ": " & szErr)
            Next
            ' Both time offsets must be whole numbers; negatives are allowed.
            szErr = CheckValue(IIf(lSide = 0, txtOffsetL, txtOffsetR).Text, VariableFlags.vfRequired Or VariableFlags.vfInteger)
            If Len(szErr) <> 0 Then Return Refuse(tabSignal, "Signal, " & mszSide(lSide) & " time offset: " & szErr)
        Next
        For Each row As DataGridViewRow In grdConst.Rows
            With gconstExp(row.Tag)
                Dim szV As String = Trim(row.Cells(1).Value & "")
                szErr = CheckValue(szV, .Flags, .dMin, .dMax)
                ' Only a changed constant is refused, so a value left as it was passes even if it
                ' breaks its own flags.
                If szV <> TStr(.varValue) And Len(szErr) <> 0 Then Return Refuse(tabConstants, "Constant """ & .szName & """: " & szErr)
            End With
        Next
        For Each row As DataGridViewRow In grdVar.Rows
            With gvarExp(row.Tag)
                ' Unchanged variables are skipped; a changed one is checked element by element.
                If Trim(row.Cells(1).Value & "") = IIf(.varValue Is Nothing, "", Join(.varValue, ";")) Then Continue For
                Dim aszV() As String = Split(Trim(row.Cells(1).Value & ""), ";")
                ' For example, "1;2;x" with a numeric flag stops at "x". A trailing ";" gives an
                ' empty element, which is refused only when the variable is required.
                For Each szV As String In aszV
                    szErr = CheckValue(szV, .Flags, .dMin, .dMax)
                    If Len(szErr) <> 0 Then Return Refuse(tabVariables, "Variable """ & .szName & """: " & szErr)
                Next
            End With
        Next
        Return ""
    End Function

    Private Function Refuse(ByVal tab As Control, ByVal szErr As String) As String
        ' Selecting the tab shows the user the field named in the message.
        If TypeOf tab Is TabPage Then tabSettings.SelectedTab = tab
        Return szErr
    End Function

    Private Sub OKClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim szErr As String = CheckAll()
        If Len(szErr) <> 0 Then
            MsgBox(szErr, MsgBoxStyle.Exclamation, "Settings")
            Return
        End If
        glExpType = mlExpType
        glPreStimBreak = CInt(Val(txtPreStimBreak.Text))
        glPreStimVisu = CInt(Val(txtPreStimVisu.Text))
        glPostStimVisu = CInt(Val(txtPostStimVisu.Text))
        glInterStimBreak = CInt(Val(txtInterStimBreak.Text))
        glRepetition = CInt(Val(txtRepetition.Text))
        gblnExpOnTop = chkExpOnTop.Checked
        For Each row As DataGridViewRow In grdConst.Rows
            Dim szV As String = Trim(row.Cells(1).Value & "")
            ' A constant is written only when its text differs from the stored value, so untouched
            ' constants keep their stored value object.
            If szV <> TStr(gconstExp(row.Tag).varValue) Then gconstExp(row.Tag).varValue = szV
        Next
        For Each row As DataGridViewRow In grdVar.Rows
            Dim szV As String = Trim(row.Cells(1).Value & "")
            With gvarExp(row.Tag)
                If szV = IIf(.varValue Is Nothing, "", Join(.varValue, ";")) Then Continue For
                ' An emptied variable becomes Nothing. Otherwise each ";"-separated part is stored
                ' trimmed, e.g. " 1; 2 " gives {"1", "2"}.
                If Len(szV) = 0 Then
                    .varValue = Nothing
                Else
                    .varValue = Split(szV, ";").Select(Function(sz) Trim(sz)).ToArray()
                End If
            End With
        Next
        ' A side with no channels stores Nothing rather than an empty array.
        gfreqParL = IIf(mPar(0).Count = 0, Nothing, mPar(0).ToArray())
        gfreqParR = IIf(mPar(1).Count = 0, Nothing, mPar(1).ToArray())
        glOffsetL = CInt(Val(txtOffsetL.Text))
        glOffsetR = CInt(Val(txtOffsetR.Text))
        gStimOutput = CType(mlOutput, STIM.GENMODE)
        glSamplingRate = CInt(Val(txtSamplingRate.Text))
        gblnUseTriggerChannel = chkTriggerChannel.Checked
        gblnShowStimulus = chkShowStimulus.Checked
        For Each row As DataGridViewRow In grdDirs.Rows
            ' Tag -1 marks the work directory row; every other row writes back to its data
            ' directory.
            If row.Tag < 0 Then STIM.WorkDir = Trim(row.Cells(1).Value & "") Else DataDirectory.Path(row.Tag) = Trim(row.Cells(1).Value & "")
        Next
        mblnApplied = True
        ' The originals now equal the choice, so OnFormClosed reports nothing back.
        mlOrigExpType = mlExpType
        mlOrigOutput = mlOutput
        ' The experiment's OnSet callback runs only after every global is written.
        If mOnSet IsNot Nothing Then mOnSet()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>A grid of name, value, unit and description; only the value column is editable.</summary>
    Private Shared Function NewGrid(ByVal szValueCaption As String) As DataGridView
        ' Shared because field initializers call it before the constructor body runs.
        Dim grd As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.CellSelect}
        grd.Columns.Add("Name", "Name")
        grd.Columns.Add("Value", szValueCaption)
        grd.Columns.Add("Unit", "Unit")
        grd.Columns.Add("Description", "Description")
        ' Only the value column, index 1, is editable.
        grd.Columns(0).ReadOnly = True : grd.Columns(2).ReadOnly = True : grd.Columns(3).ReadOnly = True
        grd.Columns(0).Width = 150 : grd.Columns(1).Width = 150 : grd.Columns(2).Width = 60 : grd.Columns(3).Width = 400
        Return grd
    End Function

    Private Sub AddRow(ByVal page As Control, ByVal lRow As Integer, ByVal szCaption As String, ByVal ctl As Control, Optional ByVal lWidth As Integer = 100)
        Dim lbl As New Label With {.Text = szCaption}
        lbl.SetBounds(10, 13 + lRow * 30, 190, 20)
        ' Rows are 30 px apart, and the label sits 3 px lower to line up with the control's text.
        ctl.SetBounds(205, 10 + lRow * 30, lWidth, 22)
        page.Controls.Add(lbl)
        page.Controls.Add(ctl)
    End Sub

    ''' <summary>A row of the Signal tab: caption, then the left and right field (Nothing for a caption alone).</summary>
    Private Sub AddSignalRow(ByVal lRow As Integer, ByVal lbl As Label, ByVal szCaption As String, ByVal ctlL As Control, ByVal ctlR As Control)
        ' Signal rows start at y 135, below the channel lists and their buttons, and are 29 px
        ' apart.
        Dim lY As Integer = 135 + lRow * 29
        lbl.Text = szCaption
        lbl.SetBounds(10, lY + 3, 175, 20)
        tabSignal.Controls.Add(lbl)
        ' A caption-only row adds no fields.
        If ctlL Is Nothing Then Return
        ctlL.SetBounds(190, lY, 90, 22)
        ctlR.SetBounds(340, lY, 90, 22)
        tabSignal.Controls.AddRange(New Control() {ctlL, ctlR})
    End Sub
End Class
