Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

''' <summary>
''' Each test starts the framework, opens the experiment window through Events.OnExpShow and drives
''' its word buttons and keys directly.
''' </summary>
<TestFixture()> Public Class ExpWindowTests
    <Test()> Public Sub OnExpShowOpensTheWordMatrixForEachType()
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        Dim frm As frmExp = Global.ExpSuite.My.MyProject.Forms.frmExp
        Dim lResponse As Integer
        ' Types 0 to 3 are each shown on the same form instance in turn.
        For lType As Integer = 0 To 3
            Events.OnExpShow(lType, New RECT With {.Left = 20, .Top = 30, .Width = 700, .Height = 560})
            Assert.IsTrue(frm.Visible)
            ' The RECT fields are expected to become the form's bounds unchanged.
            Assert.AreEqual(New Rectangle(20, 30, 700, 560), frm.Bounds)
            Assert.AreEqual("Tassen", frm._cmdResponse_8j3.Text, "captions set before Init stay")
            Assert.AreEqual("1", frm._cmdResponse_8j3.Tag)
            ' At start the word button is expected to show, while the Weiter button
            ' (_cmdResponse_8) and label 8 stay hidden.
            Assert.IsTrue(frm._cmdResponse_8j3.Visible And Not frm._lblVisu_8.Visible And Not frm._cmdResponse_8.Visible)
            frm.EnableResponse(False)
            frm._cmdResponse_8.Visible = True
            ' Key 38 is used in type 0 and key 32 in the other types; both are expected to give
            ' 257 once Weiter is made visible.
            frm.ProcessKey(If(lType = 0, 38, 32))
            frm.GetResponse(lResponse)
            Assert.AreEqual(257, lResponse, "the next key while Weiter shows")
        Next
        ' The loop ends on type 3, where key 40 is expected to give no response (-1).
        frm.ProcessKey(40)
        frm.GetResponse(lResponse)
        Assert.AreEqual(-1, lResponse, "type 3 keeps no answer key of type 0")
    End Sub

    <Test()> Public Sub WordClicksMarkOnePerGroupAndShowWeiterWhenEveryEnabledGroupHasOne()
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        Dim frm As frmExp = Global.ExpSuite.My.MyProject.Forms.frmExp
        Events.OnExpShow(0, New RECT With {.Left = 0, .Top = 0, .Width = 800, .Height = 600})
        frm.ShowStimScreen(frmExp.MButton.Istart)
        Exp8EnableAllButtons(True, True, False, True)
        ' This click comes before EnableResponse(True), so the button must stay unmarked.
        frm._cmdResponse_8a0.PerformClick()
        Assert.AreNotEqual(Color.LightGreen, frm._cmdResponse_8a0.BackColor, "no mark while responses are off")
        frm.EnableResponse(True)
        frm._cmdResponse_8a0.PerformClick()
        frm._cmdResponse_8b0.PerformClick()
        ' A second click in group a comes after group b's click; Weiter is still expected to stay
        ' hidden until group j also has a mark.
        frm._cmdResponse_8a1.PerformClick()
        Assert.IsFalse(frm._cmdResponse_8.Visible)
        frm._cmdResponse_8j3.PerformClick()
        Assert.IsTrue(frm._cmdResponse_8.Visible)
        Assert.AreEqual("76x1", GetResponses())
        Dim lResponse As Integer
        frm._cmdResponse_8.PerformClick()
        frm.GetResponse(lResponse)
        ' Clicking Weiter is expected to give the same 257 as its key.
        Assert.AreEqual(257, lResponse)
    End Sub
End Class
