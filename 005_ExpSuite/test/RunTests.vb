Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

''' <summary>Start Experiment through 005's Events, answered with keys against the output server stand-in.</summary>
<TestFixture()> Public Class RunTests
    ''' <summary>
    ''' Runs type lType from row 0 as the main window does (OnExpShow, OnStartExperiment). A timer presses
    ''' Space and an answer key in turn; the n-th answer of an item is wrong where szScript(n) is "0", else
    ''' right (read from the trial's T_vec, MoveDir or OrdLev).
    ''' </summary>
    Private Function Run(ByVal lType As Integer, ByVal szScript As String) As String
        StartOutputServer()
        ' All pauses are zero, so trials follow one another with no waits.
        INISettings.glPreStimBreak = 0
        INISettings.glPreStimVisu = 0
        INISettings.glPostStimVisu = 0
        INISettings.glInterStimBreak = 0
        Dim blnSpace As Boolean
        ' The callback runs repeatedly; blnSpace alternates, so one call presses Space and the
        ' next one answers.
        Return RunExperiment(Sub(frm)
                     blnSpace = Not blnSpace
                     If blnSpace Then frm.ProcessKey(32) : Return
                     Dim lRow As Integer = ItemList.ItemIndex
                     ' This is the right answer index for each type. Type 0: 0 when the first tone
                     ' is lower. Type 1: 0 for a negative MoveDir. Type 2: 1 when OrdLev is 2.
                     Dim lRight As Integer = {If(Last(lRow, "T_vec1") < Last(lRow, "T_vec2"), 0, 1),
                                              If(Last(lRow, "MoveDir") < 0, 0, 1), If(Last(lRow, "OrdLev") = 2, 1, 0)}(lType)
                     ' lN is the number of answers already given: an empty Correct splits into one
                     ' element, so it gives 0, and "1 0" gives 2.
                     Dim lN As Integer = Split(Trim(ItemList.Item(lRow, "Correct")), " ").Length - If(ItemList.Item(lRow, "Correct") = "", 1, 0)
                     ' Once the script runs out, every further answer is right.
                     If lN < szScript.Length AndAlso szScript(lN) = "0"c Then lRight = 1 - lRight
                     frm.ProcessKey(If(lType = 1, {37, 39}, {104, 98})(lRight))
                     End Sub)
    End Function

    Private Function Last(ByVal lRow As Integer, ByVal szCol As String) As Double
        ' Last takes the last space-separated entry of the cell, and Val turns an empty one into
        ' 0.
        Return Val(Split(ItemList.Item(lRow, szCol), " ").Last())
    End Function

    <Test()> Public Sub StartExperimentRunsEachTypeUntilItsItemsFinish()
        For Each lType As Integer In {0, 1, 2}
            NewList(lType, 0, "300;600", 4, "0.01", 8, {"0.05", "100", "0.05"}(lType))
            INISettings.gconstExp(3).varValue = "2"
            INISettings.gconstExp(4).varValue = "2"
            INISettings.gconstExp(19).varValue = "0"
            ' Script "101" answers right, wrong, right, so each item ends with Correct "1 0 1" and
            ' three logged values. That makes 2·3 = 6 playbacks.
            Assert.AreEqual("", Run(lType, "101"), "type " & lType)
            For lRow As Integer = 0 To 1
                Assert.AreEqual(clsItemList.Status.FinishedOK, ItemList.ItemStatus(lRow), "type " & lType)
                Assert.AreEqual("1 0 1", ItemList.Item(lRow, "Correct"))
                Assert.AreEqual(3, Split(ItemList.Item(lRow, {"T_diff", "T_ITD", "LevDiff"}(lType)), " ").Length)
                Assert.AreNotEqual("", ItemList.Item(lRow, "Thr"))
            Next
            Assert.AreEqual(6, Split(OutputServerLog(), "-> /Play/Finished").Length - 1)
        Next
    End Sub

    <Test()> Public Sub PitchKeepsTheValueInFamiliarizationStepsUpByStepUpAndEndsAtMaxReversals()
        NewList(0, 4, "0.01", 8, "0.05")
        INISettings.gconstExp(2).varValue = "2"
        INISettings.gconstExp(3).varValue = "2"
        INISettings.gconstExp(4).varValue = "2"
        INISettings.gconstExp(19).varValue = "2"
        ' Answers wrong, right, wrong, right, wrong. T_diff holds at 0.05 for three trials,
        ' doubles to 0.1 after the third answer (wrong), then falls to 0.1/2^(1/3) = 0.07937 after
        ' the right one.
        Assert.AreEqual("", Run(0, "01010"))
        Assert.AreEqual("0.05 0.05 0.05 0.1 0.07937", ItemList.Item(0, "T_diff"))
        Assert.AreEqual("0.1 0.07937", ItemList.Item(0, "ReversalVec"))
        Assert.AreEqual(clsItemList.Status.FinishedOK, ItemList.ItemStatus(0))
        ' Thr is sqrt(0.1·0.07937) = 0.08909. The log ratio 0.2311 gives a sample deviation of
        ' 0.1634, and e^0.1634 = 1.17748.
        Assert.AreEqual("0.08909", ItemList.Item(0, "Thr"))
        Assert.AreEqual("1.17748", ItemList.Item(0, "Std"))
    End Sub

    <Test()> Public Sub AnItemLeftInProcessingResumesItsOwnValueAfterAnItemThatFailed()
        NewList(0, 4, "0.01;0.02", 8, "0.05")
        INISettings.gconstExp(3).varValue = "1"
        INISettings.gconstExp(19).varValue = "0"
        ' Row 0 has no Center, and the assertion below expects it to end as FinishedError.
        ItemList.Item(0, "Center") = ""
        ItemList.Item(1, "T_diff") = "0.05 0.1"
        ItemList.Item(1, "Correct") = "0"
        ' Row 1 is left mid-track after one wrong answer at 0.05, with 0.1 stored as its next
        ' value.
        ItemList.ItemStatus(1) = clsItemList.Status.Processing
        Assert.AreEqual("", Run(0, "1"))
        Assert.AreEqual(clsItemList.Status.FinishedError, ItemList.ItemStatus(0))
        ' After row 0 fails, row 1 continues from its own stored 0.1 and logs one more trial at
        ' 0.1.
        Assert.AreEqual("0.05 0.1 0.1", ItemList.Item(1, "T_diff"))
    End Sub
End Class
