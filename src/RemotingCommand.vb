''' <summary>
''' A command from the PC peer: the "Type.member" to run and its parameters.
''' </summary>
Friend Class RemotingCommand
    Public isPersistent As Boolean
    Public commandString As String
    ''' <summary>
    ''' Nothing when the command carries no parameter list.
    ''' </summary>
    Public paramList() As Object

    Public Sub New(ByVal isPersistent As Boolean, ByVal commandString As String, ByVal state As Object, ByVal paramList As ArrayList)
        Me.isPersistent = isPersistent
        Me.commandString = commandString
        If paramList IsNot Nothing Then
            Me.paramList = paramList.ToArray()
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return commandString
    End Function
End Class
