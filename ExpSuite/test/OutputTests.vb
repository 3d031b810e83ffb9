Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class OutputTests
    <Test()> Public Sub OscMessageIsEncodedAndDecodedBack()
        ' OSC pads each string with zeros to a multiple of four bytes. The address takes 13+3
        ' bytes and the type tag ",fis" takes 4+4, which gives 24. The float and the int add 4
        ' each, and "set" plus its zero adds 4, for 36 bytes in all.
        Dim ab() As Byte = OSC.Encode("/DAC/SetVol/0", 82.0, 3, "set")
        Assert.AreEqual(36, ab.Length)
        Assert.AreEqual("/DAC/SetVol/0" & New String(Chr(0), 3) & ",fis", System.Text.Encoding.ASCII.GetString(ab, 0, 20))
        ' From byte 24 on come the float's four bytes, the big-endian int 3, and "set" ended by a
        ' zero byte.
        Assert.AreEqual(New Byte() {&H42, &HA4, 0, 0, 0, 0, 0, 3, Asc("s"), Asc("e"), Asc("t"), 0}, ab.Skip(24).ToArray())
        Dim szAddress As String = Nothing
        Dim varArgs() As Object = Nothing
        Assert.AreEqual("", OSC.Decode(ab, szAddress, varArgs))
        Assert.AreEqual("/DAC/SetVol/0", szAddress)
        Assert.AreEqual(New Object() {82.0F, 3, "set"}, varArgs)
        ' The message cut at 30 bytes ends inside the string argument, so Decode returns error
        ' text.
        Assert.AreNotEqual("", OSC.Decode(ab.Take(30).ToArray(), szAddress, varArgs))
    End Sub

    <Test()> Public Sub SeparateCommandSplitsOffTheFirstAddressElement()
        Dim szCmd As String = "/MIDI/In/Note"
        Dim szBase As String = Nothing
        ' SeparateCommand takes the first address element, without its slash, into szBase and
        ' leaves the rest in szCmd. For "/Status" the rest is empty.
        OSC.SeparateCommand(szCmd, szBase)
        Assert.AreEqual({"MIDI", "/In/Note"}, {szBase, szCmd})
        szCmd = "/Status"
        OSC.SeparateCommand(szCmd, szBase)
        Assert.AreEqual({"Status", ""}, {szBase, szCmd})
    End Sub

    <Test()> Public Sub GetStimulusDurationReadsTheWavHeader()
        Dim szFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".wav")
        WriteTestWav(szFile, 250)
        Dim lSamples As Integer = 0
        ' At 8000 Hz, 250 ms is 250 × 8 = 2000 samples. The return value is in ms, and the sample
        ' count comes back through lSamples.
        Assert.AreEqual(250, Output.GetStimulusDuration(szFile, lSamples))
        Assert.AreEqual(2000, lSamples)
        IO.File.WriteAllText(szFile, "RIFF....WAVEdata")
        ' A header cut short gives -1, and so does a missing file below.
        Assert.AreEqual(-1, Output.GetStimulusDuration(szFile))
        IO.File.Delete(szFile)
        Assert.AreEqual(-1, Output.GetStimulusDuration(szFile))
    End Sub

    <Test()> Public Sub LoadStimulationFileSendsFullPathsOfBareNames()
        StartOutputServer()
        STIM.WorkDir = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(STIM.WorkDir)
        Dim szFile As String = IO.Path.Combine(STIM.WorkDir, "a.wav")
        WriteTestWav(szFile, 10)
        ' The bare name "a.wav" is looked up in WorkDir. Its full path is sent to the server as
        ' /Play/Load/0 and /Play/Load/1, and the server's log shows both messages.
        Assert.AreEqual("", Output.LoadStimulationFile("a", "a.wav"))
        Assert.IsTrue(WaitForLog("/Play/Load/0 " & szFile))
        Assert.IsTrue(WaitForLog("/Play/Load/1 " & szFile))
        ' The missing "b" is reported by its full path in WorkDir, with ".wav" added.
        StringAssert.Contains(IO.Path.Combine(STIM.WorkDir, "b.wav"), Output.LoadStimulationFile("a", "b"))
    End Sub

    <Test()> Public Sub WaitForReadyTimesOutAndHonoursCancel()
        FWintern.gblnCancel = False
        Dim sw As Stopwatch = Stopwatch.StartNew()
        StringAssert.Contains("200 ms", Output.WaitForReady(200))
        ' Without cancel, WaitForReady waits the whole timeout and then returns error text naming
        ' the timeout in ms.
        Assert.That(sw.ElapsedMilliseconds, [Is].GreaterThanOrEqualTo(200))
        FWintern.gblnCancel = True
        sw.Restart()
        ' With gblnCancel set, WaitForReady returns an empty string well before its 5000 ms
        ' timeout.
        Assert.AreEqual("", Output.WaitForReady(5000))
        FWintern.gblnCancel = False
        Assert.That(sw.ElapsedMilliseconds, [Is].LessThan(1000))
    End Sub

    <Test()> Public Sub SendToTriggerboxTellsTheUserWhenThePortIsMissing()
        INIOptions.glCOMTrigger = 99
        INISettings.gblnUseTriggerChannel = False
        ' While the trigger channel is off, SendToTriggerbox shows no message at all, even though
        ' port COM99 is missing.
        Assert.IsEmpty(CloseMsgBoxes(Sub() Output.SendToTriggerbox(5)))
        INISettings.gblnUseTriggerChannel = True
        Dim texts As List(Of String) = CloseMsgBoxes(Sub() Output.SendToTriggerbox(5))
        INISettings.gblnUseTriggerChannel = False
        ' With the trigger channel on, exactly one message box names the missing port.
        Assert.AreEqual(1, texts.Count)
        StringAssert.Contains("COM99", texts(0))
    End Sub
End Class
