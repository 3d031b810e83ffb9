Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class JobTests
    ''' <summary>A list of two items: masker male and quiet, all four words tested.</summary>
    Private Sub SmallList()
        INISettings.gvarExp(2).varValue = {"male", "quiet"}
        INISettings.gvarExp(3).varValue = {"14"}
        INISettings.gvarExp(4).varValue = {"-90"}
        INISettings.gvarExp(5).varValue = {"16"}
        INISettings.gvarExp(8).varValue = {"2 3 4 5"}
        Assert.AreEqual(0, Events.OnCreateItemList())
    End Sub

    <Test()> Public Sub CreateItemListCrossesTheVariables()
        Start(3)
        Assert.AreEqual(0, Events.OnCreateItemList())
        Assert.AreEqual(200, ItemList.ItemCount)
        Dim lMale As Integer = Enumerable.Range(0, 200).First(Function(lX) ItemList.Item(lX, "MASKER ID") = "male" And ItemList.Item(lX, "M1 ITD") = "-90")
        Assert.AreEqual("90", ItemList.Item(lMale, "M2 ITD"))
        Assert.That(ItemList.Item(lMale, "M1 Amp"), [Is].EqualTo("14").Or.EqualTo("15"))
        Dim lQuiet As Integer = Enumerable.Range(0, 200).First(Function(lX) ItemList.Item(lX, "MASKER ID") = "quiet")
        Assert.AreEqual("15|", ItemList.Item(lQuiet, "T Amp") & "|" & ItemList.Item(lQuiet, "M1 Amp"))
        INISettings.gvarExp(0).varValue = Nothing
        Assert.AreEqual({"Please define all Variables in Settings."}, CloseMsgBoxes(Sub() Assert.AreEqual(1, Events.OnCreateItemList())))
    End Sub

    <Test()> Public Sub CreateAllStimuliWritesTheFilesOfEveryItem()
        Start(0)
        SmallList()
        Assert.IsEmpty(CloseMsgBoxes(Sub() Events.OnCreateAllStimuli()))
        For lX As Integer = 0 To 1
            StringAssert.IsMatch("^0\d{4}\.wav$", ItemList.Item(lX, "TARGET"))
            Assert.That(IO.File.Exists(IO.Path.Combine(STIM.WorkDir, "item" & TStr(lX + 1) & "_L.wav")))
            Assert.That(IO.File.Exists(IO.Path.Combine(STIM.WorkDir, "item" & TStr(lX + 1) & "_R.wav")))
        Next
        ItemList.Item(1, "HRTF SET") = "missing.sofa"
        StringAssert.Contains("missing.sofa", CloseMsgBoxes(Sub() Events.OnCreateAllStimuli())(0))
    End Sub
End Class
