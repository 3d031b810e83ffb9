Option Strict Off
Option Explicit On

''' <summary>
''' The experiment's named data directories (registered by Events.OnLoad, kept with the settings).
''' </summary>
Public Class clsDataDirectory
    Private mszName As New List(Of String)
    Private mszPath As New List(Of String)

    ''' <summary>Removes all directories (before an experiment registers its own).</summary>
    Public Sub Clear()
        mszName.Clear()
        mszPath.Clear()
    End Sub

    ''' <summary>Registers a directory with its default path; a name registered again keeps its index.</summary>
    Public Sub AddDir(ByVal szName As String, ByVal szDefault As String)
        Dim lX As Integer = mszName.IndexOf(szName)
        If lX >= 0 Then
            mszPath(lX) = TrimSlash(szDefault)
        Else
            mszName.Add(szName)
            mszPath.Add(TrimSlash(szDefault))
        End If
    End Sub

    ''' <summary>Number of registered directories.</summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return mszName.Count
        End Get
    End Property

    ''' <summary>Name of directory lIndex.</summary>
    Public ReadOnly Property Name(ByVal lIndex As Integer) As String
        Get
            Return mszName(lIndex)
        End Get
    End Property

    ''' <summary>Path of directory lIndex, without trailing backslash.</summary>
    Public Property Path(ByVal lIndex As Integer) As String
        Get
            If lIndex < 0 Or lIndex >= mszPath.Count Then Return ""
            Return mszPath(lIndex)
        End Get
        Set(ByVal value As String)
            mszPath(lIndex) = TrimSlash(value)
        End Set
    End Property

    ''' <summary>Index of the directory named szName, -1 when there is none.</summary>
    Public Function IndexOf(ByVal szName As String) As Integer
        Return mszName.IndexOf(szName)
    End Function

    Private Function TrimSlash(ByVal szPath As String) As String
        If szPath Is Nothing Then Return ""
        Do While Len(szPath) > 1 AndAlso (szPath.EndsWith("\") Or szPath.EndsWith("/"))
            szPath = Left(szPath, Len(szPath) - 1)
        Loop
        Return szPath
    End Function
End Class
