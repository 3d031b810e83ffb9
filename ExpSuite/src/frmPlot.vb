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

    Private Shared ReadOnly mclrSeries() As Color = {Color.Blue, Color.Red, Color.DarkGreen, Color.DarkOrange, Color.Purple, Color.Black}

    Public Sub New()
        Size = New Size(700, 450)
        BackColor = Color.White
        DoubleBuffered = True
        ResizeRedraw = True
    End Sub

    ''' <summary>Draws the axes, ticks, lines, markers and the legend.</summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        Dim rc As New Rectangle(70, 20, ClientSize.Width - 170, ClientSize.Height - 70)
        If rc.Width < 20 Or rc.Height < 20 Then Return
        Dim dXMin As Double = Double.MaxValue, dXMax As Double = Double.MinValue
        Dim dYMin As Double = Double.MaxValue, dYMax As Double = Double.MinValue
        For Each ps As PlotSeries In Series
            For lX As Integer = 0 To Math.Min(GetUbound(ps.adX), GetUbound(ps.adY))
                dXMin = Math.Min(dXMin, ps.adX(lX)) : dXMax = Math.Max(dXMax, ps.adX(lX))
                dYMin = Math.Min(dYMin, ps.adY(lX)) : dYMax = Math.Max(dYMax, ps.adY(lX))
            Next
        Next
        If dXMin > dXMax Then dXMin = 0 : dXMax = 1 : dYMin = 0 : dYMax = 1
        If dXMax = dXMin Then dXMin -= 1 : dXMax += 1
        If dYMax = dYMin Then dYMin -= 1 : dYMax += 1
        Dim dYPad As Double = (dYMax - dYMin) * 0.05
        dYMin -= dYPad : dYMax += dYPad
        Dim fnX = Function(d As Double) CSng(rc.Left + (d - dXMin) / (dXMax - dXMin) * rc.Width)
        Dim fnY = Function(d As Double) CSng(rc.Bottom - (d - dYMin) / (dYMax - dYMin) * rc.Height)
        g.DrawRectangle(Pens.Black, rc)
        For lT As Integer = 0 To 5
            Dim dX As Double = dXMin + (dXMax - dXMin) * lT / 5, dY As Double = dYMin + (dYMax - dYMin) * lT / 5
            g.DrawLine(Pens.Black, fnX(dX), rc.Bottom, fnX(dX), rc.Bottom + 4)
            g.DrawString(TStr(Math.Round(dX, 3)), Font, Brushes.Black, fnX(dX) - 12, rc.Bottom + 5)
            g.DrawLine(Pens.Black, rc.Left - 4, fnY(dY), rc.Left, fnY(dY))
            g.DrawString(TStr(Math.Round(dY, 3)), Font, Brushes.Black, 2, fnY(dY) - 7)
        Next
        g.DrawString(szXLabel, Font, Brushes.Black, rc.Left + rc.Width \ 2 - 30, rc.Bottom + 22)
        g.DrawString(szYLabel, Font, Brushes.Black, 2, 2)
        For lS As Integer = 0 To Series.Count - 1
            Dim ps As PlotSeries = Series(lS)
            Dim clr As Color = mclrSeries(lS Mod mclrSeries.Length)
            Dim pts As New List(Of PointF)
            For lX As Integer = 0 To Math.Min(GetUbound(ps.adX), GetUbound(ps.adY))
                pts.Add(New PointF(fnX(ps.adX(lX)), fnY(ps.adY(lX))))
            Next
            If Not ps.blnMarkersOnly And pts.Count > 1 Then g.DrawLines(New Pen(clr, 1.5F), pts.ToArray())
            For Each pt As PointF In pts
                g.FillEllipse(New SolidBrush(clr), pt.X - 3, pt.Y - 3, 6, 6)
            Next
            g.FillRectangle(New SolidBrush(clr), rc.Right + 10, rc.Top + 18 * lS + 4, 10, 10)
            g.DrawString(ps.szName, Font, Brushes.Black, rc.Right + 24, rc.Top + 18 * lS + 2)
        Next
    End Sub

    ''' <summary>Adds a series.</summary>
    Public Sub AddSeries(ByVal szName As String, ByVal adX() As Double, ByVal adY() As Double, Optional ByVal blnMarkersOnly As Boolean = False)
        Series.Add(New PlotSeries With {.szName = szName, .adX = adX, .adY = adY, .blnMarkersOnly = blnMarkersOnly})
        Invalidate()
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
