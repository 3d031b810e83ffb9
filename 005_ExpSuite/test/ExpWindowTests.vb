Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class ExpWindowTests
    <Test()> Public Sub OnExpShowOpensTheWindowWithTheNamesButtonsAndKeysOfEachType()
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        Dim frm As frmExp = Global.ExpSuite.My.MyProject.Forms.frmExp
        ' Row lType holds that type's two answer keys, and column lX is the answer index each key
        ' must yield. Types 0 and 2 share their keys and their pad bits.
        Dim alKeys(,) As Integer = {{104, 98}, {37, 39}, {104, 98}}
        Dim alPad(,) As Integer = {{11, 12}, {6, 7}, {11, 12}}
        Dim lResponse As Integer
        For lType As Integer = 0 To 2
            ' Each type must open the window at exactly the given rectangle and show it.
            Events.OnExpShow(lType, New RECT With {.Left = 10, .Top = 20, .Width = 600, .Height = 500})
            Assert.AreEqual(New Rectangle(10, 20, 600, 500), frm.Bounds)
            Assert.IsTrue(frm.Visible)
            frm.ShowStartScreen()
            frm.EnableResponse(False)
            ' Responses are disabled, so Space must not leave an answer: GetResponse then reports
            ' 256.
            frm.ProcessKey(32)
            frm.GetResponse(lResponse)
            Assert.AreEqual(256, lResponse)
            For lX As Integer = 0 To 1
                Assert.AreEqual(Split(gszExpResponseNames(lType), ";")(lX), frm.Controls.Find("cmdResponse" & lX, True)(0).Text)
                frm.ProcessKey(alKeys(lType, lX))
                ' The pad bit is set and then released with 0, so the pad must yield the same
                ' answer as the key just pressed.
                frm.ProcessPadButtons(1 << alPad(lType, lX))
                frm.ProcessPadButtons(0)
                ' Both reads must return lX, so reading an answer does not clear it.
                For lY As Integer = 1 To 2
                    frm.GetResponse(lResponse)
                    Assert.AreEqual(lX, lResponse, "type " & lType)
                Next
            Next
        Next
    End Sub
End Class
