Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

Namespace Global.ExpSuite
    ''' <summary>A minimal experiment for the framework's own tests.</summary>
    Module Events
        ''' <summary>
        ''' The framework finds this routine by name. It fills one constant and one variable. The
        ''' variable's default "0;90" comes back from StartProgram as the array {"0", "90"}, and the
        ''' directory comes back without its trailing backslash.
        ''' </summary>
        Public Sub OnLoad()
            DataDirectory.AddDir("Sounds", "C:\Sounds\")
            ReDim INISettings.gconstExp(0)
            INISettings.gconstExp(0).szName = "Level"
            INISettings.gconstExp(0).varDefault = "65"
            ReDim INISettings.gvarExp(0)
            INISettings.gvarExp(0).szName = "Azimuth"
            INISettings.gvarExp(0).szDefault = "0;90"
        End Sub

        ''' <summary>
        ''' All arguments are ByRef, so CallExpArgs can copy them back into its array. Row 3 gives
        ''' lTO = 30 and szLeft = "L3".
        ''' </summary>
        Public Function OnStimulateSelected(ByRef lRow As Integer, ByRef lTO As Integer, ByRef szLeft As String, ByRef szRight As String) As String
            lTO = lRow * 10
            szLeft = "L" & lRow
            Return ""
        End Function

        ''' <summary>
        ''' OnSnapshot sets this flag and the Ctrl+Pause test reads it.
        ''' </summary>
        Public gblnSnapshotCanceled As Boolean

        Public Sub OnSnapshot()
            Dim lTimer As Long
            ' The first call passes 0 and the second waits up to 5000 ms. The test below expects
            ' True when Ctrl+Pause arrives during that wait.
            WaitHP(lTimer, 0)
            gblnSnapshotCanceled = WaitHP(lTimer, 5000)
        End Sub

        Public Sub OnStimulateAll()
            ' This moves to the last item, so the highlight test can watch the grid follow a
            ' change made in code.
            ItemList.ItemIndex = ItemList.ItemCount - 1
        End Sub
    End Module
End Namespace

<TestFixture()> Public Class FrameworkTests
    <Test()> Public Sub StartLoadsTheExperimentWithItsDefaults()
        ' StartProgram loads the experiment defined in this test assembly, running the Events
        ' routines above.
        StartProgram(GetType(FrameworkTests).Assembly)
        Assert.AreEqual("C:\Sounds", DataDirectory.Path(0))
        Assert.AreEqual("65", INISettings.gconstExp(0).varValue)
        Assert.AreEqual(New String() {"0", "90"}, INISettings.gvarExp(0).varValue)
    End Sub

    <Test()> Public Sub CallExpCopiesByRefArgumentsBack()
        StartProgram(GetType(FrameworkTests).Assembly)
        Dim varArgs() As Object = {3, 0, "", ""}
        Assert.AreEqual("", CallExpArgs("Events", "OnStimulateSelected", varArgs))
        Assert.AreEqual(30, varArgs(1))
        Assert.AreEqual("L3", varArgs(2))
        ' Calling a routine that the module lacks returns Nothing rather than raising an error.
        Assert.IsNull(CallExp("Events", "OnNothing"))
    End Sub

    <Test()> Public Sub TheHighlightedRowFollowsTheCurrentItemAndAClickMakesARowCurrent()
        StartProgram(GetType(FrameworkTests).Assembly)
        ItemList.AddCol("Level", clsItemList.ItemListFlags.ifString)
        ItemList.ItemCount = 4
        Dim frm As frmMain = Global.ExpSuite.My.MyProject.Forms.frmMain
        frm.Show()
        Try
            ' Making a grid cell current makes its row the current item.
            frm.grdItems.CurrentCell = frm.grdItems.Rows(1).Cells(0)
            Assert.AreEqual(1, ItemList.ItemIndex)
            frm.FindItem("Stimulate All").PerformClick()
            ' After "Stimulate All" moves to item 3, the current cell, the selected rows and the
            ' selected item range all follow it to row 3.
            Assert.AreEqual(3, ItemList.ItemIndex)
            Assert.AreEqual(3, frm.grdItems.CurrentCell.RowIndex)
            Assert.AreEqual({3}, frm.grdItems.SelectedRows.Cast(Of DataGridViewRow).Select(Function(r) r.Index).ToArray())
            Assert.AreEqual({3, 3}, {ItemList.SelectedItemFirst, ItemList.SelectedItemLast})
        Finally
            ' The shared default form instance is hidden again, so later tests start from a hidden
            ' window.
            frm.Hide()
        End Try
    End Sub

    <Test()> Public Sub CtrlPauseCancelsACommandStartedFromTheMenuWhoseDropDownLetsTheMouseGo()
        StartProgram(GetType(FrameworkTests).Assembly)
        Dim frm As frmMain = Global.ExpSuite.My.MyProject.Forms.frmMain
        Dim itm As ToolStripMenuItem = frm.FindItem("Snapshot")
        Dim blnCaptured As Boolean = True
        ' The timer fires 100 ms into the blocking PerformClick. The test relies on WaitHP letting
        ' the tick run while it waits.
        Dim tmr As New Timer With {.Interval = 100}
        AddHandler tmr.Tick, Sub()
                                 tmr.Stop()
                                 ' This records whether the menu still holds mouse capture while
                                 ' the command runs; the test expects it released.
                                 blnCaptured = itm.Owner.Capture
                                 ' OnKeyDown is protected, so reflection is used to deliver
                                 ' Ctrl+Pause to the form as if it were typed.
                                 GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(frm, {New KeyEventArgs(Keys.Control Or Keys.Pause)})
                             End Sub
        frm.Show()
        Try
            itm.Owner.Capture = True ' as after a click on the item
            tmr.Start()
            itm.PerformClick()
            Assert.IsTrue(Global.ExpSuite.Events.gblnSnapshotCanceled)
            Assert.IsFalse(blnCaptured)
        Finally
            tmr.Dispose()
            frm.Hide()
        End Try
    End Sub

    <Test()> Public Sub SettingsFileRoundTripAndLoadAtStart()
        Dim szDir As String = StartProgram(GetType(FrameworkTests).Assembly)
        INISettings.gconstExp(0).varValue = "70.5"
        INISettings.gvarExp(0).varValue = New String() {"-30", "30", "60"}
        ' Every kind of setting gets a non-default value, so the reload below can only succeed by
        ' reading them from the file.
        INISettings.gfreqParL = {New INISettings.FreqParameter With {.sAmp = -18.5, .sSPLOffset = 21}}
        INISettings.glExpType = 2
        INISettings.gStimOutput = STIM.GENMODE.genVocoder
        DataDirectory.Path(0) = "/data/sounds"
        Dim szFile As String = IO.Path.Combine(szDir, "s.ini")
        Assert.AreEqual("", INISettings.SaveSettings(szFile))
        ' The options file records the last settings file, and that is what InitFramework loads at
        ' start.
        INIOptions.gszLastSettings = szFile
        Assert.AreEqual("", INIOptions.SaveOptions())
        ' These values are reset so the assertions below prove they were reloaded.
        INISettings.gfreqParL = Nothing
        INISettings.glExpType = 0
        INISettings.gStimOutput = STIM.GENMODE.genAcoustical
        Assert.AreEqual("", InitFramework())
        Assert.AreEqual("70.5", INISettings.gconstExp(0).varValue)
        Assert.AreEqual(New String() {"-30", "30", "60"}, INISettings.gvarExp(0).varValue)
        ' Exact Single comparisons hold here because -18.5 and 21 are exactly representable.
        Assert.AreEqual(-18.5F, INISettings.gfreqParL(0).sAmp)
        Assert.AreEqual(21.0F, INISettings.gfreqParL(0).sSPLOffset)
        Assert.AreEqual(2, INISettings.glExpType)
        Assert.AreEqual(STIM.GENMODE.genVocoder, INISettings.gStimOutput)
        ' The slash-style path comes back unchanged.
        Assert.AreEqual("/data/sounds", DataDirectory.Path(0))
    End Sub
End Class
