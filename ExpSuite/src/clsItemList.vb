Option Strict Off
Option Explicit On

''' <summary>
''' The item list: one row per item (trial set) of the experiment, columns defined by Events.OnLoad.
''' Column names match case-insensitively; cells hold text (numbers written with TStr, read with Val).
''' </summary>
Public Class clsItemList

    ''' <summary>Kind of a column.</summary>
    <Flags()> Public Enum ItemListFlags
        ifNone = 0
        ifNumeric = 1
        ifDouble = 2
        ifAmp = 4
        ifAngle = 8
        ifInteger = 16
        ifString = 32
        ifFileName = 64
        ifDirectory = 128
        ifAddable = 256
        ifMinLimit = 512
        ifMaxLimit = 1024
        ifHidden = 2048
        ifVectorized = 4096
        ifIndex = 8192
        ifDefaultChecked = 16384
        ifRecording = 32768
    End Enum

    ''' <summary>Processing status of an item.</summary>
    Public Enum Status
        Fresh = 0
        Processing = 1
        FinishedOK = 2
        FinishedError = 3
    End Enum

    ''' <summary>Definition of one column.</summary>
    Public Structure ItemColumn
        Public szName As String
        Public lFlags As ItemListFlags
        Public szUnit As String
        Public dMin As Double
        Public dMax As Double
    End Structure

    Private mCols As New List(Of ItemColumn)
    Private mRows As New List(Of List(Of String))
    Private mStatus As New List(Of Status)
    Private mMessage As New List(Of String)
    Private mlIndex As Integer
    Private mlSelFirst As Integer
    Private mlSelLast As Integer

    ''' <summary>Raised when columns or rows were added or removed.</summary>
    Public Event ListChanged()
    ''' <summary>Raised when a cell or the status of row lRow changed.</summary>
    Public Event ItemChanged(ByVal lRow As Integer)
    ''' <summary>Raised when the current item changed.</summary>
    Public Event IndexChanged()

    ''' <summary>Removes all columns and rows. This must be the first call when defining columns.</summary>
    Public Sub Reset()
        mCols.Clear()
        ClearRows()
        RaiseEvent ListChanged()
    End Sub

    ''' <summary>Removes all rows; the columns stay.</summary>
    Public Sub Clear()
        ClearRows()
        RaiseEvent ListChanged()
    End Sub

    Private Sub ClearRows()
        mRows.Clear()
        mStatus.Clear()
        mMessage.Clear()
        mlIndex = 0
        mlSelFirst = 0
        mlSelLast = 0
    End Sub

    ''' <summary>Adds a column with its flags, unit (or file filter) and limits.</summary>
    Public Sub AddCol(ByVal szName As String, ByVal lFlags As ItemListFlags, Optional ByVal szUnit As String = "", Optional ByVal dMin As Double = 0, Optional ByVal dMax As Double = 0)
        Dim col As ItemColumn
        col.szName = szName
        col.lFlags = lFlags
        col.szUnit = szUnit
        col.dMin = dMin
        col.dMax = dMax
        mCols.Add(col)
        For Each row As List(Of String) In mRows
            row.Add("")
        Next
        RaiseEvent ListChanged()
    End Sub

    ''' <summary>Number of columns.</summary>
    Public ReadOnly Property ColCount() As Integer
        Get
            Return mCols.Count
        End Get
    End Property

    ''' <summary>Definition of column lCol.</summary>
    Public ReadOnly Property Column(ByVal lCol As Integer) As ItemColumn
        Get
            Return mCols(lCol)
        End Get
    End Property

    ''' <summary>Index of the column named szCol (case-insensitive), -1 when there is none.</summary>
    Public Function ColIndex(ByVal szCol As String) As Integer
        For lX As Integer = 0 To mCols.Count - 1
            If String.Compare(mCols(lX).szName, Trim(szCol), StringComparison.OrdinalIgnoreCase) = 0 Then Return lX
        Next
        Return -1
    End Function

    ''' <summary>Number of items. Setting it keeps existing rows and adds Fresh ones.</summary>
    Public Property ItemCount() As Integer
        Get
            Return mRows.Count
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then value = 0
            Do While mRows.Count > value
                mRows.RemoveAt(mRows.Count - 1)
                mStatus.RemoveAt(mStatus.Count - 1)
                mMessage.RemoveAt(mMessage.Count - 1)
            Loop
            Do While mRows.Count < value
                Dim row As New List(Of String)
                For lX As Integer = 1 To mCols.Count
                    row.Add("")
                Next
                mRows.Add(row)
                mStatus.Add(Status.Fresh)
                mMessage.Add("")
            Loop
            If mlIndex >= value Then mlIndex = Math.Max(0, value - 1)
            RaiseEvent ListChanged()
        End Set
    End Property

    ''' <summary>Cell of row lRow and column szCol; "" for unknown columns. Writing an unknown column is ignored.</summary>
    Public Property Item(ByVal lRow As Integer, ByVal szCol As String) As String
        Get
            Dim lCol As Integer = ColIndex(szCol)
            If lCol < 0 Or lRow < 0 Or lRow >= mRows.Count Then Return ""
            Return mRows(lRow)(lCol)
        End Get
        Set(ByVal value As String)
            Dim lCol As Integer = ColIndex(szCol)
            If lCol < 0 Or lRow < 0 Or lRow >= mRows.Count Then Return
            If value Is Nothing Then value = ""
            mRows(lRow)(lCol) = value
            RaiseEvent ItemChanged(lRow)
        End Set
    End Property

    ''' <summary>Cell by column index.</summary>
    Public Property ItemByIndex(ByVal lRow As Integer, ByVal lCol As Integer) As String
        Get
            Return mRows(lRow)(lCol)
        End Get
        Set(ByVal value As String)
            mRows(lRow)(lCol) = IIf(value Is Nothing, "", value)
            RaiseEvent ItemChanged(lRow)
        End Set
    End Property

    ''' <summary>
    ''' Appends szValue to the cell, separated by szSeparator; an empty cell gets no leading separator.
    ''' blnNoEmpty: when True, an empty szValue is not appended.
    ''' </summary>
    Public Sub AppendToItem(ByVal lRow As Integer, ByVal szCol As String, Optional ByVal blnNoEmpty As Boolean = False, Optional ByVal szSeparator As String = " ", Optional ByVal szValue As String = "")
        If blnNoEmpty And Len(szValue) = 0 Then Return
        Dim szOld As String = Item(lRow, szCol)
        If Len(szOld) = 0 Then
            Item(lRow, szCol) = szValue
        Else
            Item(lRow, szCol) = szOld & szSeparator & szValue
        End If
    End Sub

    ''' <summary>
    ''' The last space-separated entry of the cell of row lRow and column szCol; when that cell is empty, the
    ''' last entry of column szStartCol (e.g. the start value of a track); "" when both are empty.
    ''' </summary>
    Public Function LastEntry(ByVal lRow As Integer, ByVal szCol As String, Optional ByVal szStartCol As String = "") As String
        Dim szCell As String = Trim(Item(lRow, szCol))
        If Len(szCell) = 0 And Len(szStartCol) <> 0 Then szCell = Trim(Item(lRow, szStartCol))
        Dim asz() As String = Split(szCell, " ")
        Return asz(UBound(asz))
    End Function

    ''' <summary>Status of row lRow; szMessage is the message kept with it (e.g. the error text).</summary>
    Public Property ItemStatus(ByVal lRow As Integer, Optional ByVal szMessage As String = "") As Status
        Get
            If lRow < 0 Or lRow >= mStatus.Count Then Return Status.Fresh
            Return mStatus(lRow)
        End Get
        Set(ByVal value As Status)
            If lRow < 0 Or lRow >= mStatus.Count Then Return
            mStatus(lRow) = value
            mMessage(lRow) = szMessage
            RaiseEvent ItemChanged(lRow)
        End Set
    End Property

    ''' <summary>Message kept with the status of row lRow.</summary>
    Public ReadOnly Property ItemMessage(ByVal lRow As Integer) As String
        Get
            Return mMessage(lRow)
        End Get
    End Property

    ''' <summary>The current item (0-based); setting it selects the row in the main window.</summary>
    Public Property ItemIndex() As Integer
        Get
            Return mlIndex
        End Get
        Set(ByVal value As Integer)
            mlIndex = value
            RaiseEvent IndexChanged()
        End Set
    End Property

    ''' <summary>First row of the selection in the main window.</summary>
    Public Property SelectedItemFirst() As Integer
        Get
            Return mlSelFirst
        End Get
        Set(ByVal value As Integer)
            mlSelFirst = value
        End Set
    End Property

    ''' <summary>Last row of the selection in the main window.</summary>
    Public Property SelectedItemLast() As Integer
        Get
            Return mlSelLast
        End Get
        Set(ByVal value As Integer)
            mlSelLast = value
        End Set
    End Property

    ''' <summary>
    ''' Moves to the next item to be run: stays on the current item while it is not finished, else moves
    ''' forward by lStep (values below 1 count as 1) to the first unfinished item up to lLastItem
    ''' (-1: the end of the list). Returns True when no unfinished item is left.
    ''' </summary>
    Public Function NextItem(Optional ByVal lStep As Integer = 1, Optional ByVal lLastItem As Integer = -1) As Boolean
        If lStep < 1 Then lStep = 1
        If lLastItem < 0 Or lLastItem >= mRows.Count Then lLastItem = mRows.Count - 1
        Dim lX As Integer = mlIndex
        If lX >= 0 And lX <= lLastItem AndAlso Not IsFinished(lX) Then Return False
        lX += lStep
        Do While lX <= lLastItem
            If Not IsFinished(lX) Then
                ItemIndex = lX
                Return False
            End If
            lX += 1
        Loop
        Return True
    End Function

    Private Function IsFinished(ByVal lRow As Integer) As Boolean
        Return mStatus(lRow) = Status.FinishedOK Or mStatus(lRow) = Status.FinishedError
    End Function

    ''' <summary>Lets the main window size its grid columns to their contents.</summary>
    Public Event OptimalColWidthRequested()
    ''' <summary>Sizes the grid columns to their contents.</summary>
    Public Sub SetOptimalColWidth()
        RaiseEvent OptimalColWidthRequested()
    End Sub

    ''' <summary>Saves the list as CSV (header row of column names, RFC 4180 quoting). Returns "" or an error text.</summary>
    Public Function SaveCSV(ByVal szFile As String) As String
        Try
            Dim sb As New System.Text.StringBuilder
            sb.Append(String.Join(",", mCols.Select(Function(c) CSVQuote(c.szName)))).Append(vbCrLf)
            For Each row As List(Of String) In mRows
                sb.Append(String.Join(",", row.Select(Function(s) CSVQuote(s)))).Append(vbCrLf)
            Next
            IO.File.WriteAllText(szFile, sb.ToString, New System.Text.UTF8Encoding(False))
        Catch ex As Exception
            Return "Save item list: " & ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Loads a CSV file: cells go to the columns of the same name; unknown columns are reported.
    ''' All loaded items are Fresh. Returns "" or an error text.
    ''' </summary>
    Public Function LoadCSV(ByVal szFile As String) As String
        Dim rows As List(Of List(Of String))
        Try
            rows = ParseCSV(IO.File.ReadAllText(szFile))
        Catch ex As Exception
            Return "Load item list: " & ex.Message
        End Try
        If rows.Count = 0 Then Return "Load item list: the file is empty."
        Dim lMap(rows(0).Count - 1) As Integer
        Dim szUnknown As String = ""
        For lX As Integer = 0 To rows(0).Count - 1
            lMap(lX) = ColIndex(rows(0)(lX))
            If lMap(lX) < 0 And Len(rows(0)(lX)) > 0 Then szUnknown &= " " & rows(0)(lX)
        Next
        If Len(szUnknown) > 0 Then Return "Load item list: unknown columns:" & szUnknown
        ClearRows()
        ItemCount = rows.Count - 1
        For lRow As Integer = 1 To rows.Count - 1
            For lX As Integer = 0 To Math.Min(rows(lRow).Count, lMap.Length) - 1
                If lMap(lX) >= 0 Then mRows(lRow - 1)(lMap(lX)) = rows(lRow)(lX)
            Next
        Next
        RaiseEvent ListChanged()
        Return ""
    End Function

    Private Shared Function CSVQuote(ByVal szText As String) As String
        If szText Is Nothing Then Return ""
        If szText.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 OrElse szText <> szText.Trim Then
            Return """" & szText.Replace("""", """""") & """"
        End If
        Return szText
    End Function

    Private Shared Function ParseCSV(ByVal szText As String) As List(Of List(Of String))
        Dim rows As New List(Of List(Of String))
        Dim row As New List(Of String)
        Dim cell As New System.Text.StringBuilder
        Dim blnQuoted As Boolean = False
        Dim lX As Integer = 0
        Do While lX < szText.Length
            Dim c As Char = szText(lX)
            If blnQuoted Then
                If c = """"c Then
                    If lX + 1 < szText.Length AndAlso szText(lX + 1) = """"c Then
                        cell.Append(""""c)
                        lX += 1
                    Else
                        blnQuoted = False
                    End If
                Else
                    cell.Append(c)
                End If
            ElseIf c = """"c Then
                blnQuoted = True
            ElseIf c = ","c Then
                row.Add(cell.ToString) : cell.Clear()
            ElseIf c = ControlChars.Cr Or c = ControlChars.Lf Then
                If c = ControlChars.Cr AndAlso lX + 1 < szText.Length AndAlso szText(lX + 1) = ControlChars.Lf Then lX += 1
                row.Add(cell.ToString) : cell.Clear()
                rows.Add(row) : row = New List(Of String)
            Else
                cell.Append(c)
            End If
            lX += 1
        Loop
        If cell.Length > 0 Or row.Count > 0 Then
            row.Add(cell.ToString)
            rows.Add(row)
        End If
        Return rows
    End Function
End Class
