Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class SettingsTests
    ''' <summary>
    ''' Settings' OK writes the type and output into globals that later tests share, so they are set
    ''' back after each test.
    ''' </summary>
    <TearDown()> Public Sub Reset()
        glExpType = 0
        gStimOutput = STIM.GENMODE.genAcoustical
    End Sub

    <Test()> Public Sub ItdTypeAndElectricOutputReachCreateItemList()
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        Dim frm As frmSettings = Global.ExpSuite.My.MyProject.Forms.frmSettings
        frm.Show()
        frm.cboExpType.SelectedIndex = 1
        frm.cboOutput.SelectedIndex = STIM.GENMODE.genElectricalRIB
        Dim rows = frm.grdVar.Rows.Cast(Of DataGridViewRow)()
        rows.First(Function(r) r.Cells(0).Value = "Target Azimuth").Cells(1).Value = "45"
        Dim rowStrategy As DataGridViewRow = rows.First(Function(r) r.Cells(0).Value = "Stimulation Strategy")
        ' With electric output, the strategy row can be edited.
        Assert.IsFalse(rowStrategy.ReadOnly)
        rowStrategy.Cells(1).Value = "Clinical"
        frm.cmdOK.PerformClick()
        ' Choosing electric output sets the CI-mode restart flag on OK.
        Assert.IsTrue(bRestartCImode)
        Assert.IsEmpty(CloseMsgBoxes(Sub() Events.OnCreateItemList()))
        ' The value entered in the Target Azimuth row arrives in the T ITD column of the new item
        ' list.
        Assert.AreEqual({"45", "Clinical"}, {ItemList.Item(0, "T ITD"), ItemList.Item(0, "Stimulation Strategy")})
    End Sub
End Class
