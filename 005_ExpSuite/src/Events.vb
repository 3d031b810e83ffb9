' Defines three adaptive two-alternative experiment types, named pitch, ITD lateralization and
' level discrimination, and runs them. OnLoad fills the per-type tables, item-list columns,
' constants, variables and settings callbacks. OnCreateItemList expands the variable value lists
' into one item row per combination. OnStimulateSelected, OnCreateAllStimuli and OnStimulateAll
' create and play stimuli outside a run, and OnStartExperiment runs the weighted up/down staircase
' one trial at a time. All methods share the global ItemList, INISettings and gblnCancel; the type
' index INISettings.glExpType (0, 1 or 2) selects the branch each one takes, and the staircase
' reads its trial history back from space-separated item columns.
Imports ExpSuite.FWintern

Friend Module Events
    Public Sub OnLoad()

        ' Type 0 has two alternatives (glExpAFC) in one interval (glExpIFC). OnExpShow passes
        ' both, with glExpMode, to frmExp.Init, and the response loops in OnStartExperiment accept
        ' the indices 0 to glExpAFC - 1, here 0 and 1.
        gszExpTypeNames(0) = "Pitch - Adaptive (weighted-up/down)"
        glExpAFC(0) = 2
        glExpIFC(0) = 1
        glExpMode(0) = 6

        ' OnExpShow splits the response names on ';', so the number of names should match
        ' glExpAFC, which is two for each type. The first name belongs to response index 0, and
        ' the pitch branch scores that index as interval order 1.
        gszExpResponseNames(0) = "↑;↓"
        gszExpRequestText(0) = "Geht der zweite Ton nach oben oder nach unten?"

        ' Type 1 uses the same two-alternative layout with another frame mode. OnStartExperiment
        ' turns its response index into a direction, so the first name (left arrow) pairs with -1
        ' and the second with +1.
        gszExpTypeNames(1) = "ITD - Adaptive (weighted-up/down)"
        glExpAFC(1) = 2
        glExpIFC(1) = 1
        glExpMode(1) = 0

        gszExpResponseNames(1) = "←;→"
        gszExpRequestText(1) = "Wandert der Ton nach links oder rechts?"

        ' Type 2 scores each answer against the randomly chosen interval of the louder tone
        ' (ord_m), not against the interval order.
        gszExpTypeNames(2) = "Level Discrimination – Adaptive (weighted up/down)"
        glExpAFC(2) = 2
        glExpIFC(2) = 1
        glExpMode(2) = 3

        gszExpResponseNames(2) = "LEISER;LAUTER"
        gszExpRequestText(2) = "Ist der ZWEITE Ton leiser oder lauter als der erste?"

        ' The column layout defines what each item row holds. Later code addresses columns by name
        ' string through Item and AppendToItem, so renaming a column here needs the same change at
        ' every lookup in this module.
        With ItemList
            .Reset()
            .AddCol("Index", clsItemList.ItemListFlags.ifIndex, "", 0, 0)

            ' Input columns are filled by OnCreateItemList. When ifMinLimit and ifMaxLimit are
            ' set, the last two arguments give the allowed range, for example Center from 30 to
            ' 12000 Hz, which matches the limits of the Center variable defined further down.
            .AddCol("Center", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifMinLimit Or clsItemList.ItemListFlags.ifMaxLimit, "Hz", 30, 12000)
            .AddCol("Q", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifMinLimit Or clsItemList.ItemListFlags.ifMaxLimit, "", 1, 300)
            .AddCol("MPhaseJitter", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMinLimit Or clsItemList.ItemListFlags.ifMaxLimit, "0/1/2", 0, 2)
            .AddCol("LevT", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifMinLimit Or clsItemList.ItemListFlags.ifMaxLimit, "dB FS", -100, 0)
            .AddCol("T_dur", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifMinLimit Or clsItemList.ItemListFlags.ifMaxLimit, "s", 0.01, 5)
            .AddCol("rampT", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifMinLimit Or clsItemList.ItemListFlags.ifMaxLimit, "ms", 0, 500)
            .AddCol("F0Roving", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifMinLimit Or clsItemList.ItemListFlags.ifMaxLimit, "0/1", 0, 1)
            .AddCol("TOnly", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifMinLimit Or clsItemList.ItemListFlags.ifMaxLimit, "0/1", 0, 1)
            ' T_diff_Start holds the start of the pitch staircase as a Weber fraction.
            ' OnStartExperiment copies it into s_Diff when an item is still Fresh.
            .AddCol("T_diff_Start", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifMinLimit Or clsItemList.ItemListFlags.ifMaxLimit, "Weber fraction", 0.001, 1)

            ' Thr and Std are result columns. OnStartExperiment empties them for a fresh item and
            ' calls Result.CalcGeoMeanStd for the row once the item reaches its reversal limit.
            .AddCol("Thr", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
            .AddCol("Std", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
            ' Vectorized columns grow by one space-separated entry per trial through AppendToItem.
            ' The staircase splits the Correct history on spaces to count the trials so far: with
            ' two answers recorded, UBound of the split is 1.
            .AddCol("Response", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifVectorized, "", 0, 1)
            .AddCol("Correct", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifVectorized, "", 1, 2)

            ' T_diff receives the Weber fraction presented in each pitch trial, rounded to five
            ' decimals, and its last entry is where a resumed item continues. For the level type,
            ' OnCreateItemList writes the value of variable 8 into this column instead.
            .AddCol("T_diff", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifVectorized, "Weber fraction", 0, 0)
            ' F0_vec1, F0_vec2 and TPhase, plus T_vec1 and T_vec2 for types 0 and 2, are emptied
            ' before stimulus creation in OnStimulateSelected and OnCreateAllStimuli. They are
            ' also emptied when a run finds an item Fresh, so a new item starts with empty
            ' vectors.
            .AddCol("F0_vec1", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifVectorized, "", 0, 0)
            .AddCol("F0_vec2", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifVectorized, "", 0, 0)
            .AddCol("T_vec1", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifVectorized, "", 0, 0)
            .AddCol("T_vec2", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifVectorized, "", 0, 0)
            ' ReversalVec gets the tracked value each time correctness changes between consecutive
            ' adaptive trials. Its entry count becomes ReversalCount again when a Processing item
            ' is resumed.
            .AddCol("ReversalVec", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifVectorized, "", 0, 0)

            .AddCol("TPhase", clsItemList.ItemListFlags.ifVectorized, "", 0, 0)
            ' T_Start_ITD is the ITD start value. OnCreateItemList fills it from variable 8
            ' rounded to a whole number, and a fresh ITD item copies it into ITD_jnd.
            .AddCol("T_Start_ITD", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
            ' T_ITD records the rounded ITD of each trial, and MoveDir records the random
            ' direction (-1 or +1) that was passed to CreateStimulus.
            .AddCol("T_ITD", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifVectorized, "us", 0, 0)
            .AddCol("MoveDir", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifVectorized, "", 0, 0)
            ' For the level type, LevDiff_Start and LevDiff play the same roles: a start value in
            ' dB, then one entry per trial rounded to one decimal.
            .AddCol("LevDiff_Start", clsItemList.ItemListFlags.ifNumeric, "dB", 0, 0)
            .AddCol("LevDiff", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifVectorized, "dB", 0, 0)
            ' OrdLev holds the interval (1 or 2) of the louder tone. A run appends one value per
            ' trial, while OnStimulateSelected overwrites the column with a single value.
            .AddCol("OrdLev", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifVectorized, "", 0, 0)
            ' Description collects error texts, separated by spaces, from stimulus creation,
            ' validation and the staircase limits.
            .AddCol("Description", clsItemList.ItemListFlags.ifString, "", 0, 0)

        End With

        '(User) Result list to display in frmMain
        frmMain.SetResultList("Re-Calc THR & Std;Plot Staircase;Show Results;Test Randomizer")

        '(User) Define experiment constants
        ReDim INISettings.gconstExp(19)
        ' Other code reads constants by position. OnStartExperiment reads index 0 (Trials), 1
        ' (CP), 2 (StepUp), 3 (MaxReversals), 13 (the top of the ITDval range) and 19
        ' (familiarization), so inserting or reordering entries here shifts all of those readings.
        With INISettings.gconstExp(0)
            .szName = "Trials"
            .szDescription = "Maximum trial number of adaptive procedure, not including familiarization trials."
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfInteger Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = 10
            .dMax = 100
            ' Read as lMaxTrialNr. The trial cap adds it to the familiarization count, so
            ' familiarization answers do not use up this budget.
            .varDefault = "80"
        End With
        ' OnStartExperiment turns CP into k = p/(1-p); the default 75 gives k = 0.75/0.25 = 3. The
        ' range includes 100, where 1 - 1 = 0 makes k positive infinity in double arithmetic, so
        ' the downward factor StepUp^(1/k) becomes exactly 1.
        With INISettings.gconstExp(1)
            .szName = "CP"
            .szDescription = "Convergence point of adaptive procedure."
            .szUnit = "%"
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = 50
            .dMax = 100
            .varDefault = "75"
        End With
        With INISettings.gconstExp(2)
            ' StepUp is the factor applied after a wrong answer, and the downward factor is its
            ' k-th root. With the defaults 4 and k = 3, a wrong answer multiplies the pitch
            ' difference by 4 and a correct one divides it by 4^(1/3), about 1.587. For the level
            ' type the same two numbers are subtracted or added in dB instead.
            .szName = "StepUp"
            .szDescription = "Stepsize of upward change in adapt. proc. (factor: e.g. 2)."
            .szUnit = "Factor"
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = 1
            .dMax = 10
            .varDefault = "4"
        End With
        With INISettings.gconstExp(3)
            ' An item finishes as FinishedOK once ReversalCount reaches this value. The level type
            ' also uses the running count to shrink its steps: half from 2 reversals, a quarter
            ' from 4.
            .szName = "MaxReversals"
            .szDescription = "Number of reversals of adaptive procedure."
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfInteger Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = 2
            .dMax = 20
            .varDefault = "8"
        End With
        With INISettings.gconstExp(4)
            ' Only the required, numeric and integer flags are set, so dMin and dMax are left
            ' unset for this constant.
            .szName = "ReversalsCounted"
            .szDescription = "Number of last x reversals used for THR calculation. Value must not be higher than than MaxReversals."
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfInteger
            .varDefault = "6"
        End With
        With INISettings.gconstExp(5)
            .szName = "TPhaseJitter"
            .szDescription = "Uniform T phase jitter: if 0: sine phase: if 2: random value within 2pi range."
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = 0
            .dMax = 2
            .varDefault = "0"
        End With
        With INISettings.gconstExp(6)
            .szName = "MFreqRovRange"
            .szDescription = "Uniform freq. roving of individual M components: if 0: no roving; if 1: 100% roving."
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = 0
            .dMax = 1
            .varDefault = "0"
        End With
        With INISettings.gconstExp(7)
            .szName = "LevM"
            .szDescription = "Masker level."
            .szUnit = "dB FS"
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = -100
            .dMax = 0
            .varDefault = "-35"
        End With
        With INISettings.gconstExp(8)
            .szName = "M_dur"
            .szDescription = "Masker duration."
            .szUnit = "s"
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = 0.1
            .dMax = 5
            .varDefault = "1"
        End With
        With INISettings.gconstExp(9)
            .szName = "rampM"
            .szDescription = "Ramp duration of masker."
            .szUnit = "ms"
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = 0
            .dMax = 500
            .varDefault = "100"
        End With
        With INISettings.gconstExp(10)
            .szName = "Bursts"
            .szDescription = "Number of tone bursts per interval."
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfInteger Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = 1
            .dMax = 10
            .varDefault = "1"
        End With
        With INISettings.gconstExp(11)
            .szName = "gap"
            .szDescription = "Gap duration between bursts."
            .szUnit = "ms"
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = 0
            .dMax = 1000
            .varDefault = "0"
        End With
        With INISettings.gconstExp(12)
            .szName = "hearmode"
            .szDescription = "Hearing mode of M (diotic or binaural). Define as boolean value."
            .szUnit = "0;1"
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfInteger Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = 0
            .dMax = 1
            .varDefault = "1"
        End With
        With INISettings.gconstExp(13)
            ' For the ITD type, OnStartExperiment uses the top of this range as the ceiling. An
            ' item ends with an error once the tracked ITD is strictly greater than it.
            .szName = "ITDval"
            .szDescription = "ITD of masker."
            .szUnit = "us"
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = 0
            .dMax = 1000
            .varDefault = "0"
        End With
        With INISettings.gconstExp(14)
            .szName = "FreRangeFac"
            .szDescription = "BP filter: Factor determining filter bandwidth of M."
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = 0
            .dMax = 0.8
            .varDefault = "0.5"
        End With
        With INISettings.gconstExp(15)
            .szName = "FreqBoundFac"
            .szDescription = "BP-Filter: factor determining frequency ratio of band edges and minimaum of spectral edge."
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = 0
            .dMax = 10
            .varDefault = "4"
        End With
        With INISettings.gconstExp(16)
            .szName = "SpecSlope"
            .szDescription = "Filter Slope of masker harmonic complex."
            .szUnit = "dB/oct"
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = 0
            .dMax = 400
            .varDefault = "48"
        End With
        With INISettings.gconstExp(17)
            .szName = "CritSpac"
            .szDescription = "Minimal spacing between T and M components."
            .szUnit = "Hz"
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = 1
            .dMax = 100
            .varDefault = "3"
        End With
        With INISettings.gconstExp(18)
            .szName = "BackLevOffset"
            .szDescription = "Level Offset between background noise T."
            .szUnit = "dB"
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = -20
            .dMax = 80
            .varDefault = "50"
        End With
        ' Read as lFamTrials in OnStartExperiment, where it shifts the first trial that moves the
        ' track, the first trial that can count a reversal and the trial cap.
        With INISettings.gconstExp(19)
            .szName = "Familiarization Trials"
            .szDescription = "Number of trials to get familiar for each item. These trials will not influence the adaptive staircase, and are ignored for the results. Set to 0 to disable this feature. Trials are not included to constant 'Trials'."
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfInteger Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .dMin = 0
            .dMax = 10
            .varDefault = "2"
        End With

        '(User) Define experiment variables
        '   (values will be set in frmSettings)	
        ReDim INISettings.gvarExp(9)
        ' Variables hold value lists chosen in the settings form. OnCreateItemList reads index 0
        ' to 8 for every type, and index 9 only for the level type, in this order, so the position
        ' here decides which item column each value lands in.
        With INISettings.gvarExp(0)
            .szName = "Center"
            .szDescription = "Target CF."
            .szUnit = "Hz"
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .szDefault = "300"
            .dMin = 30
            .dMax = 12000
        End With
        With INISettings.gvarExp(1)
            .szName = "Q"
            .szDescription = "Q-factor, determining spectral density of M re center frequency; higher value, higher density (Q=1: separ. equals CF; Q=10: separ. equals CF/10)."
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .szDefault = "5"
            .dMin = 1
            .dMax = 300
        End With
        With INISettings.gvarExp(2)
            .szName = "MPhaseJitter"
            .szDescription = "Jitter if masker components: 0: no jitter; 2: full-period jitter."
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .szDefault = "0"
            .dMin = 0
            .dMax = 2
        End With
        With INISettings.gvarExp(3)
            .szName = "LevT"
            .szDescription = "Target level."
            .szUnit = "dB FS"
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .szDefault = "-35"
            .dMin = -100
            .dMax = 0
        End With
        With INISettings.gvarExp(4)
            .szName = "T_dur"
            .szDescription = "Target duration."
            .szUnit = "s"
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .szDefault = "0.4"
            .dMin = 0.01
            .dMax = 5
        End With
        With INISettings.gvarExp(5)
            .szName = "rampT"
            .szDescription = "Ramp duration of target."
            .szUnit = "ms"
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .szDefault = "100"
            .dMin = 0
            .dMax = 500
        End With
        With INISettings.gvarExp(6)
            .szName = "F0Roving"
            .szDescription = "if 1, F0 is randomly selected from pool of F0s (function MaskerSelection); if 0: no roving."
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfInteger Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .szDefault = "0;1"
            .dMin = 0
            .dMax = 1
        End With
        With INISettings.gvarExp(7)
            .szName = "TOnly"
            .szDescription = "Present target only (without masker)."
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfInteger Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .szDefault = "0"
            .szUnit = "0/1"
            .dMin = 0
            .dMax = 1
        End With
        With INISettings.gvarExp(8)
            .szName = "T_diff_Start"
            .szDescription = "Frequency difference at start."
            .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfMinLimit Or VariableFlags.vfMaxLimit
            .szUnit = "Weber fraction"
            .szDefault = "0.06"
            .dMin = 0.001
            .dMax = 1
        End With
        ' The variable is flagged disabled with a default of 5. OnCreateItemList still requires a
        ' value list here for the level type, because its check loop runs up to index 9 and stops
        ' the list on a missing value.
        With INISettings.gvarExp(9)
            .szName = "LevDiff_Start"
            .szDescription = "Level difference of T between intervals at beginning of adaptive procedure."
            .szUnit = "dB"
            .Flags = VariableFlags.vfDisabled
            .szDefault = "5"
        End With

        '(User) Define signal parameters
        INISettings.SignalDefault(0, 10.0!, 30.0!, 25.0!, 125.0!, 0, 0, 21)
        INISettings.SignalDefault(1, 10.0!, 30.0!, 25.0!, 125.0!, 0, 0, 21)

        '(User) Initialize settings form
        '   (assign callback functions)
        frmSettings.SetOnSetCallback(AddressOf EventsSettings.OnSet)
        ' Wires the settings form's load, set, change and experiment-type-change events to the
        ' handlers in EventsSettings.
        frmSettings.SetOnLoadCallback(AddressOf EventsSettings.OnLoad)
        frmSettings.SetOnChangeCallback(AddressOf EventsSettings.OnChange)
        frmSettings.SetOnExpTypeCallback(AddressOf EventsSettings.OnExpTypeChange)

    End Sub

    ''' <summary>
    ''' Prepares frmExp for experiment type lType. It first initializes the form with that type's
    ''' mode and alternative/interval counts, then sets response names, buttons, keys, caption and
    ''' request text, and finally shows the form and resizes it to the stored rectangle. The button
    ''' and key arrays are sized from glExpAFC but only indices 0 and 1 are set, so a type with more
    ''' alternatives needs matching Case entries.
    ''' </summary>
    Sub OnExpShow(ByRef lType As Integer, ByRef rectPos As RECT, Optional ByRef lFlags As frmExp.EXPFLAGS = Nothing)

        Dim vecButtons() As Integer
        Dim vecButtonKeys() As Integer
        Dim szCaption() As String
        Dim szError As String
        Dim vecResponseNames() As String

        '(User) Init frmExp for operation in mode "glExpMode(lType)" with "glExpAFC(lType)" alternatives (AFC) and
        '   "glExpIFC(lType)" intervals (IFC)
        szError = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)
        ' A non-empty string from Init means failure. The sub then leaves before any names,
        ' buttons or keys are set and before the form is shown.
        If Len(szError) <> 0 Then
            MsgBox(szError, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, Nothing)
            Exit Sub
        End If

        '(User) Get response names and set them in frmExp
        '   (response names are defined in OnLoad)
        vecResponseNames = Split(gszExpResponseNames(lType), ";", , CompareMethod.Binary)
        frmExp.SetResponseNames(vecResponseNames, Nothing, Nothing, Nothing)

        '(User) Setup the response buttons in frmExp
        ReDim vecButtons(glExpAFC(lType) - 1)
        Select Case lType
            Case 0, 2 'yes-no-task (nach oben, nach unten, leiser, lauter, etc.)
                vecButtons(0) = 11
                vecButtons(1) = 12
            Case 1 'ITD Task
                vecButtons(0) = 6
                vecButtons(1) = 7
        End Select
        frmExp.SetResponseButtons(vecButtons, 0, 0)

        '(User) Setup the response keys in frmExp
        ReDim vecButtonKeys(glExpAFC(lType) - 1)
        ' Type 2 falls into the same case as type 0, so the level task is also answered with
        ' numeric-pad 8 and 2. An lType outside 0 to 2 never reaches SetResponseKeys.
        Select Case lType
            Case 0, 2 'yes-no-task
                vecButtonKeys(0) = Keys.NumPad8 'Ziffernblock 8 (nach oben)
                vecButtonKeys(1) = Keys.NumPad2 'Ziffernblock 2 (nach unten)
                frmExp.SetResponseKeys(vecButtonKeys, Keys.Space, Keys.Space)
            Case 1 'ITD Task
                vecButtonKeys(0) = Keys.Left 'linke Richtungstaste
                vecButtonKeys(1) = Keys.Right 'rechte Richtungstaste
                frmExp.SetResponseKeys(vecButtonKeys, Keys.Space, Keys.Space)
        End Select

        '(User) Setup visu captions in frmExp
        ReDim szCaption(0)
        ' One visual caption, '!', is set for all types.
        szCaption(0) = "!"
        frmExp.SetVisuCaption(szCaption)

        '(User) Setting requesting text
        frmExp.SetRequestText(gszExpRequestText(lType), System.Drawing.Color.Empty)

        '(User) Show frmExp
        frmExp.Show()

        '(User) Resize frmExp according to "rectPos" which were save in ini-file.
        frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)


    End Sub

    ''' <summary>
    ''' Rebuilds ItemList for the current type as the full cross product of the variable value
    ''' lists, with one row per combination. Success returns 0, the Integer default reached through
    ''' Exit Function. If a needed variable has no value list, a message box is shown and a non-zero
    ''' value is returned. ItemCount is raised by the product before the nested loops write rows 0
    ''' to product - 1.
    ''' </summary>
    Function OnCreateItemList() As Integer

        ' These are loop counters for the nested loops. The ITD case uses vr10 to vr18, and the
        ' level case reuses vr10 as its tenth counter after vr1 to vr9.
        Dim vr1, vr2, vr3, vr4, vr5, vr6, vr7, vr8, vr9 As Integer
        Dim vr10, vr11, vr12, vr13, vr14, vr15, vr16, vr17, vr18 As Integer
        Dim szError As String = ""
        Dim lIndex As Integer
        Dim i As Integer

        With ItemList

            ' ItemCount is later increased by the product rather than assigned, so the final count
            ' builds on whatever count Clear leaves.
            .Clear()
            i = 0

            '(User) Create item list for current experiment type "INISettings.glExpType"
            '   and save it in the "ItemList" Object.

            Select Case INISettings.glExpType

                Case 0 'Pitch
                    ' Each of variables 0 to 8 must have a value list. The first missing one jumps
                    ' to Err with its name before ItemCount changes or any row is written.
                    For i = 0 To 8
                        If INISettings.gvarExp(i).varValue Is Nothing Then
                            szError = "Variable " & INISettings.gvarExp(i).szName & " is not defined. (Settings -> Variables)"
                            GoTo Err
                        End If
                    Next

                    '(User) Set ItemCount to total number of items. 
                    ' ItemCount depends on how many variables are set (via settings-dialog), on how many 
                    ' repeats for each variable are wanted, etc.
                    ' Example: Suppose we have 5 variables (length1-5) and each variable has 3 repeats 
                    ' (length1,2,3=2400, length4,5=100:200:300); then the total number of item is 3^5=243. 
                    ' This 243 items were created automatically if (and only if) you set ItemCount to 243:
                    .ItemCount = .ItemCount + _
                        (UBound(INISettings.gvarExp(0).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(1).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(2).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(3).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(4).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(5).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(6).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(7).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(8).varValue) + 1)


                    '(User) Assign variables to item.
                    ' This will be done for all items automatically:
                    lIndex = 0 '<= initialize index for new item list
                    ' The nested loops run Center outermost and T_diff_Start innermost, so lIndex
                    ' advances fastest over the last variable. Example: Center with 2 values, Q
                    ' with 3 and all others single gives 6 rows. Row 0 is the first Center with
                    ' the first Q, row 1 the first Center with the second Q, and row 3 the second
                    ' Center with the first Q.
                    For vr1 = 0 To UBound(INISettings.gvarExp(0).varValue)
                        For vr2 = 0 To UBound(INISettings.gvarExp(1).varValue)
                            For vr3 = 0 To UBound(INISettings.gvarExp(2).varValue)
                                For vr4 = 0 To UBound(INISettings.gvarExp(3).varValue)
                                    For vr5 = 0 To UBound(INISettings.gvarExp(4).varValue)
                                        For vr6 = 0 To UBound(INISettings.gvarExp(5).varValue)
                                            For vr7 = 0 To UBound(INISettings.gvarExp(6).varValue)
                                                For vr8 = 0 To UBound(INISettings.gvarExp(7).varValue)
                                                    For vr9 = 0 To UBound(INISettings.gvarExp(8).varValue)

                                                        ' INDEX is 1-based while lIndex is the 0-based row.
                                                        ' Each value passes through Val first, so a
                                                        ' non-numeric entry is written as 0.
                                                        .Item(lIndex, "INDEX") = TStr(lIndex + 1)
                                                        .Item(lIndex, "Center") = TStr(Val(INISettings.gvarExp(0).varValue(vr1)))
                                                        .Item(lIndex, "Q") = TStr(Val(INISettings.gvarExp(1).varValue(vr2)))
                                                        .Item(lIndex, "MPhaseJitter") = TStr(Val(INISettings.gvarExp(2).varValue(vr3)))
                                                        .Item(lIndex, "LevT") = TStr(Val(INISettings.gvarExp(3).varValue(vr4)))
                                                        .Item(lIndex, "T_dur") = TStr(Val(INISettings.gvarExp(4).varValue(vr5)))
                                                        .Item(lIndex, "rampT") = TStr(Val(INISettings.gvarExp(5).varValue(vr6)))
                                                        .Item(lIndex, "F0Roving") = TStr(Val(INISettings.gvarExp(6).varValue(vr7)))
                                                        .Item(lIndex, "TOnly") = TStr(Val(INISettings.gvarExp(7).varValue(vr8)))
                                                        ' T_diff_Start is rounded to five decimals, the same
                                                        ' precision a run uses when it appends to T_diff.
                                                        .Item(lIndex, "T_diff_Start") = TStr(Math.Round(Val(INISettings.gvarExp(8).varValue(vr9)), 5))

                                                        lIndex = lIndex + 1
                                                    Next
                                                Next
                                            Next
                                        Next
                                    Next
                                Next
                            Next
                        Next
                    Next

                ' This case uses the same checks and expansion as type 0, with counters vr10 to
                ' vr18. The ninth variable goes to T_Start_ITD instead of T_diff_Start.
                Case 1 'Lateralization
                    For i = 0 To 8
                        If INISettings.gvarExp(i).varValue Is Nothing Then
                            szError = "Variable " & INISettings.gvarExp(i).szName & " is not defined. (Settings -> Variables)"
                            GoTo Err
                        End If
                    Next

                    '(User) Set ItemCount to total number of items. 
                    ' ItemCount depends on how many variables are set (via settings-dialog), on how many 
                    ' repeats for each variable are wanted, etc.
                    ' Example: Suppose we have 5 variables (length1-5) and each variable has 3 repeats 
                    ' (length1,2,3=2400, length4,5=100:200:300); then the total number of item is 3^5=243. 
                    ' This 243 items were created automatically if (and only if) you set ItemCount to 243:
                    .ItemCount = .ItemCount + _
                        (UBound(INISettings.gvarExp(0).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(1).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(2).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(3).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(4).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(5).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(6).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(7).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(8).varValue) + 1)


                    '(User) Assign variables to item.
                    ' This will be done for all items automatically:
                    lIndex = 0 '<= initialize index for new item list
                    For vr10 = 0 To UBound(INISettings.gvarExp(0).varValue)
                        For vr11 = 0 To UBound(INISettings.gvarExp(1).varValue)
                            For vr12 = 0 To UBound(INISettings.gvarExp(2).varValue)
                                For vr13 = 0 To UBound(INISettings.gvarExp(3).varValue)
                                    For vr14 = 0 To UBound(INISettings.gvarExp(4).varValue)
                                        For vr15 = 0 To UBound(INISettings.gvarExp(5).varValue)
                                            For vr16 = 0 To UBound(INISettings.gvarExp(6).varValue)
                                                For vr17 = 0 To UBound(INISettings.gvarExp(7).varValue)
                                                    For vr18 = 0 To UBound(INISettings.gvarExp(8).varValue)

                                                        .Item(lIndex, "INDEX") = TStr(lIndex + 1)
                                                        .Item(lIndex, "Center") = TStr(Val(INISettings.gvarExp(0).varValue(vr10)))
                                                        .Item(lIndex, "Q") = TStr(Val(INISettings.gvarExp(1).varValue(vr11)))
                                                        .Item(lIndex, "MPhaseJitter") = TStr(Val(INISettings.gvarExp(2).varValue(vr12)))
                                                        .Item(lIndex, "LevT") = TStr(Val(INISettings.gvarExp(3).varValue(vr13)))
                                                        .Item(lIndex, "T_dur") = TStr(Val(INISettings.gvarExp(4).varValue(vr14)))
                                                        .Item(lIndex, "rampT") = TStr(Val(INISettings.gvarExp(5).varValue(vr15)))
                                                        .Item(lIndex, "F0Roving") = TStr(Val(INISettings.gvarExp(6).varValue(vr16)))
                                                        .Item(lIndex, "TOnly") = TStr(Val(INISettings.gvarExp(7).varValue(vr17)))
                                                        ' Math.Round without a digit count rounds to a whole
                                                        ' number, with .5 going to the even neighbour in
                                                        ' .NET, so the ITD start is stored as an integer
                                                        ' value.
                                                        .Item(lIndex, "T_Start_ITD") = TStr(Math.Round(Val(INISettings.gvarExp(8).varValue(vr18))))

                                                        lIndex = lIndex + 1
                                                    Next
                                                Next
                                            Next
                                        Next
                                    Next
                                Next
                            Next
                        Next
                    Next

                ' The level type also requires variable 9, which adds a tenth loop level. Variable
                ' 8 is written to T_diff, and variable 9, rounded to one decimal, to
                ' LevDiff_Start.
                Case 2 'Level Discrimination
                    For i = 0 To 9
                        If INISettings.gvarExp(i).varValue Is Nothing Then
                            szError = "Variable " & INISettings.gvarExp(i).szName & " is not defined. (Settings -> Variables)"
                            GoTo Err
                        End If
                    Next

                    '(User) Set ItemCount to total number of items. 
                    ' ItemCount depends on how many variables are set (via settings-dialog), on how many 
                    ' repeats for each variable are wanted, etc.
                    ' Example: Suppose we have 5 variables (length1-5) and each variable has 3 repeats 
                    ' (length1,2,3=2400, length4,5=100:200:300); then the total number of item is 3^5=243. 
                    ' This 243 items were created automatically if (and only if) you set ItemCount to 243:
                    .ItemCount = .ItemCount + _
                        (UBound(INISettings.gvarExp(0).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(1).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(2).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(3).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(4).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(5).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(6).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(7).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(8).varValue) + 1) * _
                        (UBound(INISettings.gvarExp(9).varValue) + 1)


                    '(User) Assign variables to item.
                    ' This will be done for all items automatically:
                    lIndex = 0 '<= initialize index for new item list
                    For vr1 = 0 To UBound(INISettings.gvarExp(0).varValue)
                        For vr2 = 0 To UBound(INISettings.gvarExp(1).varValue)
                            For vr3 = 0 To UBound(INISettings.gvarExp(2).varValue)
                                For vr4 = 0 To UBound(INISettings.gvarExp(3).varValue)
                                    For vr5 = 0 To UBound(INISettings.gvarExp(4).varValue)
                                        For vr6 = 0 To UBound(INISettings.gvarExp(5).varValue)
                                            For vr7 = 0 To UBound(INISettings.gvarExp(6).varValue)
                                                For vr8 = 0 To UBound(INISettings.gvarExp(7).varValue)
                                                    For vr9 = 0 To UBound(INISettings.gvarExp(8).varValue)
                                                        For vr10 = 0 To UBound(INISettings.gvarExp(9).varValue)

                                                            .Item(lIndex, "INDEX") = TStr(lIndex + 1)
                                                            .Item(lIndex, "Center") = TStr(Val(INISettings.gvarExp(0).varValue(vr1)))
                                                            .Item(lIndex, "Q") = TStr(Val(INISettings.gvarExp(1).varValue(vr2)))
                                                            .Item(lIndex, "MPhaseJitter") = TStr(Val(INISettings.gvarExp(2).varValue(vr3)))
                                                            .Item(lIndex, "LevT") = TStr(Val(INISettings.gvarExp(3).varValue(vr4)))
                                                            .Item(lIndex, "T_dur") = TStr(Val(INISettings.gvarExp(4).varValue(vr5)))
                                                            .Item(lIndex, "rampT") = TStr(Val(INISettings.gvarExp(5).varValue(vr6)))
                                                            .Item(lIndex, "F0Roving") = TStr(Val(INISettings.gvarExp(6).varValue(vr7)))
                                                            .Item(lIndex, "TOnly") = TStr(Val(INISettings.gvarExp(7).varValue(vr8)))
                                                            .Item(lIndex, "T_diff") = TStr(Math.Round(Val(INISettings.gvarExp(8).varValue(vr9)), 5))
                                                            .Item(lIndex, "LevDiff_Start") = TStr(Math.Round(Val(INISettings.gvarExp(9).varValue(vr10)), 1))

                                                            lIndex = lIndex + 1
                                                        Next
                                                    Next
                                                Next
                                            Next
                                        Next
                                    Next
                                Next
                            Next
                        Next
                    Next


            End Select

            ' Success leaves here with the default return value 0 and skips the message box.
            Exit Function
' The error exit shows szError, or the row index if szError is empty, and returns lIndex. lIndex
' is raised to at least 1 so the error return stays distinct from the 0 returned on success.
Err:
            If Len(szError) = 0 Then
                szError = TStr(lIndex)
            End If
            MsgBox(szError, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "Create Item List")

            If lIndex = 0 Then
                lIndex = 1
            End If

            Return lIndex
        End With
    End Function

    '(User) Ausgabe des Stimulus durch Sendung der SignalSvr Eingabebefehle
    '-Input:    lRow    aktuell ausgewaehlter Reiz, der stimuliert werden soll
    '                   (per Mausklick aus Itemliste ausgewaehlt)
    '           lTO     Overlay for data output              
    '           szLeft, szRight: signal names for left and right channel
    '-Output:   error message or empty string
    Function OnStimulateSelected(ByRef lRow As Integer, ByRef lTO As Integer, ByRef szLeft As String, ByRef szRight As String) As String
        Dim szError As String = ""
        Dim lSignalDuration As Integer
        Dim lPreviousVisu As Long
        Dim rndGen As Random

        Dim ord As Integer
        Dim ordLev As Integer ' ordinal position of louder stimulus (in couterbalanced order for level paradigms)
        Dim rndValue As Double

        ' A new Random seeded from a fresh GUID's hash is created on each call, so each call draws
        ' its own order independently of the clock.
        rndGen = New Random(System.Guid.NewGuid.GetHashCode)

        With ItemList

            ordLev = 0
            ' Types 0 and 2 draw ord and ordLev as 1 or 2 with equal chance: a value above 0.5
            ' gives 2, anything else gives 1. Type 1 draws ord as -1 or +1 and leaves ordLev at 0.
            Select Case INISettings.glExpType
                Case 0, 2
                    rndValue = rndGen.NextDouble
                    If rndValue > 0.5 Then
                        ord = 2
                    ElseIf rndValue <= 0.5 Then
                        ord = 1
                    End If
                    rndValue = rndGen.NextDouble
                    If rndValue > 0.5 Then
                        ordLev = 2
                    ElseIf rndValue <= 0.5 Then
                        ordLev = 1
                    End If
                Case 1
                    ord = If(rndGen.Next(0, 2) = 0, -1, 1)
            End Select

            ' These columns are emptied before CreateStimulus runs, so the row shows no leftovers
            ' from an earlier stimulus.
            .Item(lRow, "F0_vec1") = ""
            .Item(lRow, "F0_vec2") = ""
            .Item(lRow, "TPhase") = ""

            Select Case INISettings.glExpType
                Case 0
                    .Item(lRow, "T_vec1") = ""
                    .Item(lRow, "T_vec2") = ""
                Case 2
                    .Item(lRow, "T_vec1") = ""
                    .Item(lRow, "T_vec2") = ""
                    ' The drawn louder position becomes the whole OrdLev content here, and for
                    ' type 1 the direction becomes the whole MoveDir content, replacing any run
                    ' history stored in those columns.
                    .Item(lRow, "OrdLev") = TStr(ordLev)
                Case 1
                    .Item(lRow, "MoveDir") = TStr(ord)
            End Select

            '(User) Create stimulus
            szError = CreateStimulus(lRow, ord, szLeft, szRight, ordLev)
            If gblnCancel Then
                GoTo Cancel
            End If
            ' A creation error is also appended to the row's Description before the function
            ' returns it with its prefix.
            If Len(szError) <> 0 Then
                .AppendToItem(lRow, "Description", , " ", szError)
                GoTo Err
            End If

            '(User) Load stimulus
            Call Output.Send("/DAC/SetVol/*", 100)

            '(User) Get duration of stimuli in total (used for timeout limit) = length of longest stimulus
            lSignalDuration = 0
            ' lTO is ByRef and grows by the duration read from the left channel's wav file in
            ' STIM.WorkDir. The WaitForReady timeout below is therefore twice the sum of the
            ' caller's starting value and this duration.
            lTO = lTO + Output.GetStimulusDuration(STIM.WorkDir & "\" & szLeft & ".wav", lSignalDuration)

            '(User) Load stimulus into playback buffers
            szError = Output.LoadStimulationFile(szLeft, szRight, 0, 0)
            ' WaitHP is called with 0 right after loading and its return value is ignored. A True
            ' return from the following call is treated as cancel.
            Call WaitHP(lPreviousVisu, 0)
            If Len(szError) <> 0 Then
                GoTo Err
            End If
            '(User) wait before starting stimulation
            If WaitHP(lPreviousVisu, INISettings.glPreStimBreak) Then
                GoTo Cancel
            End If

            '(User) Stimulate RP2 -- attention: never change the follwoing lines -------
            frmMain.SetOutputStatus(0, 2) '(r) Ensure that stimulation of channel 0 has not been prohibited 
            frmMain.SetOutputStatus(1, 2)   '(r) Ensure that stimulation of channel 1 has not been prohibited

            '(User) Informative Ausgabe im Statusfeld des frmMain Fensters
            If gblnCancel Then
                ' A cancel at this point jumps past the stop command straight to muting, because
                ' playback is only started further down.
                frmMain.SetStatus("Stimulation canceled")
                GoTo EndPlay
            End If

            '(User) Starting stimulation:
            ' All sound as defined in the playback buffers will be stimulated now:
            szError = Output.StartStimulation(False)
            If Len(szError) <> 0 Then
                GoTo Err
            End If
            '(User) Wait for data output to stop
            frmMain.SetStatus("Stimulation in process - Please wait...")
            szError = Output.WaitForReady(2 * lTO, 0)
            If Len(szError) <> 0 Then
                GoTo Err
            End If
            ' The channel status goes back to 0 only after a completed, uncancelled playback.
            ' After a cancel it keeps the value 2 set before starting.
            If gblnCancel Then
                frmMain.SetStatus("Stimulation canceled")
            Else
                frmMain.SetOutputStatus(0, 0) '(w) Reset stimulation status of channel 0 to normal stimulation
                frmMain.SetOutputStatus(1, 0) '(w) Reset stimulation status of channel 1 to normal stimulation
            End If
' Cancel and normal completion both stop playback here and then fall through to muting. Both
' return an empty string, so callers see a cancel only through gblnCancel.
Cancel:

            '(User) Stop playback and rewind to start to ensure that no data is going to go out to the audio output
            Call Output.Send("/Play/Stop/*")
        End With
EndPlay:

        ' Output is muted at the end of every path that passes through EndPlay.
        Call Output.Send("/DAC/SetVol/*", 0)

        OnStimulateSelected = ""
        Exit Function
' Errors leave through here with the message prefixed by 'Stimulate Selected Item: '.
Err:
        OnStimulateSelected = "Stimulate Selected Item: " & szError
        Exit Function
    End Function

    '(User) Fill all items (event after fill all button click)
    '-Input:    void
    '-Output:   void
    Sub OnCreateAllStimuli()
        Dim szError As String = ""
        Dim i As Integer
        Dim szLeft As String = ""
        Dim szRight As String = ""
        Dim ord As Integer
        Dim ord2 As Integer

        ' For each row, creates every stimulus variant a run can request: both interval orders for
        ' pitch, the four combinations of interval order and louder position for level, and both
        ' directions for ITD. The first error stops the whole loop; it is appended to that row's
        ' Description and shown in a message box, and later rows are not processed.
        With ItemList
            For i = 0 To .ItemCount - 1
                ' The current item follows the loop, so ItemIndex points at the row being created.
                .ItemIndex = i
                '(User) clear fields with dyn. content before new content is created
                .Item(i, "F0_vec1") = ""
                .Item(i, "F0_vec2") = ""
                .Item(i, "TPhase") = ""

                Select Case INISettings.glExpType
                    Case 0
                        .Item(i, "T_vec1") = ""
                        .Item(i, "T_vec2") = ""

                        For ord = 1 To 2
                            '(User) Create stimulus
                            szError = CreateStimulus(i, ord, szLeft, szRight, -1)
                            If Len(szError) > 0 Then
                                .AppendToItem(i, "Description", , " ", szError)
                                GoTo Err
                            End If
                        Next '(For - intervall-varibale "ord")

                    Case 2
                        .Item(i, "T_vec1") = ""
                        .Item(i, "T_vec2") = ""

                        For ord = 1 To 2
                            For ord2 = 1 To 2

                                '(User) Create stimulus
                                szError = CreateStimulus(i, ord, szLeft, szRight, ord2)
                                If Len(szError) > 0 Then
                                    .AppendToItem(i, "Description", , " ", szError)
                                    GoTo Err
                                End If

                            Next '(For - loud/loud, quite/loud, loud/quite, quite/quite-variable "ord2")
                        Next '(For - intervall-varibale "ord")

                    Case 1
                        ' ITD rows empty MoveDir and then create the -1 and +1 directions one
                        ' after the other.
                        .Item(i, "MoveDir") = ""

                        '(User) Create stimulus
                        szError = CreateStimulus(i, -1, szLeft, szRight, -1)
                        If Len(szError) > 0 Then
                            .AppendToItem(i, "Description", , " ", szError)
                            GoTo Err
                        End If
                        szError = CreateStimulus(i, 1, szLeft, szRight, -1)
                        If Len(szError) > 0 Then
                            .AppendToItem(i, "Description", , " ", szError)
                            GoTo Err
                        End If
                End Select

                ' DoEvents lets the UI process input between rows, which is how a cancel request
                ' can reach gblnCancel during this loop.
                Application.DoEvents()

                '(User) Cancel this process:(e.g. Return value of function is not checked at it's call):
                If gblnCancel Then
                    szError = "Creating canceled"
                    GoTo Err
                End If

                ' Progress is given in percent of rows finished. Example: after row index 4 of 10
                ' rows, (4 + 1) / 10 * 100 = 50.
                frmMain.SetProgressbar((i + 1) / .ItemCount * 100)

            Next
        End With

        frmMain.SetStatus("All stimuli created.")

        Exit Sub
Err:
        ' A cancel also ends here, so it appears in the same critical message box as a creation
        ' error.
        MsgBox(szError, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "Create All Stimuli")

    End Sub

    '(User) Stimulate all items (event after stimulate all items button click)
    '-Input:    void
    '-Output:   void
    Sub OnStimulateAll()

        Dim i As Integer
        Dim lTO As Integer
        Dim szError As String
        Dim szLeft As String = ""
        Dim szRight As String = ""

        ' Plays every row in turn through OnStimulateSelected, which draws a new random order for
        ' each row. lTO is declared once and passed by reference, so each call adds its stimulus
        ' duration to the value left by the rows before it.
        With ItemList

            For i = 0 To .ItemCount - 1
                .ItemIndex = i

                szError = OnStimulateSelected(i, lTO, szLeft, szRight)

                If Len(szError) > 0 Then
                    GoTo Err
                End If

                ' OnStimulateSelected returns an empty string on cancel, so the flag checked after
                ' DoEvents is what stops this loop.
                Application.DoEvents()

                '(User) Cancel this process:(e.g. Return value of function is not checked at it's call):
                If gblnCancel Then
                    MsgBox("Stimulation canceled", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, Nothing)
                    Exit Sub
                End If

                frmMain.SetProgressbar((i + 1) / .ItemCount * 100)
            Next

            frmMain.SetStatus("All items stimulated.")

        End With

        Exit Sub
Err:
        MsgBox(szError, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "Create All Stimuli")

    End Sub

    '(User) Start experiment (function will be called from "OnStart" method of Event Module FET.)
    '-Input:    lRow    recently selected item row-number in item-list
    '-Output:   error message or empty string
    Function OnStartExperiment(ByRef lRow As Integer) As String
        ' ord holds the pitch interval order; ord_t and ord_m hold the level type's interval order
        ' and louder position.
        Dim ord, ord_t, ord_m As Integer
        ' doOnce starts as False, so the gamepad check runs only before the first trial of a call.
        ' Later start presses skip it.
        Dim doOnce As Boolean

        Dim szError As String
        Dim varResponse As Integer
        Dim lTOAssign As Integer
        Dim szStimNameLeft As String = ""
        Dim szStimNameRight As String = ""

        szError = ""
        Dim vecTemp() As String
        Dim vecTemp2() As String
        ' -999999 and -1 (for s_Diff and ITD_jnd) mean "not loaded for the current
        ' item". Each place that finishes an item sets them back, so the next item starts from
        ' its start value or its stored history.
        Dim LevDiff As Double = -999999
        Dim s_Diff As Double = -1

        Dim lSignalDuration As Integer
        ' The request text for the current type is shown in black. The form then switches to its
        ' blank and start screens with responses disabled until the trial loop enables them.
        frmExp.SetRequestText(gszExpRequestText(INISettings.glExpType), System.Drawing.Color.Black)
        frmExp.ShowBlankScreen(INISettings.gblnExpOnTop)
        frmExp.DisableResponse()
        frmExp.ShowStartScreen()

        '       Setup progress in frmExp form
        'First call of "SetProgress" with "lProgressValue"=0 => set maximum of progress bars
        'in frmExp
        frmExp.SetProgress(0, "")
        'Setup progress bar in frmMain
        frmMain.SetProgressbar(0)

        Dim lTime As Long

        '(User) Initialize measurement
        ' => Audio output level will always be maximum. The appropriate loundness level
        'to play is determined by the curve amplitude values of the stimuli
        Call Output.Send("/DAC/SetVol/*", 100)

        ' Randomize seeds the VB Rnd generator. The interval and direction draws below use their
        ' own Random objects seeded from GUID hashes.
        Randomize()

        '(User) Start adaptive procedure experiment
        '       get variables (& cast their values from string to double/integer)
        With ItemList

            ' Constants are read by position (see OnLoad) and converted with Val, so non-numeric
            ' text becomes 0.
            Dim lMaxTrialNr As Integer = CInt(Val(INISettings.gconstExp(0).varValue))
            Dim lFamTrials As Integer = CInt(Val(INISettings.gconstExp(19).varValue))
            Dim ThrPoint As Double = Val(INISettings.gconstExp(1).varValue)
            ' k is the ratio p/(1-p) for the convergence point. CP 75 gives 3, and CP 50 gives 1,
            ' which makes the up and down factors equal.
            Dim k As Double = ThrPoint / 100 / (1 - ThrPoint / 100)
            Dim lMaxReversals As Integer = CInt(Val(INISettings.gconstExp(3).varValue))
            ' ReversalCount carries the count across the trials of one item in this local. It is
            ' rebuilt from ReversalVec when a Processing item is resumed.
            Dim ReversalCount = 0
            Dim stepSizeW As Double = Val(INISettings.gconstExp(2).varValue)
            ' stepSizeFac is the k-th root of the up factor. In log terms, k correct steps down
            ' then balance one wrong step up, so the track settles where correct answers are k
            ' times as frequent as wrong ones, which is the CP. With the defaults it is 4^(1/3),
            ' about 1.587.
            Dim stepSizeFac As Double = stepSizeW ^ (1 / k)
            Dim ITD_jnd As Double = -1

            '       Setup MemoBox in frmMain form: Status
            frmMain.SetStatus("Experiment started.")

            'Select first item in item list:
            .ItemIndex = lRow

            '       Set column width
            .SetOptimalColWidth()

            '       Start sequence of trials
            Do
                '1) IfEscape has been pressed by user during last trial:
                ' => Cancel entire process now
                If gblnCancel Then
                    GoTo Canceled
                End If

                ' Each pass runs one trial for the item at ItemIndex. Progress within an item
                ' lives in s_Diff, ITD_jnd, LevDiff and ReversalCount plus the item's columns, and
                ' the loop ends when NextItem(1, -1) returns True.
                Select Case INISettings.glExpType

                    Case 0 'Pitch
                        ' A Fresh item clears every result and history column and starts from
                        ' T_diff_Start. A Processing item met while s_Diff is -1, such as one left
                        ' Processing by an earlier call, reloads the last T_diff entry and counts
                        ' the ReversalVec entries as reversals. Any other combination keeps the
                        ' current locals, which is the normal case from an item's second trial on.
                        If .ItemStatus(.ItemIndex) = clsItemList.Status.Fresh Then
                            .Item(ItemList.ItemIndex, "RESPONSE") = ""
                            .Item(ItemList.ItemIndex, "CORRECT") = ""
                            .Item(ItemList.ItemIndex, "T_diff") = ""
                            .Item(ItemList.ItemIndex, "F0_vec1") = ""
                            .Item(ItemList.ItemIndex, "F0_vec2") = ""
                            .Item(ItemList.ItemIndex, "T_vec1") = ""
                            .Item(ItemList.ItemIndex, "T_vec2") = ""
                            .Item(ItemList.ItemIndex, "ReversalVec") = ""
                            .Item(ItemList.ItemIndex, "TPhase") = ""
                            .Item(ItemList.ItemIndex, "Thr") = ""
                            .Item(ItemList.ItemIndex, "Std") = ""

                            'Fresh value for row T_diff
                            s_Diff = Val(.Item(ItemList.ItemIndex, "T_diff_Start"))
                            ReversalCount = 0
                        ElseIf .ItemStatus(.ItemIndex) = clsItemList.Status.Processing And s_Diff = -1 Then
                            vecTemp2 = Split(.Item(ItemList.ItemIndex, "T_diff"), " ", , CompareMethod.Binary)
                            ' If T_diff is empty, Split yields one empty entry and Val gives 0,
                            ' which the positivity check below turns into an item error.
                            s_Diff = Val(vecTemp2(UBound(vecTemp2)))
                            If Trim(.Item(ItemList.ItemIndex, "ReversalVec")) = "" Then
                                ReversalCount = 0
                            Else
                                vecTemp = Split(.Item(ItemList.ItemIndex, "ReversalVec"), " ", , CompareMethod.Binary)
                                ReversalCount = vecTemp.Length
                            End If
                        End If

                        ' The item is marked Processing before the start screen, so a cancel from
                        ' here on leaves it resumable by the branch above, because Canceled does
                        ' not change the status.
                        .ItemStatus(.ItemIndex) = clsItemList.Status.Processing

                        '(User) Start presentation of item:
                        ' Chose randomly either first or second intervall as reference interval.
                        Randomize()
                        ' The interval order ord is 1 or 2 with equal chance. The answer is scored
                        ' correct when the 1-based button index equals it.
                        Dim rndGen = New Random(System.Guid.NewGuid.GetHashCode)

                        Dim rndValue = rndGen.NextDouble()
                        If rndValue > 0.5 Then
                            ord = 2
                        ElseIf rndValue <= 0.5 Then
                            ord = 1
                        End If

                        frmMain.SetStatus("Waiting for subject...")
                        ' This gate loop waits for a start-screen press (Istart or Inext) or a
                        ' cancel. On the first trial of a call it asks HUI.IsModeEnabled; while
                        ' that returns 1, it plays the error sound, shows the prompt to turn
                        ' gamepad mode off and waits again. Once doOnce is True, the loop exits
                        ' after the first press.
                        Do
                            Call frmExp.EnableResponse(False)

                            '2) Wait for subject response (check for cancel (esc) pressed)
                            varResponse = frmExp.MButton.Iblank
                            ' Leaves on Istart, Inext or Icancel or on cancel. Icancel is handled
                            ' exactly like a cancel.
                            Do
                                Call Application.DoEvents()
                                frmExp.GetResponse(varResponse)
                            Loop Until varResponse = frmExp.MButton.Istart Or varResponse = frmExp.MButton.Icancel Or varResponse = frmExp.MButton.Inext Or gblnCancel
                            frmExp.DisableResponse()

                            If gblnCancel Then
                                GoTo Canceled
                            ElseIf varResponse = frmExp.MButton.Icancel Then
                                GoTo Canceled
                            Else
                                'Response obtained
                            End If

                            '          Check if experimenter tends to activate gamepad
                            Dim iGamepad = 1
                            If doOnce = False Then
                                ' szError is passed to IsModeEnabled and set to an empty string
                                ' right after the loop, so whatever it holds then is dropped.
                                iGamepad = HUI.IsModeEnabled(szError)
                            Else
                                Exit Do
                            End If

                            If iGamepad = 1 Then
                                '3) Gamepad enabled
                                PlayWaveOnError()
                                frmExp.ShowStartScreen("Gamepad MODE bitte deaktivieren!" & vbCrLf & "Danach bitte erneut auf Start drücken!")
                            Else
                                Exit Do
                            End If
                        Loop
                        doOnce = True
                        szError = ""
                        ' All missing inputs are collected into one message instead of stopping at
                        ' the first, and a non-positive s_Diff is reported too, so one Description
                        ' entry can list several problems.
                        If Trim(.Item(ItemList.ItemIndex, "Center")) = "" Then
                            szError = szError & "Center must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "Q")) = "" Then
                            szError = szError & "Q must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "MPhaseJitter")) = "" Then
                            szError = szError & "MPhaseJitter must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "LevT")) = "" Then
                            szError = szError & "LevT must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "T_dur")) = "" Then
                            szError = szError & "T_dur must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "rampT")) = "" Then
                            szError = szError & "rampT must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "F0Roving")) = "" Then
                            szError = szError & "F0Roving must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "TOnly")) = "" Then
                            szError = szError & "TOnly must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "T_diff_Start")) = "" Then
                            szError = szError & "T_diff_Start must not be empty. "
                        End If
                        If s_Diff <= 0 Then
                            szError = szError & "T_diff must be a positive numeric value. "
                        End If

                        szError = Trim(szError)

                        If gblnCancel Then
                            GoTo Canceled
                        ElseIf szError <> "" Then
                            .AppendToItem(ItemList.ItemIndex, "Description", , " ", szError)
                            frmMain.SetStatus("Item " & TStr(ItemList.ItemIndex) & ": " & szError)
                            ' gblnWaitAfterBreak is set to True on each path that finishes an item
                            ' inside the pitch branch.
                            .ItemStatus(ItemList.ItemIndex, szError) = clsItemList.Status.FinishedError
                            szError = Nothing
                            frmExp.ShowNextScreen("Nächster Ton...", System.Drawing.Color.Black, False)
                            ReversalCount = 0
                            s_Diff = -1
                            gblnWaitAfterBreak = True
                        Else
                            frmExp.ShowStimScreen(frmExp.MButton.Istart, 0)
                            frmExp.DisableResponse()

                            Call WaitHP(lTime, 0)

                            ' The presented value is appended to T_diff before the stimulus is
                            ' created, so T_diff gets an entry even when creation then fails. Its
                            ' last entry is where a resumed item continues.
                            .AppendToItem(ItemList.ItemIndex, "T_diff", , " ", TStr(Math.Round(s_Diff, 5)))

                            '6) Prepare stimulus
                            szError = CreateStimulus(ItemList.ItemIndex, ord, szStimNameLeft, szStimNameRight, -1)

                            If gblnCancel Then
                                GoTo Canceled
                            ElseIf Len(szError) <> 0 Then
                                .AppendToItem(ItemList.ItemIndex, "Description", , " ", szError)
                                .ItemStatus(ItemList.ItemIndex, szError) = clsItemList.Status.FinishedError
                                szError = Nothing
                                frmExp.ShowNextScreen("Nächster Ton...", System.Drawing.Color.Black, False)
                                ReversalCount = 0
                                s_Diff = -1
                                gblnWaitAfterBreak = True

                            Else
                                '8) Get duration of created stimulus
                                lSignalDuration = 0
                                ' lTOAssign is the duration read from the left wav file in
                                ' STIM.WorkDir. WaitForReady below allows 1000 more than this.
                                lTOAssign = Output.GetStimulusDuration(STIM.WorkDir & "\" & szStimNameLeft & ".wav", lSignalDuration)

                                'Load stimulus into playback buffers
                                szError = Output.LoadStimulationFile(szStimNameLeft, szStimNameRight, 0, 0)
                                If Len(szError) <> 0 Then
                                    GoTo Err
                                End If

                                'Start stimulation
                                frmMain.SetOutputStatus(0, 3) ' allow normal stimulation
                                frmMain.SetOutputStatus(1, 3) ' allow normal stimulation

                                Application.DoEvents()

                                '11) Check for cancel (esc) pressed, then wait pre stimulus break
                                If WaitHP(lTime, INISettings.glPreStimBreak) Then
                                    GoTo Canceled
                                End If

                                '12) Show empty stimulus screen and wait pre stimulus visualization break
                                frmExp.ShowStimScreen(0, 0)
                                Application.DoEvents()
                                If WaitHP(lTime, INISettings.glPreStimVisu) Then
                                    GoTo Canceled
                                End If

                                '13) Start stimulation
                                frmMain.SetStatus("Starting stimulation. Ord: " & TStr(ord))
                                szError = Output.StartStimulation(False)
                                If Len(szError) <> 0 Then
                                    GoTo Err
                                End If

                                szError = Output.WaitForReady(1000 + lTOAssign, 0)
                                If Len(szError) <> 0 Then
                                    GoTo Err
                                End If

                                If WaitHP(lTime, 0) Then
                                    GoTo Canceled
                                End If

                                '15) Wait post stimuli visualization break
                                If WaitHP(lTime, INISettings.glPostStimVisu) Then
                                    GoTo Canceled
                                End If

                                If gblnCancel Then
                                    GoTo Canceled
                                End If
                                'Show full stimulus screen
                                frmExp.ShowStimScreen(frmExp.MButton.Istart, 0)

                                frmMain.SetOutputStatus(0, 3)
                                frmMain.SetOutputStatus(1, 3)

                                If gblnCancel Then
                                    GoTo Canceled
                                ElseIf Len(szError) <> 0 Then
                                    GoTo Err
                                End If

                                '16) Get response
                                '    Wait for user response
                                '    This will proceed until a response was detected or an escape
                                '    key press was detected (check for cancel)

                                frmMain.SetStatus("Waiting for subject response...")
                                Call frmExp.EnableResponse(False)

                                varResponse = frmExp.MButton.Iblank
                                ' And binds tighter than Or, so the loop ends on a valid index
                                ' (0 to AFC-1), on Icancel, or on cancel. Start-screen codes Istart
                                ' and Inext are ignored here.
                                Do
                                    Call Application.DoEvents()
                                    frmExp.GetResponse(varResponse)
                                Loop Until varResponse >= 0 And _
                                varResponse < glExpAFC(INISettings.glExpType) _
                                Or varResponse = frmExp.MButton.Icancel Or gblnCancel

                                Call frmExp.DisableResponse()

                                If gblnCancel Or varResponse = frmExp.MButton.Icancel Then
                                    GoTo Canceled
                                Else
                                    ' RESPONSE stores the 1-based button number, which is on the
                                    ' same scale as ord.
                                    .AppendToItem(ItemList.ItemIndex, "RESPONSE", , " ", TStr(varResponse + 1))

                                    If varResponse + 1 = ord Then
                                        frmMain.SetStatus("Correct.")
                                        .AppendToItem(ItemList.ItemIndex, "Correct", , " ", "1")
                                        frmExp.ShowNextScreen("Richtig!", System.Drawing.Color.DarkGreen, False)
                                    Else
                                        frmMain.SetStatus("Wrong.")
                                        .AppendToItem(ItemList.ItemIndex, "Correct", , " ", "0")
                                        frmExp.ShowNextScreen("Nicht richtig!", System.Drawing.Color.Red, False)
                                    End If

                                    Call WaitHP(lTime, 0)

                                    ' Correct now includes this trial, so UBound(vecTemp) is the
                                    ' number of answers so far minus one, and every decision below
                                    ' rests on it. With 2 familiarization trials, UBound 0 and 1
                                    ' are familiarization and UBound 2 is the first trial whose
                                    ' answer moves s_Diff.
                                    vecTemp = Split(.Item(ItemList.ItemIndex, "CORRECT"), " ", , CompareMethod.Binary)

                                    ' A reversal is a change between the last two Correct entries.
                                    ' It is counted only once UBound exceeds lFamTrials, so the
                                    ' first adaptive trial is never compared with a
                                    ' familiarization answer. With lFamTrials at 0, reversals can
                                    ' count from the second trial.
                                    If UBound(vecTemp) >= 1 AndAlso _
                                    UBound(vecTemp) > lFamTrials _
                                    Then
                                        If vecTemp(UBound(vecTemp)) <> vecTemp(UBound(vecTemp) - 1) Then
                                            ReversalCount = ReversalCount + 1
                                            .AppendToItem(ItemList.ItemIndex, "ReversalVec", , " ", TStr(Math.Round(s_Diff, 5)))
                                        End If
                                    End If

                                    ' The decisions are exclusive and checked in order: ceiling,
                                    ' reversal limit, familiarization, trial cap, then step. The
                                    ' ceiling test uses the value just presented, so a step that
                                    ' lifts s_Diff past 0.3 is still played once. For example, 0.1
                                    ' after a wrong answer becomes 0.4, is presented, and the item
                                    ' fails after that answer.
                                    If s_Diff >= 0.3 Then
                                        frmMain.SetStatus("T_diff exceeds value of 0.3.")
                                        .AppendToItem(ItemList.ItemIndex, "Description", , " ", "T_diff exceeds value of 0.3.")
                                        .ItemStatus(ItemList.ItemIndex) = clsItemList.Status.FinishedError
                                        gblnWaitAfterBreak = True
                                        frmExp.ShowNextScreen("Nächster Ton...", System.Drawing.Color.Black, False)
                                        s_Diff = -1
                                    ElseIf ReversalCount >= lMaxReversals Then
                                        ' In the pitch branch, reaching the reversal limit is the
                                        ' only path to FinishedOK. Result.CalcGeoMeanStd runs for
                                        ' the row before the inter-stimulus break.
                                        .ItemStatus(ItemList.ItemIndex) = clsItemList.Status.FinishedOK
                                        Call Result.CalcGeoMeanStd(ItemList.ItemIndex)
                                        .SetOptimalColWidth()
                                        '   Re-set reversal counter to zero for the next item
                                        ReversalCount = 0
                                        s_Diff = -1
                                        gblnWaitAfterBreak = True
                                        If WaitHP(lTime, INISettings.glInterStimBreak) Then
                                            GoTo Canceled
                                        End If
                                        frmExp.ShowNextScreen("Nächster Ton...", System.Drawing.Color.Black, False)

                                    ElseIf UBound(vecTemp) < lFamTrials Then
                                        s_Diff = s_Diff 'In easy trials, step size for next interval will be the same
                                    ElseIf UBound(vecTemp) >= (lFamTrials + lMaxTrialNr - 1) Then
                                        .ItemStatus(ItemList.ItemIndex) = clsItemList.Status.FinishedError
                                        .AppendToItem(ItemList.ItemIndex, "Description", , " ", "Maximum number of trials reached (" & TStr(lMaxTrialNr) & ").")
                                        .SetOptimalColWidth()
                                        '   Re-set reversal counter to zero for the next item
                                        ReversalCount = 0
                                        s_Diff = -1
                                        gblnWaitAfterBreak = True
                                        frmExp.ShowNextScreen("Nächster Ton...", System.Drawing.Color.Black, False)
                                    Else
                                        ' Weighted step: a correct answer divides by stepSizeFac
                                        ' and a wrong one multiplies by stepSizeW. With the
                                        ' defaults and s_Diff at 0.06, correct gives about 0.0378
                                        ' and wrong gives 0.24. Any other Correct text leaves the
                                        ' value unchanged.
                                        If Trim(vecTemp(UBound(vecTemp))) = "1" Then
                                            s_Diff = s_Diff / stepSizeFac
                                        ElseIf Trim(vecTemp(UBound(vecTemp))) = "0" Then
                                            s_Diff = s_Diff * stepSizeW
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    Case 1
                        ' The resume logic matches the pitch branch, keyed on ITD_jnd = -1 and the
                        ' T_ITD history.
                        If .ItemStatus(.ItemIndex) = clsItemList.Status.Fresh Then
                            .Item(ItemList.ItemIndex, "RESPONSE") = ""
                            .Item(ItemList.ItemIndex, "CORRECT") = ""
                            .Item(ItemList.ItemIndex, "T_ITD") = ""
                            .Item(ItemList.ItemIndex, "F0_vec1") = ""
                            .Item(ItemList.ItemIndex, "F0_vec2") = ""
                            .Item(ItemList.ItemIndex, "MoveDir") = ""
                            .Item(ItemList.ItemIndex, "ReversalVec") = ""
                            .Item(ItemList.ItemIndex, "TPhase") = ""
                            .Item(ItemList.ItemIndex, "Thr") = ""
                            .Item(ItemList.ItemIndex, "Std") = ""

                            'Fresh Value for Row T_ITD
                            ITD_jnd = Val(.Item(ItemList.ItemIndex, "T_Start_ITD"))
                            ReversalCount = 0
                        ElseIf .ItemStatus(.ItemIndex) = clsItemList.Status.Processing And ITD_jnd = -1 Then
                            vecTemp2 = Split(.Item(ItemList.ItemIndex, "T_ITD"), " ", , CompareMethod.Binary)
                            ITD_jnd = Val(vecTemp2(UBound(vecTemp2)))
                            If Trim(.Item(ItemList.ItemIndex, "ReversalVec")) = "" Then
                                ReversalCount = 0
                            Else
                                vecTemp = Split(.Item(ItemList.ItemIndex, "ReversalVec"), " ", , CompareMethod.Binary)
                                ReversalCount = vecTemp.Length
                            End If
                        End If
                        .ItemStatus(.ItemIndex) = clsItemList.Status.Processing

                        '(User) Start presentation of item:
                        ' Chose randomly the direction of movement.
                        Dim rndGen = New Random(System.Guid.NewGuid.GetHashCode)
                        ' The direction is -1 or +1 with equal chance, because Next(0, 2) returns
                        ' 0 or 1.
                        Dim ord_dir As Integer = If(rndGen.Next(0, 2) = 0, -1, 1)

                        frmMain.SetStatus("Waiting for subject...")
                        ' Unlike types 0 and 2, the ITD branch has no gamepad check, and it sets
                        ' gblnWaitAfterBreak to False after the start press.
                        varResponse = frmExp.MButton.Iblank
                        frmExp.EnableResponse(False)
                        Do
                            '2) Wait for subject response (check for cancel (esc) pressed)
                            Call Application.DoEvents()
                            frmExp.GetResponse(varResponse)
                        Loop Until varResponse = frmExp.MButton.Istart Or varResponse = frmExp.MButton.Icancel Or varResponse = frmExp.MButton.Inext Or gblnCancel

                        gblnWaitAfterBreak = False
                        frmExp.DisableResponse()

                        If gblnCancel Then
                            GoTo Canceled
                        ElseIf varResponse = frmExp.MButton.Icancel Then
                            GoTo Canceled
                        End If

                        szError = ""
                        If Trim(.Item(ItemList.ItemIndex, "Center")) = "" Then
                            szError = szError & "Center must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "Q")) = "" Then
                            szError = szError & "Q must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "MPhaseJitter")) = "" Then
                            szError = szError & "MPhaseJitter must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "LevT")) = "" Then
                            szError = szError & "LevT must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "T_dur")) = "" Then
                            szError = szError & "T_dur must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "rampT")) = "" Then
                            szError = szError & "rampT must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "F0Roving")) = "" Then
                            szError = szError & "F0Roving must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "TOnly")) = "" Then
                            szError = szError & "TOnly must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "T_Start_ITD")) = "" Then
                            szError = szError & "T_Start_ITD must not be empty. "
                        End If
                        ' An ITD_jnd of 0 or below, including a T_Start_ITD stored as 0 after
                        ' rounding, fails the item here.
                        If ITD_jnd <= 0 Then
                            szError = szError & "T_itd must be a positive numeric value. "
                        End If

                        szError = Trim(szError)

                        If gblnCancel Then
                            GoTo Canceled
                        ElseIf szError <> "" Then
                            .AppendToItem(ItemList.ItemIndex, "Description", , " ", szError)
                            frmMain.SetStatus("Item " & TStr(ItemList.ItemIndex) & ": " & szError)
                            .ItemStatus(ItemList.ItemIndex, szError) = clsItemList.Status.FinishedError
                            szError = Nothing
                            frmExp.ShowNextScreen("Nächster Ton...", System.Drawing.Color.Black, False)
                            ReversalCount = 0
                            ITD_jnd = -1
                            gblnWaitAfterBreak = True
                        Else
                            frmExp.ShowStimScreen(frmExp.MButton.Istart, 0)
                            frmExp.DisableResponse()

                            Call WaitHP(lTime, 0)

                            ' The ITD is stored rounded to a whole number while ITD_jnd keeps its
                            ' fraction, so the track itself is not quantized; only a resumed item
                            ' restarts from the rounded value.
                            .AppendToItem(ItemList.ItemIndex, "T_ITD", , " ", TStr(Math.Round(ITD_jnd)))
                            .AppendToItem(ItemList.ItemIndex, "MoveDir", , " ", TStr(ord_dir))

                            '6) Prepare stimulus
                            szError = CreateStimulus(ItemList.ItemIndex, ord_dir, szStimNameLeft, szStimNameRight, -1)

                            If gblnCancel Then
                                GoTo Canceled
                            ElseIf Len(szError) <> 0 Then
                                .AppendToItem(ItemList.ItemIndex, "Description", , " ", szError)
                                .ItemStatus(ItemList.ItemIndex, szError) = clsItemList.Status.FinishedError
                                szError = Nothing
                                frmExp.ShowNextScreen("Nächster Ton...", System.Drawing.Color.Black, False)
                                ReversalCount = 0
                                ITD_jnd = -1
                                gblnWaitAfterBreak = True
                            Else
                                '8) Get duration of created stimulus
                                lSignalDuration = 0
                                lTOAssign = Output.GetStimulusDuration(STIM.WorkDir & "\" & szStimNameLeft & ".wav", lSignalDuration)

                                '11) Load stimulus into playback buffers
                                szError = Output.LoadStimulationFile(szStimNameLeft, szStimNameRight, 0, 0)
                                If Len(szError) <> 0 Then
                                    GoTo Err
                                End If

                                'Start stimulation
                                frmMain.SetOutputStatus(0, 3) ' allow normal stimulation
                                frmMain.SetOutputStatus(1, 3) ' allow normal stimulation

                                Application.DoEvents()

                                '11) Check for cancel (esc) pressed, then wait pre stimulus break
                                If WaitHP(lTime, INISettings.glPreStimBreak) Then
                                    GoTo Canceled
                                End If

                                '12) Show empty stimulus screen and wait pre stimulus visualization break
                                frmExp.ShowStimScreen(0, 0)
                                Application.DoEvents()
                                If WaitHP(lTime, INISettings.glPreStimVisu) Then
                                    GoTo Canceled
                                End If

                                '13) Start stimulation
                                frmMain.SetStatus("Starting stimulation. Ord: " & TStr(ord_dir))
                                szError = Output.StartStimulation(False)
                                If Len(szError) <> 0 Then
                                    GoTo Err
                                End If

                                szError = Output.WaitForReady(1000 + lTOAssign, 0)
                                If Len(szError) <> 0 Then
                                    GoTo Err
                                End If

                                If WaitHP(lTime, 0) Then
                                    GoTo Canceled
                                End If

                                '15) Wait post stimuli visualization break
                                If WaitHP(lTime, INISettings.glPostStimVisu) Then
                                    GoTo Canceled
                                End If

                                If gblnCancel Then
                                    GoTo Canceled
                                End If

                                'Show full stimulus screen
                                frmExp.ShowStimScreen(frmExp.MButton.Istart, 0)

                                frmMain.SetOutputStatus(0, 3)
                                frmMain.SetOutputStatus(1, 3)

                                If gblnCancel Then
                                    GoTo Canceled
                                ElseIf Len(szError) <> 0 Then
                                    GoTo Err
                                End If

                                '16) Get response
                                '    Wait for user response
                                '    This will proceed until a response was detected or an escape
                                '    key press was detected (check for cancel)

                                frmMain.SetStatus("Waiting for subject response...")
                                frmExp.EnableResponse(False)

                                varResponse = frmExp.MButton.Iblank
                                Do
                                    Call Application.DoEvents()
                                    frmExp.GetResponse(varResponse)
                                Loop Until varResponse >= 0 And _
                                varResponse < glExpAFC(INISettings.glExpType) _
                                Or varResponse = frmExp.MButton.Icancel Or gblnCancel

                                Call frmExp.DisableResponse()

                                If gblnCancel Or varResponse = frmExp.MButton.Icancel Then
                                    GoTo Canceled
                                Else

                                    ' Maps index 0 to -1 and index 1 to +1, the same range as
                                    ' ord_dir.
                                    varResponse = varResponse * 2 - 1

                                    .AppendToItem(ItemList.ItemIndex, "RESPONSE", , " ", TStr(varResponse))

                                    If varResponse = ord_dir Then
                                        frmMain.SetStatus("Correct.")
                                        .AppendToItem(ItemList.ItemIndex, "Correct", , " ", "1")
                                        frmExp.ShowNextScreen("Richtig!", System.Drawing.Color.DarkGreen, False)
                                    Else
                                        frmMain.SetStatus("Wrong.")
                                        .AppendToItem(ItemList.ItemIndex, "Correct", , " ", "0")
                                        frmExp.ShowNextScreen("Nicht richtig!", System.Drawing.Color.Red, False)
                                    End If

                                    Call WaitHP(lTime, 0)

                                    vecTemp = Split(.Item(ItemList.ItemIndex, "CORRECT"), " ", , CompareMethod.Binary)

                                    If UBound(vecTemp) >= 1 AndAlso _
                                    UBound(vecTemp) > lFamTrials _
                                    Then
                                        If vecTemp(UBound(vecTemp)) <> vecTemp(UBound(vecTemp) - 1) Then
                                            ReversalCount = ReversalCount + 1
                                            .AppendToItem(ItemList.ItemIndex, "ReversalVec", , " ", TStr(Math.Round(ITD_jnd)))
                                        End If
                                    End If

                                    ' The ceiling is the top of constant 13's range (1000 us).
                                    ' The comparison is strict, so a value equal to the ceiling
                                    ' continues.
                                    If ITD_jnd > INISettings.gconstExp(13).dMax Then
                                        frmMain.SetStatus("T_ITD exceeds value of " & TStr(INISettings.gconstExp(13).dMax) & ".")
                                        .AppendToItem(ItemList.ItemIndex, "Description", , " ", "T_ITD exceeds value of " & TStr(INISettings.gconstExp(13).dMax) & ".")
                                        .ItemStatus(ItemList.ItemIndex) = clsItemList.Status.FinishedError
                                        gblnWaitAfterBreak = True
                                        frmExp.ShowNextScreen("Nächster Ton...", System.Drawing.Color.Black, False)
                                        ITD_jnd = -1
                                    ElseIf ReversalCount >= lMaxReversals Then
                                        .ItemStatus(ItemList.ItemIndex) = clsItemList.Status.FinishedOK
                                        Call Result.CalcGeoMeanStd(ItemList.ItemIndex)
                                        .SetOptimalColWidth()
                                        ReversalCount = 0
                                        ITD_jnd = -1
                                        gblnWaitAfterBreak = True

                                        If WaitHP(lTime, INISettings.glInterStimBreak) Then
                                            GoTo Canceled
                                        End If
                                        frmExp.ShowNextScreen("Nächster Ton...", System.Drawing.Color.Black, False)

                                    ElseIf UBound(vecTemp) < lFamTrials Then
                                        ITD_jnd = ITD_jnd 'In easy trials, step size for next interval will be the same
                                    ElseIf UBound(vecTemp) >= (lFamTrials + lMaxTrialNr - 1) Then
                                        .ItemStatus(ItemList.ItemIndex) = clsItemList.Status.FinishedError
                                        .AppendToItem(ItemList.ItemIndex, "Description", , " ", "Maximum number of trials reached (" & TStr(lMaxTrialNr) & ").")
                                        .SetOptimalColWidth()
                                        ReversalCount = 0
                                        ITD_jnd = -1
                                        gblnWaitAfterBreak = True
                                        frmExp.ShowNextScreen("Nächster Ton...", System.Drawing.Color.Black, False)
                                    Else
                                        ' Apart from the ceiling, the ITD decisions mirror the
                                        ' pitch branch, including the trial cap and the weighted
                                        ' steps. With the defaults, a correct answer at 400 gives
                                        ' about 252 and a wrong one gives 1600; 1600 is then
                                        ' presented once and ends the item by exceeding the
                                        ' ceiling.
                                        If Trim(vecTemp(UBound(vecTemp))) = "1" Then
                                            ITD_jnd = ITD_jnd / stepSizeFac
                                        ElseIf Trim(vecTemp(UBound(vecTemp))) = "0" Then
                                            ITD_jnd = ITD_jnd * stepSizeW
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    Case 2
                        ' For a fresh item, the level branch also clears LevDiff and OrdLev, and
                        ' its resume reads the last LevDiff entry.
                        If .ItemStatus(.ItemIndex) = clsItemList.Status.Fresh Then
                            .Item(ItemList.ItemIndex, "RESPONSE") = ""
                            .Item(ItemList.ItemIndex, "CORRECT") = ""
                            .Item(ItemList.ItemIndex, "F0_vec1") = ""
                            .Item(ItemList.ItemIndex, "F0_vec2") = ""
                            .Item(ItemList.ItemIndex, "T_vec1") = ""
                            .Item(ItemList.ItemIndex, "T_vec2") = ""
                            .Item(ItemList.ItemIndex, "OrdLev") = ""
                            .Item(ItemList.ItemIndex, "ReversalVec") = ""
                            .Item(ItemList.ItemIndex, "TPhase") = ""
                            .Item(ItemList.ItemIndex, "Thr") = ""
                            .Item(ItemList.ItemIndex, "Std") = ""
                            .Item(ItemList.ItemIndex, "LevDiff") = ""

                            'Fresh Value for Row LevDiff
                            LevDiff = Val(.Item(ItemList.ItemIndex, "LevDiff_Start"))
                            ReversalCount = 0
                        ElseIf .ItemStatus(.ItemIndex) = clsItemList.Status.Processing And LevDiff = -999999 Then
                            vecTemp2 = Split(.Item(ItemList.ItemIndex, "LevDiff"), " ", , CompareMethod.Binary)
                            LevDiff = Val(vecTemp2(UBound(vecTemp2)))
                            If Trim(.Item(ItemList.ItemIndex, "ReversalVec")) = "" Then
                                ReversalCount = 0
                            Else
                                vecTemp = Split(.Item(ItemList.ItemIndex, "ReversalVec"), " ", , CompareMethod.Binary)
                                ReversalCount = vecTemp.Length
                            End If
                        End If
                        .ItemStatus(.ItemIndex) = clsItemList.Status.Processing

                        '(User) Start presentation of item:
                        ' Chose randomly either first or second intervall as reference interval,
                        ' and the position of the louder stimulus.
                        Randomize()
                        Dim rndGen = New Random(System.Guid.NewGuid.GetHashCode)

                        ' ord_t picks the interval order and ord_m the interval of the louder
                        ' tone. Each is 1 or 2 with equal chance and they are drawn independently,
                        ' which gives the four combinations OnCreateAllStimuli prepares.
                        Dim rndValue = rndGen.NextDouble()
                        If rndValue > 0.5 Then
                            ord_t = 2
                        ElseIf rndValue <= 0.5 Then
                            ord_t = 1
                        End If
                        rndValue = rndGen.NextDouble()
                        If rndValue > 0.5 Then
                            ord_m = 2
                        ElseIf rndValue <= 0.5 Then
                            ord_m = 1
                        End If

                        frmMain.SetStatus("Waiting for subject...")
                        Do
                            Call frmExp.EnableResponse(False)

                            '2) Wait for subject response (check for cancel (esc) pressed)
                            varResponse = frmExp.MButton.Iblank
                            Do
                                Call Application.DoEvents()
                                frmExp.GetResponse(varResponse)
                            Loop Until varResponse = frmExp.MButton.Istart Or varResponse = frmExp.MButton.Icancel Or varResponse = frmExp.MButton.Inext Or gblnCancel
                            frmExp.DisableResponse()

                            If gblnCancel Then
                                GoTo Canceled
                            ElseIf varResponse = frmExp.MButton.Icancel Then
                                GoTo Canceled
                            Else
                                'Response obtained
                            End If

                            '          Check if experimenter tends to activate gamepad
                            Dim iGamepad = 1
                            ' This is the same first-trial gamepad gate as in the pitch branch,
                            ' driven by the same doOnce flag.
                            If doOnce = False Then
                                iGamepad = HUI.IsModeEnabled(szError)
                            Else
                                Exit Do
                            End If

                            If iGamepad = 1 Then
                                '3) Gamepad enabled
                                PlayWaveOnError()
                                frmExp.ShowStartScreen("Gamepad MODE bitte deaktivieren!" & vbCrLf & "Danach bitte erneut auf Start drücken!")
                            Else
                                Exit Do
                            End If
                        Loop

                        doOnce = True
                        szError = ""
                        If Trim(.Item(ItemList.ItemIndex, "Center")) = "" Then
                            szError = szError & "Center must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "Q")) = "" Then
                            szError = szError & "Q must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "MPhaseJitter")) = "" Then
                            szError = szError & "MPhaseJitter must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "LevT")) = "" Then
                            szError = szError & "LevT must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "T_dur")) = "" Then
                            szError = szError & "T_dur must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "rampT")) = "" Then
                            szError = szError & "rampT must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "F0Roving")) = "" Then
                            szError = szError & "F0Roving must not be empty. "
                        End If
                        If Trim(.Item(ItemList.ItemIndex, "TOnly")) = "" Then
                            szError = szError & "TOnly must not be empty. "
                        End If
                        ' The level branch checks T_diff (filled from variable 8 in the item list)
                        ' rather than a start column, and places no sign check on LevDiff, so a
                        ' start of 0 dB is accepted.
                        If Trim(.Item(ItemList.ItemIndex, "T_diff")) = "" Then
                            szError = szError & "T_diff must not be empty. "
                        End If

                        szError = Trim(szError)

                        If gblnCancel Then
                            GoTo Canceled
                        ElseIf szError <> "" Then
                            .AppendToItem(ItemList.ItemIndex, "Description", , " ", szError)
                            frmMain.SetStatus("Item " & TStr(ItemList.ItemIndex) & ": " & szError)
                            .ItemStatus(ItemList.ItemIndex, szError) = clsItemList.Status.FinishedError
                            szError = Nothing
                            frmExp.ShowNextScreen("Nächster Ton...", System.Drawing.Color.Black, False)
                            ReversalCount = 0
                            LevDiff = -999999
                            gblnWaitAfterBreak = True
                        Else
                            frmExp.ShowStimScreen(frmExp.MButton.Istart, 0)
                            frmExp.DisableResponse()

                            Call WaitHP(lTime, 0)

                            ' A resumed item restarts from the last LevDiff entry, rounded to one
                            ' decimal. OrdLev records ord_m for each trial.
                            .AppendToItem(ItemList.ItemIndex, "LevDiff", , " ", TStr(Math.Round(LevDiff, 1)))
                            .AppendToItem(ItemList.ItemIndex, "OrdLev", , " ", TStr(ord_m))

                            '6) Prepare stimulus
                            szError = CreateStimulus(ItemList.ItemIndex, ord_t, szStimNameLeft, szStimNameRight, ord_m)


                            If gblnCancel Then
                                GoTo Canceled
                            ElseIf Len(szError) <> 0 Then
                                .AppendToItem(ItemList.ItemIndex, "Description", , " ", szError)
                                .ItemStatus(ItemList.ItemIndex, szError) = clsItemList.Status.FinishedError
                                szError = Nothing
                                frmExp.ShowNextScreen("Nächster Ton...", System.Drawing.Color.Black, False)
                                ReversalCount = 0
                                LevDiff = -999999
                                gblnWaitAfterBreak = True
                            Else
                                '8) Get duration of created stimulus
                                lSignalDuration = 0
                                lTOAssign = Output.GetStimulusDuration(STIM.WorkDir & "\" & szStimNameLeft & ".wav", lSignalDuration)

                                'Load stimulus into playback buffers
                                szError = Output.LoadStimulationFile(szStimNameLeft, szStimNameRight, 0, 0)
                                If Len(szError) <> 0 Then
                                    GoTo Err
                                End If

                                'Start stimulation
                                frmMain.SetOutputStatus(0, 3) ' allow normal stimulation
                                frmMain.SetOutputStatus(1, 3) ' allow normal stimulation

                                Application.DoEvents()

                                '11) Check for cancel (esc) pressed, then wait pre stimulus break
                                If WaitHP(lTime, INISettings.glPreStimBreak) Then
                                    GoTo Canceled
                                End If

                                '12) Show empty stimulus screen and wait pre stimulus visualization break
                                frmExp.ShowStimScreen(0, 0)
                                Application.DoEvents()
                                If WaitHP(lTime, INISettings.glPreStimVisu) Then
                                    GoTo Canceled
                                End If

                                '13) Start stimulation
                                frmMain.SetStatus("Starting stimulation. Ord: " & TStr(ord_t) & ", OrdLev: " & TStr(ord_m))
                                szError = Output.StartStimulation(False)
                                If Len(szError) <> 0 Then
                                    GoTo Err
                                End If

                                szError = Output.WaitForReady(1000 + lTOAssign, 0)
                                If Len(szError) <> 0 Then
                                    GoTo Err
                                End If

                                If WaitHP(lTime, 0) Then
                                    GoTo Canceled
                                End If

                                '15) Wait post stimuli visualization break
                                If WaitHP(lTime, INISettings.glPostStimVisu) Then
                                    GoTo Canceled
                                End If

                                If gblnCancel Then
                                    GoTo Canceled
                                End If

                                'Show full stimulus screen
                                frmExp.ShowStimScreen(frmExp.MButton.Istart, 0)

                                frmMain.SetOutputStatus(0, 3)
                                frmMain.SetOutputStatus(1, 3)

                                If gblnCancel Then
                                    GoTo Canceled
                                ElseIf Len(szError) <> 0 Then
                                    GoTo Err
                                End If

                                '16) Get response
                                '    Wait for user response
                                '    This will proceed until a response was detected or an escape
                                '    key press was detected (check for cancel)

                                frmMain.SetStatus("Waiting for subject response...")
                                frmExp.EnableResponse(False)

                                varResponse = frmExp.MButton.Iblank
                                Do
                                    Call Application.DoEvents()
                                    frmExp.GetResponse(varResponse)
                                Loop Until varResponse >= 0 And _
                                varResponse < glExpAFC(INISettings.glExpType) _
                                Or varResponse = frmExp.MButton.Icancel Or gblnCancel

                                Call frmExp.DisableResponse()

                                If gblnCancel Or varResponse = frmExp.MButton.Icancel Then
                                    GoTo Canceled
                                Else

                                    .AppendToItem(ItemList.ItemIndex, "RESPONSE", , " ", TStr(varResponse + 1))

                                    ' Scoring uses ord_m only: the answer is correct when the
                                    ' 1-based button equals the louder tone's interval, whatever
                                    ' ord_t is.
                                    If varResponse + 1 = ord_m Then
                                        frmMain.SetStatus("Correct.")
                                        .AppendToItem(ItemList.ItemIndex, "Correct", , " ", "1")
                                        frmExp.ShowNextScreen("Richtig!", System.Drawing.Color.DarkGreen, False)
                                    Else
                                        frmMain.SetStatus("Wrong.")
                                        .AppendToItem(ItemList.ItemIndex, "Correct", , " ", "0")
                                        frmExp.ShowNextScreen("Nicht richtig!", System.Drawing.Color.Red, False)
                                    End If

                                    Call WaitHP(lTime, 0)

                                    vecTemp = Split(.Item(ItemList.ItemIndex, "CORRECT"), " ", , CompareMethod.Binary)

                                    If UBound(vecTemp) >= 1 AndAlso _
                                    UBound(vecTemp) > lFamTrials _
                                    Then
                                        If vecTemp(UBound(vecTemp)) <> vecTemp(UBound(vecTemp) - 1) Then
                                            ReversalCount = ReversalCount + 1
                                            .AppendToItem(ItemList.ItemIndex, "ReversalVec", , " ", TStr(Math.Round(LevDiff, 1)))
                                        End If
                                    End If

                                    ' The level branch has no ceiling test, so an item ends only
                                    ' at the reversal limit (FinishedOK), at the trial cap, or on
                                    ' an error.
                                    If ReversalCount >= lMaxReversals Then
                                        .ItemStatus(ItemList.ItemIndex) = clsItemList.Status.FinishedOK
                                        Call Result.CalcGeoMeanStd(ItemList.ItemIndex)
                                        .SetOptimalColWidth()
                                        '   Re-set reversal counter to zero for the next item
                                        ReversalCount = 0
                                        LevDiff = -999999
                                        gblnWaitAfterBreak = True
                                        If WaitHP(lTime, INISettings.glInterStimBreak) Then
                                            GoTo Canceled
                                        End If
                                        frmExp.ShowNextScreen("Nächster Ton...", System.Drawing.Color.Black, False)
                                    ElseIf UBound(vecTemp) < lFamTrials Then
                                        frmMain.SetStatus("LevDiff: " & TStr(Math.Round(LevDiff, 1)) & "dB")
                                    ElseIf UBound(vecTemp) >= (lFamTrials + lMaxTrialNr - 1) Then
                                        .ItemStatus(ItemList.ItemIndex) = clsItemList.Status.FinishedError
                                        .AppendToItem(ItemList.ItemIndex, "Description", , " ", "Maximum number of trials reached (" & TStr(lMaxTrialNr) & ").")
                                        .SetOptimalColWidth()
                                        '   Re-set reversal counter to zero for the next item
                                        ReversalCount = 0
                                        LevDiff = -999999
                                        gblnWaitAfterBreak = True
                                        frmExp.ShowNextScreen("Nächster Ton...", System.Drawing.Color.Black, False)
                                    Else
                                        ' The step factor shrinks with reversals: 1 for 0 to 1,
                                        ' 0.5 for 2 to 3, and 0.25 from 4 on. Steps are additive
                                        ' in dB: down by stepSizeFac and up by stepSizeW, each
                                        ' times the factor. With the defaults at 2 reversals, a
                                        ' correct answer lowers 5 dB to about 4.21 and a wrong one
                                        ' raises it to 7.
                                        Dim stepSFactor As Double = 1
                                        Select Case ReversalCount
                                            Case Is < 2 'stepsize stays
                                            Case 2 To 3 'stepsize will be 0.5
                                                stepSFactor = 0.5
                                                frmMain.SetStatus("Step size (up/down) factor: 0.5")
                                            Case Is >= 4 'stepsize will be 0.25
                                                stepSFactor = 0.25
                                                frmMain.SetStatus("Step size (up/down) factor: 0.25")
                                        End Select

                                        If Trim(vecTemp(UBound(vecTemp))) = "1" Then
                                            ' A down step that would go below 0 is skipped
                                            ' entirely, not clipped. For example, at 0.5 dB with
                                            ' factor 1, 0.5 - 1.587 is below 0, so LevDiff stays
                                            ' 0.5.
                                            If LevDiff - stepSizeFac * stepSFactor >= 0 Then
                                                LevDiff = LevDiff - stepSizeFac * stepSFactor
                                            End If

                                        ElseIf Trim(vecTemp(UBound(vecTemp))) = "0" Then
                                            LevDiff = LevDiff + stepSizeW * stepSFactor
                                        End If
                                        frmMain.SetStatus("LevDiff: " & TStr(Math.Round(LevDiff, 1)) & "dB")
                                    End If
                                End If
                            End If
                        End If

                End Select

                ' The flag is checked again after the trial, so a cancel raised during the final
                ' waits stops the run before NextItem is called.
                If gblnCancel Then
                    GoTo Canceled
                End If

            Loop Until .NextItem(1, -1)

            '(User) Change informative text in statusbox:
            frmMain.SetStatus("Experiment finished.")


            'gain to 0 => no output leaking
            Call Output.Send("/DAC/SetVol/*", 0)

        End With

        ' An empty return means the run finished. Canceled and Err return a text, and Err also
        ' marks the current item FinishedError.
        OnStartExperiment = ""

        Exit Function
Canceled:
        OnStartExperiment = "Experiment Canceled"
        Exit Function
Err:
        ' Failures to load, start or wait for output reach this label. The current item is marked
        ' FinishedError and the whole run stops, whereas creation and validation errors only
        ' finish the item, and a cancel leaves it Processing.
        ItemList.ItemStatus(ItemList.ItemIndex) = clsItemList.Status.FinishedError
        OnStartExperiment = "Experiment Error: " & szError
        Exit Function
    End Function

    '(User) Snapshot event (no action defined)
    '-Input:    void
    '-Output:   void
    Sub OnSnapshot()

    End Sub

    '(User) Activating both output channels during connect
    '-Input:    void
    '-Output:   void
    Sub OnConnect()
        ' Both global connect flags are set to True when the output connects.
        gblnConnectLeft = True
        gblnConnectRight = True
    End Sub

    '(User) Deactivating output during disconnect
    '-Input:    void
    '-Output:   void
    Sub OnDisconnect()

    End Sub

    '(User) If you have send commands to LLC (SignalSvr) and requested the response by adding a question mark at the end
    '       of your command OnOutputResponse get control of the associated response message from the server:
    '-Input:    szCmd   Command-Name; 
    '           varArgs Command arguments (if any) -> varArgs[0..arguments];
    '-Output:   void
    Sub OnOutputResponse(ByRef szCmd As String, ByRef varArgs As Object())

    End Sub

End Module
