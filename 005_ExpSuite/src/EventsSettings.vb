Option Strict Off
Option Explicit On

''' <summary>Callbacks of the settings form for this experiment.</summary>
Module EventsSettings
    ''' <summary>Variable 8 as OnLoad defines it (start Weber fraction of the pitch and level types).</summary>
    Private mvarWeber As ExpVariable
    Private mblnWeberKept As Boolean

    ''' <summary>When the form loads: the variables as the current type reads them.</summary>
    Public Sub OnLoad()
        SetTypeVariables(INISettings.glExpType)
    End Sub

    ''' <summary>Nothing here depends on a single value while the form is open.</summary>
    Public Sub OnChange()
    End Sub

    ''' <summary>A new type: the variables as that type reads them.</summary>
    Public Sub OnExpTypeChange(ByVal lOld As Integer, ByVal lNew As Integer)
        If lOld = lNew Then Exit Sub
        SetTypeVariables(lNew)
    End Sub

    ''' <summary>After OK: nothing more to do; OnLoad declares the columns of every type.</summary>
    Public Sub OnSet()
    End Sub

    ''' <summary>
    ''' The ITD type reads variable 8 as the start ITD in us (rounded, positive), not as a Weber fraction;
    ''' only the level type reads variable 9 ("LevDiff_Start"), so only there it can be edited.
    ''' </summary>
    Private Sub SetTypeVariables(ByVal lType As Integer)
        If Not mblnWeberKept Then
            mvarWeber = INISettings.gvarExp(8)
            mblnWeberKept = True
        End If
        With INISettings.gvarExp(8)
            If lType = 1 Then
                .szName = "T_Start_ITD"
                .szDescription = "ITD at start."
                .szUnit = "us"
                .Flags = VariableFlags.vfRequired Or VariableFlags.vfNumeric Or VariableFlags.vfNonNegative Or VariableFlags.vfNonZero
            Else
                .szName = mvarWeber.szName
                .szDescription = mvarWeber.szDescription
                .szUnit = mvarWeber.szUnit
                .Flags = mvarWeber.Flags
            End If
        End With
        INISettings.gvarExp(9).Flags = IIf(lType = 2, VariableFlags.vfRequired Or VariableFlags.vfNumeric, VariableFlags.vfDisabled)
    End Sub
End Module
