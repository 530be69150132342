' Stand-in for JsonFx.Json.JsonReader: reads JSON text, handing the parsing on to Newtonsoft.Json.
Imports System.Dynamic
Imports Newtonsoft.Json.Linq

Namespace JsonFx.Json
    Public Class JsonReader
        ''' <summary>
        ''' Parses JSON text. An object comes back as a JsonObject read late-bound by member name (obj.FacBookID);
        ''' an array as Object(); a scalar as its .NET value. Empty or missing text gives an empty JsonObject.
        ''' </summary>
        Public Function Read(value As String) As Object
            If String.IsNullOrWhiteSpace(value) Then Return New JsonObject(New JObject())
            Return Convert(JToken.Parse(value))
        End Function

        Friend Shared Function Convert(t As JToken) As Object
            If t Is Nothing Then Return Nothing
            Select Case t.Type
                Case JTokenType.Object : Return New JsonObject(CType(t, JObject))
                Case JTokenType.Array : Return CType(t, JArray).Select(Function(x) Convert(x)).ToArray()
                Case JTokenType.Null, JTokenType.Undefined : Return Nothing
                Case Else : Return CType(t, JValue).Value
            End Select
        End Function
    End Class

    ''' <summary>A JSON object whose members read late-bound; a member the JSON lacks reads as Nothing.</summary>
    Public Class JsonObject
        Inherits DynamicObject

        Private ReadOnly _obj As JObject

        Public Sub New(obj As JObject)
            _obj = obj
        End Sub

        Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
            Dim p = _obj.Property(binder.Name, StringComparison.OrdinalIgnoreCase)
            result = If(p Is Nothing, Nothing, JsonReader.Convert(p.Value))
            Return True
        End Function

        Public Overrides Function GetDynamicMemberNames() As IEnumerable(Of String)
            Return _obj.Properties().Select(Function(p) p.Name)
        End Function

        Public Overrides Function ToString() As String
            Return _obj.ToString(Newtonsoft.Json.Formatting.None)
        End Function
    End Class
End Namespace
