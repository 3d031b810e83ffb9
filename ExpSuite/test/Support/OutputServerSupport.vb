Option Strict Off
Option Explicit On

''' <summary>
''' Test support: starts the output server stand-in (stubs/OutputServer, built with the solution) on free
''' loopback ports, points the options at it, keeps its log, and stops it when the tests' domain ends.
''' </summary>
Public Module OutputServerSupport
    Private mproc As Process
    Private ReadOnly msbLog As New System.Text.StringBuilder
    Private mlPort As Integer
    Private mlReplyPort As Integer

    ''' <summary>Starts the stand-in unless it runs, points INIOptions at it and clears its log.</summary>
    Public Sub StartOutputServer()
        If mproc Is Nothing OrElse mproc.HasExited Then
            Dim udp1 As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 0))
            Dim udp2 As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 0))
            mlPort = CType(udp1.Client.LocalEndPoint, Net.IPEndPoint).Port
            mlReplyPort = CType(udp2.Client.LocalEndPoint, Net.IPEndPoint).Port
            udp1.Close()
            udp2.Close()
            Dim szExe As String = FindServer()
            Dim psi As New ProcessStartInfo With {.UseShellExecute = False, .RedirectStandardOutput = True, .CreateNoWindow = True}
            If Type.GetType("Mono.Runtime") IsNot Nothing Then
                psi.FileName = "mono"
                psi.Arguments = """" & szExe & """ --port " & mlPort
            Else
                psi.FileName = szExe
                psi.Arguments = "--port " & mlPort
            End If
            psi.EnvironmentVariables("MONO_IOMAP") = "all"
            SyncLock msbLog
                msbLog.Clear()
            End SyncLock
            mproc = New Process With {.StartInfo = psi}
            AddHandler mproc.OutputDataReceived, Sub(s, e)
                                                     If e.Data Is Nothing Then Return
                                                     SyncLock msbLog
                                                         msbLog.AppendLine(e.Data)
                                                     End SyncLock
                                                 End Sub
            mproc.Start()
            mproc.BeginOutputReadLine()
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() StopOutputServer()
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() StopOutputServer()
            If Not WaitForLog("listening") Then Throw New Exception("The output server stand-in did not start: " & szExe)
        End If
        SyncLock msbLog
            msbLog.Clear()
        End SyncLock
        INIOptions.gszOutputHost = "127.0.0.1"
        INIOptions.glOutputPort = mlPort
        INIOptions.glOutputReplyPort = mlReplyPort
    End Sub

    ''' <summary>Stops the stand-in, if it runs.</summary>
    Public Sub StopOutputServer()
        If mproc IsNot Nothing AndAlso Not mproc.HasExited Then
            mproc.Kill()
            mproc.WaitForExit(2000)
        End If
        mproc = Nothing
    End Sub

    ''' <summary>Waits until the stand-in's log (since the last start) contains szText; False after lTimeOut ms.</summary>
    Public Function WaitForLog(ByVal szText As String, Optional ByVal lTimeOut As Integer = 5000) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until OutputServerLog().Contains(szText)
            If sw.ElapsedMilliseconds > lTimeOut Then Return False
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

    ''' <summary>The stand-in's log since the last start.</summary>
    Public Function OutputServerLog() As String
        SyncLock msbLog
            Return msbLog.ToString()
        End SyncLock
    End Function

    ''' <summary>Writes a mono 16-bit PCM WAV file of lMs ms of silence at 8000 Hz.</summary>
    Public Sub WriteTestWav(ByVal szFile As String, ByVal lMs As Integer)
        STIM.WriteWav(szFile, New Double(lMs * 8 - 1) {}, 8000)
    End Sub

    ''' <summary>stubs/OutputServer/bin/Debug/OutputServer.exe in the first folder above the test assembly that has it.</summary>
    Private Function FindServer() As String
        Dim szDir As String = IO.Path.GetDirectoryName(GetType(OutputServerSupport).Assembly.Location)
        Do While szDir IsNot Nothing
            Dim szExe As String = IO.Path.Combine(szDir, "stubs", "OutputServer", "bin", "Debug", "OutputServer.exe")
            If IO.File.Exists(szExe) Then Return szExe
            szDir = IO.Path.GetDirectoryName(szDir)
        Loop
        Throw New IO.FileNotFoundException("stubs/OutputServer/bin/Debug/OutputServer.exe not found; build ExpSuite.slnx first.")
    End Function
End Module
