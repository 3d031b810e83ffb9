Option Strict Off
Option Explicit On

''' <summary>
''' General helpers used by the framework and the experiments.
''' </summary>
Module Proc
    ''' <summary>Window rectangle (position and size, not Right/Bottom).</summary>
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Width As Integer
        Public Height As Integer
    End Structure

    ''' <summary>
    ''' Number to text, culture-invariant ("." as decimal point), without leading blank.
    ''' </summary>
    Public Function TStr(ByVal varX As Object) As String
        If varX Is Nothing Then Return ""
        If TypeOf varX Is String Then Return Trim(CStr(varX))
        If TypeOf varX Is Single Then Return CSng(varX).ToString("R", Globalization.CultureInfo.InvariantCulture)
        If TypeOf varX Is Double Then Return CDbl(varX).ToString("R", Globalization.CultureInfo.InvariantCulture)
        If TypeOf varX Is Boolean Then Return IIf(CBool(varX), "1", "0")
        Return Convert.ToString(varX, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Upper bound of an array, -1 when the array is Nothing or empty.</summary>
    Public Function GetUbound(ByVal varArray As Object) As Integer
        If varArray Is Nothing OrElse Not IsArray(varArray) Then Return -1
        Return DirectCast(varArray, Array).Length - 1
    End Function

    ''' <summary>Independent (shallow) copy of an array, Nothing for Nothing.</summary>
    Public Function CopyArray(ByVal varArray As Object) As Array
        If varArray Is Nothing OrElse Not IsArray(varArray) Then Return Nothing
        Return DirectCast(DirectCast(varArray, Array).Clone(), Array)
    End Function

    ''' <summary>
    ''' Geometric mean and geometric standard deviation (exp of the sample standard deviation of the logarithms)
    ''' of adValues. Returns False, leaving both alone, when a value is not positive.
    ''' </summary>
    Public Function GeoMeanStd(ByVal adValues() As Double, ByRef dMean As Double, ByRef dStd As Double) As Boolean
        If adValues.Any(Function(dX) dX <= 0) Then Return False
        Dim adLog() As Double = adValues.Select(Function(dX) Math.Log(dX)).ToArray()
        Dim dLogMean As Double = adLog.Average()
        Dim dVar As Double = If(adLog.Length > 1, adLog.Sum(Function(dX) (dX - dLogMean) ^ 2) / (adLog.Length - 1), 0)
        dMean = Math.Exp(dLogMean)
        dStd = Math.Exp(Math.Sqrt(dVar))
        Return True
    End Function
End Module
