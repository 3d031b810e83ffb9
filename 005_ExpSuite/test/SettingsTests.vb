Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class SettingsTests
    <TearDown()> Public Sub Reset()
        ' The type is reset so that each following test starts from type 0.
        glExpType = 0
    End Sub

    ''' <summary>Sets variable szVar (as the type names it) of type lType in the dialog and returns the cell of column szCol that OnCreateItemList writes.</summary>
    Private Function ThroughDialog(ByVal lType As Integer, ByVal szVar As String, ByVal szValue As String, ByVal szCol As String) As String
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        Dim frm As frmSettings = Global.ExpSuite.My.MyProject.Forms.frmSettings
        frm.Show()
        frm.cboExpType.SelectedIndex = lType
        ' The row is found by the variable's name in the first cell of the grid shown for the
        ' chosen type.
        Dim row As DataGridViewRow = frm.grdVar.Rows.Cast(Of DataGridViewRow)().First(Function(r) r.Cells(0).Value = szVar)
        ' The variable must be editable for this type.
        Assert.IsFalse(row.ReadOnly)
        row.Cells(1).Value = szValue
        frm.cmdOK.PerformClick()
        ' If gblnSettingsForm were still True, OK would have refused the values and left the form
        ' open.
        Assert.IsFalse(gblnSettingsForm, "refused")
        Assert.IsEmpty(CloseMsgBoxes(Sub() Events.OnCreateItemList()))
        Return ItemList.Item(0, szCol)
    End Function

    <Test()> Public Sub ItdStartValueInMicrosecondsReachesCreateItemList()
        ' The start ITD arrives in the item list exactly as entered.
        Assert.AreEqual("200", ThroughDialog(1, "T_Start_ITD", "200", "T_Start_ITD"))
    End Sub

    <Test()> Public Sub LoadedItdSettingsKeepTheirStartValue()
        ThroughDialog(1, "T_Start_ITD", "300", "T_Start_ITD")
        Dim szFile As String = IO.Path.Combine(STIM.WorkDir, "itd.ini")
        ' The type 1 settings are saved, then replaced by type 0 settings, then loaded again; the
        ' ITD start value 300 must return.
        Assert.AreEqual("", INISettings.SaveSettings(szFile))
        ThroughDialog(0, "T_diff_Start", "0.1", "T_diff_Start")
        Assert.AreEqual("", INISettings.LoadSettings(szFile))
        Assert.IsEmpty(CloseMsgBoxes(Sub() Events.OnCreateItemList()))
        Assert.AreEqual("300", ItemList.Item(0, "T_Start_ITD"))
    End Sub

    <Test()> Public Sub LevelTypeLetsLevDiffStartBeSet()
        Assert.AreEqual("3", ThroughDialog(2, "LevDiff_Start", "3", "LevDiff_Start"))
    End Sub
End Class
