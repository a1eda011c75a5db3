''' <summary>
''' What one Compare found: its messages, and the records found different, missing or extra
''' (delete directives). A record's Status tells which.
''' </summary>
Public Class ComparisonResults

    Private _Messages As New List(Of String)
    Private _Records As New List(Of FileRecord)

    Public ReadOnly Property Messages() As List(Of String)
        Get
            Return _Messages
        End Get
    End Property

    Public ReadOnly Property Records() As List(Of FileRecord)
        Get
            Return _Records
        End Get
    End Property

    Public Sub Clear()
        _Messages.Clear()
        _Records.Clear()
    End Sub

    Public Sub AddMessage(ByVal Message As String)
        _Messages.Add(Message)
    End Sub

    Public Sub AppendMessages(ByVal Messages As List(Of String))
        _Messages.AddRange(Messages)
    End Sub

End Class
