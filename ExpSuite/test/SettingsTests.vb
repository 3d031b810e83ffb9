Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

''' <summary>
''' Tests the settings and options forms against globals that Open sets fresh for each test. These
''' are two experiment types, a bounded integer constant C (0 to 10, value 5), a numeric variable V
''' and a text variable W. OK has to check the grid values and copy them to the globals. Cancel has
''' to leave the globals as they were and report any change of type back. Options written through
''' frmOptions are read back by LoadOptions.
''' </summary>
<TestFixture()> Public Class SettingsTests
    Private Function Open() As frmSettings
        StartProgram(GetType(frmSettings).Assembly)
        gszExpTypeNames(0) = "A" : gszExpTypeNames(1) = "B"
        glExpType = 0
        ReDim gconstExp(0)
        gconstExp(0) = New ExpConstant With {.szName = "C", .Flags = VariableFlags.vfInteger Or VariableFlags.vfBounded, .dMin = 0, .dMax = 10, .varValue = "5"}
        ReDim gvarExp(1)
        gvarExp(0) = New ExpVariable With {.szName = "V", .Flags = VariableFlags.vfNumeric, .varValue = New String() {"1"}}
        gvarExp(1) = New ExpVariable With {.szName = "W", .varValue = New String() {"x"}}
        Dim frm As New frmSettings
        frm.Show()
        Return frm
    End Function

    <Test()> Public Sub ConstantOutsideItsBoundsIsRefused()
        Dim lSet As Integer
        Dim frm As frmSettings = Open()
        frm.SetOnSetCallback(Sub() lSet += 1)
        ' 11 is above the constant's maximum of 10.
        frm.grdConst.Rows(0).Cells(1).Value = "11"
        Dim texts = CloseMsgBoxes(Sub() frm.cmdOK.PerformClick())
        StringAssert.Contains("at most 10", texts(0))
        ' When a value is refused, the stored value stays 5 and the form stays open, so
        ' gblnSettingsForm is still True.
        Assert.AreEqual("5", gconstExp(0).varValue)
        Assert.IsTrue(gblnSettingsForm)
        frm.grdConst.Rows(0).Cells(1).Value = "7"
        frm.cmdOK.PerformClick()
        Assert.AreEqual("7", gconstExp(0).varValue)
        ' The OnSet callback runs once, only for the OK that was accepted. After that the form is
        ' closed.
        Assert.AreEqual(1, lSet)
        Assert.IsFalse(gblnSettingsForm)
    End Sub

    <Test()> Public Sub VariableListBecomesAnArrayAndAnEmptyListNothing()
        Dim frm As frmSettings = Open()
        ' The list is split at ";" and each element is trimmed. An empty cell stores Nothing, not
        ' an empty array.
        frm.grdVar.Rows(0).Cells(1).Value = " 2; 3 "
        frm.grdVar.Rows(1).Cells(1).Value = ""
        frm.cmdOK.PerformClick()
        Assert.AreEqual(New String() {"2", "3"}, gvarExp(0).varValue)
        Assert.IsNull(gvarExp(1).varValue)
    End Sub

    <Test()> Public Sub CancelDiscardsAndReportsTheTypeChangeBack()
        Dim calls As New List(Of String)
        Dim frm As frmSettings = Open()
        frm.SetOnExpTypeCallback(Sub(o, n) calls.Add(o & ">" & n))
        ' Changing the type reports "0>1" at once. Cancel reports "1>0" so that listeners return
        ' to type 0.
        frm.cboExpType.SelectedIndex = 1
        frm.grdVar.Rows(0).Cells(1).Value = "9"
        frm.cmdCancel.PerformClick()
        ' The callback is cleared so that later tests do not add to calls.
        frm.SetOnExpTypeCallback(Nothing)
        Assert.AreEqual({"0>1", "1>0"}, calls.ToArray())
        Assert.AreEqual(0, glExpType)
        ' The edit to V is dropped on Cancel.
        Assert.AreEqual(New String() {"1"}, gvarExp(0).varValue)
    End Sub

    <Test()> Public Sub OptionsAreSavedAndLoadedAtStart()
        StartProgram(GetType(frmSettings).Assembly)
        Dim frm As New frmOptions
        frm.Show()
        frm.txtHost.Text = "localhost"
        frm.txtPort.Text = "9100"
        frm.txtHPRight.Text = "3"
        ' A right headphone channel of 3 is refused with a message about the headphone until the
        ' player has 4 channels, as set below.
        StringAssert.Contains("headphone", CloseMsgBoxes(Sub() frm.cmdOK.PerformClick())(0))
        frm.txtPlayerChannels.Text = "4"
        frm.cmdOK.PerformClick()
        ' The globals are cleared so that the assert can only pass if LoadOptions reads the values
        ' back from the options file.
        gszOutputHost = "" : glOutputPort = 0 : glPlayerHPRight = 0
        LoadOptions()
        Assert.AreEqual({"localhost", "9100", "3"}, {gszOutputHost, TStr(glOutputPort), TStr(glPlayerHPRight)})
    End Sub
End Class
