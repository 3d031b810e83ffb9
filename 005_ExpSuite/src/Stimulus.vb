Option Strict Off
Option Explicit On

''' <summary>
''' Stimulus generation of this experiment: one trial is two intervals, each a target tone (in bursts)
''' centred in a harmonic-complex masker, over a background noise; left and right ear are written as
''' mono 16-bit PCM WAV files into STIM.WorkDir.
''' </summary>
Module Stimulus
    ''' <summary>Set when the run has to wait after a break.</summary>
    Public gblnWaitAfterBreak As Boolean

    ''' <summary>Silence between the two intervals of a trial, in s.</summary>
    Private Const INTERVAL_PAUSE As Double = 0.5
    ''' <summary>Range of the masker F0 roving (F0Roving = 1): uniform within ± this fraction.</summary>
    Private Const F0_ROVING As Double = 0.1

    Private rndStim As New Random(Guid.NewGuid.GetHashCode)

    ''' <summary>
    ''' Writes the left and right WAV files of one trial of item lRow and returns their names (without folder
    ''' and extension) in szLeft and szRight. The tracked value is the last entry of T_diff (pitch), T_ITD in µs
    ''' (ITD) or LevDiff in dB (level), else the item's start value. lOrd: pitch and level 1 = the second target
    ''' is higher by the factor 1 + T_diff, 2 = lower; ITD -1/+1 = the target moves to the left/right by T_ITD,
    ''' from -T_ITD/2 to +T_ITD/2. lOrd2 (level): 2 = the second target is louder by LevDiff, 1 = softer.
    ''' Appends the masker F0, the target frequency (pitch, level) and the target phase of each interval to
    ''' F0_vec1/2, T_vec1/2 and TPhase. Returns "" or an error text.
    ''' </summary>
    Public Function CreateStimulus(ByVal lRow As Integer, ByVal lOrd As Integer, ByRef szLeft As String, ByRef szRight As String, ByVal lOrd2 As Integer) As String
        Dim lType As Integer = INISettings.glExpType
        Dim dFs As Double = INISettings.glSamplingRate
        Dim dCenter As Double = Val(ItemList.Item(lRow, "Center"))
        Dim dQ As Double = Val(ItemList.Item(lRow, "Q"))
        Dim dLevT As Double = Val(ItemList.Item(lRow, "LevT"))
        Dim dTDur As Double = Val(ItemList.Item(lRow, "T_dur"))
        Dim blnTOnly As Boolean = Val(ItemList.Item(lRow, "TOnly")) <> 0
        Dim lBursts As Integer = Math.Max(1, CInt(Const_(10)))
        Dim dGap As Double = Const_(11) / 1000
        Dim dMDur As Double = Const_(8)
        Dim dDiff, dITD, dLevDiff As Double

        If dFs <= 0 Then Return "CreateStimulus: the sampling rate must be positive."
        If dCenter <= 0 Or dCenter >= dFs / 2 Then Return "CreateStimulus: Center must lie between 0 and half the sampling rate."
        If dTDur <= 0 Then Return "CreateStimulus: T_dur must be positive."
        If dQ <= 0 Then Return "CreateStimulus: Q must be positive."
        Select Case lType
            Case 0
                dDiff = Val(ItemList.LastEntry(lRow, "T_diff", "T_diff_Start"))
            Case 1
                dITD = Val(ItemList.LastEntry(lRow, "T_ITD", "T_Start_ITD")) * 0.000001
            Case 2
                dDiff = Val(ItemList.LastEntry(lRow, "T_diff", "T_diff"))
                dLevDiff = Val(ItemList.LastEntry(lRow, "LevDiff", "LevDiff_Start"))
        End Select

        ' Interval: the target (bursts with gaps) centred in the masker; the trial: two intervals and a pause.
        Dim dTLen As Double = lBursts * dTDur + (lBursts - 1) * dGap
        Dim dILen As Double = If(blnTOnly, dTLen, Math.Max(dMDur, dTLen))
        Dim lLen As Integer = CInt(Math.Ceiling((2 * dILen + INTERVAL_PAUSE) * dFs))
        Dim adL(lLen - 1), adR(lLen - 1) As Double
        Dim sFreqDir As Integer = If(lType = 1, 0, If(lOrd = 2, -1, 1))
        Dim sLevDir As Integer = If(lOrd2 = 2, 1, If(lOrd2 = 1, -1, 0))

        For lX As Integer = 0 To 1
            Dim s As Integer = 2 * lX - 1 ' -1 first interval, +1 second
            Dim dStart As Double = lX * (dILen + INTERVAL_PAUSE)
            Dim dFreq As Double = dCenter * (1 + dDiff) ^ (s * sFreqDir / 2)
            Dim dAmp As Double = 10 ^ ((dLevT + s * sLevDir * dLevDiff / 2) / 20)
            Dim dITDT As Double = If(lType = 1, s * lOrd * dITD / 2, 0)
            Dim dPhase As Double = Const_(5) * Math.PI * rndStim.NextDouble
            Dim dF0 As Double = dCenter / dQ
            If Val(ItemList.Item(lRow, "F0Roving")) <> 0 Then dF0 *= 1 + F0_ROVING * (2 * rndStim.NextDouble - 1)

            Dim dT0 As Double = dStart + (dILen - dTLen) / 2
            For lB As Integer = 0 To lBursts - 1
                AddTone(adL, adR, dFs, dT0 + lB * (dTDur + dGap), dTDur, Val(ItemList.Item(lRow, "rampT")) / 1000, dFreq, dAmp, dPhase, dITDT)
            Next
            If Not blnTOnly Then AddMasker(adL, adR, dFs, dStart + (dILen - dMDur) / 2, dMDur, dCenter, dF0, dFreq, lRow)

            ItemList.AppendToItem(lRow, "F0_vec" & TStr(lX + 1), , " ", TStr(Math.Round(dF0, 2)))
            If lType <> 1 Then ItemList.AppendToItem(lRow, "T_vec" & TStr(lX + 1), , " ", TStr(Math.Round(dFreq, 2)))
            ItemList.AppendToItem(lRow, "TPhase", , " ", TStr(Math.Round(dPhase, 4)))
        Next

        ' Background noise, independent in each ear, BackLevOffset dB below the target.
        Dim dNoise As Double = 10 ^ ((dLevT - Const_(18)) / 20) / Math.Sqrt(2)
        For lX As Integer = 0 To lLen - 1
            adL(lX) += dNoise * Gauss()
            adR(lX) += dNoise * Gauss()
        Next

        Dim szName As String = "Item" & TStr(lRow + 1) & "_" & TStr(lOrd) & "_" & TStr(lOrd2)
        szLeft = szName & "_L"
        szRight = szName & "_R"
        Dim szErr As String = STIM.WriteWav(IO.Path.Combine(STIM.WorkDir, szLeft & ".wav"), adL, CInt(dFs))
        If Len(szErr) = 0 Then szErr = STIM.WriteWav(IO.Path.Combine(STIM.WorkDir, szRight & ".wav"), adR, CInt(dFs))
        If Len(szErr) <> 0 Then szErr = "CreateStimulus: " & szErr
        Return szErr
    End Function

    ''' <summary>Value of experiment constant lIndex.</summary>
    Private Function Const_(ByVal lIndex As Integer) As Double
        Return Val(INISettings.gconstExp(lIndex).varValue)
    End Function

    ''' <summary>Standard normal random number (Box-Muller).</summary>
    Private Function Gauss() As Double
        Return Math.Sqrt(-2 * Math.Log(1 - rndStim.NextDouble)) * Math.Cos(2 * Math.PI * rndStim.NextDouble)
    End Function

    ''' <summary>
    ''' Adds a sine of dFreq Hz, peak dAmp and start phase dPhase from dStart for dDur s with raised-cosine
    ''' ramps of dRamp s, the right ear dITD s ahead of the left (both shifted by half of it).
    ''' </summary>
    Private Sub AddTone(ByVal adL() As Double, ByVal adR() As Double, ByVal dFs As Double, ByVal dStart As Double, ByVal dDur As Double, ByVal dRamp As Double, ByVal dFreq As Double, ByVal dAmp As Double, ByVal dPhase As Double, ByVal dITD As Double)
        dRamp = Math.Min(dRamp, dDur / 2)
        For lEar As Integer = 0 To 1
            Dim ad() As Double = If(lEar = 0, adL, adR)
            Dim dT As Double = dStart + (0.5 - lEar) * dITD
            Dim lFirst As Integer = Math.Max(0, CInt(Math.Ceiling(dT * dFs)))
            Dim lLast As Integer = Math.Min(UBound(ad), CInt(Math.Floor((dT + dDur) * dFs)))
            For lX As Integer = lFirst To lLast
                Dim t As Double = lX / dFs - dT
                Dim dEnv As Double = 1
                If t < dRamp Then dEnv = Math.Sin(Math.PI / 2 * t / dRamp) ^ 2
                If dDur - t < dRamp Then dEnv = Math.Sin(Math.PI / 2 * (dDur - t) / dRamp) ^ 2
                ad(lX) += dAmp * dEnv * Math.Sin(2 * Math.PI * dFreq * t + dPhase)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adds the masker: harmonics of dF0 between the band edges (flat within Center·(1 ± FreRangeFac), falling
    ''' by SpecSlope dB/oct out to Center /· FreqBoundFac), none closer than CritSpac Hz to the target dTarget,
    ''' each roved by MFreqRovRange·F0 and phase-jittered by MPhaseJitter·π, together LevM dB FS (a sine's
    ''' peak), with rampM ramps; hearmode 1 delays the left ear by ITDval µs, 0 is diotic.
    ''' </summary>
    Private Sub AddMasker(ByVal adL() As Double, ByVal adR() As Double, ByVal dFs As Double, ByVal dStart As Double, ByVal dDur As Double, ByVal dCenter As Double, ByVal dF0 As Double, ByVal dTarget As Double, ByVal lRow As Integer)
        Dim dPassLo As Double = dCenter * (1 - Const_(14))
        Dim dPassHi As Double = dCenter * (1 + Const_(14))
        Dim dBound As Double = Const_(15)
        Dim dLo As Double = If(dBound > 1, Math.Min(dPassLo, dCenter / dBound), dPassLo)
        Dim dHi As Double = Math.Min(If(dBound > 1, Math.Max(dPassHi, dCenter * dBound), dPassHi), dFs / 2)
        Dim adF As New List(Of Double), adG As New List(Of Double)
        Dim dSum As Double = 0
        For lH As Integer = Math.Max(1, CInt(Math.Ceiling(dLo / dF0))) To CInt(Math.Floor(dHi / dF0))
            Dim dF As Double = lH * dF0 + Const_(6) * dF0 * (rndStim.NextDouble - 0.5)
            If Math.Abs(dF - dTarget) < Const_(17) Or dF <= 0 Then Continue For
            Dim dDB As Double = 0
            If dF < dPassLo Then dDB = -Const_(16) * Math.Log(dPassLo / dF, 2)
            If dF > dPassHi Then dDB = -Const_(16) * Math.Log(dF / dPassHi, 2)
            adF.Add(dF)
            adG.Add(10 ^ (dDB / 20))
            dSum += (10 ^ (dDB / 20)) ^ 2
        Next
        Dim dITD As Double = If(Const_(12) <> 0, Const_(13) * 0.000001, 0)
        For lX As Integer = 0 To adF.Count - 1
            AddTone(adL, adR, dFs, dStart, dDur, Const_(9) / 1000, adF(lX), 10 ^ (Const_(7) / 20) * adG(lX) / Math.Sqrt(dSum),
                    Val(ItemList.Item(lRow, "MPhaseJitter")) * Math.PI * rndStim.NextDouble, dITD)
        Next
    End Sub
End Module
