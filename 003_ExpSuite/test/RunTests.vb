Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

''' <summary>Start Experiment through 003's Events, answered on the word matrix against the output server stand-in.</summary>
<TestFixture()> Public Class RunTests
    ''' <summary>
    ''' Runs the list from row 0 as the main window does (OnExpShow, OnStartExperiment). A timer clicks
    ''' "Weiter" where it shows and else answers each enabled word group: in the n-th trial of an item the
    ''' first szScript(n) groups with the target's word, the others with another word.
    ''' </summary>
    Private Function Run(ByVal szScript As String) As String
        ' Each call of this callback handles one screen of the experiment form: it either clicks
        ' Weiter or answers one trial.
        Return RunExperiment(Sub(frm)
                     If frm._cmdResponse_8.Visible Then frm._cmdResponse_8.PerformClick() : Return
                     Dim szTarget As String = Split(ItemList.Item(ItemList.ItemIndex, "TARGET"), " ").Last()
                     ' The digits already in CORRECT count the finished trials and so index
                     ' szScript: with "404" the first trial reads 4 (CORRECT empty), the second 0
                     ' (CORRECT "4") and the third 4 (CORRECT "4 0").
                     Dim lRight As Integer = Val(szScript(Len(Replace(ItemList.Item(ItemList.ItemIndex, "CORRECT"), " ", ""))))
                     For lGroup As Integer = 0 To 3
                         ' Each group has ten buttons, named with a letter from a to j and the
                         ' group number; they are read by reflection because they are non-public
                         ' properties of frmExp.
                         Dim acmd() As Button = "abcdefghij".Select(Function(c) CType(GetType(frmExp).GetProperty("_cmdResponse_8" & c & lGroup, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm), Button)).ToArray()
                         ' A group whose first button is disabled is not tested, so it takes no
                         ' answer and does not use up lRight.
                         If Not acmd(0).Enabled Then Continue For
                         ' The target's characters from the second on belong to groups 0 to 3; a
                         ' right answer clicks the button tagged with that character, and a wrong
                         ' one clicks the first button with another tag.
                         acmd.First(Function(cmd) (cmd.Tag = Mid(szTarget, lGroup + 2, 1)) = (lRight > 0)).PerformClick()
                         ' Counting down makes the first lRight enabled groups right and the rest
                         ' wrong.
                         lRight -= 1
                     Next
                     End Sub)
    End Function

    <Test()> Public Sub StartExperimentRunsEachTypeUntilItsItemsFinish()
        For lType As Integer = 0 To 3
            NewList(lType)
            ' f(i) = 0.3 / 1.14^i: the track ends at the second turnaround (f(2) = 0.23)
            INISettings.gconstExp(1).varValue = "0.3"
            Assert.AreEqual("", Run("404"), "type " & lType)
            ' Types 0 and 1 play three trials for each of two items, and types 2 and 3 play one
            ' trial each, so there are 6 or 2 finished plays.
            Assert.AreEqual({6, 6, 2, 2}(lType), Split(OutputServerLog(), "-> /Play/Finished").Length - 1)
            For lRow As Integer = 0 To 1
                Assert.AreEqual(clsItemList.Status.FinishedOK, ItemList.ItemStatus(lRow), "type " & lType)
                Dim szTarget As String = ItemList.Item(lRow, "TARGET")
                If lType < 2 Then
                    ' The turnarounds at trials 2 and 3 have the levels 14.25 and 14.91, and their
                    ' mean, (14.25 + 14.91) / 2 = 14.58, is the SRT.
                    Assert.AreEqual("4 0 4|2|15 14.25 14.91|14.58", ItemList.Item(lRow, "CORRECT") & "|" & ItemList.Item(lRow, "TURNAROUNDS (i)") & "|" & ItemList.Item(lRow, "T AMPS") & "|" & ItemList.Item(lRow, "SRT"))
                    Assert.AreEqual({"14 14.75 14.09", ""}(lRow), ItemList.Item(lRow, "M1 AMPS"))
                    szTarget = Split(szTarget, " ")(0)
                Else
                    Assert.AreEqual("4", ItemList.Item(lRow, "CORRECT"))
                End If
                ' Types 0 and 1 write RESPONSES and types 2 and 3 write RESPONSE; the first answer
                ' matches the target's four word characters because all four groups were answered
                ' right.
                Assert.AreEqual(Mid(szTarget, 2, 4), Split(ItemList.Item(lRow, {"RESPONSES", "RESPONSE"}(lType \ 2)), " ")(0))
            Next
        Next
    End Sub

    <Test()> Public Sub StartExperimentPlaysElectricStimuliMadeByMatlab()
        NewList(0, , STIM.GENMODE.genElectricalRIB)
        INISettings.gconstExp(1).varValue = "0.3"
        Events.OnConnect()
        Assert.AreEqual("", Run("404"))
        Assert.AreEqual({clsItemList.Status.FinishedOK, clsItemList.Status.FinishedOK}, {ItemList.ItemStatus(0), ItemList.ItemStatus(1)})
        ' Waits for item 2's right-ear stimulus file to be loaded, and shows the log if it fails.
        Assert.IsTrue(WaitForLog("/Play/Load/1 " & IO.Path.Combine(STIM.WorkDir, "item2_R.stm")), OutputServerLog())
        StringAssert.StartsWith("ExpSuite electric stimulus", IO.File.ReadAllText(IO.Path.Combine(STIM.WorkDir, "item2_R.stm")))
        Assert.AreEqual(6, Split(OutputServerLog(), "-> /Play/Finished").Length - 1)
    End Sub

    <Test()> Public Sub OnlyTheRightWordsOfTheTestedGroupsCount()
        NewList(2, "3 5")
        Assert.AreEqual("", Run("1"))
        Dim szTarget As String = ItemList.Item(0, "TARGET")
        ' Only words 3 and 5 are tested: the first enabled group is answered right and the second
        ' wrong, while untested groups show x.
        StringAssert.IsMatch("^x" & Mid(szTarget, 3, 1) & "x[^" & Mid(szTarget, 5, 1) & "]$", ItemList.Item(0, "RESPONSE"))
        Assert.AreEqual("1", ItemList.Item(0, "CORRECT"))
    End Sub
End Class
