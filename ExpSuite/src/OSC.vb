Option Strict Off
Option Explicit On

''' <summary>
''' OSC 1.0 messages (address, type tags, int32, float32, string) for the output server, the UDP socket they
''' travel on, and the WAV header that gives a stimulus file's length. Uses nothing of the framework: the output server stand-in
''' (stubs/OutputServer) compiles this file in as well.
''' </summary>
Module OSC
    ''' <summary>
    ''' Encodes the message szAddress with the arguments varArgs: whole numbers as int32, Single and Double as
    ''' float32, everything else as string.
    ''' </summary>
    Public Function Encode(ByVal szAddress As String, ByVal ParamArray varArgs() As Object) As Byte()
        Dim szTags As String = ","
        Dim msArgs As New IO.MemoryStream
        If varArgs IsNot Nothing Then
            For Each varX As Object In varArgs
                Select Case Type.GetTypeCode(If(varX Is Nothing, GetType(String), varX.GetType()))
                    Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                        szTags &= "f"
                        WriteBigEndian(msArgs, BitConverter.GetBytes(CSng(varX)))
                    Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                        szTags &= "i"
                        WriteBigEndian(msArgs, BitConverter.GetBytes(CInt(varX)))
                    Case Else
                        szTags &= "s"
                        WriteString(msArgs, Convert.ToString(varX, Globalization.CultureInfo.InvariantCulture))
                End Select
            Next
        End If
        Dim ms As New IO.MemoryStream
        WriteString(ms, szAddress)
        WriteString(ms, szTags)
        msArgs.WriteTo(ms)
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Decodes the message in abData into its address szAddress and its arguments varArgs (Integer, Single, String).
    ''' Returns "" or an error text.
    ''' </summary>
    Public Function Decode(ByVal abData() As Byte, ByRef szAddress As String, ByRef varArgs() As Object) As String
        Dim lPos As Integer = 0
        Try
            szAddress = ReadString(abData, lPos)
            If Not szAddress.StartsWith("/") Then Return "OSC: not a message: " & szAddress
            Dim szTags As String = ","
            If lPos < abData.Length Then szTags = ReadString(abData, lPos)
            If Not szTags.StartsWith(",") Then Return "OSC: no type tags in " & szAddress
            ReDim varArgs(szTags.Length - 2)
            For lX As Integer = 1 To szTags.Length - 1
                Select Case szTags(lX)
                    Case "i"c
                        varArgs(lX - 1) = BitConverter.ToInt32(ReadBigEndian(abData, lPos), 0)
                    Case "f"c
                        varArgs(lX - 1) = BitConverter.ToSingle(ReadBigEndian(abData, lPos), 0)
                    Case "s"c
                        varArgs(lX - 1) = ReadString(abData, lPos)
                    Case Else
                        Return "OSC: type tag '" & szTags(lX) & "' not supported in " & szAddress
                End Select
            Next
        Catch ex As ArgumentException
            Return "OSC: message too short"
        End Try
        Return ""
    End Function

    ''' <summary>Splits the first element off the address szCmd into szBase ("/MIDI/In" gives "MIDI"); szCmd keeps the rest ("/In").</summary>
    Public Sub SeparateCommand(ByRef szCmd As String, ByRef szBase As String)
        Dim szX As String = If(szCmd, "")
        If szX.StartsWith("/") Then szX = szX.Substring(1)
        Dim lX As Integer = szX.IndexOf("/"c)
        If lX < 0 Then
            szBase = szX
            szCmd = ""
        Else
            szBase = szX.Substring(0, lX)
            szCmd = szX.Substring(lX)
        End If
    End Sub

    ''' <summary>A UDP socket bound to ep, which no other socket may share (Mono lets UDP sockets share a port unless told not to).</summary>
    Public Function OpenUdp(ByVal ep As Net.IPEndPoint) As Net.Sockets.UdpClient
        Dim udp As New Net.Sockets.UdpClient(Net.Sockets.AddressFamily.InterNetwork)
        Try
            udp.Client.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReuseAddress, False)
            udp.Client.Bind(ep)
        Catch
            udp.Close()
            Throw
        End Try
        Return udp
    End Function

    ''' <summary>Length of a stimulus file in ms: from a WAV header, or from the "Duration=" line of an .stm file (0 without one); -1 when unreadable.</summary>
    Public Function StimulusLength(ByVal szFile As String) As Double
        If IO.Path.GetExtension(szFile).ToLowerInvariant() = ".stm" Then
            If Not IO.File.Exists(szFile) Then Return -1
            For Each szLine As String In IO.File.ReadLines(szFile)
                Dim asz() As String = szLine.Split("="c)
                If asz.Length = 2 AndAlso asz(0).Trim().ToLowerInvariant() = "duration" Then Return Val(asz(1))
            Next
            Return 0
        End If
        Dim lRate As Integer
        Dim lFrames As Long = WaveFrames(szFile, lRate)
        If lFrames < 0 Then Return -1
        Return lFrames * 1000.0 / lRate
    End Function

    ''' <summary>
    ''' Reads the header of the WAV file szFile: returns its number of sample frames and sets lRate to its
    ''' sampling rate; -1 when the file cannot be read as WAV.
    ''' </summary>
    Public Function WaveFrames(ByVal szFile As String, ByRef lRate As Integer) As Long
        Dim lBlockAlign As Integer = 0
        Try
            Using br As New IO.BinaryReader(IO.File.OpenRead(szFile))
                Dim ReadId = Function() System.Text.Encoding.ASCII.GetString(br.ReadBytes(4))
                If ReadId() <> "RIFF" Then Return -1
                br.ReadInt32()
                If ReadId() <> "WAVE" Then Return -1
                Do
                    Dim szChunk As String = ReadId()
                    Dim lSize As Long = br.ReadUInt32()
                    Dim lNext As Long = br.BaseStream.Position + lSize + (lSize And 1)
                    If szChunk = "fmt " Then
                        br.ReadInt16()
                        br.ReadInt16()
                        lRate = br.ReadInt32()
                        br.ReadInt32()
                        lBlockAlign = br.ReadInt16()
                    ElseIf szChunk = "data" Then
                        If lBlockAlign <= 0 Or lRate <= 0 Then Return -1
                        Return lSize \ lBlockAlign
                    End If
                    br.BaseStream.Position = lNext
                Loop
            End Using
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Private Sub WriteBigEndian(ByVal ms As IO.MemoryStream, ByVal ab() As Byte)
        If BitConverter.IsLittleEndian Then Array.Reverse(ab)
        ms.Write(ab, 0, 4)
    End Sub

    Private Function ReadBigEndian(ByVal abData() As Byte, ByRef lPos As Integer) As Byte()
        If lPos + 4 > abData.Length Then Throw New ArgumentException("OSC: message too short")
        Dim ab(3) As Byte
        Array.Copy(abData, lPos, ab, 0, 4)
        If BitConverter.IsLittleEndian Then Array.Reverse(ab)
        lPos += 4
        Return ab
    End Function

    ''' <summary>Writes an OSC string: UTF-8, 0-terminated, padded with 0 to a multiple of 4 bytes.</summary>
    Private Sub WriteString(ByVal ms As IO.MemoryStream, ByVal szX As String)
        Dim ab() As Byte = System.Text.Encoding.UTF8.GetBytes(szX)
        ms.Write(ab, 0, ab.Length)
        ms.Write(New Byte(3) {}, 0, 4 - ab.Length Mod 4)
    End Sub

    Private Function ReadString(ByVal abData() As Byte, ByRef lPos As Integer) As String
        Dim lEnd As Integer = Array.IndexOf(abData, CByte(0), lPos)
        If lEnd < 0 Then Throw New ArgumentException("OSC: string not terminated")
        Dim szX As String = System.Text.Encoding.UTF8.GetString(abData, lPos, lEnd - lPos)
        lPos = (lEnd \ 4 + 1) * 4
        Return szX
    End Function
End Module
