Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

''' <summary>Records MATLAB commands in place of MATLAB and answers szAnswer.</summary>
Public Class RecordingMatlab
    ''' <summary>
    ''' Each command that Execute receives, in order.
    ''' </summary>
    Public szCommands As New List(Of String)
    ''' <summary>
    ''' The text that every call of Execute returns. Tests set it to copy MATLAB's answer, for
    ''' example an error.
    ''' </summary>
    Public szAnswer As String = ""
    Public Function Execute(ByVal szCommand As String) As String
        szCommands.Add(szCommand)
        Return szAnswer
    End Function
End Class

<TestFixture()> Public Class StimTests
    ''' <summary>
    ''' Each test starts with a new framework and temporary folders, with no MATLAB object and with
    ''' no stimulus left open from an earlier test.
    ''' </summary>
    <SetUp()> Public Sub StartFramework()
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        MatlabAccess.mobjMatlab = Nothing
        CloseStimulus()
    End Sub

    <Test()> Public Sub MatlabStimulusWritesNumbersInvariantTextQuotedAndVectorsAsTheyAre()
        Dim rec As New RecordingMatlab
        Dim ci As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        MatlabAccess.mobjMatlab = rec
        Try
            ' In the German culture the decimal separator is a comma. The command below still has
            ' to write 1.25 with a point.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Assert.AreEqual("", MatlabStimulus("RhySeg_Stim", "it's", 1.25, -3, "[1;0;0]"))
            ' The single quote in the text is doubled inside MATLAB quotes. The string "[1;0;0]"
            ' is passed on without quotes. The result goes to stimVec.
            Assert.AreEqual("stimVec = RhySeg_Stim('it''s',1.25,-3,[1;0;0]);", rec.szCommands(0))
            rec.szAnswer = "Error: Undefined function 'f'."
            ' An answer that starts with "Error" comes back from MatlabStimulus as its error text.
            StringAssert.Contains("Undefined function 'f'", MatlabStimulus("f"))
        Finally
            ' The culture and the MATLAB object are restored even when an assert fails, so other
            ' tests do not run under de-DE.
            Threading.Thread.CurrentThread.CurrentCulture = ci
            MatlabAccess.mobjMatlab = Nothing
        End Try
    End Sub

    <Test()> Public Sub AssembledStimulusHoldsTheDescriptorAndThePulses()
        Dim st As New StimulusParameter With {.szStimFile = "El3_L", .lElectrode = 3, .lPulsePeriod = 100, .sTimeBase = 2.5,
            .lOffset = 4, .lFadeIn = 20, .lFadeOut = 30, .lPulseNr = 600, .freqPar = {New FreqParameter With {.sAmp = 80, .sTHR = 100.5}}}
        ' The stimulus file does not exist until CloseStimulus has written it.
        Assert.IsFalse(CheckStimulationFile("El3_L"))
        Assert.AreEqual("", NewStimulus(st))
        Assert.AreEqual("", Matlab("stimVec = [0.5 1;2 -3];"))
        Assert.AreEqual("", AssembleStimulus(True))
        Assert.AreEqual("", CloseStimulus())
        Assert.IsTrue(CheckStimulationFile("El3_L"))
        Dim asz() As String = IO.File.ReadAllLines(IO.Path.Combine(WorkDir, "El3_L.stm"))
        ' The descriptor lines are Key=Value. The single channel's line holds the amplitude 80 and
        ' the threshold 100.5, followed by zeros.
        CollectionAssert.IsSubsetOf({"Electrode=3", "PulsePeriod=100", "TimeBase=2.5", "Offset=4", "FadeIn=20", "FadeOut=30",
                                     "PulseNr=600", "Channels=1", "Channel0=80 100.5 0 0 0 0 0"}, asz)
        ' The file ends with the pulse matrix: "Pulses=" gives rows and columns (2 2), then one
        ' line for each row of stimVec.
        Assert.AreEqual({"Pulses=2 2", "0.5 1", "2 -3"}, asz.Skip(asz.Length - 3).ToArray())
        Dim frm As frmPlot = Application.OpenForms.OfType(Of frmPlot)().Last()
        ' The plot form shows the pulses row by row: 0.5, 1, 2, -3.
        Assert.AreEqual({0.5, 1, 2, -3}, frm.Series(0).adY)
        frm.Close()
    End Sub

    <Test()> Public Sub AssembleStimulusNeedsANewStimulusAndItsOwnPulses()
        ' Without a NewStimulus first, AssembleStimulus refuses and names NewStimulus.
        StringAssert.Contains("NewStimulus", AssembleStimulus(False))
        Dim st As New StimulusParameter With {.szStimFile = "a", .sTimeBase = 0}
        ' A time base of 0 is refused.
        StringAssert.Contains("time base", NewStimulus(st))
        ' Pulses left from an earlier stimulus do not end up in a new one.
        Matlab("stimVec = [1 2 3];")
        st.sTimeBase = 5
        Assert.AreEqual("", NewStimulus(st))
        ' stimVec was set before this NewStimulus, so AssembleStimulus does not take it, and no
        ' stimulus file is written.
        StringAssert.Contains("stimVec", AssembleStimulus(False))
        Assert.IsFalse(CheckStimulationFile("a"))
    End Sub
End Class
