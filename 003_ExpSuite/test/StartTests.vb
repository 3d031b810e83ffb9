Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class StartTests
    Private ReadOnly masm As Reflection.Assembly = GetType(ExpSuite.FWintern).Assembly

    <Test()> Public Sub OnLoadFillsTheMainWindow()
        StartProgram(masm)
        Assert.AreEqual("Speech Test", gszExpTypeNames(0))
        Assert.IsTrue(Global.ExpSuite.My.MyProject.Forms.frmMain.grdItems.Columns.Contains("M2 Offsets"))
        Assert.AreEqual("(Re)Calc SRT", Global.ExpSuite.My.MyProject.Forms.frmMain.lstResults.Items(1))
    End Sub

    <Test()> Public Sub TheLastSettingsFileIsLoadedAtStart()
        Dim szFile As String = IO.Path.Combine(StartProgram(masm), "session.ini")
        Dim szSelect As String = "SELECT" & ChrW(160) & "Files"
        INISettings.glExpType = 3
        INISettings.gconstExp(1).varValue = "2.5"
        INISettings.gvarExp(0).varValue = New String() {"15", "-3.5"}
        INISettings.gfreqParR = {New INISettings.FreqParameter With {.sAmp = -12.5, .sSPLOffset = 21}}
        DataDirectory.Path(DataDirectory.IndexOf(szSelect)) = "X:\ü files\"
        INISettings.grectExp = New RECT With {.Left = 5, .Top = 6, .Width = 700, .Height = 500}
        Assert.AreEqual("", INISettings.SaveSettings(szFile))
        INIOptions.gszLastSettings = szFile
        Assert.AreEqual("", INIOptions.SaveOptions())

        INISettings.glExpType = 0
        INISettings.gfreqParR = Nothing
        INISettings.grectExp = New RECT
        INIOptions.gszLastSettings = ""
        Assert.AreEqual("", InitFramework())
        Assert.AreEqual(3, INISettings.glExpType)
        Assert.AreEqual("2.5", INISettings.gconstExp(1).varValue)
        Assert.AreEqual("10000", INISettings.gconstExp(0).varValue)
        Assert.AreEqual({"15", "-3.5"}, INISettings.gvarExp(0).varValue)
        Assert.AreEqual(-12.5!, INISettings.gfreqParR(0).sAmp)
        Assert.AreEqual(21, INISettings.gfreqParR(0).sSPLOffset)
        Assert.AreEqual("X:\ü files", DataDirectory.Path(DataDirectory.IndexOf(szSelect)))
        Assert.AreEqual(5, DataDirectory.Count, "OnLoad ran again on the same directories")
        Assert.AreEqual(700, INISettings.grectExp.Width)
    End Sub
End Class
