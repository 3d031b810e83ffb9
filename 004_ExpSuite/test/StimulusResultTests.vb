Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

''' <summary>004: item list, stimuli, thresholds and result entries through the experiment's own code.</summary>
<TestFixture()> Public Class StimulusResultTests
    ''' <summary>
    ''' Program directory returned by StartProgram for the current test; it holds "Sound Files" and
    ''' the s.ini written by GlNtaFollowsMaxReversals.
    ''' </summary>
    Private mszDir As String
    Private mszSounds As String

    ''' <summary>
    ''' Each test starts a fresh program of type 0 with acoustic output and points "Sound Files" at
    ''' a new folder. Seed 1 makes noise.wav the same in every run.
    ''' </summary>
    <SetUp()> Public Sub SetUp()
        mszDir = StartProgram(GetType(FWintern).Assembly)
        INISettings.glExpType = 0
        INISettings.gStimOutput = STIM.GENMODE.genAcoustical
        mszSounds = IO.Path.Combine(mszDir, "Sound Files")
        IO.Directory.CreateDirectory(mszSounds)
        DataDirectory.Path(DataDirectory.IndexOf("Sound Files")) = mszSounds
        Dim rnd As New Random(1)
        Sound("noise.wav", Function(l) rnd.NextDouble() - 0.5)
    End Sub

    ''' <summary>Writes a 0.25 s sound file of samples f(i) into the "Sound Files" directory.</summary>
    Friend Sub Sound(ByVal szName As String, ByVal f As Func(Of Integer, Double))
        ' 12000 samples at 48000 Hz give the 0.25 s that VocoderStimuliLastAsLongAsTheirSounds
        ' expects as 250.
        STIM.WriteWav(IO.Path.Combine(mszSounds, szName), Enumerable.Range(0, 12000).Select(f).ToArray(), 48000)
    End Sub

    ''' <summary>Item list of lType for one strategy, masker number and masking, and the given Delta / start values.</summary>
    Friend Sub MakeList(ByVal lType As Integer, ByVal szMasking As String, ByVal ParamArray aszDelta() As String)
        INISettings.glExpType = lType
        gvarExp(0).varValue = {"Acoustic"}
        gvarExp(5).varValue = {"2"}
        gvarExp(6).varValue = Split(szMasking, ";")
        ' Variable 7 takes every delta as its own entry, so each adds a set of rows; variable 6
        ' gets the maskings split on ";".
        gvarExp(7).varValue = aszDelta
        ' A nonzero return means the list was not built, and every test using MakeList stops here.
        Assert.AreEqual(0, Events.OnCreateItemList())
    End Sub

    Private Function Wav(ByVal szName As String) As Double()
        Dim d() As Double = Nothing
        ' ReadSound returns "" on success; any error text fails the test.
        Assert.AreEqual("", Stimulus.ReadSound(IO.Path.Combine(STIM.WorkDir, szName), d))
        Return d
    End Function

    ''' <summary>Lag k (samples) by which a is delayed against b.</summary>
    Private Function Lag(ByVal a() As Double, ByVal b() As Double) As Integer
        ' dBest starts at Double.MinValue, so k = -40 always sets a first best value.
        Dim lBest As Integer = 0, dBest As Double = Double.MinValue
        For k As Integer = -40 To 40
            Dim dSum As Double = 0
            ' The loop starts at 40 and ends at Length-41, so b(i - k) stays inside the array for
            ' every k in -40..40. If a(i) = b(i - 24), the sum peaks at k = 24.
            For i As Integer = 40 To a.Length - 41
                dSum += a(i) * b(i - k)
            Next
            If dSum > dBest Then dBest = dSum : lBest = k
        Next
        Return lBest
    End Function

    ''' <summary>Frequency from the rising zero crossings.</summary>
    Private Function Freq(ByVal d() As Double) As Double
        ' Rising crossings are where a negative sample is followed by a non-negative one.
        Dim l As List(Of Integer) = Enumerable.Range(1, d.Length - 1).Where(Function(i) d(i - 1) < 0 And d(i) >= 0).ToList()
        ' A 200 Hz sine crosses near samples 240, 480, ..., 11760, giving 48 periods over 11520
        ' samples and 200 Hz. It needs at least two crossings.
        Return (l.Count - 1) * 48000.0 / (l.Last - l.First)
    End Function

    <Test()> Public Sub CreateItemListBuildsEveryCombinationAndOrder()
        MakeList(0, "0;1", "200", "500")
        ' 1 strategy, 1 filter each, 1 masker number, 2 maskings, 2 deltas, 2 orders
        Assert.AreEqual(8, ItemList.ItemCount)
        ' Order changes fastest, then Delta, so row 3 is the second delta with Order +1.
        Assert.AreEqual({"-1", "1", "-1", "1"}, Enumerable.Range(0, 4).Select(Function(l) ItemList.Item(l, "Order")).ToArray())
        Assert.AreEqual("500", ItemList.Item(3, "Delta ITD"))
        ' For type 3 the delta becomes "Start Value Delta F0".
        MakeList(3, "1", "300")
        Assert.AreEqual(1, ItemList.ItemCount)
        Assert.AreEqual("300", ItemList.Item(0, "Start Value Delta F0"))
        ' With variable 2 cleared, OnCreateItemList must return 1 and warn.
        gvarExp(2).varValue = Nothing
        Dim texts = CloseMsgBoxes(Sub() Assert.AreEqual(1, Events.OnCreateItemList()))
        StringAssert.Contains("define all Variables", texts(0))
    End Sub

    <Test()> Public Sub DuplicateIndicesWarnAndCancelStops()
        MakeList(0, "0", "500")
        Assert.AreEqual("", Events.CheckIndices())
        ItemList.Item(1, "Index") = "1"
        ' Row indices in the text are 1-based: rows 0 and 1 appear as 1 and 2.
        StringAssert.Contains("Rows numbers: 1 and 2", Events.CheckIndices())
        Dim szRet As String = Nothing
        ' Cancel at the duplicate warning sets gblnCancel, and no stimulus file may be written.
        Dim texts = CloseMsgBoxes(Sub() szRet = Events.OnStimulateSelected(0, 0, "", ""), DialogResult.Cancel)
        StringAssert.Contains("indices appear multiple times", texts(0))
        Assert.AreEqual("", szRet)
        Assert.IsTrue(gblnCancel)
        Assert.IsEmpty(IO.Directory.GetFiles(STIM.WorkDir))
    End Sub

    <Test()> Public Sub ItdPutsTheRightLeadIntoPair2()
        MakeList(0, "0", "500")
        ' 0.0005 s × 48000 Hz = 24 samples.
        ItemList.Item(0, "Delta ITD") = "100 500"      ' the last entry counts: 500 us = 24 samples
        Dim sz(3) As String, dAmp As Double
        Assert.AreEqual("", Stimulus.CreateStimulus(0, sz(0), sz(1), sz(2), sz(3), dAmp, ""))
        Assert.AreEqual("noise.wav", ItemList.Item(0, "Word 1"))
        ' Pair 1 has no lag; in pair 2 the left ear trails the right by 24 samples.
        Assert.AreEqual(0, Lag(Wav(sz(0)), Wav(sz(1))))
        Assert.AreEqual(24, Lag(Wav(sz(2)), Wav(sz(3))))
        Dim ab() As Byte = IO.File.ReadAllBytes(IO.Path.Combine(STIM.WorkDir, sz(2)))
        ' Offsets 22, 24 and 34 of a canonical RIFF/WAVE header hold channels, sample rate and
        ' bits per sample: mono, 48 kHz, 16 bit.
        Assert.AreEqual({1, 48000, 16}, {BitConverter.ToInt16(ab, 22), BitConverter.ToInt32(ab, 24), BitConverter.ToInt16(ab, 34)})
    End Sub

    <Test()> Public Sub F0LowersPair2AndMaskersFollowTheTmr()
        Sound("tone.wav", Function(l) 0.5 * Math.Sin(2 * Math.PI * 200 * l / 48000))
        Sound("masker.wav", Function(l) 0.1 * Math.Sin(2 * Math.PI * 1000 * l / 48000))
        MakeList(1, "0", "500")
        ItemList.Item(0, "Word 1") = "tone.wav"
        Dim sz(3) As String, dAmp As Double
        Assert.AreEqual("", Stimulus.CreateStimulus(0, sz(0), sz(1), sz(2), sz(3), dAmp, ""))
        Assert.AreEqual(200, Freq(Wav(sz(1))), 0.5)
        ' A Delta of 500 cents (1200 per octave) lowers 200 Hz to about 149.8 Hz in pair 2.
        Assert.AreEqual(200 * 2 ^ (-500 / 1200), Freq(Wav(sz(2))), 0.5)
        Assert.AreEqual(Wav(sz(2)), Wav(sz(3)))
        ' Masking on with two maskers at TMR 10 dB: each masker is 10 dB below the word.
        ItemList.Item(1, "Masking") = "1"
        ItemList.Item(1, "Word 1") = "tone.wav"
        ItemList.Item(1, "Sentence 1") = "masker.wav"
        ItemList.Item(1, "Sentence 2") = "masker.wav"
        Assert.AreEqual("", Stimulus.CreateStimulus(1, sz(0), sz(1), sz(2), sz(3), dAmp, ""))
        Assert.AreNotEqual("", ItemList.Item(1, "Start Sample 2"))
        Dim d() As Double = Wav(sz(0))
        Dim fAmp As Func(Of Double, Double) = Function(f) Math.Sqrt(Enumerable.Range(0, 12000).Sum(Function(i) d(i) * Math.Cos(2 * Math.PI * f * i / 48000)) ^ 2 + Enumerable.Range(0, 12000).Sum(Function(i) d(i) * Math.Sin(2 * Math.PI * f * i / 48000)) ^ 2)
        ' fAmp is the DFT magnitude over the 12000 samples; 200 and 1000 Hz are multiples of the 4
        ' Hz bin spacing. The two identical maskers add in phase, doubling amplitude (+6.02 dB),
        ' so the word stands about 3.98 dB above them.
        Assert.AreEqual(10 - 6.02, 20 * Math.Log10(fAmp(200) / fAmp(1000)), 0.2)
    End Sub

    <Test()> Public Sub VocoderStimuliLastAsLongAsTheirSounds()
        MakeList(0, "0", "500")
        INISettings.gStimOutput = STIM.GENMODE.genVocoder
        ' bRestartCImode is set as a connection would set it, before electric stimuli are made.
        bRestartCImode = True   ' as after Connect
        Dim sz(3) As String, dAmp As Double
        Assert.AreEqual("", Stimulus.CreateStimulus(0, sz(0), sz(1), sz(2), sz(3), dAmp, ""))
        Assert.AreEqual("Item1_L2.stm", sz(2))
        Assert.AreEqual(250, Output.GetStimulusDuration(IO.Path.Combine(STIM.WorkDir, sz(0))))
        ' The .stm of pair 2 must last as long as the .wav it was made from.
        Assert.AreEqual(Output.GetStimulusDuration(IO.Path.Combine(STIM.WorkDir, "Item1_L2.wav")), Output.GetStimulusDuration(IO.Path.Combine(STIM.WorkDir, sz(2))))
    End Sub

    <Test()> Public Sub CreateAllStimuliWritesEveryItemAndReportsMissingSounds()
        MakeList(2, "0", "500")
        Events.OnCreateAllStimuli()
        Assert.AreEqual("500", ItemList.Item(0, "Delta ITD"))
        Assert.IsTrue(IO.File.Exists(IO.Path.Combine(STIM.WorkDir, "Item1_R2.wav")))
        ' The path points to a folder that was never created.
        DataDirectory.Path(DataDirectory.IndexOf("Sound Files")) = IO.Path.Combine(mszDir, "none")
        Dim texts = CloseMsgBoxes(Sub() Events.OnCreateAllStimuli())
        StringAssert.Contains("""Sound Files"" directory does not exist", texts(0))
    End Sub

    <Test()> Public Sub GlNtaFollowsMaxReversals()
        Assert.AreEqual(8, glNta)
        Dim szIni As String = IO.Path.Combine(mszDir, "s.ini")
        IO.File.WriteAllText(szIni, "[Constants]" & vbLf & "MaxReversals=5" & vbLf)
        Assert.AreEqual("", INISettings.LoadSettings(szIni))
        Assert.AreEqual(5, glNta)
        Dim frm As frmSettings = Global.ExpSuite.My.MyProject.Forms.frmSettings
        frm.Show()
        ' The constant row is found by its Tag, 8, the MaxReversals constant; after OK, glNta
        ' follows the grid value.
        frm.grdConst.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Tag = 8).Cells(1).Value = "3"
        frm.cmdOK.PerformClick()
        Assert.AreEqual(3, glNta)
    End Sub

    <Test()> Public Sub ThrAndStdAreGeometricOverTheCountedReversals()
        MakeList(2, "0", "500")
        ' Constant 9 is set to 4, so the last four reversals, 100 200 400 800, count.
        gconstExp(9).varValue = "4"
        ItemList.Item(0, "ReversalVec") = "1000 800 100 200 400 800"
        Assert.AreEqual("", Result.CalcThrStdForItem(0))
        ' (100·200·400·800)^(1/4) = 6.4e9^(1/4) = √80000 ≈ 282.84.
        Assert.AreEqual(Math.Sqrt(80000), Val(ItemList.Item(0, "Thr")), 0.001)
        ' The logs are spaced by ln 2, and their sample SD is ln 2·√(5/3) ≈ 0.8948. exp(0.8948) ≈
        ' 2.447.
        Assert.AreEqual(2.447, Val(ItemList.Item(0, "Std")), 0.0001)
        ItemList.Item(0, "ReversalVec") = "1000 0"
        StringAssert.Contains("must be positive", Result.CalcThrStdForItem(0))
    End Sub

    <Test()> Public Sub ResultEntriesRecalcAndPlot()
        MakeList(2, "0", "500")
        ItemList.Item(0, "ReversalVec") = "400 100"
        ItemList.Item(0, "Delta ITD") = "500 396.85 500 1000"
        ItemList.Item(0, "Correct") = "1 0 0 1"
        Assert.AreEqual("", FWintern.CallExp("Result", "ReCalcThrStd"))
        ' √(400·100) = 200.
        Assert.AreEqual("200", ItemList.Item(0, "Thr"))
        Assert.AreEqual("", FWintern.CallExp("Result", "PlotStaircase"))
        Dim frm As frmPlot = Application.OpenForms.OfType(Of frmPlot).Last()
        Assert.AreEqual({"Delta ITD", "Reversals", "Thr"}, frm.Series.Select(Function(s) s.szName).ToArray())
        ' Correct "1 0 0 1" changes at trials 2 and 4, marking Delta ITD values 396.85 and 1000.
        Assert.AreEqual({396.85, 1000}, frm.Series(1).adY)
        frm.Close()
        ItemList.Item(0, "Delta ITD") = ""
        ' An emptied track gives an error text instead of a plot.
        StringAssert.Contains("no Delta ITD track", FWintern.CallExp("Result", "PlotStaircase"))
    End Sub
End Class
