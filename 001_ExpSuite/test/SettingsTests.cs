/*
 * Opens the settings dialog on its signal tab with no frequency parameters. It checks which signal
 * fields are shown, and that values entered in the dialog reach stimulation once OK is pressed.
 */
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ExpSuite.My;
using NUnit.Framework;

namespace ExpSuite.Tests
{
	[TestFixture]
	public class SettingsTests
	{
		static frmSettings Open()
		{
			TestSupport.StartProgram(typeof(ExpSuite.Events).Assembly);
			// Cleared so the dialog opens with no left or right amplitude entries.
			INISettings.gfreqParL = INISettings.gfreqParR = null;
			frmSettings frm = MyProject.Forms.frmSettings;
			frm.tabSettings.SelectedTab = frm.tabSignal;
			frm.Show();
			return frm;
		}

		[TearDown]
		public void CloseForm()
		{
			MyProject.Forms.frmSettings.Close();
			INISettings.gfreqParL = INISettings.gfreqParR = null;
		}

		[Test]
		public void SettingsLoadHidesTheUnusedSignalFields()
		{
			frmSettings frm = Open();
			Assert.IsTrue(frm.txtAmpL.Visible);
			Assert.IsFalse(frm.txtTHRL.Visible || frm.txtPhDurR.Visible || frm.lblSPLOffset.Visible);
			Assert.AreEqual("PhDur not used", frm.lblPhDur.Text);
		}

		[Test]
		public void LeftAmplitudeAndWavDirectoryReachStimulateSelected()
		{
			frmSettings frm = Open();
			string szDir = Path.Combine(STIM.WorkDir, "wav");
			Directory.CreateDirectory(szDir);
			File.WriteAllBytes(Path.Combine(szDir, "a.wav"), new byte[44]);
			// Adds a single left entry with amplitude -20 and points the WAV Files directory row
			// at a folder holding a 44-byte zero-filled a.wav.
			frm.cmdAddL.PerformClick();
			frm.txtAmpL.Text = "-20";
			frm.grdDirs.Rows.Cast<DataGridViewRow>().First(r => (string)r.Cells[0].Value == "WAV Files").Cells[1].Value = szDir;
			frm.cmdOK.PerformClick();
			FWintern.ItemList.ItemCount = 1;
			FWintern.ItemList.set_Item(0, "Stimulus", "a.wav");
			int lRow = 0, lTO = 0;
			string szL = "", szR = "";
			// Only the left side was added, so stimulation stops at the missing right amplitude,
			// after the left value has been stored as -20.
			StringAssert.Contains("Amplitude for right channel", Events.OnStimulateSelected(ref lRow, ref lTO, ref szL, ref szR));
			Assert.AreEqual(-20f, INISettings.gfreqParL[0].sAmp);
		}
	}
}
