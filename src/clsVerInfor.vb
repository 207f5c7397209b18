''' <summary>
''' Holds a list of files, each with a name, a local path, a server path and a Ver that is set after
''' construction.
''' </summary>
Public Class clsVerInfor
    Public ListFile As New List(Of FileInfor)
End Class

Public Class FileInfor
    Public Name As String
    Public Path As String
    Public ServerPath As String
    Public Ver As String

    Public Sub New(Name As String, Path As String, ServerPath As String)
        Me.Name = Name
        Me.Path = Path
        Me.ServerPath = ServerPath
    End Sub
End Class
