Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class ExpWindowTests
    Private Shared Function Poll(ByVal frm As frmExp) As Integer
        Dim lResponse As Integer
        frm.GetResponse(lResponse)
        Return lResponse
    End Function

    ''' <summary>
    ''' Init returns an empty string on success and a message otherwise. The assertions below show
    ''' that each key or button answer is queued, and that Poll then returns -1 once nothing is
    ''' pending.
    ''' </summary>
    <Test()> Public Sub GetResponseGivesTheCodesOfKeysButtonsSpaceAndEscape()
        Using frm As New frmExp
            Assert.AreEqual("", frm.Init(0, 2, 1))
            ' Keys 73 and 79 answer by their position in the array, so 73 gives response 0 and 79
            ' gives response 1. Space (32) fills both remaining parameters.
            frm.SetResponseKeys({73, 79}, 32, 32)
            frm.Show()
            frm.ShowStartScreen()
            ' ProcessKey returns False because EnableResponse has not been called yet, so key 79
            ' queues nothing here.
            Assert.IsFalse(frm.ProcessKey(79), "no answer while responses are off")
            frm.EnableResponse(False)
            Assert.AreEqual(-1, Poll(frm))
            frm.ProcessKey(32)
            ' Space pressed while the start screen is showing is reported as 256, apart from the
            ' answer codes.
            Assert.AreEqual(256, Poll(frm), "Space on the start screen")
            frm.ShowStimScreen(256)
            frm.ProcessKey(79)
            Dim lResponse As Integer, dtTime As Date
            ' The Date overload also returns when the answer was taken. The test only checks that
            ' it lies within five seconds of Now.
            frm.GetResponse(lResponse, dtTime)
            Assert.AreEqual(1, lResponse)
            Assert.That(Math.Abs((Now - dtTime).TotalSeconds) < 5)
            ' A click on the first response button gives 0, the same code as the first response
            ' key.
            DirectCast(frm.Controls.Find("cmdResponse0", True)(0), Button).PerformClick()
            Assert.AreEqual(0, Poll(frm))
            frm.ProcessKey(32)
            ' Space pressed after the stimulus screen is shown gives 257, not 256 as on the start
            ' screen.
            Assert.AreEqual(257, Poll(frm), "Space after the start screen")
            frm.ProcessKey(73)
            frm.DisableResponse()
            ' DisableResponse discards the answer already queued by key 73.
            Assert.AreEqual(-1, Poll(frm), "dropped by DisableResponse")
            frm.ProcessKey(Keys.Escape)
            ' Escape is still accepted after DisableResponse and yields 258.
            Assert.AreEqual(258, Poll(frm), "Escape aborts while responses are off")
        End Using
    End Sub

    ''' <summary>
    ''' Closing does not dispose or keep showing the window. Instead it queues the same 258 abort
    ''' code as Escape.
    ''' </summary>
    <Test()> Public Sub ClosingHidesTheWindowAndAborts()
        Using frm As New frmExp
            frm.Init(3, 2, 1)
            frm.Show()
            frm.Close()
            Assert.IsFalse(frm.IsDisposed Or frm.Visible)
            Assert.AreEqual(258, Poll(frm))
        End Using
    End Sub

    <Test()> Public Sub InitRefusesWhatItCannotShow()
        Using frm As New frmExp
            ' Init's message names the part it cannot show: mode 7, nine response buttons in mode
            ' 0, and a single response in mode 5.
            StringAssert.Contains("mode 7", frm.Init(7, 2, 1))
            StringAssert.Contains("9 response", frm.Init(0, 9, 1))
            StringAssert.Contains("1 response", frm.Init(5, 1, 1))
        End Using
    End Sub

    <Test()> Public Sub GamepadButtonsAnswerAndNoGamepadIsReported()
        Dim szError As String = ""
        ' IsModeEnabled returns 0 and fills szError when no gamepad is found. The test runs on a
        ' machine without one.
        Assert.AreEqual(0, HUI.IsModeEnabled(szError))
        StringAssert.Contains("No gamepad", szError)
        Using frm As New frmExp
            frm.Init(0, 2, 1)
            ' Gamepad buttons 12 and 11 give responses 0 and 1, and button 6 plays the role Space
            ' has for keys.
            frm.SetResponseButtons({12, 11}, 6, 6)
            frm.ShowStartScreen()
            frm.EnableResponse(True)
            frm.ProcessPadButtons(1 << 11)
            ' ProcessPadButtons takes a bit mask of the held buttons. Bit 11 is still set from the
            ' previous call, so only the new bit 6 answers: 256, as on the start screen.
            frm.ProcessPadButtons(1 << 11 Or 1 << 6)
            Assert.AreEqual(1, Poll(frm))
            Assert.AreEqual(256, Poll(frm))
            Assert.AreEqual(-1, Poll(frm), "a held button answers once")
        End Using
    End Sub
End Class
