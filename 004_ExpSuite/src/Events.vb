' Sets up and runs a two-interval discrimination test in four types: ITD or F0 differences, each
' as constant stimuli or as an adaptive staircase. OnLoad fills the global type tables, the
' item-list columns, the experiment constants and variables, and registers the settings callbacks.
' OnCreateItemList expands the variables into rows. OnStartExperiment then walks the rows: it
' creates stimuli with CreateStimulus, plays two intervals in the order −1 or +1, and scores each
' answer against that order. OnStimulateSelected, OnStimulateAll and OnCreateAllStimuli reuse the
' same rows outside a run, with PlayStimulus doing the playback. The global gblnCancel is polled
' between steps throughout, and mbNotFirstItemAfterConnect is shared state between OnConnect and
' both playback paths.
Imports System.Math

Friend Module Events
    ''' <summary>
    ''' False after OnConnect until the next acoustic playback has added its one-time wait of 100
    ''' through WaitHP. OnStartExperiment and PlayStimulus both read and set it, so whichever of
    ''' them plays first after a connect takes that wait.
    ''' </summary>
    Private mbNotFirstItemAfterConnect As Boolean

    '==================================================================================================================
    '*
	'* Function
    '*
    '==================================================================================================================
    Sub OnLoad()
        '----------------------------------------------------------------------------------------------------------------------
        '* load names of experiment types 
        '----------------------------------------------------------------------------------------------------------------------
        gszExpTypeNames(0) = "ITD Constant Stimuli"
        ' The index in these arrays is the experiment type held in INISettings.glExpType. Types 0
        ' and 1 are constant stimuli and 2 and 3 are adaptive, and every Select Case on glExpType
        ' in this module relies on that numbering.
        gszExpTypeNames(1) = "F0 Constant Stimuli"
        gszExpTypeNames(2) = "ITD Adaptive"
        gszExpTypeNames(3) = "F0 Adaptive"

        'AFC & IFC & EXP MODE ------------------------------------------------------------------------------------------
        glExpAFC(0) = 2 : glExpIFC(0) = 1 : glExpMode(0) = 3
        ' Each type needs an entry in glExpAFC, glExpIFC, glExpMode, the request text and the
        ' response names, all read by OnExpShow with the type as index. The response names are one
        ' string split at ";", and their order decides which button is response 0 and which is
        ' response 1. OnStartExperiment maps response 0 to −1 and response 1 to +1.
        gszExpRequestText(0) = "War der zweite Laut weiter links oder rechts?"
        gszExpResponseNames(0) = "Links;Rechts"

        ' The F0 types differ from the ITD types only in glExpMode, the request text and the
        ' response names. All four keep glExpAFC at 2, which OnExpShow uses to size its two-entry
        ' button and key arrays.
        glExpAFC(1) = 2 : glExpIFC(1) = 1 : glExpMode(1) = 0
        gszExpRequestText(1) = "War der zweite Laut höher oder tiefer?"
        gszExpResponseNames(1) = "Höher;Tiefer"

        glExpAFC(2) = 2 : glExpIFC(2) = 1 : glExpMode(2) = 3
        gszExpRequestText(2) = "War der zweite Laut weiter links oder rechts?"
        gszExpResponseNames(2) = "Links;Rechts"

        glExpAFC(3) = 2 : glExpIFC(3) = 1 : glExpMode(3) = 0
        gszExpRequestText(3) = "War der zweite Laut höher oder tiefer?"
        gszExpResponseNames(3) = "Höher;Tiefer"

        '----------------------------------------------------------------------------------------------------------------------
        'DataDirectory
        '----------------------------------------------------------------------------------------------------------------------
		DataDirectory.AddDir("Sound Files", "P:\Projects\SELECT\Tools\Speech Material\AP4\StepUp = 2")
		DataDirectory.AddDir("RTAP Toolbox", "P:\Projects\SELECT\Tools\MED-EL_IP-PROTECTED\RTAP_SELECT_20251015")
		DataDirectory.AddDir("SELECT Files", "P:\Projects\SELECT\Tools\SELECT Algorithm_IP-PROTECTED\ExpSuite v1")


        '----------------------------------------------------------------------------------------------------------------------
        'ItemList
        '----------------------------------------------------------------------------------------------------------------------
        With ItemList
            ' Reset clears any earlier definition so the columns are built fresh on each OnLoad.
            ' Column names are keys for Item, AppendToItem and LastEntry elsewhere in this module,
            ' sometimes spelled in upper case (for example "INDEX" or "DELTA ITD"). Renaming a
            ' column therefore means changing every spelling of it.
            .Reset()
            'Set ItemList Columns
            .AddCol("Index", clsItemList.ItemListFlags.ifInteger)
            .AddCol("Stimulation Strategy", clsItemList.ItemListFlags.ifString)
            ' Numeric columns carry a unit or a ";"-separated list of values and, where given, a
            ' minimum and maximum. The four filter columns are bounded to 20–16000 Hz, the same
            ' range as the matching variables in gvarExp.
            .AddCol("Filter Target Low", clsItemList.ItemListFlags.ifDouble + clsItemList.ItemListFlags.ifDefaultChecked, "Hz", 20.0, 16000.0)
            .AddCol("Filter Target High", clsItemList.ItemListFlags.ifDouble + clsItemList.ItemListFlags.ifDefaultChecked, "Hz", 20.0, 16000.0)
            .AddCol("Filter Masker Low", clsItemList.ItemListFlags.ifDouble + clsItemList.ItemListFlags.ifDefaultChecked, "Hz", 20.0, 16000.0)
            .AddCol("Filter Masker High", clsItemList.ItemListFlags.ifDouble + clsItemList.ItemListFlags.ifDefaultChecked, "Hz", 20.0, 16000.0)
            .AddCol("Masker Number", clsItemList.ItemListFlags.ifDouble + clsItemList.ItemListFlags.ifDefaultChecked, "0;1;2", 0.0, 2.0)
            .AddCol("Masking", clsItemList.ItemListFlags.ifDouble + clsItemList.ItemListFlags.ifDefaultChecked, "0;1", 0.0, 1.0)
            ' Delta ITD and Delta F0 are hidden. For adaptive types they hold a space-separated
            ' history: the start value is written first, OnStartExperiment appends each new step,
            ' and the last entry is read as the current value. For constant stimuli they hold the
            ' single value taken from gvarExp(7).
            .AddCol("Delta ITD", clsItemList.ItemListFlags.ifDouble + clsItemList.ItemListFlags.ifDefaultChecked + clsItemList.ItemListFlags.ifHidden, "us", -1000.0, 1000.0)
            .AddCol("Delta F0", clsItemList.ItemListFlags.ifDouble + clsItemList.ItemListFlags.ifDefaultChecked + clsItemList.ItemListFlags.ifHidden, "cent")
            .AddCol("Start Value Delta ITD", clsItemList.ItemListFlags.ifDouble + clsItemList.ItemListFlags.ifDefaultChecked, "us")
            .AddCol("Start Value Delta F0", clsItemList.ItemListFlags.ifDouble + clsItemList.ItemListFlags.ifDefaultChecked, "cent")
            ' ReversalVec, Responses and Correct are space-separated histories that grow by one
            ' entry through AppendToItem. Thr and Std are cleared for a fresh adaptive item and
            ' filled by Result.CalcThrStdForItem when that item reaches its reversal count.
            .AddCol("ReversalVec", clsItemList.ItemListFlags.ifDouble + clsItemList.ItemListFlags.ifHidden)
            .AddCol("Thr", clsItemList.ItemListFlags.ifDouble)
            .AddCol("Std", clsItemList.ItemListFlags.ifDouble)
            ' Order is −1 or +1 per trial. +1 plays pair 1 in the first interval and pair 2 in the
            ' second, and −1 swaps them. Constant-stimulus rows get their order when the list is
            ' built; adaptive rows get one appended entry per trial.
            .AddCol("Order", clsItemList.ItemListFlags.ifDouble + clsItemList.ItemListFlags.ifDefaultChecked, "-1;1", -1.0, 1.0)
            .AddCol("Responses", clsItemList.ItemListFlags.ifRecording + clsItemList.ItemListFlags.ifHidden, "")
            .AddCol("Correct", clsItemList.ItemListFlags.ifRecording + clsItemList.ItemListFlags.ifHidden, "")
            ' The word, sentence and start-sample columns are emptied for each fresh item in
            ' OnStartExperiment. No statement in this module writes values into them.
            .AddCol("Word 1", clsItemList.ItemListFlags.ifString, "")
            .AddCol("Sentence 1", clsItemList.ItemListFlags.ifString, "")
            .AddCol("Sentence 2", clsItemList.ItemListFlags.ifString, "")
            .AddCol("Start Sample 1", clsItemList.ItemListFlags.ifInteger + clsItemList.ItemListFlags.ifDefaultChecked, "")
            .AddCol("Start Sample 2", clsItemList.ItemListFlags.ifInteger + clsItemList.ItemListFlags.ifDefaultChecked, "")
            .AddCol("Description", clsItemList.ItemListFlags.ifString, "")
        End With

        '==================================================================================================================
        '* ExpConstants
        '==================================================================================================================

        ReDim gconstExp(17)

        ' gconstExp is read by fixed index elsewhere in this module: 1 for the stimulus level, 5
        ' for the trial limit, 6 and 7 for the staircase, and 13 for the timeout. Indices 3 and 4
        ' get no entry here, so moving any entry means updating every reader of its index.
        With gconstExp(0)
            .szName = "Target-Masker-Ratio (TMR)"
            .szDescription = "Sets the target-to-masker ratio."
            .Flags = vfNumeric
            .varDefault = "10"
            .szUnit = "dB"
        End With

        With gconstExp(1)
            .szName = "Stimulus Level"
            .szDescription = "Sets the stimulus level of the signal, defined in dBFS. Offsets in Signal tab will be applied to left & right channel."
            ' The playback code adds Val of this value to a base of 100 and subtracts the per-ear
            ' SPL offset. With the default 0 and an offset of 20, the volume sent is 100 + 0 − 20
            ' = 80.
            .Flags = vfDouble + vfMinLimit + vfMaxLimit
            .varDefault = "0" 'dB
            .dMin = -100
            .dMax = 0
            .szUnit = "dBFS"
        End With

        With gconstExp(2)
            .szName = "Offset"
            .szDescription = "Sets the offset."
            .Flags = vfInteger + vfMinLimit + vfMaxLimit + vfNonZero
            .varDefault = "100"
            .dMin = 0
            .dMax = 500
            .szUnit = "ms"
        End With

        With gconstExp(5)
            .szName = "Trials"
            .szDescription = "Maximum trial number of adaptive procedure, not including familiarization trials."
            ' OnStartExperiment compares Val of this value minus 1 with the last index of the
            ' Correct history. With the default 80, an adaptive item ends as FinishedError once
            ' Correct holds 80 entries without enough reversals.
            .Flags = vfMinLimit + vfMaxLimit + vfNonZero
            .dMin = 10
            .dMax = 100
            .varDefault = "80"
        End With

        With gconstExp(6)
            .szName = "CP"
            .szDescription = "Convergence point of adaptive procedure."
            ' CP sets the size of the down step relative to the up step. A correct answer divides
            ' the delta by StepUp^((1−CP)/CP); with CP 0.75 and StepUp 2 the divisor is 2^(1/3) ≈
            ' 1.26. Values strictly between 0 and 1 give a finite down step that is not 1.
            .Flags = vfMinLimit + vfMaxLimit + vfNonZero
            .dMin = 0
            .dMax = 1
            .varDefault = "0.75"
        End With

        With gconstExp(7)
            ' A wrong answer multiplies the current delta by this factor, so 500 becomes 1000 with
            ' the default 2. A factor of 1, the allowed minimum, leaves the delta unchanged in
            ' both directions.
            .szName = "StepUp" '(geometric!) stepsize
            .szDescription = "Stepsize of upward change in adapt. proc. (factor: e.g. 2)."
            .szUnit = "Factor"
            .Flags = vfMinLimit + vfMaxLimit + vfNonZero
            .dMin = 1
            .dMax = 500
            .varDefault = "2"
        End With

        With gconstExp(8)
            .szName = "MaxReversals"
            .szDescription = "Sets the number of reversals for each item (adaptive procedure)."
            .Flags = vfNonZero + vfMinLimit
            .dMin = 1
            .varDefault = "8"
        End With

        With gconstExp(9)
            .szName = "ReversalsCounted"
            .szDescription = "Sets the number of reversals used for Thr and Std calculation (adaptive procedure)."
            .Flags = vfNonZero + vfMinLimit
            .dMin = 1
            .varDefault = "6"
        End With

        With gconstExp(10)
            .szName = "MAESTRO Fittings (CI only)"
            .szDescription = "A single SQL database containing either one or two MAESTRO 11 fittings, converted from MAESTRO .mpd exports with the Scientific Data Tool."
            .szUnit = "*.db3"
            ' File-name constants start with empty values, and szUnit holds the file pattern
            ' offered for selection.
            .Flags = vfFileName
            .varValue = ""
            .varDefault = ""
        End With

        With gconstExp(11)
            .szName = "AGC in use (CI only)"
            .szDescription = "Is the AGC active in the simulated processor(s)? 0 = no, 1 = yes. If active, sensitivity is 75% as per default."
            ' Here szUnit lists the allowed values 0 and 1 rather than a physical unit.
            .szUnit = "0;1"
            .Flags = vfNonZero
            .varDefault = "0"
        End With

        With gconstExp(12)
            .szName = "Maximum Crest Factor (CI only)"
            .szDescription = "Maximum crest factor across a substantial portion of possible experimental stimuli. Has to be estimated with external tools. Required to prevent the RTAP toolbox from clipping."
            .Flags = vfDouble + vfMinLimit + vfMaxLimit
            .varDefault = "15"
            .dMin = 0
            .dMax = 100
            .szUnit = "dB"
        End With

        ' Only electrical output uses this constant. The playback code sets lTO to twice this
        ' value, and WaitForReady gets three times lTO as its limit, so the default 1000 gives a
        ' limit of 6000.
        With gconstExp(13)
            .szName = "TimeOut (TO, CI only)"
            .szDescription = "Technical constant for RIB2/MAX communication. Set to maximum possible stimulus duration."
            .Flags = vfInteger + vfMinLimit + vfMaxLimit + vfNonZero
            .varDefault = "1000"
            .dMin = 0
            .dMax = 5000
            .szUnit = "ms"
        End With

        With gconstExp(14)
            .szName = "Loudness Fit (CI only)"
            .szDescription = "A MATLAB file containing a cfit object."
            .szUnit = "*.mat"
            .Flags = vfFileName
            .varValue = ""
            .varDefault = ""
        End With

        With gconstExp(15)
            .szName = "SELECT Weights (CI only)"
            .szDescription = "A MATLAB file containing a container with SELECT weights."
            .szUnit = "*.mat"
            .Flags = vfFileName
            .varValue = ""
            .varDefault = ""
        End With

        With gconstExp(16)
            .szName = "ILD Offset"
            .szDescription = "Offset to center the image between ears. Half offset is applied to left (+) and right (-) ear, hence, positive values move image to the right. "
            .Flags = vfDouble + vfMinLimit + vfMaxLimit
            .dMin = -100.0
            .dMax = 100.0
            .szUnit = "dB"
            .varDefault = "0"
        End With

        With gconstExp(17)
            .szName = "Adaptive Procedures: Randomize Maskers per Trial"
            .szDescription = "For adaptive procedures only, masker sentences can either be randomized on a trial-by-trial basis (1) or kept constant for the entire staircase (0, default)."
            .szUnit = "0;1"
            .Flags = vfNonZero
            .varDefault = "0"
        End With

        '==================================================================================================================
        '* ExpVariables
        '==================================================================================================================

        ReDim gvarExp(7)

        ' gvarExp holds eight variables, 0 to 7, filled through the running index i.
        ' OnCreateItemList reads them by fixed index and builds one row per combination of their
        ' varValue entries, so the insertion order here decides which column each index fills.
        ' Index 7 goes to Delta ITD, Delta F0 or one of the start-value columns, depending on the
        ' type.
        Dim i As Integer = 0
        With gvarExp(i)
            .szName = "Stimulation Strategy"
            .szDescription = "Sets the stimulation strategy. For acoustic stimulation, type 'Acoustic'. For electric stimulation, type 'Clinical' (= HDCIS/FSP/FS4, depending on MAESTRO fittings) for the everyday fitting, or 'SELECT_[0/1]_x_x', 'SELECT_2_x_x/x', 'SELECT_[0/1]_x_x_x-x/x-x' or 'SELECT_2_x_x/x_x-x/x-x' of different SELECT configurations."
            .Flags = vfString
            ' The default lists the accepted strategy spellings, separated by ";".
            .szDefault = "Acoustic;Clinical;SELECTx_x_x;SELECT_x_x_x/x;SELECTx_x_x_x-x/x-x;SELECT_x_x_x/x_x-x/x-x"
        End With

        i += 1
        With gvarExp(i)
            .szName = "Filter Target Low"
            .szDescription = "Bandpass filter for target signal, low cut-off."
            .szDefault = "20"
            .Flags = vfDouble + vfMinLimit + vfMaxLimit
            .dMin = 20.0
            .dMax = 16000.0
            .szUnit = "Hz"
        End With

        i += 1
        With gvarExp(i)
            .szName = "Filter Target High"
            .szDescription = "Bandpass filter for target signal, high cut-off."
            .szDefault = "16000"
            .Flags = vfDouble + vfMinLimit + vfMaxLimit
            .dMin = 20.0
            .dMax = 16000.0
            .szUnit = "Hz"
        End With

        i += 1
        With gvarExp(i)
            .szName = "Filter Masker Low"
            .szDescription = "Bandpass filter for masker signal, low cut-off."
            .szDefault = "20"
            .Flags = vfDouble + vfMinLimit + vfMaxLimit
            .dMin = 20.0
            .dMax = 16000.0
            .szUnit = "Hz"
        End With

        i += 1
        With gvarExp(i)
            .szName = "Filter Masker High"
            .szDescription = "Bandpass filter for masker signal, high cut-off."
            .szDefault = "16000"
            .Flags = vfDouble + vfMinLimit + vfMaxLimit
            .dMin = 20.0
            .dMax = 16000.0
            .szUnit = "Hz"
        End With

        i += 1
        With gvarExp(i)
            .szName = "Masker Number"
            .szDescription = "Define the number of maskers (0, 1, 2)."
            .szDefault = "1"
            ' Masker Number is an integer from 0 to 2, and its szUnit doubles as the list of those
            ' values.
            .Flags = vfInteger + vfMinLimit + vfMaxLimit
            .dMin = 0
            .dMax = 2
            .szUnit = "0;1;2"
        End With

        i += 1
        With gvarExp(i)
            .szName = "Masking"
            .szDescription = "0: No masking" + vbCrLf + "1: Masking"
            ' The default holds both masking states, 0 and 1.
            .szDefault = "0;1"
            .Flags = vfInteger + vfMinLimit + vfMaxLimit
            .dMin = 0
            .dMax = 1
            .szUnit = "0;1"
        End With

        i += 1
        With gvarExp(i)
            ' This entry also supplies Delta F0 and Start Value Delta F0 for the F0 types in
            ' OnCreateItemList, so its integer flag and ±100000 bounds apply to those columns as
            ' well.
            .szName = "Start Value Delta ITD"
            .szDescription = "Sets the ITD start value."
            .szUnit = "us"
            .Flags = vfInteger + vfMinLimit + vfMaxLimit
            .dMin = -100000
            .dMax = 100000
            .szDefault = "500"
        End With

        ' '----------------------------------------------------------------------------------------------------------------------
        ' 'Signal (Indices: 0=Speech, 1=Noise)
        ' '----------------------------------------------------------------------------------------------------------------------

        SignalDefault(0, 10, 30, 25, 125, 0, 0, 21)
        ' Both signal indices get identical defaults from the same argument list.
        SignalDefault(1, 10, 30, 25, 125, 0, 0, 21)

        '==================================================================================================================
        ' * Interface to MainForm 
        '==================================================================================================================
        frmMain.SetResultList("Plot Staircase;Re-Calc Thr & Std")

        '==================================================================================================================
        ' * Callbacks to Forms
        '==================================================================================================================
        frmSettings.SetOnSetCallback(AddressOf EventsSettings.OnSet)
        ' The settings form calls back into EventsSettings through these delegates, which are
        ' registered once here at load time.
        frmSettings.SetOnLoadCallback(AddressOf EventsSettings.OnLoad)
        frmSettings.SetOnExpTypeCallback(AddressOf EventsSettings.OnExpTypeChange)
        frmSettings.SetOnOutputDeviceChangeCallback(AddressOf EventsSettings.OnOutputDeviceChange)

    End Sub

    '==================================================================================================================
    '*
    '* Function
    '*
    '==================================================================================================================

    Sub OnExpShow(ByRef lType As Integer, ByRef rectPos As RECT, Optional ByRef lFlags As frmExp.EXPFLAGS = 0)
        ' Prepares the experiment form for type lType. It initialises the form from the type
        ' tables, names the buttons, sets mouse button numbers and keys, shows the form, and
        ' places it using rectPos given as left, width, top, height. If Init returns a non-empty
        ' message, the message is shown and nothing else is done.
        Dim szMessage As String
        Dim ls() As String
        Dim ls2() As Integer

        '----------------------------------------------------------------------------------------------------------------------
        '* initialize experimental form
        '----------------------------------------------------------------------------------------------------------------------
        szMessage = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)

        '----------------------------------------------------------------------------------------------------------------------
        '* in error case show error message and return
        '----------------------------------------------------------------------------------------------------------------------
        If Len(szMessage) Then
            ' A failed Init returns before any caption, button or key is set, so the form is left
            ' unconfigured.
            MsgBox(szMessage, MsgBoxStyle.Critical)
            Exit Sub
        End If

        '----------------------------------------------------------------------------------------------------------------------
        '* visualization caption
        '----------------------------------------------------------------------------------------------------------------------
        ReDim ls(0)
        ' The one-element array first sets the "!" caption and then a single "Weiter" button name.
        ' Split then rebinds ls to the response names of the type, so the final button list
        ' follows gszExpResponseNames.
        ls(0) = "!"
        frmExp.SetVisuCaption(ls)

        '----------------------------------------------------------------------------------------------------------------------
        '* response names
        '----------------------------------------------------------------------------------------------------------------------
        'name response buttons
        ls(0) = "Weiter"
        frmExp.SetResponseNames(ls)

        'build array of strings
        ls = Split(gszExpResponseNames(lType), ";")

        'name response buttons
        frmExp.SetResponseNames(ls)

        '----------------------------------------------------------------------------------------------------------------------
        '* response numbers for mouse control
        '----------------------------------------------------------------------------------------------------------------------
        ReDim ls2(glExpAFC(lType) - 1)
        ' ls2 has glExpAFC − 1 as its upper bound, giving two slots for the current types, and
        ' both Case branches fill exactly two. The numbers are passed through to
        ' SetResponseButtons and differ between the ITD types (0, 2) and the F0 types (1, 3). A
        ' type outside 0–3 leaves the buttons unset.
        Select Case lType
            Case 0, 2
                ls2(0) = 6 : ls2(1) = 7
                frmExp.SetResponseButtons(ls2)

            Case 1, 3
                ls2(0) = 11 : ls2(1) = 12
                frmExp.SetResponseButtons(ls2)

        End Select

        '----------------------------------------------------------------------------------------------------------------------
        '* response numbers for HUI control
        '----------------------------------------------------------------------------------------------------------------------
        ReDim ls2(glExpAFC(lType) - 1)
        ' The Left and Right arrows for ITD types, the Up and Down arrows for F0 types, in the same
        ' order as the response names.
        Select Case lType
            Case 0, 2
                ls2(0) = Keys.Left : ls2(1) = Keys.Right
                frmExp.SetResponseKeys(ls2)

            Case 1, 3
                ls2(0) = Keys.Up : ls2(1) = Keys.Down
                frmExp.SetResponseKeys(ls2)

        End Select

        '----------------------------------------------------------------------------------------------------------------------
        '* show request text
        '----------------------------------------------------------------------------------------------------------------------
        frmExp.SetRequestText(gszExpRequestText(INISettings.glExpType), System.Drawing.Color.Black)

        '----------------------------------------------------------------------------------------------------------------------
        '* show form
        '----------------------------------------------------------------------------------------------------------------------
        frmExp.Show()

        '----------------------------------------------------------------------------------------------------------------------
        '* set form position 
        '----------------------------------------------------------------------------------------------------------------------
        frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)

    End Sub

    ''' <summary>
    ''' Builds the item list as the cross product of all values in gvarExp(0..7). It returns 0 after
    ''' filling the list and 1 after showing an error when any variable has no values. Example: 2
    ''' strategies, 3 masker numbers, 2 masking values, 4 deltas and one value for each filter give
    ''' 48 combinations. Constant-stimulus types double that to 96 rows with Order −1 and +1, and
    ''' adaptive types keep 48 rows.
    ''' </summary>
    Function OnCreateItemList() As Integer
        Dim i, ii, iii, j, k, l, m, n As Integer
        Dim lCount, lOrderIdxMax, lOrderIdx As Integer
        Dim szMessage As String = Nothing

        lCount = 0

        ' Or evaluates all eight tests. Any variable left Nothing blocks the list, because the
        ' code below needs its Length and UBound.
        If gvarExp(0).varValue Is Nothing Or gvarExp(1).varValue Is Nothing Or gvarExp(2).varValue Is Nothing Or gvarExp(3).varValue Is Nothing Or gvarExp(4).varValue Is Nothing Or gvarExp(5).varValue Is Nothing Or gvarExp(6).varValue Is Nothing Or gvarExp(7).varValue Is Nothing Then
            szMessage = "Please define all Variables in Settings."
        Else

            Randomize()

            With ItemList
                ' ItemCount is set before filling to the same product the loops produce, so lCount
                ' ends equal to it.
                .Clear()

                Select Case INISettings.glExpType
                    Case 0, 1   'Constant Stimuli
                        ' The factor 2 matches the two passes of lOrderIdx per combination for
                        ' constant stimuli.
                        .ItemCount = (gvarExp(0).varValue.Length) * (gvarExp(1).varValue.Length) * (gvarExp(2).varValue.Length) * (gvarExp(3).varValue.Length) * (gvarExp(4).varValue.Length) * (gvarExp(5).varValue.Length) * (gvarExp(6).varValue.Length) * (gvarExp(7).varValue.Length) * 2
                        lOrderIdxMax = 1
                    Case 2, 3   'Adaptive procedure
                        .ItemCount = gvarExp(0).varValue.Length * gvarExp(1).varValue.Length * gvarExp(2).varValue.Length * gvarExp(3).varValue.Length * gvarExp(4).varValue.Length * gvarExp(5).varValue.Length * gvarExp(6).varValue.Length * gvarExp(7).varValue.Length
                End Select

                ' The nesting decides row order. The strategy index changes slowest and the delta
                ' (and for constant stimuli the order) fastest, so consecutive rows first differ
                ' in order, then in delta.
                For i = 0 To UBound(gvarExp(0).varValue)
                    For ii = 0 To UBound(gvarExp(1).varValue)
                        For iii = 0 To UBound(gvarExp(2).varValue)
                            For j = 0 To UBound(gvarExp(3).varValue)
                                For k = 0 To UBound(gvarExp(4).varValue)
                                    For l = 0 To UBound(gvarExp(5).varValue)
                                        For m = 0 To UBound(gvarExp(6).varValue)
                                            For n = 0 To UBound(gvarExp(7).varValue)
                                                ' lOrderIdx runs from 0 to lOrderIdxMax. For constant
                                                ' stimuli lOrderIdxMax is 1, which gives two rows per
                                                ' combination with Order −1 and +1. For adaptive
                                                ' types lOrderIdxMax keeps its initial 0, which gives one
                                                ' row whose order is drawn later.
                                                For lOrderIdx = 0 To lOrderIdxMax
                                                    ' INDEX is 1-based and unique after a build.
                                                    ' CheckIndices later warns if edits make two rows
                                                    ' share one.
                                                    .Item(lCount, "INDEX") = TStr(lCount + 1)
                                                    .Item(lCount, "Stimulation Strategy") = gvarExp(0).varValue(i)
                                                    .Item(lCount, "Filter Target Low") = gvarExp(1).varValue(ii)
                                                    .Item(lCount, "Filter Target High") = gvarExp(2).varValue(iii)
                                                    .Item(lCount, "Filter Masker Low") = gvarExp(3).varValue(j)
                                                    .Item(lCount, "Filter Masker High") = gvarExp(4).varValue(k)
                                                    .Item(lCount, "Masker Number") = gvarExp(5).varValue(l)
                                                    .Item(lCount, "Masking") = gvarExp(6).varValue(m)
                                                    ' Only the type-specific columns differ here. Types
                                                    ' 2 and 3 write the start value and leave Order
                                                    ' empty, so it can be drawn on the first trial.
                                                    Select Case INISettings.glExpType
                                                        Case 0
                                                            .Item(lCount, "Delta ITD") = gvarExp(7).varValue(n)
                                                            .Item(lCount, "Order") = TStr(2 * lOrderIdx - 1)
                                                        Case 1
                                                            .Item(lCount, "Delta F0") = gvarExp(7).varValue(n)
                                                            .Item(lCount, "Order") = TStr(2 * lOrderIdx - 1)
                                                        Case 2
                                                            .Item(lCount, "Start Value Delta ITD") = gvarExp(7).varValue(n)
                                                        Case 3
                                                            .Item(lCount, "Start Value Delta F0") = gvarExp(7).varValue(n)
                                                    End Select
                                                    lCount += 1
                                                Next lOrderIdx
                                            Next n
                                        Next m
                                    Next l
                                Next k
                            Next j
                        Next iii
                    Next ii
                Next i
                .SetOptimalColWidth()
            End With

            ' Success leaves through Exit Function, so the message box below is reached only from
            ' the Nothing check.
            OnCreateItemList = 0
            Exit Function
        End If
        MsgBox(szMessage, MsgBoxStyle.Critical, "Create Item List")
        OnCreateItemList = 1
    End Function

    ''' <summary>
    ''' Plays one row outside a run, with no response collected. It checks for duplicate indices,
    ''' prepares a fresh row, creates the row's stimulus files and hands them to PlayStimulus with
    ''' the row's last Order entry. It returns "" on success, on cancel, and when the user stops at
    ''' the duplicate warning (gblnCancel is then set). Otherwise it returns a message starting
    ''' "Error when stimulating item:". lTO is returned to the caller through ByRef.
    ''' </summary>
    Function OnStimulateSelected(ByRef lRow As Integer, ByRef lTO As Integer, ByRef szLeft As String, ByRef szRight As String) As String
        Dim szErr As String = Nothing
        Dim szL1 As String = Nothing
        Dim szR1 As String = Nothing
        Dim szL2 As String = Nothing
        Dim szR2 As String = Nothing
        Dim sAmp As Double

        '----------------------------------------------------------------------------------------------------------------------
        'Show Messagebox in case that two items have the same item index
        '----------------------------------------------------------------------------------------------------------------------

        szErr = CheckIndices()

        ' Cancel in the warning sets gblnCancel, which OnStimulateAll checks after this call. OK
        ' clears szErr, so the duplicate list is not treated as an error further down.
        If szErr <> "" Then
            If MsgBox("Warning: The following indices appear multiple times in the item list and these recordings can be overwritten!" & vbCrLf & szErr & vbCrLf & vbCrLf & "Do you want to continue anyway?", MsgBoxStyle.Critical Or MsgBoxStyle.OkCancel, "Duplicate indices found") = MsgBoxResult.Cancel Then
                gblnCancel = True
                OnStimulateSelected = ""
                Exit Function
            End If
            szErr = ""
        End If

        '----------------------------------------------------------------------------------------------------------------------
        'Load Constants
        '----------------------------------------------------------------------------------------------------------------------
        lTO = 5000

        '----------------------------------------------------------------------------------------------------------------------
        'Initialize Timer
        '----------------------------------------------------------------------------------------------------------------------
        With ItemList
            ' ItemIndex must point at lRow, because the column writes and LastEntry below address
            ' .ItemIndex.
            .ItemIndex = lRow
            ' Only a Fresh row is prepared: its response columns are emptied and, for adaptive
            ' types, Delta is set to the start value. Replaying a row that is already in progress
            ' keeps its history and its Order.
            If .ItemStatus(.ItemIndex) = clsItemList.Status.Fresh Then
                .Item(.ItemIndex, "RESPONSES") = ""
                .Item(.ItemIndex, "CORRECT") = ""
                ' Constant-stimulus types need nothing here, because their Delta and Order were
                ' written when the list was built.
                Select Case INISettings.glExpType

                    Case 2
                        '*****************************************************************************************************
                        'when stimulating first time: write start values for the adaptive parameter type into the item list
                        '*****************************************************************************************************
                        .Item(.ItemIndex, "DELTA ITD") = .Item(.ItemIndex, "START VALUE DELTA ITD")

                        '------------------------------------------------------------------------------------------------------------------------------------------------
                        'Order of presentation: necessary for adaptive procedure
                        '------------------------------------------------------------------------------------------------------------------------------------------------
                        If .Item(.ItemIndex, "Order") = "" Then
                            Dim lTicks As Integer
                            Dim lRNG As System.Random
                            Dim lInitialOrder As Integer
                            '------------------------------------------------------------------------------------------------------------------------------------------------
                            ' Private Generator als Klasse System.Random initialisieren
                            '------------------------------------------------------------------------------------------------------------------------------------------------
                            lTicks = System.Environment.TickCount
                            ' A new generator seeded with the current tick count is built for each
                            ' draw.
                            lRNG = New System.Random(lTicks)

                            '------------------------------------------------------------------------------------------------------------------------------------------------
                            ' Funktion Next liefert eine gleichverteilte Zahl. Dies wird als Grenzwert benutzt.
                            '------------------------------------------------------------------------------------------------------------------------------------------------
                            lInitialOrder = If(lRNG.Next(0, 2) = 0, -1, 1)
                            .Item(.ItemIndex, "Order") = TStr(lInitialOrder)
                        End If

                    Case 3
                        '*****************************************************************************************************
                        'when stimulating first time: write start values for the adaptive parameter type into the item list
                        '*****************************************************************************************************
                        .Item(.ItemIndex, "DELTA F0") = .Item(.ItemIndex, "START VALUE DELTA F0")

                        '------------------------------------------------------------------------------------------------------------------------------------------------
                        'Order of presentation: necessary for adaptive procedure
                        '------------------------------------------------------------------------------------------------------------------------------------------------
                        If .Item(.ItemIndex, "Order") = "" Then
                            Dim lTicks As Integer
                            Dim lRNG As System.Random
                            Dim lInitialOrder As Integer
                            '------------------------------------------------------------------------------------------------------------------------------------------------
                            ' Private Generator als Klasse System.Random initialisieren
                            '------------------------------------------------------------------------------------------------------------------------------------------------
                            lTicks = System.Environment.TickCount
                            lRNG = New System.Random(lTicks)

                            '------------------------------------------------------------------------------------------------------------------------------------------------
                            ' Funktion Next liefert eine gleichverteilte Zahl. Dies wird als Grenzwert benutzt.
                            '------------------------------------------------------------------------------------------------------------------------------------------------
                            lInitialOrder = If(lRNG.Next(0, 2) = 0, -1, 1)
                            .Item(.ItemIndex, "Order") = TStr(lInitialOrder)
                        End If
                End Select

                .SetOptimalColWidth()
            End If


            ' szErr is empty on every path that reaches this point, because the duplicate check
            ' either returned or cleared it.
            If Len(szErr) = 0 Then
                ' Create Stimulus Files
                szErr = CreateStimulus(lRow, szL1, szR1, szL2, szR2, sAmp, szErr)
                ' CreateStimulus fills the four file names and sAmp through ByRef and returns an
                ' error text. gblnCancel is tested first, so a cancel during creation takes the
                ' quiet STOP_STIM path rather than reporting an error.
                If gblnCancel Then GoTo STOP_STIM

                If Len(szErr) = 0 Then

                    System.Windows.Forms.Application.DoEvents()
                    ' The Order cell's last entry (adaptive items add one per trial) goes through
                    ' Val. Only −1 and 1 are played; any other value comes back as "invalid order".
                    szErr = PlayStimulus(lRow, szL1, szR1, szL2, szR2, sAmp, lTO, CInt(Val(.LastEntry(.ItemIndex, "ORDER")))).ToString

                    System.Windows.Forms.Application.DoEvents()
                    ' PlayStimulus goes to its cancel label only when gblnCancel is set, so its
                    ' "Experiment canceled." text is caught here and turned into a quiet return.
                    If gblnCancel Then
                        frmMain.SetStatus("Stimulation canceled")
                        GoTo STOP_STIM
                    End If
                End If
            End If
        End With

        ' Errors from creation or playback arrive here and are returned with the prefix; the
        ' status bar shows a short form.
        If Len(szErr) Then
            frmMain.SetStatus("Error when stimulating item")
            OnStimulateSelected = "Error when stimulating item:" & vbCrLf & szErr
            Exit Function
        End If

TMR_STIM:
        OnStimulateSelected = ""
        Exit Function

' A cancel updates the status bar and returns "", the same as success, so callers can tell the two
' apart only through gblnCancel.
STOP_STIM:
        frmMain.SetStatus("Stimulation of selected item(s) canceled")
        szErr = ""
        GoTo TMR_STIM
    End Function

    ''' <summary>
    ''' Compares the INDEX cell of every pair of rows and returns one line per equal pair, using
    ''' 1-based row numbers; "" means there are no duplicates. Example: rows 2, 5 and 7 all holding
    ''' "3" give three lines, for the pairs 2–5, 2–7 and 5–7. The pairwise loops make the work grow
    ''' with the square of the row count.
    ''' </summary>
    Function CheckIndices() As String
        Dim szDupIndices As String = ""

        With ItemList
            If .ItemCount < 2 Then
                CheckIndices = ""
            Else
                Dim lCount, lCount2 As Integer
                For lCount = 0 To (.ItemCount - 2)
                    For lCount2 = (lCount + 1) To .ItemCount - 1
                        ' Cells are compared as strings, so "3" and "03" count as different
                        ' indices.
                        If .Item(lCount, "INDEX") = .Item(lCount2, "INDEX") Then
                            szDupIndices &= vbCrLf & "  - Rows numbers: " & TStr(lCount + 1) & " and " & TStr(lCount2 + 1) & "   (Index = '" & .Item(lCount, "INDEX") & "')"
                        End If
                    Next
                Next
            End If
            CheckIndices = szDupIndices


        End With

    End Function
    ''' <summary>
    ''' Runs the whole listening test. After the duplicate warning it loops over items through
    ''' NextItem. For each trial it prepares the delta, draws or reads the order, creates the
    ''' stimuli, waits for Start, plays two intervals, records the two-choice answer and decides
    ''' whether the item is finished. It returns "" when the run ends normally, is cancelled or
    ''' Cancel is pressed, and "Experiment Error: " plus the message otherwise.
    ''' </summary>
    Function OnStartExperiment(ByRef lRow As Integer) As String
        Dim lCount As Integer
        Dim blnFirstTime As Boolean
        Dim blnStartAccepted As Boolean
        ' The initial 3000 is replaced by the output-mode timeout before any wait uses lTO.
        Dim lTO As Integer = 3000
        Dim szRet As String = Nothing
        Dim lKey As Integer
        Dim lOrderLeftIsCorrect As Integer
        Dim ls() As String
        Dim lResp As Integer
        Dim dLastDelta As Double
        Dim lOrder As Integer
        Dim szL1 As String
        Dim szR1 As String
        Dim szL2 As String
        Dim szR2 As String
        Dim sAmp As Double
        ' lTimer is shared by every WaitHP call in this run, and each timed wait is preceded by a
        ' WaitHP(lTimer, 0) call.
        Dim lTimer As Long
        Dim lModeEnabled As Integer
        'AdaptivePProcedure
        Dim dCP As Double           'Konvergenzpunkt
        ' dCP and dStepUp are read from gconstExp on every adaptive step, so values that change
        ' between trials apply from the next step on.
        Dim dStepUp As Double       'Schrittfaktor
        Dim dNewDelta As Double

        ' blnFirstTime shows the start screen once per run. blnStartAccepted skips the HUI mode
        ' check after the first accepted start. lModeEnabled starts at 1 until HUI is first asked.
        blnFirstTime = True
        blnStartAccepted = False
        lModeEnabled = 1
        '----------------------------------------------------------------------------------------------------------------------
        'Show Messagebox in case that two items have the same item index
        '----------------------------------------------------------------------------------------------------------------------

        szRet = CheckIndices()

        If szRet <> "" Then
            If MsgBox("Warning: The following indices appear multiple times in the item list and these recordings can be overwritten!" & vbCrLf & szRet & vbCrLf & vbCrLf & "Do you want to continue anyway?", MsgBoxStyle.Critical Or MsgBoxStyle.OkCancel, "Duplicate indices found") = MsgBoxResult.Cancel Then
                gblnCancel = True
                OnStartExperiment = ""
                Exit Function
            End If
            szRet = ""
        End If

        '----------------------------------------------------------------------------------------------------------------------
        'Execute Stimulation
        '----------------------------------------------------------------------------------------------------------------------
        With ItemList
            ' Before the first trial, the request text is set and the form shows a blank screen
            ' with responses disabled, so no key is taken early.
            .SetOptimalColWidth()

            If Len(szRet) Then
                szRet = "The following errors occured:" & vbCrLf & szRet
                GoTo STOP_EXPERIMENT
            Else

                'initialize experimental form
                frmExp.SetRequestText(gszExpRequestText(INISettings.glExpType), System.Drawing.Color.Black)
                frmExp.ShowBlankScreen(INISettings.gblnExpOnTop)
                frmExp.DisableResponse()

                'set progress bar
                frmExp.SetProgress(0.0#, "")
                frmMain.SetProgressbar(0.0#)
                ' Each pass of this loop is one trial of the current item. Loop While Not
                ' .NextItem moves on, and the run ends when NextItem returns True. Continue Do
                ' also goes through that test, so an item that failed is left behind.
                Do

                    'loop waiting until item is ready for recording
                    If .ItemStatus(.ItemIndex) = clsItemList.Status.Fresh Then

                        Select Case INISettings.glExpType
                            Case 2
                                .Item(.ItemIndex, "Delta ITD") = .Item(.ItemIndex, "Start Value Delta ITD")
                                .Item(.ItemIndex, "ReversalVec") = ""
                                .Item(.ItemIndex, "Thr") = ""
                                .Item(.ItemIndex, "Std") = ""
                                .Item(.ItemIndex, "Order") = ""

                            Case 3
                                .Item(.ItemIndex, "Delta F0") = .Item(.ItemIndex, "Start Value Delta F0")
                                .Item(.ItemIndex, "ReversalVec") = ""
                                .Item(.ItemIndex, "Thr") = ""
                                .Item(.ItemIndex, "Std") = ""
                                .Item(.ItemIndex, "Order") = ""

                        End Select

                        .Item(.ItemIndex, "Responses") = ""
                        .Item(.ItemIndex, "Correct") = ""
                        .Item(.ItemIndex, "Word 1") = ""
                        .Item(.ItemIndex, "Sentence 1") = ""
                        .Item(.ItemIndex, "Sentence 2") = ""
                        .Item(.ItemIndex, "Start Sample 1") = ""
                        .Item(.ItemIndex, "Start Sample 2") = ""

                    Else
                        ' An item already in progress gets its next delta from its last Delta
                        ' entry and its last Correct entry.
                        Select Case INISettings.glExpType
                            Case 2

                                '*******************************************************************************************************
                                ' Delta ITD is either set to Start Value or calculated from previous ITD
                                '*******************************************************************************************************
                                If Len(.Item(.ItemIndex, "Delta ITD")) = 0 Or Len(.Item(.ItemIndex, "RESPONSES")) = 0 Then
                                    '*****************************************************************************************************
                                    'in first case: write start values for the adaptive parameter type into the item list
                                    'in second case: participant's answer was not considered to be a response (e.g. no distinction between - and +)
                                    ' --> start value is presented again
                                    '*****************************************************************************************************
                                    .Item(.ItemIndex, "Delta ITD") = .Item(.ItemIndex, "Start Value Delta ITD")
                                Else
                                    '------------------------------------------------------------------------------------------------------------------------------------------------
                                    'Neuen Wert aus der letzten Antwort berechnen:
                                    '    dCP = Konvergenzpunkt
                                    '    dStepUp = Schrittfaktor
                                    '------------------------------------------------------------------------------------------------------------------------------------------------

                                    'Shift von der letzten Antwort erfahren der im ItemListe steht
                                    ls = Split(.Item(.ItemIndex, "Delta ITD"), " ")
                                    ' Delta ITD is a space-separated history, and its last entry
                                    ' is the value just played; for example, "500 1000 793.7005"
                                    ' gives 793.7005.
                                    dLastDelta = Val(ls(UBound(ls)))

                                    'Letzte Antwort ausgeben
                                    ls = Split(.Item(.ItemIndex, "CORRECT"), " ")
                                    ' The last Correct entry is 1 or 0 from the previous trial.
                                    ' Any other number falls to Case Else, which keeps the delta.
                                    lResp = CInt(Val(ls(UBound(ls))))

                                    ' Val reads the constants as numbers; text that does not start
                                    ' with digits gives 0.
                                    dCP = Val(gconstExp(6).varValue)
                                    dStepUp = Val(gconstExp(7).varValue)

                                    ' Weighted up-down step: a wrong answer multiplies by StepUp,
                                    ' and a correct one divides by StepUp^((1−CP)/CP), because ^
                                    ' binds before /. With CP 0.75 and StepUp 2, 500 becomes 1000
                                    ' after a wrong answer and 500 / 2^(1/3) = 396.8503 after a
                                    ' correct one. At that CP three correct answers undo one wrong
                                    ' one, so the track stays level when 75 % of answers are
                                    ' correct.
                                    Select Case lResp
                                            'if no, it gets harder
                                        Case 0
                                            dNewDelta = System.Math.Round(dLastDelta * dStepUp, 4)

                                            'if yes, it gets easier
                                        Case 1
                                            dNewDelta = System.Math.Round(dLastDelta / dStepUp ^ (1 / (dCP / (1 - dCP))), 4)

                                        Case Else
                                            dNewDelta = System.Math.Round(dLastDelta, 4)
                                    End Select

                                    ' The new value is appended to the history, so the next trial
                                    ' reads it as the last entry, and the status bar shows it.
                                    .AppendToItem(.ItemIndex, "Delta ITD", , , TStr(dNewDelta))
                                    frmMain.SetStatus("Delta ITD: " & TStr(dNewDelta))
                                End If

                            ' Type 3 runs the same rule on the Delta F0 history.
                            Case 3
                                '*******************************************************************************************************
                                ' Delta F0 is either set to Start Value or calculated from previous F0
                                '*******************************************************************************************************
                                If Len(.Item(.ItemIndex, "Delta F0")) = 0 Or Len(.Item(.ItemIndex, "RESPONSES")) = 0 Then
                                    '*****************************************************************************************************
                                    'in first case: write start values for the adaptive parameter type into the item list
                                    'in second case: participant's answer was not considered to be a response (e.g. no distinction between - and +)
                                    ' --> start value is presented again
                                    '*****************************************************************************************************
                                    .Item(.ItemIndex, "Delta F0") = .Item(.ItemIndex, "Start Value Delta F0")
                                Else
                                    '------------------------------------------------------------------------------------------------------------------------------------------------
                                    'Neuen Wert aus der letzten Antwort berechnen:
                                    '    dCP = Konvergenzpunkt
                                    '    dStepUp = Schrittfaktor
                                    '------------------------------------------------------------------------------------------------------------------------------------------------

                                    'Shift von der letzten Antwort erfahren der im ItemListe steht
                                    ls = Split(.Item(.ItemIndex, "Delta F0"), " ")
                                    ' As for ITD, the last entry of the Delta F0 history is the
                                    ' value just played.
                                    dLastDelta = Val(ls(UBound(ls)))

                                    'Letzte Antwort ausgeben
                                    ls = Split(.Item(.ItemIndex, "CORRECT"), " ")
                                    lResp = CInt(Val(ls(UBound(ls))))

                                    dCP = Val(gconstExp(6).varValue)
                                    dStepUp = Val(gconstExp(7).varValue)

                                    Select Case lResp
                                            'if no, it gets harder
                                        Case 0
                                            ' The F0 track uses the same rule and writes
                                            ' dNewDelta, which the reversal step below reads
                                            ' for both adaptive types.
                                            dNewDelta = System.Math.Round(dLastDelta * dStepUp, 4)

                                            'if yes, it gets easier
                                        Case 1
                                            dNewDelta = System.Math.Round(dLastDelta / dStepUp ^ (1 / (dCP / (1 - dCP))), 4)

                                        Case Else
                                            dNewDelta = System.Math.Round(dLastDelta, 4)

                                    End Select

                                    ' The appended F0 value becomes the last entry read on the
                                    ' next trial.
                                    .AppendToItem(.ItemIndex, "Delta F0", , , TStr(dNewDelta))
                                    frmMain.SetStatus("Delta F0: " & TStr(dNewDelta))

                                End If

                        End Select
                    End If
                    ' A zero-length WaitHP precedes each timed wait in this module.
                    WaitHP(lTimer, 0)

                    'Initialize loop variables and clean screen
                    szL1 = Nothing
                    szR1 = Nothing
                    szL2 = Nothing
                    szR2 = Nothing

                    If Len(szRet) Then GoTo STOP_EXPERIMENT
                    'The selection file will randomly decide whether ITD Negative or Positive becomes Order 1. Key: + = RIGHT, - = LEFT  (Just follow the internal Guideline)
                    Select Case INISettings.glExpType
                        ' Adaptive items draw a new order on every trial and append it, so Order
                        ' holds one entry per trial, aligned with Responses and Correct.
                        ' Constant-stimulus items reuse the single order written when the list was
                        ' built.
                        Case 2, 3
                            Dim lTicks As Integer
                            Dim lRNG As System.Random

                            ' Private Generator als Klasse System.Random initialisieren
                            lTicks = System.Environment.TickCount
                            lRNG = New System.Random(lTicks)

                            '------------------------------------------------------------------------------------------------------------------------------------------------
                            ' Funktion Next liefert eine gleichverteilte Zahl. Dies wird als Grenzwert benutzt.
                            '------------------------------------------------------------------------------------------------------------------------------------------------
                            lOrder = If(lRNG.Next(0, 2) = 0, -1, 1)
                            .AppendToItem(.ItemIndex, "Order", , , TStr(lOrder))
                        Case Else
                            ' Val of the Order cell, which holds the −1 or 1 written by 2·lOrderIdx
                            ' − 1 when the list was built.
                            lOrder = Val(.Item(.ItemIndex, "Order"))
                    End Select

                    'Create Stimulus Files
                    szRet = CreateStimulus(.ItemIndex, szL1, szR1, szL2, szR2, sAmp, szRet)
                    ' CreateStimulus may set gblnCancel, and a cancel during creation ends the run
                    ' quietly before any error is looked at.
                    If gblnCancel Then GoTo TMR_EXPERIMENT

                    ' A creation error does not stop the run. The message, flattened to one line,
                    ' goes into Description and the status bar, the item is marked FinishedError,
                    ' and Continue Do moves on to the next item after the "Weiter..." screen.
                    If Len(szRet) Then
                        ' CR-LF is replaced before a bare LF, so each line break becomes exactly
                        ' one " - "; the reverse order would leave a CR in front of each " - ".
                        szRet = szRet.Replace(vbCrLf, " - ").Replace(vbLf, " - ")
                        .AppendToItem(.ItemIndex, "Description", , , szRet)
                        frmMain.SetStatus("Item " & TStr(.ItemIndex + 1) & ": " & szRet)
                        'Item Status -> Finished with Error
                        .ItemStatus(.ItemIndex, szRet) = clsItemList.Status.FinishedError
                        ' Clearing szRet keeps the later Len(szRet) checks from ending the whole run
                        ' because of this item.
                        szRet = Nothing
                        frmExp.ShowNextScreen("Weiter...")
                        Continue Do
                    End If


                    'show start Screen
                    If blnFirstTime Then
                        frmExp.ShowStartScreen()
                        blnFirstTime = False
                    End If

                    'wait for response ... until respone or ENTER is hit ... then exit
                    Do
                        ' Each trial waits with responses disabled for Start, Next or Cancel. The
                        ' Cancel key ends the run the same way gblnCancel does.
                        frmExp.EnableResponse(False)
                        ' lKey is reset to Iblank so the inner loop waits for a new press instead
                        ' of reusing the last one.
                        lKey = frmExp.MButton.Iblank

                        Do
                            Application.DoEvents()
                            frmExp.GetResponse(lKey)
                        Loop While lKey <> frmExp.MButton.Istart And lKey <> frmExp.MButton.Icancel And lKey <> frmExp.MButton.Inext And Not gblnCancel


                        frmExp.DisableResponse()
                        ' The item becomes Processing once a key is accepted, before playback, so
                        ' a later cancel leaves it in that state.
                        .ItemStatus(.ItemIndex) = clsItemList.Status.Processing

                        If gblnCancel Then GoTo TMR_EXPERIMENT

                        If lKey = frmExp.MButton.Icancel Then GoTo TMR_EXPERIMENT
                        ' After the first accepted start, later trials skip the mode check. Until
                        ' then, HUI.IsModeEnabled returning 1 plays an error sound, shows the
                        ' request to switch the gamepad mode off, and waits for Start again.
                        If blnStartAccepted Then Exit Do
                        lModeEnabled = HUI.IsModeEnabled("")

                        If Not lModeEnabled = 1 Then Exit Do
                        PlayWaveOnError()
                        frmExp.ShowStartScreen("Gamepad MODE bitte deaktivieren!" & vbCrLf & "Danach bitte erneut auf Start drücken!")

                    Loop

                    blnStartAccepted = True

                    'ITEM Loop
                    frmExp.ShowStimScreen(frmExp.MButton.Istart)

                    Application.DoEvents()

                    ' lTO comes from the duration of the pair-1 left file for the acoustic and
                    ' vocoder modes, and from twice the TimeOut constant for the electrical modes;
                    ' other modes keep the earlier value.
                    Select Case INISettings.gStimOutput
                        Case STIM.GENMODE.genAcoustical, STIM.GENMODE.genVocoder, STIM.GENMODE.genAcousticalUnity, STIM.GENMODE.genAcousticalBeRTA


                            lTO = Output.GetStimulusDuration(STIM.WorkDir & "\" & szL1)


                        Case STIM.GENMODE.genElectricalRIB, STIM.GENMODE.genElectricalNIC, STIM.GENMODE.genElectricalRIB2

                            lTO = 2 * CInt(Val(gconstExp(13).varValue))

                    End Select

                    ' A duration of −1 ends the run through STOP_EXPERIMENT before anything is
                    ' played.
                    If lTO = -1 Then GoTo STOP_EXPERIMENT

                    WaitHP(lTimer, 0)

                    '------------------------------------------------------------------------------------------------------------------------------------------------
                    'wait ... necessary if parameters are reloaded in first item
                    '------------------------------------------------------------------------------------------------------------------------------------------------
                    If WaitHP(lTimer, glPreStimBreak) Then GoTo TMR_EXPERIMENT

                    ' Caption "1" marks the first interval; " " is shown after it and "2" before
                    ' the second.
                    ls = {"1"}
                    frmExp.SetVisuCaption(ls)
                    frmExp.ShowStimScreen(0)

                    Application.DoEvents()

                    '------------------------------------------------------------------------------------------------------------------------------------------------
                    'Check Errors
                    '------------------------------------------------------------------------------------------------------------------------------------------------
                    If Len(szRet) Then GoTo STOP_EXPERIMENT

                    'wait ... first display on screen
                    WaitHP(lTimer, 0)
                    If gblnCancel Then
                        frmMain.SetStatus("Stimulation canceled")
                        GoTo TMR_EXPERIMENT
                    End If

                    Application.DoEvents()

                    '------------------------------------------------------------------------------------------------------------------------------------------------
                    'First Stimulation
                    '------------------------------------------------------------------------------------------------------------------------------------------------
                    Select Case INISettings.gStimOutput

                        ' For the acoustic and vocoder modes, every player channel first gets the
                        ' "silence" stream command, and then the pair chosen by lOrder is loaded.
                        Case STIM.GENMODE.genAcoustical, STIM.GENMODE.genVocoder, STIM.GENMODE.genAcousticalUnity, STIM.GENMODE.genAcousticalBeRTA

                            For lCount = 0 To (INIOptions.glPlayerChannels - 1)
                                Output.Send("/DAC/SetStream/" & TStr(lCount), "set", "silence")
                            Next


                            'load soundfile
                            If lOrder = 1 Then
                                ' Order +1 plays pair 1 (szL1, szR1) in the first interval and
                                ' pair 2 (szL2, szR2) in the second, and −1 swaps them. Any other
                                ' value, e.g. 0 from an empty Order cell, stops the run with
                                ' "invalid order".
                                szRet = Output.LoadStimulationFile(szL1, szR1)

                                frmMain.SetStatus("Loading stimuli: " & szL1 & "  //  " & szR1)

                            ElseIf lOrder = -1 Then
                                szRet = Output.LoadStimulationFile(szL2, szR2)

                                frmMain.SetStatus("Loading stimuli: " & szL2 & "  //  " & szR2)

                            Else
                                szRet = "invalid order"
                                GoTo STOP_EXPERIMENT
                            End If

                            If Len(szRet) Then GoTo STOP_EXPERIMENT

                            If gblnCancel Then
                                frmMain.SetStatus("Stimulation canceled")
                                GoTo TMR_EXPERIMENT
                            End If

                            '------------------------------------------------------------------------------------------------------------------------------------------------
                            'Checking header informaiton of loaded files
                            '------------------------------------------------------------------------------------------------------------------------------------------------

                            Try
                                ' The Catch turns an exception from reading element 0 of gFreqParL
                                ' or gFreqParR into the same message as the Nothing test, so both
                                ' end the run with one error text.
                                If IsNothing(gFreqParL(0).sSPLOffset) Or IsNothing(gFreqParR(0).sSPLOffset) Then
                                    szRet = "Please define SPL Offsets in Settings -> Signal tab."
                                    GoTo STOP_EXPERIMENT
                                End If
                            Catch

                                szRet = "Please define SPL Offsets in Settings -> Signal tab."
                                GoTo STOP_EXPERIMENT

                            End Try

                            ' Volume is 100 plus the stimulus level minus the ear's SPL offset;
                            ' for example, a level of −10 and an offset of 15 give 75. The
                            ' headphone options are 1-based while the DAC index is 0-based, hence
                            ' the − 1.
                            Output.Send("/DAC/SetVol/" & TStr(INIOptions.glPlayerHPLeft - 1), 100.0 + Val(gconstExp(1).varValue) - gFreqParL(0).sSPLOffset)

                            ' The right ear uses its own offset, so the two ears can get different
                            ' volumes at the same stimulus level.
                            Output.Send("/DAC/SetVol/" & TStr(INIOptions.glPlayerHPRight - 1), 100.0 + Val(gconstExp(1).varValue) - gFreqParR(0).sSPLOffset)

                            ' Adds a 100 wait before the first stimulation after a connect. The
                            ' flag is module-wide, is shared with PlayStimulus, and OnConnect
                            ' clears it.
                            If Not mbNotFirstItemAfterConnect Then
                                ' This block runs only on the first acoustic playback after a
                                ' connect. It sets the shared flag so later trials skip the extra
                                ' wait of 100.
                                WaitHP(lTimer, 0)
                                If WaitHP(lTimer, 100) Then GoTo TMR_EXPERIMENT
                                mbNotFirstItemAfterConnect = True
                            End If

                            'start stimulation
                            If WaitHP(lTimer, glPreStimVisu) Then GoTo TMR_EXPERIMENT
                            ' StartStimulation begins playback, and WaitForReady below allows
                            ' three times lTO; a duration of 1200 gives a limit of 3600.
                            szRet = Output.StartStimulation()
                            Application.DoEvents()

                            If Len(szRet) Then GoTo STOP_EXPERIMENT

                            frmMain.SetStatus("Stimulation in progress - Please wait...")

                            If gblnCancel Then
                                frmMain.SetStatus("Stimulation canceled")
                                GoTo TMR_EXPERIMENT
                            End If

                            'wait until stimulation ready
                            szRet = Output.WaitForReady(lTO * 3)

                            If gblnCancel Then
                                frmMain.SetStatus("Stimulation canceled")
                                GoTo TMR_EXPERIMENT
                            End If

                            'check errors
                            If Len(szRet) Then GoTo STOP_EXPERIMENT

                            'wait ... first display on screen
                            WaitHP(lTimer, 0)
                            ' After the post-stimulus wait, the caption is blanked and the
                            ' stimulus screen is redrawn with Iblank and then Istart.
                            If WaitHP(lTimer, glPostStimVisu) Then GoTo TMR_EXPERIMENT
                            ls = {" "}
                            frmExp.SetVisuCaption(ls)
                            frmExp.ShowStimScreen(frmExp.MButton.Iblank)
                            frmExp.ShowStimScreen(frmExp.MButton.Istart)


                            'wait ... first display on screen
                            WaitHP(lTimer, 0)
                            ' glInterStimBreak is the gap between the two intervals, measured
                            ' after the first interval's screen reset.
                            If WaitHP(lTimer, glInterStimBreak) Then GoTo TMR_EXPERIMENT
                            ls = {"2"}
                            frmExp.SetVisuCaption(ls)
                            frmExp.ShowStimScreen(0)

                            'check errors
                            If Len(szRet) Then GoTo STOP_EXPERIMENT

                            'wait ... first display on screen
                            WaitHP(lTimer, 0)
                            If gblnCancel Then
                                frmMain.SetStatus("Stimulation canceled")
                                GoTo TMR_EXPERIMENT
                            End If

                            '------------------------------------------------------------------------------------------------------------------------------------------------
                            'Second Stimulation
                            '------------------------------------------------------------------------------------------------------------------------------------------------
                            If lOrder = -1 Then
                                ' The second interval loads the other pair: −1 now plays pair 1
                                ' and +1 plays pair 2.
                                szRet = Output.LoadStimulationFile(szL1, szR1)
                                frmMain.SetStatus("Loading stimuli: " & szL1 & "  //  " & szR1)
                            ElseIf lOrder = 1 Then
                                szRet = Output.LoadStimulationFile(szL2, szR2)
                                frmMain.SetStatus("Loading stimuli: " & szL2 & "  //  " & szR2)
                            Else
                                szRet = "invalid order"
                                GoTo STOP_EXPERIMENT
                            End If


                            If Len(szRet) Then GoTo STOP_EXPERIMENT
                            If gblnCancel Then
                                frmMain.SetStatus("Stimulation canceled")
                                GoTo TMR_EXPERIMENT
                            End If

                            'start stimulation
                            If WaitHP(lTimer, glPreStimVisu) Then GoTo TMR_EXPERIMENT
                            szRet = Output.StartStimulation()
                            Application.DoEvents()

                            If Len(szRet) Then GoTo STOP_EXPERIMENT

                            frmMain.SetStatus("Stimulation in progress - Please wait...")
                            If gblnCancel Then
                                frmMain.SetStatus("Stimulation canceled")
                                GoTo TMR_EXPERIMENT
                            End If


                            'wait until stimulation ready
                            szRet = Output.WaitForReady(lTO * 3)
                            ' All DAC volumes are set to 0 after the second interval, before the
                            ' error check, so output is muted even when WaitForReady reports an
                            ' error. The next acoustic trial sets both volumes again before its
                            ' first interval.
                            Output.Send("/DAC/SetVol/*", 0)
                            If gblnCancel Then
                                frmMain.SetStatus("Stimulation canceled")
                                GoTo TMR_EXPERIMENT
                            End If

                            'check errors
                            If Len(szRet) Then GoTo STOP_EXPERIMENT

                            'wait ... second display on screen
                            WaitHP(lTimer, 0)
                            If WaitHP(lTimer, glPostStimVisu) Then GoTo TMR_EXPERIMENT
                            ls = {" "}
                            frmExp.SetVisuCaption(ls)
                            frmExp.ShowStimScreen(frmExp.MButton.Iblank)
                            frmExp.ShowStimScreen(frmExp.MButton.Istart)
                            '------------------------------------------------------------------------------------------------------------------------------------------------
                        Case STIM.GENMODE.genElectricalRIB, STIM.GENMODE.genElectricalNIC, STIM.GENMODE.genElectricalRIB2

                            ' Electrical output runs the same two-interval sequence without
                            ' silence streams, the SPL offset check, volume commands or the wait
                            ' after a connect.
                            If lOrder = 1 Then
                                szRet = Output.LoadStimulationFile(szL1, szR1)

                                frmMain.SetStatus("Loading stimuli: " & szL1 & "  //  " & szR1)

                            ElseIf lOrder = -1 Then
                                szRet = Output.LoadStimulationFile(szL2, szR2)
                                frmMain.SetStatus("Loading stimuli: " & szL2 & "  //  " & szR2)

                            Else
                                szRet = "invalid order"
                                GoTo STOP_EXPERIMENT
                            End If

                            If Len(szRet) Then GoTo STOP_EXPERIMENT

                            If gblnCancel Then
                                frmMain.SetStatus("Stimulation canceled")
                                GoTo TMR_EXPERIMENT
                            End If

                            'start stimulation
                            If WaitHP(lTimer, glPreStimVisu) Then GoTo TMR_EXPERIMENT
                            szRet = Output.StartStimulation()
                            Application.DoEvents()

                            If Len(szRet) Then GoTo STOP_EXPERIMENT

                            frmMain.SetStatus("Stimulation in progress - Please wait...")
                            If gblnCancel Then
                                frmMain.SetStatus("Stimulation canceled")
                                GoTo TMR_EXPERIMENT
                            End If


                            'wait until stimulation ready
                            szRet = Output.WaitForReady(lTO * 3)

                            If gblnCancel Then
                                frmMain.SetStatus("Stimulation canceled")
                                GoTo TMR_EXPERIMENT
                            End If

                            'check errors
                            If Len(szRet) Then GoTo STOP_EXPERIMENT

                            'wait ... first display on screen
                            WaitHP(lTimer, 0)
                            If WaitHP(lTimer, glPostStimVisu) Then GoTo TMR_EXPERIMENT
                            ls = {" "}
                            frmExp.SetVisuCaption(ls)
                            frmExp.ShowStimScreen(frmExp.MButton.Iblank)
                            frmExp.ShowStimScreen(frmExp.MButton.Istart)

                            'wait ... first display on screen
                            WaitHP(lTimer, 0)
                            ' The same inter-interval gap applies to electrical output.
                            If WaitHP(lTimer, glInterStimBreak) Then GoTo TMR_EXPERIMENT
                            ls = {"2"}
                            frmExp.SetVisuCaption(ls)
                            frmExp.ShowStimScreen(0)

                            'check errors
                            If Len(szRet) Then GoTo STOP_EXPERIMENT

                            'wait ... first display on screen
                            WaitHP(lTimer, 0)
                            If gblnCancel Then
                                frmMain.SetStatus("Stimulation canceled")
                                GoTo TMR_EXPERIMENT
                            End If

                            '------------------------------------------------------------------------------------------------------------------------------------------------
                            'Second Stimulation
                            '------------------------------------------------------------------------------------------------------------------------------------------------
                            If lOrder = -1 Then
                                ' As in the acoustic branch, the second interval loads the pair
                                ' the first one did not play.
                                szRet = Output.LoadStimulationFile(szL1, szR1)
                                frmMain.SetStatus("Loading stimuli: " & szL1 & "  //  " & szR1)
                            ElseIf lOrder = 1 Then
                                szRet = Output.LoadStimulationFile(szL2, szR2)
                                frmMain.SetStatus("Loading stimuli: " & szL2 & "  //  " & szR2)
                            Else
                                szRet = "invalid order"
                                GoTo STOP_EXPERIMENT
                            End If

                            If Len(szRet) Then GoTo STOP_EXPERIMENT

                            If gblnCancel Then
                                frmMain.SetStatus("Stimulation canceled")
                                GoTo TMR_EXPERIMENT
                            End If

                            'start stimulation
                            If WaitHP(lTimer, glPreStimVisu) Then GoTo TMR_EXPERIMENT
                            szRet = Output.StartStimulation()
                            Application.DoEvents()

                            If Len(szRet) Then GoTo STOP_EXPERIMENT

                            frmMain.SetStatus("Stimulation in progress - Please wait...")

                            If gblnCancel Then
                                frmMain.SetStatus("Stimulation canceled")
                                GoTo TMR_EXPERIMENT
                            End If

                            ' Here the limit is again three times lTO, which for electrical output
                            ' is six times the TimeOut constant.
                            szRet = Output.WaitForReady(lTO * 3)

                            If gblnCancel Then
                                frmMain.SetStatus("Stimulation canceled")
                                GoTo TMR_EXPERIMENT
                            End If

                            'check errors
                            If Len(szRet) Then GoTo STOP_EXPERIMENT

                            'wait ... second display on screen
                            WaitHP(lTimer, 0)
                            If WaitHP(lTimer, glPostStimVisu) Then GoTo TMR_EXPERIMENT
                            ls = {" "}
                            frmExp.SetVisuCaption(ls)
                            frmExp.ShowStimScreen(frmExp.MButton.Iblank)
                            frmExp.ShowStimScreen(frmExp.MButton.Istart)
                            '------------------------------------------------------------------------------------------------------------------------------------------------
                    End Select

                    ' Both branches leave szRet empty on success, so a non-empty value here comes
                    ' from an error that bypassed their own checks.
                    If Len(szRet) Then GoTo STOP_EXPERIMENT

                    frmMain.SetStatus("Finished playing.")

                    Application.DoEvents()

                    If gblnCancel Then
                        frmMain.SetStatus("Stimulation canceled")
                        GoTo TMR_EXPERIMENT
                    End If

                    If Len(szRet) Then GoTo STOP_EXPERIMENT

                    ' A further post-stimulus wait separates the last screen change from enabling
                    ' the answer buttons.
                    If WaitHP(lTimer, glPostStimVisu) Then GoTo TMR_EXPERIMENT

                    ' Output status indicators 0 and 1 are reset before the answer phase.
                    frmMain.SetOutputStatus(0, 0)
                    frmMain.SetOutputStatus(1, 0)

                    ' lKey is reset so the answer loop cannot accept the Start key from the
                    ' earlier wait.
                    lKey = frmExp.MButton.Iblank

                    If gblnCancel Then GoTo TMR_EXPERIMENT

                    'wait for response
                    'wait until respone or ENTER is hit ... then exit
                    frmExp.EnableResponse(True)

                    ' Accepts 0 or 1 as the two choices and Cancel; any other key value
                    ' keeps waiting.
                    Do
                        Application.DoEvents()

                        'Wait for response
                        frmExp.GetResponse(lKey)
                        If lKey <> frmExp.MButton.Iblank Then
                            Application.DoEvents()
                        End If

                    Loop Until lKey = 0 Or lKey = 1 Or lKey = frmExp.MButton.Icancel Or gblnCancel
                    '(Or gblncancel) bedeutet: oder Abbruch

                    Application.DoEvents()
                    frmExp.DisableResponse()
                    Application.DoEvents()

                    ' Cancel leaves without recording a response for this trial.
                    If lKey = frmExp.MButton.Icancel Then GoTo TMR_EXPERIMENT
                    ' Button 0 maps to −1 and button 1 to +1, the same code as Order. For example,
                    ' with order −1 (pair 2 first), pressing button 0 scores 1.
                    lOrderLeftIsCorrect = If(lKey = 0, -1, 1)
                    .AppendToItem(.ItemIndex, "RESPONSES", , , TStr(lOrderLeftIsCorrect))

                    ' Each trial appends exactly one entry to Responses and one to Correct, and
                    ' the feedback screen shows the result in green or red.
                    If lOrderLeftIsCorrect = lOrder Then
                        .AppendToItem(.ItemIndex, "CORRECT", , , "1")
                        frmExp.ShowNextScreen("richtig", System.Drawing.Color.DarkGreen)
                    Else
                        .AppendToItem(.ItemIndex, "CORRECT", , , "0")
                        frmExp.ShowNextScreen("nicht richtig", System.Drawing.Color.DarkRed)
                    End If

                    Application.DoEvents()

                    '------------------------------------------------------------------------------------------------------------------------------------------------
                    'Identify reversals
                    '------------------------------------------------------------------------------------------------------------------------------------------------
                    Select Case INISettings.glExpType
                        Case 2, 3

                            ' Only the last two Correct entries are compared, so a reversal is any
                            ' change between consecutive trials.
                            ls = Split(.Item(.ItemIndex, "CORRECT"), " ")

                            If UBound(ls) >= 1 Then
                                If ls(UBound(ls)) <> ls(UBound(ls) - 1) Then
                                    ' A reversal is logged when the last two CORRECT entries
                                    ' differ, e.g. "1 1 0". The logged value is dNewDelta, the
                                    ' value computed at the top of this trial. On an item's first
                                    ' trial CORRECT has one entry, so nothing is logged.
                                    .AppendToItem(.ItemIndex, "REVERSALVEC", , , TStr(dNewDelta))
                                End If
                            End If
                    End Select

                    Application.DoEvents()

                    '------------------------------------------------------------------------------------------------------------------------------------------------
                    'Check for User Break
                    '------------------------------------------------------------------------------------------------------------------------------------------------
                    If gblnCancel Then GoTo TMR_EXPERIMENT
                    Application.DoEvents()

                    '------------------------------------------------------------------------------------------------------------------------------------------------
                    'Check for end of item
                    '------------------------------------------------------------------------------------------------------------------------------------------------
                    Select Case INISettings.glExpType
                        ' A constant-stimulus item ends with FinishedOK after its single trial.
                        Case 0, 1

                            .ItemStatus(.ItemIndex) = clsItemList.Status.FinishedOK

                        Case 2, 3
                            '------------------------------------------------------------------------------------------------------------------------------------------------
                            'Check for end of adaptive procedure
                            '------------------------------------------------------------------------------------------------------------------------------------------------
                            ls = Split(.Item(.ItemIndex, "ReversalVec"), " ")
                            ' An adaptive item ends with FinishedOK, and gets Thr and Std, once
                            ' ReversalVec holds at least glNta entries (UBound ≥ glNta − 1).
                            ' Otherwise it fails once Correct holds as many entries as the Trials
                            ' constant, for example 80. If neither holds, it stays Processing and
                            ' the loop calls NextItem.
                            If UBound(ls) >= glNta - 1 Then
                                .ItemStatus(.ItemIndex) = clsItemList.Status.FinishedOK
                                Result.CalcThrStdForItem(.ItemIndex)
                            ElseIf UBound(Split(.Item(.ItemIndex, "Correct"), " ")) >= Val(gconstExp(5).varValue) - 1 Then
                                .ItemStatus(.ItemIndex) = clsItemList.Status.FinishedError
                                ' The limit is written into Description so the failure reason
                                ' stays with the item.
                                .AppendToItem(.ItemIndex, "Description", , , "Maximum number of trials reached (" & TStr(Val(gconstExp(5).varValue)) & ").")
                            End If
                    End Select
                    If gblnCancel Then
                        GoTo TMR_EXPERIMENT
                    End If

                    If Len(szRet) Then GoTo STOP_EXPERIMENT
                Loop While Not .NextItem

                .SetOptimalColWidth()
                frmMain.SetStatus("Experiment finished.")
            End If
        End With
' A cancel and the Cancel key return "", the same as normal completion.
TMR_EXPERIMENT:
        OnStartExperiment = ""
        Exit Function

' Errors return the last szRet with an "Experiment Error: " prefix.
STOP_EXPERIMENT:
        OnStartExperiment = "Experiment Error: " & szRet
    End Function

    ''' <summary>
    ''' Turns characters 2 to 5 of szTarget into four words, one per button row 0 to 3. Each
    ''' character's digit picks a button in that row, and the button's Text is added, joined with
    ''' spaces. Each row has its own digit-to-button order, so the same digit names different
    ''' columns in different rows; for example, "x0000" yields the texts of 8a0, 8b1, 8b2 and 8c3.
    ''' </summary>
    Function GetTargetWords(ByVal szTarget As String) As String
        With frmExp
            Dim szResp As String

            ' The first row assigns szResp. The next three rows add " " plus a text, and a row
            ' with no matching case adds nothing.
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
                Case Else
                    szResp = ""
            End Select

            ' The second character selects from the row-1 buttons, whose order differs from row 0.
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

            ' The return is made inside the With block; the result is the joined texts, not the
            ' digits.
            Return szResp
        End With
    End Function

    ''' <summary>
    ''' Encodes the marked buttons of the four-row grid as a string. For each row it writes "x" if
    ''' that row's a-button is disabled, then the Tag of every button in the row whose background is
    ''' LightGreen, in a-to-j order. Example: row 0 with 8c0 and 8f0 green, followed by a disabled
    ''' row 1, adds Tag(8c0) &amp; Tag(8f0) &amp; "x".
    ''' </summary>
    Function GetResponses() As String

        Dim szString As String = ""
        With frmExp

            'First Line
            If ._cmdResponse_8a0.Enabled = False Then
                ' The a-button's Enabled state stands for the whole row, matching
                ' Exp8EnableAllButtons, which sets all ten buttons of a row together.
                szString &= "x"
            End If

            ' A button counts as marked only when its BackColor is exactly LightGreen.
            If ._cmdResponse_8a0.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8a0.Tag.ToString
            End If

            If ._cmdResponse_8b0.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8b0.Tag.ToString
            End If

            If ._cmdResponse_8c0.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8c0.Tag.ToString
            End If

            If ._cmdResponse_8d0.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8d0.Tag.ToString
            End If

            If ._cmdResponse_8e0.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8e0.Tag.ToString
            End If

            If ._cmdResponse_8f0.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8f0.Tag.ToString
            End If

            If ._cmdResponse_8g0.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8g0.Tag.ToString
            End If

            If ._cmdResponse_8h0.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8h0.Tag.ToString
            End If

            If ._cmdResponse_8i0.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8i0.Tag.ToString
            End If

            If ._cmdResponse_8j0.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8j0.Tag.ToString
            End If

            'Second Line
            If ._cmdResponse_8a1.Enabled = False Then
                szString &= "x"
            End If

            If ._cmdResponse_8a1.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8a1.Tag.ToString
            End If

            If ._cmdResponse_8b1.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8b1.Tag.ToString
            End If

            If ._cmdResponse_8c1.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8c1.Tag.ToString
            End If

            If ._cmdResponse_8d1.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8d1.Tag.ToString
            End If

            If ._cmdResponse_8e1.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8e1.Tag.ToString
            End If

            If ._cmdResponse_8f1.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8f1.Tag.ToString
            End If

            If ._cmdResponse_8g1.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8g1.Tag.ToString
            End If

            If ._cmdResponse_8h1.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8h1.Tag.ToString
            End If

            If ._cmdResponse_8i1.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8i1.Tag.ToString
            End If

            If ._cmdResponse_8j1.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8j1.Tag.ToString
            End If

            'Third Line
            If ._cmdResponse_8a2.Enabled = False Then
                szString &= "x"
            End If

            If ._cmdResponse_8a2.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8a2.Tag.ToString
            End If

            If ._cmdResponse_8b2.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8b2.Tag.ToString
            End If

            If ._cmdResponse_8c2.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8c2.Tag.ToString
            End If

            If ._cmdResponse_8d2.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8d2.Tag.ToString
            End If

            If ._cmdResponse_8e2.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8e2.Tag.ToString
            End If

            If ._cmdResponse_8f2.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8f2.Tag.ToString
            End If

            If ._cmdResponse_8g2.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8g2.Tag.ToString
            End If

            If ._cmdResponse_8h2.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8h2.Tag.ToString
            End If

            If ._cmdResponse_8i2.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8i2.Tag.ToString
            End If

            If ._cmdResponse_8j2.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8j2.Tag.ToString
            End If

            'Fourth Line
            If ._cmdResponse_8a3.Enabled = False Then
                szString &= "x"
            End If

            If ._cmdResponse_8a3.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8a3.Tag.ToString
            End If

            If ._cmdResponse_8b3.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8b3.Tag.ToString
            End If

            If ._cmdResponse_8c3.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8c3.Tag.ToString
            End If

            If ._cmdResponse_8d3.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8d3.Tag.ToString
            End If

            If ._cmdResponse_8e3.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8e3.Tag.ToString
            End If

            If ._cmdResponse_8f3.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8f3.Tag.ToString
            End If

            If ._cmdResponse_8g3.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8g3.Tag.ToString
            End If

            If ._cmdResponse_8h3.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8h3.Tag.ToString
            End If

            If ._cmdResponse_8i3.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8i3.Tag.ToString
            End If

            If ._cmdResponse_8j3.BackColor = System.Drawing.Color.LightGreen Then
                szString &= ._cmdResponse_8j3.Tag.ToString
            End If
        End With

        ' Rows add nothing when they are enabled and unmarked, so an empty result means nothing
        ' was marked and no row was disabled.
        Return szString

    End Function

    '==================================================================================================================
    '*
    '*
    '*
    '==================================================================================================================

    Sub Exp8EnableAllButtons(ByVal bStatus0 As Boolean, ByVal bStatus1 As Boolean, ByVal bStatus2 As Boolean, ByVal bStatus3 As Boolean)
        ' bStatus0 to bStatus3 enable or disable rows 0 to 3, the row being the digit at the end
        ' of each button name.
        With frmExp
            'First Line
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

            'First Line
            ._cmdResponse_8a0.BackColor = System.Drawing.SystemColors.Control
            ' Every button's background is reset to the control colour, which clears all the marks
            ' GetResponses reads.
            ._cmdResponse_8a1.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8a2.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8a3.BackColor = System.Drawing.SystemColors.Control

            ._cmdResponse_8b0.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8b1.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8b2.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8b3.BackColor = System.Drawing.SystemColors.Control

            ._cmdResponse_8c0.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8c1.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8c2.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8c3.BackColor = System.Drawing.SystemColors.Control

            ._cmdResponse_8d0.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8d1.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8d2.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8d3.BackColor = System.Drawing.SystemColors.Control

            ._cmdResponse_8e0.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8e1.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8e2.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8e3.BackColor = System.Drawing.SystemColors.Control

            ._cmdResponse_8f0.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8f1.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8f2.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8f3.BackColor = System.Drawing.SystemColors.Control

            ._cmdResponse_8g0.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8g1.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8g2.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8g3.BackColor = System.Drawing.SystemColors.Control

            ._cmdResponse_8h0.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8h1.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8h2.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8h3.BackColor = System.Drawing.SystemColors.Control

            ._cmdResponse_8i0.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8i1.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8i2.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8i3.BackColor = System.Drawing.SystemColors.Control

            ._cmdResponse_8j0.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8j1.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8j2.BackColor = System.Drawing.SystemColors.Control
            ._cmdResponse_8j3.BackColor = System.Drawing.SystemColors.Control
        End With
    End Sub


    Sub OnSnapshot()

    End Sub

    ''' <summary>
    ''' Prepares the next stimulation after a connect. It marks both sides connected, sets the
    ''' restart and reload flags, and clears mbNotFirstItemAfterConnect so the next acoustic
    ''' playback adds its wait of 100.
    ''' </summary>
    Sub OnConnect()
        gblnConnectLeft = True
        gblnConnectRight = True
        bRestartSofa = True
        bReloadStim = True
        mbNotFirstItemAfterConnect = False

        Select Case gStimOutput
            Case STIM.GENMODE.genAcoustical, STIM.GENMODE.genAcousticalUnity, STIM.GENMODE.genAcousticalBeRTA

                ' bRestartCImode becomes False for the acoustic modes and True for the electrical
                ' modes and the vocoder; any other mode leaves it unchanged.
                bRestartCImode = False

            Case STIM.GENMODE.genElectricalRIB, STIM.GENMODE.genElectricalNIC, STIM.GENMODE.genElectricalRIB2, STIM.GENMODE.genVocoder

                bRestartCImode = True

        End Select

        ' The settings form refreshes its constants only if it is open.
        If gblnSettingsForm Then frmSettings.UpdateConstants()
    End Sub
    Sub OnDisconnect()

        If gblnSettingsForm Then frmSettings.UpdateConstants()

    End Sub

    ''' <summary>
    ''' Splits the device name off szCmd with OSC.SeparateCommand. For MIDI input, exactly three
    ''' arguments are required; otherwise a message box is shown and the sub returns. Arguments 1
    ''' and 2 are read as integers.
    ''' </summary>
    Sub OnOutputResponse(ByRef szCmd As String, ByRef varArgs() As Object)
        Dim lValue1 As Integer
        Dim lValue2 As Integer
        Dim szDevice As String = Nothing

        OSC.SeparateCommand(szCmd, szDevice)

        If szDevice = "MIDI" Then
            If varArgs.Length <> 3 Then MsgBox("MIDI In: 3 parameters expected.") : Exit Sub

            lValue1 = CInt(varArgs(1))
            lValue2 = CInt(varArgs(2))

        End If
    End Sub

    ''' <summary>
    ''' Creates the stimulus files for a range of rows without playing them: the selection when it
    ''' spans more than one row, otherwise the whole list. Fresh adaptive rows first get their Delta
    ''' set to the start value, as in OnStimulateSelected. The sub stops quietly on cancel and with
    ''' a message box on the first error.
    ''' </summary>
    Sub OnCreateAllStimuli()
        Dim sAmpRes As Double
        Dim szErr As String
        Dim lCount As Integer
        Dim szL1 As String = Nothing
        Dim szR1 As String = Nothing
        Dim szL2 As String = Nothing
        Dim szR2 As String = Nothing
        Dim lselitem1 As Integer
        Dim lselitem2 As Integer

        szErr = Nothing

        '----------------------------------------------------------------------------------------------------------------------
        'Create Stimulus Files
        '----------------------------------------------------------------------------------------------------------------------
        With ItemList

            ' First equal to last means one row or none is selected; both cases process rows 0 to
            ' ItemCount − 1.
            If .SelectedItemFirst = .SelectedItemLast Then
                lselitem1 = 0
                lselitem2 = .ItemCount - 1
            Else
                lselitem1 = .SelectedItemFirst
                lselitem2 = .SelectedItemLast
            End If

            For lCount = lselitem1 To lselitem2
                ' ItemIndex is set because the status check and the column writes use .ItemIndex,
                ' while CreateStimulus receives lCount.
                .ItemIndex = lCount
                Application.DoEvents()
                '----------------------------------------------------------------------------------------------------------------------
                'Write start values for fresh items
                '----------------------------------------------------------------------------------------------------------------------
                If .ItemStatus(.ItemIndex) = clsItemList.Status.Fresh Then

                    ' Only the adaptive types copy the start value; constant-stimulus rows already
                    ' hold their Delta.
                    Select Case INISettings.glExpType
                        Case 2
                            'Write start values for the adaptive parameter type into the item list
                            .Item(.ItemIndex, "DELTA ITD") = .Item(.ItemIndex, "START VALUE DELTA ITD")

                        Case 3
                            'Write start values for the adaptive parameter type into the item list
                            .Item(.ItemIndex, "DELTA F0") = .Item(.ItemIndex, "START VALUE DELTA F0")
                    End Select

                    If Len(szErr) Then GoTo STOP_CREATEALL
                End If
                ' CreateStimulus receives szErr and can set gblnCancel, so the cancel flag is
                ' checked before the error.
                szErr = CreateStimulus(lCount, szL1, szR1, szL2, szR2, sAmpRes, szErr)
                ' CreateStimulus can set gblnCancel, so the cancel flag is tested before its error
                ' text.
                If gblnCancel Then
                    frmMain.SetStatus("Creating stimuli canceled")
                    GoTo TMR_CREATEALL
                End If

                ' The progress bar below uses lCount before the next row and measures against
                ' ItemCount rather than the selected range; with 10 rows it shows 0 % after the
                ' first and 90 % after the last.
                If Len(szErr) Then GoTo BREAK_CREATEALL

                'Statusleiste

                frmMain.SetProgressbar((CSng(lCount) / .ItemCount) * 100.0F)
                Application.DoEvents()
            Next

            .SetOptimalColWidth()
            frmMain.SetStatus("All stimuli created")

        End With
' Both error labels show the same status text and message box, then leave through TMR_CREATEALL.
TMR_CREATEALL:
        Exit Sub

BREAK_CREATEALL:
        frmMain.SetStatus("Error when creating all stimuli")
        MsgBox("Error when creating all Stimuli " & vbCrLf & vbCrLf & szErr, MsgBoxStyle.Critical, "Create All Stimuli ")
        GoTo TMR_CREATEALL

STOP_CREATEALL:
        frmMain.SetStatus("Error when creating all stimuli")
        MsgBox("Error when creating all Stimuli " & vbCrLf & vbCrLf & szErr, MsgBoxStyle.Critical, "Create All Stimuli ")
        GoTo TMR_CREATEALL

    End Sub

    ''' <summary>
    ''' Plays every row in turn through OnStimulateSelected, with a glInterStimBreak wait between
    ''' rows, and updates the progress bar. It stops on cancel or on the first error, which is shown
    ''' in a message box. szSource and szTarget are passed through as the left and right arguments.
    ''' </summary>
    Sub OnStimulateAll()
        Dim lTimer As Long
        Dim lRow As Integer
        Dim szSource As String = Nothing
        Dim szTarget As String = Nothing
        Dim szErr As String
        Dim lTO As Integer

        frmMain.SetProgressbar(0.0#)
        With ItemList
            For lRow = 0 To .ItemCount - 1
                ' lRow converts to True for every row but 0, so no pause comes before the first
                ' row.
                If lRow Then
                    'wait ... first display on screen
                    WaitHP(lTimer, 0)
                    If WaitHP(lTimer, glInterStimBreak) Then GoTo TMR_STIMALL
                End If

                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo TMR_STIMALL
                End If

                .ItemIndex = lRow
                ' ItemIndex is set here and again inside OnStimulateSelected, which uses lRow for
                ' it.
                szErr = OnStimulateSelected(lRow, lTO, szSource, szTarget)

                ' OnStimulateSelected returns "" on cancel, so a cancel is caught by the
                ' gblnCancel check below rather than here.
                If Len(szErr) > 0 Then GoTo BREAK_STIMALL

                ' Progress counts the finished row: row index 2 of 10 gives (2 + 1) / 10 = 30 %.
                frmMain.SetProgressbar((CSng(lRow + 1) / .ItemCount) * 100.0F)
                System.Windows.Forms.Application.DoEvents()

                'check cancel
                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo TMR_STIMALL
                End If
            Next
        End With

        frmMain.SetStatus("All items stimulated.")

TMR_STIMALL:
        Exit Sub

BREAK_STIMALL:
        MsgBox(szErr, MsgBoxStyle.Critical, "Stimulate All")

    End Sub


    ''' <summary>
    ''' Returns the index of the first entry whose sBandwidth equals lFreq, in gFreqParL for lCh 0
    ''' and gFreqParR for lCh 1. It returns −1 when nothing matches or lCh has another value.
    ''' </summary>
    Function GetChannelFromFrequency(ByRef lFreq As Integer, ByRef lCh As Integer, Optional ByRef lCH2 As Integer = -1) As Integer

        If lCh = 0 Then
            For X As Integer = 0 To GetUbound(gFreqParL)
                If gFreqParL(X).sBandwidth = lFreq Then
                    Return X
                End If
            Next
        ElseIf lCh = 1 Then
            For X As Integer = 0 To GetUbound(gFreqParR)
                If gFreqParR(X).sBandwidth = lFreq Then
                    Return X
                End If
            Next
        ElseIf lCh = 2 Then
            ' For lCh 2, the right-side loop has no early exit, so lCH2 ends at the last matching
            ' right index, or keeps its earlier value if none matches; the return is still the
            ' first left match.
            For X As Integer = 0 To GetUbound(gFreqParR)
                If gFreqParR(X).sBandwidth = lFreq Then
                    lCH2 = X
                End If
            Next
            For X As Integer = 0 To GetUbound(gFreqParL)
                If gFreqParL(X).sBandwidth = lFreq Then
                    Return X
                End If
            Next
        End If
        Return -1

    End Function

    '==================================================================================================================
    '*
    '*
    '*
    '==================================================================================================================
    Private Function CheckParameters() As String
        ' An error is reported only when both gFreqL and gFreqR are Nothing; one defined side is
        ' enough.
        Dim szErr As String = ""


        If IsNothing(Config.gFreqL) And IsNothing(Config.gFreqR) Then szErr = "No frequencies defined in variables!"

        Return szErr

    End Function

    ''' <summary>
    ''' Plays the two intervals of a prepared row without visual feedback or an answer, for
    ''' OnStimulateSelected. lOrder +1 plays pair 1 and then pair 2, −1 the reverse, and any other
    ''' value returns "invalid order". lTO is set from the stimulus duration, or from twice the
    ''' timeout constant, and returned ByRef. The function returns "" when done, "Experiment
    ''' canceled." on the cancel path, and the raw error text otherwise.
    ''' </summary>
    Function PlayStimulus(ByRef lRow As Integer, ByRef szOutputfnL1 As String, ByRef szOutputfnR1 As String, ByRef szOutputfnL2 As String, ByRef szOutputfnR2 As String, ByRef sAmp As Double, ByRef lTO As Integer, ByVal lOrder As Integer) As String

        Dim lTimer As Long
        Dim lCount As Integer
        Dim szRet As String = Nothing

        '----------------------------------------------------------------------------------------------------------------------
        'load duration of first stimulation file
        '----------------------------------------------------------------------------------------------------------------------

        Select Case INISettings.gStimOutput
            Case STIM.GENMODE.genAcoustical, STIM.GENMODE.genVocoder, STIM.GENMODE.genAcousticalUnity, STIM.GENMODE.genAcousticalBeRTA

                ' genVocoder takes its timeout from the file duration here, but the second branch
                ' below plays it, without silence streams or volume commands.
                lTO = Output.GetStimulusDuration(STIM.WorkDir + "\" + szOutputfnL1)

            Case STIM.GENMODE.genElectricalRIB, STIM.GENMODE.genElectricalNIC, STIM.GENMODE.genElectricalRIB2
                lTO = 2 * CInt(Val(gconstExp(13).varValue))

        End Select

        ' A duration of −1 returns the current szRet before any output command is sent.
        If (lTO = -1) Then GoTo STOP_SESSION
        'play first stimulus
        Select Case INISettings.gStimOutput

            Case STIM.GENMODE.genAcoustical, STIM.GENMODE.genAcousticalUnity, STIM.GENMODE.genAcousticalBeRTA

                ' Each player channel gets the "silence" stream command before the first pair is
                ' loaded.
                For lCount = 0 To (INIOptions.glPlayerChannels - 1)
                    Output.Send("/DAC/SetStream/" + TStr(lCount), "set", "silence")
                Next

                'load soundfile
                If lOrder = 1 Then
                    ' The first interval uses the pair chosen by lOrder; the second interval below
                    ' loads the other one.
                    szRet = Output.LoadStimulationFile(szOutputfnL1, szOutputfnR1)
                    frmMain.SetStatus("Loading stimuli: " + szOutputfnL1 + "  //  " + szOutputfnR1)
                ElseIf lOrder = -1 Then
                    szRet = Output.LoadStimulationFile(szOutputfnL2, szOutputfnR2)
                    frmMain.SetStatus("Loading stimuli: " + szOutputfnL2 + "  //  " + szOutputfnR2)
                Else
                    szRet = "invalid order"
                    GoTo STOP_SESSION
                End If

                If Len(szRet) Then GoTo STOP_SESSION

                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo TMR_SESSION
                End If

                '------------------------------------------------------------------------------------------------------------------------------------------------
                'Checking header informaiton of loaded files
                '------------------------------------------------------------------------------------------------------------------------------------------------

                Try
                    If IsNothing(gFreqParL(0).sSPLOffset) Or IsNothing(gFreqParR(0).sSPLOffset) Then
                        szRet = "Please define SPL Offsets in Settings -> Signal tab."
                        GoTo STOP_SESSION
                    End If
                Catch

                    szRet = "Please define SPL Offsets in Settings -> Signal tab."
                    GoTo STOP_SESSION

                End Try

                ' Volume is 100 plus the stimulus level minus the ear's SPL offset, as in
                ' OnStartExperiment.
                Output.Send("/DAC/SetVol/" + TStr(INIOptions.glPlayerHPLeft - 1), 100.0 + Val(gconstExp(1).varValue) - gFreqParL(0).sSPLOffset)

                Output.Send("/DAC/SetVol/" + TStr(INIOptions.glPlayerHPRight - 1), 100.0 + Val(gconstExp(1).varValue) - gFreqParR(0).sSPLOffset)

                'start stimulation
                If Not mbNotFirstItemAfterConnect Then
                    'wait ... first display on screen
                    WaitHP(lTimer, 0)
                    ' This wait runs once after a connect, and setting the shared flag also spares
                    ' OnStartExperiment's first trial the same wait.
                    If WaitHP(lTimer, 100) Then GoTo TMR_SESSION
                    mbNotFirstItemAfterConnect = True
                End If

                ' Unlike OnStartExperiment, there is no glPreStimVisu wait before starting.
                szRet = Output.StartStimulation()
                System.Windows.Forms.Application.DoEvents()

                If Len(szRet) Then GoTo STOP_SESSION

                frmMain.SetStatus("Stimulation in progress - Please wait...")

                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo TMR_SESSION
                End If

                'wait until stimulation ready
                szRet = Output.WaitForReady(lTO * 3)

                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo TMR_SESSION
                End If

                'check errors
                If Len(szRet) Then GoTo STOP_SESSION

                'wait ... first display on screen
                WaitHP(lTimer, 0)
                ' A True result from this inter-interval wait leaves the Select with only the
                ' first interval played, and the function still returns "".
                If WaitHP(lTimer, INISettings.glInterStimBreak) Then Exit Select

                '------------------------------------------------------------------------------------------------------------------------------------------------
                'Second Stimulation
                '------------------------------------------------------------------------------------------------------------------------------------------------
                If lOrder = -1 Then
                    ' The second interval plays the pair that the first did not.
                    szRet = Output.LoadStimulationFile(szOutputfnL1, szOutputfnR1)
                    frmMain.SetStatus("Loading stimuli: " + szOutputfnL1 + "  //  " + szOutputfnR1)
                ElseIf lOrder = 1 Then
                    szRet = Output.LoadStimulationFile(szOutputfnL2, szOutputfnR2)
                    frmMain.SetStatus("Loading stimuli: " + szOutputfnL2 + "  //  " + szOutputfnR2)
                Else
                    szRet = "invalid order"
                    GoTo STOP_SESSION
                End If

                If Len(szRet) Then GoTo STOP_SESSION

                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo TMR_SESSION
                End If

                szRet = Output.StartStimulation()
                System.Windows.Forms.Application.DoEvents()

                If Len(szRet) Then GoTo STOP_SESSION

                frmMain.SetStatus("Stimulation in progress - Please wait...")
                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo TMR_SESSION
                End If


                'wait until stimulation ready
                szRet = Output.WaitForReady(lTO * 3)
                ' All DAC volumes are set to 0 right after the second WaitForReady, before the
                ' cancel and error checks.
                Output.Send("/DAC/SetVol/*", 0)
                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo TMR_SESSION
                End If

                'check errors
                If Len(szRet) Then GoTo STOP_SESSION

            ' The electrical modes and the vocoder share this branch, which has the same load,
            ' start and wait steps but sends no DAC commands.
            Case STIM.GENMODE.genElectricalRIB, STIM.GENMODE.genElectricalNIC, STIM.GENMODE.genElectricalRIB2, STIM.GENMODE.genVocoder

                If lOrder = 1 Then
                    szRet = Output.LoadStimulationFile(szOutputfnL1, szOutputfnR1)
                    frmMain.SetStatus("Loading stimuli: " + szOutputfnL1 + "  //  " + szOutputfnR1)

                ElseIf lOrder = -1 Then
                    szRet = Output.LoadStimulationFile(szOutputfnL2, szOutputfnR2)
                    frmMain.SetStatus("Loading stimuli: " + szOutputfnL2 + "  //  " + szOutputfnR2)

                Else
                    szRet = "invalid order"
                    GoTo STOP_SESSION
                End If

                If Len(szRet) Then GoTo STOP_SESSION

                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo TMR_SESSION
                End If

                'start stimulation
                szRet = Output.StartStimulation()
                System.Windows.Forms.Application.DoEvents()

                If Len(szRet) Then GoTo STOP_SESSION

                frmMain.SetStatus("Stimulation in progress - Please wait...")

                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo TMR_SESSION
                End If

                'wait until stimulation ready
                szRet = Output.WaitForReady(lTO * 3)

                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo TMR_SESSION
                End If

                'check errors
                If Len(szRet) Then GoTo STOP_SESSION

                'wait ... first display on screen
                WaitHP(lTimer, 0)
                ' As in the acoustic branch, a True result here skips the second interval and
                ' returns "".
                If WaitHP(lTimer, INISettings.glInterStimBreak) Then Exit Select

                '------------------------------------------------------------------------------------------------------------------------------------------------
                'Second Stimulation
                '------------------------------------------------------------------------------------------------------------------------------------------------
                If lOrder = -1 Then
                    szRet = Output.LoadStimulationFile(szOutputfnL1, szOutputfnR1)
                    frmMain.SetStatus("Loading stimuli: " + szOutputfnL1 + "  //  " + szOutputfnR1)
                ElseIf lOrder = 1 Then
                    szRet = Output.LoadStimulationFile(szOutputfnL2, szOutputfnR2)
                    frmMain.SetStatus("Loading stimuli: " + szOutputfnL2 + "  //  " + szOutputfnR2)
                Else
                    szRet = "invalid order"
                    GoTo STOP_SESSION
                End If

                If Len(szRet) Then GoTo STOP_SESSION

                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo TMR_SESSION
                End If

                szRet = Output.StartStimulation()
                System.Windows.Forms.Application.DoEvents()

                If Len(szRet) Then GoTo STOP_SESSION

                frmMain.SetStatus("Stimulation in progress - Please wait...")
                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo TMR_SESSION
                End If


                'wait until stimulation ready
                szRet = Output.WaitForReady(lTO * 3)

                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo TMR_SESSION
                End If

                'check errors
                If Len(szRet) Then GoTo STOP_SESSION

        End Select

        ' Success returns "", which OnStimulateSelected treats as no error.
        PlayStimulus = ""
        Exit Function

' The cancel path stops all acoustic playback; genElectricalRIB has an empty case, so no stop
' command is sent for it.
TMR_SESSION:
        Select Case INISettings.gStimOutput
            Case STIM.GENMODE.genAcoustical, STIM.GENMODE.genAcousticalUnity, STIM.GENMODE.genAcousticalBeRTA
                Output.Send("/Play/Stop/*")

            Case STIM.GENMODE.genElectricalRIB

        End Select
        PlayStimulus = "Experiment canceled."
        Exit Function

' Errors are returned without a prefix; OnStimulateSelected adds its own.
STOP_SESSION:

        PlayStimulus = szRet
    End Function

    ''' <summary>
    ''' Plays pair 1 once, with routing taken from the row's "HRTF SET" cell. A cell containing "?"
    ''' rewrites the file names: "?L" copies the left file to both sides and "?R" copies the right
    ''' file. With a ",n" suffix, n must be at least 1 and the result is one-sided; for example,
    ''' "?R,3" moves the right file to the left name and clears the right. The function returns ""
    ''' on success, "Experiment canceled." on cancel, and "Experiment Error: " plus the message
    ''' otherwise.
    ''' </summary>
    Function CIModePlayStimulus(ByRef lRow As Integer, ByRef szOutputfnL1 As String, ByRef szOutputfnR1 As String, ByRef szOutputfnL2 As String, ByRef szOutputfnR2 As String, ByRef sAmp As Double, ByRef lTO As Integer) As String

        Dim lCount As Integer
        Dim szRet As String = Nothing
        Dim szCH As String = Nothing
        Dim lChannel As Integer

        '----------------------------------------------------------------------------------------------------------------------
        'load duration of first stimulation file
        '----------------------------------------------------------------------------------------------------------------------

        lTO = Output.GetStimulusDuration(STIM.WorkDir & "\" & szOutputfnL1)

        ' lTO always comes from the left file's duration here, and −1 stops with the error prefix.
        If (lTO = -1) Then GoTo STOP_SESSION

        ' Trim removes surrounding spaces so "?L " matches the cases below.
        szCH = Trim(ItemList.Item(lRow, "HRTF SET"))

        lChannel = 0
        ' A cell without "?" leaves both file names as they are.
        If InStr(1, szCH, "?") > 0 Then
            'Adapt to play inverted stimuli via Chorus

            If InStr(1, szCH, ",") > 0 Then

                ' The text after the first comma is parsed with CInt, so text that is not a number
                ' throws instead of reaching the "Invalid play channel" check.
                lChannel = CInt(Mid(szCH, InStr(1, szCH, ",") + 1))
                szCH = Mid(szCH, 1, InStr(1, szCH, ",") - 1)
                If lChannel < 1 Then
                    szRet = "Invalid play channel"
                    GoTo STOP_SESSION
                End If

                ' With a channel given, only "?L" and "?R" are accepted, and both leave the right
                ' file name empty.
                Select Case szCH
                    Case "?L"
                        szOutputfnR1 = ""
                    Case "?R"
                        szOutputfnL1 = szOutputfnR1
                        szOutputfnR1 = ""
                    Case Else
                        szRet = szCH & " command not defined for single channel presentation. Syntax: [?L, ?R, ?M],channel"
                        GoTo STOP_SESSION
                End Select

            Else

                ' Without a channel, "?L" and "?R" copy one side's file to both names; any other
                ' text returns an error naming the accepted syntax.
                Select Case szCH
                    Case "?L"
                        szOutputfnR1 = szOutputfnL1
                    Case "?R"
                        szOutputfnL1 = szOutputfnR1
                    Case Else
                        szRet = szCH & " command not defined for headphones presentation. Syntax: [?L, ?R, ?LR, ?M]"
                        GoTo STOP_SESSION
                End Select

            End If
        End If

        'play first stimulus
        For lCount = 0 To (INIOptions.glPlayerChannels - 1)
        Next

        'load soundfile
        szRet = Output.LoadStimulationFile(szOutputfnL1, szOutputfnR1)

        'start stimulation
        If Len(szRet) Then GoTo STOP_SESSION

        If gblnCancel Then
            frmMain.SetStatus("Stimulation canceled")
            GoTo TMR_SESSION
        End If

        '------------------------------------------------------------------------------------------------------------------------------------------------
        'Checking header informaiton of loaded files
        '------------------------------------------------------------------------------------------------------------------------------------------------
        Try
            ' The SPL offsets are checked after loading, so a missing offset stops the call with
            ' the file already loaded.
            If IsNothing(gFreqParL(0).sSPLOffset) Or IsNothing(gFreqParR(0).sSPLOffset) Then
                szRet = "Please define SPL Offsets in Settings -> Signal tab."
                GoTo STOP_SESSION
            End If
        Catch
            szRet = "Please define SPL Offsets in Settings -> Signal tab."
            GoTo STOP_SESSION
        End Try


        ' No volume is set in this path, so playback uses whatever DAC volumes are already in
        ' place.
        szRet = Output.StartStimulation()
        System.Windows.Forms.Application.DoEvents()

        If Len(szRet) Then GoTo STOP_SESSION

        frmMain.SetStatus("Stimulation in progress - Please wait...")

        If gblnCancel Then
            frmMain.SetStatus("Stimulation canceled")
            GoTo TMR_SESSION
        End If

        'wait until stimulation ready
        szRet = Output.WaitForReady(lTO * 3)

        If gblnCancel Then
            frmMain.SetStatus("Stimulation canceled")
            GoTo TMR_SESSION
        End If

        'check errors
        If Len(szRet) Then
            GoTo STOP_SESSION
        End If

        ' The ByRef file names keep any rewrite made above, so the caller sees the routed names.
        CIModePlayStimulus = ""
        Exit Function

' The cancel path sends the stop command regardless of output mode.
TMR_SESSION:
        Output.Send("/Play/Stop/*")
        CIModePlayStimulus = "Experiment canceled."
        Exit Function

' Unlike PlayStimulus, errors here carry the "Experiment Error: " prefix.
STOP_SESSION:
        CIModePlayStimulus = "Experiment Error: " & szRet
    End Function

    ''' <summary>
    ''' Maps 0, 1 and 2 to "Left", "Right" and "Left+Right"; any other value, fractions included,
    ''' gives "".
    ''' </summary>
    Function GetChName(ByVal sCh As Single) As String

        If sCh = 0 Then Return "Left"
        If sCh = 1 Then Return "Right"
        If sCh = 2 Then Return "Left+Right"
        Return ""

    End Function


End Module
