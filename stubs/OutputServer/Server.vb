Option Strict Off
Option Explicit On

Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' OutputServer: a stand-in for the audio output server, the separate program that ExpSuite's Output module
''' (ExpSuite/src/Output.vb) talks to with OSC 1.0 messages over UDP. It plays nothing aloud: it loads the files
''' it is told to (reads their headers), keeps the volumes and streams, times playback from the files' lengths
''' and logs every command with its arguments to stdout (answers as "-> ...").
''' Start: mono OutputServer.exe [--port N]   (listens on 127.0.0.1, port N, default 9000 as in the options)
''' Answers go to the address and port the command came from (ExpSuite sends from its reply port).
''' Commands:
'''   /Status?                  answers /Status ready
'''   /DAC/SetVol/&lt;n|*&gt; vol   volume of DAC channel n (of all channels with *)
'''   /DAC/SetStream/&lt;n&gt; ...   stream setting of channel n (e.g. "set silence")
'''   /Play/Load/&lt;n&gt; path      loads a WAV file (or an .stm file, whose header may give "Duration=ms") into player n
'''   /Play/Start/&lt;n|*&gt;       plays player n (all loaded players with *) for its file's length; when the last
'''                             playing player ends, answers /Play/Finished
'''   /Play/Stop/&lt;n|*&gt;        stops player n (all with *), no answer
''' </summary>
Module Server
    Private ReadOnly mVolume As New SortedDictionary(Of String, Single)
    Private ReadOnly mStream As New SortedDictionary(Of String, String)
    Private ReadOnly mFile As New SortedDictionary(Of String, String)
    ''' <summary>Length of each player's file in ms.</summary>
    Private ReadOnly mLength As New Dictionary(Of String, Double)
    ''' <summary>End time (ms on mClock) of each playing player.</summary>
    Private ReadOnly mEnd As New Dictionary(Of String, Double)
    Private ReadOnly mClock As Stopwatch = Stopwatch.StartNew()
    ''' <summary>Where /Play/Finished goes: the sender of the last /Play/Start.</summary>
    Private mepPlay As IPEndPoint

    Sub Main(ByVal args() As String)
        Dim lPort As Integer = 9000
        For lX As Integer = 0 To args.Length - 2
            If args(lX) = "--port" Then lPort = CInt(args(lX + 1))
        Next
        Dim udp As UdpClient
        Try
            udp = OSC.OpenUdp(New IPEndPoint(IPAddress.Loopback, lPort))
        Catch ex As SocketException
            Console.Error.WriteLine("OutputServer: cannot listen on 127.0.0.1:" & lPort & ": " & ex.Message)
            Environment.Exit(1)
        End Try
        Log("OutputServer (stand-in) listening on 127.0.0.1:" & lPort)
        Do
            If udp.Client.Poll(2000, SelectMode.SelectRead) Then
                Dim ep As New IPEndPoint(IPAddress.Any, 0)
                Dim ab() As Byte = Nothing
                Try
                    ab = udp.Receive(ep)
                Catch ex As SocketException ' an earlier answer found no listener
                End Try
                If ab IsNot Nothing Then Handle(udp, ep, ab)
            End If
            If mEnd.Count > 0 AndAlso mEnd.Values.Max() <= mClock.Elapsed.TotalMilliseconds Then
                mEnd.Clear()
                Answer(udp, mepPlay, "/Play/Finished")
            End If
        Loop
    End Sub

    Private Sub Handle(ByVal udp As UdpClient, ByVal ep As IPEndPoint, ByVal ab() As Byte)
        Dim szAddress As String = Nothing
        Dim varArgs() As Object = Nothing
        Dim szErr As String = OSC.Decode(ab, szAddress, varArgs)
        If Len(szErr) <> 0 Then
            Log("? " & szErr)
            Return
        End If
        Log(szAddress & String.Concat(varArgs.Select(Function(v) " " & Txt(v))))
        Dim lX As Integer = szAddress.LastIndexOf("/"c)
        Dim szN As String = szAddress.Substring(lX + 1)
        Try
            Select Case If(szAddress = "/Status?", szAddress, szAddress.Substring(0, lX))
                Case "/Status?"
                    Answer(udp, ep, "/Status", "ready")
                Case "/DAC/SetVol"
                    If szN = "*" Then mVolume.Clear()
                    mVolume(szN) = CSng(varArgs(0))
                    Log("   volumes: " & String.Join(", ", mVolume.Select(Function(kv) kv.Key & "=" & Txt(kv.Value))))
                Case "/DAC/SetStream"
                    mStream(szN) = String.Join(" ", varArgs.Select(Function(v) Txt(v)))
                Case "/Play/Load"
                    mFile(szN) = CStr(varArgs(0))
                    mLength(szN) = OSC.StimulusLength(mFile(szN))
                    Log("   player " & szN & ": " & IIf(mLength(szN) < 0, "cannot read the file", Txt(mLength(szN)) & " ms"))
                Case "/Play/Start"
                    mepPlay = ep
                    For Each szP As String In mFile.Keys.Where(Function(p) szN = "*" Or p = szN)
                        mEnd(szP) = mClock.Elapsed.TotalMilliseconds + Math.Max(0, mLength(szP))
                    Next
                    If mEnd.Count = 0 Then Answer(udp, ep, "/Play/Finished")
                Case "/Play/Stop"
                    If szN = "*" Then mEnd.Clear() Else mEnd.Remove(szN)
                Case Else
                    Log("   unknown command")
            End Select
        Catch ex As Exception
            Log("   error: " & ex.Message)
        End Try
    End Sub

    Private Sub Answer(ByVal udp As UdpClient, ByVal ep As IPEndPoint, ByVal szAddress As String, ByVal ParamArray varArgs() As Object)
        Log("-> " & szAddress & String.Concat(varArgs.Select(Function(v) " " & Txt(v))))
        Dim ab() As Byte = OSC.Encode(szAddress, varArgs)
        udp.Send(ab, ab.Length, ep)
    End Sub

    Private Function Txt(ByVal varX As Object) As String
        Return Convert.ToString(varX, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub Log(ByVal szText As String)
        Console.WriteLine(Date.Now.ToString("HH:mm:ss.fff") & " " & szText)
    End Sub
End Module
