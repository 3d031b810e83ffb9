Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

''' <summary>003's jobs, each through its own Events as the main window calls them.</summary>
<TestFixture()> Public Class JobTests
    ''' <summary>
    ''' Start(3) is used for type 3, whose item list holds ITD and fixed-level columns.
    ''' </summary>
    <Test()> Public Sub CreateItemListCrossesTheVariables()
        Start(3)
        Assert.AreEqual(0, Events.OnCreateItemList())
        Assert.AreEqual(200, ItemList.ItemCount)
        ' The male row with M1 ITD -90 is expected to carry the mirrored M2 ITD of 90.
        Dim lMale As Integer = Enumerable.Range(0, 200).First(Function(lX) ItemList.Item(lX, "MASKER ID") = "male" And ItemList.Item(lX, "M1 ITD") = "-90")
        Assert.AreEqual("90", ItemList.Item(lMale, "M2 ITD"))
        Assert.That(ItemList.Item(lMale, "M1 Amp"), [Is].EqualTo("14").Or.EqualTo("15"))
        Dim lQuiet As Integer = Enumerable.Range(0, 200).First(Function(lX) ItemList.Item(lX, "MASKER ID") = "quiet")
        ' A quiet row is expected to keep T Amp 15 and an empty M1 Amp.
        Assert.AreEqual("15|", ItemList.Item(lQuiet, "T Amp") & "|" & ItemList.Item(lQuiet, "M1 Amp"))
        ' Clearing variable 0 is expected to make OnCreateItemList return 1 and show exactly one
        ' message.
        INISettings.gvarExp(0).varValue = Nothing
        Assert.AreEqual({"Please define all Variables in Settings."}, CloseMsgBoxes(Sub() Assert.AreEqual(1, Events.OnCreateItemList())))
    End Sub

    <Test()> Public Sub CreateAllStimuliWritesTheFilesOfEveryItem()
        NewList(0)
        ' Calling the event by name through FWintern.CallExp, as the main window does, is expected
        ' to raise no message box.
        Assert.IsEmpty(CloseMsgBoxes(Sub() FWintern.CallExp("Events", "OnCreateAllStimuli")))
        For lX As Integer = 0 To 1
            ' The target name is expected to be "0" plus four digits plus ".wav", which fits the
            ' "?####*.wav" pattern FillRandomSounds searches.
            StringAssert.IsMatch("^0\d{4}\.wav$", ItemList.Item(lX, "TARGET"))
            Assert.That(IO.File.Exists(IO.Path.Combine(STIM.WorkDir, "item" & TStr(lX + 1) & "_L.wav")))
            Assert.That(IO.File.Exists(IO.Path.Combine(STIM.WorkDir, "item" & TStr(lX + 1) & "_R.wav")))
        Next
        ' An HRTF set that does not exist is expected to make the first message name that file.
        ItemList.Item(1, "HRTF SET") = "missing.sofa"
        StringAssert.Contains("missing.sofa", CloseMsgBoxes(Sub() Events.OnCreateAllStimuli())(0))
    End Sub

    <Test()> Public Sub StimulateSelectedPlaysTheItemsStimulus()
        NewList(1)
        Dim szL As String = "", szR As String = "", lTO As Integer = 0
        Assert.AreEqual("", Events.OnStimulateSelected(0, lTO, szL, szR))
        ' lTO is expected to be 50, the length of the sentence in ms.
        Assert.AreEqual(50, lTO, "the duration of the 50-ms sentence")
        For Each sz As String In {"/Play/Load/0 " & IO.Path.Combine(STIM.WorkDir, "item1_L.wav"), "/Play/Load/1 " & IO.Path.Combine(STIM.WorkDir, "item1_R.wav"), "-> /Play/Finished", "/DAC/SetVol/* 0"}
            Assert.IsTrue(WaitForLog(sz), sz & " in:" & vbLf & OutputServerLog())
        Next
    End Sub

    <Test()> Public Sub StimulateAllPlaysEveryItemInTurn()
        NewList(2)
        Assert.IsEmpty(CloseMsgBoxes(Sub() Events.OnStimulateAll()))
        Assert.IsTrue(WaitForLog("/Play/Load/0 " & IO.Path.Combine(STIM.WorkDir, "item2_L.wav")), OutputServerLog())
        ' Counting the "-> /Play/Finished" lines checks that both items played to their end.
        Assert.AreEqual(2, Split(OutputServerLog(), "-> /Play/Finished").Length - 1)
    End Sub
End Class
