/*
 * Tests playing a single item and connecting to the output server, using a test output server
 * started for each test. SetUp builds a two-row item list and sets left and right amplitudes of
 * -20 and -10. Each test stimulates one row through the same event the main window uses, then
 * checks the item list and the server's log. The expected volumes 80 and 90 are each amplitude
 * plus 100.
 */
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using NUnit.Framework;

namespace ExpSuite.Tests
{
    [TestFixture]
    public class OutputTests
    {
        // A two-item list: row 0's file is missing, row 1's plays for 250 ms.
        [SetUp]
        public void SetUp()
        {
            string szDir = TestSupport.StartProgram(typeof(ExpSuite.Events).Assembly);
            OutputServerSupport.StartOutputServer();
            FWintern.DataDirectory.set_Path(0, szDir);
            Directory.CreateDirectory(Path.Combine(szDir, "wav"));
            OutputServerSupport.WriteTestWav(Path.Combine(szDir, "wav", "b.wav"), 250);
            clsItemList oItems = FWintern.ItemList;
            oItems.ItemCount = 2;
            oItems.set_Item(0, "Directory", "wav");
            oItems.set_Item(0, "Stimulus", "a.wav");
            oItems.set_Item(1, "Directory", "wav");
            oItems.set_Item(1, "Stimulus", "b.wav");
            INISettings.gfreqParL = new[] { new INISettings.FreqParameter { sAmp = -20 } };
            INISettings.gfreqParR = new[] { new INISettings.FreqParameter { sAmp = -10 } };
        }

        /// <summary>
        /// Calls OnStimulateSelected for row lRow; szLeft comes back with the file path the handler
        /// used, so the test can look for it in the load commands.
        /// </summary>
        string Stimulate(int lRow, ref string szLeft)
        {
            int lTO = 0;
            string szRight = null;
            return Events.OnStimulateSelected(ref lRow, ref lTO, ref szLeft, ref szRight);
        }

        [Test]
        public void StimulateSelectedPlaysTheRowsFileAtAmplitudePlus100()
        {
            string szLeft = null;
            Stopwatch sw = Stopwatch.StartNew();
            Assert.AreEqual("", Stimulate(1, ref szLeft));
            // The call returns only after playback, so at least the file's 250 ms must have
            // passed.
            Assert.That(sw.ElapsedMilliseconds, Is.GreaterThanOrEqualTo(250));
            // Duration is written only into the row that played; row 0 stays empty.
            Assert.AreEqual("250", FWintern.ItemList.get_Item(1, "Duration"));
            Assert.AreEqual("", FWintern.ItemList.get_Item(0, "Duration"));
            // Each of these lines must appear in the log: both volumes, the same file loaded on
            // players 0 and 1, start, finished and stop.
            foreach (string sz in new[] { "/DAC/SetVol/0 80", "/DAC/SetVol/1 90", "/Play/Load/0 " + szLeft,
                "/Play/Load/1 " + szLeft, "player 0: 250 ms", "/Play/Start/*", "-> /Play/Finished", "/Play/Stop/*" })
                Assert.IsTrue(OutputServerSupport.WaitForLog(sz), sz + " in:\n" + OutputServerSupport.OutputServerLog());
        }

        [Test]
        public void StimulateSelectedStopsOnAMissingFileOrAmplitude()
        {
            string szLeft = null;
            // A missing file is reported first; with the right amplitudes cleared, row 1 then
            // fails after the left volume was set but before any file was loaded, and playback is
            // still stopped.
            StringAssert.Contains("does not exist", Stimulate(0, ref szLeft));
            INISettings.gfreqParR = null;
            StringAssert.Contains("Amplitude for right channel", Stimulate(1, ref szLeft));
            Assert.IsTrue(OutputServerSupport.WaitForLog("/DAC/SetVol/0 80"));
            Assert.IsTrue(OutputServerSupport.WaitForLog("/Play/Stop/*"));
            StringAssert.DoesNotContain("/Play/Load", OutputServerSupport.OutputServerLog());
        }

        [Test]
        public void ConnectCallsOnConnectWhenTheServerIsReady()
        {
            FWintern.gblnConnectLeft = false;
            Assert.AreEqual("", Output.Connect());
            Stopwatch sw = Stopwatch.StartNew();
            // The flag is set through the message loop, so the loop is pumped for up to 3 s before
            // the check.
            while (!FWintern.gblnConnectLeft && sw.ElapsedMilliseconds < 3000)
            {
                Application.DoEvents();
                Thread.Sleep(5);
            }
            Assert.IsTrue(FWintern.gblnConnectLeft);
        }
    }
}
