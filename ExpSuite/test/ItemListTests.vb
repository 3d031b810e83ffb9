Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

''' <summary>
''' Tests a two-column item list: Response holds integers, Description holds text, and NewList sets
''' the number of rows. The tests cover how a cell is found by its column name, appending to a cell,
''' stepping to the next item by its status, a CSV round trip and resizing. Every test builds its
''' own list, so no state carries from one test to the next.
''' </summary>
<TestFixture()> Public Class ItemListTests
    Private Function NewList(ByVal lRows As Integer) As clsItemList
        Dim il As New clsItemList
        il.AddCol("Response", clsItemList.ItemListFlags.ifInteger)
        il.AddCol("Description", clsItemList.ItemListFlags.ifString)
        il.ItemCount = lRows
        Return il
    End Function

    <Test()> Public Sub ColumnNamesMatchCaseInsensitivelyAndUnknownOnesAreIgnored()
        ' A column name matches in any case. A write to a column that does not exist is dropped
        ' without an error, and reading that column gives an empty string.
        Dim il As clsItemList = NewList(1)
        il.Item(0, "RESPONSE") = "1"
        il.Item(0, "M2 OFFSET") = "5"
        Assert.AreEqual("1", il.Item(0, "response"))
        Assert.AreEqual("", il.Item(0, "M2 OFFSET"))
    End Sub

    <Test()> Public Sub AppendToItemSeparatesOnlyNonEmptyCells()
        Dim il As clsItemList = NewList(1)
        ' The first append goes to an empty cell, so no separator is added and the cell becomes
        ' "3". The second append adds " " and then "4", giving "3 4".
        il.AppendToItem(0, "Response", , " ", "3")
        il.AppendToItem(0, "RESPONSE", False, " ", "4")
        Assert.AreEqual("3 4", il.Item(0, "Response"))
    End Sub

    <Test()> Public Sub NextItemStaysOnUnfinishedSkipsFinishedAndEndsAtTheLast()
        Dim il As clsItemList = NewList(4)
        ' Item 0 is still Fresh, so NextItem stays on it and returns False.
        Assert.IsFalse(il.NextItem(1, -1))
        Assert.AreEqual(0, il.ItemIndex)
        il.ItemStatus(0) = clsItemList.Status.FinishedOK
        il.ItemStatus(1) = clsItemList.Status.FinishedError
        ' Items 0 and 1 are finished, one OK and one with an error, so NextItem moves past both to
        ' item 2.
        Assert.IsFalse(il.NextItem(-1))
        Assert.AreEqual(2, il.ItemIndex)
        il.ItemStatus(2) = clsItemList.Status.FinishedOK
        il.ItemStatus(3) = clsItemList.Status.FinishedOK
        ' When no unfinished item is left, NextItem returns True and ItemIndex stays at 2.
        Assert.IsTrue(il.NextItem())
        Assert.AreEqual(2, il.ItemIndex)
    End Sub

    <Test()> Public Sub CsvRoundTripKeepsEveryCell()
        Dim il As clsItemList = NewList(2)
        ' The cell values hold a comma, doubled quotes, a line break and a trailing blank, so
        ' SaveCSV has to quote and escape them for every cell to read back unchanged.
        il.Item(0, "Description") = "a, ""b"""
        il.Item(1, "Description") = "two" & vbCrLf & "lines "
        il.Item(1, "Response") = "1"
        Dim szFile As String = IO.Path.GetTempFileName()
        Assert.AreEqual("", il.SaveCSV(szFile))
        Dim il2 As clsItemList = NewList(0)
        ' An empty return means success. LoadCSV also sets the row count from the file: 2 here,
        ' although the list starts with 0 rows.
        Assert.AreEqual("", il2.LoadCSV(szFile))
        Assert.AreEqual(2, il2.ItemCount)
        Assert.AreEqual("a, ""b""", il2.Item(0, "Description"))
        Assert.AreEqual("two" & vbCrLf & "lines ", il2.Item(1, "Description"))
        Assert.AreEqual("1", il2.Item(1, "Response"))
        Dim il3 As New clsItemList
        il3.AddCol("Other", clsItemList.ItemListFlags.ifString)
        ' A list that has only a column named Other cannot take the file's columns, so loading
        ' fails with text about unknown columns.
        StringAssert.Contains("unknown columns", il3.LoadCSV(szFile))
    End Sub

    <Test()> Public Sub ItemCountMakesFreshRowsAndClearKeepsTheColumns()
        Dim il As clsItemList = NewList(2)
        il.Item(1, "Response") = "1"
        il.ItemStatus(1) = clsItemList.Status.FinishedOK
        ' Growing the list keeps row 1's value. The added row 2 starts as Fresh.
        il.ItemCount = 3
        Assert.AreEqual("1", il.Item(1, "Response"))
        Assert.AreEqual(clsItemList.Status.Fresh, il.ItemStatus(2))
        ' Clear removes every row but keeps both column definitions.
        il.Clear()
        Assert.AreEqual(0, il.ItemCount)
        Assert.AreEqual(2, il.ColCount)
    End Sub
End Class
