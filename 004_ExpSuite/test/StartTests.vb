Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class StartTests
    <Test()> Public Sub OnLoadFillsTheMainWindowWithoutHiddenColumns()
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        Dim grd As DataGridView = Global.ExpSuite.My.MyProject.Forms.frmMain.grdItems
        Assert.IsTrue(grd.Columns.Contains("Masker Number"))
        Assert.That(ItemList.ColIndex("delta itd") >= 0)
        Assert.IsFalse(grd.Columns.Contains("Delta ITD"), "hidden columns are not shown")
        Assert.AreEqual(2, Global.ExpSuite.My.MyProject.Forms.frmMain.lstResults.Items.Count)
    End Sub
End Class
