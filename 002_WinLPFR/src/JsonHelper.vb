''' <summary>
''' Strips JSON nulls from a token tree by building new objects and arrays that leave out every null
''' property value and every null array item, at any depth.
''' </summary>
Module JsonHelper
    ''' <summary>
    ''' Only tokens with children are recursed into; primitives and empty containers come back as
    ''' they are, so an object whose members were all null stays as {}. Example:
    ''' {"a":null,"b":{"c":null,"d":1},"e":[null,2]} becomes {"b":{"d":1},"e":[2]}.
    ''' </summary>
    Function RemoveEmptyChildren(token As Newtonsoft.Json.Linq.JToken) As Newtonsoft.Json.Linq.JToken
        If token.Type = Newtonsoft.Json.Linq.JTokenType.[Object] Then
            Dim copy As Newtonsoft.Json.Linq.JObject = New Newtonsoft.Json.Linq.JObject()

            For Each prop As Newtonsoft.Json.Linq.JProperty In token.Children(Of Newtonsoft.Json.Linq.JProperty)()
                Dim child As Newtonsoft.Json.Linq.JToken = prop.Value

                If child.HasValues Then
                    child = RemoveEmptyChildren(child)
                End If

                If Not IsEmpty(child) Then
                    copy.Add(prop.Name, child)
                End If
            Next

            Return copy
        ElseIf token.Type = Newtonsoft.Json.Linq.JTokenType.Array Then
            Dim copy As Newtonsoft.Json.Linq.JArray = New Newtonsoft.Json.Linq.JArray()

            For Each item As Newtonsoft.Json.Linq.JToken In token.Children()
                Dim child As Newtonsoft.Json.Linq.JToken = item

                If child.HasValues Then
                    child = RemoveEmptyChildren(child)
                End If

                If Not IsEmpty(child) Then
                    copy.Add(child)
                End If
            Next

            Return copy
        End If

        Return token
    End Function

    ''' <summary>
    ''' Only a JSON null counts as empty; empty strings, arrays and objects are kept.
    ''' </summary>
    Function IsEmpty(token As Newtonsoft.Json.Linq.JToken) As Boolean
        Return token.Type = Newtonsoft.Json.Linq.JTokenType.Null
    End Function
End Module
