Option Strict Off
Option Explicit On

''' <summary>
''' The main window: the item list, the status, the progress bar, the output indicators, the result list
''' and the commands that call the experiment's handlers.
''' </summary>
Public Class frmMain
    Inherits Form

    ''' <summary>Shows a status line.</summary>
    Public Sub SetStatus(ByVal szText As String)
    End Sub

    ''' <summary>Sets the progress bar, 0..100.</summary>
    Public Sub SetProgressbar(ByVal sPercent As Single)
    End Sub

    ''' <summary>Output indicator of channel lChannel (0 left, 1 right): 1 busy, 0 idle.</summary>
    Public Sub SetOutputStatus(ByVal lChannel As Integer, ByVal lStatus As Integer)
    End Sub

    ''' <summary>Fills the result list with the ";"-separated entries of szList.</summary>
    Public Sub SetResultList(ByVal szList As String)
    End Sub
End Class
