Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class StartTests
    <Test()> Public Sub OnLoadPutsItsColumnsIntoTheItemList()
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        ' A column index of 0 or more means the column exists once OnLoad has run.
        Assert.That(ItemList.ColIndex("ReversalVec") >= 0)
        Assert.AreEqual("Pitch", Left(gszExpTypeNames(0), 5))
    End Sub
End Class
