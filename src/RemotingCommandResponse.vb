''' <summary>
''' An answer or an event for the PC peer: its ID and its parameters.
''' </summary>
Friend Class RemotingCommandResponse
    Private _commandID As String
    Private _response As Hashtable

    Public Sub New(ByVal id As String, ByVal response As Hashtable)
        _commandID = id
        _response = response
    End Sub

    Public ReadOnly Property CommandID() As String
        Get
            Return _commandID
        End Get
    End Property

    Public ReadOnly Property Response() As Hashtable
        Get
            Return _response
        End Get
    End Property
End Class
