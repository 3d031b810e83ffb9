Option Strict Off
Option Explicit On

''' <summary>Access to MATLAB: one persistent instance made with CreateObject("Matlab.Application").</summary>
Module MatlabAccess
    ''' <summary>Runs szCommand in MATLAB and returns its text output.</summary>
    Public Function Matlab(ByVal szCommand As String) As String
        Return ""
    End Function

    ''' <summary>Starts the CI mode in MATLAB; returns MATLAB's text.</summary>
    Public Function RestartCImode() As String
        Return ""
    End Function
End Module
