Option Strict Off
Option Explicit On

''' <summary>
''' The settings of an experiment session, kept in an INI file: experiment type, constants, variables,
''' signal channels, output device, timing, trigger channel and data directories.
''' </summary>
Module INISettings
    ''' <summary>Parameters of one signal channel (Settings, Signal tab).</summary>
    Public Structure FreqParameter
        Public sAmp As Single
        Public sTHR As Single
        Public sMCL As Single
        Public sPhDur As Single
        Public sBandwidth As Single
        Public sCenterFreq As Single
        Public sSPLOffset As Single
    End Structure

    Public glExpType As Integer
    Public gconstExp() As ExpConstant
    Public gvarExp() As ExpVariable
    ''' <summary>Signal channels of the left and right ear; Nothing while none is defined.</summary>
    Public gfreqParL() As FreqParameter
    Public gfreqParR() As FreqParameter
    ''' <summary>Defaults of new signal channels, per ear (0 = left, 1 = right).</summary>
    Public gSignalDefault(1) As FreqParameter
    ''' <summary>Time offsets of the left and right electric stimuli (same unit as the pulse period).</summary>
    Public glOffsetL As Integer
    Public glOffsetR As Integer

    ''' <summary>Pauses of a trial, in ms.</summary>
    Public glPreStimBreak As Integer = 500
    Public glPreStimVisu As Integer = 300
    Public glPostStimVisu As Integer = 300
    Public glInterStimBreak As Integer = 500
    ''' <summary>Keep the subject's window on top.</summary>
    Public gblnExpOnTop As Boolean
    ''' <summary>Send trigger codes to the trigger box.</summary>
    Public gblnUseTriggerChannel As Boolean
    ''' <summary>Output device.</summary>
    Public gStimOutput As STIM.GENMODE = STIM.GENMODE.genAcoustical
    Public glSamplingRate As Integer = 48000
    Public glRepetition As Integer = 1
    ''' <summary>Show each electric stimulus when it is assembled.</summary>
    Public gblnShowStimulus As Boolean
    ''' <summary>Position and size of the subject's window.</summary>
    Public grectExp As RECT = New RECT With {.Left = 100, .Top = 100, .Width = 800, .Height = 600}

    ''' <summary>Sets the defaults of the signal channels of side lIndex (0 = left, 1 = right).</summary>
    Public Sub SignalDefault(ByVal lIndex As Integer, ByVal sAmp As Single, ByVal sTHR As Single, ByVal sMCL As Single, ByVal sPhDur As Single, Optional ByVal lBandwidth As Integer = 0, Optional ByVal lCenterFreq As Integer = 0, Optional ByVal lSPLOffset As Integer = 0)
        With gSignalDefault(lIndex)
            .sAmp = sAmp
            .sTHR = sTHR
            .sMCL = sMCL
            .sPhDur = sPhDur
            .sBandwidth = lBandwidth
            .sCenterFreq = lCenterFreq
            .sSPLOffset = lSPLOffset
        End With
    End Sub

    ''' <summary>Value of the first experiment constant whose name starts with szName (case-insensitive), "" when there is none.</summary>
    Public Function ConstantValue(ByVal szName As String) As String
        For lX As Integer = 0 To GetUbound(gconstExp)
            If Len(gconstExp(lX).szName) <> 0 AndAlso gconstExp(lX).szName.StartsWith(szName, StringComparison.OrdinalIgnoreCase) Then Return CStr(If(gconstExp(lX).varValue, ""))
        Next
        Return ""
    End Function

    ''' <summary>Gives constants and variables without a value their defaults.</summary>
    Public Sub SetDefaults()
        For lX As Integer = 0 To GetUbound(gconstExp)
            If gconstExp(lX).varValue Is Nothing Then gconstExp(lX).varValue = gconstExp(lX).varDefault
        Next
        For lX As Integer = 0 To GetUbound(gvarExp)
            If gvarExp(lX).varValue Is Nothing AndAlso Len(gvarExp(lX).szDefault) <> 0 Then
                gvarExp(lX).varValue = Split(gvarExp(lX).szDefault, ";")
            End If
        Next
    End Sub

    Private Function FreqParToText(ByVal fp As FreqParameter) As String
        Return TStr(fp.sAmp) & "," & TStr(fp.sTHR) & "," & TStr(fp.sMCL) & "," & TStr(fp.sPhDur) & "," & TStr(fp.sBandwidth) & "," & TStr(fp.sCenterFreq) & "," & TStr(fp.sSPLOffset)
    End Function

    Private Function TextToFreqPar(ByVal szText As String) As FreqParameter
        Dim asz() As String = Split(szText & ",,,,,,", ",")
        Dim fp As FreqParameter
        fp.sAmp = Val(asz(0)) : fp.sTHR = Val(asz(1)) : fp.sMCL = Val(asz(2)) : fp.sPhDur = Val(asz(3))
        fp.sBandwidth = Val(asz(4)) : fp.sCenterFreq = Val(asz(5)) : fp.sSPLOffset = Val(asz(6))
        Return fp
    End Function

    ''' <summary>Writes the signal channels afp of side szSide ("L" or "R") into the [Signal] section.</summary>
    Private Sub ChannelsToINI(ByVal ini As Dictionary(Of String, Dictionary(Of String, String)), ByVal szSide As String, ByVal afp() As FreqParameter)
        INISet(ini, "Signal", "Channels" & szSide, TStr(GetUbound(afp) + 1))
        For lX As Integer = 0 To GetUbound(afp)
            INISet(ini, "Signal", szSide & TStr(lX), FreqParToText(afp(lX)))
        Next
    End Sub

    ''' <summary>Reads the signal channels of side szSide ("L" or "R") into afp; afp stays as it is when the file has none.</summary>
    Private Sub ChannelsFromINI(ByVal ini As Dictionary(Of String, Dictionary(Of String, String)), ByVal szSide As String, ByRef afp() As FreqParameter)
        Dim lN As Integer = CInt(Val(INIGet(ini, "Signal", "Channels" & szSide, "0")))
        If lN <= 0 Then Return
        ReDim afp(lN - 1)
        For lX As Integer = 0 To lN - 1
            afp(lX) = TextToFreqPar(INIGet(ini, "Signal", szSide & TStr(lX), ""))
        Next
    End Sub

    ''' <summary>Saves the settings to szFile. Returns "" or an error text.</summary>
    Public Function SaveSettings(ByVal szFile As String) As String
        Dim ini As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        INISet(ini, "Experiment", "Type", TStr(glExpType))
        INISet(ini, "Experiment", "PreStimBreak", TStr(glPreStimBreak))
        INISet(ini, "Experiment", "PreStimVisu", TStr(glPreStimVisu))
        INISet(ini, "Experiment", "PostStimVisu", TStr(glPostStimVisu))
        INISet(ini, "Experiment", "InterStimBreak", TStr(glInterStimBreak))
        INISet(ini, "Experiment", "OnTop", TStr(gblnExpOnTop))
        INISet(ini, "Experiment", "Repetition", TStr(glRepetition))
        INISet(ini, "Experiment", "Window", TStr(grectExp.Left) & "," & TStr(grectExp.Top) & "," & TStr(grectExp.Width) & "," & TStr(grectExp.Height))
        For lX As Integer = 0 To GetUbound(gconstExp)
            If Len(gconstExp(lX).szName) <> 0 Then INISet(ini, "Constants", gconstExp(lX).szName, TStr(gconstExp(lX).varValue))
        Next
        For lX As Integer = 0 To GetUbound(gvarExp)
            If Len(gvarExp(lX).szName) <> 0 Then
                INISet(ini, "Variables", gvarExp(lX).szName, If(gvarExp(lX).varValue Is Nothing, "", Join(gvarExp(lX).varValue, ";")))
            End If
        Next
        ChannelsToINI(ini, "L", gfreqParL)
        ChannelsToINI(ini, "R", gfreqParR)
        INISet(ini, "Signal", "OffsetL", TStr(glOffsetL))
        INISet(ini, "Signal", "OffsetR", TStr(glOffsetR))
        INISet(ini, "Audio", "Output", TStr(CInt(gStimOutput)))
        INISet(ini, "Audio", "SamplingRate", TStr(glSamplingRate))
        INISet(ini, "Audio", "TriggerChannel", TStr(gblnUseTriggerChannel))
        INISet(ini, "Audio", "ShowStimulus", TStr(gblnShowStimulus))
        INISet(ini, "Data Directories", "WorkDir", STIM.WorkDir)
        For lX As Integer = 0 To DataDirectory.Count - 1
            INISet(ini, "Data Directories", DataDirectory.Name(lX), DataDirectory.Path(lX))
        Next
        Return WriteINI(szFile, ini)
    End Function

    ''' <summary>Loads the settings from szFile; values missing in the file keep their current value. Returns "" or an error text.</summary>
    Public Function LoadSettings(ByVal szFile As String) As String
        Dim ini As Dictionary(Of String, Dictionary(Of String, String))
        Try
            ini = ReadINI(szFile)
        Catch ex As Exception
            Return "Load settings: " & ex.Message
        End Try
        Dim lOldType As Integer = glExpType
        glExpType = CInt(Val(INIGet(ini, "Experiment", "Type", TStr(glExpType))))
        ' The experiment names its variables as the loaded type reads them before their values are read.
        CallExp("EventsSettings", "OnExpTypeChange", lOldType, glExpType)
        glPreStimBreak = CInt(Val(INIGet(ini, "Experiment", "PreStimBreak", TStr(glPreStimBreak))))
        glPreStimVisu = CInt(Val(INIGet(ini, "Experiment", "PreStimVisu", TStr(glPreStimVisu))))
        glPostStimVisu = CInt(Val(INIGet(ini, "Experiment", "PostStimVisu", TStr(glPostStimVisu))))
        glInterStimBreak = CInt(Val(INIGet(ini, "Experiment", "InterStimBreak", TStr(glInterStimBreak))))
        gblnExpOnTop = Val(INIGet(ini, "Experiment", "OnTop", TStr(gblnExpOnTop))) <> 0
        glRepetition = CInt(Val(INIGet(ini, "Experiment", "Repetition", TStr(glRepetition))))
        Dim asz() As String = Split(INIGet(ini, "Experiment", "Window", "") & ",,,", ",")
        If Val(asz(2)) > 0 And Val(asz(3)) > 0 Then
            grectExp.Left = CInt(Val(asz(0))) : grectExp.Top = CInt(Val(asz(1)))
            grectExp.Width = CInt(Val(asz(2))) : grectExp.Height = CInt(Val(asz(3)))
        End If
        For lX As Integer = 0 To GetUbound(gconstExp)
            If Len(gconstExp(lX).szName) <> 0 Then
                Dim szV As String = INIGet(ini, "Constants", gconstExp(lX).szName, Nothing)
                If szV IsNot Nothing Then gconstExp(lX).varValue = szV
            End If
        Next
        For lX As Integer = 0 To GetUbound(gvarExp)
            If Len(gvarExp(lX).szName) <> 0 Then
                Dim szV As String = INIGet(ini, "Variables", gvarExp(lX).szName, Nothing)
                If szV IsNot Nothing Then gvarExp(lX).varValue = IIf(Len(szV) = 0, Nothing, Split(szV, ";"))
            End If
        Next
        ChannelsFromINI(ini, "L", gfreqParL)
        ChannelsFromINI(ini, "R", gfreqParR)
        glOffsetL = CInt(Val(INIGet(ini, "Signal", "OffsetL", TStr(glOffsetL))))
        glOffsetR = CInt(Val(INIGet(ini, "Signal", "OffsetR", TStr(glOffsetR))))
        gStimOutput = CType(CInt(Val(INIGet(ini, "Audio", "Output", TStr(CInt(gStimOutput))))), STIM.GENMODE)
        glSamplingRate = CInt(Val(INIGet(ini, "Audio", "SamplingRate", TStr(glSamplingRate))))
        gblnUseTriggerChannel = Val(INIGet(ini, "Audio", "TriggerChannel", TStr(gblnUseTriggerChannel))) <> 0
        gblnShowStimulus = Val(INIGet(ini, "Audio", "ShowStimulus", TStr(gblnShowStimulus))) <> 0
        STIM.WorkDir = INIGet(ini, "Data Directories", "WorkDir", STIM.WorkDir)
        For lX As Integer = 0 To DataDirectory.Count - 1
            DataDirectory.Path(lX) = INIGet(ini, "Data Directories", DataDirectory.Name(lX), DataDirectory.Path(lX))
        Next
        Return ""
    End Function
End Module
