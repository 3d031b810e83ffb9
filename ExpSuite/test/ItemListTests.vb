Option Strict Off
Option Explicit On

Imports NUnit.Framework
Imports ExpSuite

<TestFixture()> Public Class ItemListTests
    <Test()> Public Sub ColumnNamesMatchCaseInsensitively()
        Dim il As New clsItemList
        il.AddCol("Response", clsItemList.ItemListFlags.ifInteger)
        il.ItemCount = 1
        il.Item(0, "RESPONSE") = "1"
        Assert.AreEqual("1", il.Item(0, "response"))
        Dim texts = CloseMsgBoxes(Sub() MsgBox("hello"))
        Assert.AreEqual(1, texts.Count)
    End Sub
End Class
