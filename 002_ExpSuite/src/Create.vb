' Builds the left- and right-ear stimulus files for one row of ItemList, according to the
' experiment type in glExpType. StimSequence reads the row, checks and corrects the AM period
' through CheckPeriodRatio, and writes the derived SIPI Period back to the row. For each ear and
' interval it builds a file name with StimFileName and calls Stimulus only when
' STIM.CheckStimulationFile does not find that file. Stimulus fills the shared per-ear structure
' gstLeft or gstRight, then calls NewStimulus, MatlabStimulus, AssembleStimulus and CloseStimulus
' in that order. Every stage reports failure as a non-empty message string; an empty string means
' success, and the first error ends the chain.
Option Strict Off
Option Explicit On

Imports ExpSuite.Proc
Imports ExpSuite.Config
Imports ExpSuite.INISettings
Imports ExpSuite.FWintern
Imports System.Math

Module Create

    Public Function CheckPeriodRatio(ByRef lRow As Integer) As String
        Dim dblPeriodRatio As Double
        Dim lCPP As Integer
        Dim lAMPeriod As Integer
        Dim szReturn As String
        Dim szLine As String
        szReturn = ""
        szLine = "Line " & TStr(lRow + 1) & ":" & vbNewLine
        Select Case glExpType
            Case gexpITD_Mono_AM_SIPI
                With ItemList
                    lCPP = CInt(Val(.Item(lRow, "CPP")))
                    lAMPeriod = CInt(Val(.Item(lRow, "AM Period")))
                End With
                ' Integer / Integer gives a Double here, so a non-integer ratio survives, e.g. AM
                ' Period 450 and CPP 100 give 4.5.
                dblPeriodRatio = lAMPeriod / lCPP
                ' Math.Round rounds halves to even, so 4.5 becomes 4 and 4.5/4 = 1.125 fails the
                ' test. An AM Period of 0 gives 0/0, which is NaN; NaN is unequal to 1, so it is
                ' reported too.
                If (dblPeriodRatio / Round(dblPeriodRatio)) <> 1 Then szReturn = "AM Period has to be an integer multiple of the CPP." & vbNewLine
                ' The row is overwritten with the nearest multiple even when the check fails, e.g.
                ' 450 becomes 4 * 100 = 400.
                ItemList.Item(lRow, "AM Period") = TStr(Round(dblPeriodRatio) * lCPP)
        End Select

        ' Len is used as a Boolean, so any non-zero length counts as True.
        If Len(szReturn) Then
            szReturn = szLine & szReturn
        End If
        Return szReturn
    End Function

    ''' <summary>
    ''' Adds up a delimited list of 0/1 flags into lNTurnarounds and returns True as soon as an
    ''' entry rounds to something outside 0..1. Counting stops at that entry, so lNTurnarounds then
    ''' holds only a partial sum. Example: "1 0 1" gives 2 and False, while "1 2" gives 1 and True.
    ''' Val turns non-numeric or empty entries, such as those made by doubled spaces, into 0.
    ''' Because CInt rounds, "0.6" counts as 1.
    ''' </summary>
    Public Function CountTurnarounds(ByRef lNTurnarounds As Integer, ByVal itemString As String, Optional ByVal delimiter As String = Chr(32)) As Boolean
        Dim i As Integer
        Dim itemArray() As String
        CountTurnarounds = False
        lNTurnarounds = 0
        itemArray = Split(itemString, delimiter)
        If Not IsNothing(itemArray) Then
            For i = 0 To UBound(itemArray)
                If (CInt(Val(itemArray(i))) < 0) Or (CInt(Val(itemArray(i))) > 1) Then
                    CountTurnarounds = True
                    Exit For
                End If
                lNTurnarounds = lNTurnarounds + CInt(Val(itemArray(i)))
            Next i
        End If
    End Function

    ''' <summary>
    ''' Encodes every stimulus parameter into the name, so a given parameter set always maps to the
    ''' same file name. StimSequence relies on this to look for an existing file before generating
    ''' one. ITD is rounded to an integer, and delay, depth and phase to two decimals. Values that
    ''' differ only beyond that precision therefore share one name. Experiment types other than the
    ''' three listed get an empty name.
    ''' </summary>
    Public Function StimFileName(ByVal szEar As String, ByVal lEl As Integer, ByVal lITD As Double, ByVal lCPP As Integer, ByVal lSIPIDelay As Double, _
                                 ByVal lMD As Double, ByVal lSIPIPhase As Double, ByVal lAMPeriod As Integer, ByVal lSIPIPeriod As Integer, ByVal lAmp As Integer, ByVal blnAM As Integer) As String
        Select Case glExpType
            Case gexpITD_Mono_AM_SIPI, gexpITD_Bi_AM_SIPI
                StimFileName = "Dur" & TStr(gStimDur) & "On" & TStr(gOnRampDur) & "Off" & TStr(gOffRampDur) & "Buff" & TStr(gStimBuffer) & _
                               "ITD" & TStr(Round(lITD)) & "CPP" & TStr(lCPP) & "SIPIDel" & TStr(Round(lSIPIDelay, 2)) & "MD" & TStr(Round(lMD, 2)) & _
                               "SIPIPh" & TStr(Round(lSIPIPhase, 2)) & "AMPer" & TStr(lAMPeriod) & "SIPIPer" & TStr(lSIPIPeriod) & "El" & TStr(lEl) & _
                               "Amp" & TStr(lAmp) & "Rnd" & TStr(blnAM) & "_" & szEar
            Case gexpRhythm
                ' The rhythm name fixes the ramps at 0 and the buffer at twice gStimDur, matching
                ' the zero fades and the 2 * gStimDur that Stimulus passes for this type.
                StimFileName = "Dur" & TStr(gStimDur) & "On0Off0Buff" & TStr(2 * gStimDur) & "ITD" & TStr(Round(lITD)) & "CPP" & TStr(lCPP) & "SIPIDel" & TStr(Round(lSIPIDelay, 2)) & _
                               "MD" & TStr(Round(lMD, 2)) & "SIPIPh" & TStr(Round(lSIPIPhase, 2)) & "AMPer" & TStr(lAMPeriod) & "SIPIPer" & TStr(lSIPIPeriod) & "El" & TStr(lEl) & _
                               "Amp" & TStr(lAmp) & "Rnd" & TStr(blnAM) & "_" & szEar
            Case Else
                StimFileName = ""
        End Select
    End Function

    ''' <summary>
    ''' Builds the file names for the first interval (szL1, szR1) and the second interval (szL2,
    ''' szR2) of the current row, generating any file not yet present. Returns the first error text,
    ''' or an empty string.
    ''' </summary>
    Public Function StimSequence(ByVal lRow As Integer, ByRef szL1 As String, ByRef szR1 As String, ByRef szL2 As String, ByRef szR2 As String, _
                                 ByVal lAmpL As Integer, ByVal lAmpR As Integer) As String
        Dim lEl1 As Integer, lEl2 As Integer
        Dim lCPP As Integer
        Dim lAMPeriod As Integer
        Dim lSIPIDelay As Double
        Dim lModDepth As Double
        Dim lSIPIPhase As Double
        Dim lSIPIPeriod As Integer
        Dim lSIPIFactor As Integer
        Dim lITD As Double, lOrder As Integer
        Dim szSIPI As String
        Dim lRnd As Integer
        Dim szReturn As String
        Dim objRandomGenerator As System.Random
        szReturn = ""
        Randomize()
        objRandomGenerator = New System.Random
        With ItemList
            lEl1 = CInt(Val(.Item(lRow, "El L")))
            lEl2 = CInt(Val(.Item(lRow, "El R")))
            lCPP = CInt(Val(.Item(lRow, "CPP")))
            lSIPIDelay = Val(.Item(lRow, "SIPI Delay"))
            lModDepth = Val(.Item(lRow, "Modulation Depth"))
            lSIPIPhase = Val(.Item(lRow, "SIPI Phase"))
            lAMPeriod = CInt(Val(.Item(lRow, "AM Period")))
            lSIPIFactor = CInt(Val(.Item(lRow, "SIPI Factor")))
            ' ITD and Order are read only for type constants above gexpITD_Mono_AM_SIPI; for the
            ' mono type both stay 0.
            If (glExpType > gexpITD_Mono_AM_SIPI) Then
                lITD = Val(.Item(lRow, "ITD"))
                lOrder = CInt(Val(.Item(lRow, "Order")))
            End If
        End With

        ' On error the method returns before any name is assigned, so the ByRef name arguments
        ' keep the caller's values.
        szReturn = CheckPeriodRatio(lRow)
        If (Len(szReturn) <> 0) Then
            GoTo SSExit
        End If

        ' Example: SIPI Factor 4 and AM Period 400 give a SIPI Period of 1600, which is stored
        ' back in the row and used in the file names.
        lSIPIPeriod = lSIPIFactor * lAMPeriod
        ItemList.Item(lRow, "SIPI Period") = TStr(lSIPIPeriod)
        ' LR takes precedence when CPP equals AM Period; otherwise a zero SIPI Delay gives HR. The
        ' chosen string goes to Stimulus as szStimType.
        If (lCPP = lAMPeriod) Then
            szSIPI = "LR"
        ElseIf (lSIPIDelay = 0) Then
            szSIPI = "HR"
        Else
            szSIPI = "SIPI"
        End If

        Randomize()

        ' NextDouble lies in [0,1); rounding it away from zero gives 0 below 0.5 and 1 from 0.5
        ' up, so lRnd is 0 or 1. The same draw is used for both ears of this interval.
        lRnd = CInt(Round(objRandomGenerator.NextDouble, MidpointRounding.AwayFromZero))

        Select Case glExpType

            ' In the AM SIPI types, the first interval carries zero ITD on both ears. Ear code 0
            ' means left and 1 means right.
            Case gexpITD_Mono_AM_SIPI, gexpITD_Bi_AM_SIPI
                szL1 = StimFileName("L", lEl1, 0, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIPeriod, lAmpL, lRnd)
                szR1 = StimFileName("R", lEl2, 0, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIPeriod, lAmpR, lRnd)
                ' Each ear is generated only when its file is missing. An error on the left ear
                ' stops before the right ear is tried.
                If Not STIM.CheckStimulationFile(szL1) Then
                    szReturn = Stimulus(szL1, 0, lEl1, szSIPI, 0, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIFactor, lRnd, lAmpL)
                End If
                If (Len(szReturn) > 0) Then GoTo SSExit
                If Not STIM.CheckStimulationFile(szR1) Then
                    szReturn = Stimulus(szR1, 1, lEl2, szSIPI, 0, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIFactor, lRnd, lAmpR)
                End If
                If (Len(szReturn) > 0) Then GoTo SSExit

            ' In rhythm mode, half the ITD goes to one ear: the left when Order is 0, otherwise
            ' the right. The second interval swaps the ears. Example: ITD 300 and Order 0 give L
            ' 150/R 0 first, then L 0/R 150.
            Case gexpRhythm
                If (lOrder = 0) Then
                    szL1 = StimFileName("L", lEl1, lITD / 2, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIPeriod, lAmpL, lRnd)
                    szR1 = StimFileName("R", lEl2, 0, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIPeriod, lAmpR, lRnd)
                    If Not STIM.CheckStimulationFile(szL1) Then
                        szReturn = Stimulus(szL1, 0, lEl1, szSIPI, CInt(lITD / 2), lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIFactor, lRnd, lAmpL)
                    End If
                    If (Len(szReturn) > 0) Then GoTo SSExit
                    If Not STIM.CheckStimulationFile(szR1) Then
                        szReturn = Stimulus(szR1, 1, lEl2, szSIPI, 0, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIFactor, lRnd, lAmpR)
                    End If
                    If (Len(szReturn) > 0) Then GoTo SSExit
                Else
                    szL1 = StimFileName("L", lEl1, 0, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIPeriod, lAmpL, lRnd)
                    szR1 = StimFileName("R", lEl2, lITD / 2, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIPeriod, lAmpR, lRnd)
                    If Not STIM.CheckStimulationFile(szL1) Then
                        szReturn = Stimulus(szL1, 0, lEl1, szSIPI, 0, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIFactor, lRnd, lAmpL)
                    End If
                    If (Len(szReturn) > 0) Then GoTo SSExit
                    If Not STIM.CheckStimulationFile(szR1) Then
                        szReturn = Stimulus(szR1, 1, lEl2, szSIPI, CInt(lITD / 2), lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIFactor, lRnd, lAmpR)
                    End If
                    If (Len(szReturn) > 0) Then GoTo SSExit
                End If
        End Select

        Randomize()
        ' A fresh draw is made, so the second interval can differ from the first in its Rnd value.
        lRnd = CInt(Round(objRandomGenerator.NextDouble, MidpointRounding.AwayFromZero))

        ' The mono type has no second interval, so szL2 and szR2 are left untouched.
        Select Case glExpType
            Case gexpITD_Mono_AM_SIPI
            Case gexpITD_Bi_AM_SIPI
                ' The bi type puts the full ITD on the right ear when Order is 0, otherwise on the
                ' left. With Option Strict Off, the Double lITD is converted implicitly to
                ' Stimulus's Integer parameter.
                If (lOrder = 0) Then
                    szL2 = StimFileName("L", lEl1, 0, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIPeriod, lAmpL, lRnd)
                    szR2 = StimFileName("R", lEl2, lITD, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIPeriod, lAmpR, lRnd)
                    If Not STIM.CheckStimulationFile(szL2) Then
                        szReturn = Stimulus(szL2, 0, lEl1, szSIPI, 0, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIFactor, lRnd, lAmpL)
                    End If
                    If (Len(szReturn) > 0) Then GoTo SSExit
                    If Not STIM.CheckStimulationFile(szR2) Then
                        szReturn = Stimulus(szR2, 1, lEl2, szSIPI, lITD, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIFactor, lRnd, lAmpR)
                    End If
                    If (Len(szReturn) > 0) Then GoTo SSExit
                Else
                    szL2 = StimFileName("L", lEl1, lITD, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIPeriod, lAmpL, lRnd)
                    szR2 = StimFileName("R", lEl2, 0, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIPeriod, lAmpR, lRnd)
                    If Not STIM.CheckStimulationFile(szL2) Then
                        szReturn = Stimulus(szL2, 0, lEl1, szSIPI, lITD, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIFactor, lRnd, lAmpL)
                    End If
                    If (Len(szReturn) > 0) Then GoTo SSExit
                    If Not STIM.CheckStimulationFile(szR2) Then
                        szReturn = Stimulus(szR2, 1, lEl2, szSIPI, 0, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIFactor, lRnd, lAmpR)
                    End If
                    If (Len(szReturn) > 0) Then GoTo SSExit
                End If
            Case gexpRhythm
                If (lOrder = 0) Then
                    szL2 = StimFileName("L", lEl1, 0, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIPeriod, lAmpL, lRnd)
                    szR2 = StimFileName("R", lEl2, lITD / 2, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIPeriod, lAmpR, lRnd)
                    If Not STIM.CheckStimulationFile(szL2) Then
                        szReturn = Stimulus(szL2, 0, lEl1, szSIPI, 0, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIFactor, lRnd, lAmpL)
                    End If
                    If (Len(szReturn) > 0) Then GoTo SSExit
                    If Not STIM.CheckStimulationFile(szR2) Then
                        szReturn = Stimulus(szR2, 1, lEl2, szSIPI, CInt(lITD / 2), lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIFactor, lRnd, lAmpR)
                    End If
                    If (Len(szReturn) > 0) Then GoTo SSExit
                Else
                    szL2 = StimFileName("L", lEl1, lITD / 2, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIPeriod, lAmpL, lRnd)
                    szR2 = StimFileName("R", lEl2, 0, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIPeriod, lAmpR, lRnd)
                    If Not STIM.CheckStimulationFile(szL2) Then
                        szReturn = Stimulus(szL2, 0, lEl1, szSIPI, CInt(lITD / 2), lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIFactor, lRnd, lAmpL)
                    End If
                    If (Len(szReturn) > 0) Then GoTo SSExit
                    If Not STIM.CheckStimulationFile(szR2) Then
                        szReturn = Stimulus(szR2, 1, lEl2, szSIPI, 0, lCPP, lSIPIDelay, lModDepth, lSIPIPhase, lAMPeriod, lSIPIFactor, lRnd, lAmpR)
                    End If
                    If (Len(szReturn) > 0) Then GoTo SSExit
                End If
        End Select

' Common exit for success and for every error jump.
SSExit:
        StimSequence = szReturn
    End Function

    ''' <summary>
    ''' Configures one ear's stimulus structure and runs the generation chain; lEar 0 selects the
    ''' left ear and 1 the right. Returns the first error text, or the result of CloseStimulus.
    ''' </summary>
    Public Function Stimulus(ByVal szFileName As String, ByVal lEar As Integer, ByVal lEl As Integer, ByVal szStimType As String, ByVal lITD As Integer, ByVal lCPP As Integer, _
                             ByVal lSIPIDelay As Double, ByVal lMD As Double, ByVal lSIPIPhase As Double, ByVal lAMPeriod As Integer, ByVal lSIPIFactor As Integer, _
                             ByVal blnAM As Integer, ByVal lAmp As Integer) As String
        Dim szReturn As String
        Dim szAmPArray As String, szFmPArray As String

        Select Case lEar

            Case 0

                ' The ear's fitting data must be loaded before anything is written into gstLeft.
                If IsNothing(gfreqParL) Then
                    szReturn = "Settings/Signal: Fitting file values for the left ear are missing. Check Signal tab!"
                    GoTo SPExit
                End If

                gstLeft.szStimFile = szFileName
                gstLeft.freqPar = CopyArray(gfreqParL)

                gstLeft.lElectrode = lEl
                ' Times are converted to ticks of sTimeBase, e.g. a CPP of 100 with an sTimeBase
                ' of 2.5 gives a pulse period of 40. The offset is converted the same way.
                gstLeft.lPulsePeriod = CInt(lCPP / gstLeft.sTimeBase)
                gstLeft.lOffset = CInt(glOffsetL / gstLeft.sTimeBase)
                Select Case glExpType
                    Case gexpITD_Mono_AM_SIPI, gexpITD_Bi_AM_SIPI
                        ' Ramp durations are multiplied by 1000 before dividing, so they are kept
                        ' in a unit 1000 times larger than CPP.
                        gstLeft.lFadeIn = CInt(1000 * gOnRampDur / gstLeft.sTimeBase)
                        gstLeft.lFadeOut = CInt(1000 * gOffRampDur / gstLeft.sTimeBase)
                        ' Electrode numbers are 1-based, so electrode lEl sits at index lEl - 1.
                        ' Only the AM SIPI types set the amplitude here; rhythm mode passes lAmp
                        ' to MatlabStimulus instead.
                        gstLeft.freqPar(lEl - 1).sAmp = lAmp
                    Case gexpRhythm
                        gstLeft.lFadeIn = 0
                        gstLeft.lFadeOut = 0
                End Select
                ' Example: a gStimDur of 0.5 with an sTimeBase of 2.5 gives 1000 * 0.5 / 2.5 = 200
                ' pulses.
                gstLeft.lPulseNr = CInt(1000 * gStimDur / gstLeft.sTimeBase)
                szReturn = NewStimulus(gstLeft)

            Case 1

                If IsNothing(gfreqParR) Then
                    szReturn = "Settings/Signal: Fitting file values for the right ear are missing. Check Signal tab!"
                    GoTo SPExit
                End If

                gstRight.szStimFile = szFileName
                gstRight.freqPar = CopyArray(gfreqParR)

                gstRight.lElectrode = lEl
                gstRight.lPulsePeriod = CInt(lCPP / gstRight.sTimeBase)
                gstRight.lOffset = CInt(glOffsetR / gstRight.sTimeBase)
                Select Case glExpType
                    Case gexpITD_Mono_AM_SIPI, gexpITD_Bi_AM_SIPI
                        gstRight.lFadeIn = CInt(1000 * gOnRampDur / gstRight.sTimeBase)
                        gstRight.lFadeOut = CInt(1000 * gOffRampDur / gstRight.sTimeBase)
                        gstRight.freqPar(lEl - 1).sAmp = lAmp
                    Case gexpRhythm
                        gstRight.lFadeIn = 0
                        gstRight.lFadeOut = 0
                End Select
                gstRight.lPulseNr = CInt(1000 * gStimDur / gstRight.sTimeBase)
                szReturn = NewStimulus(gstRight)

            Case Else
                szReturn = "Unknown ear type. Only 0 and 1 are permitted."
                GoTo SPExit

        End Select

        If Len(szReturn) Then
            GoTo SPExit
        End If

        ' The output status is set to 1 while generating and back to 0 at the end. Every error
        ' jump skips the reset, so after a failure the status stays at 1.
        frmMain.SetOutputStatus(lEar, 1)

        Select Case glExpType
            Case gexpITD_Mono_AM_SIPI, gexpITD_Bi_AM_SIPI
                ' AM Period is passed divided by 1000 and rounded to two decimals, e.g. 400
                ' becomes 0.4.
                szReturn = MatlabStimulus("DualTiming_Stim", "DualTimingLoudness", 0, szStimType, gStimBuffer, 0, lMD, lSIPIFactor, lSIPIDelay, lSIPIPhase, 0, lITD, Round(lAMPeriod / 1000, 2), 0, 0, 0, blnAM)
            Case gexpRhythm
                ' The amplitude is placed in the first slot of an eight-element column vector.
                szAmPArray = "[" & TStr(lAmp) & ";0;0;0;0;0;0;0]" 'vector expected
                szFmPArray = "[" & TStr(blnAM) & ";0;0;0;0;0;0;0]" 'vector expected
                ' 1 - lEar gives the code of the opposite ear, e.g. 1 for the left ear.
                szReturn = MatlabStimulus("RhySeg_Stim", szStimType, lSIPIFactor, lSIPIDelay, lSIPIPhase, lEar, 2 * gStimDur, 1, 1, lMD, lEl, lITD, 1 - lEar, _
                                             Round(lAMPeriod / 1000, 2), Round(lAMPeriod / 1000, 2), szAmPArray, "[0;0;0;0;0;0;0;0]", szFmPArray)
        End Select

        If Len(szReturn) Then
            GoTo SPExit
        End If

        ' Assembly runs only after MatlabStimulus has returned no error.
        szReturn = AssembleStimulus(gblnShowStimulus)

        If Len(szReturn) Then
            GoTo SPExit
        End If

        frmMain.SetOutputStatus(lEar, 0)

        ' CloseStimulus runs last, and its result is returned as is.
        szReturn = CloseStimulus()
SPExit:
        Stimulus = szReturn
    End Function
End Module
