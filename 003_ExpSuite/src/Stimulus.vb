Option Strict Off
Option Explicit On

''' <summary>
''' Stimulus generation of the speech test: the random sentence and masker files of a trial
''' (FillRandomSounds) and the left and right WAV files of a trial (CreateStimulus).
''' Sound files (mono or the first channel, 16-bit PCM WAV, one sampling rate for all):
''' - target sentences: the WAV files in the data directory "Sound Files Target" whose name is the
'''   sentence code, one leading character and then the digits of verb, number, adjective and object
'''   (characters 2 to 5, read by Events.GetTargetWords), e.g. "01092.wav";
''' - maskers: the WAV files in the subfolder of "Sound Files Masker" named by the row's Masker ID
'''   (male, female, male_high_f0, noise), e.g. "...\male\m1.wav"; "quiet" has none.
''' The item list keeps bare file names, without spaces.
''' HRTF sets are SOFA files in the data directory "HRTF Files", read with libmysofa (Debian package
''' libmysofa1).
''' </summary>
Module Stimulus
    ''' <summary>Set by Events.OnConnect: the next CreateStimulus reads its HRTF set anew.</summary>
    Public bRestartSofa As Boolean
    ''' <summary>Set by Events.OnConnect for electric output: the next CIModePlayStimulus restarts the CI mode.</summary>
    Public bRestartCImode As Boolean

    Private ReadOnly mrnd As New Random()
    ''' <summary>The open HRTF set (libmysofa handle), its file and rate, and its filter length.</summary>
    Private mpSofa As IntPtr = IntPtr.Zero
    Private mszSofa As String = ""
    Private mlSofaLength As Integer

    <Runtime.InteropServices.DllImport("libmysofa.so.1")>
    Private Function mysofa_open(ByVal szFile As String, ByVal sRate As Single, ByRef lFilterLength As Integer, ByRef lErr As Integer) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("libmysofa.so.1")>
    Private Sub mysofa_getfilter_float(ByVal pSofa As IntPtr, ByVal sX As Single, ByVal sY As Single, ByVal sZ As Single, <Runtime.InteropServices.Out()> ByVal asLeft() As Single, <Runtime.InteropServices.Out()> ByVal asRight() As Single, ByRef sDelayLeft As Single, ByRef sDelayRight As Single)
    End Sub

    <Runtime.InteropServices.DllImport("libmysofa.so.1")>
    Private Sub mysofa_close(ByVal pSofa As IntPtr)
    End Sub

    ''' <summary>
    ''' Draws the sounds of the next trial of row lRow and appends them to the row: a random target
    ''' sentence to TARGET, for a masker other than "quiet" two random files of the Masker ID's folder
    ''' (different ones where the folder has two) to MASKER 1 and MASKER 2, and a masker-2 offset (ms,
    ''' uniform between the constants "Masker 2 Offset Lower Limit" and "Upper Limit") to M2 OFFSETS.
    ''' Returns "" or an error text; on error the row is left as it was.
    ''' </summary>
    Public Function FillRandomSounds(ByVal lRow As Integer) As String
        Dim aszTarget() As String
        Dim aszMasker() As String = Nothing
        Dim szID As String
        Dim lLow, lHigh, lM1, lM2 As Integer

        aszTarget = SoundFiles("Sound Files Target", "", "?####*.wav")
        If aszTarget.Length = 0 Then Return "No target sentences (e.g. 01092.wav) in the data directory ""Sound Files Target""."
        szID = LCase(Trim(ItemList.Item(lRow, "MASKER ID")))
        If szID <> "quiet" Then
            aszMasker = SoundFiles("Sound Files Masker", szID, "*.wav")
            If aszMasker.Length = 0 Then Return "No masker files in the folder """ & szID & """ of the data directory ""Sound Files Masker""."
        End If
        lLow = CInt(Val(INISettings.gconstExp(4).varValue))
        lHigh = CInt(Val(INISettings.gconstExp(5).varValue))
        If lLow > lHigh Then Return "Masker 2 Offset Lower Limit must not be above the Upper Limit."

        With ItemList
            .AppendToItem(lRow, "TARGET", False, " ", aszTarget(mrnd.Next(aszTarget.Length)))
            If szID <> "quiet" Then
                lM1 = mrnd.Next(aszMasker.Length)
                lM2 = lM1
                If aszMasker.Length > 1 Then lM2 = (lM1 + 1 + mrnd.Next(aszMasker.Length - 1)) Mod aszMasker.Length
                .AppendToItem(lRow, "MASKER 1", False, " ", aszMasker(lM1))
                .AppendToItem(lRow, "MASKER 2", False, " ", aszMasker(lM2))
            End If
            .AppendToItem(lRow, "M2 OFFSETS", False, " ", TStr(mrnd.Next(lLow, lHigh + 1)))
        End With
        Return ""
    End Function

    ''' <summary>Sorted names of the files in data directory szDir (subfolder szSub) whose lower-case name is Like szPattern.</summary>
    Private Function SoundFiles(ByVal szDir As String, ByVal szSub As String, ByVal szPattern As String) As String()
        Dim szPath As String = IO.Path.Combine(DataDirectory.Path(DataDirectory.IndexOf(szDir)), szSub)
        If Len(szPath) = 0 OrElse Not IO.Directory.Exists(szPath) Then Return New String() {}
        Dim lst As New List(Of String)
        For Each szFile As String In IO.Directory.GetFiles(szPath)
            szFile = IO.Path.GetFileName(szFile)
            If LCase(szFile) Like szPattern Then lst.Add(szFile)
        Next
        lst.Sort(StringComparer.Ordinal)
        Return lst.ToArray()
    End Function

    ''' <summary>
    ''' Writes the stimulus of the current trial of row lRow (the last entries of its file, level and
    ''' offset cells) as two mono 16-bit WAV files in STIM.WorkDir; szOut0/szOut1 get their names (left,
    ''' right). Each signal (T: TARGET, M1: MASKER 1, M2: MASKER 2; a masker only where its file cell is
    ''' set) is scaled by its level in dB (0 dB = the file as it is): the last entry of T/M1/M2 AMPS in
    ''' types 0 and 1 (T/M1/M2 START AMP while that is empty), T/M1/M2 AMP in types 2 and 3; delayed by
    ''' its offset in ms (constants "Target Offset" and "Masker 1 Offset", the last M2 OFFSETS entry);
    ''' and placed: types 0 and 2 convolve it with the filters of the row's HRTF SET at its azimuth
    ''' (T/M1/M2 AZI in degrees, SOFA convention: 90 = left), in windows of the constant "HRTF Window
    ''' Size" samples (0: one window); types 1 and 3 delay one ear by its ITD (T/M1/M2 ITD in us,
    ''' positive: the left ear leads). The sum is scaled down where needed to fit the 16-bit range;
    ''' dScale gets that gain in dB (0 when none was needed). szError gets "" or an error text.
    ''' </summary>
    Public Sub CreateStimulus(ByVal lRow As Integer, ByRef szOut0 As String, ByRef szOut1 As String, ByRef dScale As Double, ByRef szError As String)
        Dim aszSig() As String = {"T", "M1", "M2"}
        Dim aszCol() As String = {"TARGET", "MASKER 1", "MASKER 2"}
        Dim aszDir() As String = {"Sound Files Target", "Sound Files Masker", "Sound Files Masker"}
        Dim adLeft(-1) As Double
        Dim adRight(-1) As Double
        Dim adSig() As Double
        Dim asLeft() As Single = Nothing
        Dim asRight() As Single = Nothing
        Dim szFile, szSub As String
        Dim lRate, lRateX, lWindow, lStart, lX As Integer
        Dim dLevel, dOffset, dPeak As Double
        Dim sDelayL, sDelayR As Single
        Dim blnHRTF As Boolean = (INISettings.glExpType = 0 Or INISettings.glExpType = 2)

        szError = ""
        dScale = 0
        lWindow = CInt(Val(INISettings.gconstExp(0).varValue))
        With ItemList
            For lX = 0 To 2
                szFile = .LastEntry(lRow, aszCol(lX))
                If Len(szFile) = 0 Then
                    If lX = 0 Then szError = "Item " & TStr(lRow + 1) & ": no target sentence." : Exit Sub
                    Continue For
                End If
                szSub = If(lX = 0, "", LCase(Trim(.Item(lRow, "MASKER ID"))))
                szFile = IO.Path.Combine(DataDirectory.Path(DataDirectory.IndexOf(aszDir(lX))), szSub, szFile)
                adSig = ReadWav(szFile, lRateX, szError)
                If Len(szError) Then Exit Sub
                If lX = 0 Then lRate = lRateX
                If lRateX <> lRate Then szError = szFile & ": sampling rate " & TStr(lRateX) & " Hz, not " & TStr(lRate) & " Hz like the target." : Exit Sub

                If INISettings.glExpType < 2 Then
                    dLevel = Val(.LastEntry(lRow, aszSig(lX) & " AMPS", aszSig(lX) & " START AMP"))
                Else
                    dLevel = Val(.Item(lRow, aszSig(lX) & " AMP"))
                End If
                If lX = 2 Then dOffset = Val(.LastEntry(lRow, "M2 OFFSETS")) Else dOffset = Val(INISettings.gconstExp(2 + lX).varValue)
                lStart = CInt(Math.Round(dOffset * lRate / 1000))

                If blnHRTF Then
                    szError = GetHRTF(IO.Path.Combine(DataDirectory.Path(DataDirectory.IndexOf("HRTF Files")), Trim(.Item(lRow, "HRTF SET"))), lRate, Val(.LastEntry(lRow, aszSig(lX) & " AZI")), asLeft, asRight, sDelayL, sDelayR)
                    If Len(szError) Then Exit Sub
                Else
                    ' ITD in us: positive delays the right ear
                    asLeft = New Single() {1}
                    asRight = New Single() {1}
                    sDelayL = CSng(Math.Max(0, -Val(.LastEntry(lRow, aszSig(lX) & " ITD"))) / 1000000.0)
                    sDelayR = CSng(Math.Max(0, Val(.LastEntry(lRow, aszSig(lX) & " ITD"))) / 1000000.0)
                End If
                AddConvolved(adLeft, adSig, 10 ^ (dLevel / 20), lStart + CInt(Math.Round(sDelayL * lRate)), asLeft, lWindow)
                AddConvolved(adRight, adSig, 10 ^ (dLevel / 20), lStart + CInt(Math.Round(sDelayR * lRate)), asRight, lWindow)
                If gblnCancel Then Exit Sub
            Next
        End With

        ' both ears the same length and within the 16-bit range
        lX = Math.Max(adLeft.Length, adRight.Length)
        ReDim Preserve adLeft(lX - 1)
        ReDim Preserve adRight(lX - 1)
        dPeak = 0
        For lX = 0 To adLeft.Length - 1
            dPeak = Math.Max(dPeak, Math.Max(Math.Abs(adLeft(lX)), Math.Abs(adRight(lX))))
        Next
        If dPeak > 32767.0 / 32768.0 Then
            dScale = 20 * Math.Log10(32767.0 / 32768.0 / dPeak)
            For lX = 0 To adLeft.Length - 1
                adLeft(lX) *= 32767.0 / 32768.0 / dPeak
                adRight(lX) *= 32767.0 / 32768.0 / dPeak
            Next
        End If
        szOut0 = "item" & TStr(lRow + 1) & "_L.wav"
        szOut1 = "item" & TStr(lRow + 1) & "_R.wav"
        szError = WriteWav(IO.Path.Combine(STIM.WorkDir, szOut0), adLeft, lRate)
        If Len(szError) = 0 Then szError = WriteWav(IO.Path.Combine(STIM.WorkDir, szOut1), adRight, lRate)
    End Sub

    ''' <summary>
    ''' Adds adSig × dGain, delayed by lStart samples and convolved with asFilter, to adOut (which grows
    ''' as needed), taking lWindow samples of adSig at a time (all at once for 0).
    ''' </summary>
    Private Sub AddConvolved(ByRef adOut() As Double, ByVal adSig() As Double, ByVal dGain As Double, ByVal lStart As Integer, ByVal asFilter() As Single, ByVal lWindow As Integer)
        Dim lEnd As Integer = lStart + adSig.Length + asFilter.Length - 1
        Dim dX As Double
        If adOut.Length < lEnd Then ReDim Preserve adOut(lEnd - 1)
        If lWindow <= 0 Then lWindow = Math.Max(1, adSig.Length)
        For lW As Integer = 0 To adSig.Length - 1 Step lWindow
            For lN As Integer = lW To Math.Min(lW + lWindow, adSig.Length) - 1
                dX = adSig(lN) * dGain
                If dX <> 0 Then
                    For lK As Integer = 0 To asFilter.Length - 1
                        adOut(lStart + lN + lK) += dX * asFilter(lK)
                    Next
                End If
            Next
            Application.DoEvents()
            If gblnCancel Then Exit Sub
        Next
    End Sub

    ''' <summary>
    ''' Filters (left, right) and delays (s) of the HRTF set szFile at the azimuth dAzimuth (degrees,
    ''' elevation 0) for the sampling rate lRate. The set stays open for the next calls until
    ''' bRestartSofa is set or another file or rate is asked for. Returns "" or an error text.
    ''' </summary>
    Private Function GetHRTF(ByVal szFile As String, ByVal lRate As Integer, ByVal dAzimuth As Double, ByRef asLeft() As Single, ByRef asRight() As Single, ByRef sDelayL As Single, ByRef sDelayR As Single) As String
        Dim lErr As Integer
        Try
            If bRestartSofa Or mszSofa <> szFile & "|" & TStr(lRate) Then
                If mpSofa <> IntPtr.Zero Then mysofa_close(mpSofa)
                mszSofa = ""
                mpSofa = IntPtr.Zero
                If Not IO.File.Exists(szFile) Then Return "HRTF set not found: " & szFile
                mpSofa = mysofa_open(szFile, lRate, mlSofaLength, lErr)
                If mpSofa = IntPtr.Zero Then Return "HRTF set " & szFile & " could not be read (libmysofa error " & TStr(lErr) & ")."
                mszSofa = szFile & "|" & TStr(lRate)
                bRestartSofa = False
            End If
            ReDim asLeft(mlSofaLength - 1)
            ReDim asRight(mlSofaLength - 1)
            mysofa_getfilter_float(mpSofa, CSng(Math.Cos(dAzimuth * Math.PI / 180)), CSng(Math.Sin(dAzimuth * Math.PI / 180)), 0, asLeft, asRight, sDelayL, sDelayR)
        Catch ex As DllNotFoundException
            Return "HRTF sets need libmysofa (Debian package libmysofa1): " & ex.Message
        End Try
        Return ""
    End Function
End Module
