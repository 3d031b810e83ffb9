Option Strict Off
Option Explicit On

''' <summary>
''' Access to MATLAB: one persistent instance made with CreateObject("Matlab.Application"), kept for the
''' whole session so that its workspace holds the variables from one command to the next. Where no MATLAB
''' is installed, the stand-in MatlabStub.dll beside the program answers to that ProgId.
''' </summary>
Module MatlabAccess
    ''' <summary>The MATLAB instance; Nothing until the first command, and again after the instance failed.</summary>
    Friend mobjMatlab As Object

    ''' <summary>Makes the MATLAB instance if there is none. Returns "" or an error text starting with "Error".</summary>
    Private Function StartMatlab() As String
        If mobjMatlab IsNot Nothing Then Return ""
        Try
            mobjMatlab = CreateObject("Matlab.Application")
        Catch ex As Exception
            Return "Error: MATLAB cannot be started (Matlab.Application): " & ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>Runs szCommand in MATLAB and returns its text output; an error text starts with "Error".</summary>
    Public Function Matlab(ByVal szCommand As String) As String
        Dim szErr As String = StartMatlab()
        If Len(szErr) Then Return szErr
        Try
            Return CStr(mobjMatlab.Execute(szCommand))
        Catch ex As Exception
            mobjMatlab = Nothing
            Return "Error: MATLAB: " & ex.Message
        End Try
    End Function

    ''' <summary>Reads variable szName of MATLAB's workspace into varValue. Returns "" or an error text.</summary>
    Public Function MatlabGetVariable(ByVal szName As String, ByRef varValue As Object) As String
        Dim szErr As String = StartMatlab()
        If Len(szErr) Then Return szErr
        Try
            varValue = mobjMatlab.GetVariable(szName, "base")
        Catch ex As Exception
            Return "Error: MATLAB variable " & szName & ": " & If(ex.InnerException Is Nothing, ex, ex.InnerException).Message
        End Try
        Return ""
    End Function

    ''' <summary>szText as a MATLAB text literal: in single quotes, inner quotes doubled.</summary>
    Public Function MatlabString(ByVal szText As String) As String
        Return "'" & Replace(szText, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Starts the CI mode in MATLAB: clears the workspace, puts the toolbox folders (data directories
    ''' "RTAP Toolbox" and "SELECT Files") on MATLAB's path and makes stimPar, the parameters that
    ''' SELECTspeech_CIModePlayStimulus takes, with SELECTspeech_CIModeInit from the constants "MAESTRO
    ''' Fittings" (*.db3) and "SELECT Weights" (*.mat). Returns MATLAB's text; it holds "Error" on failure.
    ''' </summary>
    Public Function RestartCImode() As String
        Dim lstCmd As New List(Of String) From {"clear"}
        For Each szDir As String In New String() {"RTAP Toolbox", "SELECT Files"}
            For lX As Integer = 0 To DataDirectory.Count - 1
                ' A part may write the name with a non-breaking space.
                If Replace(DataDirectory.Name(lX), ChrW(160), " ") = szDir AndAlso Len(DataDirectory.Path(lX)) <> 0 Then
                    lstCmd.Add("addpath(" & MatlabString(DataDirectory.Path(lX)) & ");")
                End If
            Next
        Next
        lstCmd.Add("stimPar = SELECTspeech_CIModeInit(" & MatlabString(ConstantValue("MAESTRO Fittings")) & "," & MatlabString(ConstantValue("SELECT Weights")) & ");")
        Dim szRet As String = ""
        For Each szCmd As String In lstCmd
            Dim szOut As String = Matlab(szCmd)
            If Len(szOut) Then szRet = szRet & IIf(Len(szRet), vbCrLf, "") & szOut
            If InStr(LCase(szOut), "error") Then Exit For
        Next
        Return szRet
    End Function
End Module
