/*
 * Checks that showing the experiment window places it at the given rectangle, labels both response
 * buttons with the response names, and turns key presses and pad buttons into responses read back
 * by GetResponse.
 */
using System.Drawing;
using System.Windows.Forms;
using NUnit.Framework;
using ExpSuite.My;

namespace ExpSuite.Tests
{
	[TestFixture]
	public class ExpWindowTests
	{
		[Test]
		public void OnExpShowOpensTheWindowWithItsNamesButtonsAndKeys()
		{
			TestSupport.StartProgram(typeof(ExpSuite.Events).Assembly);
			int lType = 0, lResponse = -1;
			var dtTime = System.DateTime.MinValue;
			var rect = new Proc.RECT { Left = 30, Top = 40, Width = 720, Height = 540 };
			var flags = frmExp.EXPFLAGS.None;
			Events.OnExpShow(ref lType, ref rect, ref flags);
			frmExp frm = MyProject.Forms.frmExp;
			Assert.IsTrue(frm.Visible);
			Assert.AreEqual(new Rectangle(30, 40, 720, 540), frm.Bounds);
			Assert.AreEqual("innerhalb", frm.Controls.Find("cmdResponse0", true)[0].Text);
			Assert.AreEqual("außerhalb", frm.Controls.Find("cmdResponse1", true)[0].Text);
			frm.ShowStartScreen();
			frm.EnableResponse(false);
			// With responses disabled after the start screen, pad bit 6 must come back as 256, the
			// start-button code.
			frm.ProcessPadButtons(1 << 6);
			frm.GetResponse(ref lResponse, ref dtTime);
			Assert.AreEqual(256, lResponse, "start button");
			// Key 79 is O and pad bit 12 a response button; both answers are read back in the
			// order they arrived, O first giving 1, then the button giving 0.
			frm.ProcessKey(79);
			frm.ProcessPadButtons(1 << 12);
			frm.GetResponse(ref lResponse, ref dtTime);
			Assert.AreEqual(1, lResponse, "key O");
			frm.GetResponse(ref lResponse, ref dtTime);
			Assert.AreEqual(0, lResponse, "button 12");
		}
	}
}
