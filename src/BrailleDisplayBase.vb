''' <summary>
''' Keeps a byte per braille cell plus an accompanying text for the display. SetDots and ClearDots
''' change this state and, by default, call UpdateDots, which each subclass implements to push it
''' out.
''' </summary>
Public MustInherit Class BrailleDisplayBase
	Protected brl_cells() As Byte = {}
    Protected brl_text As New System.Text.StringBuilder(40)

    MustOverride Sub UpdateDots(Optional ByVal Async As Boolean = False)
    MustOverride Sub ClearDisplay()

    Public ReadOnly Property CellCount() As Integer
        Get
            CellCount = brl_cells.Length
        End Get
    End Property

    Public Function SetDots(ByRef Dots() As Byte, Optional ByVal StartPosition As Integer = 0, Optional ByVal SetNow As Boolean = True, Optional ByVal Async As Boolean = False, Optional ByVal text As String = "") As Integer
		Dim count As Integer = 0
		' If the start is out of range nothing is copied, but the text is still replaced and the
		' update still runs.
		If (StartPosition >= 0) AndAlso (StartPosition < brl_cells.Length) Then
			' With 40 cells, a start of 30 and 20 dots, only 10 bytes fit.
			count = (brl_cells.Length - StartPosition)
			If (count > Dots.Length) Then
				count = Dots.Length
			End If
			Array.Copy(Dots, 0, brl_cells, StartPosition, count)
		End If

		brl_text.Remove(0, brl_text.Length)
        If text <> String.Empty Then
            brl_text.Append(text)
        End If

        If SetNow Then
            UpdateDots(Async)
        End If
        Return count
	End Function
	Public Sub ClearDots(Optional ByVal SetNow As Boolean = True)
		Array.Clear(brl_cells, 0, brl_cells.Length)

		brl_text.Remove(0, brl_text.Length)

        If SetNow Then
            UpdateDots()
        End If
	End Sub
End Class
