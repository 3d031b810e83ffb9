Option Strict Off
Option Explicit On

''' <summary>Configuration of this experiment.</summary>
Module Config
    ''' <summary>
    ''' Frequencies of the left and right ear defined in the variables; Nothing while undefined. Only
    ''' Events.CheckParameters reads them, and none of this experiment's variables defines frequencies.
    ''' </summary>
    Public gFreqL() As Single
    Public gFreqR() As Single
End Module
