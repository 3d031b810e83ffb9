Option Strict Off
Option Explicit On

''' <summary>
''' Output of the stimuli through the audio output server, and the trigger box. The server is reached with OSC
''' messages over UDP at INIOptions.gszOutputHost:glOutputPort; they are sent from the local port
''' glOutputReplyPort, where the server's answers come back. A background thread receives the answers into a
''' queue; a timer on the UI thread (and WaitForReady) hands them to the experiment.
''' </summary>
Module Output
    Private mudp As Net.Sockets.UdpClient
    Private mepServer As Net.IPEndPoint
    ''' <summary>Host, port and reply port the link is open for.</summary>
    Private mszLink As String = ""
    Private mtmrIn As System.Windows.Forms.Timer
    Private ReadOnly mqIn As New Concurrent.ConcurrentQueue(Of Object())
    Private mblnDispatching As Boolean
    Private mblnFinished As Boolean

    ''' <summary>Connects to the output server: asks for its status; its answer calls Events.OnConnect. Returns "" or an error text.</summary>
    Public Function Connect() As String
        Return SendMessage("/Status?", New Object() {})
    End Function

    ''' <summary>Disconnects from the output server: closes the link; answers still queued are dropped.</summary>
    Public Sub Disconnect()
        If mtmrIn IsNot Nothing Then mtmrIn.Dispose()
        mtmrIn = Nothing
        Dim udp As Net.Sockets.UdpClient = mudp
        mudp = Nothing
        mszLink = ""
        If udp IsNot Nothing Then udp.Close()
        Dim msg() As Object = Nothing
        Do While mqIn.TryDequeue(msg)
        Loop
    End Sub

    ''' <summary>Sends the message szCmd with the arguments varArgs (Double as float32); an error shows in the status.</summary>
    Public Sub Send(ByVal szCmd As String, ByVal ParamArray varArgs() As Object)
        Dim szErr As String = SendMessage(szCmd, varArgs)
        If Len(szErr) <> 0 Then frmMain.SetStatus(szErr)
    End Sub

    ''' <summary>
    ''' Loads szLeft into player 0 and szRight into player 1 (/Play/Load/n with the full path). Bare names are
    ''' files in STIM.WorkDir; ".wav" is added to a name without extension. lX1, lX2 are not used.
    ''' Returns "" or an error text.
    ''' </summary>
    Public Function LoadStimulationFile(ByVal szLeft As String, ByVal szRight As String, Optional ByVal lX1 As Integer = 0, Optional ByVal lX2 As Integer = 0) As String
        Dim szPath() As String = {StimulusPath(szLeft), StimulusPath(szRight)}
        For lX As Integer = 0 To 1
            If Not IO.File.Exists(szPath(lX)) Then Return "Stimulation file " & szPath(lX) & " does not exist."
        Next
        For lX As Integer = 0 To 1
            Dim szErr As String = SendMessage("/Play/Load/" & TStr(lX), New Object() {szPath(lX)})
            If Len(szErr) <> 0 Then Return szErr
        Next
        Return ""
    End Function

    Private Function StimulusPath(ByVal szName As String) As String
        If szName.IndexOfAny({"\"c, "/"c}) < 0 Then szName = IO.Path.Combine(STIM.WorkDir, szName)
        If InStr(szName.Substring(szName.LastIndexOfAny({"\"c, "/"c}) + 1), ".") = 0 Then szName &= ".wav"
        Return szName
    End Function

    ''' <summary>Starts all players (/Play/Start/*); WaitForReady then waits for their end. blnX is not used. Returns "" or an error text.</summary>
    Public Function StartStimulation(Optional ByVal blnX As Boolean = False) As String
        DispatchMessages()
        mblnFinished = False
        Return SendMessage("/Play/Start/*", New Object() {})
    End Function

    ''' <summary>
    ''' Waits, pumping messages, until the server reports /Play/Finished or the user cancels (gblnCancel).
    ''' Returns "" or, after lTimeOut ms, an error text. lX is not used.
    ''' </summary>
    Public Function WaitForReady(ByVal lTimeOut As Integer, Optional ByVal lX As Integer = 0) As String
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do
            DispatchMessages()
            If mblnFinished Then
                mblnFinished = False
                Return ""
            End If
            If gblnCancel Then Return ""
            If sw.ElapsedMilliseconds >= lTimeOut Then Return "The output server did not finish the stimulation within " & TStr(lTimeOut) & " ms."
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        Loop
    End Function

    ''' <summary>
    ''' Duration of the stimulus file szFile in ms, read from its WAV or .stm header; -1 when it is not readable.
    ''' lSignalDuration gets the length of a WAV file in samples.
    ''' </summary>
    Public Function GetStimulusDuration(ByVal szFile As String, Optional ByRef lSignalDuration As Integer = 0) As Integer
        Dim lRate As Integer
        Dim lFrames As Long = OSC.WaveFrames(szFile, lRate)
        If lFrames >= 0 Then lSignalDuration = CInt(lFrames)
        Dim dLength As Double = OSC.StimulusLength(szFile)
        If dLength < 0 Then Return -1
        Return CInt(Math.Round(dLength))
    End Function

    ''' <summary>
    ''' When the trigger channel is on, writes lCode and then 0 to the serial port "COM" &amp; glCOMTrigger.
    ''' Tells the user when the port cannot be used.
    ''' </summary>
    Public Sub SendToTriggerbox(ByVal lCode As Integer)
        If Not INISettings.gblnUseTriggerChannel Then Return
        Dim szCOM As String = "COM" & TStr(INIOptions.glCOMTrigger)
        Try
            Using port As New IO.Ports.SerialPort(szCOM)
                port.Open()
                port.Write(New Byte() {CByte(lCode)}, 0, 1)
                port.Write(New Byte() {0}, 0, 1)
            End Using
        Catch ex As Exception
            MsgBox("Cannot send trigger " & TStr(lCode) & " to trigger port " & szCOM & ": " & ex.Message & vbCrLf & vbCrLf &
                   "Please fix the COM port in Options, or disable the trigger channel in Settings -> Audio.", MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>Plays the error sound where the machine has one.</summary>
    Public Sub PlayWaveOnError()
        Try
            Media.SystemSounds.Exclamation.Play()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Sends one message, opening the link first if needed. Returns "" or an error text.</summary>
    Private Function SendMessage(ByVal szCmd As String, ByVal varArgs() As Object) As String
        Dim szErr As String = Open()
        If Len(szErr) <> 0 Then Return szErr
        Try
            Dim ab() As Byte = OSC.Encode(szCmd, varArgs)
            mudp.Send(ab, ab.Length, mepServer)
        Catch ex As Exception
            Return "Output server: " & szCmd & ": " & ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Opens the link for the current options (again, if they changed): the UDP socket on the reply port
    ''' (loopback only when the server is on this machine), its receiver and the dispatch timer.
    ''' </summary>
    Private Function Open() As String
        Dim szLink As String = gszOutputHost & ":" & TStr(glOutputPort) & ":" & TStr(glOutputReplyPort)
        If mudp IsNot Nothing AndAlso szLink = mszLink Then Return ""
        Disconnect()
        Try
            Dim ip As Net.IPAddress = Net.Dns.GetHostAddresses(gszOutputHost).First(Function(a) a.AddressFamily = Net.Sockets.AddressFamily.InterNetwork)
            mepServer = New Net.IPEndPoint(ip, glOutputPort)
            mudp = OSC.OpenUdp(New Net.IPEndPoint(If(Net.IPAddress.IsLoopback(ip), Net.IPAddress.Loopback, Net.IPAddress.Any), glOutputReplyPort))
        Catch ex As Exception
            Return "Output server " & gszOutputHost & ":" & TStr(glOutputPort) & ", reply port " & TStr(glOutputReplyPort) & ": " & ex.Message
        End Try
        mszLink = szLink
        Dim udp As Net.Sockets.UdpClient = mudp
        Dim th As New Threading.Thread(Sub() Receive(udp)) With {.IsBackground = True, .Name = "Output receiver"}
        th.Start()
        mtmrIn = New System.Windows.Forms.Timer With {.Interval = 20}
        AddHandler mtmrIn.Tick, Sub() DispatchMessages()
        mtmrIn.Start()
        Return ""
    End Function

    ''' <summary>Receiver thread: queues every message that arrives on udp until the link is closed.</summary>
    Private Sub Receive(ByVal udp As Net.Sockets.UdpClient)
        Dim ep As New Net.IPEndPoint(Net.IPAddress.Any, 0)
        Do
            Dim ab() As Byte
            Try
                ab = udp.Receive(ep)
            Catch ex As Exception
                If udp IsNot mudp Then Exit Do
                Continue Do ' e.g. an earlier message found no listener
            End Try
            Dim szCmd As String = Nothing
            Dim varArgs() As Object = Nothing
            If Len(OSC.Decode(ab, szCmd, varArgs)) = 0 Then mqIn.Enqueue(New Object() {szCmd, varArgs})
        Loop
    End Sub

    ''' <summary>
    ''' Hands the received messages to the experiment (UI thread): /Play/Finished ends WaitForReady, "/Status ready"
    ''' calls Events.OnConnect, and every message goes to Events.OnOutputResponse(szCmd, varArgs).
    ''' </summary>
    Private Sub DispatchMessages()
        If mblnDispatching Then Return
        mblnDispatching = True
        Try
            Dim msg() As Object = Nothing
            Do While mqIn.TryDequeue(msg)
                Dim szCmd As String = msg(0)
                Dim varArgs() As Object = msg(1)
                If szCmd = "/Play/Finished" Then mblnFinished = True
                If szCmd = "/Status" AndAlso varArgs.Length > 0 AndAlso TStr(varArgs(0)) = "ready" Then CallExp("Events", "OnConnect")
                CallExp("Events", "OnOutputResponse", szCmd, varArgs)
            Loop
        Finally
            mblnDispatching = False
        End Try
    End Sub
End Module
