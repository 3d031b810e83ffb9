/*
 * Runs the experiment's menu jobs on a three-item list loaded from a CSV file, with a test output
 * server and 200 ms test files a, b and c. The Run helper drives Start Experiment with key presses
 * from a WinForms timer, because OnStartExperiment returns only when the run ends. It sets the
 * four break settings to zero and restores them afterwards. The tests check the loaded columns,
 * the check for missing files, playing every item in order, answering and aborting a run, a
 * trigger port that cannot be opened, and the plotted response shares.
 */
using System;
using System.Collections.Generic;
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
        /// <summary>
        /// Data directory returned by StartProgram; the wav subdirectory and the CSV file are
        /// created here.
        /// </summary>
        string mszDir;
        /// <summary>
        /// Status bar label of the main window, read after each job.
        /// </summary>
        ToolStripStatusLabel Status => ExpSuite.My.MyProject.Forms.frmMain.lblStatus;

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

        /// <summary>
        /// Joins five columns with '|' so one assert checks a whole row; empty cells give adjacent
        /// bars, e.g. "a.wav|100|||first".
        /// </summary>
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
            // CloseMsgBoxes returns the texts of the message boxes closed during the call; an
            // empty list means every file was found.
            var texts = TestSupport.CloseMsgBoxes(() => Events.OnCreateAllStimuli());
            CollectionAssert.IsEmpty(texts);
            Assert.AreEqual("All stimuli existing in corresponding subdirectory.", Status.Text);
            File.Delete(Path.Combine(mszDir, "wav", "b.wav"));
            File.Delete(Path.Combine(mszDir, "wav", "c.wav"));
            texts = TestSupport.CloseMsgBoxes(() => Events.OnCreateAllStimuli());
            // b and c are both missing but only one message appears, naming b, the first missing
            // file.
            Assert.AreEqual(1, texts.Count);
            StringAssert.EndsWith("wav\\b.wav does not exist!", texts[0]);
        }

        [Test]
        public void StimulateAllPlaysEveryItemInOrder()
        {
            var texts = TestSupport.CloseMsgBoxes(() => Events.OnStimulateAll());
            CollectionAssert.IsEmpty(texts);
            Assert.AreEqual("All items stimulated.", Status.Text);
            string szLog = OutputServerSupport.OutputServerLog();
            // Position of each file's load command for player 0 in the log; -1 means it was never
            // loaded, and ascending positions mean a, b, c played in that order.
            int[] lAt = new[] { "a", "b", "c" }.Select(sz => szLog.IndexOf("/Play/Load/0 " + mszDir + "\\wav\\" + sz + ".wav")).ToArray();
            Assert.That(lAt, Is.Ordered.And.All.GreaterThanOrEqualTo(0), szLog);
            for (int i = 0; i < 3; i++) Assert.AreEqual("200", FWintern.ItemList.get_Item(i, "Duration"));
        }

        // Start Experiment as the main window runs it, from row lRow; a timer presses Space and the row's
        // answer key (i, o, i) in turn, and Escape once row lEscAfter is finished (or after 15 s).
        // True in bNext when "Nächster Ton..." showed; szStatus gets the status lines.
        string Run(int lRow, int lEscAfter, out bool bNext, List<string> szStatus)
        {
            int lType = 0;
            var flags = frmExp.EXPFLAGS.None;
            Events.OnExpShow(ref lType, ref INISettings.grectExp, ref flags);
            frmExp frm = ExpSuite.My.MyProject.Forms.frmExp;
            bool bSpace = false, bShown = false;
            // The 20 ms ticks can only fire while OnStartExperiment keeps the message loop
            // running.
            var tmr = new Timer { Interval = 20 };
            var sw = System.Diagnostics.Stopwatch.StartNew();
            EventHandler onStatus = (s, e) => szStatus.Add(Status.Text);
            Status.TextChanged += onStatus;
            tmr.Tick += (s, e) =>
            {
                // Remembers whether the "Nächster Ton..." label was visible at any tick.
                bShown |= frm.Controls.OfType<Label>().Any(l => l.Visible && l.Text == "Nächster Ton...");
                // Ticks alternate, Space (32) first, then the current item's answer key: I (73)
                // for rows 0 and 2, O (79) for row 1.
                bSpace = !bSpace;
                // Escape (27) ends the run once row lEscAfter is FinishedOK, or after 15 s as a
                // guard; passing -1 turns the row check off.
                if (sw.ElapsedMilliseconds > 15000 || lEscAfter >= 0 && FWintern.ItemList.get_ItemStatus(lEscAfter, "") == clsItemList.Status.FinishedOK)
                    frm.ProcessKey(27);
                else frm.ProcessKey(bSpace ? 32 : new[] { 73, 79, 73 }[FWintern.ItemList.ItemIndex]);
            };
            int[] lBreaks = { INISettings.glPreStimBreak, INISettings.glPreStimVisu, INISettings.glPostStimVisu, INISettings.glInterStimBreak };
            // With every break at zero, each item takes about its 200 ms of playback plus the
            // answer.
            INISettings.glPreStimBreak = INISettings.glPreStimVisu = INISettings.glPostStimVisu = INISettings.glInterStimBreak = 0;
            tmr.Start();
            // The finally block stops the timer, detaches the status handler and restores the
            // breaks even if the run throws.
            try { return Events.OnStartExperiment(ref lRow); }
            finally
            {
                tmr.Dispose();
                Status.TextChanged -= onStatus;
                frm.Hide();
                bNext = bShown;
                INISettings.glPreStimBreak = lBreaks[0]; INISettings.glPreStimVisu = lBreaks[1];
                INISettings.glPostStimVisu = lBreaks[2]; INISettings.glInterStimBreak = lBreaks[3];
            }
        }

        [Test]
        public void StartExperimentAnswersEachItemUntilEscapeOrTheEnd()
        {
            clsItemList oItems = FWintern.ItemList;
            var szStatus = new List<string>();
            // Run from row 0 and escape after row 1: rows 0 and 1 get answers 0 (I) and 1 (O), and
            // row 2 stays Fresh and is never played.
            Assert.AreEqual("", Run(0, 1, out bool bNext, szStatus));
            Assert.IsTrue(bNext);
            Assert.AreEqual("a.wav|100|0|200|first", Row(0));
            Assert.AreEqual("b.wav|200|1|200|", Row(1));
            Assert.AreEqual("c.wav|100|||c, last", Row(2));
            for (int i = 0; i < 3; i++)
                Assert.AreEqual(i < 2 ? clsItemList.Status.FinishedOK : clsItemList.Status.Fresh, oItems.get_ItemStatus(i, ""));
            Assert.That(oItems.get_Item(1, "ResponseTime"), Does.Match("^[0-9]+$"));
            StringAssert.DoesNotContain("c.wav", OutputServerSupport.OutputServerLog());

            // An escaped run must not report "Experiment finished.".
            CollectionAssert.DoesNotContain(szStatus, "Experiment finished.");
            // Resuming at row 2 without Escape runs to the end of the list and reports the
            // duration in seconds and milliseconds.
            Assert.AreEqual("", Run(2, -1, out bNext, szStatus));
            Assert.That(szStatus, Has.Some.Match(@"^Experiment duration: [0-9]+s \([0-9]+ms\)$"));
            Assert.AreEqual("c.wav|100|0|200|c, last", Row(2));
            Assert.AreEqual(clsItemList.Status.FinishedOK, oItems.get_ItemStatus(2, ""));
        }

        [Test]
        public void TriggerOnWithoutItsPortEndsTheRunBeforeItStarts()
        {
            INISettings.gblnUseTriggerChannel = true;
            // With the trigger channel on and COM97 unavailable, the run must end with this error
            // before any /Play/ command is sent.
            INIOptions.glCOMTrigger = 97;
            int lRow = 0;
            string sz = Events.OnStartExperiment(ref lRow);
            StringAssert.StartsWith("Experiment Error: Cannot connect to trigger port: COM97\r\n", sz);
            StringAssert.DoesNotContain("/Play/", OutputServerSupport.OutputServerLog());
        }

        [Test]
        public void PlotResultsSharesTheAnsweredItemsPerToneOnset()
        {
            // The loaded CSV has no responses yet, so nothing is plotted.
            Assert.AreEqual("Plot Results: no answered items in the item list.", Result.PlotResults());
            clsItemList oItems = FWintern.ItemList;
            // Rows 3 and 4 get onsets 200 and 100. Responses 0, 1, "", 1, 1 give: onset 100 has
            // rows 0, 2 and 4, but row 2 is unanswered, so 0 and 1 count once each, 50% and 50%;
            // onset 200 has rows 1 and 3, both 1, so 0% and 100%.
            oItems.ItemCount = 5;
            oItems.set_Item(3, "ToneOnset", "200");
            oItems.set_Item(4, "ToneOnset", "100");
            string[] szResp = { "0", "1", "", "1", "1" };
            for (int i = 0; i < 5; i++) oItems.set_Item(i, "Response", szResp[i]);
            Assert.AreEqual("", Result.PlotResults());
            // Single fails unless PlotResults opened exactly one plot window.
            frmPlot frm = Application.OpenForms.OfType<frmPlot>().Single();
            frm.Close();
            Assert.AreEqual(new[] { "innerhalb", "außerhalb" }, frm.Series.Select(s => s.szName));
            Assert.AreEqual(new[] { 100.0, 200.0 }, frm.Series[0].adX);
            Assert.AreEqual(new[] { 50.0, 0.0 }, frm.Series[0].adY);
            Assert.AreEqual(new[] { 50.0, 100.0 }, frm.Series[1].adY);
        }
    }
}
