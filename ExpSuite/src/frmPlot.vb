Option Strict Off
Option Explicit On

''' <summary>
''' A plot window for the result lists: lines and marked points of x/y series, with axes, ticks, labels and a legend.
''' </summary>
Public Class frmPlot
    Inherits Form

    ''' <summary>One series of the plot.</summary>
    Public Class PlotSeries
        Public szName As String
        Public adX() As Double
        ''' <summary>
        ''' X and Y are paired by index. Points past the shorter array, and pairs with a NaN, are
        ''' not drawn.
        ''' </summary>
        Public adY() As Double
        ''' <summary>True: markers only, no line.</summary>
        Public blnMarkersOnly As Boolean
    End Class

    ''' <summary>The series shown.</summary>
    Public ReadOnly Series As New List(Of PlotSeries)
    Public szXLabel As String = ""
    Public szYLabel As String = ""

    Private Shared ReadOnly mColors() As Color = {Color.RoyalBlue, Color.Crimson, Color.ForestGreen, Color.DarkOrange, Color.Purple, Color.Teal, Color.SaddleBrown, Color.Magenta}

    Public Sub New()
        Size = New Size(700, 500)
        BackColor = Color.White
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
    End Sub

    ''' <summary>Adds a series.</summary>
    Public Sub AddSeries(ByVal szName As String, ByVal adX() As Double, ByVal adY() As Double, Optional ByVal blnMarkersOnly As Boolean = False)
        ' Stores the arrays as given and repaints.
        Series.Add(New PlotSeries With {.szName = szName, .adX = adX, .adY = adY, .blnMarkersOnly = blnMarkersOnly})
        Invalidate()
    End Sub

    ''' <summary>Shows a new plot window with szTitle and axis labels; add the series to the returned form before or after.</summary>
    Public Shared Function NewPlot(ByVal szTitle As String, ByVal szXLabel As String, ByVal szYLabel As String) As frmPlot
        ' Only creates and labels the form; nothing here shows it.
        Dim frm As New frmPlot
        frm.Text = szTitle
        frm.szXLabel = szXLabel
        frm.szYLabel = szYLabel
        Return frm
    End Function

    ''' <summary>Step of about six ticks over dRange: 1, 2 or 5 times a power of ten.</summary>
    Private Shared Function TickStep(ByVal dRange As Double) As Double
        ' For example, range 9.4 gives a raw step of 1.567 and a power of 1. Factor 1 is too
        ' small, so the step is 2.
        Dim dRaw As Double = dRange / 6
        ' The power of ten at or below the raw step.
        Dim dMag As Double = 10 ^ Math.Floor(Math.Log10(dRaw))
        For Each dF As Double In {1, 2, 5}
            If dF * dMag >= dRaw Then Return dF * dMag
        Next
        ' Reached only when rounding leaves the raw step above 5 times the power.
        Return 10 * dMag
    End Function

    ''' <summary>Axis range of the values in ad(): whole ticks around the data; returns the tick step.</summary>
    Private Shared Function AxisRange(ByVal ad As IEnumerable(Of Double), ByRef dMin As Double, ByRef dMax As Double) As Double
        dMin = ad.Min : dMax = ad.Max
        ' A flat series gets one unit on either side, e.g. values that are all 5 give 4 to 6.
        If dMax - dMin < 1.0E-9 * Math.Max(1, Math.Abs(dMax)) Then dMin -= 1 : dMax += 1
        Dim dStep As Double = TickStep(dMax - dMin)
        ' The limits move outward to whole steps, e.g. 0.3 to 9.7 with step 2 gives 0 to 10. The
        ' tiny offsets keep a value already on a step from being pushed one step out by rounding
        ' noise.
        dMin = Math.Floor(dMin / dStep + 1.0E-9) * dStep
        dMax = Math.Ceiling(dMax / dStep - 1.0E-9) * dStep
        Return dStep
    End Function

    ''' <summary>The tick values from dMin to dMax, rounded to whole steps.</summary>
    Private Shared Function Ticks(ByVal dMin As Double, ByVal dMax As Double, ByVal dStep As Double) As IEnumerable(Of Double)
        ' For example, 0 to 10 by 2 gives six ticks: 0, 2 … 10. Each tick is rebuilt from a whole
        ' step count so errors do not add up, and adding 0.0 turns a negative zero into plain zero
        ' so no "-0" label appears.
        Return Enumerable.Range(0, CInt(Math.Round((dMax - dMin) / dStep)) + 1).Select(Function(l) Math.Round(dMin / dStep + l) * dStep + 0.0)
    End Function

    Private Shared Function TickText(ByVal dValue As Double, ByVal dStep As Double) As String
        ' Decimals follow the step: step 2 gives "F0", 0.5 gives "F1", and 0.02 gives "F2".
        Dim lDec As Integer = Math.Max(0, CInt(-Math.Floor(Math.Log10(dStep) + 1.0E-9)))
        ' Invariant culture keeps the point as decimal separator whatever the system settings are.
        Return dValue.ToString("F" & lDec, Globalization.CultureInfo.InvariantCulture)
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim xs As New List(Of Double), ys As New List(Of Double)
        For Each s As PlotSeries In Series
            ' Both axes are scaled over all series together, using only pairs where neither value
            ' is NaN.
            For lX As Integer = 0 To Math.Min(GetUbound(s.adX), GetUbound(s.adY))
                If Not Double.IsNaN(s.adX(lX)) And Not Double.IsNaN(s.adY(lX)) Then xs.Add(s.adX(lX)) : ys.Add(s.adY(lX))
            Next
        Next
        If xs.Count = 0 Then
            TextRenderer.DrawText(g, "No data", Font, ClientRectangle, Color.Gray, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            Return
        End If
        Dim dXMin, dXMax, dYMin, dYMax As Double
        Dim dXStep As Double = AxisRange(xs, dXMin, dXMax)
        Dim dYStep As Double = AxisRange(ys, dYMin, dYMax)
        ' Margins leave 75 px on the left for the Y ticks and label, 20 px at top and right, and
        ' 55 px below for the X ticks and label. An area under 20 px either way draws nothing.
        Dim rc As New Rectangle(75, 20, ClientSize.Width - 95, ClientSize.Height - 75)
        If rc.Width < 20 Or rc.Height < 20 Then Return
        ' Linear map of a value into the plot area, e.g. 2.5 on 0..10 with the area at left 75 and
        ' 600 wide lands at 225. Y is flipped because screen Y grows downward.
        Dim fnX As Func(Of Double, Single) = Function(d) CSng(rc.Left + (d - dXMin) / (dXMax - dXMin) * rc.Width)
        Dim fnY As Func(Of Double, Single) = Function(d) CSng(rc.Bottom - (d - dYMin) / (dYMax - dYMin) * rc.Height)

        ' axes, grid, ticks and their labels
        Using penGrid As New Pen(Color.Gainsboro), penAxis As New Pen(Color.Black)
            For Each d As Double In Ticks(dXMin, dXMax, dXStep)
                Dim sX As Single = fnX(d)
                g.DrawLine(penGrid, sX, rc.Top, sX, rc.Bottom)
                g.DrawLine(penAxis, sX, rc.Bottom, sX, rc.Bottom + 5)
                TextRenderer.DrawText(g, TickText(d, dXStep), Font, New Rectangle(CInt(sX) - 40, rc.Bottom + 6, 80, 18), Color.Black, TextFormatFlags.HorizontalCenter)
            Next
            For Each d As Double In Ticks(dYMin, dYMax, dYStep)
                Dim sY As Single = fnY(d)
                g.DrawLine(penGrid, rc.Left, sY, rc.Right, sY)
                g.DrawLine(penAxis, rc.Left - 5, sY, rc.Left, sY)
                TextRenderer.DrawText(g, TickText(d, dYStep), Font, New Rectangle(rc.Left - 70, CInt(sY) - 9, 63, 18), Color.Black, TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)
            Next
            g.DrawRectangle(penAxis, rc)
        End Using
        TextRenderer.DrawText(g, szXLabel, Font, New Rectangle(rc.Left, rc.Bottom + 28, rc.Width, 20), Color.Black, TextFormatFlags.HorizontalCenter)
        Dim state As Drawing2D.GraphicsState = g.Save()
        ' The Y label is drawn rotated by -90° about a point 8 px from the left edge at the plot's
        ' vertical middle, so it reads bottom to top, centred on that point.
        g.TranslateTransform(8, rc.Top + rc.Height / 2.0F)
        g.RotateTransform(-90)
        Using fmt As New StringFormat With {.Alignment = StringAlignment.Center}
            g.DrawString(szYLabel, Font, Brushes.Black, 0, 0, fmt)
        End Using
        g.Restore(state)

        ' the series, clipped to the plot area
        g.SetClip(Rectangle.Inflate(rc, 6, 6))
        For lS As Integer = 0 To Series.Count - 1
            Dim s As PlotSeries = Series(lS)
            ' Colours repeat after 8 series and marker shapes after 4, so series 0 and 8 look
            ' alike.
            Dim clr As Color = mColors(lS Mod mColors.Length)
            Dim lN As Integer = Math.Min(GetUbound(s.adX), GetUbound(s.adY)) + 1
            Using pen As New Pen(clr, 1.5F), br As New SolidBrush(clr)
                For lX As Integer = 0 To lN - 1
                    If Double.IsNaN(s.adX(lX)) Or Double.IsNaN(s.adY(lX)) Then Continue For
                    Dim pt As New PointF(fnX(s.adX(lX)), fnY(s.adY(lX)))
                    ' A line joins only two neighbouring valid points, so a NaN breaks the curve
                    ' into pieces.
                    If Not s.blnMarkersOnly AndAlso lX > 0 AndAlso Not (Double.IsNaN(s.adX(lX - 1)) Or Double.IsNaN(s.adY(lX - 1))) Then
                        g.DrawLine(pen, fnX(s.adX(lX - 1)), fnY(s.adY(lX - 1)), pt.X, pt.Y)
                    End If
                    ' Markers-only series get larger markers.
                    DrawMarker(g, br, pt, lS, IIf(s.blnMarkersOnly, 4.0F, 3.0F))
                Next
            End Using
        Next
        g.ResetClip()

        ' legend, top right inside the plot area
        Dim lW As Integer = 0
        For Each s As PlotSeries In Series
            lW = Math.Max(lW, TextRenderer.MeasureText(If(s.szName, ""), Font).Width)
        Next
        ' The box fits the widest name plus 42 px for the sample line, marker and gaps, with one
        ' 18 px row per series.
        Dim rcLegend As New Rectangle(rc.Right - lW - 48, rc.Top + 6, lW + 42, Series.Count * 18 + 6)
        g.FillRectangle(Brushes.White, rcLegend)
        g.DrawRectangle(Pens.Gray, rcLegend)
        For lS As Integer = 0 To Series.Count - 1
            Dim clr As Color = mColors(lS Mod mColors.Length)
            Dim sY As Single = rcLegend.Top + 12 + lS * 18
            Using pen As New Pen(clr, 1.5F), br As New SolidBrush(clr)
                ' The sample line runs from 5 to 29 px in, the marker sits at its middle, and the
                ' name starts at 34 px.
                If Not Series(lS).blnMarkersOnly Then g.DrawLine(pen, rcLegend.Left + 5, sY, rcLegend.Left + 29, sY)
                DrawMarker(g, br, New PointF(rcLegend.Left + 17, sY), lS, 4)
            End Using
            TextRenderer.DrawText(g, Series(lS).szName, Font, New Point(rcLegend.Left + 34, CInt(sY) - 8), Color.Black)
        Next
    End Sub

    ''' <summary>Marker of series lS at pt: circle, square, triangle or diamond.</summary>
    Private Shared Sub DrawMarker(ByVal g As Graphics, ByVal br As Brush, ByVal pt As PointF, ByVal lS As Integer, ByVal sR As Single)
        ' The shape follows the series index modulo 4, the same rule the legend uses.
        Select Case lS Mod 4
            Case 0 : g.FillEllipse(br, pt.X - sR, pt.Y - sR, 2 * sR, 2 * sR)
            Case 1 : g.FillRectangle(br, pt.X - sR, pt.Y - sR, 2 * sR, 2 * sR)
            ' The triangle and diamond tips extend one pixel beyond sR.
            Case 2 : g.FillPolygon(br, {New PointF(pt.X, pt.Y - sR - 1), New PointF(pt.X + sR + 1, pt.Y + sR), New PointF(pt.X - sR - 1, pt.Y + sR)})
            Case Else : g.FillPolygon(br, {New PointF(pt.X, pt.Y - sR - 1), New PointF(pt.X + sR + 1, pt.Y), New PointF(pt.X, pt.Y + sR + 1), New PointF(pt.X - sR - 1, pt.Y)})
        End Select
    End Sub
End Class
