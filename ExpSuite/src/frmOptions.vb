Option Strict Off
Option Explicit On

''' <summary>The options dialog: output server, trigger COM port, player and headphone channels.</summary>
Public Class frmOptions
    Inherits Form
End Class
