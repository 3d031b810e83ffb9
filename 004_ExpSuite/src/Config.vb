Option Strict Off
Option Explicit On

''' <summary>Configuration of this experiment.</summary>
Module Config
    Public gFreqL() As Single
    Public gFreqR() As Single
End Module
