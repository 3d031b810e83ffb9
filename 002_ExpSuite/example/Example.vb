Option Strict Off
Option Explicit On

Imports ExpSuite

''' <summary>
''' Example of 002's module Create: an item list with the columns Create reads, fitting-file values for
''' both ears, and StimSequence for one row of each experiment type (and one row it refuses); prints the
''' stimulus file names or the error. The stimuli (.stm) are written to a folder in the temporary
''' directory; MATLAB is reached as the framework does (MatlabStub.dll beside this program where no MATLAB
''' is installed).
''' </summary>
Module Example
    Sub Main()
        Dim aszCol() As String = {"El L", "El R", "CPP", "AM Period", "SIPI Delay", "Modulation Depth", "SIPI Phase", "SIPI Factor", "SIPI Period", "ITD", "Order"}
        Dim alType() As Integer = {gexpITD_Mono_AM_SIPI, gexpITD_Bi_AM_SIPI, gexpRhythm, gexpITD_Mono_AM_SIPI}
        Dim aszType() As String = {"ITD mono AM/SIPI", "ITD bilateral AM/SIPI", "Rhythm", "ITD mono AM/SIPI"}
        ' One row per type, values in the order of aszCol; the last row's AM Period is no multiple of its CPP.
        Dim aszRow()() As String = {
            New String() {"3", "3", "500", "2000", "0", "0.8", "0", "4", "", "0", "0"},
            New String() {"5", "4", "400", "4000", "1000", "1", "0.5", "2", "", "300", "1"},
            New String() {"8", "8", "500", "500", "0", "0", "0", "1", "", "400", "0"},
            New String() {"3", "3", "300", "1000", "0", "0.8", "0", "4", "", "0", "0"}}
        ItemList = New clsItemList
        For Each szCol As String In aszCol
            ItemList.AddCol(szCol, clsItemList.ItemListFlags.ifNumeric)
        Next
        ItemList.ItemCount = aszRow.Length
        For lRow As Integer = 0 To UBound(aszRow)
            For lCol As Integer = 0 To UBound(aszCol)
                ItemList.Item(lRow, aszCol(lCol)) = aszRow(lRow)(lCol)
            Next
        Next
        ' Fitting-file values of 12 electrodes per ear (Settings, Signal tab).
        ReDim gfreqParL(11)
        ReDim gfreqParR(11)
        For lX As Integer = 0 To 11
            gfreqParL(lX).sTHR = 100
            gfreqParL(lX).sMCL = 600
            gfreqParL(lX).sPhDur = 30
            gfreqParR(lX) = gfreqParL(lX)
        Next
        STIM.WorkDir = IO.Path.Combine(IO.Path.GetTempPath(), "ExpSuite002Example")
        IO.Directory.CreateDirectory(STIM.WorkDir)
        Console.WriteLine("Stimuli in " & STIM.WorkDir)
        For lRow As Integer = 0 To UBound(aszRow)
            glExpType = alType(lRow)
            Dim szL1 As String = "", szR1 As String = "", szL2 As String = "", szR2 As String = ""
            Dim szErr As String = StimSequence(lRow, szL1, szR1, szL2, szR2, 80, 80)
            Console.WriteLine("Row " & (lRow + 1) & " (" & aszType(lRow) & "):")
            If Len(szErr) Then
                Console.WriteLine("  Error: " & Replace(szErr, vbNewLine, " "))
            Else
                Console.WriteLine("  L1 " & szL1 & vbLf & "  R1 " & szR1)
                If Len(szL2) Then Console.WriteLine("  L2 " & szL2 & vbLf & "  R2 " & szR2)
            End If
        Next
    End Sub
End Module
