Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

''' <summary>005's jobs, each through its own Events as the main window calls them.</summary>
<TestFixture()> Public Class JobTests
    <Test()> Public Sub CreateItemListCrossesTheVariablesOfEachType()
        For Each lType As Integer In {0, 1, 2}
            NewList(lType, 0, "300;600", 8, "4", 9, "3")
            Assert.AreEqual(2, ItemList.ItemCount)
            Assert.AreEqual("600", ItemList.Item(1, "Center"))
            Assert.AreEqual("4", ItemList.Item(1, {"T_diff_Start", "T_Start_ITD", "T_diff"}(lType)))
            If lType = 2 Then Assert.AreEqual("3", ItemList.Item(1, "LevDiff_Start"))
        Next
    End Sub

    <Test()> Public Sub CreateAllStimuliWritesEveryVariantOfEveryItem()
        For Each lType As Integer In {0, 1, 2}
            NewList(lType, 0, "300;600", 4, "0.05", 8, "100")
            Assert.IsEmpty(CloseMsgBoxes(Sub() FWintern.CallExp("Events", "OnCreateAllStimuli")))
            Assert.AreEqual(2 * {2, 2, 4}(lType), IO.Directory.GetFiles(STIM.WorkDir, "Item*_L.wav").Length)
            Assert.AreEqual(2 * {2, 2, 4}(lType), IO.Directory.GetFiles(STIM.WorkDir, "Item*_R.wav").Length)
        Next
    End Sub
End Class
