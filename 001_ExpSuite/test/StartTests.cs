using NUnit.Framework;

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
			Assert.That(FWintern.ItemList.ColIndex("TONEONSET") >= 0);
			Assert.AreEqual("WAV Files", FWintern.DataDirectory.get_Name(0));
		}

		[Test]
		public void CreateItemListTellsTheUserToMakeItElsewhere()
		{
			TestSupport.StartProgram(typeof(ExpSuite.Events).Assembly);
			var texts = TestSupport.CloseMsgBoxes(() => FWintern.CallExp("Events", "OnCreateItemList"));
			Assert.AreEqual(1, texts.Count);
			StringAssert.Contains("generate your item list in Matlab", texts[0]);
		}
	}
}
