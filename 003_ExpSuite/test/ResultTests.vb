Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class ResultTests
    ''' <summary>
    ''' Fills the three columns CalcSRT reads for one row; the item count only grows, so calling it
    ''' again for the same row overwrites that row's track.
    ''' </summary>
    Private Sub Track(ByVal lRow As Integer, ByVal szCondition As String, ByVal szCorrect As String, ByVal szLevels As String)
        If ItemList.ItemCount <= lRow Then ItemList.ItemCount = lRow + 1
        ItemList.Item(lRow, "RESPONSE CONDITION") = szCondition
        ItemList.Item(lRow, "CORRECT") = szCorrect
        ItemList.Item(lRow, "T AMPS") = szLevels
    End Sub

    <Test()> Public Sub CalcSRTAveragesTheLevelsAtTheTurnarounds()
        Start(0)
        ' 3/4 1/4 2/4 2/4 4/4 0/4: turnarounds at trials 2, 3, 5, 6 (not at 2/4 after 2/4)
        Track(0, "2 3 4 5", "3 1 2 2 4 0", "10 8 12 11 11 9")
        Result.CalcSRT(0)
        ' The levels at trials 2, 3, 5 and 6 are 8, 12, 11 and 9, so their mean is 40 / 4 = 10.
        Assert.AreEqual("10", ItemList.Item(0, "SRT"))
        ' one word tested: 1 0 0 1 turns at trials 2 and 4
        Track(0, "3", "1 0 0 1", "5 3 7 9")
        Result.CalcSRT(0)
        ' Levels 3 and 9 at trials 2 and 4 give (3 + 9) / 2 = 6.
        Assert.AreEqual("6", ItemList.Item(0, "SRT"))
        Track(0, "3", "1 1", "5 3")
        Result.CalcSRT(0)
        ' Two right answers in a row give no turnaround, and then the SRT cell is left empty.
        Assert.AreEqual("", ItemList.Item(0, "SRT"))
    End Sub

    <Test()> Public Sub ReCalcSRTWritesTheSRTOfFinishedItems()
        Start(0)
        Track(0, "3", "1 0 0 1", "5 3 7 9")
        Track(1, "3", "1 0 0 1", "5 3 7 9")
        ItemList.ItemStatus(0) = clsItemList.Status.FinishedOK
        Assert.AreEqual("", CallExp("Result", "ReCalcSRT"))
        Assert.AreEqual("6", ItemList.Item(0, "SRT"))
        ' Row 1 has the same track but is not FinishedOK, so ReCalcSRT leaves its SRT empty.
        Assert.AreEqual("", ItemList.Item(1, "SRT"))
        INISettings.glExpType = 2
        ' With type 2 set, ReCalcSRT returns a message containing adaptive instead of an empty
        ' string.
        StringAssert.Contains("adaptive", CallExp("Result", "ReCalcSRT"))
    End Sub

    <Test()> Public Sub PlotStaircaseShowsTheLevelsAndTurnarounds()
        Start(0)
        Track(0, "3", "1 0 0 1", "5 3 7 9")
        ItemList.Item(0, "M1 AMPS") = "4 6 2 0"
        ItemList.ItemIndex = 0
        Assert.AreEqual("", CallExp("Result", "PlotStaircase"))
        Dim frm As frmPlot = Application.OpenForms.OfType(Of frmPlot)().Last()
        ' Closing the window here keeps it from staying open; the asserts below read the series
        ' from the closed form.
        frm.Close()
        Assert.AreEqual({"T", "M1", "Turnarounds"}, frm.Series.Select(Function(s) s.szName).ToArray())
        Assert.AreEqual({2.0, 4.0}, frm.Series(2).adX)
        ' The third series holds the turnarounds: trials 2 and 4, with levels 3 and 9.
        Assert.AreEqual({3.0, 9.0}, frm.Series(2).adY)
        ItemList.ItemIndex = 1
        Track(1, "3", "", "")
        StringAssert.Contains("no staircase", CallExp("Result", "PlotStaircase"))
    End Sub
End Class
