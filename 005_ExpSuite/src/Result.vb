Option Strict Off
Option Explicit On

''' <summary>Results of this experiment: the entries of the result list.</summary>
Module Result
    Public Sub CalcGeoMeanStd(ByVal lRow As Integer)
    End Sub
End Module
