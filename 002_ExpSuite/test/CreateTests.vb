Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

''' <summary>
''' Each test calls module Create's functions through the shared framework state (ItemList,
''' glExpType, gfreqParL/R, WorkDir) and checks both their return texts and what they write back
''' into that state.
''' </summary>
<TestFixture()> Public Class CreateTests
    ''' <summary>
    ''' StartWithRow fills these columns by position, so a test's values must follow this order; the
    ''' columns are the same as in Example's item list.
    ''' </summary>
    Private Shared ReadOnly maszCol() As String = {"El L", "El R", "CPP", "AM Period", "SIPI Delay", "Modulation Depth", "SIPI Phase", "SIPI Factor", "SIPI Period", "ITD", "Order"}

    ''' <summary>Starts the framework with one item row (values in the order of maszCol) and fitting values of 12 electrodes per ear.</summary>
    Private Sub StartWithRow(ByVal lType As Integer, ByVal ParamArray aszValue() As String)
        ' Columns are added only after StartProgram, and only the first UBound(aszValue)+1 columns
        ' get values; with no values, as in the Stimulus test, the row's cells are left unset.
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        For Each szCol As String In maszCol
            ItemList.AddCol(szCol, clsItemList.ItemListFlags.ifNumeric)
        Next
        ItemList.ItemCount = 1
        For lX As Integer = 0 To UBound(aszValue)
            ItemList.Item(0, maszCol(lX)) = aszValue(lX)
        Next
        glExpType = lType
        ' ReDim leaves the 12 entries per ear at default values, so every fitting field (sAmp
        ' among them) is 0, which the Stimulus test checks against the descriptor's copy.
        ReDim gfreqParL(11)
        ReDim gfreqParR(11)
    End Sub

    <Test()> Public Sub CheckPeriodRatioWantsAWholeRatioInTheMonoTypeAndWritesTheNearestMultipleBack()
        ' CPP 300 and AM Period 1000 give a ratio of about 3.33, which is not whole, so the call
        ' is expected to fail and write back 900 (3 × 300).
        StartWithRow(gexpITD_Mono_AM_SIPI, "3", "3", "300", "1000")
        StringAssert.StartsWith("Line 1:", CheckPeriodRatio(0))
        Assert.AreEqual("900", ItemList.Item(0, "AM Period"))
        ' With 900 now in the row, 900 / 300 = 3, so the same check is expected to pass.
        Assert.AreEqual("", CheckPeriodRatio(0))
        ' In the rhythm type the test expects no ratio check, and the non-whole 1000 is expected
        ' to stay unchanged.
        glExpType = gexpRhythm
        ItemList.Item(0, "AM Period") = "1000"
        Assert.AreEqual("", CheckPeriodRatio(0))
        Assert.AreEqual("1000", ItemList.Item(0, "AM Period"))
    End Sub

    <Test()> Public Sub CountTurnaroundsCountsUntilAnItemOutside0To1()
        Dim lN As Integer
        ' Every item of "1 0 1 1" lies in 0 to 1, so False is expected; the second call uses ","
        ' as separator, and its 2 is outside the range, so True is expected.
        Assert.IsFalse(CountTurnarounds(lN, "1 0 1 1"))
        Assert.AreEqual(3, lN)
        Assert.IsTrue(CountTurnarounds(lN, "1,2,1", ","))
        Assert.AreEqual(1, lN)
    End Sub

    <Test()> Public Sub StimFileNameEncodesTheParametersPerType()
        glExpType = gexpITD_Bi_AM_SIPI
        ' The expected name shows ITD 300.6 rounded to 301 and SIPI delay 0.254 rounded to 0.25,
        ' with every parameter given a label.
        Assert.AreEqual("Dur300On10Off10Buff100ITD301CPP500SIPIDel0.25MD0.8SIPIPh0.5AMPer2000SIPIPer8000El3Amp80Rnd1_L",
                        StimFileName("L", 3, 300.6, 500, 0.254, 0.8, 0.5, 2000, 8000, 80, 1))
        glExpType = gexpRhythm
        ' For rhythm the expected timing is On0 Off0 Buff600 rather than Config's 10/10/100.
        StringAssert.StartsWith("Dur300On0Off0Buff600ITD150", StimFileName("R", 3, 150, 500, 0, 0, 0, 500, 500, 80, 0))
        glExpType = gexpRhythm + 1
        ' A type past gexpRhythm is expected to give no name at all.
        Assert.AreEqual("", StimFileName("L", 3, 0, 500, 0, 0, 0, 500, 500, 80, 0))
    End Sub

    <Test()> Public Sub StimSequenceKeepsExistingFilesAndMakesTheMissingOnes()
        ' Left electrode 3 and right electrode 4; AM Period 2000 is 4 × CPP 500, so the ratio
        ' check passes.
        StartWithRow(gexpITD_Mono_AM_SIPI, "3", "4", "500", "2000", "0", "0.8", "0", "4")
        ' The left file exists whichever random 0/1 StimSequence draws.
        For lRnd As Integer = 0 To 1
            ' The left file is written for both random values with level 70, the left level passed
            ' below, so StimSequence must find an existing file.
            IO.File.WriteAllText(IO.Path.Combine(WorkDir, StimFileName("L", 3, 0, 500, 0, 0.8, 0, 2000, 8000, 70, lRnd) & ".stm"), "old")
        Next
        ' szL2 and szR2 start as "x" so the test can see that the mono type leaves them unchanged.
        Dim szL1 As String = "", szR1 As String = "", szL2 As String = "x", szR2 As String = "x"
        Assert.AreEqual("", StimSequence(0, szL1, szR1, szL2, szR2, 70, 80))
        Assert.AreEqual("old", IO.File.ReadAllText(IO.Path.Combine(WorkDir, szL1 & ".stm")))
        Dim asz() As String = IO.File.ReadAllLines(IO.Path.Combine(WorkDir, szR1 & ".stm"))
        ' The right file did not exist, so it is read back to check lines of a newly written
        ' stimulus.
        CollectionAssert.IsSubsetOf({"Electrode=4", "PulsePeriod=100", "PulseNr=60000", "FadeIn=2000"}, asz)
        ' The empty SIPI Period cell is expected to be filled with 8000, which equals AM Period
        ' 2000 × SIPI Factor 4.
        Assert.AreEqual("8000", ItemList.Item(0, "SIPI Period"))
        Assert.AreEqual("x", szL2)
        ' A CPP that does not divide the AM Period stops before any file is made.
        ItemList.Item(0, "CPP") = "300"
        ' The file count before and after shows that the failing call writes no stimulus file.
        Dim lFiles As Integer = IO.Directory.GetFiles(WorkDir).Length
        StringAssert.StartsWith("Line 1:", StimSequence(0, szL1, szR1, szL2, szR2, 70, 80))
        Assert.AreEqual(lFiles, IO.Directory.GetFiles(WorkDir).Length)
    End Sub

    <Test()> Public Sub StimulusRefusesAnUnknownEarAndMissingFittingValues()
        StartWithRow(gexpITD_Mono_AM_SIPI)
        ' The marker "kept" shows whether a refused call touches the left descriptor.
        gstLeft.szStimFile = "kept"
        ' Ear 2 is outside the permitted 0 and 1.
        Assert.AreEqual("Unknown ear type. Only 0 and 1 are permitted.", Stimulus("f", 2, 3, "HR", 0, 500, 0, 0.8, 0, 2000, 4, 0, 80))
        Assert.AreEqual("kept", gstLeft.szStimFile)
        ' The descriptor gets its own copy of the fitting values.
        Assert.AreEqual("", Stimulus("f", 0, 3, "HR", 0, 500, 0, 0.8, 0, 2000, 4, 0, 80))
        ' The level 80 is expected in the descriptor, while the global fitting entry stays 0.
        Assert.AreEqual(80, gstLeft.freqPar(2).sAmp)
        Assert.AreEqual(0, gfreqParL(2).sAmp)
        ' With both fitting arrays cleared, each ear is expected to report its own missing values.
        gfreqParL = Nothing
        gfreqParR = Nothing
        StringAssert.Contains("left ear are missing", Stimulus("f", 0, 3, "HR", 0, 500, 0, 0.8, 0, 2000, 4, 0, 80))
        StringAssert.Contains("right ear are missing", Stimulus("f", 1, 3, "HR", 0, 500, 0, 0.8, 0, 2000, 4, 0, 80))
    End Sub
End Class
