''' <summary>
''' Finds the library's members for Remoting, which looks a command up by the hash of its
''' "Type.member" string.
''' </summary>
Friend Class Reflection

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Maps ("Type.member").GetHashCode() to the MethodInfo of each public shared method and property
    ''' accessor of the library's public types. Of overloads the one declared last is kept, so
    ''' "Motor.Vibrate" is the pattern overload that Remoting invokes with (Int32(), Boolean).
    ''' </summary>
    Friend Shared Function ReflectVarioLib() As Hashtable
        Dim table As New Hashtable
        For Each t As Type In GetType(Reflection).Assembly.GetExportedTypes()
            Dim methods() As System.Reflection.MethodInfo = t.GetMethods(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.DeclaredOnly)
            Array.Sort(methods, Function(a, b) a.MetadataToken.CompareTo(b.MetadataToken))
            For Each mi As System.Reflection.MethodInfo In methods
                table((t.Name & "." & mi.Name).GetHashCode()) = mi
            Next
        Next
        Return table
    End Function

End Class
