' Reads an entire text file into one string.
Imports System.IO
Public NotInheritable Class Text

#Region "Constructor"
    Private Sub New()
    End Sub
#End Region

#Region "Public shared method ReadFile(String)"
    Public Shared Function ReadFile(ByVal filename As String) As String
        filename = Trim(filename)
        ' A blank name or Nothing returns an empty string, while a missing file throws from
        ' File.OpenRead.
        If Len(filename) > 0 Then
            Using reader As New StreamReader(File.OpenRead(filename))
                Return reader.ReadToEnd
            End Using
        Else
            Return String.Empty
        End If
    End Function
#End Region
End Class
