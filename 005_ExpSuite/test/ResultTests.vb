Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class ResultTests
    <Test()> Public Sub CalcGeoMeanStdUsesTheLastReversalsCounted()
        NewList(0)
        ' Only the last 4 reversals count, 2 4 8 16: their geometric mean is 1024^(1/4) = 5.65685.
        ' Their log-domain sample standard deviation is sqrt(5/3)·ln 2 = 0.8948, and e^0.8948 =
        ' 2.44697.
        INISettings.gconstExp(4).varValue = "4"
        ItemList.Item(0, "ReversalVec") = "8 1 2 4 8 16"
        Result.CalcGeoMeanStd(0)
        Assert.AreEqual(5.65685, Val(ItemList.Item(0, "Thr")), 0.00001)
        Assert.AreEqual(2.44697, Val(ItemList.Item(0, "Std")), 0.00001)
    End Sub

    <Test()> Public Sub ReCalcThrStdRecalculatesFinishedItemsAndNamesThoseWithoutThreshold()
        NewList(0, 0, "300;400;500")
        INISettings.gconstExp(3).varValue = "3"
        INISettings.gconstExp(4).varValue = "2"
        ItemList.Item(0, "ReversalVec") = "1 2 8"
        ItemList.ItemStatus(0) = clsItemList.Status.FinishedOK
        ItemList.Item(1, "ReversalVec") = "1 2"
        ItemList.Item(2, "ReversalVec") = "1 0 2"
        ' Row 0 yields sqrt(2·8) = 4 from its last two reversals. Row 1 keeps an empty Thr. Only
        ' row 2 is named, by its 1-based number 3.
        Dim szErr As String = FWintern.CallExp("Result", "ReCalcTHRStd")
        Assert.AreEqual("4", ItemList.Item(0, "Thr"))
        Assert.AreEqual("", ItemList.Item(1, "Thr"), "not finished")
        Assert.That(szErr, Does.Contain("item(s) 3."))
    End Sub

    <Test()> Public Sub PlotStaircasePlotsTheSelectedTrackWithItsReversals()
        NewList(2, 0, "300;400")
        INISettings.gconstExp(19).varValue = "1"
        ItemList.Item(1, "LevDiff") = "5 5 9 7.4 5.8 9.8"
        ItemList.Item(1, "Correct") = "0 0 1 1 0 1"
        ItemList.ItemIndex = 1
        Assert.AreEqual("", FWintern.CallExp("Result", "PlotStaircase"))
        Dim frm As frmPlot = Application.OpenForms.OfType(Of frmPlot).Single()
        ' The form is closed before the checks, and its series arrays stay readable afterwards.
        frm.Close()
        Assert.AreEqual({5, 5, 9, 7.4, 5.8, 9.8}, frm.Series(0).adY)
        ' The reversal markers carry 1-based trial numbers: trials 3, 5 and 6 of the six.
        Assert.AreEqual({3, 5, 6}, frm.Series(1).adX)
        Assert.AreEqual({9, 5.8, 9.8}, frm.Series(1).adY)
    End Sub

    <Test()> Public Sub ShowResultsListsThrAndStdOfEveryItem()
        NewList(1, 0, "300;400")
        ItemList.Item(1, "Thr") = "12.5"
        ItemList.Item(1, "Std") = "1.3"
        Dim texts = CloseMsgBoxes(Sub() Assert.AreEqual("", FWintern.CallExp("Result", "ShowResults")))
        ' Row 0 has neither Thr nor Std, so its line shows both as empty.
        Assert.That(texts.Single(), Does.Contain("Item 1: Thr = , Std = ").And.Contain("Item 2: Thr = 12.5, Std = 1.3"))
    End Sub

    <Test()> Public Sub TestRandomizerCountsTheOutcomesOfEachType()
        NewList(0)
        For Each lType As Integer In {0, 1, 2}
            INISettings.glExpType = lType
            Dim texts = CloseMsgBoxes(Sub() Assert.AreEqual("", FWintern.CallExp("Result", "TestRandomizer")))
            ' The first line of the message is skipped as a heading; each remaining line is
            ' "outcome: count".
            Dim aszLines() As String = Split(texts.Single(), vbCrLf).Skip(1).ToArray()
            Assert.AreEqual(If(lType = 2, 4, 2), aszLines.Length, texts.Single())
            Assert.AreEqual(1000, aszLines.Sum(Function(sz) CInt(Split(sz, ": ")(1))))
            ' The 1000 draws must spread evenly enough: each of 2 outcomes (500 expected) must
            ' exceed 420, and each of 4 outcomes (250 expected) must exceed 180.
            Assert.That(aszLines.All(Function(sz) CInt(Split(sz, ": ")(1)) > If(lType = 2, 180, 420)), texts.Single())
        Next
    End Sub
End Class
