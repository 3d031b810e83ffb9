Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class StartTests
    <Test()> Public Sub OnLoadPutsItsTypesAndColumnsIntoTheFramework()
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        ' The column name is given in lower case, while other tests write "Start Sample 2", so the
        ' lookup is expected to ignore case.
        Assert.That(ItemList.ColIndex("start sample 2") >= 0)
        Assert.AreEqual("ITD Constant Stimuli", gszExpTypeNames(0))
    End Sub

    <Test()> Public Sub AServerMidiMessageWithoutThreeArgumentsIsOnlyWarnedOf()
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        ' OnOutputResponse is called by name with one argument instead of three. The only effect
        ' checked is exactly one message box with the warning text.
        Dim texts = CloseMsgBoxes(Sub() CallExp("Events", "OnOutputResponse", "/MIDI/In", New Object() {60}))
        Assert.AreEqual({"MIDI In: 3 parameters expected."}, texts)
    End Sub
End Class
