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

    Public Function Init(ByVal lMode As Integer, ByVal lAFC As Integer, ByVal lIFC As Integer, Optional ByVal lFlags As EXPFLAGS = EXPFLAGS.None) As String
        Return ""
    End Function

    Public Sub Setup()
    End Sub

    Public Sub SetResponseNames(ByVal aszNames() As String, Optional ByVal varX1 As Object = Nothing, Optional ByVal varX2 As Object = Nothing, Optional ByVal varX3 As Object = Nothing)
    End Sub

    Public Sub SetResponseButtons(ByVal alButtons() As Integer, Optional ByVal lStart As Integer = -1, Optional ByVal lNext As Integer = -1)
    End Sub

    Public Sub SetResponseKeys(ByVal alKeys() As Integer, Optional ByVal lStartKey As Integer = 32, Optional ByVal lNextKey As Integer = 32)
    End Sub

    Public Sub SetRequestText(ByVal szText As String, Optional ByVal clr As Color = Nothing)
    End Sub

    Public Sub SetVisuCaption(ByVal aszCaptions() As String)
    End Sub

    Public Sub SetSize(ByVal lLeft As Integer, ByVal lWidth As Integer, ByVal lTop As Integer, ByVal lHeight As Integer)
    End Sub

    Public Sub SetProgress(ByVal dValue As Double, ByRef szText As String)
    End Sub

    Public Sub ShowBlankScreen(ByVal blnOnTop As Boolean)
    End Sub

    Public Sub ShowStartScreen(Optional ByVal szText As String = "")
    End Sub

    Public Sub ShowStimScreen(ByVal lButton As Integer, Optional ByVal lX As Integer = 0)
    End Sub

    Public Sub ShowNextScreen(ByVal szText As String, Optional ByVal clr As Color = Nothing, Optional ByVal blnFlag As Boolean = False)
    End Sub

    Public Sub EnableResponse(ByVal blnResponses As Boolean)
    End Sub

    Public Sub DisableResponse()
    End Sub

    Public Sub GetResponse(ByRef lResponse As Integer, Optional ByRef dtTime As Date = Nothing)
    End Sub
End Class
