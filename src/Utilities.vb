Friend Class Utilities

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The user's documents folder, where the library keeps its settings files.
    ''' </summary>
    Friend Shared ReadOnly Property UserDirectory() As String
        Get
            Return Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End Get
    End Property

End Class
