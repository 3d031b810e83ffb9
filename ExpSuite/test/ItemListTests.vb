Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class ItemListTests
    Private Function NewList(ByVal lRows As Integer, ByVal ParamArray aszCols() As String) As clsItemList
        Dim il As New clsItemList
        For Each szCol As String In aszCols
            il.AddCol(szCol, clsItemList.ItemListFlags.ifString)
        Next
        il.ItemCount = lRows
        Return il
    End Function

    <Test()> Public Sub NamesMatchCaseInsensitivelyAndUndeclaredColumnsAreAddedOnWrite()
        Dim il As clsItemList = NewList(2, "Response")
        il.Item(0, "RESPONSE") = "1"
        Assert.AreEqual("1", il.Item(0, "response"))
        il.Item(1, "T_ITD") = ""
        Assert.AreEqual(-1, il.ColIndex("t_itd"), "an empty write adds no column")
        il.Item(1, "T_ITD") = "400"
        Assert.AreEqual("400", il.Item(1, "t_itd"))
        Assert.AreEqual("", il.Item(0, "T_ITD"))
        Assert.AreEqual(2, il.ColCount)
    End Sub

    <Test()> Public Sub AppendToItemSeparatesOnlyNonEmptyCells()
        Dim il As clsItemList = NewList(1, "ReversalVec")
        il.AppendToItem(0, "ReversalVec", , " ", "0.5")
        il.AppendToItem(0, "reversalvec", , " ", "0.25")
        il.AppendToItem(0, "ReversalVec", True, " ", "")
        Assert.AreEqual("0.5 0.25", il.Item(0, "ReversalVec"))
    End Sub

    <Test()> Public Sub ItemCountAddsFreshRowsAndClearKeepsColumns()
        Dim il As clsItemList = NewList(2, "A", "B")
        il.ItemStatus(1, "failed") = clsItemList.Status.FinishedError
        il.ItemCount = il.ItemCount + 3
        Assert.AreEqual(5, il.ItemCount)
        Assert.AreEqual(clsItemList.Status.FinishedError, il.ItemStatus(1))
        Assert.AreEqual("failed", il.ItemMessage(1))
        Assert.AreEqual(clsItemList.Status.Fresh, il.ItemStatus(4))
        il.Clear()
        Assert.AreEqual(0, il.ItemCount)
        Assert.AreEqual(2, il.ColCount)
    End Sub

    <Test()> Public Sub NextItemStaysOnUnfinishedSkipsFinishedAndEnds()
        Dim il As clsItemList = NewList(4, "A")
        il.ItemStatus(0) = clsItemList.Status.Processing
        Assert.IsFalse(il.NextItem(1, -1))
        Assert.AreEqual(0, il.ItemIndex, "an unfinished item stays current")
        il.ItemStatus(0) = clsItemList.Status.FinishedOK
        il.ItemStatus(1) = clsItemList.Status.FinishedError
        Assert.IsFalse(il.NextItem(-1))
        Assert.AreEqual(2, il.ItemIndex, "finished items are skipped")
        il.ItemStatus(2) = clsItemList.Status.FinishedOK
        Assert.IsTrue(il.NextItem(1, 2), "none left up to the last item given")
        Assert.IsFalse(il.NextItem())
        Assert.AreEqual(3, il.ItemIndex)
        il.ItemStatus(3) = clsItemList.Status.FinishedOK
        Assert.IsTrue(il.NextItem())
    End Sub

    <Test()> Public Sub CsvRoundTripKeepsEveryCell()
        Dim il As clsItemList = NewList(2, "Index", "Description")
        Dim aszCells() As String = {"a,b", "say ""hi""", "line1" & vbCrLf & "line2", " padded "}
        il.Item(0, "Index") = aszCells(0) : il.Item(0, "Description") = aszCells(1)
        il.Item(1, "Index") = aszCells(2) : il.Item(1, "Description") = aszCells(3)
        il.Item(1, "Extra") = "x"
        il.ItemStatus(0) = clsItemList.Status.FinishedOK
        Dim szFile As String = IO.Path.GetTempFileName()
        Assert.AreEqual("", il.SaveCSV(szFile))

        Dim il2 As clsItemList = NewList(0, "description", "INDEX")
        Assert.AreEqual("", il2.LoadCSV(szFile))
        IO.File.Delete(szFile)
        Assert.AreEqual(2, il2.ItemCount)
        Assert.AreEqual(aszCells, {il2.Item(0, "Index"), il2.Item(0, "Description"), il2.Item(1, "Index"), il2.Item(1, "Description")})
        Assert.AreEqual("x", il2.Item(1, "Extra"), "a column the list lacks is added")
        Assert.AreEqual(clsItemList.Status.Fresh, il2.ItemStatus(0))
        StringAssert.StartsWith("Load item list:", il2.LoadCSV(szFile))
        Assert.AreEqual(2, il2.ItemCount, "a failed load keeps the list")
    End Sub
End Class
