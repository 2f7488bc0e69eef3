''' <summary>
''' Validates braille display key maps and passes them to DriverAPI, and reads maps and the thumb
''' key mapping back from it. The class keeps no state of its own, so each call goes straight to the
''' driver.
''' </summary>
Public Class KeyMapping
    Public Const DISPLAY_KEY_MAP_LENGTH As Integer = 64
    ''' <summary>
    ''' The private constructor means the class is only used through its shared members.
    ''' </summary>
    Private Sub New()

    End Sub
    Public Enum KeyCategory
        Display = 1
    End Enum

    Public Enum ThumbKeyMap
        Normal = 1
        Reversed = 2
        BothActAsLeft = 3
        BothActAsRight = 4
    End Enum

    ''' <summary>
    ''' Display is the only accepted category. The map needs at least 64 entries, and a longer map
    ''' is passed to the driver whole.
    ''' </summary>
    Public Shared Sub SetKeyMap(ByVal keyCategory As KeyCategory, ByVal map() As Integer, Optional ByVal Channel As BrailleDisplayMode.Channels = BrailleDisplayMode.Channels.None)
        ' Checking for Nothing first keeps map.Length below from failing.
        If map Is Nothing Then
            Throw New ArgumentNullException("map is nothing")
        End If

        Select Case keyCategory
            Case Is = KeyMapping.KeyCategory.Display
                If map.Length < DISPLAY_KEY_MAP_LENGTH Then
                    Throw New ArgumentOutOfRangeException("Not enough bytes in map")
                End If
            ' Any other value, including an integer cast to KeyCategory outside the enum, is
            ' rejected before the driver is called.
            Case Else
                Throw New ArgumentOutOfRangeException("keyCategory unknown")
        End Select

        DriverAPI.SetKeyMap(keyCategory, map)

    End Sub

    Public Shared Function GetKeyMap(ByVal keyCategory As KeyCategory, Optional ByVal Channel As BrailleDisplayMode.Channels = BrailleDisplayMode.Channels.None) As Integer()
        ' The map is returned as the driver gives it, without any length check.
        Return DriverAPI.GetKeyMap(keyCategory)
    End Function

    ''' <summary>
    ''' Each get or set goes straight to the driver.
    ''' </summary>
    Public Shared Property ThumbKeyMapping() As ThumbKeyMap
        Get
            Return DriverAPI.ThumbKeyMapping
        End Get
        Set(ByVal value As ThumbKeyMap)
            DriverAPI.ThumbKeyMapping = value
        End Set
    End Property
End Class
