Option Strict Off
Option Explicit On

''' <summary>
''' A plot window for the result lists: lines and marked points of x/y series.
''' </summary>
Public Class frmPlot
    Inherits Form

    ''' <summary>One series of the plot.</summary>
    Public Class PlotSeries
        Public szName As String
        Public adX() As Double
        Public adY() As Double
        ''' <summary>True: markers only, no line.</summary>
        Public blnMarkersOnly As Boolean
    End Class

    ''' <summary>The series shown.</summary>
    Public ReadOnly Series As New List(Of PlotSeries)
    Public szXLabel As String = ""
    Public szYLabel As String = ""

    ''' <summary>Adds a series.</summary>
    Public Sub AddSeries(ByVal szName As String, ByVal adX() As Double, ByVal adY() As Double, Optional ByVal blnMarkersOnly As Boolean = False)
        Series.Add(New PlotSeries With {.szName = szName, .adX = adX, .adY = adY, .blnMarkersOnly = blnMarkersOnly})
    End Sub

    ''' <summary>Shows a new plot window with szTitle and axis labels; add the series to the returned form before or after.</summary>
    Public Shared Function NewPlot(ByVal szTitle As String, ByVal szXLabel As String, ByVal szYLabel As String) As frmPlot
        Dim frm As New frmPlot
        frm.Text = szTitle
        frm.szXLabel = szXLabel
        frm.szYLabel = szYLabel
        Return frm
    End Function
End Class
