' Stand-in for the SMS gateway's HTTP API, which can't be reached from here. It answers the three
' calls that the programs make, from what they are sent, in JSON with a statusCode:
'   POST v1/messages, POST v1/messages/dlr and GET account/balance.
' Start: mono SmsGateway.exe PORT TOKEN [TOKEN ...]; it listens on http://127.0.0.1:PORT/ and
' accepts the bearer tokens given.
Public Module Gateway
    ''' <summary>
    ''' Every token given at start begins with this fixed balance and pays this fixed price per
    ''' recipient, whatever the body's length. Balance and charges live only in this process's
    ''' memory, so they reset on each start, unlike a real gateway account.
    ''' </summary>
    Const StartingBalance As Decimal = 100D
    Const CostPerRecipient As Decimal = 0.05D
    ReadOnly Json As New JavaScriptSerializer()
    ' What each known token has spent, and the token of each message accepted, by messageId.
    ReadOnly Spent As New Dictionary(Of String, Decimal)
    ReadOnly Messages As New Dictionary(Of String, String)

    Sub Main(ByVal args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        For Each token As String In args.Skip(1)
            Spent(token) = 0D
        Next
        listener.Start()
        Console.WriteLine("SMS gateway stand-in listening on http://127.0.0.1:" & args(0) & "/")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim answer As Dictionary(Of String, Object)
            Try
                answer = Reply(context.Request)
            Catch ex As Exception
                answer = Failure(400, ex.Message)
            End Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(Json.Serialize(answer))
            context.Response.StatusCode = CInt(answer("statusCode"))
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Reply(ByVal request As HttpListenerRequest) As Dictionary(Of String, Object)
        Dim token As String = If(request.Headers("Authorization"), "").Replace("Bearer ", "").Trim()
        Dim sent As Dictionary(Of String, Object) = Nothing
        If request.HttpMethod = "POST" Then sent = Json.Deserialize(Of Dictionary(Of String, Object))(New StreamReader(request.InputStream).ReadToEnd())
        If Not Spent.ContainsKey(token) Then Return Failure(401, "Unknown token")
        Select Case request.HttpMethod & " " & request.Url.AbsolutePath.Trim("/"c)
            Case "POST v1/messages" : Return Send(token, sent)
            Case "POST v1/messages/dlr" : Return Report(sent)
            Case "GET account/balance"
                Return New Dictionary(Of String, Object) From {{"statusCode", 200}, {"balance", StartingBalance - Spent(token)}, {"currency", "SAR"}}
            Case Else : Return Failure(404, "Unknown call")
        End Select
    End Function

    Private Function Send(ByVal token As String, ByVal sent As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim recipients As String() = Value(sent, "recipients").Split(","c)
        If Value(sent, "body") = "" Then Return Failure(400, "The message body is empty")
        If Value(sent, "sender") = "" Then Return Failure(400, "The sender is empty")
        If Not recipients.All(Function(recipient) Regex.IsMatch(recipient, "^[0-9]+$")) Then Return Failure(400, "A recipient is not a number")
        Dim messageId As String = Guid.NewGuid().ToString("N")
        Dim cost As Decimal = CostPerRecipient * recipients.Length
        Messages(messageId) = token
        Spent(token) += cost
        Return New Dictionary(Of String, Object) From {
            {"statusCode", 201}, {"messageId", messageId}, {"cost", cost}, {"currency", "SAR"},
            {"totalCount", recipients.Length}, {"msgLength", Value(sent, "body").Length},
            {"accepted", "[" & String.Join(",", recipients) & "]"}, {"rejected", "[]"}}
    End Function

    ' A Saudi mobile number in international form is delivered; any other is not.
    Private Function Report(ByVal sent As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        If Not Messages.ContainsKey(Value(sent, "msgId")) Then Return Failure(404, "Unknown message")
        Dim data = Value(sent, "recipients").Split(","c).Select(
            Function(recipient) As Object
                Dim delivered As Boolean = Regex.IsMatch(recipient, "^9665[0-9]{8}$")
                Return New Dictionary(Of String, Object) From {
                    {"recipient", recipient}, {"msgStatus", If(delivered, "delivered", "not delivered")},
                    {"deliveredTime", If(delivered, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), Nothing)}}
            End Function).ToList()
        Return New Dictionary(Of String, Object) From {{"statusCode", 201}, {"data", data}}
    End Function

    Private Function Value(ByVal sent As Dictionary(Of String, Object), ByVal key As String) As String
        Dim found As Object = Nothing
        sent.TryGetValue(key, found)
        Return If(found, "").ToString().Trim()
    End Function

    Private Function Failure(ByVal status As Integer, ByVal message As String) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"statusCode", status}, {"message", message}}
    End Function
End Module
