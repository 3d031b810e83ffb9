/*
 * Checks what starting the program registers in the framework, and the message boxes shown by two
 * main-menu items: Create Item List refers the user elsewhere, and Stimulate Selected shows the
 * error returned for a missing file.
 */
using NUnit.Framework;
using ExpSuite.My;

namespace ExpSuite.Tests
{
	[TestFixture]
	public class StartTests
	{
		[Test]
		public void OnLoadPutsItsTypeAndColumnsIntoTheFramework()
		{
			TestSupport.StartProgram(typeof(ExpSuite.Events).Assembly);
			Assert.AreEqual("Tonelag Effect", FWintern.gszExpTypeNames[0]);
			// The column is looked up in upper case and must still be found.
			Assert.That(FWintern.ItemList.ColIndex("TONEONSET") >= 0);
			Assert.AreEqual("WAV Files", FWintern.DataDirectory.get_Name(0));
		}

		[Test]
		public void CreateItemListTellsTheUserToMakeItElsewhere()
		{
			TestSupport.StartProgram(typeof(ExpSuite.Events).Assembly);
			var texts = TestSupport.CloseMsgBoxes(() => MyProject.Forms.frmMain.FindItem("Create Item List").PerformClick());
			Assert.AreEqual(1, texts.Count);
			StringAssert.Contains("generate your item list in Matlab", texts[0]);
		}

		[Test]
		public void StimulateSelectedShowsTheErrorItReturns()
		{
			string szDir = TestSupport.StartProgram(typeof(ExpSuite.Events).Assembly);
			FWintern.DataDirectory.set_Path(0, szDir);
			FWintern.ItemList.ItemCount = 1;
			FWintern.ItemList.set_Item(0, "Directory", "set1");
			FWintern.ItemList.set_Item(0, "Stimulus", "tone.wav");
			var texts = TestSupport.CloseMsgBoxes(() => MyProject.Forms.frmMain.FindItem("Stimulate Selected").PerformClick());
			// The reported path joins the data directory, the item's Directory and its Stimulus
			// with backslashes; that file was never created.
			Assert.AreEqual(new[] { "Stimulate Selected Item: File: " + szDir + "\\set1\\tone.wav does not exist!" }, texts);
		}
	}
}
