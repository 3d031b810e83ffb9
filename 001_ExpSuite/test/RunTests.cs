using System.IO;
using System.Linq;
using System.Windows.Forms;
using NUnit.Framework;

namespace ExpSuite.Tests
{
    // 001's jobs on an item list opened from a CSV file: three items a, b, c (wav\a.wav ... 200 ms each).
    [TestFixture]
    public class RunTests
    {
        string mszDir;

        [SetUp]
        public void SetUp()
        {
            mszDir = TestSupport.StartProgram(typeof(ExpSuite.Events).Assembly);
            OutputServerSupport.StartOutputServer();
            FWintern.DataDirectory.set_Path(0, mszDir);
            Directory.CreateDirectory(Path.Combine(mszDir, "wav"));
            foreach (string sz in new[] { "a", "b", "c" })
                OutputServerSupport.WriteTestWav(Path.Combine(mszDir, "wav", sz + ".wav"), 200);
            string szCSV = Path.Combine(mszDir, "items.csv");
            File.WriteAllText(szCSV, "Index,Stimulus,Directory,Order,ToneOnset,NoiseDuration,Response,ResponseTime,Duration,Trigger,Description\r\n" +
                "1,a.wav,wav,1,100,500,,,,,first\r\n2,b.wav,wav,2,200,500,,,,,\r\n3,c.wav,wav,3,100,500,,,,,\"c, last\"\r\n");
            Assert.AreEqual("", FWintern.ItemList.LoadCSV(szCSV));
            INISettings.gfreqParL = new[] { new INISettings.FreqParameter { sAmp = -20 } };
            INISettings.gfreqParR = new[] { new INISettings.FreqParameter { sAmp = -10 } };
        }

        [TearDown]
        public void TearDown() => INISettings.gblnUseTriggerChannel = false;

        string Row(int lRow) => string.Join("|", new[] { "Stimulus", "ToneOnset", "Response", "Duration", "Description" }
            .Select(c => FWintern.ItemList.get_Item(lRow, c)));

        [Test]
        public void OpenItemListFillsTonelagsColumns()
        {
            Assert.AreEqual(3, FWintern.ItemList.ItemCount);
            Assert.AreEqual("a.wav|100|||first", Row(0));
            Assert.AreEqual("c.wav|100|||c, last", Row(2));
        }

        [Test]
        public void CreateAllStimuliNamesTheFirstMissingFile()
        {
            var texts = TestSupport.CloseMsgBoxes(() => Events.OnCreateAllStimuli());
            CollectionAssert.IsEmpty(texts);
            File.Delete(Path.Combine(mszDir, "wav", "b.wav"));
            File.Delete(Path.Combine(mszDir, "wav", "c.wav"));
            texts = TestSupport.CloseMsgBoxes(() => Events.OnCreateAllStimuli());
            Assert.AreEqual(1, texts.Count);
            StringAssert.EndsWith("wav\\b.wav does not exist!", texts[0]);
        }

        [Test]
        public void StimulateAllPlaysEveryItemInOrder()
        {
            var texts = TestSupport.CloseMsgBoxes(() => Events.OnStimulateAll());
            CollectionAssert.IsEmpty(texts);
            string szLog = OutputServerSupport.OutputServerLog();
            int[] lAt = new[] { "a", "b", "c" }.Select(sz => szLog.IndexOf("/Play/Load/0 " + mszDir + "\\wav\\" + sz + ".wav")).ToArray();
            Assert.That(lAt, Is.Ordered.And.All.GreaterThanOrEqualTo(0), szLog);
            for (int i = 0; i < 3; i++) Assert.AreEqual("200", FWintern.ItemList.get_Item(i, "Duration"));
        }

        [Test]
        public void TriggerOnWithoutItsPortEndsTheRunBeforeItStarts()
        {
            INISettings.gblnUseTriggerChannel = true;
            INIOptions.glCOMTrigger = 97;
            int lRow = 0;
            string sz = Events.OnStartExperiment(ref lRow);
            StringAssert.StartsWith("Experiment Error: Cannot connect to trigger port: COM97\r\n", sz);
            StringAssert.DoesNotContain("/Play/", OutputServerSupport.OutputServerLog());
        }

        [Test]
        public void PlotResultsSharesTheAnsweredItemsPerToneOnset()
        {
            Assert.AreEqual("Plot Results: no answered items in the item list.", Result.PlotResults());
            clsItemList oItems = FWintern.ItemList;
            oItems.ItemCount = 5;
            oItems.set_Item(3, "ToneOnset", "200");
            oItems.set_Item(4, "ToneOnset", "100");
            string[] szResp = { "0", "1", "1", "1", "1" };
            for (int i = 0; i < 5; i++) oItems.set_Item(i, "Response", szResp[i]);
            oItems.set_Item(2, "Response", "");
            Assert.AreEqual("", Result.PlotResults());
            frmPlot frm = Application.OpenForms.OfType<frmPlot>().Single();
            frm.Close();
            Assert.AreEqual(new[] { "innerhalb", "außerhalb" }, frm.Series.Select(s => s.szName));
            Assert.AreEqual(new[] { 100.0, 200.0 }, frm.Series[0].adX);
            Assert.AreEqual(new[] { 50.0, 0.0 }, frm.Series[0].adY);
            Assert.AreEqual(new[] { 50.0, 100.0 }, frm.Series[1].adY);
        }
    }
}
