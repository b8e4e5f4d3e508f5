''' <summary>
''' HttpContent that writes a JSON token, with Content-Type application/json.
''' </summary>
Public Class JsonContent
    Inherits System.Net.Http.StringContent

    Public Sub New(value As Newtonsoft.Json.Linq.JToken)
        MyBase.New(value.ToString(Newtonsoft.Json.Formatting.None), System.Text.Encoding.UTF8, "application/json")
    End Sub
End Class
