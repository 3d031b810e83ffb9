Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class SettingsTests
    <TearDown()> Public Sub Reset()
        ' glExpType is shared global state, so the type 3 chosen below is reset here and does not
        ' reach later tests.
        glExpType = 0
    End Sub

    <Test()> Public Sub F0AdaptiveStartValueReachesCreateItemList()
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        Dim frm As frmSettings = Global.ExpSuite.My.MyProject.Forms.frmSettings
        frm.Show()
        frm.cboExpType.SelectedIndex = 3
        frm.grdVar.Rows(7).Cells(1).Value = "12"
        frm.cmdOK.PerformClick()
        CloseMsgBoxes(Sub() Events.OnCreateItemList())
        Assert.AreEqual("12", ItemList.Item(0, "Start Value Delta F0"))
    End Sub
End Class
