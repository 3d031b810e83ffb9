Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class StimulusTests
    ''' <summary>
    ''' Leaves a single row with only its masker ID set, and returns its index 0.
    ''' </summary>
    Private Function Row(ByVal szMasker As String) As Integer
        ItemList.Clear()
        ItemList.ItemCount = 1
        ItemList.Item(0, "MASKER ID") = szMasker
        Return 0
    End Function

    <Test()> Public Sub FillRandomSoundsTakesASentenceAndTheMaskersOfTheMaskerID()
        Start(0)
        ' The test expects M2 OFFSETS to be drawn between these two values.
        INISettings.gconstExp(4).varValue = "100"
        INISettings.gconstExp(5).varValue = "120"
        For Each szID As String In {"male", "female", "male_high_f0", "noise", "quiet"}
            Row(szID)
            Assert.AreEqual("", FillRandomSounds(0))
            ' target/notes.wav is in the folder too, but only the two numbered files are expected
            ' as targets.
            Assert.That(ItemList.Item(0, "TARGET"), [Is].EqualTo("01092.wav").Or.EqualTo("03456.wav"))
            Assert.That(Val(ItemList.Item(0, "M2 OFFSETS")), [Is].InRange(100, 120))
            If szID = "quiet" Then
                Assert.AreEqual("", ItemList.Item(0, "MASKER 1") & ItemList.Item(0, "MASKER 2"))
            Else
                ' Each masker folder holds a.wav and b.wav, and the two maskers are expected to be
                ' different files, in either order.
                Assert.That(ItemList.Item(0, "MASKER 1") & ItemList.Item(0, "MASKER 2"), [Is].EqualTo("a.wavb.wav").Or.EqualTo("b.wava.wav"))
            End If
        Next
        Assert.AreEqual("", FillRandomSounds(0))
        ' On the same row, a second call appends a second target, one per trial.
        Assert.AreEqual(2, Split(ItemList.Item(0, "TARGET"), " ").Length, "a second trial appends")
    End Sub

    <Test()> Public Sub FillRandomSoundsLeavesTheRowOnError()
        Start(0)
        Row("unknown")
        StringAssert.Contains("unknown", FillRandomSounds(0))
        Row("male")
        INISettings.gconstExp(4).varValue = "400"
        StringAssert.Contains("Lower Limit", FillRandomSounds(0))
        ' After the error, the row keeps its empty TARGET.
        Assert.AreEqual("", ItemList.Item(0, "TARGET"))
    End Sub

    ''' <summary>CreateStimulus of a quiet row of type lType with the cells given as name, value pairs; adL/adR get the files.</summary>
    Private Function Create(ByVal lType As Integer, ByRef adL() As Double, ByRef adR() As Double, ByVal ParamArray aszCells() As String) As String
        Dim szL As String = Nothing, szR As String = Nothing, szErr As String = Nothing, dScale As Double
        Start(lType)
        Row("quiet")
        ' Draws the target first; the given cells are written afterwards, so they override what
        ' was drawn.
        FillRandomSounds(0)
        ItemList.Item(0, "HRTF SET") = "test.sofa"
        For lX As Integer = 0 To UBound(aszCells) Step 2
            ItemList.Item(0, aszCells(lX)) = aszCells(lX + 1)
        Next
        CreateStimulus(0, szL, szR, dScale, szErr)
        ' On error, the arrays are left as they were passed.
        If Len(szErr) Then Return szErr
        StringAssert.EndsWith(".wav", szL)
        adL = ReadWav(IO.Path.Combine(STIM.WorkDir, szL), 0, szErr)
        adR = ReadWav(IO.Path.Combine(STIM.WorkDir, szR), 0, szErr)
        Return szErr
    End Function

    <Test()> Public Sub CreateStimulusPlacesASourceLeftOfCentreWithTheHRTFSet()
        Dim adL() As Double = Nothing, adR() As Double = Nothing
        Assert.AreEqual("", Create(0, adL, adR, "T AZI", "90"))
        ' test.sofa makes the left ear 4 times louder at azimuth 90, so the RMS ratio is 4.
        Assert.That(Rms(adL) / Rms(adR), [Is].EqualTo(4).Within(0.1))
        StringAssert.Contains("missing.sofa", Create(0, adL, adR, "HRTF SET", "missing.sofa"))
    End Sub

    <Test()> Public Sub CreateStimulusDelaysTheRightEarByTheITDAtTheLastLevel()
        Dim adL() As Double = Nothing, adR() As Double = Nothing
        Assert.AreEqual("", Create(1, adL, adR, "T ITD", "500", "T AMPS", "0 -6.0206"))
        Assert.AreEqual(Noise()(0) / 2, adL(0), 0.0001)
        ' The last level, -6.0206 dB, is a factor of 0.5, and 500 us at 48 kHz is 0.0005 * 48000 =
        ' 24 samples of delay.
        Assert.AreEqual(Noise()(0) / 2, adR(24), 0.0001, "500 us at 48 kHz")
        ' The sample just before the delay is still silent.
        Assert.AreEqual(0, adR(23))
    End Sub
End Class
