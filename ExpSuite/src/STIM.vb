Option Strict Off
Option Explicit On

''' <summary>The stimulus layer: output devices, the stimulus folder, electric stimuli (.stm).</summary>
Module STIM
    ''' <summary>Output devices.</summary>
    Public Enum GENMODE
        genAcoustical = 0
        genAcousticalUnity = 1
        genAcousticalBeRTA = 2
        genElectricalRIB = 3
        genElectricalNIC = 4
        genElectricalRIB2 = 5
        genVocoder = 6
    End Enum

    ''' <summary>Descriptor of an electric stimulus.</summary>
    Public Structure StimulusParameter
        Public szStimFile As String
        Public freqPar() As FreqParameter
        Public lElectrode As Integer
        Public lPulsePeriod As Integer
        Public sTimeBase As Single
        Public lOffset As Integer
        Public lFadeIn As Integer
        Public lFadeOut As Integer
        Public lPulseNr As Integer
    End Structure

    ''' <summary>Folder where stimuli are written, without trailing backslash.</summary>
    Public WorkDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "ExpSuite")
    Public gstLeft As StimulusParameter = New StimulusParameter With {.sTimeBase = 5}
    Public gstRight As StimulusParameter = New StimulusParameter With {.sTimeBase = 5}

    Public Function CheckStimulationFile(ByVal szFileName As String) As Boolean
        Return False
    End Function

    Public Function NewStimulus(ByRef st As StimulusParameter) As String
        Return ""
    End Function

    Public Function AssembleStimulus(ByVal blnShow As Boolean) As String
        Return ""
    End Function

    Public Function CloseStimulus() As String
        Return ""
    End Function

    Public Function MatlabStimulus(ByVal szFunction As String, ByVal ParamArray varArgs() As Object) As String
        Return ""
    End Function
End Module
