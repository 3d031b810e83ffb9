Option Strict Off
Option Explicit On

''' <summary>
''' The subject's window: shows the screens of a trial and takes the responses (buttons, keys, gamepad).
''' </summary>
Public Class frmExp
    Inherits Form

    ''' <summary>Flags of Init.</summary>
    <Flags()> Public Enum EXPFLAGS
        None = 0
    End Enum

    ''' <summary>Response codes beside the answers 0..AFC-1, and screens of ShowStimScreen.</summary>
    Public Enum MButton
        Iblank = -1
        Istart = 256
        Inext = 257
        Icancel = 258
        Ioff = 259
        Ipause = 260
    End Enum

    Friend lblProgressText As New Label
    Friend Mode5TrackBar As New TrackBar
    Friend WithEvents _cmdResponse_8 As New Button
    Friend _lblVisu_8 As New Label
    Friend WithEvents _cmdResponse_8a0 As New Button
    Friend WithEvents _cmdResponse_8b0 As New Button
    Friend WithEvents _cmdResponse_8c0 As New Button
    Friend WithEvents _cmdResponse_8d0 As New Button
    Friend WithEvents _cmdResponse_8e0 As New Button
    Friend WithEvents _cmdResponse_8f0 As New Button
    Friend WithEvents _cmdResponse_8g0 As New Button
    Friend WithEvents _cmdResponse_8h0 As New Button
    Friend WithEvents _cmdResponse_8i0 As New Button
    Friend WithEvents _cmdResponse_8j0 As New Button
    Friend WithEvents _cmdResponse_8a1 As New Button
    Friend WithEvents _cmdResponse_8b1 As New Button
    Friend WithEvents _cmdResponse_8c1 As New Button
    Friend WithEvents _cmdResponse_8d1 As New Button
    Friend WithEvents _cmdResponse_8e1 As New Button
    Friend WithEvents _cmdResponse_8f1 As New Button
    Friend WithEvents _cmdResponse_8g1 As New Button
    Friend WithEvents _cmdResponse_8h1 As New Button
    Friend WithEvents _cmdResponse_8i1 As New Button
    Friend WithEvents _cmdResponse_8j1 As New Button
    Friend WithEvents _cmdResponse_8a2 As New Button
    Friend WithEvents _cmdResponse_8b2 As New Button
    Friend WithEvents _cmdResponse_8c2 As New Button
    Friend WithEvents _cmdResponse_8d2 As New Button
    Friend WithEvents _cmdResponse_8e2 As New Button
    Friend WithEvents _cmdResponse_8f2 As New Button
    Friend WithEvents _cmdResponse_8g2 As New Button
    Friend WithEvents _cmdResponse_8h2 As New Button
    Friend WithEvents _cmdResponse_8i2 As New Button
    Friend WithEvents _cmdResponse_8j2 As New Button
    Friend WithEvents _cmdResponse_8a3 As New Button
    Friend WithEvents _cmdResponse_8b3 As New Button
    Friend WithEvents _cmdResponse_8c3 As New Button
    Friend WithEvents _cmdResponse_8d3 As New Button
    Friend WithEvents _cmdResponse_8e3 As New Button
    Friend WithEvents _cmdResponse_8f3 As New Button
    Friend WithEvents _cmdResponse_8g3 As New Button
    Friend WithEvents _cmdResponse_8h3 As New Button
    Friend WithEvents _cmdResponse_8i3 As New Button
    Friend WithEvents _cmdResponse_8j3 As New Button

    Private pnlContent As New Panel
    Private lblRequest As New Label
    Private lblMessage As New Label
    Private pbProgress As New ProgressBar
    ''' <summary>The 40 word buttons of mode 8, group by group (index = group * 10 + letter a..j).</summary>
    Private mcmdWords() As Button
    ''' <summary>Answer buttons 0..AFC-1 and cue labels 0..IFC-1 of the current mode.</summary>
    Private mcmdAnswers() As Button = {}
    Private mlblVisu() As Label = {}
    Private maszVisu() As String = {}
    Private mlMode As Integer
    Private mlAFC As Integer
    Private malKeys() As Integer
    Private mlStartKey As Integer = 32
    Private mlNextKey As Integer = 32
    Private malButtons() As Integer
    Private mlStartButton As Integer = -1
    Private mlNextButton As Integer = -1
    ''' <summary>Gamepad buttons held at the last poll.</summary>
    Private mlPadButtons As Integer
    Private mblnEnabled As Boolean
    Private mblnStartScreen As Boolean
    Private mblnAbort As Boolean
    Private mdtAbort As Date
    Private mqResponses As New Queue(Of KeyValuePair(Of Integer, Date))

    Public Sub New()
        Text = "Experiment"
        KeyPreview = True
        StartPosition = FormStartPosition.Manual
        Font = New Font(Font.FontFamily, 12)
        lblRequest.Font = New Font(Font.FontFamily, 16)
        lblMessage.Font = lblRequest.Font
        lblRequest.TextAlign = ContentAlignment.MiddleCenter
        lblMessage.TextAlign = ContentAlignment.MiddleCenter
        _lblVisu_8.TextAlign = ContentAlignment.MiddleCenter
        pbProgress.Maximum = 100
        mcmdWords = {_cmdResponse_8a0, _cmdResponse_8b0, _cmdResponse_8c0, _cmdResponse_8d0, _cmdResponse_8e0, _cmdResponse_8f0, _cmdResponse_8g0, _cmdResponse_8h0, _cmdResponse_8i0, _cmdResponse_8j0,
                     _cmdResponse_8a1, _cmdResponse_8b1, _cmdResponse_8c1, _cmdResponse_8d1, _cmdResponse_8e1, _cmdResponse_8f1, _cmdResponse_8g1, _cmdResponse_8h1, _cmdResponse_8i1, _cmdResponse_8j1,
                     _cmdResponse_8a2, _cmdResponse_8b2, _cmdResponse_8c2, _cmdResponse_8d2, _cmdResponse_8e2, _cmdResponse_8f2, _cmdResponse_8g2, _cmdResponse_8h2, _cmdResponse_8i2, _cmdResponse_8j2,
                     _cmdResponse_8a3, _cmdResponse_8b3, _cmdResponse_8c3, _cmdResponse_8d3, _cmdResponse_8e3, _cmdResponse_8f3, _cmdResponse_8g3, _cmdResponse_8h3, _cmdResponse_8i3, _cmdResponse_8j3}
        For Each cmd As Button In mcmdWords
            cmd.TabStop = False
            AddHandler cmd.Click, AddressOf Word_Click
        Next
        pnlContent.Controls.AddRange(mcmdWords)
        pnlContent.Controls.AddRange(New Control() {lblRequest, _lblVisu_8, Mode5TrackBar})
        Controls.AddRange(New Control() {_cmdResponse_8, lblMessage, lblProgressText, pbProgress, pnlContent})
        _cmdResponse_8.TabStop = False
        Mode5TrackBar.TabStop = False
        AddHandler Mode5TrackBar.MouseUp, Sub() AddResponse(Mode5TrackBar.Value)
        SetBounds(100, 100, 800, 600)
    End Sub

    ''' <summary>
    ''' Lays the window out for mode lMode with lAFC response alternatives and lIFC intervals: modes 0 and 3
    ''' show the answer buttons side by side, mode 6 one below the other, mode 5 the track bar, mode 8 the
    ''' word matrix (4 groups of 10 words) with the "Weiter" button. Resets the keys and gamepad buttons to
    ''' the defaults (Space for start and next) and disables the responses. Returns "" or an error text.
    ''' </summary>
    Public Function Init(ByVal lMode As Integer, ByVal lAFC As Integer, ByVal lIFC As Integer, Optional ByVal lFlags As EXPFLAGS = EXPFLAGS.None) As String
        Select Case lMode
            Case 0, 3, 5, 6, 8
            Case Else
                Return "The subject's window has no mode " & TStr(lMode) & "."
        End Select
        If lAFC < 1 Or lAFC > 8 Or (lMode = 5 And lAFC < 2) Then Return "Mode " & TStr(lMode) & " of the subject's window cannot show " & TStr(lAFC) & " response alternatives (AFC)."
        If lIFC < 1 Or lIFC > 8 Then Return "The subject's window cannot show " & TStr(lIFC) & " intervals (IFC)."
        For Each ctl As Control In mcmdAnswers.Cast(Of Control).Concat(mlblVisu)
            If ctl IsNot _lblVisu_8 Then ctl.Dispose()
        Next
        mlMode = lMode
        mlAFC = lAFC
        ReDim mcmdAnswers(If(lMode = 5 Or lMode = 8, -1, lAFC - 1))
        For lX As Integer = 0 To mcmdAnswers.Length - 1
            Dim lAnswer As Integer = lX
            mcmdAnswers(lX) = New Button With {.Name = "cmdResponse" & TStr(lX), .Text = TStr(lX + 1), .TabStop = False}
            AddHandler mcmdAnswers(lX).Click, Sub()
                                                   ActiveControl = Nothing
                                                   AddResponse(lAnswer)
                                               End Sub
        Next
        If lMode = 8 Then
            mlblVisu = {_lblVisu_8}
        Else
            ReDim mlblVisu(lIFC - 1)
            For lX As Integer = 0 To lIFC - 1
                mlblVisu(lX) = New Label With {.Name = "lblVisu" & TStr(lX), .Font = lblRequest.Font, .TextAlign = ContentAlignment.MiddleCenter}
            Next
            _lblVisu_8.Visible = False
        End If
        pnlContent.Controls.AddRange(mcmdAnswers)
        pnlContent.Controls.AddRange(mlblVisu)
        ReDim maszVisu(mlblVisu.Length - 1)
        For Each cmd As Button In mcmdWords
            cmd.Visible = (lMode = 8)
        Next
        _cmdResponse_8.Visible = False
        Mode5TrackBar.Visible = (lMode = 5)
        Mode5TrackBar.Maximum = lAFC - 1
        malKeys = Nothing
        malButtons = Nothing
        mlStartKey = 32 : mlNextKey = 32
        mlStartButton = -1 : mlNextButton = -1
        mblnAbort = False
        DisableResponse()
        Setup()
        ShowStimScreen(MButton.Istart)
        Return ""
    End Function

    ''' <summary>Places the controls of the current mode for the window's size.</summary>
    Public Sub Setup()
        If mcmdWords Is Nothing Then Exit Sub
        Dim lW As Integer = ClientSize.Width
        Dim lH As Integer = ClientSize.Height - 36
        Const lTOP As Integer = 180
        lblProgressText.SetBounds(10, lH + 6, 200, 24)
        pbProgress.SetBounds(220, lH + 8, Math.Max(lW - 230, 10), 20)
        pnlContent.SetBounds(0, 0, lW, lH)
        lblRequest.SetBounds(10, 10, lW - 20, 60)
        lblMessage.SetBounds(10, 70, lW - 20, 50)
        Arrange(mlblVisu, 120, 50, 80, False)
        Select Case mlMode
            Case 8
                Dim lBW As Integer = (lW - 50) \ 4
                Dim lBH As Integer = Math.Max((lH - lTOP - 50) \ 10, 10)
                For lX As Integer = 0 To 39
                    mcmdWords(lX).SetBounds(10 + (lX \ 10) * (lBW + 10), lTOP + (lX Mod 10) * lBH, lBW, lBH - 2)
                Next
                _cmdResponse_8.SetBounds((lW - 160) \ 2, lTOP + 10 * lBH + 6, 160, 40)
            Case 5
                Mode5TrackBar.SetBounds(20, (lTOP + lH) \ 2 - 25, lW - 40, 50)
            Case Else
                Arrange(mcmdAnswers, lTOP, lH - lTOP - 10, 200, mlMode = 6)
        End Select
    End Sub

    ''' <summary>Places actl centred in the band from lTop, lHeight high: side by side, or one below the other.</summary>
    Private Sub Arrange(ByVal actl() As Control, ByVal lTop As Integer, ByVal lHeight As Integer, ByVal lSize As Integer, ByVal blnColumn As Boolean)
        Dim lN As Integer = actl.Length
        If lN = 0 Then Exit Sub
        Dim lCols As Integer = If(blnColumn, 1, lN)
        Dim lRows As Integer = lN \ lCols
        Dim lW As Integer = Math.Min(lSize, (ClientSize.Width - 10) \ lCols - 10)
        Dim lH As Integer = Math.Min(lSize \ 2, (lHeight + 10) \ lRows - 10)
        Dim lLeft As Integer = (ClientSize.Width - lCols * (lW + 10) + 10) \ 2
        lTop += (lHeight - lRows * (lH + 10) + 10) \ 2
        For lX As Integer = 0 To lN - 1
            actl(lX).SetBounds(lLeft + (lX Mod lCols) * (lW + 10), lTop + (lX \ lCols) * (lH + 10), lW, lH)
        Next
    End Sub

    Private Sub frmExp_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        Setup()
    End Sub

    ''' <summary>Captions of the answer buttons, in the order of the answers 0..AFC-1.</summary>
    Public Sub SetResponseNames(ByVal aszNames() As String, Optional ByVal varX1 As Object = Nothing, Optional ByVal varX2 As Object = Nothing, Optional ByVal varX3 As Object = Nothing)
        For lX As Integer = 0 To Math.Min(aszNames.Length, mcmdAnswers.Length) - 1
            mcmdAnswers(lX).Text = aszNames(lX)
        Next
    End Sub

    ''' <summary>Gamepad buttons (0 = first button) of the answers 0..AFC-1, and of start and next (-1: none).</summary>
    Public Sub SetResponseButtons(ByVal alButtons() As Integer, Optional ByVal lStart As Integer = -1, Optional ByVal lNext As Integer = -1)
        malButtons = CopyArray(alButtons)
        mlStartButton = lStart
        mlNextButton = lNext
    End Sub

    ''' <summary>Key codes (Keys, the virtual-key codes) of the answers 0..AFC-1, and of start and next.</summary>
    Public Sub SetResponseKeys(ByVal alKeys() As Integer, Optional ByVal lStartKey As Integer = 32, Optional ByVal lNextKey As Integer = 32)
        malKeys = CopyArray(alKeys)
        mlStartKey = lStartKey
        mlNextKey = lNextKey
    End Sub

    ''' <summary>The question shown above the responses, in clr (black when empty).</summary>
    Public Sub SetRequestText(ByVal szText As String, Optional ByVal clr As Color = Nothing)
        lblRequest.Text = szText
        lblRequest.ForeColor = If(clr.IsEmpty, Color.Black, clr)
    End Sub

    ''' <summary>Captions of the interval cues 0..IFC-1, shown by ShowStimScreen.</summary>
    Public Sub SetVisuCaption(ByVal aszCaptions() As String)
        For lX As Integer = 0 To Math.Min(aszCaptions.Length, maszVisu.Length) - 1
            maszVisu(lX) = aszCaptions(lX)
        Next
    End Sub

    ''' <summary>Position and size of the window.</summary>
    Public Sub SetSize(ByVal lLeft As Integer, ByVal lWidth As Integer, ByVal lTop As Integer, ByVal lHeight As Integer)
        If lWidth > 0 And lHeight > 0 Then SetBounds(lLeft, lTop, lWidth, lHeight) Else Location = New Point(lLeft, lTop)
    End Sub

    ''' <summary>Progress of the run (percent) and its text.</summary>
    Public Sub SetProgress(ByVal dValue As Double, ByRef szText As String)
        pbProgress.Value = CInt(Math.Max(0, Math.Min(100, dValue)))
        lblProgressText.Text = szText
    End Sub

    ''' <summary>An empty screen, kept on top of other windows when blnOnTop.</summary>
    Public Sub ShowBlankScreen(ByVal blnOnTop As Boolean)
        TopMost = blnOnTop
        ShowScreen(False, "", Color.Black)
    End Sub

    ''' <summary>The start screen with szText (a request to press start by default).</summary>
    Public Sub ShowStartScreen(Optional ByVal szText As String = "")
        ShowScreen(False, If(Len(szText) = 0, "Bitte auf Start drücken!", szText), Color.Black)
        mblnStartScreen = True
    End Sub

    ''' <summary>
    ''' The stimulus screen: request text, cues and responses. lButton 0..IFC-1 shows the caption of that
    ''' interval's cue (cue on); -1 (cue off), 256 and other values show no cue.
    ''' </summary>
    Public Sub ShowStimScreen(ByVal lButton As Integer, Optional ByVal lX As Integer = 0)
        ShowScreen(True, "", Color.Black)
        For lY As Integer = 0 To mlblVisu.Length - 1
            mlblVisu(lY).Text = If(lY = lButton, maszVisu(lY), "")
            mlblVisu(lY).BackColor = If(lY = lButton, Color.Yellow, BackColor)
        Next
    End Sub

    ''' <summary>The screen before the next trial: szText in clr; blnFlag keeps the stimulus screen under the text.</summary>
    Public Sub ShowNextScreen(ByVal szText As String, Optional ByVal clr As Color = Nothing, Optional ByVal blnFlag As Boolean = False)
        ShowScreen(blnFlag, szText, If(clr.IsEmpty, Color.Black, clr))
    End Sub

    Private Sub ShowScreen(ByVal blnContent As Boolean, ByVal szText As String, ByVal clr As Color)
        mblnStartScreen = False
        pnlContent.Visible = blnContent
        lblMessage.Text = szText
        lblMessage.ForeColor = clr
    End Sub

    ''' <summary>
    ''' Takes responses until DisableResponse: answers, start and next. The parts pass False where they wait
    ''' for start or next and also where they wait for answers (001, 005), so every input counts either way.
    ''' </summary>
    Public Sub EnableResponse(ByVal blnResponses As Boolean)
        mblnEnabled = True
        SetAnswersEnabled(True)
    End Sub

    ''' <summary>Takes no more responses and drops those not fetched yet; an abort still comes through.</summary>
    Public Sub DisableResponse()
        mblnEnabled = False
        mqResponses.Clear()
        SetAnswersEnabled(False)
    End Sub

    Private Sub SetAnswersEnabled(ByVal blnEnabled As Boolean)
        For Each cmd As Button In mcmdAnswers
            cmd.Enabled = blnEnabled
        Next
        Mode5TrackBar.Enabled = blnEnabled
    End Sub

    ''' <summary>
    ''' Fetches the next response without waiting: -1 when none came, 0..AFC-1 an answer, 256 start, 257 next,
    ''' 258 abort; dtTime is the time it came.
    ''' </summary>
    Public Sub GetResponse(ByRef lResponse As Integer, Optional ByRef dtTime As Date = Nothing)
        Dim lPad As Integer
        If HUI.GetButtons(lPad) Then ProcessPadButtons(lPad)
        If mblnAbort Then
            mblnAbort = False
            lResponse = MButton.Icancel
            dtTime = mdtAbort
        ElseIf mqResponses.Count > 0 Then
            Dim kv As KeyValuePair(Of Integer, Date) = mqResponses.Dequeue()
            lResponse = kv.Key
            dtTime = kv.Value
        Else
            lResponse = MButton.Iblank
        End If
    End Sub

    ''' <summary>Queues response lCode: an abort always, the others while responses are enabled. True when taken.</summary>
    Private Function AddResponse(ByVal lCode As Integer) As Boolean
        If lCode = MButton.Icancel Then
            mblnAbort = True
            mdtAbort = Now
        ElseIf lCode <> MButton.Iblank And mblnEnabled Then
            mqResponses.Enqueue(New KeyValuePair(Of Integer, Date)(lCode, Now))
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Response of key or gamepad button lCode: its answer in alMap, else start or next. Where start and next
    ''' are the same, it is start on the start screen, next elsewhere and while "Weiter" shows.
    ''' </summary>
    Private Function MapInput(ByVal lCode As Integer, ByVal alMap() As Integer, ByVal lStart As Integer, ByVal lNext As Integer) As Integer
        Dim lX As Integer = If(alMap Is Nothing, -1, Array.IndexOf(alMap, lCode))
        If lX >= 0 And lX < mlAFC Then Return lX
        If lCode = lStart And Not (lCode = lNext And (Not mblnStartScreen Or _cmdResponse_8.Visible)) Then Return MButton.Istart
        If lCode = lNext Then Return MButton.Inext
        Return MButton.Iblank
    End Function

    ''' <summary>Handles a key press (the form's KeyDown calls it); Escape aborts. True when the key gave a response.</summary>
    Friend Function ProcessKey(ByVal lKeyCode As Integer) As Boolean
        If lKeyCode = Keys.Escape Then Return AddResponse(MButton.Icancel)
        Return AddResponse(MapInput(lKeyCode, malKeys, mlStartKey, mlNextKey))
    End Function

    ''' <summary>Handles the gamepad buttons held now (bit n = button n): each newly pressed one responds.</summary>
    Friend Sub ProcessPadButtons(ByVal lButtons As Integer)
        Dim lNew As Integer = lButtons And Not mlPadButtons
        mlPadButtons = lButtons
        For lX As Integer = 0 To 31
            If ((lNew >> lX) And 1) <> 0 Then AddResponse(MapInput(lX, malButtons, mlStartButton, mlNextButton))
        Next
    End Sub

    Private Sub frmExp_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ProcessKey(e.KeyCode)
        e.SuppressKeyPress = True
    End Sub

    ''' <summary>Keys act only through ProcessKey: a key does not also click the button that has the focus.</summary>
    Private Sub frmExp_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
        e.Handled = True
    End Sub

    ''' <summary>Arrow keys, Enter and the like reach KeyDown instead of moving the focus.</summary>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        Return False
    End Function

    ''' <summary>Mode 8: marks the word clicked (one per group); once every enabled group has one, "Weiter" shows.</summary>
    Private Sub Word_Click(ByVal sender As Object, ByVal e As EventArgs)
        ActiveControl = Nothing
        If Not mblnEnabled Or Not sender.Enabled Then Exit Sub
        Dim lGroup As Integer = Array.IndexOf(mcmdWords, sender) \ 10
        For lX As Integer = lGroup * 10 To lGroup * 10 + 9
            mcmdWords(lX).BackColor = If(mcmdWords(lX) Is sender, Color.LightGreen, SystemColors.Control)
        Next
        For lGroup = 0 To 3
            Dim acmd As IEnumerable(Of Button) = mcmdWords.Skip(lGroup * 10).Take(10)
            If acmd.Any(Function(cmd) cmd.Enabled) And Not acmd.Any(Function(cmd) cmd.BackColor = Color.LightGreen) Then Exit Sub
        Next
        _cmdResponse_8.Visible = True
    End Sub

    Private Sub _cmdResponse_8_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _cmdResponse_8.Click
        ActiveControl = Nothing
        AddResponse(MButton.Inext)
    End Sub

    ''' <summary>Closing by the user hides the window (the default instance stays) and aborts the run.</summary>
    Private Sub frmExp_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason <> CloseReason.UserClosing Then Exit Sub
        e.Cancel = True
        Hide()
        AddResponse(MButton.Icancel)
    End Sub
End Class
