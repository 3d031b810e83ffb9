Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

''' <summary>005's jobs, each through its own Events as the main window calls them.</summary>
<TestFixture()> Public Class JobTests
    <Test()> Public Sub CreateItemListCrossesTheVariablesOfEachType()
        For Each lType As Integer In {0, 1, 2}
            ' Pairs are (variable index, values): variable 0 has two values and variables 8 and 9
            ' one each, so crossing gives 2 items.
            NewList(lType, 0, "300;600", 8, "4", 9, "3")
            Assert.AreEqual(2, ItemList.ItemCount)
            Assert.AreEqual("600", ItemList.Item(1, "Center"))
            ' The same variable 8 lands in a column whose name depends on the type.
            Assert.AreEqual("4", ItemList.Item(1, {"T_diff_Start", "T_Start_ITD", "T_diff"}(lType)))
            ' Only type 2 is checked for variable 9 in LevDiff_Start.
            If lType = 2 Then Assert.AreEqual("3", ItemList.Item(1, "LevDiff_Start"))
        Next
    End Sub

    <Test()> Public Sub CreateAllStimuliWritesEveryVariantOfEveryItem()
        For Each lType As Integer In {0, 1, 2}
            NewList(lType, 0, "300;600", 4, "0.05", 8, "100")
            ' CloseMsgBoxes returns the texts of the boxes it closed, so an empty result means no
            ' message was shown.
            Assert.IsEmpty(CloseMsgBoxes(Sub() FWintern.CallExp("Events", "OnCreateAllStimuli")))
            ' Two items times the variants per item (2, 2 or 4) gives 4, 4 or 8 files per ear.
            Assert.AreEqual(2 * {2, 2, 4}(lType), IO.Directory.GetFiles(STIM.WorkDir, "Item*_L.wav").Length)
            Assert.AreEqual(2 * {2, 2, 4}(lType), IO.Directory.GetFiles(STIM.WorkDir, "Item*_R.wav").Length)
        Next
    End Sub

    <Test()> Public Sub StimulateSelectedPlaysTheItemsNewStimulusOnce()
        NewList(0, 4, "0.05")
        StartOutputServer()
        ' With no pre-stimulus break, the timing below depends only on the 600 ms stimulus.
        INISettings.glPreStimBreak = 0
        Dim szL As String = "", szR As String = "", lTO As Integer = 0
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Assert.AreEqual("", Events.OnStimulateSelected(0, lTO, szL, szR))
        ' OnStimulateSelected returns only after the stimulus has played, and it reports its
        ' length of 600 in lTO.
        Assert.GreaterOrEqual(sw.ElapsedMilliseconds, 600)
        Assert.AreEqual(600, lTO)
        ' These are the server commands expected for one stimulus: volume on, both ears' files
        ' loaded, start, finish, stop and volume off.
        For Each sz As String In {"/DAC/SetVol/* 100", "/Play/Load/0 " & IO.Path.Combine(STIM.WorkDir, szL & ".wav"),
                                  "/Play/Load/1 " & IO.Path.Combine(STIM.WorkDir, szR & ".wav"), "player 1: 600 ms",
                                  "/Play/Start/*", "-> /Play/Finished", "/Play/Stop/*", "/DAC/SetVol/* 0"}
            Assert.IsTrue(WaitForLog(sz), sz & " in:" & vbLf & OutputServerLog())
        Next
    End Sub

    <Test()> Public Sub StimulateAllPlaysEveryItemInTurn()
        NewList(2, 0, "300;600", 4, "0.05")
        StartOutputServer()
        INISettings.glPreStimBreak = 0
        Assert.IsEmpty(CloseMsgBoxes(Sub() Call Events.OnStimulateAll()))
        For Each sz As String In {"Item1_", "Item2_"}
            Assert.IsTrue(WaitForLog("/Play/Load/0 " & IO.Path.Combine(STIM.WorkDir, sz)), OutputServerLog())
        Next
        ' Split yields one piece more than there are separators, so subtracting 1 counts the
        ' finished playbacks: one per item.
        Assert.AreEqual(2, Split(OutputServerLog(), "-> /Play/Finished").Length - 1)
    End Sub
End Class
