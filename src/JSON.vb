''' <summary>
''' JSON for Remoting, over Newtonsoft.Json: an object decodes to a Hashtable and an array to an
''' ArrayList.
''' </summary>
Friend Class JSON

    Private Sub New()
    End Sub

    Public Shared Function JsonEncode(ByVal value As Object) As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(value)
    End Function

    ''' <summary>
    ''' The text is parsed whole and then converted depth first. For example, {"a":[1,2]} gives a
    ''' Hashtable whose key "a" holds an ArrayList of two Int64 values, because Newtonsoft reads
    ''' JSON integers as Int64.
    ''' </summary>
    Public Shared Function JsonDecode(ByVal json As String) As Object
        Return ToObject(Newtonsoft.Json.Linq.JToken.Parse(json))
    End Function

    Private Shared Function ToObject(ByVal token As Newtonsoft.Json.Linq.JToken) As Object
        Select Case token.Type
            Case Newtonsoft.Json.Linq.JTokenType.Object
                Dim table As New Hashtable
                For Each p As Newtonsoft.Json.Linq.JProperty In CType(token, Newtonsoft.Json.Linq.JObject).Properties()
                    table(p.Name) = ToObject(p.Value)
                Next
                Return table
            Case Newtonsoft.Json.Linq.JTokenType.Array
                Dim list As New ArrayList
                For Each item As Newtonsoft.Json.Linq.JToken In token
                    list.Add(ToObject(item))
                Next
                Return list
            Case Else
                ' Strings, numbers, booleans and null arrive here as JValue and are unwrapped to
                ' their .NET value; a JSON null becomes Nothing.
                Return CType(token, Newtonsoft.Json.Linq.JValue).Value
        End Select
    End Function

End Class
