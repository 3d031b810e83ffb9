Option Strict Off
Option Explicit On

''' <summary>
''' Options of the program (one INI file per program): output server address and ports, trigger COM port,
''' player and headphone channels, and the last settings file.
''' </summary>
Module INIOptions
    ''' <summary>Host of the output server.</summary>
    Public gszOutputHost As String = "127.0.0.1"
    ''' <summary>UDP port the output server listens on.</summary>
    Public glOutputPort As Integer = 9000
    ''' <summary>UDP port this program receives the server's answers on.</summary>
    Public glOutputReplyPort As Integer = 9001
    ''' <summary>COM port number of the trigger box.</summary>
    Public glCOMTrigger As Integer = 1
    ''' <summary>Number of player streams of the output server.</summary>
    Public glPlayerChannels As Integer = 2
    ''' <summary>Player channel (1-based) of the left headphone.</summary>
    Public glPlayerHPLeft As Integer = 1
    ''' <summary>Player channel (1-based) of the right headphone.</summary>
    Public glPlayerHPRight As Integer = 2
    ''' <summary>The settings file used last; loaded at start.</summary>
    Public gszLastSettings As String = ""
    ''' <summary>The options file.</summary>
    Public gszOptionsFile As String = DefaultOptionsFile()

    Private Function DefaultOptionsFile() As String
        Dim szName As String = "ExpSuite"
        Dim asm As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
        If asm IsNot Nothing Then szName = asm.GetName().Name
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ExpSuite", szName & ".options.ini")
    End Function

    ''' <summary>Loads the options file, if it exists. Returns "" or an error text.</summary>
    Public Function LoadOptions() As String
        If Not IO.File.Exists(gszOptionsFile) Then Return ""
        Dim ini As Dictionary(Of String, Dictionary(Of String, String))
        Try
            ini = ReadINI(gszOptionsFile)
        Catch ex As Exception
            Return "Load options: " & ex.Message
        End Try
        gszOutputHost = INIGet(ini, "Output", "Host", gszOutputHost)
        glOutputPort = CInt(Val(INIGet(ini, "Output", "Port", TStr(glOutputPort))))
        glOutputReplyPort = CInt(Val(INIGet(ini, "Output", "ReplyPort", TStr(glOutputReplyPort))))
        glPlayerChannels = CInt(Val(INIGet(ini, "Output", "PlayerChannels", TStr(glPlayerChannels))))
        glPlayerHPLeft = CInt(Val(INIGet(ini, "Output", "HPLeft", TStr(glPlayerHPLeft))))
        glPlayerHPRight = CInt(Val(INIGet(ini, "Output", "HPRight", TStr(glPlayerHPRight))))
        glCOMTrigger = CInt(Val(INIGet(ini, "Trigger", "COM", TStr(glCOMTrigger))))
        gszLastSettings = INIGet(ini, "Program", "LastSettings", gszLastSettings)
        Return ""
    End Function

    ''' <summary>Saves the options file. Returns "" or an error text.</summary>
    Public Function SaveOptions() As String
        Dim ini As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        INISet(ini, "Output", "Host", gszOutputHost)
        INISet(ini, "Output", "Port", TStr(glOutputPort))
        INISet(ini, "Output", "ReplyPort", TStr(glOutputReplyPort))
        INISet(ini, "Output", "PlayerChannels", TStr(glPlayerChannels))
        INISet(ini, "Output", "HPLeft", TStr(glPlayerHPLeft))
        INISet(ini, "Output", "HPRight", TStr(glPlayerHPRight))
        INISet(ini, "Trigger", "COM", TStr(glCOMTrigger))
        INISet(ini, "Program", "LastSettings", gszLastSettings)
        Return WriteINI(gszOptionsFile, ini)
    End Function

    ''' <summary>Reads an INI file into sections of key=value pairs (names case-insensitive).</summary>
    Public Function ReadINI(ByVal szFile As String) As Dictionary(Of String, Dictionary(Of String, String))
        Dim ini As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Dim szSection As String = ""
        For Each szLine As String In IO.File.ReadAllLines(szFile, System.Text.Encoding.UTF8)
            Dim szL As String = szLine.Trim(" "c, ControlChars.Tab)
            If szL.StartsWith("[") And szL.EndsWith("]") Then
                szSection = szL.Substring(1, szL.Length - 2)
            ElseIf szL.Length > 0 And Not szL.StartsWith(";") Then
                Dim lX As Integer = szL.IndexOf("="c)
                If lX > 0 Then INISet(ini, szSection, szL.Substring(0, lX).Trim(" "c), szL.Substring(lX + 1))
            End If
        Next
        Return ini
    End Function

    ''' <summary>Writes sections of key=value pairs as an INI file. Returns "" or an error text.</summary>
    Public Function WriteINI(ByVal szFile As String, ByVal ini As Dictionary(Of String, Dictionary(Of String, String))) As String
        Try
            Dim sb As New System.Text.StringBuilder
            For Each sec As KeyValuePair(Of String, Dictionary(Of String, String)) In ini
                sb.Append("[").Append(sec.Key).Append("]").Append(vbCrLf)
                For Each kv As KeyValuePair(Of String, String) In sec.Value
                    sb.Append(kv.Key).Append("=").Append(kv.Value).Append(vbCrLf)
                Next
                sb.Append(vbCrLf)
            Next
            Dim szDir As String = IO.Path.GetDirectoryName(szFile)
            If Len(szDir) <> 0 Then IO.Directory.CreateDirectory(szDir)
            IO.File.WriteAllText(szFile, sb.ToString, New System.Text.UTF8Encoding(False))
        Catch ex As Exception
            Return "Write " & szFile & ": " & ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>Value of szKey in szSection, szDefault when missing.</summary>
    Public Function INIGet(ByVal ini As Dictionary(Of String, Dictionary(Of String, String)), ByVal szSection As String, ByVal szKey As String, Optional ByVal szDefault As String = "") As String
        Dim sec As Dictionary(Of String, String) = Nothing
        Dim szValue As String = Nothing
        If ini.TryGetValue(szSection, sec) AndAlso sec.TryGetValue(szKey, szValue) Then Return szValue
        Return szDefault
    End Function

    ''' <summary>Sets szKey in szSection.</summary>
    Public Sub INISet(ByVal ini As Dictionary(Of String, Dictionary(Of String, String)), ByVal szSection As String, ByVal szKey As String, ByVal szValue As String)
        If Not ini.ContainsKey(szSection) Then ini(szSection) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ini(szSection)(szKey) = IIf(szValue Is Nothing, "", szValue)
    End Sub
End Module
