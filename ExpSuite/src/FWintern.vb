Option Strict Off
Option Explicit On

''' <summary>
''' Framework internals: the experiment-type tables, the item list, the data directories, global flags,
''' the start of the program and the calls into the experiment's Events and Result modules.
''' </summary>
Module FWintern
    ''' <summary>Number of experiment types an experiment may define.</summary>
    Public Const MAX_EXPTYPES As Integer = 16

    ''' <summary>Flags of constants and variables.</summary>
    <Flags()> Public Enum VariableFlags
        vfNone = 0
        vfRequired = 1
        vfNumeric = 2
        vfNonNegative = 4
        vfNonZero = 8
        vfInteger = 16
        vfDouble = 32
        vfString = 64
        vfFileName = 128
        vfBounded = 256
        vfMinLimit = 512
        vfMaxLimit = 1024
        vfOptional = 2048
        vfVectorized = 4096
        vfHidden = 8192
        vfDisabled = 16384
    End Enum

    ''' <summary>An experiment constant: one value per session.</summary>
    Public Structure ExpConstant
        Public szName As String
        Public szDescription As String
        Public szUnit As String
        Public Flags As VariableFlags
        Public dMin As Double
        Public dMax As Double
        Public varDefault As Object
        Public varValue As Object
    End Structure

    ''' <summary>An experiment variable: a list of values (varValue is a String array, Nothing when undefined).</summary>
    Public Structure ExpVariable
        Public szName As String
        Public szDescription As String
        Public szUnit As String
        Public Flags As VariableFlags
        Public dMin As Double
        Public dMax As Double
        Public szDefault As String
        Public varValue As Object
    End Structure

    Public gszExpTypeNames() As String
    Public glExpAFC() As Integer
    Public glExpIFC() As Integer
    Public glExpMode() As Integer
    Public gszExpRequestText() As String
    Public gszExpResponseNames() As String

    ''' <summary>The experiment's item list.</summary>
    Public ItemList As clsItemList
    ''' <summary>The experiment's data directories.</summary>
    Public DataDirectory As clsDataDirectory

    ''' <summary>Set by the user to cancel the running command; cleared before each command.</summary>
    Public gblnCancel As Boolean
    Public gblnConnectLeft As Boolean
    Public gblnConnectRight As Boolean
    ''' <summary>True while the settings form is open.</summary>
    Public gblnSettingsForm As Boolean

    ''' <summary>The assembly that holds the experiment's Events and Result modules.</summary>
    Public gasmExperiment As Reflection.Assembly

    ''' <summary>Start of the program.</summary>
    Public Sub Main()
        Application.EnableVisualStyles()
        Dim szErr As String
        Try
            szErr = InitFramework()
        Catch ex As Exception
            szErr = "Loading the experiment failed: " & ex.Message
        End Try
        If Len(szErr) <> 0 Then MsgBox(szErr, MsgBoxStyle.Exclamation)
        Application.Run(frmMain)
    End Sub

    ''' <summary>
    ''' Creates the item list and the data directories, sizes the per-type arrays, loads the options,
    ''' lets the experiment define itself (Events.OnLoad), and loads the last settings if any.
    ''' Returns "" or an error text.
    ''' </summary>
    Public Function InitFramework() As String
        If gasmExperiment Is Nothing Then gasmExperiment = Reflection.Assembly.GetEntryAssembly()
        ' OnLoad may run again: the same item list (bound to frmMain) and data directories start empty.
        If ItemList Is Nothing Then ItemList = New clsItemList Else ItemList.Reset()
        If DataDirectory Is Nothing Then DataDirectory = New clsDataDirectory Else DataDirectory.Clear()
        ReDim gszExpTypeNames(MAX_EXPTYPES - 1)
        ReDim glExpAFC(MAX_EXPTYPES - 1)
        ReDim glExpIFC(MAX_EXPTYPES - 1)
        ReDim glExpMode(MAX_EXPTYPES - 1)
        ReDim gszExpRequestText(MAX_EXPTYPES - 1)
        ReDim gszExpResponseNames(MAX_EXPTYPES - 1)
        Dim szErr As String = INIOptions.LoadOptions()
        CallExp("Events", "OnLoad")
        INISettings.SetDefaults()
        If Len(INIOptions.gszLastSettings) <> 0 AndAlso IO.File.Exists(INIOptions.gszLastSettings) Then
            Dim szLoad As String = INISettings.LoadSettings(INIOptions.gszLastSettings)
            If Len(szLoad) = 0 Then CallExp("EventsSettings", "OnSet")
            szErr = Trim(szErr & " " & szLoad)
        End If
        Return szErr
    End Function

    ''' <summary>
    ''' Calls szMember of the experiment's module szModule ("Events" or "Result") with the arguments in varArgs;
    ''' ByRef arguments are copied back into varArgs. Missing trailing optional arguments take their defaults.
    ''' Returns the member's result, Nothing when the module or member does not exist.
    ''' </summary>
    Public Function CallExpArgs(ByVal szModule As String, ByVal szMember As String, ByRef varArgs() As Object) As Object
        If gasmExperiment Is Nothing Then Return Nothing
        Dim t As Type = gasmExperiment.GetType("ExpSuite." & szModule, False, True)
        If t Is Nothing Then Return Nothing
        Dim mi As Reflection.MethodInfo = t.GetMethod(szMember, Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.IgnoreCase)
        If mi Is Nothing Then Return Nothing
        Dim pars() As Reflection.ParameterInfo = mi.GetParameters()
        If varArgs Is Nothing Then varArgs = New Object() {}
        Dim args(pars.Length - 1) As Object
        For lX As Integer = 0 To pars.Length - 1
            If lX < varArgs.Length Then
                args(lX) = varArgs(lX)
            ElseIf pars(lX).HasDefaultValue Then
                args(lX) = pars(lX).DefaultValue
            End If
            Dim tPar As Type = pars(lX).ParameterType
            If tPar.IsByRef Then tPar = tPar.GetElementType()
            If args(lX) IsNot Nothing AndAlso tPar.IsEnum AndAlso Not args(lX).GetType() Is tPar Then
                args(lX) = [Enum].ToObject(tPar, args(lX))
            ElseIf args(lX) Is Nothing AndAlso tPar.IsValueType Then
                args(lX) = Activator.CreateInstance(tPar)
            End If
        Next
        Dim varRet As Object
        Try
            varRet = mi.Invoke(Nothing, args)
        Catch ex As Reflection.TargetInvocationException
            Throw ex.InnerException
        End Try
        For lX As Integer = 0 To Math.Min(varArgs.Length, args.Length) - 1
            varArgs(lX) = args(lX)
        Next
        Return varRet
    End Function

    ''' <summary>Calls szMember of the experiment's module szModule with ByVal arguments.</summary>
    Public Function CallExp(ByVal szModule As String, ByVal szMember As String, ByVal ParamArray varArgs() As Object) As Object
        Return CallExpArgs(szModule, szMember, varArgs)
    End Function

    ''' <summary>
    ''' High-precision wait. WaitHP(t, 0) stores the current time in t; WaitHP(t, ms) waits, pumping messages,
    ''' until ms milliseconds after the time in t. Returns True when the wait was cancelled (gblnCancel).
    ''' </summary>
    Public Function WaitHP(ByRef lTimer As Long, ByVal lMilliseconds As Integer) As Boolean
        If lMilliseconds = 0 Then
            lTimer = Stopwatch.GetTimestamp()
            Return gblnCancel
        End If
        Dim lEnd As Long = lTimer + CLng(lMilliseconds) * Stopwatch.Frequency \ 1000
        Do While Stopwatch.GetTimestamp() < lEnd
            Application.DoEvents()
            If gblnCancel Then Return True
            Dim lLeft As Long = (lEnd - Stopwatch.GetTimestamp()) * 1000 \ Stopwatch.Frequency
            If lLeft > 2 Then Threading.Thread.Sleep(1)
        Loop
        Application.DoEvents()
        Return gblnCancel
    End Function
End Module
