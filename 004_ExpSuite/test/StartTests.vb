Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class StartTests
    <Test()> Public Sub OnLoadPutsItsTypesAndColumnsIntoTheFramework()
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        Assert.That(ItemList.ColIndex("start sample 2") >= 0)
        Assert.AreEqual("ITD Constant Stimuli", gszExpTypeNames(0))
    End Sub
End Class
