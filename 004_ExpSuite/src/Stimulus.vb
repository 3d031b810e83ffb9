Option Strict Off
Option Explicit On

''' <summary>
''' Stimulus generation of this experiment: the two intervals of an item as left and right mono WAV files
''' (16-bit PCM) in STIM.WorkDir, made from a word and masker sentences of the "Sound Files" directory;
''' for electric and vocoder output MATLAB turns them into .stm files.
''' </summary>
Module Stimulus
    ''' <summary>Set on connect: the spatial rendering is to be restarted (this experiment has none).</summary>
    Public bRestartSofa As Boolean
    ''' <summary>Set on connect: the stimuli are to be loaded again (CreateStimulus always writes them anew).</summary>
    Public bReloadStim As Boolean
    ''' <summary>Set on connect for electric and vocoder output: CreateStimulus restarts the CI mode in MATLAB first.</summary>
    Public bRestartCImode As Boolean

    Private mRnd As New Random

    ''' <summary>Number of reversals that ends an adaptive item: the value of the "MaxReversals" constant.</summary>
    Public ReadOnly Property glNta As Integer
        Get
            Return CInt(Val(ConstantValue("MaxReversals")))
        End Get
    End Property

    ''' <summary>
    ''' Writes the item's two intervals: pair 1 (szL1, szR1) is the reference, pair 2 (szL2, szR2) has the
    ''' target word lateralised to the right by the Delta ITD (us, left ear delayed) or lowered by the Delta F0
    ''' (cents), the last entry of the column, else its start value. The word ("Word 1") and the maskers
    ''' ("Sentence 1/2" from "Start Sample 1/2", empty cells drawn at random from the "Sound Files" directory)
    ''' are band-passed by the item's filters; "Masker Number" maskers play when "Masking" is 1, each at the
    ''' TMR below the word, identical in both intervals and ears. The word's RMS is at minus the maximum
    ''' crest factor in dBFS; the stimulus level reaches the output as the headphone volume (acoustic) or
    ''' through MATLAB (electric, vocoder), the ILD offset likewise. Returns the file names (with extension,
    ''' in STIM.WorkDir) and "" or an error text; sAmp is the word's level in the files (dBFS).
    ''' </summary>
    Public Function CreateStimulus(ByVal lRow As Integer, ByRef szL1 As String, ByRef szR1 As String, ByRef szL2 As String, ByRef szR2 As String, ByRef sAmp As Double, ByRef szErr As String) As String
        Dim lFs As Integer = INISettings.glSamplingRate
        Dim dT() As Double = Nothing
        Dim dS() As Double = Nothing
        Dim blnCI As Boolean = INISettings.gStimOutput >= STIM.GENMODE.genElectricalRIB   ' RIB, NIC, RIB2, vocoder
        szErr = ""
        With ItemList
            Dim szDir As String = DataDirectory.Path(DataDirectory.IndexOf("Sound Files"))
            If Not IO.Directory.Exists(szDir) Then Return "The ""Sound Files"" directory does not exist: " & szDir
            Dim aszFiles() As String = IO.Directory.GetFiles(szDir, "*.wav")
            If aszFiles.Length = 0 Then Return "No WAV files in the ""Sound Files"" directory: " & szDir
            Array.Sort(aszFiles)
            If Len(.Item(lRow, "Word 1")) = 0 Then .Item(lRow, "Word 1") = IO.Path.GetFileName(aszFiles(mRnd.Next(aszFiles.Length)))
            szErr = ReadSound(IO.Path.Combine(szDir, .Item(lRow, "Word 1")), dT)
            If Len(szErr) Then Return szErr
            dT = BandPass(dT, Val(.Item(lRow, "Filter Target Low")), Val(.Item(lRow, "Filter Target High")))
            Dim dLevel As Double = 10 ^ (-Val(ConstantValue("Maximum Crest Factor (CI only)")) / 20)
            Dim dRef As Double = Rms(dT)
            If dRef = 0 Then Return "The word " & .Item(lRow, "Word 1") & " is silent."
            dRef = dLevel / dRef
            sAmp = 20 * Math.Log10(dLevel)

            '---- the target of both intervals, per ear
            Dim dT2L() As Double, dT2R() As Double
            If INISettings.glExpType Mod 2 = 0 Then
                dT2L = Resample(dT, 1, Val(ItemList.LastEntry(lRow, "Delta ITD", "Start Value Delta ITD")) * lFs / 1000000.0)
                dT2R = dT
            Else
                dT2L = Resample(dT, 2 ^ (-Val(ItemList.LastEntry(lRow, "Delta F0", "Start Value Delta F0")) / 1200))
                dT2R = dT2L
            End If
            Dim lN As Integer = Math.Max(dT.Length, Math.Max(dT2L.Length, dT2R.Length))

            '---- maskers, the same in both intervals and ears
            Dim dM(lN - 1) As Double
            Dim lMaskers As Integer = CInt(IIf(Val(.Item(lRow, "Masking")) <> 0, Val(.Item(lRow, "Masker Number")), 0))
            Dim blnRedraw As Boolean = INISettings.glExpType >= 2 And Val(ConstantValue("Adaptive Procedures: Randomize Maskers per Trial")) <> 0
            For lM As Integer = 1 To lMaskers
                Dim szSent As String = "Sentence " & TStr(lM), szStart As String = "Start Sample " & TStr(lM)
                If blnRedraw Or Len(.Item(lRow, szSent)) = 0 Then
                    .Item(lRow, szSent) = IO.Path.GetFileName(aszFiles(mRnd.Next(aszFiles.Length)))
                    .Item(lRow, szStart) = ""
                End If
                szErr = ReadSound(IO.Path.Combine(szDir, .Item(lRow, szSent)), dS)
                If Len(szErr) = 0 And dS.Length = 0 Then szErr = "The sentence " & .Item(lRow, szSent) & " is empty."
                If Len(szErr) Then Return szErr
                If Len(.Item(lRow, szStart)) = 0 Then .Item(lRow, szStart) = TStr(mRnd.Next(Math.Max(0, dS.Length - lN) + 1))
                Dim lStart As Integer = CInt(Val(.Item(lRow, szStart)))
                dS = BandPass(dS, Val(.Item(lRow, "Filter Masker Low")), Val(.Item(lRow, "Filter Masker High")))
                Dim dSeg(lN - 1) As Double
                For lX As Integer = 0 To lN - 1
                    dSeg(lX) = dS((lStart + lX) Mod dS.Length)
                Next
                Dim dGain As Double = Rms(dSeg)
                If dGain > 0 Then dGain = dLevel * 10 ^ (-Val(ConstantValue("Target-Masker-Ratio (TMR)")) / 20) / dGain
                For lX As Integer = 0 To lN - 1
                    dM(lX) += dGain * dSeg(lX)
                Next
            Next

            '---- mix and write: L1, R1, L2, R2
            Dim dILD As Double = CDbl(IIf(blnCI, 0, Val(ConstantValue("ILD Offset"))))
            Dim aszNames() As String = {"L1", "R1", "L2", "R2"}
            Dim adT()() As Double = {dT, dT, dT2L, dT2R}
            IO.Directory.CreateDirectory(STIM.WorkDir)
            For lI As Integer = 0 To 3
                Dim dGain As Double = 10 ^ (dILD / 40 * (2 * (lI Mod 2) - 1))
                Dim dOut(lN - 1) As Double
                For lX As Integer = 0 To lN - 1
                    dOut(lX) = dGain * (dM(lX) + dRef * If(lX < adT(lI).Length, adT(lI)(lX), 0))
                    If Math.Abs(dOut(lX)) > 1 Then Return "The stimulus of item " & TStr(lRow + 1) & " clips: raise the maximum crest factor or the TMR."
                Next
                aszNames(lI) = "Item" & TStr(lRow + 1) & "_" & aszNames(lI) & ".wav"
                szErr = WriteWav(IO.Path.Combine(STIM.WorkDir, aszNames(lI)), dOut, lFs)
                If Len(szErr) Then Return szErr
            Next
            szL1 = aszNames(0) : szR1 = aszNames(1) : szL2 = aszNames(2) : szR2 = aszNames(3)
        End With
        If blnCI Then
            szErr = CIModeStimulus(lRow, szL1, szR1)
            If Len(szErr) = 0 Then szErr = CIModeStimulus(lRow, szL2, szR2)
        End If
        Return szErr
    End Function

    ''' <summary>
    ''' Electric and vocoder output: MATLAB turns the pair of WAV files into pulse sequences, written as
    ''' .stm files of the same names (returned in szL, szR). Restarts the CI mode first when bRestartCImode is set.
    ''' </summary>
    Private Function CIModeStimulus(ByVal lRow As Integer, ByRef szL As String, ByRef szR As String) As String
        Dim szRet As String
        If bRestartCImode Then
            szRet = RestartCImode()
            If InStr(LCase(szRet), "error") <> 0 Then Return "Starting the CI mode returned an error:" & vbCrLf & szRet
            bRestartCImode = False
        End If
        Dim szStrategy As String = Trim(ItemList.Item(lRow, "Stimulation Strategy"))
        If Len(szStrategy) = 0 Then Return "Stimulation Strategy required. Please insert a valid strategy."
        frmMain.SetStatus("Generating pulse sequences ... Please wait.")
        szRet = Matlab("[out_L,out_R] = SELECTspeech_CIModePlayStimulus(stimPar," & TStr(INISettings.glSamplingRate) & "," & MatlabString(szStrategy) & "," & TStr(Val(ConstantValue("Stimulus Level"))) & "," & TStr(Val(ConstantValue("ILD Offset"))) & "," & MatlabString(ConstantValue("AGC in use (CI only)")) & "," & MatlabString(ConstantValue("SELECT Weights (CI only)")) & "," & MatlabString(IO.Path.Combine(STIM.WorkDir, szL)) & "," & MatlabString(IO.Path.Combine(STIM.WorkDir, szR)) & ");")
        If InStr(LCase(szRet), "error") <> 0 Then Return "Matlab cannot proceed with function SELECTspeech_CIModePlayStimulus:" & vbCrLf & szRet
        szL = IO.Path.ChangeExtension(szL, ".stm")
        szR = IO.Path.ChangeExtension(szR, ".stm")
        gstLeft.szStimFile = szL
        gstRight.szStimFile = szR
        szRet = EarStimulus(gstLeft, "out_L")
        If Len(szRet) = 0 Then szRet = EarStimulus(gstRight, "out_R")
        Return szRet
    End Function

    ''' <summary>Writes the .stm file of st from the MATLAB variable szVar, as long as its WAV file. Returns "" or an error text.</summary>
    Private Function EarStimulus(ByRef st As STIM.StimulusParameter, ByVal szVar As String) As String
        ' The pulse sequence lasts as long as its sound, the WAV file of the same name.
        st.lPulseNr = CInt(1000 * Output.GetStimulusDuration(IO.Path.Combine(STIM.WorkDir, IO.Path.ChangeExtension(st.szStimFile, ".wav"))) / st.sTimeBase)
        Dim szRet As String = NewStimulus(st)
        If Len(szRet) Then Return szRet
        Matlab("stimVec=" & szVar & ";")
        szRet = AssembleStimulus(gblnShowStimulus)
        CloseStimulus()
        Return szRet
    End Function

    ''' <summary>RMS of a signal.</summary>
    Private Function Rms(ByVal d() As Double) As Double
        Dim dSum As Double = 0
        For Each dX As Double In d
            dSum += dX * dX
        Next
        Return Math.Sqrt(dSum / Math.Max(1, d.Length))
    End Function

    ''' <summary>
    ''' Reads by linear interpolation at the positions dStart + i·dStep (i from 0): dStep below 1 stretches
    ''' (lower pitch), dStart delays. Samples outside the signal are 0.
    ''' </summary>
    Private Function Resample(ByVal d() As Double, ByVal dStep As Double, Optional ByVal dDelay As Double = 0) As Double()
        Dim dOut(CInt(Math.Floor((d.Length - 1) / dStep + Math.Max(0, dDelay)))) As Double
        For lX As Integer = 0 To dOut.Length - 1
            Dim dPos As Double = lX * dStep - dDelay
            Dim lP As Integer = CInt(Math.Floor(dPos))
            If lP >= 0 And lP < d.Length Then dOut(lX) = d(lP) * (1 - (dPos - lP))
            If lP + 1 >= 0 And lP + 1 < d.Length Then dOut(lX) += d(lP + 1) * (dPos - lP)
        Next
        Return dOut
    End Function

    ''' <summary>Band-pass: a 2nd-order Butterworth high-pass at dLow and low-pass at dHigh (each skipped when outside 0..fs/2).</summary>
    Private Function BandPass(ByVal d() As Double, ByVal dLow As Double, ByVal dHigh As Double) As Double()
        Dim dFs As Double = INISettings.glSamplingRate
        For Each blnHigh As Boolean In {True, False}
            Dim dF As Double = If(blnHigh, dLow, dHigh)
            If dF <= 0 Or dF >= dFs / 2 Then Continue For
            Dim dW As Double = 2 * Math.PI * dF / dFs, dAlpha As Double = Math.Sin(dW) / Math.Sqrt(2), dC As Double = Math.Cos(dW)
            Dim dB1 As Double = If(blnHigh, -(1 + dC), 1 - dC), dB0 As Double = Math.Abs(dB1) / 2, dA0 As Double = 1 + dAlpha
            Dim dOut(d.Length - 1) As Double, dX1 As Double = 0, dX2 As Double = 0, dY1 As Double = 0, dY2 As Double = 0
            For lX As Integer = 0 To d.Length - 1
                dOut(lX) = (dB0 * d(lX) + dB1 * dX1 + dB0 * dX2 + 2 * dC * dY1 - (1 - dAlpha) * dY2) / dA0
                dX2 = dX1 : dX1 = d(lX) : dY2 = dY1 : dY1 = dOut(lX)
            Next
            d = dOut
        Next
        Return d
    End Function

    ''' <summary>Reads the first channel of a 16-bit PCM WAV file into d (-1..1), resampled to INISettings.glSamplingRate. Returns "" or an error text.</summary>
    Friend Function ReadSound(ByVal szFile As String, ByRef d() As Double) As String
        Dim lFs As Integer, szErr As String = ""
        d = STIM.ReadWav(szFile, lFs, szErr)
        If Len(szErr) = 0 AndAlso lFs <> INISettings.glSamplingRate Then d = Resample(d, lFs / INISettings.glSamplingRate)
        Return szErr
    End Function
End Module
