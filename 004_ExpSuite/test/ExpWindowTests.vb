Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

''' <summary>
''' Types 0 to 3 run one after another in the same window. Even types answer with keys 37/39 and pad
''' bits 6/7. Odd types answer with keys 38/40 and pad bits 11/12.
''' </summary>
<TestFixture()> Public Class ExpWindowTests
    <Test()> Public Sub OnExpShowOpensTheWindowWithTheNamesButtonsAndKeysOfEachType()
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        Dim frm As frmExp = Global.ExpSuite.My.MyProject.Forms.frmExp
        Dim lResponse As Integer
        For lType As Integer = 0 To 3
            Events.OnExpShow(lType, New RECT With {.Left = 40, .Top = 50, .Width = 640, .Height = 480})
            Assert.IsTrue(frm.Visible)
            Assert.AreEqual(New Rectangle(40, 50, 640, 480), frm.Bounds)
            frm.EnableResponse(True)
            For lX As Integer = 0 To 1
                Assert.AreEqual(Split(gszExpResponseNames(lType), ";")(lX), frm.Controls.Find("cmdResponse" & lX, True)(0).Text)
                ' Key and pad code for answer lX. For type 1 with lX = 1, the key is 38 + 2 = 40
                ' and the pad mask is 1 << 12 = 4096.
                frm.ProcessKey(If(lType Mod 2 = 0, 37, 38) + 2 * lX)
                frm.ProcessPadButtons(0)
                frm.ProcessPadButtons(1 << (If(lType Mod 2 = 0, 6, 11) + lX))
                ' The answer is read twice, and the second read must still give lX.
                For lY As Integer = 1 To 2
                    frm.GetResponse(lResponse)
                    Assert.AreEqual(lX, lResponse, "type " & lType)
                Next
            Next
        Next
    End Sub
End Class
