Imports TaqnyatServiceSendSMS1

''' <summary>
''' SendSMS's jobs, started and stopped as mono-service does, with its timers doing the passes, the
''' settings saved by the settings window and messages going to the gateway stand-in.
''' </summary>
Public Class ServiceTests
    ''' <summary>
    ''' Subclassing gives the tests access to SendSMS's protected OnStart and OnStop.
    ''' </summary>
    Private Class Service
        Inherits SendSMS

        ''' <summary>Starts the service, waits until done holds or the time is up, then stops it.</summary>
        Public Sub RunUntil(ByVal done As Func(Of Boolean), ByVal seconds As Integer)
            ' Nothing stands for the start arguments. After this returns, the passes run on the
            ' service's timers while this thread only polls.
            OnStart(Nothing)
            Dim stopAt As DateTime = DateTime.Now.AddSeconds(seconds)
            ' done is checked before the first sleep, so a condition that already holds, or
            ' seconds of 0, stops the service at once.
            Do Until done() OrElse DateTime.Now > stopAt
                Threading.Thread.Sleep(250)
            Loop
            OnStop()
        End Sub
    End Class

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test begins with an empty SMS_Q and no
    ''' Startup.ini or log files.
    ''' </summary>
    Public Sub New()
        StartClean()
    End Sub

    <Fact>
    Public Sub AQueuedMessageIsSentThenDelivered()
        SaveServiceSettings(Settings)
        Queue("saudi", "966512345678", KnownToken)
        Call New Service().RunUntil(Function() Row("saudi")("STATUS") = 2, 30)
        Dim sent As DataRow = Row("saudi")
        Assert.Equal(2, sent("STATUS"))
        Assert.Equal(0, sent("SEND_COUNT"))
        ' TAQ_RESP gathers each raw gateway answer behind "**": first the send answer, whose
        ' messageId is kept in MESSAGEID, then the delivery report.
        Assert.StartsWith("**{""statusCode"":201,""messageId"":""" & sent("MESSAGEID") & """", sent("TAQ_RESP"))
        Assert.Contains("**{""statusCode"":201,""data"":[{""recipient"":""966512345678"",""msgStatus"":""delivered""", sent("TAQ_RESP"))
        ' DayFile builds the name SendLog followed by the year, month and day, as the service's
        ' day files are named.
        Assert.Contains("Id=" & sent("ID") & " Taq_Result={""statusCode"":201", File.ReadAllText(DayFile("SendLog")))
    End Sub

    <Fact>
    Public Sub ALocalNumberEndsNotDeliveredAndAnUnknownMessageIsLeftAlone()
        SaveServiceSettings(Settings)
        Queue("local", "0512345678", KnownToken)
        Queue("unknown", "966512345678", KnownToken, status:=1, messageId:="no-such-message")
        Call New Service().RunUntil(Function() Row("local")("STATUS") = 3, 30)
        Assert.Equal(3, Row("local")("STATUS"))
        Assert.Contains("""msgStatus"":""not delivered""", Row("local")("TAQ_RESP"))
        Assert.Equal(1, Row("unknown")("STATUS"))
        Assert.Equal("", Row("unknown")("TAQ_RESP"))
    End Sub

    <Fact>
    Public Sub AMessageTheGatewayRefusesIsTriedUpToTheTryCount()
        SaveServiceSettings(Settings)
        Queue("refused", "966512345678", "unknown-token")
        Call New Service().RunUntil(Function() Row("refused")("SEND_COUNT") = 3, 30)
        ' Waits past the next send pass, so that a fourth try would show in SEND_COUNT and
        ' TAQ_RESP.
        Threading.Thread.Sleep(6000)
        Dim refused As DataRow = Row("refused")
        Assert.Equal(3, refused("SEND_COUNT"))
        Assert.Equal(0, refused("STATUS"))
        Assert.Equal(DBNull.Value, refused("MESSAGEID"))
        ' TrySentCount is 3, so there are three refusals, each appended behind "**". The row stays
        ' at the not-sent status 0 with no MESSAGEID.
        Assert.Equal(String.Concat(Enumerable.Repeat("**{""statusCode"":401,""message"":""Unknown token""}", 3)), refused("TAQ_RESP"))
    End Sub

    <Fact>
    Public Sub ASendPassTakesAtMostTheThreadCountByPriority()
        Dim oneThread As String() = Settings.ToArray()
        ' A thread count of 1 lets a send pass take a single row.
        oneThread(Array.IndexOf(Fields, "TxtThreadCount")) = "1"
        SaveServiceSettings(oneThread)
        Queue("later", "966512345678", KnownToken, priority:=2)
        Queue("first", "966512345678", KnownToken, priority:=1)
        ' The wait ends as soon as first leaves status 0, before a second pass can take later. So
        ' priority 1 was taken ahead of priority 2, although later was queued first.
        Call New Service().RunUntil(Function() Row("first")("STATUS") <> 0, 30)
        Assert.Equal(1, Row("first")("STATUS"))
        Assert.Equal(0, Row("later")("STATUS"))
    End Sub

    <Fact>
    Public Sub ASlowAnswerIsWaitedForAndAnAnswerThatDoesNotParseEndsNoPass()
        SaveServiceSettings(Settings)
        Queue("slow", "966512345678", KnownToken)
        Queue("report one", "966512345678", KnownToken, status:=1, messageId:="one")
        Queue("report two", "966512345678", KnownToken, status:=1, messageId:="two")
        ' A gateway of the test's own answers each call with text that doesn't parse, a send after
        ' six seconds, when the next send pass has come.
        Dim calls As New Concurrent.ConcurrentQueue(Of String)
        Using gateway As New HttpListener()
            gateway.Prefixes.Add(GatewayUrl & "v1/")
            gateway.Start()
            Task.Run(Sub()
                         Do
                             Dim context As HttpListenerContext = gateway.GetContext()
                             calls.Enqueue(context.Request.Url.AbsolutePath & " " & New StreamReader(context.Request.InputStream).ReadToEnd())
                             ' Only the send answer is held back 6000 ms, so a further send pass
                             ' comes while that send still waits.
                             Task.Delay(If(context.Request.Url.AbsolutePath = "/v1/messages", 6000, 0)).ContinueWith(
                                 Sub()
                                     Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes("accepted")
                                     context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                     context.Response.Close()
                                 End Sub)
                         Loop
                     End Sub)
            Call New Service().RunUntil(Function() Row("slow")("STATUS") = 1 AndAlso calls.Any(Function([call]) [call].Contains("""msgId"":""two""")), 30)
        End Using
        ' A single send call means the row under way was not sent again by the pass that came
        ' during the wait.
        Assert.Single(calls, Function([call]) [call].StartsWith("/v1/messages "))
        Assert.Equal(1, Row("slow")("STATUS"))
        Assert.Equal(DBNull.Value, Row("slow")("MESSAGEID"))
        ' "accepted" isn't JSON. The row is still marked sent (1) and keeps the raw answer, but it
        ' gets no MESSAGEID.
        Assert.Equal("**accepted", Row("slow")("TAQ_RESP"))
        ' Both reports were asked for; neither answer could be read, so both rows wait as sent.
        Assert.Contains(calls, Function([call]) [call].Contains("""msgId"":""one"""))
        Assert.All({Row("report one"), Row("report two")}, Sub(sent) Assert.Equal(1, sent("STATUS")))
    End Sub

    <Fact>
    Public Sub WithoutStartupIniTheServiceIdles()
        Queue("waiting", "966512345678", KnownToken)
        ' done never holds, so the service runs the full 7 seconds, with Startup.ini removed by
        ' StartClean and no settings saved.
        Call New Service().RunUntil(Function() False, 7)
        Assert.Equal(0, Row("waiting")("STATUS"))
        Assert.Empty(Directory.GetFiles(Folder, "*Log*.txt"))
    End Sub

    <Fact>
    Public Sub AnUnreachableDatabaseIsLoggedAndTheServiceGoesOn()
        Dim wrongPort As String() = Settings.ToArray()
        ' Nothing listens on port 1, so every database connection fails.
        wrongPort(Array.IndexOf(Fields, "TxtPort")) = "1"
        SaveServiceSettings(wrongPort)
        ' Counts the send pass's error entries. The \r\n after Send keeps modules whose names only
        ' begin with Send out of the count.
        Dim passes As Func(Of Integer) = Function() If(File.Exists(DayFile("Log")), Text.RegularExpressions.Regex.Matches(File.ReadAllText(DayFile("Log")), "Error Module: Send\r\n").Count, 0)
        Call New Service().RunUntil(Function() passes() >= 2, 30)
        Assert.True(passes() >= 2)
        ' The delivery report job fails on the same database and is logged under its own module.
        Assert.Contains("Error Module: BGWDLR_DoWork", File.ReadAllText(DayFile("Log")))
    End Sub

    <Fact>
    Public Sub TheTextHelpersWorkAsWritten()
        Dim service As New Service()
        ' 0512345678 becomes 966512345678 because the leading 0 gives way to 966. 00966… loses its
        ' 00, and 12345 fits neither case, so it comes back unchanged.
        Assert.Equal("966512345678", service.Correct_numbers("0512345678"))
        Assert.Equal("966512345678", service.Correct_numbers("00966512345678"))
        Assert.Equal("12345", service.Correct_numbers("12345"))
        Assert.Equal("a%20b%2C%0A", service.URLEncode("a b," & vbLf))
        ' Each character becomes four hex digits of its UTF-16 code: A is 0041 and ب is 0628.
        Assert.Equal("00410628", service.ConvertToUnicode("Aب"))
        ' A known result code maps to its Arabic message, and an unknown one, such as 99, comes
        ' back as given.
        Assert.Equal("لقد تمت العملية بنجاح", service.ReturnResult("1"))
        Assert.Equal("99", service.ReturnResult("99"))
    End Sub

    <Fact>
    Public Sub CallServicesAndProcessMultipleRequestsAsyncReachTheGateway()
        SaveServiceSettings(Settings)
        Dim service As New Service()
        ' done is already true, so this only runs OnStart and OnStop once before the methods below
        ' are called directly.
        service.RunUntil(Function() True, 0)
        ' A listener of the test's own beside the gateway stand-in answers with what it was sent.
        Using echo As New HttpListener()
            echo.Prefixes.Add(GatewayUrl & "echo/")
            echo.Start()
            Dim answer = echo.GetContextAsync().ContinueWith(
                Sub(context)
                    Dim sent As String = New StreamReader(context.Result.Request.InputStream).ReadToEnd()
                    Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(context.Result.Request.Url.AbsolutePath & " " & sent)
                    context.Result.Response.OutputStream.Write(bytes, 0, bytes.Length)
                    context.Result.Response.Close()
                End Sub)
            ' CallServices returns the answer body as text. The echo shows that body=x was posted
            ' to the gateway URL followed by echo/call.
            Assert.Equal("/echo/call body=x", service.CallServices("echo/call", "body=x"))
        End Using
        ' The stand-in refuses a call without a token.
        Assert.Null(service.CallServices("v1/messages", "body=x"))
        ' Status 9 matches none of the saved statuses, so a change to 1 can only come from the
        ' call below.
        Queue("one", "966512345678", KnownToken, status:=9)
        Queue("two", "966512345679", KnownToken, status:=9)
        Dim table As DataTable = Row("one").Table
        ' ImportRow copies row two into row one's table, so a single DataTable carries both rows.
        table.ImportRow(Row("two"))
        ' Run where the window's synchronization context, left on this thread, can't hold it up.
        Task.Run(Function() service.ProcessMultipleRequestsAsync(table)).Wait()
        Assert.All({Row("one"), Row("two")}, Sub(sent) Assert.Equal(1, sent("STATUS")))
        ' Each row got its own send, so their message ids differ.
        Assert.NotEqual(Row("one")("MESSAGEID"), Row("two")("MESSAGEID"))
    End Sub
End Class
