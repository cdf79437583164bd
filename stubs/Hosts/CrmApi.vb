' Stand-in for the CRM web API that part 003's ctrlCRM posts to (GetContracts, GetCRM4Fatt): it
' decodes the request body (Base64 of the JSON envelope with username, password and data) and
' answers from the contracts and the items to invoice that it keeps.
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

Public Class CrmApi

    Public Const DefaultUrl As String = "http://localhost:9941/crm/"

    ''' <summary>The contracts kept for each customer code (codanag).</summary>
    Public ReadOnly Contracts As New Dictionary(Of String, List(Of Dictionary(Of String, Object)))
    ''' <summary>The items to invoice: codiceLanbemex, codArt, Description, qta, um, costoUnitario.</summary>
    Public ReadOnly Items As New List(Of Dictionary(Of String, String))
    Private listener As HttpListener

    Public Shared Function Start(url As String) As CrmApi
        Dim api As New CrmApi()
        api.listener = ServeHttp(url, AddressOf api.Answer)
        Return api
    End Function

    ''' <summary>Adds the contracts and the items to invoice of a data file such as stubs/crm.json.</summary>
    Public Sub Load(path As String)
        Dim data As Linq.JObject = Linq.JObject.Parse(IO.File.ReadAllText(path))
        SyncLock Contracts
            For Each held In data("contracts").ToObject(Of Dictionary(Of String, List(Of Dictionary(Of String, Object))))()
                Contracts(held.Key) = held.Value
            Next
            Items.AddRange(data("items").ToObject(Of List(Of Dictionary(Of String, String)))())
        End SyncLock
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Function Answer(body As String, response As HttpListenerResponse) As String
        Dim reply As String
        Try
            Dim envelope = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(Encoding.UTF8.GetString(Convert.FromBase64String(body)))
            Dim data = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(envelope("data"))
            SyncLock Contracts
                If data.ContainsKey("codanag") Then
                    Dim held As List(Of Dictionary(Of String, Object)) = Nothing
                    Contracts.TryGetValue(data("codanag"), held)
                    reply = JsonConvert.SerializeObject(New Dictionary(Of String, String) From {
                        {"data", JsonConvert.SerializeObject(If(held, New List(Of Dictionary(Of String, Object))))}})
                Else
                    reply = JsonConvert.SerializeObject(Items)
                End If
            End SyncLock
        Catch ex As Exception
            response.StatusCode = 400
            reply = ex.Message
        End Try
        response.ContentType = "application/json"
        Return reply
    End Function

End Class
