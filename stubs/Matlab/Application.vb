Option Strict Off
Option Explicit On

Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

''' <summary>
''' A plain stand-in for MATLAB's automation server, for machines without MATLAB; it is not MATLAB.
''' It has MATLAB's ProgId "Matlab.Application" and only the members the framework calls: Execute and
''' GetVariable. It keeps a workspace of variables and understands assignments of numbers, matrix literals
''' ([1 2;3 4], [] is empty), text ('it''s') and copies (a = b;), "clear", and "addpath"/"cd", which it
''' only records. It has no MATLAB functions: a call of one ([a,b] = fn(x,'y');) checks the arguments,
''' leaves the call's outputs empty ([]) and says so in its text. Errors come back as text starting with
''' "Error", and MATLAB stops at the first one. Numbers are Double(,) (rows, columns), text is String.
''' </summary>
<ComVisible(True), ProgId("Matlab.Application")>
Public Class Application
    Private ReadOnly mWorkspace As New Dictionary(Of String, Object)
    Private ReadOnly mPath As New List(Of String)
    Private mszFolder As String = ""

    ''' <summary>Runs the statements of szCommand (separated by ";", "," or new lines); returns the text output.</summary>
    Public Function Execute(ByVal szCommand As String) As String
        Dim szOut As New List(Of String)
        For Each szStatement As String In SplitTop(szCommand, ";," & vbCr & vbLf)
            If Len(Trim(szStatement)) = 0 Then Continue For
            Dim szRes As String = Statement(Trim(szStatement))
            If Len(szRes) <> 0 Then szOut.Add(szRes)
            If szRes.StartsWith("Error") Then Exit For
        Next
        Return String.Join(vbLf, szOut)
    End Function

    ''' <summary>Value of variable szName: a Double when it is 1x1, else its Double(,) or String.</summary>
    Public Function GetVariable(ByVal szName As String, ByVal szWorkspace As String) As Object
        Dim varValue As Object = Nothing
        If Not mWorkspace.TryGetValue(szName, varValue) Then Throw New COMException("Undefined variable '" & szName & "'.")
        If TypeOf varValue Is Double(,) AndAlso DirectCast(varValue, Double(,)).Length = 1 Then Return DirectCast(varValue, Double(,))(0, 0)
        Return varValue
    End Function

    ''' <summary>Runs one statement: an assignment, a function call or a command.</summary>
    Private Function Statement(ByVal szStatement As String) As String
        Dim aszOut() As String = {}
        Dim szRight As String = szStatement
        Dim lEq As Integer = SplitTop(szStatement, "=")(0).Length
        If lEq < szStatement.Length Then
            Dim szLeft As String = Trim(szStatement.Substring(0, lEq))
            szRight = Trim(szStatement.Substring(lEq + 1))
            If szLeft.StartsWith("[") And szLeft.EndsWith("]") Then szLeft = Mid(szLeft, 2, Len(szLeft) - 2)
            aszOut = Regex.Split(Trim(szLeft), "[\s,]+")
            For Each szName As String In aszOut
                If Not IsName(szName) Then Return "Error: invalid name of an output: '" & szName & "'."
            Next
        End If
        Dim m As Match = Regex.Match(szRight, "^([A-Za-z]\w*)\s*\((.*)\)$", RegexOptions.Singleline)
        If m.Success AndAlso Not mWorkspace.ContainsKey(m.Groups(1).Value) Then
            Dim varArgs As New List(Of Object)
            If Len(Trim(m.Groups(2).Value)) <> 0 Then
                For Each szArg As String In SplitTop(m.Groups(2).Value, ",")
                    Dim szErr As String = ""
                    varArgs.Add(Value(Trim(szArg), szErr))
                    If Len(szErr) <> 0 Then Return szErr
                Next
            End If
            Return CallFunction(m.Groups(1).Value, varArgs, aszOut)
        End If
        m = Regex.Match(szRight, "^([A-Za-z]\w*)(\s+(.*))?$", RegexOptions.Singleline)
        If aszOut.Length = 0 AndAlso m.Success AndAlso Not mWorkspace.ContainsKey(m.Groups(1).Value) Then
            ' Command syntax: "clear all", "cd folder"; the words are text arguments.
            Dim varArgs As New List(Of Object)
            If Len(Trim(m.Groups(3).Value)) <> 0 Then varArgs.AddRange(Regex.Split(Trim(m.Groups(3).Value), "\s+"))
            Return CallFunction(m.Groups(1).Value, varArgs, aszOut)
        End If
        Dim szError As String = ""
        Dim varValue As Object = Value(szRight, szError)
        If Len(szError) <> 0 Then Return szError
        If aszOut.Length > 1 Then Return "Error: too many output arguments."
        If aszOut.Length = 1 Then mWorkspace(aszOut(0)) = varValue
        Return ""
    End Function

    ''' <summary>The commands it knows (clear, addpath, cd); any other function leaves its outputs empty.</summary>
    Private Function CallFunction(ByVal szFunction As String, ByVal varArgs As List(Of Object), ByVal aszOut() As String) As String
        Select Case szFunction
            Case "clear", "addpath", "cd"
                If aszOut.Length <> 0 Then Return "Error: too many output arguments of " & szFunction & "."
                For Each varArg As Object In varArgs
                    If Not TypeOf varArg Is String Then Return "Error: " & szFunction & " takes text arguments."
                Next
        End Select
        Select Case szFunction
            Case "clear"
                If varArgs.Count = 0 OrElse varArgs.Contains("all") Then mWorkspace.Clear()
                For Each szName As String In varArgs
                    mWorkspace.Remove(szName)
                Next
            Case "addpath"
                For lX As Integer = varArgs.Count - 1 To 0 Step -1
                    mPath.Remove(CStr(varArgs(lX)))
                    mPath.Insert(0, CStr(varArgs(lX)))
                Next
            Case "cd"
                If varArgs.Count <> 0 Then mszFolder = CStr(varArgs(0))
            Case Else
                For Each szName As String In aszOut
                    mWorkspace(szName) = New Double(-1, -1) {}
                Next
                Return szFunction & " is not available in this MATLAB stand-in: " & If(aszOut.Length = 0, "nothing was done.", Join(aszOut, ", ") & " = [].")
        End Select
        Return ""
    End Function

    ''' <summary>Value of an expression: a number, a matrix literal, a text in quotes or a variable's name.</summary>
    Private Function Value(ByVal szExpr As String, ByRef szError As String) As Object
        Dim dValue As Double
        If szExpr.Length >= 2 AndAlso szExpr.StartsWith("'") AndAlso szExpr.EndsWith("'") Then
            Dim szText As String = Mid(szExpr, 2, Len(szExpr) - 2)
            If InStr(Replace(szText, "''", ""), "'") = 0 Then Return Replace(szText, "''", "'")
        ElseIf szExpr.StartsWith("[") AndAlso szExpr.EndsWith("]") Then
            Return Matrix(Mid(szExpr, 2, Len(szExpr) - 2), szError)
        ElseIf Number(szExpr, dValue) Then
            Return New Double(,) {{dValue}}
        ElseIf IsName(szExpr) Then
            If mWorkspace.ContainsKey(szExpr) Then Return DirectCast(mWorkspace(szExpr), ICloneable).Clone()
            szError = "Error: Unrecognized function or variable '" & szExpr & "'."
            Return Nothing
        End If
        szError = "Error: this MATLAB stand-in cannot evaluate " & szExpr
        Return Nothing
    End Function

    ''' <summary>A matrix from the inside of [...]: rows separated by ";" or new lines, values by blanks or ",".</summary>
    Private Function Matrix(ByVal szInner As String, ByRef szError As String) As Double(,)
        Dim lstRows As New List(Of String())
        For Each szRow As String In Regex.Split(szInner, "[;\r\n]")
            If Len(Trim(szRow)) <> 0 Then lstRows.Add(Regex.Split(Trim(szRow), "[\s,]+"))
        Next
        Dim lCols As Integer = If(lstRows.Count = 0, 0, lstRows(0).Length)
        Dim adM(lstRows.Count - 1, lCols - 1) As Double
        For lR As Integer = 0 To lstRows.Count - 1
            If lstRows(lR).Length <> lCols Then
                szError = "Error: Dimensions of arrays being concatenated are not consistent."
                Return Nothing
            End If
            For lC As Integer = 0 To lCols - 1
                If Not Number(lstRows(lR)(lC), adM(lR, lC)) Then
                    szError = "Error: this MATLAB stand-in takes only numbers in a matrix: " & lstRows(lR)(lC)
                    Return Nothing
                End If
            Next
        Next
        Return adM
    End Function

    Private Shared Function Number(ByVal szText As String, ByRef dValue As Double) As Boolean
        Select Case LCase(szText)
            Case "inf", "+inf" : dValue = Double.PositiveInfinity : Return True
            Case "-inf" : dValue = Double.NegativeInfinity : Return True
            Case "nan" : dValue = Double.NaN : Return True
        End Select
        Return Double.TryParse(szText, NumberStyles.Float, CultureInfo.InvariantCulture, dValue)
    End Function

    Private Shared Function IsName(ByVal szText As String) As Boolean
        Return Regex.IsMatch(szText, "^[A-Za-z]\w*$")
    End Function

    ''' <summary>Splits szText at the characters of szSeparators that stand outside quotes and brackets.</summary>
    Private Shared Function SplitTop(ByVal szText As String, ByVal szSeparators As String) As List(Of String)
        Dim lstParts As New List(Of String)
        Dim lDepth As Integer = 0
        Dim blnQuote As Boolean = False
        Dim lStart As Integer = 0
        For lX As Integer = 0 To szText.Length - 1
            Dim ch As Char = szText(lX)
            If ch = "'"c Then
                blnQuote = Not blnQuote
            ElseIf Not blnQuote Then
                If "([{".Contains(ch) Then lDepth += 1
                If ")]}".Contains(ch) Then lDepth -= 1
                If lDepth = 0 AndAlso szSeparators.Contains(ch) Then
                    lstParts.Add(szText.Substring(lStart, lX - lStart))
                    lStart = lX + 1
                End If
            End If
        Next
        lstParts.Add(szText.Substring(lStart))
        Return lstParts
    End Function
End Class
