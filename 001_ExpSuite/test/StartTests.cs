using System.IO;
using NUnit.Framework;
using ExpSuite.My;

namespace ExpSuite.Tests
{
	[TestFixture]
	public class StartTests
	{
		private string mszDir;

		[SetUp]
		public void Start() => mszDir = TestSupport.StartProgram(typeof(ExpSuite.Events).Assembly);

		[Test]
		public void OnLoadFillsTheMainWindow()
		{
			Assert.AreEqual("Tonelag Effect", FWintern.gszExpTypeNames[0]);
			Assert.IsTrue(MyProject.Forms.frmMain.grdItems.Columns.Contains("ToneOnset"));
			Assert.AreEqual("Plot Results", MyProject.Forms.frmMain.lstResults.Items[0]);
		}

		[Test]
		public void CreateItemListSendsTheUserElsewhere()
		{
			var texts = TestSupport.CloseMsgBoxes(() => MyProject.Forms.frmMain.RunCommand("Create Item List"));
			Assert.AreEqual(new[] { "Not implemented yet. Please generate your item list in Matlab." }, texts);
			Assert.AreEqual(0, FWintern.ItemList.ItemCount);
		}

		[Test]
		public void StimulateSelectedReturnsItsFileAndShowsWhyItFailed()
		{
			FWintern.DataDirectory.set_Path(0, mszDir);
			FWintern.ItemList.ItemCount = 1;
			FWintern.ItemList.set_Item(0, "Directory", "set1");
			FWintern.ItemList.set_Item(0, "Stimulus", "tone.wav");
			object[] args = { 0, 0, "", "" };
			var ret = (string)FWintern.CallExpArgs("Events", "OnStimulateSelected", ref args);
			Assert.AreEqual(mszDir + "\\set1\\tone.wav", args[2], "ByRef szLeft is copied back");
			Assert.AreEqual("Stimulate Selected Item: File: " + args[2] + " does not exist!", ret);
			var texts = TestSupport.CloseMsgBoxes(() => MyProject.Forms.frmMain.RunCommand("Stimulate Selected"));
			Assert.AreEqual(new[] { ret }, texts);
		}
	}
}
