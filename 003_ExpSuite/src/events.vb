' Runs a word-matrix speech test with one target and up to two maskers, from setup through
' scoring. OnLoad declares the experiment types, item-list columns, constants and variables, and
' OnCreateItemList expands the variables into one item for every combination. Each trial refills
' the sounds, builds a stimulus, and plays it acoustically through PlayStimulus or electrically
' through CIModePlayStimulus. GetResponses then reads the pressed word buttons, and the result is
' scored against characters 2 to 5 of the target entry. Types 0 and 1 adapt the levels through
' CalcDeltaSNR until CalcFi falls to 0.25, while types 2 and 3 play one fixed-level trial per
' item; OnConnect sets flags that the next playback consumes.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports VB = Microsoft.VisualBasic

Module Events

	''' <summary>
	''' Set by OnConnect. PlayStimulus clears it after adding one WaitHP pause of 100 before the
	''' first acoustic playback that follows a connect. CIModePlayStimulus neither reads nor clears
	''' it, so the flag stays set through electric playback.
	''' </summary>
	Dim mbFirstItemAfterConnect As Boolean
	
	''' <summary>
	''' Fills tables that share one index per experiment type: type names, response names, AFC, IFC,
	''' mode and request text. OnExpShow and OnStartExperiment read them by that index, so any added
	''' type needs an entry at the same index in every table. The list columns, constants and
	''' variables defined afterwards are addressed elsewhere by name or position, so keep their
	''' order when editing.
	''' </summary>
	Public Sub OnLoad()
        'This routine initializes the experiment settings:
        'Session Constants, Experiment Variables, Output Devices, Signal Defaults
        'and is normally called only once when the experiment is loaded.
        'It is loaded at a point of time in the application, when new experiments
        'may be loaded, for instance when a user selects New from the Settings menu.
        'Therefore no direct calls to experiment forms should be made here.
        'If a form for the experiment needs to be loaded, this should be done in
        'OnExpShow, below. Mind that myExp has been called at that time to make
        'sure that the settings are known before the form is loaded.

        gszExpTypeNames(0) = "Speech Test"
        ' OnStartExperiment runs index 0 and 1 adaptively and index 2 and 3 with fixed levels.
        ' Index 1 and 3 are the ITD variants; OnCreateItemList gives them no HRTF dimension.
        gszExpTypeNames(1) = "Speech Test ITD"
        gszExpTypeNames(2) = "Speech Test (constant)"
        gszExpTypeNames(3) = "Speech Test ITD (constant)"

        'Experiment meta properies:
        'Table defines user responses
        gszExpResponseNames(0) = "Eins;Zwei;Drei"
        ' All four types carry identical values here. OnExpShow passes AFC, IFC and mode to
        ' frmExp.Init, and it sizes its button and key arrays as glExpAFC - 1, so an AFC of 1
        ' yields one-element arrays.
        glExpAFC(0) = 1 'else try to set value 0 in OnOpenExperiment()
        glExpIFC(0) = 1 'else try to set value 0 in OnOpenExperiment()
        glExpMode(0) = 8 'else try to set value 0 in OnOpenExperiment()
        ' The same request text is used for every type. OnExpShow and OnStartExperiment select it
        ' through INISettings.glExpType, not through the type passed to OnExpShow.
        gszExpRequestText(0) = "Geben Sie den Satz der Person wieder, die Peter sagt"

        gszExpResponseNames(1) = "Eins;Zwei;Drei"
        glExpAFC(1) = 1 'else try to set value 0 in OnOpenExperiment()
        glExpIFC(1) = 1 'else try to set value 0 in OnOpenExperiment()
        glExpMode(1) = 8 'else try to set value 0 in OnOpenExperiment()
        gszExpRequestText(1) = "Geben Sie den Satz der Person wieder, die Peter sagt"

        gszExpResponseNames(2) = "Eins;Zwei;Drei"
        glExpAFC(2) = 1 'else try to set value 0 in OnOpenExperiment()
        glExpIFC(2) = 1 'else try to set value 0 in OnOpenExperiment()
        glExpMode(2) = 8 'else try to set value 0 in OnOpenExperiment()
        gszExpRequestText(2) = "Geben Sie den Satz der Person wieder, die Peter sagt"

        gszExpResponseNames(3) = "Eins;Zwei;Drei"
        glExpAFC(3) = 1 'else try to set value 0 in OnOpenExperiment()
        glExpIFC(3) = 1 'else try to set value 0 in OnOpenExperiment()
        glExpMode(3) = 8 'else try to set value 0 in OnOpenExperiment()
        gszExpRequestText(3) = "Geben Sie den Satz der Person wieder, die Peter sagt"

        'Add experiment-specific data directory properties
        DataDirectory.AddDir("Sound Files Target", "P:\Projects\SELECT\Tools\Speech Material\OLSA new\target")
        ' Registers named data directories with default locations for the sound, HRTF and
        ' processing files. Only the names are fixed by this module; the locations are defaults.
        DataDirectory.AddDir("Sound Files Masker", "P:\Projects\SELECT\Tools\Speech Material\OLSA new")
        DataDirectory.AddDir("HRTF Files", "P:\Resources\Experimental_Data\Main Experiments\NH\_Default\HRTFs\Test")
        DataDirectory.AddDir("RTAP Toolbox", "P:\Projects\SELECT\Tools\MED-EL_IP-PROTECTED\RTAP_SELECT_20251015")
        ' This label joins its words with ChrW(160), a no-break space, instead of an ordinary
        ' space. Anything that looks the directory up by name must use the same character.
        DataDirectory.AddDir("SELECT" & ChrW(160) & "Files", "P:\Projects\SELECT\Tools\SELECT Algorithm_IP-PROTECTED\ExpSuite v2")

        'Add experiment-specific item list columns
        With ItemList
            .Reset() 'This *MUST* be the first item called
            ' Columns are appended in call order after Reset. Other routines address them by name,
            ' often in different letter case, for example "T AMPS" for "T Amps" and "TURNAROUNDS
            ' (I)" for "Turnarounds (i)".
            .AddCol("Index", clsItemList.ItemListFlags.ifInteger) 'Just an Index Variable
            .AddCol("Masker ID", clsItemList.ItemListFlags.ifString) 'Masker IDs
            ' The three azimuth columns accept integers from -360 to 360. OnCreateItemList fills
            ' them from variables 1, 4 and 6 for types 0 and 2 only.
            .AddCol("T Azi", clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifAngle Or clsItemList.ItemListFlags.ifVectorized, , -360, 360) 'Azimuths
            .AddCol("M1 Azi", clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifAngle Or clsItemList.ItemListFlags.ifVectorized, , -360, 360) 'Azimuths
            .AddCol("M2 Azi", clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifAngle Or clsItemList.ItemListFlags.ifVectorized, , -360, 360) 'Azimuths
            .AddCol("Target", clsItemList.ItemListFlags.ifVectorized, "*.wav") 'Target filename
            .AddCol("Masker 1", clsItemList.ItemListFlags.ifVectorized, "*.wav") 'Masker 1 filename
            .AddCol("Masker 2", clsItemList.ItemListFlags.ifVectorized, "*.wav") 'Masker 2 filename
            ' Holds one or more space-separated word-group codes from 2 to 5. OnStartExperiment
            ' enables one button group per code and counts the codes to get the number of scored
            ' words.
            .AddCol("Response Condition", clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifVectorized, , 2, 5) 'Response Condition
            .AddCol("Responses", clsItemList.ItemListFlags.ifInteger) 'User Response
            ' In adaptive types this column grows by one space-separated count per trial.
            ' CalcDeltaSNR and the turnaround check read only the last entry. Constant types
            ' overwrite it with a single count.
            .AddCol("Correct", clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifAddable) 'Correct count
            ' In adaptive types the three level columns are histories. OnStartExperiment appends
            ' one rounded level per trial and always continues from the last space-separated
            ' entry. An empty masker history means no masker level is adjusted.
            .AddCol("T Amps", clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifVectorized, "dB") 'Speech signal level
            .AddCol("M1 Amps", clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifVectorized, "dB") 'Noise 1 level
            .AddCol("M2 Amps", clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifVectorized, "dB") 'Noise 2 level
            ' Seeded by OnCreateItemList from variables 0, 3 and 5. Both masker start levels are
            ' left blank when the masker ID is quiet.
            .AddCol("T Start Amp", clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifAmp, "dB", -120, 120) 'Start amplitude
            .AddCol("M1 Start Amp", clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifAmp, "dB", -120, 120) 'Start amplitude
            .AddCol("M2 Start Amp", clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifAmp, "dB", -120, 120) 'Start amplitude
            .AddCol("M2 Offsets", clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifVectorized, "ms") 'Masker 2 Offset
            ' A single counter, not a list. OnStartExperiment increments it each time the score
            ' crosses 50 % correct, and CalcFi converts it into the step factor. An item ends once
            ' that factor is 0.25 or less, at which point Result.CalcSRT fills the SRT column.
            .AddCol("Turnarounds (i)", clsItemList.ItemListFlags.ifDouble Or clsItemList.ItemListFlags.ifVectorized) 'calc from turnarounds
            .AddCol("SRT", clsItemList.ItemListFlags.ifNumeric) 'results if turnarounds=12
            .AddCol("HRTF Set", clsItemList.ItemListFlags.ifFileName, "*.sofa") 'HRTF File names
            .AddCol("Stimulation Strategy", clsItemList.ItemListFlags.ifString) ' Strategies
            .AddCol("Description", clsItemList.ItemListFlags.ifString)

        End With

        'Add experiment session constants
        'System Label	Variable Label	Required Flags	Other flags	Number format	Validation	Default	Unit	Acoustic	Electric
        ReDim gconstExp(10)
        gconstExp(0).szName = "HRTF Window Size"
        gconstExp(0).szDescription = "Sets the HRTF Window Size for HRTF convolution; about: soundfile length / number of windows."
        gconstExp(0).Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfNonNegative
        ' The default window of 10000 samples is a numeric string like the other defaults.
        gconstExp(0).varDefault = "10000"
        gconstExp(0).dMin = 0
        gconstExp(0).szUnit = "samples"

        gconstExp(1).szName = "Factor f(i)"
        ' CalcFi reads this with Val and multiplies it by 1.14 to the minus turnaround count. A
        ' value of 0, or text that Val reads as 0, makes f(i) zero, so an adaptive item finishes
        ' after its first trial.
        gconstExp(1).szDescription = "Sets the factor for f(i). Default = 1.5"
        gconstExp(1).Flags = VariableFlags.vfNumeric
        gconstExp(1).varDefault = "1.5"

        gconstExp(2).szName = "Target Offset"
        gconstExp(2).szDescription = "Sets a delay of xx ms for the target signal:" & vbCrLf & "Set a positive value to delay target signal." & vbCrLf & "Set to 0 ms to start target immediately."
        ' Whole milliseconds from 0 to 60000. OnStimulateSelected adds the largest of the target
        ' offset, the masker 1 offset and the masker 2 upper limit to its playback timeout.
        gconstExp(2).Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfNonNegative Or VariableFlags.vfBounded Or VariableFlags.vfInteger
        gconstExp(2).dMin = 0
        gconstExp(2).dMax = 60000
        gconstExp(2).szUnit = "ms"
        gconstExp(2).varDefault = "0"

        gconstExp(3).szName = "Masker 1 Offset"
        gconstExp(3).szDescription = "Sets a delay of xx ms for the masker 1 signal:" & vbCrLf & "Set a positive value to delay masker 1 signal." & vbCrLf & "Set to 0 ms to start masker 1 immediately."
        gconstExp(3).Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfNonNegative Or VariableFlags.vfBounded Or VariableFlags.vfInteger
        gconstExp(3).dMin = 0
        gconstExp(3).dMax = 60000
        gconstExp(3).szUnit = "ms"
        gconstExp(3).varDefault = "500"

        gconstExp(4).szName = "Masker 2 Offset Lower Limit"
        ' Of the two masker 2 limits, only the upper one is read in this module, for the timeout
        ' in OnStimulateSelected. The lower limit is declared but not used here.
        gconstExp(4).szDescription = "Sets the LOWER limit for a delay of xx ms for the masker 2 signal:" & vbCrLf & "A random normally-distributed value between lower and upper limit will be used." & vbCrLf & "A positive value will delay the masker 2 signal." & vbCrLf & "A value of 0 ms will let the masker 2 start immediately." & vbCrLf & "Lower limit value must be smaller or equal upper limit value."
        gconstExp(4).Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfNonNegative Or VariableFlags.vfBounded Or VariableFlags.vfInteger
        gconstExp(4).dMin = 0
        gconstExp(4).dMax = 60000
        gconstExp(4).szUnit = "ms"
        gconstExp(4).varDefault = "0"

        gconstExp(5).szName = "Masker 2 Offset Upper Limit"
        gconstExp(5).szDescription = "Sets the UPPER limit for a delay of xx ms for the masker 2 signal:" & vbCrLf & "A random normally-distributed value between lower and upper limit will be used." & vbCrLf & "A positive value will delay the masker 2 signal." & vbCrLf & "A value of 0 ms will let the masker 2 start immediately." & vbCrLf & "Lower limit value must be smaller or equal upper limit value."
        gconstExp(5).Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfNonNegative Or VariableFlags.vfBounded Or VariableFlags.vfInteger
        gconstExp(5).dMin = 0
        gconstExp(5).dMax = 60000
        gconstExp(5).szUnit = "ms"
        gconstExp(5).varDefault = "350"

        gconstExp(6).szName = "MAESTRO Fittings"
        gconstExp(6).szDescription = "A single SQL database containing either one or two MAESTRO 11 fittings, converted from MAESTRO .mpd exports with the Scientific Data Tool."
        gconstExp(6).Flags = VariableFlags.vfRequired Or VariableFlags.vfFileName
        gconstExp(6).szUnit = "*.db3"
        gconstExp(6).varDefault = ""

        gconstExp(7).szName = "SELECT Weights"
        gconstExp(7).szDescription = "A MATLAB file containing a container with SELECT weights."
        gconstExp(7).Flags = VariableFlags.vfRequired Or VariableFlags.vfFileName
        ' CIModePlayStimulus passes this file name as a quoted string literal, with any single
        ' quote doubled.
        gconstExp(7).szUnit = "*.mat"
        gconstExp(7).varDefault = ""

        gconstExp(8).szName = "Acoustic" & ChrW(160) & "Level" & ChrW(160) & "of" & ChrW(160) & "Stimuli"
        gconstExp(8).szDescription = "Acoustic: db FS. Electric: dB SPL."
        ' CIModePlayStimulus inserts this value into the processing command without quotes, so it
        ' must form a valid number there. The default of 55 does.
        gconstExp(8).Flags = VariableFlags.vfRequired Or VariableFlags.vfFileName
        gconstExp(8).dMin = 0
        gconstExp(8).dMax = 200
        gconstExp(8).szUnit = "dB (SPL)"
        gconstExp(8).varDefault = "55"

        gconstExp(9).szName = "AGC in use"
        gconstExp(9).szDescription = "Is the AGC active in the simulated processor(s)? 0 = no, 1 = yes. If active, sensitivity is 75% as per default."
        ' Inserted into the processing command as a quoted string with single quotes doubled. It
        ' is passed as text, not converted to a number.
        gconstExp(9).Flags = VariableFlags.vfRequired Or VariableFlags.vfFileName
        gconstExp(9).dMin = 0
        gconstExp(9).dMax = 100
        gconstExp(9).szUnit = "0;1"
        gconstExp(9).varDefault = "0"

        gconstExp(10).szName = "ILD Offset"
        gconstExp(10).szDescription = "Offset to center the image between ears. Half offset is applied to left (+) and right (-) ear, hence, positive values move image to the right. "
        ' Inserted unquoted into the processing command, like the acoustic level, so it must be
        ' numeric. The bounds are -100 to 100.
        gconstExp(10).Flags = VariableFlags.vfRequired Or VariableFlags.vfFileName
        gconstExp(10).dMin = -100
        gconstExp(10).dMax = 100
        gconstExp(10).szUnit = "dB"
        gconstExp(10).varDefault = "0"


        'Add experiment variables
        ReDim gvarExp(9)
        ' Incremented before each entry after the first, so each block writes to the next index.
        ' The final increment leaves i at 10, one past the last entry.
        Dim i As Integer = 0

        gvarExp(i).szName = "Target Start Amplitude"
        gvarExp(i).szDescription = "Sets the amplitude in dB."
        gvarExp(i).szUnit = "dB"
        gvarExp(i).Flags = VariableFlags.vfVectorized Or VariableFlags.vfRequired Or VariableFlags.vfNumeric
        gvarExp(i).dMin = -120
        gvarExp(i).dMax = 120
        ' A single value, so the target level adds a factor of 1 to the item count. Each
        ' semicolon-separated entry added here multiplies the number of items.
        gvarExp(i).szDefault = "15"

        i = i + 1
        gvarExp(i).szName = "Target Azimuth"
        gvarExp(i).szDescription = "List of all Target azimuths."
        gvarExp(i).szDefault = "0" '<= incompatible with vfString. All numeric data types incompatible with vfString!
        gvarExp(i).Flags = VariableFlags.vfVectorized Or VariableFlags.vfRequired Or VariableFlags.vfNumeric
        gvarExp(i).dMin = -360
        gvarExp(i).dMax = 360
        gvarExp(i).szUnit = "°"

        i = i + 1
        gvarExp(i).szName = "Masker ID"
        gvarExp(i).szDescription = "Set identities of Masker 1 and Masker 2. " & _
                                   "Restricted to the following options:" & vbCrLf & _
                                   "- male" & vbCrLf & _
                                   "- female" & vbCrLf & _
                                   "- male_high_f0" & vbCrLf & _
                                   "- noise" & vbCrLf & _
                                   "- quiet (no masker)"
        ' A plain string list. Each entry becomes its own block of items. The entry "quiet" is
        ' matched after Trim and LCase, and it blanks both masker levels in OnCreateItemList and
        ' OnStimulateSelected.
        gvarExp(i).Flags = VariableFlags.vfString
        gvarExp(i).szUnit = "male;female;male_high_f0;noise;quiet"
        gvarExp(i).szDefault = "male;female;male_high_f0;noise;quiet" ' do not use it also in .varDefault = ...


        i = i + 1
        gvarExp(i).szName = "Masker 1 Start Amplitude"
        gvarExp(i).szDescription = "Sets the amplitude in dB."
        gvarExp(i).szUnit = "dB"
        gvarExp(i).Flags = VariableFlags.vfVectorized Or VariableFlags.vfRequired Or VariableFlags.vfNumeric
        gvarExp(i).dMin = -120
        gvarExp(i).dMax = 120
        ' Two entries, "14;15", double the item count. The same holds for masker 1 azimuth and
        ' masker 2 level.
        gvarExp(i).szDefault = "14;15"

        i = i + 1
        gvarExp(i).szName = "Masker 1 Azimuth"
        gvarExp(i).szDescription = "List of all Masker 1 azimuths."
        gvarExp(i).szDefault = "0;-90"
        gvarExp(i).Flags = VariableFlags.vfVectorized Or VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfOptional
        gvarExp(i).dMin = -360
        gvarExp(i).dMax = 360
        gvarExp(i).szUnit = "°"

        i = i + 1
        gvarExp(i).szName = "Masker 2 Start Amplitude"
        gvarExp(i).szDescription = "Sets the amplitude in dB."
        gvarExp(i).szUnit = "dB"
        gvarExp(i).Flags = VariableFlags.vfVectorized Or VariableFlags.vfRequired Or VariableFlags.vfNumeric
        gvarExp(i).dMin = -120
        gvarExp(i).dMax = 120
        gvarExp(i).szDefault = "16;17"

        i = i + 1
        gvarExp(i).szName = "Masker 2 Azimuth"
        gvarExp(i).szDescription = "List of all masker 2 azimuths."
        gvarExp(i).szDefault = "0;90"
        ' Masker 2 azimuth is not its own loop dimension. OnCreateItemList reads entry n, the same
        ' index as masker 1 azimuth, so this list needs at least as many entries as that one. With
        ' the defaults, the azimuth pairs are (0, 0) and (-90, 90).
        gvarExp(i).Flags = VariableFlags.vfVectorized Or VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfOptional
        gvarExp(i).dMin = -360
        gvarExp(i).dMax = 360
        gvarExp(i).szUnit = "°"

        i = i + 1
        gvarExp(i).szName = "HRTF Set"
        gvarExp(i).szDescription = "Sets the file name of a HRTF set. The absolute path is given by the 'HRTF set' data directory."
        gvarExp(i).Flags = VariableFlags.vfVectorized Or VariableFlags.vfFileName Or VariableFlags.vfRequired
        ' Only types 0 and 2 read this variable. There it is required, and its entry count
        ' multiplies the number of items.
        gvarExp(i).szDefault = "dtf B test1.sofa"
        gvarExp(i).szUnit = "*.sofa"

        i = i + 1
        gvarExp(i).szName = "Response Condition"
        gvarExp(i).szDescription = "Define which word(s) are tested:" &
            vbCrLf & "2: verb" &
            vbCrLf & "3: number" &
            vbCrLf & "4: adjective" &
            vbCrLf & "5: object" &
            vbCrLf & "Can also be vectorized, e.g. ""3 4 5"" to test all three words."
        gvarExp(i).Flags = VariableFlags.vfVectorized Or VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfOptional
        gvarExp(i).dMax = 5
        gvarExp(i).dMin = 2
        ' Five conditions, the first of which tests all four words. OnStartExperiment handles the
        ' exact string "2 3 4 5", or an empty condition, by enabling every group and scoring out
        ' of 4.
        gvarExp(i).szDefault = "2 3 4 5;2;3;4;5"

        i = i + 1
        gvarExp(i).szName = "Stimulation Strategy"
        gvarExp(i).szDescription = "Sets the stimulation strategy. For acoustic stimulation, type 'Acoustic'. For electric stimulation, type 'Clinical' (= HDCIS/FSP/FS4, depending on MAESTRO fittings) for the everyday fitting, or 'SELECT_[0/1]_x_x', 'SELECT_2_x_x/x', 'SELECT_[0/1]_x_x_x-x/x-x' or 'SELECT_2_x_x/x_x-x/x-x' of different SELECT configurations."
        ' Marked disabled, yet OnCreateItemList requires this variable and multiplies the item
        ' count by its length whenever output is electric or vocoder. For acoustic modes it writes
        ' the fixed strategy "Acoustic" instead.
        gvarExp(i).Flags = VariableFlags.vfDisabled
        gvarExp(i).szDefault = "Acoustic" & _
                               ";Clinical" & _
                               ";SELECTx_x_x" & _
                               ";SELECT_x_x_x/x" & _
                               ";SELECTx_x_x_x-x/x-x" & _
                               ";SELECT_x_x_x/x_x-x/x-x" 'Because e.g. SELECT_1_8_8/5_8-2/2-1 (x_x_x/x_x-x/x-x) contains "_"

        ' Leaves i one past the last variable. It is not used afterwards.
        i = i + 1

        'Normally, a single tone stimulus with a frequency selected on tab "All Tones"
        'is calibrated prior to use in the Audiometer forms. This is why, the default
        'signal is set to a single tone when loading and switching experiments.

        'Target signal amplitude - half SNR
        SignalDefault(0, 10, 30, 25, 125, 0, 0, 21)

        'Target signal amplitude + half SNR
        SignalDefault(1, 10, 30, 25, 125, 0, 0, 21)

        'Disable form list entries that are not implemented
        frmMain.SetResultList("Plot Staircase;(Re)Calc SRT")

        'Set Callback procedure
        frmSettings.SetOnSetCallback(AddressOf EventsSettings.OnSet)
        ' The four handlers registered with frmSettings come from EventsSettings. Because OnLoad
        ' runs on every experiment load, registration is repeated each time.
        frmSettings.SetOnLoadCallback(AddressOf EventsSettings.OnLoad)
        frmSettings.SetOnExpTypeCallback(AddressOf EventsSettings.OnExpTypeChange)
        frmSettings.SetOnOutputDeviceChangeCallback(AddressOf EventsSettings.OnOutputDeviceChange)

    End Sub
	
	''' <summary>
	''' Sets the text and Tag of the forty word buttons, initialises frmExp for the given type, then
	''' shows and positions it. Button names end in a letter a to j followed by a group digit: 0
	''' verbs, 1 numbers, 2 adjectives, 3 objects. The Tag holds the digit that GetResponses reports
	''' and that GetTargetWords decodes, so a changed Tag must be mirrored in GetTargetWords.
	''' </summary>
	Public Sub OnExpShow(ByRef lType As Integer, ByRef rectPos As RECT, Optional ByRef lFlags As frmExp.EXPFLAGS = 0)
        Dim alTmp() As Integer
        Dim aszTmp() As String
        Dim szErr As String
        With frmExp
            ' The continue button. OnStartExperiment shows it before each trial and waits for it
            ' before playing.
            ._cmdResponse_8.Text = "Weiter"
            ._cmdResponse_8a0.Text = "bekommt"
            ' Tags are not assigned in letter order: a is 0, i is 1, e is 2, and so on. A button's
            ' letter therefore says nothing about its digit; only the Tag counts.
            ._cmdResponse_8a0.Tag = "0"
            ._cmdResponse_8i0.Text = "sieht"
            ._cmdResponse_8i0.Tag = "1"
            ._cmdResponse_8e0.Text = "kauft"
            ._cmdResponse_8e0.Tag = "2"
            ._cmdResponse_8c0.Text = "gibt"
            ._cmdResponse_8c0.Tag = "3"
            ._cmdResponse_8h0.Text = "schenkt"
            ._cmdResponse_8h0.Tag = "4"
            ._cmdResponse_8j0.Text = "verleiht"
            ._cmdResponse_8j0.Tag = "5"
            ._cmdResponse_8d0.Text = "hat"
            ._cmdResponse_8d0.Tag = "6"
            ._cmdResponse_8b0.Text = "gewann"
            ._cmdResponse_8b0.Tag = "7"
            ._cmdResponse_8g0.Text = "nahm"
            ._cmdResponse_8g0.Tag = "8"
            ._cmdResponse_8f0.Text = "malt"
            ._cmdResponse_8f0.Tag = "9"

            ._cmdResponse_8b1.Text = "drei"
            ._cmdResponse_8b1.Tag = "0"
            ._cmdResponse_8g1.Text = "neun"
            ._cmdResponse_8g1.Tag = "1"
            ._cmdResponse_8e1.Text = "sieben"
            ._cmdResponse_8e1.Tag = "2"
            ._cmdResponse_8f1.Text = "acht"
            ._cmdResponse_8f1.Tag = "3"
            ._cmdResponse_8c1.Text = "vier"
            ._cmdResponse_8c1.Tag = "4"
            ._cmdResponse_8d1.Text = "fünf"
            ._cmdResponse_8d1.Tag = "5"
            ._cmdResponse_8a1.Text = "zwei"
            ._cmdResponse_8a1.Tag = "6"
            ._cmdResponse_8j1.Text = "achtzehn"
            ._cmdResponse_8j1.Tag = "7"
            ._cmdResponse_8i1.Text = "zwölf"
            ._cmdResponse_8i1.Tag = "8"
            ._cmdResponse_8h1.Text = "elf"
            ._cmdResponse_8h1.Tag = "9"

            ._cmdResponse_8b2.Text = "große"
            ._cmdResponse_8b2.Tag = "0"
            ._cmdResponse_8d2.Text = "kleine"
            ._cmdResponse_8d2.Tag = "1"
            ._cmdResponse_8a2.Text = "alte"
            ._cmdResponse_8a2.Tag = "2"
            ._cmdResponse_8e2.Text = "nasse"
            ._cmdResponse_8e2.Tag = "3"
            ._cmdResponse_8h2.Text = "schwere"
            ._cmdResponse_8h2.Tag = "4"
            ._cmdResponse_8c2.Text = "grüne"
            ._cmdResponse_8c2.Tag = "5"
            ._cmdResponse_8i2.Text = "teure"
            ._cmdResponse_8i2.Tag = "6"
            ._cmdResponse_8g2.Text = "schöne"
            ._cmdResponse_8g2.Tag = "7"
            ._cmdResponse_8f2.Text = "rote"
            ._cmdResponse_8f2.Tag = "8"
            ._cmdResponse_8j2.Text = "weiße"
            ._cmdResponse_8j2.Tag = "9"

            ._cmdResponse_8c3.Text = "Blumen"
            ._cmdResponse_8c3.Tag = "0"
            ._cmdResponse_8j3.Text = "Tassen"
            ._cmdResponse_8j3.Tag = "1"
            ._cmdResponse_8a3.Text = "Autos"
            ._cmdResponse_8a3.Tag = "2"
            ._cmdResponse_8b3.Text = "Bilder"
            ._cmdResponse_8b3.Tag = "3"

            ._cmdResponse_8d3.Text = "Dosen"
            ._cmdResponse_8d3.Tag = "4"
            ._cmdResponse_8h3.Text = "Sessel"
            ._cmdResponse_8h3.Tag = "5"
            ._cmdResponse_8e3.Text = "Messer"
            ._cmdResponse_8e3.Tag = "6"
            ._cmdResponse_8g3.Text = "Schuhe"
            ._cmdResponse_8g3.Tag = "7"
            ._cmdResponse_8i3.Text = "Steine"
            ._cmdResponse_8i3.Tag = "8"
            ._cmdResponse_8f3.Text = "Ringe"
            ._cmdResponse_8f3.Tag = "9"

            ._lblVisu_8.Visible = False
        End With

        ' Init returns an error text. When the text is non-empty, a message box is shown and the
        ' form is never shown or positioned. Because this is a Sub, callers get no failure value.
        szErr = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)

        If Len(szErr) Then
            MsgBox(szErr, MsgBoxStyle.Critical)
            Exit Sub
        End If

        ReDim aszTmp(0)
        aszTmp(0) = "!"
        ' Wrapping the array in parentheses passes a copy of the reference by value, even to a
        ' ByRef parameter. The callee therefore cannot replace aszTmp itself.
        frmExp.SetVisuCaption((aszTmp))

        aszTmp(0) = "Weiter"
        frmExp.SetResponseNames((aszTmp), Nothing, Nothing, Nothing)

        aszTmp = Split(gszExpResponseNames(lType), ";")
        ' Called a second time with the names split on ";", which gives three names from
        ' "Eins;Zwei;Drei" for every type.
        frmExp.SetResponseNames((aszTmp), Nothing, Nothing, Nothing)

        ' The array is sized glExpAFC - 1, so AFC 1 gives a single element. Only type 0 configures
        ' response buttons here; for types 1 to 3 this Select and the key Select below do nothing.
        ReDim alTmp(glExpAFC(lType) - 1)
        Select Case lType

            Case 0
                alTmp(0) = 0

                frmExp.SetResponseButtons((alTmp), 6, 6)
        End Select

        'KEY CODES
        ReDim alTmp(glExpAFC(lType) - 1)
        Select Case lType

            Case 0
                ' For type 0, the single alternative is bound to the Down arrow, and Up is passed
                ' for the two further key arguments.
                alTmp(0) = Keys.Down

                frmExp.SetResponseKeys((alTmp), Keys.Up, Keys.Up)

        End Select

        ' Selected through INISettings.glExpType rather than lType. The two give the same text
        ' here, because every type stores the same request.
        frmExp.SetRequestText(gszExpRequestText(INISettings.glExpType), System.Drawing.Color.Black)
        'This routine MUST call frmExp.Setup for each experiment and for each form used!
        'Call a form's Show methods after setup:
        'Before a form is loaded into memory, a Load form statement has to be executed.
        'Otherwise Visual Basic will load the form when referring to a not-loaded form.
        'No direct call to frmMain or frmSettings should be made here, since they have
        'been loaded already in OnStartup and are updated automatically.

        'Call forms methods here:
        frmExp.Show()

        'Move the form to its designated location
        frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)

        'Do not Hide a form here, because this would unload it.

    End Sub
	
	''' <summary>
	''' Rebuilds the item list as the full cross product of the variables and returns 0. It returns
	''' 1 after showing a message when a required variable is missing. Response conditions form the
	''' outermost block in shuffled order; repetitions form the innermost loop. Types, output modes
	''' and variable counts determine which optional dimensions apply.
	''' </summary>
	Public Function OnCreateItemList() As Integer
        'In this routine, you should define all legal values for all variables
        'The most forgiving approach is to define all values possible, then
        'filter out impossible combinations when creating the ItemList.
		
		Dim szError As String
        Dim lsHRTF As Integer = 1
		Dim lsRepetition As Integer = 1
        Dim lsICount As Integer = 1

        szError = Nothing

		' Variables 0 to 6 and 8 are required for every type. Variable 7 is checked only for types
		' 0 and 2, and variable 9 only for electric and vocoder output. Or does not short-circuit,
		' but every operand is a plain Is Nothing test.
		If INISettings.gvarExp(0).varValue Is Nothing Or _
		   INISettings.gvarExp(1).varValue Is Nothing Or _
		   INISettings.gvarExp(2).varValue Is Nothing Or _
		   INISettings.gvarExp(3).varValue Is Nothing Or _
		   INISettings.gvarExp(4).varValue Is Nothing Or _
		   INISettings.gvarExp(5).varValue Is Nothing Or _
		   INISettings.gvarExp(6).varValue Is Nothing Or _
		   INISettings.gvarExp(8).varValue Is Nothing Then

			szError = "Please define all Variables in Settings."
			GoTo ERROR_HANDLER
		End If

		' HRTF Files
		Select Case INISettings.glExpType
			'Acoustic Masking
            Case 0, 2
                If INISettings.gvarExp(7).varValue Is Nothing Then
                    szError = "Please define all Variables in Settings."
                    GoTo ERROR_HANDLER
                End If
                ' The number of HRTF files becomes a loop dimension. Types 1 and 3 keep lsHRTF at
                ' 1 and write no HRTF column.
                lsHRTF = INISettings.gvarExp(7).varValue.Length
            Case 3
        End Select


        'Repetition
        Select Case INISettings.glExpType
            Case 0, 1 
			'Non Repetition Exps
            Case 2, 3
                ' Only the constant types repeat items. A repetition setting of 0 or below is
                ' raised to 1, so every item still appears at least once.
                lsRepetition = Math.Max(INISettings.glRepetition, 1)
		End Select

        'Stimulation Strategy
        Select Case INISettings.gStimOutput

            'Electric
            Case STIM.GENMODE.genElectricalRIB, STIM.GENMODE.genElectricalNIC, STIM.GENMODE.genElectricalRIB2, STIM.GENMODE.genVocoder
                If INISettings.gvarExp(9).varValue Is Nothing Then
                    szError = "Please define all Variables in Settings."
                    GoTo ERROR_HANDLER
                End If
                ' Each strategy in variable 9 multiplies the items for electric and vocoder
                ' output. genAcoustical and the other acoustic modes keep lsICount at 1.
                lsICount = INISettings.gvarExp(9).varValue.Length

            Case STIM.GENMODE.genAcousticalUnity

                'Acoustic
            Case STIM.GENMODE.genAcousticalBeRTA
        End Select

        ' Randomize seeds the Visual Basic Rnd generator only. The shuffle below uses its own
        ' System.Random instance.
        Randomize()
		With ItemList
			.Clear()
            ' Must equal the product of the loop bounds below. Masker 2 azimuth is not a factor.
            ' With the defaults under type 0 and acoustic output, assuming each list holds its
            ' semicolon-separated entries, the count is 1 x 1 x 5 x 2 x 2 x 2 x 1 HRTF x 5
            ' conditions = 200 items.
            .ItemCount = (UBound(INISettings.gvarExp(0).varValue) + 1) * (UBound(INISettings.gvarExp(1).varValue) + 1) * (UBound(INISettings.gvarExp(2).varValue) + 1) * (UBound(INISettings.gvarExp(3).varValue) + 1) * (UBound(INISettings.gvarExp(4).varValue) + 1) * (UBound(INISettings.gvarExp(5).varValue) + 1) * lsHRTF * (UBound(INISettings.gvarExp(8).varValue) + 1) * lsICount * lsRepetition

			Dim lIndex As Integer = 0

            ' Fisher-Yates shuffle of a copy of the response conditions. Each i swaps with a
            ' random j from 0 to i inclusive, so every ordering is equally likely, and variable 8
            ' itself keeps its order. Each run of the list creation produces a new block order.
            Dim arr As Array = CopyArray(INISettings.gvarExp(8).varValue)
            Dim rnd As New Random()
            For i As Integer = arr.Length - 1 To 1 Step -1
                ' Pick random element to swap.
                Dim j As Integer = rnd.Next(i + 1) ' 0 <= j <= i
                ' Swap.
                Dim tmp As Object = arr.GetValue(i)
                arr.SetValue(arr.GetValue(j), i)
                arr.SetValue(tmp, j)
            Next

            ' The loop nesting matches the factors of ItemCount, so lIndex runs exactly from 0 to
            ' ItemCount - 1. Each block of items under one j shares a single response condition.
            For j As Integer = 0 To UBound(arr)
                For t As Integer = 0 To UBound(INISettings.gvarExp(0).varValue)
                    For l As Integer = 0 To UBound(INISettings.gvarExp(1).varValue)
                        For k As Integer = 0 To UBound(INISettings.gvarExp(2).varValue)
                            For i As Integer = 0 To UBound(INISettings.gvarExp(3).varValue)
                                For n As Integer = 0 To UBound(INISettings.gvarExp(4).varValue)
                                    For m As Integer = 0 To UBound(INISettings.gvarExp(5).varValue)
                                        For r As Integer = 0 To lsHRTF - 1
                                            For o As Integer = 0 To lsICount - 1
                                                For p As Integer = 0 To lsRepetition - 1

                                                    ' INDEX is one-based and stored as text.
                                                    .Item(lIndex, "INDEX") = TStr(lIndex + 1)
                                                    .Item(lIndex, "MASKER ID") = Trim(INISettings.gvarExp(2).varValue(k))
                                                    'Do not separate different setups by testing condition, this should be
                                                    'controlled fromthe outside.
                                                    Select Case INISettings.glExpType
                                                        Case 0, 2
                                                            .Item(lIndex, "T AZI") = INISettings.gvarExp(1).varValue(l)
                                                            .Item(lIndex, "M1 AZI") = INISettings.gvarExp(4).varValue(n)
                                                            ' Masker 2 azimuth uses index n from the masker 1
                                                            ' azimuth loop, which pairs the two azimuth lists
                                                            ' entry by entry.
                                                            .Item(lIndex, "M2 AZI") = INISettings.gvarExp(6).varValue(n)
                                                            .Item(lIndex, "HRTF SET") = INISettings.gvarExp(7).varValue(r)


                                                        Case 1, 3
                                                            .Item(lIndex, "T ITD") = INISettings.gvarExp(1).varValue(l)
                                                            .Item(lIndex, "M1 ITD") = INISettings.gvarExp(4).varValue(n)
                                                            .Item(lIndex, "M2 ITD") = INISettings.gvarExp(6).varValue(n)

                                                    End Select

                                                    'Quiet Masker Selected
                                                    If (LCase(Trim(INISettings.gvarExp(2).varValue(k))) = "quiet") Then
                                                        Select Case INISettings.glExpType
                                                            Case 0, 1
                                                                .Item(lIndex, "T Start Amp") = INISettings.gvarExp(0).varValue(t)
                                                                .Item(lIndex, "M1 START AMP") = ""
                                                                .Item(lIndex, "M2 START AMP") = ""
                                                            Case 2, 3
                                                                .Item(lIndex, "T Amp") = INISettings.gvarExp(0).varValue(t)
                                                                .Item(lIndex, "M1 AMP") = ""
                                                                .Item(lIndex, "M2 AMP") = ""

                                                        End Select
                                                    Else
                                                        Select Case INISettings.glExpType
                                                            Case 0, 1
                                                                .Item(lIndex, "T Start Amp") = INISettings.gvarExp(0).varValue(t)
                                                                .Item(lIndex, "M1 START AMP") = Trim(LCase(INISettings.gvarExp(3).varValue(i)))
                                                                .Item(lIndex, "M2 START AMP") = Trim(LCase(INISettings.gvarExp(5).varValue(m)))
                                                            Case 2, 3
                                                                .Item(lIndex, "T Amp") = INISettings.gvarExp(0).varValue(t)
                                                                .Item(lIndex, "M1 AMP") = Trim(LCase(INISettings.gvarExp(3).varValue(i)))
                                                                .Item(lIndex, "M2 AMP") = Trim(LCase(INISettings.gvarExp(5).varValue(m)))

                                                        End Select
                                                    End If
                                                    ' The shuffled condition for this block, stored as
                                                    ' text. OnStartExperiment trims it before comparing
                                                    ' and splitting.
                                                    .Item(lIndex, "Response Condition") = arr.GetValue(j).ToString

                                                    Select Case INISettings.gStimOutput 'expects integer

                                                        'Electric
                                                        Case STIM.GENMODE.genElectricalRIB, STIM.GENMODE.genElectricalNIC, STIM.GENMODE.genElectricalRIB2, STIM.GENMODE.genVocoder
                                                            ' For electric and vocoder output, the strategy
                                                            ' comes from entry o of variable 9.
                                                            ' CIModePlayStimulus later rejects a blank strategy.
                                                            .Item(lIndex, "Stimulation Strategy") = INISettings.gvarExp(9).varValue(o)

                                                        Case STIM.GENMODE.genAcoustical, STIM.GENMODE.genAcousticalUnity, STIM.GENMODE.genAcousticalBeRTA
                                                            ' genAcoustical appears here but not in the earlier
                                                            ' strategy Select. It still counts one strategy,
                                                            ' because lsICount defaults to 1.
                                                            .Item(lIndex, "Stimulation Strategy") = "Acoustic"

                                                    End Select

                                                    lIndex += 1
                                                Next p
                                            Next o
                                        Next r
                                    Next m
                                Next n
                            Next i
                        Next k
                    Next l
                Next t
            Next j
            .SetOptimalColWidth()
			OnCreateItemList = 0
		End With

		Exit Function

ERROR_HANDLER: 
		MsgBox(szError, MsgBoxStyle.Critical, "Create Item List")
        OnCreateItemList = 1
        Exit Function

	End Function
	
	''' <summary>
	''' Plays one row without collecting responses. Fresh rows get their level and sound columns
	''' reset and refilled; other rows are played from their existing columns. Returns "" on success
	''' or cancel, or "Experiment Error: " plus the detail. lTO is ByRef, so the caller sees the
	''' timeout or duration this call leaves behind.
	''' </summary>
	Public Function OnStimulateSelected(ByRef lRow As Integer, ByRef lTO As Integer, ByRef szLeft As String, ByRef szRight As String) As String
		Dim szError As String
		Dim szOut0 As String
		Dim szOut1 As String
		Dim szOut2 As String
		Dim dScale As Double
		
		szError = Nothing
		szOut0 = Nothing
		szOut1 = Nothing
		szOut2 = Nothing
		
		' Adds the largest configured delay to at least 5000. With the defaults (offsets 0 and
		' 500, masker 2 upper limit 350) and lTO 0, the result is 5000 + 500 = 5500.
		lTO = Math.Max(5000, lTO) + Math.Max(Math.Max(Val(INISettings.gconstExp(2).varValue), Val(INISettings.gconstExp(3).varValue)), Val(INISettings.gconstExp(5).varValue))
		
		With ItemList
			.ItemIndex = lRow
			
			' Only Fresh rows are reset and refilled by FillRandomSounds. A row already in
			' progress keeps its TARGET, MASKER and level columns and goes straight to
			' CreateStimulus.
			If .ItemStatus(.ItemIndex, "") = clsItemList.Status.Fresh Then
				.Item(.ItemIndex, "TARGET") = ""
				
				Select Case INISettings.glExpType
					Case 0, 1
						' Types 0 and 1 seed the level histories from the start levels. The quiet
						' check comes first, so the masker histories copy blanks for a quiet
						' masker.
						.Item(.ItemIndex, "T AMPS") = .Item(.ItemIndex, "T Start Amp")
						'If Masker type is Quiet (no masker)
						If (LCase(Trim(.Item(.ItemIndex, "MASKER ID"))) = "quiet") Then
							.Item(.ItemIndex, "M1 START AMP") = "" 'There is no need to generate the noise files in this case.
							.Item(.ItemIndex, "M2 START AMP") = ""
						End If
						
						.Item(.ItemIndex, "M1 AMPS") = Trim(LCase(.Item(.ItemIndex, "M1 Start Amp")))
						.Item(.ItemIndex, "M2 AMPS") = Trim(LCase(.Item(.ItemIndex, "M2 Start Amp")))
						.Item(.ItemIndex, "MASKER 1") = ""
						.Item(.ItemIndex, "MASKER 2") = ""
						
					' Constant types do not copy into the AMPS histories; they only clear the
					' sound columns.
					Case 2, 3
						'If Masker type is Quiet (no masker)
						If (LCase(Trim(.Item(.ItemIndex, "MASKER ID"))) = "quiet") Then
							.Item(.ItemIndex, "M1 AMP") = "" 'There is no need to generate the noise files in this case.
							.Item(.ItemIndex, "M2 AMP") = ""
						End If
						.Item(.ItemIndex, "MASKER 1") = ""
						.Item(.ItemIndex, "MASKER 2") = ""
				End Select
				
				'Create the Item
				szError = FillRandomSounds(lRow)
				.SetOptimalColWidth()
			End If
			
			If Len(szError) Then GoTo ERROR_HANDLER
			
			
			'Create Item's stimulus
			
			Call CreateStimulus(lRow, szOut0, szOut1, dScale, szError)
			' Cancel is tested before the error text, so a cancelled build returns "" rather than
			' an error.
			If gblnCancel Then GoTo USER_CANCELED
			If Len(szError) Then GoTo ERROR_HANDLER
			
			System.Windows.Forms.Application.DoEvents()
			
            'Output the item's Stimulus
            Select Case INISettings.gStimOutput
                ' The three acoustic modes go to PlayStimulus and the four electric or vocoder
                ' modes to CIModePlayStimulus. Any other mode plays nothing and ends without
                ' error.
                Case STIM.GENMODE.genAcoustical
                    szError = PlayStimulus(lRow, szOut0, szOut1, szOut2, dScale, lTO)
                Case STIM.GENMODE.genAcousticalUnity
                    szError = PlayStimulus(lRow, szOut0, szOut1, szOut2, dScale, lTO)
                Case STIM.GENMODE.genAcousticalBeRTA
                    szError = PlayStimulus(lRow, szOut0, szOut1, szOut2, dScale, lTO)
                Case STIM.GENMODE.genElectricalRIB
                    szError = CIModePlayStimulus(lRow, szOut0, szOut1, szOut2, dScale, lTO)

                Case STIM.GENMODE.genElectricalNIC
                    szError = CIModePlayStimulus(lRow, szOut0, szOut1, szOut2, dScale, lTO)
                Case STIM.GENMODE.genElectricalRIB2
                    szError = CIModePlayStimulus(lRow, szOut0, szOut1, szOut2, dScale, lTO)
                Case STIM.GENMODE.genVocoder
                    szError = CIModePlayStimulus(lRow, szOut0, szOut1, szOut2, dScale, lTO)

                Case Else
            End Select

            System.Windows.Forms.Application.DoEvents()

            'Check if the function has been canceled
            If gblnCancel Then
                frmMain.SetStatus("Stimulation canceled")
                GoTo USER_CANCELED
            End If

            'An error has occured
            If Len(szError) Then GoTo ERROR_HANDLER

            'Finished properly
            OnStimulateSelected = ""

        End With
		
		Exit Function
		
' Both exits return "". The caller can tell a cancel from success only through gblnCancel.
USER_CANCELED: 
		frmMain.SetStatus("Stimulation of selected item(s) canceled")
		szError = ""
		OnStimulateSelected = ""
		Exit Function
		
ERROR_HANDLER: 
		frmMain.SetStatus("Error when stimulating item")
		OnStimulateSelected = "Experiment Error: " & szError
		
	End Function
	
    ''' <summary>
    ''' Step factor f(i) = factor x 1.14^-i. With the default factor 1.5: i = 0 gives 1.5, i = 13
    ''' gives about 0.273, and i = 14 gives about 0.240. That last value is the first at or below
    ''' the 0.25 stop level used in OnStartExperiment.
    ''' </summary>
    Public Function CalcFi(ByVal li As Double) As Double
        CalcFi = (Val(INISettings.gconstExp(1).varValue) * (1.14 ^ (-1 * li)))
    End Function

    ''' <summary>
    ''' Returns the SNR step for the next adaptive trial, rounded to two decimals. It compares the
    ''' last correct count against 50 % of the words tested and scales the difference by f(i) / 0.1.
    ''' It needs at least one entry in CORRECT, which holds because OnStartExperiment calls it only
    ''' after an item's first trial.
    ''' </summary>
    Function CalcDeltaSNR(ByVal lRow As Integer) As Double
        Dim dDeltaSNR As Double
        Dim dRes As Double
        Dim dFi As Double

        Dim li As Double
        Dim szCorrect() As String
        Dim aszWordsInCondition() As String
        Dim lNrOfWords As Integer
        Dim dResOverMaxRes As Double
        Dim dProb As Double
        Dim ddFi As Double

        With FWintern.ItemList

            'Define sigma / (Flanks / dB)
            ddFi = 0.1

            'Get former turnarounds
            li = Val(FWintern.ItemList.Item(lRow, "TURNAROUNDS (i)"))

            'calc former f(i)
            dFi = CalcFi(li)

            'Get correct count on items
            szCorrect = Split(.Item(lRow, "CORRECT"), " ")

            'Take number of words in response condition to calculate max res number
            aszWordsInCondition = Split(Trim(.Item(.ItemIndex, "RESPONSE CONDITION")), " ")
            ' Counts space-separated codes: "2 3 4 5" gives 4, and "3" gives 1. The condition is
            ' taken from .ItemIndex, so it matches lRow only because OnStartExperiment passes
            ' .ItemIndex.
            lNrOfWords = aszWordsInCondition.Length

            'Take last correct
            dResOverMaxRes = Val(szCorrect(UBound(szCorrect))) / lNrOfWords

            'Hit probability for convergence at 50%
            dProb = 0.5

            ' With f(i) 1.5 and 4 of 4 correct: -(1.5 x (1 - 0.5) / 0.1) = -7.5, which lowers the
            ' SNR. With 0 of 4 correct the result is +7.5, and with 2 of 4 it is 0.
            dDeltaSNR = - (dFi * (dResOverMaxRes - dProb) / ddFi) * 1

            dRes = System.Math.Round(dDeltaSNR, 2) 'dDeltaSNR

        End With

        CalcDeltaSNR = dRes

    End Function

    ''' <summary>
    ''' Runs every item in sequence. Types 0 and 1 revisit an item adaptively until the step factor
    ''' is small enough; types 2 and 3 play one trial per item. Returns "" when finished, cancelled
    ''' or stopped at ERROR_OCCURED, and "Experiment Error: " plus the detail only through
    ''' ERROR_HANDLER.
    ''' </summary>
    Public Function OnStartExperiment(ByRef lRow As Integer) As String
		'This function is called when starting an experiment from the Experiment's
		'menu. It should initialize any parameters, setups, reset and repeat counters,
		'then call ExecTrial to run each individual trial in the experiment.
		Dim szError As String
		Dim lTO As Integer
        Dim lTimer As Long
        Dim lButton As Integer
		
		' Passed ByRef to the play functions. PlayStimulus replaces it with the duration of the
		' played file, so the next wait uses three times that duration. CIModePlayStimulus leaves
		' it unchanged, so WaitForReady then gets 3 x 3000.
		lTO = 3000
		
		'make sure button column width fits
		With ItemList
			.SetOptimalColWidth()
			If Len(szError) Then
				szError = "The following errors occured:" & vbCrLf & szError
				GoTo ERROR_HANDLER
			End If
			
			frmExp.SetRequestText(gszExpRequestText(INISettings.glExpType), System.Drawing.Color.Black)
            frmExp.ShowBlankScreen(INISettings.gblnExpOnTop)
            'Display the Bitmap and wait for the space key to start
			frmExp.DisableResponse()
			frmExp.ShowStartScreen()
            frmExp.SetProgress(0, "")
            ' Disabling all four groups also resets every button colour, so no earlier selection
            ' can leak into the first response.
            Exp8EnableAllButtons(False, False, False, False)
            frmExp._cmdResponse_8.Visible = False
            frmExp._lblVisu_8.Visible = False
			
            frmMain.SetProgressbar(0)

            'Loop for each record in List
            Do

                Select Case INISettings.glExpType
                    Case 0, 1 'Speech Test, Speech Test ITD

                        'Check for next call
                        If .ItemStatus(.ItemIndex, "") = clsItemList.Status.Fresh Then
                            'Set Amplitudes in ItemList items
                            .Item(.ItemIndex, "T AMPS") = .Item(.ItemIndex, "T Start Amp")
                            ' On an item's first visit the start levels become the first history
                            ' entries. All per-item result columns are cleared, so a restarted
                            ' item begins from its start levels with no turnarounds.
                            .Item(.ItemIndex, "M1 AMPS") = Trim(LCase(.Item(.ItemIndex, "M1 Start Amp")))
                            .Item(.ItemIndex, "M2 AMPS") = Trim(LCase(.Item(.ItemIndex, "M2 Start Amp")))

                            .Item(.ItemIndex, "TARGET") = ""
                            .Item(.ItemIndex, "MASKER 1") = ""
                            .Item(.ItemIndex, "MASKER 2") = ""
                            .Item(.ItemIndex, "M2 OFFSETS") = ""
                            .Item(.ItemIndex, "RESPONSES") = ""
                            .Item(.ItemIndex, "Correct") = ""
                            .Item(.ItemIndex, "TURNAROUNDS (I)") = ""
                            .Item(.ItemIndex, "SRT") = ""

                        Else

                            ' On later visits the level columns are extended from their last
                            ' entries. The target moves up by half the step and each present
                            ' masker moves down by half, so the SNR changes by the full step.
                            ' Example: last target 15 and step -7.5 give a new target of 11.25,
                            ' and a masker at 14 becomes 17.75.
                            Dim szAmpSens() As String
                            Dim dAmp As Double

                            'target

                            szAmpSens = Split(.Item(.ItemIndex, "T AMPS"), " ")
                            dAmp = Val(szAmpSens(UBound(szAmpSens)))
                            .AppendToItem(.ItemIndex, "T AMPS", False, " ", TStr(Math.Round(dAmp + (0.5 * CalcDeltaSNR(.ItemIndex)), 2)))

                            'masker 1
                            szAmpSens = Split(.Item(.ItemIndex, "M1 AMPS"), " ")
                            ' A blank last entry means a quiet masker. Nothing is appended then,
                            ' so that history stays empty.
                            If Not Trim(szAmpSens(UBound(szAmpSens))) = "" Then
                                dAmp = Val(szAmpSens(UBound(szAmpSens)))
                                .AppendToItem(.ItemIndex, "M1 AMPS", False, " ", TStr(Math.Round(dAmp - (0.5 * CalcDeltaSNR(.ItemIndex)), 2)))
                            End If

                            'masker 2
                            szAmpSens = Split(.Item(.ItemIndex, "M2 AMPS"), " ")
                            If Not Trim(szAmpSens(UBound(szAmpSens))) = "" Then
                                dAmp = Val(szAmpSens(UBound(szAmpSens)))
                                .AppendToItem(.ItemIndex, "M2 AMPS", False, " ", TStr(Math.Round(dAmp - (0.5 * CalcDeltaSNR(.ItemIndex)), 2)))
                            End If

                        End If
                        ' Trimmed so that the exact comparison with "2 3 4 5" and the Split on
                        ' spaces both work later in this trial.
                        .Item(.ItemIndex, "RESPONSE CONDITION") = Trim(.Item(.ItemIndex, "RESPONSE CONDITION"))

                        'create stimulus
                        WaitHP(lTimer, 0)


                        'Create the target and masker stimuli

                        Dim crnd As Integer 'counts the number of re-randomizations
                        Dim szOut0 As String = Nothing
                        Dim szOut1 As String = Nothing
                        Dim szOut2 As String = Nothing
                        Dim dSPL As Double
                        Dim aszTarget() As String
                        Dim szTarget As String

                        ' Up to 11 builds: the first attempt plus 10 retries, each retry noted as
                        ' "retry #n" in DESCRIPTION. An error from FillRandomSounds aborts the
                        ' whole experiment at once, whereas CreateStimulus errors only trigger a
                        ' retry.
                        crnd = 0
                        Do
                            'Create the Item
                            szError = FillRandomSounds(.ItemIndex)

                            If Len(szError) Then GoTo ERROR_HANDLER

                            ' In adaptive types TARGET holds one space-separated entry per trial.
                            ' The last entry belongs to this trial and is what scoring compares
                            ' against.
                            aszTarget = Split(.Item(.ItemIndex, "TARGET"), " ")
                            szTarget = aszTarget(UBound(aszTarget))

                            CreateStimulus(.ItemIndex, szOut0, szOut1, dSPL, szError) 'Create the target stimulus, constant SNR

                            'Check if the function has been canceled
                            If gblnCancel Then GoTo USER_CANCELED

                            If Len(szError) = 0 Then Exit Do

                            If (crnd >= 10) Then Exit Do
                            crnd = crnd + 1
                            .AppendToItem(.ItemIndex, "DESCRIPTION", False, " ", "retry #" & TStr(crnd))

                        Loop

                        ' Line breaks are replaced so the text fits on one status line and in one
                        ' Description cell. The item is marked FinishedError, and Exit Select
                        ' jumps to the loop end and the next item.
                        If Len(szError) Then
                            szError = szError.Replace(vbCrLf, " - ").Replace(vbLf, " - ")
                            .AppendToItem(.ItemIndex, "Description", False, " ", szError)
                            frmMain.SetStatus("Item " & TStr(.ItemIndex + 1) & ": " & szError)

                            .ItemStatus(.ItemIndex, szError) = clsItemList.Status.FinishedError

                            szError = Nothing
                            frmExp.ShowNextScreen("Weiter...", System.Drawing.Color.Black, False)
                            Exit Select
                        End If
						
                        If gblnCancel Then GoTo USER_CANCELED
                        ' lButton still holds the last button from the previous trial's response
                        ' loop. That value is Iblank unless cancel ended that loop.
                        If lButton = frmExp.MButton.Icancel Then GoTo USER_CANCELED
                        'Check if experiment is running
                        System.Windows.Forms.Application.DoEvents()
                        'Wait for response to display the next item
                        frmExp.EnableResponse(False)
                        frmExp._cmdResponse_8.Visible = True
                        frmExp._cmdResponse_8.Enabled = True
                        System.Windows.Forms.Application.DoEvents()
                        lButton = frmExp.MButton.Iblank
                        ' Only Inext, Icancel, Ioff, Ipause or a global cancel ends this wait.
                        ' Afterwards only Icancel stops the run; Ioff and Ipause go on into the
                        ' trial just as Inext does.
                        Do
                            System.Windows.Forms.Application.DoEvents()
                            frmExp.GetResponse(lButton)
                        Loop Until (lButton = frmExp.MButton.Inext) Or (lButton = frmExp.MButton.Icancel) Or _
                               (lButton = frmExp.MButton.Ioff) Or (lButton = frmExp.MButton.Ipause) Or _
                               gblnCancel

                        frmExp.DisableResponse()
                        ' Marking Processing here is what sends the item's next visit into the
                        ' level-adjusting branch.
                        .ItemStatus(.ItemIndex, "") = clsItemList.Status.Processing
                        If gblnCancel Then GoTo USER_CANCELED

                        If lButton = frmExp.MButton.Icancel Then GoTo USER_CANCELED
                        'Clear streaming signal
                        frmExp.ShowStimScreen(frmExp.MButton.Istart, 0)
                        frmExp._cmdResponse_8.Visible = False
                        System.Windows.Forms.Application.DoEvents()
                        'Wait for pre-noise break
                        WaitHP(lTimer, 0)
                        ' A WaitHP call with 0 precedes each timed wait. A True result from the
                        ' timed call is treated as a cancel.
                        If WaitHP(lTimer, INISettings.glPreStimBreak) Then GoTo USER_CANCELED
                        'Display start screen
                        frmExp.ShowStimScreen(frmExp.MButton.Iblank, 0)
                        System.Windows.Forms.Application.DoEvents()
                        If Len(szError) Then GoTo ERROR_HANDLER
                        'Wait for pre-stimulus break
                        WaitHP(lTimer, 0)
                        If WaitHP(lTimer, INISettings.glPreStimVisu) Then GoTo USER_CANCELED
                        If gblnCancel Then
                            frmMain.SetStatus("Stimulation canceled")
                            ' This exit returns "", so the caller sees a cancel at this point the
                            ' same as success.
                            GoTo ERROR_OCCURED
                        End If
                        System.Windows.Forms.Application.DoEvents()
                        'Output the item's stimulus
                        Select Case INISettings.gStimOutput
                            Case STIM.GENMODE.genAcoustical
                                szError = PlayStimulus(.ItemIndex, szOut0, szOut1, szOut2, dSPL, lTO)
                            Case STIM.GENMODE.genAcousticalUnity
                                szError = PlayStimulus(.ItemIndex, szOut0, szOut1, szOut2, dSPL, lTO)
                            Case STIM.GENMODE.genAcousticalBeRTA
                                szError = PlayStimulus(.ItemIndex, szOut0, szOut1, szOut2, dSPL, lTO)

                            Case STIM.GENMODE.genElectricalRIB
                                szError = CIModePlayStimulus(.ItemIndex, szOut0, szOut1, szOut2, dSPL, lTO)
                            Case STIM.GENMODE.genElectricalNIC
                                szError = CIModePlayStimulus(.ItemIndex, szOut0, szOut1, szOut2, dSPL, lTO)
                            Case STIM.GENMODE.genElectricalRIB2
                                szError = CIModePlayStimulus(.ItemIndex, szOut0, szOut1, szOut2, dSPL, lTO)
                            Case STIM.GENMODE.genVocoder
                                szError = CIModePlayStimulus(.ItemIndex, szOut0, szOut1, szOut2, dSPL, lTO)

                        End Select
                        If gblnCancel Then GoTo USER_CANCELED
                        If Len(szError) Then GoTo ERROR_HANDLER


                        Dim szCorrectWords As String
                        ' Shows the experimenter the words of this trial's target, decoded from
                        ' the same characters that scoring uses.
                        szCorrectWords = GetTargetWords(szTarget)
                        frmMain.SetStatus("Finished playing. Correct words: " & szCorrectWords)
                        System.Windows.Forms.Application.DoEvents()


                        'Check if the function has been canceled
                        If gblnCancel Then
                            frmMain.SetStatus("Stimulation canceled")
                            GoTo USER_CANCELED
                        End If

                        'An error has occured
                        If Len(szError) Then GoTo ERROR_HANDLER

                        'Wait for post-stimulus pause
                        If WaitHP(lTimer, INISettings.glPostStimVisu) Then GoTo USER_CANCELED

                        frmMain.SetOutputStatus(0, 0)
                        frmMain.SetOutputStatus(1, 0)
                        'Display the visualization screen
                        frmExp.ShowStimScreen(frmExp.MButton.Istart, 0)
                        frmExp._cmdResponse_8.Visible = False

                        'Check response x
                        Dim bMask1, bMask2, bMask3, bMask4 As Boolean
                        Dim iresing As Integer

                        bMask1 = False
                        bMask2 = False
                        bMask3 = False
                        bMask4 = False
                        ' Stays 4 when all groups are enabled. In the loop branch the For leaves
                        ' iresing at the number of codes: "2 4" ends at 2 and "5" ends at 1. The
                        ' value is then the denominator for scoring and feedback.
                        iresing = 4
                        Dim szwordsingle As String
                        Dim aszWordsInCondition() As String
                        ' A condition that lists all four codes in another order, for example "5 4
                        ' 3 2", still takes the loop and also gives 4. Duplicate codes such as "3
                        ' 3" enable one group but count 2.
                        If (.Item(.ItemIndex, "RESPONSE CONDITION") <> "") And (.Item(.ItemIndex, "RESPONSE CONDITION") <> "2 3 4 5") Then
                            aszWordsInCondition = Split(Trim(.Item(.ItemIndex, "RESPONSE CONDITION")), " ")

                            For iresing = 0 To UBound(aszWordsInCondition)
                                szwordsingle = Trim(aszWordsInCondition(iresing))
                                Select Case szwordsingle
                                    Case "2"
                                        bMask1 = True
                                    Case "3"
                                        bMask2 = True
                                    Case "4"
                                        bMask3 = True
                                    Case "5"
                                        bMask4 = True
                                End Select
                            Next iresing

                        Else
                            bMask1 = True
                            bMask2 = True
                            bMask3 = True
                            bMask4 = True
                        End If

                        ' Enables only the groups to be tested and clears every button colour,
                        ' which resets the selection state that GetResponses reads.
                        Exp8EnableAllButtons(bMask1, bMask2, bMask3, bMask4)
                        lButton = frmExp.MButton.Iblank
                        If gblnCancel Then GoTo USER_CANCELED
                        'Wait for any responses
                        frmExp.EnableResponse(True)
                        frmExp._cmdResponse_8.Visible = False
                        ' Besides off, cancel and the global cancel flag, this loop ends only when
                        ' the continue button becomes visible again. It was hidden just before the
                        ' loop.
                        Do
                            System.Windows.Forms.Application.DoEvents()
                            frmExp.GetResponse(lButton)
                            'Timeout exit point
                        Loop Until (lButton = frmExp.MButton.Ioff) Or (lButton = frmExp.MButton.Icancel) Or _
                               gblnCancel Or frmExp._cmdResponse_8.Visible


                        Dim szResponses As String
                        ' GetResponses gives one character per group, as a digit or "x". Adaptive
                        ' items append it to the RESPONSES history.
                        szResponses = GetResponses()
                        .AppendToItem(.ItemIndex, "RESPONSES", False, " ", szResponses)

                        'Check if the function has been canceled
                        If gblnCancel Then GoTo USER_CANCELED

                        'Count correct
                        Dim dCorrect As Double
                        dCorrect = 0
                        ' Compares characters 2 to 5 of the target with characters 1 to 4 of the
                        ' response. Example: target characters "1284" against response "1x8x" give
                        ' 2 correct. A disabled group's "x" never matches, so the score counts
                        ' only the enabled groups. The positions stay aligned only while each
                        ' group gives exactly one character.
                        If Mid(szTarget, 2, 1) = Mid(szResponses, 1, 1) Then dCorrect += 1
                        If Mid(szTarget, 3, 1) = Mid(szResponses, 2, 1) Then dCorrect += 1
                        If Mid(szTarget, 4, 1) = Mid(szResponses, 3, 1) Then dCorrect += 1
                        If Mid(szTarget, 5, 1) = Mid(szResponses, 4, 1) Then dCorrect += 1

                        frmMain.SetStatus("Item " & TStr(.ItemIndex + 1) & " correct: " & TStr(dCorrect) & "/" & TStr(iresing))
                        'Check if the function has been canceled
                        If gblnCancel Then GoTo USER_CANCELED

                        'Check for turnaround register
                        If (.Item(.ItemIndex, "CORRECT") <> "") Then
                            Dim aszCorrect() As String
                            Dim dPC As Double
                            aszCorrect = Split(.Item(.ItemIndex, "CORRECT"), " ")
                            dPC = Val(aszCorrect(UBound(aszCorrect)))
                            ' A turnaround is a crossing of 50 %: falling below it from at or
                            ' above, rising above it from at or below, or landing on it from
                            ' elsewhere. Both scores are divided by the current iresing. With 2
                            ' words, a previous 1 (0.5) followed by 2 (1.0) counts as one. An
                            ' item's first trial never counts, because CORRECT is still empty
                            ' then.
                            If (((dCorrect / iresing) < 0.5) And ((dPC / iresing) >= 0.5)) Or (((dCorrect / iresing) > 0.5) And ((dPC / iresing) <= 0.5)) Or (((dCorrect / iresing) = 0.5) And (Not ((dPC / iresing) = 0.5))) Then

                                .Item(.ItemIndex, "TURNAROUNDS (i)") = TStr(Val(.Item(.ItemIndex, "TURNAROUNDS (i)")) + 1)

                            End If
                        End If

                        ' Appended only after the turnaround check, so during that check the last
                        ' entry of CORRECT was still the previous trial's score.
                        .AppendToItem(.ItemIndex, "CORRECT", False, " ", TStr(dCorrect))

                        frmExp.DisableResponse()
                        Exp8EnableAllButtons(False, False, False, False)
                        System.Windows.Forms.Application.DoEvents()

                        'Display response screen
                        'Check if the function has been canceled
                        If gblnCancel Then GoTo USER_CANCELED
                        If lButton = frmExp.MButton.Icancel Then GoTo USER_CANCELED
                        frmExp.ShowStimScreen(frmExp.MButton.Inext, 0)
                        System.Windows.Forms.Application.DoEvents()

                        ' With one scored word, the feedback is "richtig" or "nicht richtig".
                        ' Otherwise it is "k von n richtig". Every feedback text is drawn in dark
                        ' green.
                        If iresing = 1 Then
                            If dCorrect >= 1 Then
                                frmExp.ShowNextScreen("richtig", System.Drawing.Color.DarkGreen, True)
                                System.Windows.Forms.Application.DoEvents()
                            Else
                                frmExp.ShowNextScreen("nicht richtig", System.Drawing.Color.DarkGreen, True)
                                System.Windows.Forms.Application.DoEvents()
                            End If
                        Else
                            frmExp.ShowNextScreen(TStr(dCorrect) & " von " & TStr(iresing) & " richtig", System.Drawing.Color.DarkGreen, True)
                            System.Windows.Forms.Application.DoEvents()
                        End If

                        If gblnCancel Then GoTo USER_CANCELED

                        If Len(szError) Then
                            GoTo ERROR_HANDLER
                        End If


                        WaitHP(lTimer, 0)
                        If WaitHP(lTimer, INISettings.glInterStimBreak) Then GoTo USER_CANCELED

                        ' The item ends once f(i) is 0.25 or less; with factor 1.5 that takes 14
                        ' turnarounds. Result.CalcSRT then computes the SRT and the item is marked
                        ' FinishedOK. Until then the item stays Processing, and NextItem decides
                        ' what comes next.
                        If CalcFi(Val(.Item(.ItemIndex, "TURNAROUNDS (i)"))) <= 0.25 Then
                            Call Result.CalcSRT(.ItemIndex)
                            .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedOK
                        End If

                    ' Constant types play each item once at fixed levels. Result columns are
                    ' cleared on every visit, and RESPONSE and CORRECT are overwritten rather than
                    ' appended.
                    Case 2, 3 'Constant SNR conditions

                        .Item(.ItemIndex, "MASKER 1") = ""
                        .Item(.ItemIndex, "MASKER 2") = ""
                        .Item(.ItemIndex, "M2 OFFSETS") = ""
                        .Item(.ItemIndex, "RESPONSE") = ""
                        .Item(.ItemIndex, "Correct") = ""

                        .Item(.ItemIndex, "RESPONSE CONDITION") = Trim(.Item(.ItemIndex, "RESPONSE CONDITION"))

                        'create stimulus
                        WaitHP(lTimer, 0)

                        'Create the target and masker stimuli

                        Dim szOut0 As String = Nothing
                        Dim szOut1 As String = Nothing
                        Dim szOut2 As String = Nothing
                        Dim dSPL As Double
                        Dim szTarget As String
                        Dim crnd As Integer
                        crnd = 0
                        Do
                            ' TARGET is cleared before each attempt, so the whole column is this
                            ' item's target, unlike the histories in the adaptive types.
                            .Item(.ItemIndex, "TARGET") = ""

                            'Create the Item
                            szError = FillRandomSounds(.ItemIndex)

                            If Len(szError) Then GoTo ERROR_HANDLER

                            szTarget = .Item(.ItemIndex, "TARGET")

                            CreateStimulus(.ItemIndex, szOut0, szOut1, dSPL, szError) 'Create the target stimulus, constant SNR

                            'Check if the function has been canceled
                            If gblnCancel Then GoTo USER_CANCELED

                            If Len(szError) = 0 Then Exit Do

                            If (crnd >= 10) Then Exit Do
                            crnd = crnd + 1
                            .AppendToItem(.ItemIndex, "DESCRIPTION", False, " ", "retry #" & TStr(crnd))

                        Loop

                        If Len(szError) Then
                            szError = szError.Replace(vbCrLf, " - ").Replace(vbLf, " - ")
                            .AppendToItem(.ItemIndex, "Description", False, " ", szError)
                            frmMain.SetStatus("Item " & TStr(.ItemIndex + 1) & ": " & szError)
                            ' A failed build marks the item FinishedError and moves on, the same
                            ' as in the adaptive branch. Here, too, the retry notes stay in
                            ' DESCRIPTION.
                            .ItemStatus(.ItemIndex, szError) = clsItemList.Status.FinishedError

                            szError = Nothing
                            frmExp.ShowNextScreen("Weiter...", System.Drawing.Color.Black, False)
                            Exit Select
                        End If

                        If gblnCancel Then GoTo USER_CANCELED
                        If lButton = frmExp.MButton.Icancel Then GoTo USER_CANCELED
						
                        'Check if experiment is running
                        System.Windows.Forms.Application.DoEvents()
                        'Wait for response to display the next item
                        frmExp.EnableResponse(False)
                        frmExp._cmdResponse_8.Visible = True
                        frmExp._cmdResponse_8.Enabled = True
                        System.Windows.Forms.Application.DoEvents()
                        lButton = frmExp.MButton.Iblank
                        Do
                            System.Windows.Forms.Application.DoEvents()
                            frmExp.GetResponse(lButton)
                        Loop Until (lButton = frmExp.MButton.Inext) Or (lButton = frmExp.MButton.Icancel) Or _
                               (lButton = frmExp.MButton.Ioff) Or (lButton = frmExp.MButton.Ipause) Or _
                               gblnCancel

                        frmExp.DisableResponse()
                        .ItemStatus(.ItemIndex, "") = clsItemList.Status.Processing
                        If gblnCancel Then GoTo USER_CANCELED

                        If lButton = frmExp.MButton.Icancel Then GoTo USER_CANCELED
                        'Clear streaming signal
                        frmExp.ShowStimScreen(frmExp.MButton.Istart, 0)
                        frmExp._cmdResponse_8.Visible = False
                        System.Windows.Forms.Application.DoEvents()
                        'Wait for pre-noise break
                        WaitHP(lTimer, 0)
                        If WaitHP(lTimer, INISettings.glPreStimBreak) Then GoTo USER_CANCELED
                        'Display start screen
                        frmExp.ShowStimScreen(frmExp.MButton.Iblank, 0)
                        System.Windows.Forms.Application.DoEvents()
                        If Len(szError) Then GoTo ERROR_HANDLER
                        'Wait for pre-stimulus break
                        WaitHP(lTimer, 0)
                        If WaitHP(lTimer, INISettings.glPreStimVisu) Then GoTo USER_CANCELED
                        If gblnCancel Then
                            frmMain.SetStatus("Stimulation canceled")
                            GoTo ERROR_OCCURED
                        End If
						
                        System.Windows.Forms.Application.DoEvents()
                        'Output the item's stimulus
                        Select Case INISettings.gStimOutput
                            Case STIM.GENMODE.genAcoustical
                                szError = PlayStimulus(.ItemIndex, szOut0, szOut1, szOut2, dSPL, lTO)
                            Case STIM.GENMODE.genAcousticalUnity
                                szError = PlayStimulus(.ItemIndex, szOut0, szOut1, szOut2, dSPL, lTO)
                            Case STIM.GENMODE.genAcousticalBeRTA
                                szError = PlayStimulus(.ItemIndex, szOut0, szOut1, szOut2, dSPL, lTO)

                            Case STIM.GENMODE.genElectricalRIB
                                szError = CIModePlayStimulus(.ItemIndex, szOut0, szOut1, szOut2, dSPL, lTO)
                            Case STIM.GENMODE.genElectricalNIC
                                szError = CIModePlayStimulus(.ItemIndex, szOut0, szOut1, szOut2, dSPL, lTO)
                            Case STIM.GENMODE.genElectricalRIB2
                                szError = CIModePlayStimulus(.ItemIndex, szOut0, szOut1, szOut2, dSPL, lTO)
                            Case STIM.GENMODE.genVocoder
                                szError = CIModePlayStimulus(.ItemIndex, szOut0, szOut1, szOut2, dSPL, lTO)

                        End Select

                        If gblnCancel Then GoTo USER_CANCELED
                        If Len(szError) Then GoTo ERROR_HANDLER


                        Dim szCorrectWords As String
                        szCorrectWords = GetTargetWords(szTarget)
                        frmMain.SetStatus("Finished playing. Correct words: " & szCorrectWords)
                        System.Windows.Forms.Application.DoEvents()


                        'Check if the function has been canceled
                        If gblnCancel Then
                            frmMain.SetStatus("Stimulation canceled")
                            GoTo USER_CANCELED
                        End If

                        'An error has occured
                        If Len(szError) Then GoTo ERROR_HANDLER

                        'Wait for post-stimulus pause
                        If WaitHP(lTimer, INISettings.glPostStimVisu) Then GoTo USER_CANCELED

                        frmMain.SetOutputStatus(0, 0)
                        frmMain.SetOutputStatus(1, 0)
                        'Display the visualization screen
                        frmExp.ShowStimScreen(frmExp.MButton.Istart, 0)
                        frmExp._cmdResponse_8.Visible = False

                        'Check response x
                        Dim bMask1, bMask2, bMask3, bMask4 As Boolean
                        Dim iresing As Integer

                        bMask1 = False
                        bMask2 = False
                        bMask3 = False
                        bMask4 = False
                        iresing = 4
                        Dim szwordsingle As String
                        Dim aszWordsInCondition() As String
                        ' The same group selection and word count as in the adaptive branch:
                        ' iresing ends at the number of codes, or stays 4 for all groups.
                        If (.Item(.ItemIndex, "RESPONSE CONDITION") <> "") And (.Item(.ItemIndex, "RESPONSE CONDITION") <> "2 3 4 5") Then
                            aszWordsInCondition = Split(Trim(.Item(.ItemIndex, "RESPONSE CONDITION")), " ")

                            For iresing = 0 To UBound(aszWordsInCondition)
                                szwordsingle = Trim(aszWordsInCondition(iresing))
                                Select Case szwordsingle
                                    Case "2"
                                        bMask1 = True
                                    Case "3"
                                        bMask2 = True
                                    Case "4"
                                        bMask3 = True
                                    Case "5"
                                        bMask4 = True
                                End Select
                            Next iresing

                        Else
                            bMask1 = True
                            bMask2 = True
                            bMask3 = True
                            bMask4 = True
                        End If

                        Exp8EnableAllButtons(bMask1, bMask2, bMask3, bMask4)
                        lButton = frmExp.MButton.Iblank
                        If gblnCancel Then GoTo USER_CANCELED
                        'Wait for any responses
                        frmExp.EnableResponse(True)
                        frmExp._cmdResponse_8.Visible = False
                        Do
                            System.Windows.Forms.Application.DoEvents()
                            frmExp.GetResponse(lButton)
                            'Timeout exit point
                        Loop Until (lButton = frmExp.MButton.Ioff) Or (lButton = frmExp.MButton.Icancel) Or _
                               gblnCancel Or frmExp._cmdResponse_8.Visible
						
                        'listen to user's interactions
                        Dim szResponses As String
                        szResponses = GetResponses()
                        ' Overwrites rather than appends, because a constant item gets only one
                        ' trial.
                        .Item(.ItemIndex, "RESPONSE") = szResponses

                        'Check if the function has been canceled
                        If gblnCancel Then GoTo USER_CANCELED

                        'Count correct
                        Dim dCorrect As Double
                        dCorrect = 0
                        If Mid(szTarget, 2, 1) = Mid(szResponses, 1, 1) Then dCorrect += 1
                        If Mid(szTarget, 3, 1) = Mid(szResponses, 2, 1) Then dCorrect += 1
                        If Mid(szTarget, 4, 1) = Mid(szResponses, 3, 1) Then dCorrect += 1
                        If Mid(szTarget, 5, 1) = Mid(szResponses, 4, 1) Then dCorrect += 1

                        frmMain.SetStatus("Item " & TStr(.ItemIndex + 1) & " correct: " & TStr(dCorrect) & "/" & TStr(iresing))
                        'Check if the function has been canceled
                        If gblnCancel Then GoTo USER_CANCELED

                        ' A single count, which the turnaround logic never reads for these types.
                        .Item(.ItemIndex, "CORRECT") = TStr(dCorrect)

                        frmExp.DisableResponse()
                        Exp8EnableAllButtons(False, False, False, False)
                        System.Windows.Forms.Application.DoEvents()

                        'Display response screen
                        'Check if the function has been canceled
                        If gblnCancel Then GoTo USER_CANCELED
                        If lButton = frmExp.MButton.Icancel Then GoTo USER_CANCELED
                        frmExp.ShowStimScreen(frmExp.MButton.Inext, 0)
                        System.Windows.Forms.Application.DoEvents()

                        If iresing = 1 Then
                            If dCorrect >= 1 Then
                                frmExp.ShowNextScreen("richtig", System.Drawing.Color.DarkGreen, True)
                                System.Windows.Forms.Application.DoEvents()
                            Else
                                frmExp.ShowNextScreen("nicht richtig", System.Drawing.Color.DarkGreen, True)
                                System.Windows.Forms.Application.DoEvents()
                            End If
                        Else
                            frmExp.ShowNextScreen(TStr(dCorrect) & " von " & TStr(iresing) & " richtig", System.Drawing.Color.DarkGreen, True)
                            System.Windows.Forms.Application.DoEvents()
                        End If

                        'Check if the function has been canceled
                        If gblnCancel Then GoTo USER_CANCELED

                        'An error has occured
                        If Len(szError) Then
                            GoTo ERROR_HANDLER
                        End If

                        WaitHP(lTimer, 0)
                        If WaitHP(lTimer, INISettings.glInterStimBreak) Then GoTo USER_CANCELED
                        ' Constant items finish after their one trial whatever the score. Only a
                        ' failed build ends one with FinishedError instead.
                        .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedOK

                End Select


                'Check if the function has been canceled
                If gblnCancel Then GoTo USER_CANCELED

            Loop Until .NextItem(1, -1)

            ' Reached once NextItem(1, -1) returns True and ends the item loop.
            .SetOptimalColWidth()

            frmMain.SetStatus("Experiment finished.")
        End With

		'Finished properly
		OnStartExperiment = ""
		Exit Function
		
' ERROR_OCCURED and USER_CANCELED both return "", so the caller treats them like a normal end.
' Only ERROR_HANDLER returns an error text.
ERROR_OCCURED: 
		OnStartExperiment = ""
		Exit Function
		
USER_CANCELED: 
		OnStartExperiment = ""
		Exit Function
ERROR_HANDLER: 
		OnStartExperiment = "Experiment Error: " & szError
    End Function

    ''' <summary>
    ''' Turns characters 2 to 5 of a target entry into button texts, one word per group, joined by
    ''' spaces. Each digit selects the button whose Tag equals it, as set in OnExpShow. Example:
    ''' characters 0, 1, 2, 3 give "bekommt neun alte Bilder". Val turns a non-digit or a missing
    ''' character into 0, so such positions show the Tag 0 word.
    ''' </summary>
    Public Function GetTargetWords(ByVal szTarget As String) As String
        Dim szResp As String
        szResp = ""
        With frmExp
            Select Case Val(Mid(szTarget, 2, 1))
                Case 0
                    szResp = ._cmdResponse_8a0.Text
                Case 1
                    szResp = ._cmdResponse_8i0.Text
                Case 2
                    szResp = ._cmdResponse_8e0.Text
                Case 3
                    szResp = ._cmdResponse_8c0.Text
                Case 4
                    szResp = ._cmdResponse_8h0.Text
                Case 5
                    szResp = ._cmdResponse_8j0.Text
                Case 6
                    szResp = ._cmdResponse_8d0.Text
                Case 7
                    szResp = ._cmdResponse_8b0.Text
                Case 8
                    szResp = ._cmdResponse_8g0.Text
                Case 9
                    szResp = ._cmdResponse_8f0.Text
            End Select

            ' Each later group adds a leading space. The first word has none, so the result never
            ' starts with a space.
            Select Case Val(Mid(szTarget, 3, 1))
                Case 0
                    szResp = szResp & " " & ._cmdResponse_8b1.Text
                Case 1
                    szResp = szResp & " " & ._cmdResponse_8g1.Text
                Case 2
                    szResp = szResp & " " & ._cmdResponse_8e1.Text
                Case 3
                    szResp = szResp & " " & ._cmdResponse_8f1.Text
                Case 4
                    szResp = szResp & " " & ._cmdResponse_8c1.Text
                Case 5
                    szResp = szResp & " " & ._cmdResponse_8d1.Text
                Case 6
                    szResp = szResp & " " & ._cmdResponse_8a1.Text
                Case 7
                    szResp = szResp & " " & ._cmdResponse_8j1.Text
                Case 8
                    szResp = szResp & " " & ._cmdResponse_8i1.Text
                Case 9
                    szResp = szResp & " " & ._cmdResponse_8h1.Text
            End Select

            Select Case Val(Mid(szTarget, 4, 1))
                Case 0
                    szResp = szResp & " " & ._cmdResponse_8b2.Text
                Case 1
                    szResp = szResp & " " & ._cmdResponse_8d2.Text
                Case 2
                    szResp = szResp & " " & ._cmdResponse_8a2.Text
                Case 3
                    szResp = szResp & " " & ._cmdResponse_8e2.Text
                Case 4
                    szResp = szResp & " " & ._cmdResponse_8h2.Text
                Case 5
                    szResp = szResp & " " & ._cmdResponse_8c2.Text
                Case 6
                    szResp = szResp & " " & ._cmdResponse_8i2.Text
                Case 7
                    szResp = szResp & " " & ._cmdResponse_8g2.Text
                Case 8
                    szResp = szResp & " " & ._cmdResponse_8f2.Text
                Case 9
                    szResp = szResp & " " & ._cmdResponse_8j2.Text
            End Select

            Select Case Val(Mid(szTarget, 5, 1))
                Case 0
                    szResp = szResp & " " & ._cmdResponse_8c3.Text
                Case 1
                    szResp = szResp & " " & ._cmdResponse_8j3.Text
                Case 2
                    szResp = szResp & " " & ._cmdResponse_8a3.Text
                Case 3
                    szResp = szResp & " " & ._cmdResponse_8b3.Text
                Case 4
                    szResp = szResp & " " & ._cmdResponse_8d3.Text
                Case 5
                    szResp = szResp & " " & ._cmdResponse_8h3.Text
                Case 6
                    szResp = szResp & " " & ._cmdResponse_8e3.Text
                Case 7
                    szResp = szResp & " " & ._cmdResponse_8g3.Text
                Case 8
                    szResp = szResp & " " & ._cmdResponse_8i3.Text
                Case 9
                    szResp = szResp & " " & ._cmdResponse_8f3.Text
            End Select
        End With

        GetTargetWords = szResp
    End Function

    ''' <summary>
    ''' Builds the response string group by group, in order 0 to 3. A group adds "x" when its a
    ''' button is disabled, plus the Tag of every button showing LightGreen. Example: "sieht"
    ''' selected in group 0, group 1 disabled, "rote" in group 2, group 3 disabled gives "1x8x".
    ''' </summary>
    Public Function GetResponses() As String
        Dim szResp As String

        szResp = ""

        With frmExp

            ' Only the a button is tested for a disabled group. This works because
            ' Exp8EnableAllButtons sets all ten buttons of a group to the same state.
            If Not (._cmdResponse_8a0.Enabled) Then
                szResp = szResp & "x"
            End If

            ' An enabled group with no green button adds nothing, and one with two green buttons
            ' adds two characters. Either case shifts the positions that OnStartExperiment
            ' compares.
            If ._cmdResponse_8a0.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8a0.Tag.ToString
            End If

            If ._cmdResponse_8b0.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8b0.Tag.ToString
            End If

            If ._cmdResponse_8c0.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8c0.Tag.ToString
            End If

            If ._cmdResponse_8d0.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8d0.Tag.ToString
            End If

            If ._cmdResponse_8e0.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8e0.Tag.ToString
            End If

            If ._cmdResponse_8f0.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8f0.Tag.ToString
            End If


            If ._cmdResponse_8g0.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8g0.Tag.ToString
            End If


            If ._cmdResponse_8h0.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8h0.Tag.ToString
            End If

            If ._cmdResponse_8i0.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8i0.Tag.ToString
            End If
            If ._cmdResponse_8j0.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8j0.Tag.ToString
            End If

            If Not (._cmdResponse_8a1.Enabled) Then
                szResp = szResp & "x"
            End If

            If ._cmdResponse_8a1.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8a1.Tag.ToString
            End If

            If ._cmdResponse_8b1.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8b1.Tag.ToString
            End If

            If ._cmdResponse_8c1.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8c1.Tag.ToString
            End If

            If ._cmdResponse_8d1.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8d1.Tag.ToString
            End If

            If ._cmdResponse_8e1.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8e1.Tag.ToString
            End If

            If ._cmdResponse_8f1.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8f1.Tag.ToString
            End If


            If ._cmdResponse_8g1.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8g1.Tag.ToString
            End If


            If ._cmdResponse_8h1.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8h1.Tag.ToString
            End If

            If ._cmdResponse_8i1.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8i1.Tag.ToString
            End If
            If ._cmdResponse_8j1.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8j1.Tag.ToString
            End If

            If Not (._cmdResponse_8a2.Enabled) Then
                szResp = szResp & "x"
            End If

            If ._cmdResponse_8a2.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8a2.Tag.ToString
            End If

            If ._cmdResponse_8b2.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8b2.Tag.ToString
            End If

            If ._cmdResponse_8c2.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8c2.Tag.ToString
            End If

            If ._cmdResponse_8d2.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8d2.Tag.ToString
            End If

            If ._cmdResponse_8e2.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8e2.Tag.ToString
            End If

            If ._cmdResponse_8f2.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8f2.Tag.ToString
            End If


            If ._cmdResponse_8g2.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8g2.Tag.ToString
            End If


            If ._cmdResponse_8h2.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8h2.Tag.ToString
            End If

            If ._cmdResponse_8i2.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8i2.Tag.ToString
            End If
            If ._cmdResponse_8j2.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8j2.Tag.ToString
            End If

            If Not (._cmdResponse_8a3.Enabled) Then
                szResp = szResp & "x"
            End If

            If ._cmdResponse_8a3.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8a3.Tag.ToString
            End If

            If ._cmdResponse_8b3.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8b3.Tag.ToString
            End If

            If ._cmdResponse_8c3.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8c3.Tag.ToString
            End If

            If ._cmdResponse_8d3.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8d3.Tag.ToString
            End If

            If ._cmdResponse_8e3.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8e3.Tag.ToString
            End If

            If ._cmdResponse_8f3.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8f3.Tag.ToString
            End If


            If ._cmdResponse_8g3.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8g3.Tag.ToString
            End If


            If ._cmdResponse_8h3.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8h3.Tag.ToString
            End If

            If ._cmdResponse_8i3.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8i3.Tag.ToString
            End If
            If ._cmdResponse_8j3.BackColor = Color.LightGreen Then
                szResp = szResp & ._cmdResponse_8j3.Tag.ToString
            End If
        End With

        GetResponses = szResp
    End Function

    ''' <summary>
    ''' Enables or disables each of the four word groups, one flag per group (0 verbs to 3 objects).
    ''' It also resets all forty colours to SystemColors.Control. GetResponses detects selection
    ''' only through LightGreen, so this reset clears any earlier answer.
    ''' </summary>
    Public Sub Exp8EnableAllButtons(ByVal bStatus0 As Boolean, ByVal bStatus1 As Boolean, ByVal bStatus2 As Boolean, ByVal bStatus3 As Boolean)

        With frmExp
            ._cmdResponse_8a0.Enabled = bStatus0
            ._cmdResponse_8a1.Enabled = bStatus1
            ._cmdResponse_8a2.Enabled = bStatus2
            ._cmdResponse_8a3.Enabled = bStatus3

            ._cmdResponse_8b0.Enabled = bStatus0
            ._cmdResponse_8b1.Enabled = bStatus1
            ._cmdResponse_8b2.Enabled = bStatus2
            ._cmdResponse_8b3.Enabled = bStatus3

            ._cmdResponse_8c0.Enabled = bStatus0
            ._cmdResponse_8c1.Enabled = bStatus1
            ._cmdResponse_8c2.Enabled = bStatus2
            ._cmdResponse_8c3.Enabled = bStatus3

            ._cmdResponse_8d0.Enabled = bStatus0
            ._cmdResponse_8d1.Enabled = bStatus1
            ._cmdResponse_8d2.Enabled = bStatus2
            ._cmdResponse_8d3.Enabled = bStatus3

            ._cmdResponse_8e0.Enabled = bStatus0
            ._cmdResponse_8e1.Enabled = bStatus1
            ._cmdResponse_8e2.Enabled = bStatus2
            ._cmdResponse_8e3.Enabled = bStatus3

            ._cmdResponse_8f0.Enabled = bStatus0
            ._cmdResponse_8f1.Enabled = bStatus1
            ._cmdResponse_8f2.Enabled = bStatus2
            ._cmdResponse_8f3.Enabled = bStatus3

            ._cmdResponse_8g0.Enabled = bStatus0
            ._cmdResponse_8g1.Enabled = bStatus1
            ._cmdResponse_8g2.Enabled = bStatus2
            ._cmdResponse_8g3.Enabled = bStatus3

            ._cmdResponse_8h0.Enabled = bStatus0
            ._cmdResponse_8h1.Enabled = bStatus1
            ._cmdResponse_8h2.Enabled = bStatus2
            ._cmdResponse_8h3.Enabled = bStatus3

            ._cmdResponse_8i0.Enabled = bStatus0
            ._cmdResponse_8i1.Enabled = bStatus1
            ._cmdResponse_8i2.Enabled = bStatus2
            ._cmdResponse_8i3.Enabled = bStatus3

            ._cmdResponse_8j0.Enabled = bStatus0
            ._cmdResponse_8j1.Enabled = bStatus1
            ._cmdResponse_8j2.Enabled = bStatus2
            ._cmdResponse_8j3.Enabled = bStatus3

            ' The colour reset runs on every call, whether buttons are enabled or disabled, so
            ' disabling the groups after a trial also clears that trial's selection.
            ._cmdResponse_8a0.BackColor = SystemColors.Control
            ._cmdResponse_8a1.BackColor = SystemColors.Control
            ._cmdResponse_8a2.BackColor = SystemColors.Control
            ._cmdResponse_8a3.BackColor = SystemColors.Control

            ._cmdResponse_8b0.BackColor = SystemColors.Control
            ._cmdResponse_8b1.BackColor = SystemColors.Control
            ._cmdResponse_8b2.BackColor = SystemColors.Control
            ._cmdResponse_8b3.BackColor = SystemColors.Control

            ._cmdResponse_8c0.BackColor = SystemColors.Control
            ._cmdResponse_8c1.BackColor = SystemColors.Control
            ._cmdResponse_8c2.BackColor = SystemColors.Control
            ._cmdResponse_8c3.BackColor = SystemColors.Control

            ._cmdResponse_8d0.BackColor = SystemColors.Control
            ._cmdResponse_8d1.BackColor = SystemColors.Control
            ._cmdResponse_8d2.BackColor = SystemColors.Control
            ._cmdResponse_8d3.BackColor = SystemColors.Control

            ._cmdResponse_8e0.BackColor = SystemColors.Control
            ._cmdResponse_8e1.BackColor = SystemColors.Control
            ._cmdResponse_8e2.BackColor = SystemColors.Control
            ._cmdResponse_8e3.BackColor = SystemColors.Control

            ._cmdResponse_8f0.BackColor = SystemColors.Control
            ._cmdResponse_8f1.BackColor = SystemColors.Control
            ._cmdResponse_8f2.BackColor = SystemColors.Control
            ._cmdResponse_8f3.BackColor = SystemColors.Control

            ._cmdResponse_8g0.BackColor = SystemColors.Control
            ._cmdResponse_8g1.BackColor = SystemColors.Control
            ._cmdResponse_8g2.BackColor = SystemColors.Control
            ._cmdResponse_8g3.BackColor = SystemColors.Control

            ._cmdResponse_8h0.BackColor = SystemColors.Control
            ._cmdResponse_8h1.BackColor = SystemColors.Control
            ._cmdResponse_8h2.BackColor = SystemColors.Control
            ._cmdResponse_8h3.BackColor = SystemColors.Control

            ._cmdResponse_8i0.BackColor = SystemColors.Control
            ._cmdResponse_8i1.BackColor = SystemColors.Control
            ._cmdResponse_8i2.BackColor = SystemColors.Control
            ._cmdResponse_8i3.BackColor = SystemColors.Control

            ._cmdResponse_8j0.BackColor = SystemColors.Control
            ._cmdResponse_8j1.BackColor = SystemColors.Control
            ._cmdResponse_8j2.BackColor = SystemColors.Control
            ._cmdResponse_8j3.BackColor = SystemColors.Control
        End With

    End Sub

    Public Sub OnSnapshot()
		'Make a snapshot of the current experiment in time so that the setup can be
		'restored at a later time
		
    End Sub
	
	
	Public Sub OnConnect()
		gblnConnectLeft = True
        gblnConnectRight = True
        ' Both restart flags and the first-item flag are raised on every connect.
        ' CIModePlayStimulus and PlayStimulus in this module consume two of them on their next
        ' call.
        bRestartSofa = True
        mbFirstItemAfterConnect = True

        ' The acoustic modes clear the processor restart flag and the electric and vocoder modes
        ' set it. CIModePlayStimulus restarts once when it sees the flag and then clears it.
        Select Case INISettings.gStimOutput
            Case STIM.GENMODE.genAcoustical
                bRestartCImode = False
            Case STIM.GENMODE.genAcousticalUnity
                bRestartCImode = False
            Case STIM.GENMODE.genAcousticalBeRTA
                bRestartCImode = False


            Case STIM.GENMODE.genElectricalRIB
                bRestartCImode = True

            Case STIM.GENMODE.genElectricalNIC
                bRestartCImode = True

            Case STIM.GENMODE.genElectricalRIB2
                bRestartCImode = True

            Case STIM.GENMODE.genVocoder
                bRestartCImode = True

            ' Any other mode leaves bRestartCImode as it was from an earlier connect.
            Case Else
        End Select

        ' Constants are refreshed only while the settings form is open.
        If gblnSettingsForm Then
			frmSettings.UpdateConstants()
		End If
		
	End Sub
	
	Public Sub OnDisconnect()
        'Do something here, or just return to indicate
		'completion
		
		If gblnSettingsForm Then
			frmSettings.UpdateConstants()
		End If
		
	End Sub
	
	''' <summary>
	''' Splits the incoming command into its first part and reacts only to "MIDI". That command
	''' needs exactly three arguments (upper bound 2). The note and attack are read from indices 1
	''' and 2; CType raises an exception for a value it cannot convert to Integer.
	''' </summary>
	Public Sub OnOutputResponse(ByRef szCmd As String, ByRef varArgs() As Object)
		' - OutputResponses coming from here are a good example how to respond to
		'  external commands and inform other parts in the ExpSuite system such as
		'  RTPM.
        Dim szTmp As String
        Dim sNote As Integer
        Dim sAttack As Integer

        OSC.SeparateCommand(szCmd, szTmp)


        If szTmp = "MIDI" Then


            If UBound(varArgs) <> 2 Then
                MsgBox("MIDI In: 3 parameters expected.")
                Exit Sub
            End If

            sNote = CType(varArgs(1), Integer)

            sAttack = CType(varArgs(2), Integer)

        End If

    End Sub

    ''' <summary>
    ''' Builds stimulus files for a range of items without playing them. Fresh items are reset and
    ''' refilled before building. Any item that fails stops the whole run with a message box, and
    ''' cancel stops it after a status message.
    ''' </summary>
    Public Sub OnCreateAllStimuli()
        Dim szError As String
        Dim lFirstItem, lLastItem, lCurItem As Integer

        Dim szOut0 As String
        Dim szOut1 As String = Nothing
        Dim dScale As Double

        szError = Nothing
        szOut0 = Nothing
        szOut1 = Nothing

        'Create all stimuli
        With ItemList

            ' When first and last selected items are equal (one row, or whatever the list reports
            ' when nothing is selected), every item is built. Otherwise only the selected range
            ' is.
            If .SelectedItemFirst = .SelectedItemLast Then
                lFirstItem = 0
                lLastItem = .ItemCount - 1
            Else
                lFirstItem = .SelectedItemFirst
                lLastItem = .SelectedItemLast
            End If
            For lCurItem = lFirstItem To lLastItem
                .ItemIndex = lCurItem
                System.Windows.Forms.Application.DoEvents()

                ' Only Fresh items are blanked and refilled. Items already in progress are rebuilt
                ' from their existing columns.
                If .ItemStatus(.ItemIndex, "") = clsItemList.Status.Fresh Then

                    'Make sure all required columns have been initialized

                    .Item(.ItemIndex, "T AMPS") = ""
                    .Item(.ItemIndex, "M1 AMPS") = ""
                    .Item(.ItemIndex, "M2 AMPS") = ""
                    .Item(.ItemIndex, "TARGET") = ""
                    .Item(.ItemIndex, "MASKER 1") = ""
                    .Item(.ItemIndex, "MASKER 2") = ""

                    'Create the Item
                    szError = FillRandomSounds(lCurItem)

                    If Len(szError) Then GoTo ERROR_HANDLER

                End If

                CreateStimulus(lCurItem, szOut0, szOut1, dScale, szError)
                If gblnCancel Then
                    frmMain.SetStatus("Creating stimuli canceled")
                    GoTo USER_CANCELED
                End If

                If Len(szError) Then GoTo ERROR_HANDLER

                ' Computed before the current item counts as done. With 10 items, the last one
                ' reports 90 %.
                frmMain.SetProgressbar(CSng(lCurItem) / CSng(.ItemCount) * 100)
                System.Windows.Forms.Application.DoEvents()
            Next lCurItem

            'Adjust column widths
            .SetOptimalColWidth()

            frmMain.SetStatus("Stimuli created")
' The labels sit inside the With block. The cancel path exits after the status set above, while
' the error path adds a message box.
USER_CANCELED: 
            Exit Sub
ERROR_HANDLER: 
            frmMain.SetStatus("Error when creating all stimuli")
            MsgBox("Error when creating all Stimuli " & vbNewLine & vbNewLine & szError, MsgBoxStyle.Critical, "Create All Stimuli ")
            Exit Sub
        End With
    End Sub

    ''' <summary>
    ''' Plays every row in turn through OnStimulateSelected, with the inter-stimulus break between
    ''' rows, and collects no responses. The first error ends the run with a message box.
    ''' </summary>
    Public Sub OnStimulateAll()
        Dim lRowIndex As Integer
        Dim lTO As Integer
        Dim lTimer As Long
        Dim szError As String
        Dim szOut0 As String
        Dim szOut1 As String
        szOut0 = Nothing
        szOut1 = Nothing

        With ItemList
            frmMain.SetProgressbar(0)

            For lRowIndex = 0 To .ItemCount - 1
                ' No break before the first row, so a pause happens only between consecutive rows.
                If lRowIndex <> 0 Then
                    WaitHP(lTimer, 0)
                    ' A True result from WaitHP leaves the routine quietly, without the status
                    ' message that a cancel sets below.
                    If WaitHP(lTimer, INISettings.glInterStimBreak) Then Exit Sub
                End If
                'User termination
                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    Exit Sub
                End If

                .ItemIndex = lRowIndex
                ' lTO starts at 0 and is passed ByRef as the timeout. From the second row on,
                ' it carries the value the previous row left: the stimulus duration for acoustic
                ' output, or the computed timeout otherwise.
                szError = OnStimulateSelected(lRowIndex, lTO, szOut0, szOut1)

                'Check if stimulation function has returned an error
                If Len(szError) > 0 Then GoTo ERROR_HANDLER

                ' Counts the row just played, so the last row reports 100 %.
                frmMain.SetProgressbar(CSng(lRowIndex + 1) / CSng(.ItemCount) * 100)
                System.Windows.Forms.Application.DoEvents()

                'User termination
                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    Exit Sub
                End If

            Next lRowIndex

        End With

        'Finished properly
        frmMain.SetStatus("All items stimulated.")
        Exit Sub
ERROR_HANDLER: 
        MsgBox(szError, MsgBoxStyle.Critical, "Stimulate All")
        Exit Sub
    End Sub
	''' <summary>
	''' Searches the left (lCh 0) or right (lCh 1) calibration table for a record whose sBandwidth
	''' equals lFreq and returns its index. For lCh 2 it also stores a right-side index in lCH2;
	''' that loop does not stop, so the last match wins, whereas the left side returns its first
	''' match.
	''' </summary>
	Function GetChannelFromFrequency(ByRef lFreq As Integer, ByRef lCh As Integer, Optional ByRef lCH2 As Integer = -1) As Integer
		'Search the calibration record for a given frequency and return is's index
		'value. If the frequency has no calibration record, -1 is returned.
		Dim lFreqIndex As Integer
		
		If lCh = 0 Then
			For lFreqIndex = 0 To GetUbound(INISettings.gfreqParL)
				If (INISettings.gfreqParL(lFreqIndex).sBandwidth = lFreq) Then
					GetChannelFromFrequency = lFreqIndex
					Exit Function
				End If
			Next 
		ElseIf lCh = 1 Then 
			For lFreqIndex = 0 To GetUbound(INISettings.gfreqParR)
				If (INISettings.gfreqParR(lFreqIndex).sBandwidth = lFreq) Then
					GetChannelFromFrequency = lFreqIndex
					Exit Function
				End If
			Next 
            'ITD Test "Button Test"
        ElseIf lCh = 2 Then

            'find right
            For lFreqIndex = 0 To GetUbound(INISettings.gfreqParR)
                If (INISettings.gfreqParR(lFreqIndex).sBandwidth = lFreq) Then
                    lCH2 = lFreqIndex
                End If
            Next
            'find left
            For lFreqIndex = 0 To GetUbound(INISettings.gfreqParL)
                If (INISettings.gfreqParL(lFreqIndex).sBandwidth = lFreq) Then
                    GetChannelFromFrequency = lFreqIndex
                    Exit Function
                End If
            Next

        End If
		' Returned when no record matches, and also for any lCh other than 0, 1 or 2.
		GetChannelFromFrequency = - 1
		
	End Function
	
	''' <summary>
	''' Plays two prepared output files acoustically. It sets every player channel to silence, loads
	''' the files, sets the headphone volumes from the SPL offsets, starts playback and waits up to
	''' three times the file duration. lTO is overwritten with that duration. Returns "" on success,
	''' "Experiment canceled." on cancel, or "Experiment Error: " plus the detail.
	''' </summary>
	Function PlayStimulus(ByRef lRow As Integer, ByRef szOutputfn0 As String, ByRef szOutputfn1 As String, ByRef szOutputfn2 As String, ByRef sAmp As Double, ByRef lTO As Integer) As String
		'Output stimulus file
        Dim lTimer As Long
        Dim szError As String
		Dim lChannel As Integer

        'Get duration of the stimulus file
        lTO = GetStimulusDuration(WorkDir & "\" & szOutputfn0, 0)
		
		' lTO now holds the duration of the first output file in WorkDir. On -1 the routine fails
		' before setting szError, so it returns "Experiment Error: " with no detail. Callers still
		' treat that as an error, since the text is non-empty.
		If lTO = -1 Then 'Status Unexpected
			GoTo ERROR_OCCURED
		End If
		
		' Every player channel is set to silence before the new files are loaded.
		For lChannel = 0 To INIOptions.glPlayerChannels - 1
            Output.Send("/DAC/SetStream/" & TStr(lChannel), "set", "silence")
        Next 
		
		'sends signal that gets played
		szError = LoadStimulationFile(szOutputfn0, szOutputfn1, 0, 0)
		
		If Len(szError) Then GoTo ERROR_OCCURED
		
		'Stimulate the current trial
		If gblnCancel Then
			frmMain.SetStatus("Stimulation canceled")
			GoTo USER_CANCELED
		End If
		
        Try
            ' Both the Nothing test and the Catch lead to the same message. The Catch covers
            ' calibration tables that are missing or empty, where indexing element 0 fails.
            If IsNothing(INISettings.gfreqParL(0).sSPLOffset) Or IsNothing(INISettings.gfreqParR(0).sSPLOffset) Then

                szError = "Please define SPL Offsets in Settings -> Signal tab."

                GoTo ERROR_OCCURED
            End If

        Catch

            szError = "Please define SPL Offsets in Settings -> Signal tab."
            GoTo ERROR_OCCURED

        End Try

        ' Volume is 100 minus the SPL offset; an offset of 20 gives 80. The headphone numbers from
        ' the options are 1-based and are converted to 0-based channel indices.
        Output.Send("/DAC/SetVol/" & TStr(INIOptions.glPlayerHPLeft - 1), 100 - INISettings.gfreqParL(0).sSPLOffset)
        Output.Send("/DAC/SetVol/" & TStr(INIOptions.glPlayerHPRight - 1), 100 - INISettings.gfreqParR(0).sSPLOffset)


        ' Only the first playback after a connect gets this extra pause before it starts.
        If mbFirstItemAfterConnect Then

            WaitHP(lTimer, 0)
            If WaitHP(lTimer, 100) Then GoTo USER_CANCELED
            mbFirstItemAfterConnect = False
        End If

        'Start the stimulation
        szError = Output.StartStimulation(False)

        System.Windows.Forms.Application.DoEvents()
        If Len(szError) Then GoTo ERROR_OCCURED

        frmMain.SetStatus("Stimulation in progress - Please wait...")

        'Wait for the end of the stimulation
        If gblnCancel Then
            frmMain.SetStatus("Stimulation canceled")
            GoTo USER_CANCELED
        End If

        'Give 3 times the timeout time for any incidents
        szError = Output.WaitForReady(3 * lTO, 0)

        ' All channels are muted straight after the wait, before its result is checked, so an
        ' error or timeout also leaves the output silent.
        Output.Send("/DAC/SetVol/*", 0)

        If gblnCancel Then

            frmMain.SetStatus("Stimulation canceled")
            GoTo USER_CANCELED

        End If

        'An error has occured
        If Len(szError) Then GoTo ERROR_OCCURED

        'Finished properly
        PlayStimulus = ""
        Exit Function

USER_CANCELED:

        ' A cancel stops all players, including after playback has started.
        Output.Send("/Play/Stop/*")

        PlayStimulus = "Experiment canceled."

        Exit Function

ERROR_OCCURED:

        PlayStimulus = "Experiment Error: " & szError
        Exit Function
    End Function

    ''' <summary>
    ''' Produces and plays electric stimuli. It optionally restarts the processor mode, then runs
    ''' the processing command on the two output files with the row's strategy. Each ear's result is
    ''' written to a .stm stimulus file, and both files are loaded and played. The file name
    ''' arguments are ByRef and come back renamed to .stm. Return values follow PlayStimulus.
    ''' </summary>
    Function CIModePlayStimulus(ByRef lRow As Integer, ByRef szOutputfn0 As String, ByRef szOutputfn1 As String, ByRef szOutputfn2 As String, ByRef sAmp As Double, ByRef lTO As Integer) As String

        Dim szError As String
        Dim szRes As String
        Dim szStrategy As String = Nothing

        'Cochlear Mode Playback
        If bRestartCImode = True Then

            ' Runs only when OnConnect set the flag. A result containing "error" in any letter
            ' case fails the call; any other non-empty result is shown as status.
            szRes = RestartCImode()

            If InStr(LCase(szRes), "error") <> 0 Then


                szError = "Starting SELECTspeech CI Mode returned an error:" & vbCrLf & vbCrLf & vbCrLf & szRes

                GoTo ERROR_OCCURED

            ElseIf Not szRes = "" Then
                frmMain.SetStatus(szRes)
            End If

            ' Cleared only after a restart without error, so a failed restart is tried again on
            ' the next call.
            bRestartCImode = False

        End If



        With ItemList
            szStrategy = Trim(.Item(lRow, "STIMULATION STRATEGY"))

            ' A blank strategy stops here. OnCreateItemList fills this column only for electric
            ' and vocoder output.
            If Len(szStrategy) = 0 Then
                szError = "Stimulation Strategy required. Please insert a valid strategy."
                GoTo ERROR_OCCURED
            End If

        End With

        frmMain.SetStatus("Generating pulse sequences ... Please wait.")
        ' Text arguments are wrapped in single quotes with every embedded quote doubled, as Matlab
        ' string literals need. The acoustic level and the ILD offset go in unquoted. The call
        ' leaves out_L and out_R in the Matlab workspace for the two assembly steps below, and
        ' reads stimPar from it.
        szError = Matlab("[out_L,out_R] = SELECTspeech_CIModePlayStimulus(stimPar," & Proc.TStr(INISettings.glSamplingRate) & ",'" & Replace(szStrategy, "'", "''") & "'," & INISettings.gconstExp(8).varValue & "," & INISettings.gconstExp(10).varValue & ",'" & Replace(INISettings.gconstExp(9).varValue, "'", "''") & "','" & Replace(INISettings.gconstExp(7).varValue, "'", "''") & "','" & Replace(WorkDir & "\" & szOutputfn0, "'", "''") & "','" & Replace(WorkDir & "\" & szOutputfn1, "'", "''") & "');")
        ' Failure is detected only by the word "error" in the returned text. Any other output is
        ' discarded.
        If InStr(LCase(szError), "error") > 0 Then
            szError = "Matlab cannot proceed with function SELECTspeech_CIModePlayStimulus:" & vbCrLf & szError
            GoTo ERROR_OCCURED
        Else
            szError = ""
        End If


        System.Windows.Forms.Application.DoEvents()
        ' Only the .wav suffix is replaced. Because the parameters are ByRef, the caller's name
        ' variables now point to the .stm files.
        szOutputfn0 = szOutputfn0.Replace(".wav", ".stm")
        szOutputfn1 = szOutputfn1.Replace(".wav", ".stm")
        'Mono (left channel output file)
        frmMain.SetOutputStatus(0, 1)

        gstLeft.szStimFile = szOutputfn0

        ' The left ear follows a fixed sequence: NewStimulus on gstLeft, stimVec set to out_L,
        ' AssembleStimulus, CloseStimulus. The right ear repeats it with gstRight and out_R.
        szError = NewStimulus(gstLeft)
        If Len(szError) Then GoTo ERROR_OCCURED

        Matlab("stimVec=out_L;")

        szError = AssembleStimulus(gblnShowStimulus)
        If Len(szError) Then GoTo ERROR_OCCURED

        CloseStimulus()

        frmMain.SetStatus("Left-ear stimulus of item #" & TStr(lRow + 1) & " created: " & szOutputfn0)

        frmMain.SetOutputStatus(0, 0)
        frmMain.SetOutputStatus(1, 1)

        'Mono (right channel output file)
        gstRight.szStimFile = szOutputfn1


        szError = NewStimulus(gstRight)
        If Len(szError) Then GoTo ERROR_OCCURED

        Matlab("stimVec=out_R;")

        szError = AssembleStimulus(gblnShowStimulus)
        If Len(szError) Then GoTo ERROR_OCCURED

        CloseStimulus()

        frmMain.SetStatus("Right-ear stimulus of item #" & TStr(lRow + 1) & " created: " & szOutputfn1)

        frmMain.SetOutputStatus(1, 0)

        System.Windows.Forms.Application.DoEvents()

        ' Both ear files are loaded together only after each has been assembled and closed.
        szError = LoadStimulationFile(szOutputfn0, szOutputfn1, 0, 0)

        If Len(szError) Then GoTo ERROR_OCCURED

        'Stimulate the current trial
        If gblnCancel Then
            frmMain.SetStatus("Stimulation canceled")

        Else
            'Start the stimulation
            szError = StartStimulation(False)
            System.Windows.Forms.Application.DoEvents()
            If Len(szError) Then GoTo ERROR_OCCURED

            frmMain.SetStatus("Stimulation in progress - Please wait...")

            'Wait for the end of the stimulation
            If gblnCancel Then
                frmMain.SetStatus("Stimulation canceled")
            Else
                'Give 3 times the timeout time for any incidents
                szError = WaitForReady(3 * lTO, 0)
                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                Else
                    'An error has occured
                    If Len(szError) Then GoTo ERROR_OCCURED
                    'Finished properly
                    CIModePlayStimulus = ""
                    Exit Function
                End If

            End If

        End If
' Every cancel branch above falls through to this label and returns "Experiment canceled."; only
' completed playback exits earlier with "".
USER_CANCELED: CIModePlayStimulus = "Experiment canceled."
        Exit Function
ERROR_OCCURED: CIModePlayStimulus = "Experiment Error: " & szError
        Exit Function
    End Function
	
End Module
