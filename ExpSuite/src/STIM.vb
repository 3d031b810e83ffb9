Option Strict Off
Option Explicit On

''' <summary>
''' The stimulus layer: output devices, the stimulus folder, electric stimuli (.stm).
''' An electric stimulus is made in three steps: NewStimulus(descriptor), then MATLAB leaves the pulse
''' values in its variable stimVec (MatlabStimulus or Matlab), then AssembleStimulus writes the file
''' WorkDir\szStimFile (".stm" added to a bare name) and CloseStimulus ends the stimulus.
''' The .stm file is plain text, numbers invariant ("." as decimal point), one "key=value" per line:
'''   ExpSuite electric stimulus            (first line, names the format)
'''   File=szStimFile
'''   Electrode=lElectrode
'''   PulsePeriod=lPulsePeriod              (PulsePeriod, Offset, FadeIn, FadeOut, PulseNr count TimeBase units)
'''   TimeBase=sTimeBase
'''   Offset=lOffset
'''   FadeIn=lFadeIn
'''   FadeOut=lFadeOut
'''   PulseNr=lPulseNr
'''   Duration=ms                           (the larger of PulseNr and the columns of stimVec, times TimeBase in us)
'''   Channels=n                            (entries of freqPar, then one line per entry:)
'''   Channel0=sAmp sTHR sMCL sPhDur sBandwidth sCenterFreq sSPLOffset
'''   Pulses=rows columns                   (size of stimVec, then one line per row of stimVec,
'''   v v v ...                              its values separated by blanks)
''' </summary>
Module STIM
    ''' <summary>Output devices.</summary>
    Public Enum GENMODE
        genAcoustical = 0
        genAcousticalUnity = 1
        genAcousticalBeRTA = 2
        genElectricalRIB = 3
        genElectricalNIC = 4
        genElectricalRIB2 = 5
        genVocoder = 6
    End Enum

    ''' <summary>Descriptor of an electric stimulus.</summary>
    Public Structure StimulusParameter
        Public szStimFile As String
        Public freqPar() As FreqParameter
        Public lElectrode As Integer
        Public lPulsePeriod As Integer
        Public sTimeBase As Single
        Public lOffset As Integer
        Public lFadeIn As Integer
        Public lFadeOut As Integer
        Public lPulseNr As Integer
    End Structure

    ''' <summary>Folder where stimuli are written, without trailing backslash.</summary>
    Public WorkDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "ExpSuite")
    Public gstLeft As StimulusParameter = New StimulusParameter With {.sTimeBase = 5}
    Public gstRight As StimulusParameter = New StimulusParameter With {.sTimeBase = 5}

    ''' <summary>The descriptor of the stimulus being made (between NewStimulus and CloseStimulus).</summary>
    Private mstCurrent As StimulusParameter
    Private mblnOpen As Boolean

    ''' <summary>
    ''' Full path of stimulus szFileName in WorkDir. Names may hold dots (002's names hold decimals), so only
    ''' ".stm" and ".wav" count as extensions; any other name is an electric stimulus and gets ".stm".
    ''' </summary>
    Private Function StimPath(ByVal szFileName As String) As String
        Dim szExt As String = LCase(Right(szFileName, 4))
        If szExt <> ".stm" And szExt <> ".wav" Then szFileName = szFileName & ".stm"
        Return IO.Path.Combine(WorkDir, szFileName)
    End Function

    ''' <summary>True when stimulus szFileName already exists in WorkDir.</summary>
    Public Function CheckStimulationFile(ByVal szFileName As String) As Boolean
        Return IO.File.Exists(StimPath(szFileName))
    End Function

    ''' <summary>
    ''' Starts a new electric stimulus from descriptor st (its file name and time base must be set) and
    ''' clears stimVec in MATLAB, so that no earlier pulses can end up in this stimulus. Returns "" or an error text.
    ''' </summary>
    Public Function NewStimulus(ByRef st As StimulusParameter) As String
        If Len(Trim(st.szStimFile)) = 0 Then Return "New stimulus: the file name is missing."
        If st.sTimeBase <= 0 Then Return "New stimulus: the time base must be set (greater than 0)."
        Dim szOut As String = Matlab("clear stimVec;")
        If InStr(LCase(szOut), "error") Then Return "New stimulus: " & szOut
        mstCurrent = st
        mblnOpen = True
        Return ""
    End Function

    ''' <summary>
    ''' Writes the stimulus started by NewStimulus, with the pulse values of MATLAB's stimVec, as a .stm file
    ''' in WorkDir; with blnShow it shows the pulses in a plot window. Returns "" or an error text.
    ''' </summary>
    Public Function AssembleStimulus(ByVal blnShow As Boolean) As String
        If Not mblnOpen Then Return "Assemble stimulus: no stimulus was started (NewStimulus)."
        Dim varVec As Object = Nothing
        Dim szErr As String = MatlabGetVariable("stimVec", varVec)
        If Len(szErr) Then Return "Assemble stimulus: " & szErr
        If TypeOf varVec Is String Then Return "Assemble stimulus: stimVec holds text, not pulse values."
        ' MATLAB gives a 1x1 value as a number and a matrix as a 2-dimensional array.
        Dim aVec As Array = If(varVec Is Nothing, New Double(-1, -1) {}, If(IsArray(varVec), varVec, New Object(,) {{varVec}}))
        Dim lRows As Integer = If(aVec.Rank = 1, Math.Sign(aVec.Length), aVec.GetLength(0))
        Dim lCols As Integer = If(aVec.Rank = 1, aVec.Length, aVec.GetLength(1))
        Dim sb As New Text.StringBuilder
        With mstCurrent
            sb.AppendLine("ExpSuite electric stimulus")
            sb.AppendLine("File=" & .szStimFile)
            sb.AppendLine("Electrode=" & TStr(.lElectrode))
            sb.AppendLine("PulsePeriod=" & TStr(.lPulsePeriod))
            sb.AppendLine("TimeBase=" & TStr(.sTimeBase))
            sb.AppendLine("Offset=" & TStr(.lOffset))
            sb.AppendLine("FadeIn=" & TStr(.lFadeIn))
            sb.AppendLine("FadeOut=" & TStr(.lFadeOut))
            sb.AppendLine("PulseNr=" & TStr(.lPulseNr))
            sb.AppendLine("Duration=" & TStr(Math.Max(.lPulseNr, lCols) * .sTimeBase / 1000))
            sb.AppendLine("Channels=" & TStr(GetUbound(.freqPar) + 1))
            For lX As Integer = 0 To GetUbound(.freqPar)
                With .freqPar(lX)
                    sb.AppendLine("Channel" & TStr(lX) & "=" & TStr(.sAmp) & " " & TStr(.sTHR) & " " & TStr(.sMCL) & " " & TStr(.sPhDur) & " " & TStr(.sBandwidth) & " " & TStr(.sCenterFreq) & " " & TStr(.sSPLOffset))
                End With
            Next
        End With
        sb.AppendLine("Pulses=" & TStr(lRows) & " " & TStr(lCols))
        Dim adY(lRows * lCols - 1) As Double
        For lR As Integer = 0 To lRows - 1
            Dim aszRow(lCols - 1) As String
            For lC As Integer = 0 To lCols - 1
                adY(lR * lCols + lC) = CDbl(If(aVec.Rank = 1, aVec.GetValue(lC), aVec.GetValue(lR, lC)))
                aszRow(lC) = TStr(adY(lR * lCols + lC))
            Next
            sb.AppendLine(Join(aszRow, " "))
        Next
        Try
            IO.Directory.CreateDirectory(WorkDir)
            IO.File.WriteAllText(StimPath(mstCurrent.szStimFile), sb.ToString())
        Catch ex As Exception
            Return "Assemble stimulus: " & ex.Message
        End Try
        If blnShow Then
            Dim adX(UBound(adY)) As Double
            For lX As Integer = 0 To UBound(adY)
                adX(lX) = lX + 1
            Next
            Dim frm As frmPlot = frmPlot.NewPlot(mstCurrent.szStimFile, "Pulse", "Value")
            frm.AddSeries("stimVec", adX, adY)
            frm.Show()
        End If
        Return ""
    End Function

    ''' <summary>Ends the stimulus started by NewStimulus. Returns "".</summary>
    Public Function CloseStimulus() As String
        mblnOpen = False
        Return ""
    End Function

    ''' <summary>
    ''' Runs stimVec = szFunction(varArgs...) in MATLAB. Numbers are written invariant, text in quotes, and
    ''' text that starts with "[" as it is (a MATLAB vector). Returns "" or an error text.
    ''' </summary>
    Public Function MatlabStimulus(ByVal szFunction As String, ByVal ParamArray varArgs() As Object) As String
        Dim aszArg(GetUbound(varArgs)) As String
        For lX As Integer = 0 To GetUbound(varArgs)
            If varArgs(lX) Is Nothing Then
                aszArg(lX) = "[]"
            ElseIf TypeOf varArgs(lX) Is String AndAlso Left(varArgs(lX), 1) = "[" Then
                aszArg(lX) = varArgs(lX)
            ElseIf TypeOf varArgs(lX) Is String Then
                aszArg(lX) = MatlabString(varArgs(lX))
            Else
                aszArg(lX) = TStr(varArgs(lX))
            End If
        Next
        Dim szOut As String = Matlab("stimVec = " & szFunction & "(" & Join(aszArg, ",") & ");")
        If InStr(LCase(szOut), "error") Then Return "MATLAB function " & szFunction & ": " & szOut
        If Len(szOut) Then frmMain.SetStatus(szOut)
        Return ""
    End Function

    ''' <summary>
    ''' Reads a 16-bit PCM WAV file: the samples of its first channel (full scale = 1) and its
    ''' sampling rate. szError gets "" or an error text.
    ''' </summary>
    Public Function ReadWav(ByVal szFile As String, ByRef lRate As Integer, ByRef szError As String) As Double()
        Dim adSig(-1) As Double
        Dim lChannels, lBits, lSize As Integer
        Dim szChunk As String
        szError = ""
        Try
            Using br As New IO.BinaryReader(IO.File.OpenRead(szFile))
                If Text.Encoding.ASCII.GetString(br.ReadBytes(4)) <> "RIFF" Then Throw New IO.InvalidDataException("not a WAV file")
                br.ReadInt32()
                If Text.Encoding.ASCII.GetString(br.ReadBytes(4)) <> "WAVE" Then Throw New IO.InvalidDataException("not a WAV file")
                Do
                    szChunk = Text.Encoding.ASCII.GetString(br.ReadBytes(4))
                    lSize = br.ReadInt32()
                    If szChunk = "fmt " Then
                        If br.ReadInt16() <> 1 Then Throw New IO.InvalidDataException("not PCM")
                        lChannels = br.ReadInt16()
                        lRate = br.ReadInt32()
                        br.ReadBytes(6)
                        lBits = br.ReadInt16()
                        If lBits <> 16 Then Throw New IO.InvalidDataException("not 16-bit")
                        br.ReadBytes(lSize - 16 + (lSize And 1))
                    ElseIf szChunk = "data" Then
                        If lChannels = 0 Then Throw New IO.InvalidDataException("no format chunk before the data")
                        ReDim adSig(lSize \ (2 * lChannels) - 1)
                        For lX As Integer = 0 To adSig.Length - 1
                            adSig(lX) = br.ReadInt16() / 32768.0
                            br.ReadBytes(2 * (lChannels - 1))
                        Next
                        Exit Do
                    Else
                        br.ReadBytes(lSize + (lSize And 1))
                    End If
                Loop
            End Using
        Catch ex As Exception
            szError = szFile & ": " & ex.Message
        End Try
        Return adSig
    End Function

    ''' <summary>Writes adSig (full scale = 1, clipped beyond) as a mono 16-bit PCM WAV file. Returns "" or an error text.</summary>
    Public Function WriteWav(ByVal szFile As String, ByVal adSig() As Double, ByVal lRate As Integer) As String
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(szFile)))
            Using bw As New IO.BinaryWriter(IO.File.Create(szFile))
                bw.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
                bw.Write(36 + 2 * adSig.Length)
                bw.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
                bw.Write(16)
                bw.Write(CShort(1))
                bw.Write(CShort(1))
                bw.Write(lRate)
                bw.Write(2 * lRate)
                bw.Write(CShort(2))
                bw.Write(CShort(16))
                bw.Write(Text.Encoding.ASCII.GetBytes("data"))
                bw.Write(2 * adSig.Length)
                For Each dX As Double In adSig
                    bw.Write(CShort(Math.Max(-32768, Math.Min(32767, Math.Round(dX * 32768)))))
                Next
            End Using
        Catch ex As Exception
            Return szFile & ": " & ex.Message
        End Try
        Return ""
    End Function
End Module
