Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class StartTests
    <Test()> Public Sub OnLoadFillsTheMainWindow()
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        Assert.AreEqual("Pitch", Left(gszExpTypeNames(0), 5))
        Assert.IsTrue(Global.ExpSuite.My.MyProject.Forms.frmMain.grdItems.Columns.Contains("ReversalVec"))
        Assert.AreEqual(4, Global.ExpSuite.My.MyProject.Forms.frmMain.lstResults.Items.Count)
        Assert.AreEqual("80", INISettings.gconstExp(0).varValue, "constants start at their defaults")
        Assert.AreEqual({"0", "1"}, INISettings.gvarExp(6).varValue, "variables start with their default lists")
    End Sub
End Class
