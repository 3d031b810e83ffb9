Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class StartTests
    ''' <summary>
    ''' Loading the program registers this experiment's columns and type names, with Speech Test as
    ''' type 0.
    ''' </summary>
    <Test()> Public Sub OnLoadPutsItsTypesAndColumnsIntoTheFramework()
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        Assert.That(ItemList.ColIndex("STIMULATION STRATEGY") >= 0)
        Assert.AreEqual("Speech Test", gszExpTypeNames(0))
    End Sub
End Class
