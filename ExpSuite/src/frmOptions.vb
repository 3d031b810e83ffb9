Option Strict Off
Option Explicit On

''' <summary>
''' The options dialog: output server host and ports, trigger COM port, player and headphone channels.
''' OK checks the values, applies them to INIOptions and saves the options file.
''' </summary>
Public Class frmOptions
    Inherits Form

    Friend txtHost As New TextBox
    Friend txtPort As New TextBox
    Friend txtReplyPort As New TextBox
    Friend txtCOMTrigger As New TextBox
    Friend txtPlayerChannels As New TextBox
    Friend txtHPLeft As New TextBox
    Friend txtHPRight As New TextBox
    Friend cmdOK As New Button With {.Text = "OK"}
    Friend cmdCancel As New Button With {.Text = "Cancel"}

    ''' <summary>
    ''' Order matters twice. The initializer must follow the text boxes it names. Its indexes must
    ''' also match mszCaption, the values in OnLoad and the port rule in OKClick, where indexes 0
    ''' and 1 are ports.
    ''' </summary>
    Private mtxt() As TextBox = {txtPort, txtReplyPort, txtCOMTrigger, txtPlayerChannels, txtHPLeft, txtHPRight}
    Private Shared ReadOnly mszCaption() As String = {"Output server port", "Reply port", "Trigger COM port", "Player channels", "Left headphone channel", "Right headphone channel"}

    Public Sub New()
        Text = "Options"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(380, 290)
        AddRow(0, "Output server host:", txtHost)
        For lX As Integer = 0 To mtxt.Length - 1
            AddRow(lX + 1, mszCaption(lX) & ":", mtxt(lX))
        Next
        cmdOK.SetBounds(190, 250, 85, 26)
        cmdCancel.SetBounds(285, 250, 85, 26)
        Controls.AddRange(New Control() {cmdOK, cmdCancel})
        AcceptButton = cmdOK
        CancelButton = cmdCancel
        AddHandler cmdOK.Click, AddressOf OKClick
        AddHandler cmdCancel.Click, Sub() Close()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' Filled from the globals on each load, so values typed into a cancelled dialog do not
        ' come back.
        txtHost.Text = gszOutputHost
        Dim lValue() As Integer = {glOutputPort, glOutputReplyPort, glCOMTrigger, glPlayerChannels, glPlayerHPLeft, glPlayerHPRight}
        For lX As Integer = 0 To mtxt.Length - 1
            mtxt(lX).Text = TStr(lValue(lX))
        Next
    End Sub

    Private Sub OKClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim szErr As String = IIf(Len(Trim(txtHost.Text)) = 0, "Output server host: a value is required.", "")
        For lX As Integer = 0 To mtxt.Length - 1
            If Len(szErr) = 0 Then
                ' Ports take whole numbers 1 to 65535 and every other field 1 to 255. Only the
                ' first refusal is kept, e.g. "70000" as reply port gives "Reply port: the value
                ' must be at most 65535."
                szErr = frmSettings.CheckValue(mtxt(lX).Text, VariableFlags.vfRequired Or VariableFlags.vfInteger Or VariableFlags.vfBounded, 1, IIf(lX < 2, 65535, 255))
                If Len(szErr) <> 0 Then szErr = mszCaption(lX) & ": " & szErr
            End If
        Next
        ' For example, 8 player channels with left headphone channel 9 is refused.
        If Len(szErr) = 0 And (Val(txtHPLeft.Text) > Val(txtPlayerChannels.Text) Or Val(txtHPRight.Text) > Val(txtPlayerChannels.Text)) Then
            szErr = "The headphone channels must be player channels (1 to " & Trim(txtPlayerChannels.Text) & ")."
        End If
        If Len(szErr) = 0 Then
            gszOutputHost = Trim(txtHost.Text)
            glOutputPort = CInt(Val(txtPort.Text))
            glOutputReplyPort = CInt(Val(txtReplyPort.Text))
            glCOMTrigger = CInt(Val(txtCOMTrigger.Text))
            glPlayerChannels = CInt(Val(txtPlayerChannels.Text))
            glPlayerHPLeft = CInt(Val(txtHPLeft.Text))
            glPlayerHPRight = CInt(Val(txtHPRight.Text))
            ' A failing save is shown and keeps the dialog open, although the globals are already
            ' set by then.
            szErr = SaveOptions()
        End If
        If Len(szErr) <> 0 Then
            MsgBox(szErr, MsgBoxStyle.Exclamation, "Options")
            Return
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub AddRow(ByVal lRow As Integer, ByVal szCaption As String, ByVal ctl As Control)
        Dim lbl As New Label With {.Text = szCaption}
        lbl.SetBounds(10, 13 + lRow * 32, 170, 20)
        ' The host box in row 0 is wider than the number boxes.
        ctl.SetBounds(185, 10 + lRow * 32, IIf(lRow = 0, 185, 80), 22)
        Controls.AddRange(New Control() {lbl, ctl})
    End Sub
End Class
