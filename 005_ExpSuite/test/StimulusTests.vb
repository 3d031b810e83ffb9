Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

''' <summary>Helpers of 005's tests: a started program with an item list of one type, and the written WAVs.</summary>
Public Module Part005
    ''' <summary>Starts the program, sets type lType and the variables given as pairs (index, "v1;v2"), creates the item list through Events.</summary>
    Public Sub NewList(ByVal lType As Integer, ByVal ParamArray varVars() As Object)
        StartProgram(GetType(ExpSuite.FWintern).Assembly)
        INISettings.glExpType = lType
        INISettings.gvarExp(6).varValue = {"0"}
        INISettings.gvarExp(7).varValue = {"1"}
        INISettings.gconstExp(18).varValue = "80"
        For lX As Integer = 0 To varVars.Length - 1 Step 2
            INISettings.gvarExp(varVars(lX)).varValue = Split(varVars(lX + 1), ";")
        Next
        Assert.AreEqual(0, FWintern.CallExp("Events", "OnCreateItemList"))
    End Sub

    ''' <summary>Samples (full scale 1) of the WAV file szName in STIM.WorkDir.</summary>
    Public Function Wav(ByVal szName As String) As Double()
        Dim ab() As Byte = IO.File.ReadAllBytes(IO.Path.Combine(STIM.WorkDir, szName & ".wav"))
        Return Enumerable.Range(0, (ab.Length - 44) \ 2).Select(Function(l) BitConverter.ToInt16(ab, 44 + 2 * l) / 32767.0).ToArray()
    End Function

    ''' <summary>Samples of interval lHalf (0, 1): the first or the second half of the trial.</summary>
    Public Function Half(ByVal ad() As Double, ByVal lHalf As Integer) As Double()
        Return ad.Skip(lHalf * (ad.Length \ 2)).Take(ad.Length \ 2).ToArray()
    End Function
End Module

<TestFixture()> Public Class StimulusTests
    Private Function Power(ByVal ad() As Double, ByVal dF As Double) As Double
        Dim dCs, dSn As Double
        For lX As Integer = 0 To ad.Length - 1
            dCs += ad(lX) * Math.Cos(2 * Math.PI * dF * lX / 48000)
            dSn += ad(lX) * Math.Sin(2 * Math.PI * dF * lX / 48000)
        Next
        Return dCs ^ 2 + dSn ^ 2
    End Function

    Private Function Rms(ByVal ad() As Double) As Double
        Return Math.Sqrt(ad.Sum(Function(d) d * d) / ad.Length)
    End Function

    ''' <summary>Lag k (samples) of the largest sum of l(n)·r(n+k): negative when the right ear leads.</summary>
    Private Function Lag(ByVal adL() As Double, ByVal adR() As Double) As Integer
        Return Enumerable.Range(-40, 81).OrderByDescending(
            Function(k) Enumerable.Range(40, adL.Length - 80).Sum(Function(n) adL(n) * adR(n + k))).First()
    End Function

    <Test()> Public Sub PitchOrd1MakesTheSecondToneHigherAndOrd2Lower()
        NewList(0, 0, "1000", 8, "0.2")
        Dim szL As String = "", szR As String = ""
        For Each lOrd As Integer In {1, 2}
            Assert.AreEqual("", CreateStimulus(0, lOrd, szL, szR, -1))
            Dim adL() As Double = Wav(szL)
            Dim dLow As Double = 1000 / Math.Sqrt(1.2), dHigh As Double = 1000 * Math.Sqrt(1.2)
            Dim blnUp As Boolean = Power(Half(adL, 1), dHigh) > Power(Half(adL, 1), dLow) And
                                   Power(Half(adL, 0), dLow) > Power(Half(adL, 0), dHigh)
            Assert.AreEqual(lOrd = 1, blnUp, "ord " & lOrd)
        Next
        ' Per-interval target frequencies are logged: ord 1 then ord 2.
        Assert.AreEqual("912.87 1095.45", ItemList.Item(0, "T_vec1"))
        Assert.AreEqual("1095.45 912.87", ItemList.Item(0, "T_vec2"))
    End Sub

    <Test()> Public Sub ItdDirectionPutsTheSecondToneOnThatSide()
        NewList(1, 0, "250", 8, "800")
        Dim szL As String = "", szR As String = ""
        For Each lOrd As Integer In {-1, 1}
            Assert.AreEqual("", CreateStimulus(0, lOrd, szL, szR, -1))
            Dim adL() As Double = Wav(szL), adR() As Double = Wav(szR)
            ' 400 µs at 48 kHz = 19 samples, the right ear leading (negative lag) in the interval of side +1.
            Assert.AreEqual(19 * lOrd, Lag(Half(adL, 0), Half(adR, 0)), 1, "first interval, direction " & lOrd)
            Assert.AreEqual(-19 * lOrd, Lag(Half(adL, 1), Half(adR, 1)), 1, "second interval, direction " & lOrd)
        Next
    End Sub

    <Test()> Public Sub LevelOrd2Of2MakesTheSecondToneLouderByLevDiff()
        NewList(2, 9, "6")
        Dim szL As String = "", szR As String = ""
        For Each lOrd2 As Integer In {1, 2}
            Assert.AreEqual("", CreateStimulus(0, 1, szL, szR, lOrd2))
            Dim adR() As Double = Wav(szR)
            Assert.AreEqual(If(lOrd2 = 2, 6, -6), 20 * Math.Log10(Rms(Half(adR, 1)) / Rms(Half(adR, 0))), 0.1)
        Next
    End Sub
End Class
