Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

''' <summary>004: Stimulate Selected / All and Start Experiment against the output server stand-in.</summary>
Partial Public Class StimulusResultTests
    ''' <summary>Starts the output server stand-in, with no pauses and one signal channel per ear.</summary>
    Private Sub Server()
        StartOutputServer()
        INISettings.glPreStimBreak = 0 : INISettings.glPreStimVisu = 0 : INISettings.glPostStimVisu = 0 : INISettings.glInterStimBreak = 0
        INISettings.gfreqParL = {New INISettings.FreqParameter}
        INISettings.gfreqParR = {New INISettings.FreqParameter}
    End Sub

    ''' <summary>
    ''' Runs the current type from row 0 as the main window does (OnExpShow, OnStartExperiment). A timer presses
    ''' Space and an answer key in turn; the n-th answer of an item is wrong where szScript(n) is "0", else right
    ''' (from the trial's Order); Escape after 8 answers.
    ''' </summary>
    Private Function Run(ByVal szScript As String) As String
        Dim lType As Integer = INISettings.glExpType
        Dim blnSpace As Boolean
        Return RunExperiment(Sub(frm)
                     blnSpace = Not blnSpace
                     If blnSpace Then frm.ProcessKey(32) : Return
                     Dim lRow As Integer = ItemList.ItemIndex
                     Dim lN As Integer = Len(Replace(ItemList.Item(lRow, "Correct"), " ", ""))
                     Dim lRight As Integer = If(Split(ItemList.Item(lRow, "Order"), " ").Last() = "1", 1, 0)
                     If lN < szScript.Length AndAlso szScript(lN) = "0"c Then lRight = 1 - lRight
                     frm.ProcessKey(If(lN >= 8, 27, If(lType Mod 2 = 0, {37, 39}, {38, 40})(lRight)))
                     End Sub)
    End Function

    Private Function Played() As Integer
        Return Split(OutputServerLog(), "-> /Play/Finished").Length - 1
    End Function

    <Test()> Public Sub StimulateSelectedContinuesAfterTheDuplicateWarningAndStimulateAllPlaysEveryItem()
        MakeList(0, "0", "500")
        Server()
        ItemList.Item(1, "Index") = "1"
        Dim szRet As String = Nothing
        Dim texts = CloseMsgBoxes(Sub() szRet = Events.OnStimulateSelected(0, 0, "", ""))
        StringAssert.Contains("indices appear multiple times", texts(0))
        Assert.AreEqual("", szRet)
        ' Order -1 plays pair 2 first.
        Dim szLog As String = OutputServerLog()
        Assert.Less(szLog.IndexOf("Item1_L2.wav"), szLog.IndexOf("Item1_L1.wav"))
        Assert.AreEqual(2, Played())
        ItemList.Item(1, "Index") = "2"
        StartOutputServer()
        Assert.IsEmpty(CloseMsgBoxes(Sub() Events.OnStimulateAll()))
        szLog = OutputServerLog()
        Assert.Less(szLog.IndexOf("Item2_L1.wav"), szLog.IndexOf("Item2_L2.wav"))
        Assert.AreEqual(4, Played())
    End Sub

    <TestCase(0, 0), TestCase(1, 0), TestCase(2, 0), TestCase(3, 0), TestCase(2, 3), TestCase(2, 6)>
    Public Sub StartExperimentRunsEachTypeUntilItsItemsFinish(ByVal lType As Integer, ByVal lOutput As Integer)
        MakeList(lType, "0", "500")
        gconstExp(8).varValue = "2"
        Server()
        INISettings.gStimOutput = lOutput
        bRestartCImode = lOutput <> 0
        ItemList.Item(0, "ReversalVec") = "1 2"   ' left from an earlier run: a fresh item starts without it
        If lType < 2 Then ItemList.Item(1, "Index") = "1"   ' OK at the duplicate warning runs the list
        Assert.AreEqual(If(lType < 2, 1, 0), CloseMsgBoxes(Sub() Assert.AreEqual("", Run("101"))).Count)
        For lRow As Integer = 0 To ItemList.ItemCount - 1
            Assert.AreEqual(clsItemList.Status.FinishedOK, ItemList.ItemStatus(lRow), ItemList.Item(lRow, "Description"))
        Next
        If lType < 2 Then
            ' one trial per item; Order -1 / +1 named the right answer
            Assert.AreEqual({"-1", "1", "1", "1"}, {ItemList.Item(0, "Responses"), ItemList.Item(1, "Responses"), ItemList.Item(0, "Correct"), ItemList.Item(1, "Correct")})
        Else
            ' right divides by StepUp^((1-CP)/CP) = 2^(1/3), wrong multiplies by StepUp 2; the 2nd reversal (MaxReversals) ends the item
            Assert.AreEqual("1 0 1", ItemList.Item(0, "Correct"))
            Assert.AreEqual("500 396.8503 793.7006", ItemList.Item(0, If(lType = 2, "Delta ITD", "Delta F0")))
            Assert.AreEqual("396.8503 793.7006", ItemList.Item(0, "ReversalVec"))
            Assert.AreEqual("561.2311", ItemList.Item(0, "Thr"))
        End If
        Assert.AreEqual(If(lType < 2, 4, 6), Played())
        ' electric: MATLAB's pulses as .stm files, after one restart of the CI mode
        Assert.AreEqual(lOutput <> 0, OutputServerLog().Contains(IO.Path.Combine(STIM.WorkDir, "Item1_R2.stm")))
        Assert.IsFalse(bRestartCImode)
    End Sub
End Class
