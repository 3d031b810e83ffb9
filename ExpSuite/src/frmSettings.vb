Option Strict Off
Option Explicit On

''' <summary>Callback of the settings form without arguments.</summary>
Public Delegate Sub SettingsCallback()
''' <summary>Callback of the settings form for a change from lOld to lNew.</summary>
Public Delegate Sub SettingsChangeCallback(ByVal lOld As Integer, ByVal lNew As Integer)

''' <summary>
''' The settings dialog: experiment type, constants, variables, signal channels, audio, data directories.
''' </summary>
Public Class frmSettings
    Inherits Form

    Friend lblTHR As New Label
    Friend lblMCL As New Label
    Friend lblPhDur As New Label
    Friend lblPhDurQuantized As New Label
    Friend lblSignal As New Label
    Friend lblPhDurL As New Label
    Friend lblPhDurR As New Label
    Friend lblBandwidth As New Label
    Friend lblCenterFreq As New Label
    Friend lblSPLOffset As New Label
    Friend txtPhDurL As New TextBox
    Friend txtPhDurR As New TextBox
    Friend txtTHRL As New TextBox
    Friend txtTHRR As New TextBox
    Friend txtMCLL As New TextBox
    Friend txtMCLR As New TextBox
    Friend txtBandwidthL As New TextBox
    Friend txtBandwidthR As New TextBox
    Friend txtCenterFreqL As New TextBox
    Friend txtCenterFreqR As New TextBox
    Friend txtSPLOffsetL As New TextBox
    Friend txtSPLOffsetR As New TextBox

    Private mOnSet As SettingsCallback
    Private mOnLoad As SettingsCallback
    Private mOnChange As SettingsCallback
    Private mOnExpType As SettingsChangeCallback
    Private mOnOutputDevice As SettingsChangeCallback

    Public Sub SetOnSetCallback(ByVal cb As SettingsCallback)
        mOnSet = cb
    End Sub

    Public Sub SetOnLoadCallback(ByVal cb As SettingsCallback)
        mOnLoad = cb
    End Sub

    Public Sub SetOnChangeCallback(ByVal cb As SettingsCallback)
        mOnChange = cb
    End Sub

    Public Sub SetOnExpTypeCallback(ByVal cb As SettingsChangeCallback)
        mOnExpType = cb
    End Sub

    Public Sub SetOnOutputDeviceChangeCallback(ByVal cb As SettingsChangeCallback)
        mOnOutputDevice = cb
    End Sub

    ''' <summary>Refreshes the constants shown.</summary>
    Public Sub UpdateConstants()
    End Sub
End Class
