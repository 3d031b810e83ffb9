Option Strict Off
Option Explicit On

Imports System.Reflection

''' <summary>
''' Test support shared by the framework's and the parts' tests: starts a program's framework as Sub Main
''' does (without showing the main window) and closes message boxes that a tested path shows.
''' </summary>
Public Module TestSupport
    ''' <summary>Starts the framework for the experiment in asm, with options and settings in a new temporary folder.</summary>
    Public Function StartProgram(ByVal asm As Assembly) As String
        Dim szDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "ExpSuiteTest", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(szDir)
        INIOptions.gszOptionsFile = IO.Path.Combine(szDir, "options.ini")
        INIOptions.gszLastSettings = ""
        FWintern.gasmExperiment = asm
        FWintern.gblnCancel = False
        Dim szErr As String = FWintern.InitFramework()
        If Len(szErr) <> 0 Then Throw New Exception(szErr)
        STIM.WorkDir = IO.Path.Combine(szDir, "work")
        IO.Directory.CreateDirectory(STIM.WorkDir)
        Return szDir
    End Function

    ''' <summary>
    ''' Runs action; every message box shown meanwhile is answered with answer and closed.
    ''' Returns the texts of the message boxes.
    ''' </summary>
    Public Function CloseMsgBoxes(ByVal action As Action, Optional ByVal answer As DialogResult = DialogResult.OK) As List(Of String)
        Dim texts As New List(Of String)
        Dim tmr As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 For Each frm As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                     If frm.GetType().Name.Contains("MessageBox") Then
                                         Dim fi As FieldInfo = frm.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                                         texts.Add(If(fi Is Nothing, frm.Text, CStr(fi.GetValue(frm))))
                                         frm.DialogResult = answer
                                         frm.Close()
                                     End If
                                 Next
                             End Sub
        tmr.Start()
        Try
            action()
        Finally
            tmr.Stop()
            tmr.Dispose()
        End Try
        Return texts
    End Function

    ''' <summary>
    ''' Runs the experiment of the current type from the first item as Start Experiment does (Events.OnExpShow,
    ''' then Events.OnStartExperiment) while a timer lets subject answer in the subject's window every 20 ms.
    ''' Returns what OnStartExperiment returns.
    ''' </summary>
    Public Function RunExperiment(ByVal subject As Action(Of frmExp)) As String
        Dim varArgs() As Object = {INISettings.glExpType, INISettings.grectExp}
        CallExpArgs("Events", "OnExpShow", varArgs)
        Dim frm As frmExp = Global.ExpSuite.My.MyProject.Forms.frmExp
        Dim tmr As New Windows.Forms.Timer With {.Interval = 20}
        AddHandler tmr.Tick, Sub() subject(frm)
        tmr.Start()
        Try
            Return CStr(CallExp("Events", "OnStartExperiment", 0))
        Finally
            tmr.Dispose()
            frm.Hide()
        End Try
    End Function
End Module
