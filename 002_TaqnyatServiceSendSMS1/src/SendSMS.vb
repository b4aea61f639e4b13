' Runs as a Windows service that drains an Oracle queue table, SMS_Q, by posting each pending
' message as JSON to an HTTP gateway, and later asks the gateway for delivery reports on the
' messages it accepted. OnStart loads decrypted connection and status settings from Startup.ini,
' then two timers start background workers: one runs Send, which selects a batch of pending rows
' and sends them concurrently through SendSmsWithByteArrayAsync, whose outcome SaveToDatabaseAsync
' writes back. The other runs BGWDLR_DoWork, which calls GetDLR for each accepted row that has a
' message id and moves it to a delivered or not-delivered status. Both paths share the ini-derived
' fields, and every update appends the gateway's raw answer to the row's TAQ_RESP column after a
' "**" separator. Daily text logs are written to the service's base directory.
Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.ServiceProcess
Imports System.Text
Imports System.Timers
Imports System.Threading
Imports System.Net
Imports Oracle.ManagedDataAccess.Client
Imports System.Net.Http
Imports System.Net.Http.Headers

Public Class SendSMS
    Inherits System.ServiceProcess.ServiceBase
    Dim NumberError As Integer = 0
    ''' <summary>
    ''' ReturnResult picks the English texts only when this equals "en"; any other value, including
    ''' the initial empty string, selects the Arabic texts.
    ''' </summary>
    Dim Lang As String = ""
    Public Con As System.Data.OleDb.OleDbConnection
    Dim ApplicationType As Integer = 7
    Dim appVersion As String = "2010.7.6.1"
    ''' <summary>
    ''' t1 starts a sending pass every 5000 ms and t2 a delivery-report pass every 10000 ms.
    ''' System.Timers.Timer raises Elapsed on thread-pool threads, so ticks can overlap, which is
    ''' why the tick handlers lock and check IsBusy.
    ''' </summary>
    Dim t1 As New Timers.Timer()
    Dim t2 As New Timers.Timer()
    Public programname As String = "Taqnyat"
    ''' <summary>
    ''' DecodeString uses this passphrase for every Startup.ini value, so the values in that file
    ''' must have been encrypted with the same passphrase.
    ''' </summary>
    Public PassToEncrypt As String = "INI_PASSPHRASE_PLACEHOLDER"


    ''' <summary>
    ''' The semaphore is Shared, so the limit of 100 in-flight HTTP sends holds across Send and
    ''' ProcessMultipleRequestsAsync together. A slot covers only the HTTP call; it is released
    ''' before the database update.
    ''' </summary>
    Private Shared ReadOnly sendSemaphore As New SemaphoreSlim(100) ' عدد الطلبات المتزامنة
    ''' <summary>
    ''' Each send sets its bearer token on its own HttpRequestMessage rather than on this client's
    ''' default headers, so concurrent sends carrying different row tokens don't interfere.
    ''' </summary>
    Private Shared ReadOnly client As New HttpClient() ' استخدام HttpClient واحد لتحسين الأداء

    ''' <summary>
    ''' The three methods that open Oracle connections join Host, Port and DataBase into the Data
    ''' Source as Host:Port/DataBase.
    ''' </summary>
    Dim Host As String
    Dim Port As String
    Dim DataBase As String
    '-------------

    Dim UserName As String
    Dim Password As String
    Dim Token As String
    Dim SenderName As String
    ''' <summary>
    ''' NotSentVal is the STATUS value of rows waiting to be sent. SuccessSent is written once the
    ''' gateway accepts a message, and the delivery-report pass looks for rows that have it.
    ''' </summary>
    Dim NotSentVal As String
    Dim SuccessSent As String
    ''' <summary>
    ''' TrySentCount is an exclusive upper bound on SEND_COUNT, and ThreadCount caps the rows
    ''' selected per pass; both stay strings and are passed to Oracle as parameters.
    ''' </summary>
    Dim TrySentCount As String
    Dim ThreadCount As String
    ''' <summary>
    ''' DeliveredVal and NotDeliveredVal are the STATUS values BGWDLR_DoWork writes for the two
    ''' final report states.
    ''' </summary>
    Dim DeliveredVal As String
    Dim NotDeliveredVal As String
    Private ReadOnly connectionString As String

#Region "Locker"
    Dim ObjLck As New Object
    ''' <summary>
    ''' Each log file writer has its own lock, so concurrent sends never interleave appends to the
    ''' same day's file, while different files can be written at the same time.
    ''' </summary>
    Dim Lck_Write_Log As New Object
    Dim Lck_Write_check As New Object
    Dim Lck_Log As New Object
    Dim Lck_time As New Object
    Dim Lck_timeDLT As New Object
    Dim Lck As New Object
#End Region
    ''' <summary>
    ''' Sets the culture only of the thread running OnStart; the timer handlers run on pool threads.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim culture As New System.Globalization.CultureInfo("en-US")
        System.Threading.Thread.CurrentThread.CurrentUICulture = culture
        System.Threading.Thread.CurrentThread.CurrentCulture = culture
        ' Settings must be loaded before the timers fire. If Startup.ini is missing, Host stays
        ' empty and every tick exits early, so the service idles rather than connecting.
        GetIniData()
        ' Enabling the timer does not fire it at once; the first Elapsed comes one interval later.
        t1.Enabled = True
        t1.Interval = 5000
        AddHandler t1.Elapsed, AddressOf t1_tick

        t2.Enabled = True
        t2.Interval = 10000
        AddHandler t2.Elapsed, AddressOf t2_tick

    End Sub

    ''' <summary>
    ''' Disabling the timers stops new ticks only; a pass already running in a background worker
    ''' completes.
    ''' </summary>
    Protected Overrides Sub OnStop()
        t1.Enabled = False
        t2.Enabled = False
    End Sub
    ''' <summary>
    ''' One sending pass, run on BackgroundWorker1's thread. It opens its own connection, selects
    ''' the batch, starts every send and blocks until all of them and their database updates have
    ''' finished.
    ''' </summary>
    Sub Send()
        Try

            ' Pooling=false means each pass opens and closes a fresh physical connection. The same
            ' string is built in BGWDLR_DoWork and SaveToDatabaseAsync, so a change to its format
            ' has to be made in all three places.
            Dim connectionString As String = "User Id=" & UserName & ";Password=" & Password & ";Data Source=" & Host & ":" & Port & "/" & DataBase & ";Pooling=false;"
            Dim dt As New DataTable()
            Using oraCon As New OracleConnection(connectionString)
                oraCon.Open()

                ' These parameters are also bound by position and are added in placeholder order.
                ' TrySentCount and ThreadCount are strings read from the ini file, and Oracle
                ' converts them. ThreadCount caps how many rows one pass starts, taken by PRIORITY
                ' once the rows are ordered.
                Dim adp = New OracleDataAdapter("SELECT * FROM (SELECT * FROM SMS_Q WHERE STATUS = :status and SEND_COUNT<:sendCount ORDER BY PRIORITY ASC) WHERE ROWNUM<=:rowCount", oraCon)
                adp.SelectCommand.Parameters.Add("status", NotSentVal)
                adp.SelectCommand.Parameters.Add("sendCount", TrySentCount)
                adp.SelectCommand.Parameters.Add("rowCount", ThreadCount)
                adp.Fill(dt)
                If dt.Rows.Count > 0 Then

                    Dim sendTasks As New List(Of Task)()
                    ' Each row's send starts here, and the pass waits for every send and its
                    ' update, so the next pass can't pick a row again while its send is under way.
                    ' Concurrency is limited by the shared sendSemaphore, not by this loop.
                    For Each row As DataRow In dt.Rows
                        ' Each call runs synchronously until its first Await, the wait on
                        ' sendSemaphore, so starting a task here costs little even when the
                        ' semaphore is full.
                        sendTasks.Add(SendSmsWithByteArrayAsync(row))

                    Next
                    ' If any task faults, WaitAll throws an AggregateException, which the Catch
                    ' below logs after every task has completed.
                    Task.WaitAll(sendTasks.ToArray())

                End If
            End Using

        Catch ex As Exception
            ' The Err object is filled from the caught exception; Err.Erl is 0 unless the code
            ' carries VB line labels.
            ErrorLog(Err.Description, CStr(Err.Number), CStr(Err.Erl), "Send", "Windows Service")
        End Try
    End Sub
    ''' <summary>
    ''' Serializes with DataContractJsonSerializer into a memory stream and reads that stream back
    ''' as text. The other serializer methods below use the same steps for their own types.
    ''' </summary>
    Private Function SendClassJSONSerialize(ByVal objSendClass As SendClass) As String
        Dim ms As New System.IO.MemoryStream
        Dim ser As New DataContractJsonSerializer(GetType(SendClass))
        ser.WriteObject(ms, objSendClass)
        ' The writer leaves the stream positioned at its end; without rewinding, ReadToEnd would
        ' return an empty string.
        ms.Position = 0
        Dim sr As New StreamReader(ms)
        Return sr.ReadToEnd()
    End Function
    ''' <summary>
    ''' Appends one line per database update to SendLog plus the year, two-digit month and two-digit
    ''' day, in the base directory. Errors are swallowed, so logging can never fail a save.
    ''' </summary>
    Private Sub SaveTransactionLog(ByVal id As String, ByVal TaqResp As String)
        SyncLock Lck_Write_Log
            Try

                File.AppendAllText(AppDomain.CurrentDomain.BaseDirectory & "\SendLog" & DateTime.Now.Year.ToString & DateTime.Now.Month.ToString("00") & DateTime.Now.Day.ToString("00") & ".txt", String.Format("{0}: {1}{2}", DateTime.Now, "Id=" & id & " Taq_Result=" & TaqResp, vbCrLf))
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Uses the same line format as SaveTransactionLog but writes to a CheckLog file under its own
    ''' lock.
    ''' </summary>
    Private Sub SaveLogToCheck(ByVal id As String, ByVal TaqResp As String)
        SyncLock Lck_Write_check
            Try

                File.AppendAllText(AppDomain.CurrentDomain.BaseDirectory & "\CheckLog" & DateTime.Now.Year.ToString & DateTime.Now.Month.ToString("00") & DateTime.Now.Day.ToString("00") & ".txt", String.Format("{0}: {1}{2}", DateTime.Now, "Id=" & id & " Taq_Result=" & TaqResp, vbCrLf))
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Does all its work synchronously and hands back a completed task, so
    ''' SendSmsWithByteArrayAsync can Await it without a thread switch.
    ''' </summary>
    Private Function JSONSerialize(ByVal objSendClass As SendClass) As Task(Of String)
        Dim ms As New System.IO.MemoryStream
        Dim ser As New DataContractJsonSerializer(GetType(SendClass))
        ser.WriteObject(ms, objSendClass)
        ms.Position = 0
        Dim sr As New StreamReader(ms)
        Return Task.FromResult(sr.ReadToEnd())
    End Function
    Private Function DLRResponseJSONSerialize(ByVal objDLRResp As DlrResp) As String
        Dim ms As New System.IO.MemoryStream
        Dim ser As New DataContractJsonSerializer(GetType(DlrResp))
        ser.WriteObject(ms, objDLRResp)
        ms.Position = 0
        Dim sr As New StreamReader(ms)
        Return sr.ReadToEnd()
    End Function


    ''' <summary>
    ''' Builds the JSON body GetDLR posts, holding the message id and the recipient number.
    ''' </summary>
    Private Function DLRBodyJSONSerialize(ByVal objDLRBody As DlrBody) As String
        Dim ms As New System.IO.MemoryStream
        Dim ser As New DataContractJsonSerializer(GetType(DlrBody))
        ser.WriteObject(ms, objDLRBody)
        ms.Position = 0
        Dim sr As New StreamReader(ms)
        Return sr.ReadToEnd()
    End Function

    ''' <summary>
    ''' Parses the gateway's send response into UserResponse. Debug.WriteLine is compiled only in
    ''' debug builds, so a release build records nothing about a parse failure.
    ''' </summary>
    Private Function JSONDeserialize(ByVal jsonString As String) As Task(Of UserResponse)
        Try
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(jsonString)
            Dim deserializer As DataContractJsonSerializer
            Using ms As New MemoryStream(byteArray)
                deserializer = New DataContractJsonSerializer(GetType(UserResponse))
                Dim result As UserResponse = CType(deserializer.ReadObject(ms), UserResponse)
                Return Task.FromResult(Of UserResponse)(result)
            End Using
        Catch ex As Exception
            System.Diagnostics.Debug.WriteLine("خطأ في التحويل: " & ex.Message)
            Return Task.FromResult(Of UserResponse)(Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Parses a delivery-report body. On any exception it returns Nothing, which GetDLR replaces
    ''' with an empty DlrResp.
    ''' </summary>
    Private Function DLRRespJSONDeserialize(ByVal jsonString As String) As DlrResp
        Try
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(jsonString)
            Dim deserializer As DataContractJsonSerializer
            Using ms As New MemoryStream(byteArray)
                deserializer = New DataContractJsonSerializer(GetType(DlrResp))
                Return CType(deserializer.ReadObject(ms), DlrResp)
            End Using
        Catch ex As Exception
            System.Diagnostics.Debug.WriteLine("خطأ في التحويل: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Posts a form-encoded body to GatewayUrl plus MethodName and returns the response text, or
    ''' Nothing on any failure.
    ''' </summary>
    Public Function CallServices(ByVal MethodName As String, ByVal MethodBody As String) As String
        Dim HttpResponse As String
        Dim request As HttpWebRequest = WebRequest.Create(ConfigurationManager.AppSettings("GatewayUrl") & MethodName)

        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"

        Try

            ' ContentLength counts characters and the writer emits one ASCII byte per character,
            ' so the two agree for an ASCII body such as URLEncode's output, which holds only
            ' letters, digits, % and hex digits.
            request.ContentLength = MethodBody.Length
            Dim requestWriter As New StreamWriter(request.GetRequestStream, System.Text.Encoding.ASCII)
            requestWriter.Write(MethodBody)
            requestWriter.Close()

            Dim responseReader As New StreamReader(request.GetResponse.GetResponseStream)

            HttpResponse = responseReader.ReadToEnd()
            responseReader.Close()
            Return HttpResponse
        Catch oEX As Exception

            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Keeps ASCII letters and digits unchanged and turns every other character into % plus the hex
    ''' of its Asc value. For example, a space (32) becomes "%20" and a tab (9) gives Hex "9",
    ''' padded to "%09". Outside ASCII, Asc returns the value from the system ANSI code page, so the
    ''' output depends on that code page.
    ''' </summary>
    Public Function URLEncode(ByVal Str As String) As String

        Dim lngIterator As Long
        Dim lngLength As Long
        Dim lngCharAsc As Long

        ' holding URL encoded strings with %XX format

        URLEncode = ""
        lngLength = Len(Str)

        ' holding length of the Str parameter

        For lngIterator = 1 To lngLength

            ' Mid is 1-based, which is why the loop runs from 1 to the length.
            lngCharAsc = Asc(Mid(Str, lngIterator, 1))

            ' picking-up letters one at a time.

            If ((lngCharAsc < 48) Or (lngCharAsc > 57)) And _
            ((lngCharAsc < 65) Or (lngCharAsc > 90)) And _
            ((lngCharAsc < 97) Or (lngCharAsc > 122)) Then

                'Test if character is alpha-numeric should remain Like it is without encode

                Select Case lngCharAsc

                    ' Hex does not pad, so codes below 16 are padded to two digits; line feed and
                    ' carriage return are written out explicitly.
                    Case 10

                        URLEncode = URLEncode & "%0A"

                    Case 13

                        URLEncode = URLEncode & "%0D"

                    Case Else

                        ' For example, "&" is 38, Hex gives "26", and the output is "%26".
                        URLEncode = URLEncode & "%" & Hex(lngCharAsc).PadLeft(2, "0"c)

                End Select

            Else

                ' Character is alpha-numeric add it without encode

                URLEncode = URLEncode & Chr(lngCharAsc)

            End If

        Next lngIterator

    End Function

    ''' <summary>
    ''' Normalizes a mobile number: strips a leading "00", then one leading "0", and prefixes "966"
    ''' when exactly nine characters remain. For example, "0512345678" becomes "512345678", nine
    ''' characters, and so "966512345678"; "00966512345678" becomes "966512345678", twelve
    ''' characters, and is returned as is.
    ''' </summary>
    Public Function Correct_numbers(ByVal numbers As String)
        ' On Error Resume Next makes a runtime error skip to the next statement instead of
        ' throwing to the caller.
        On Error Resume Next
        If Mid(numbers, 1, 2) = "00" Then
            numbers = Mid(numbers, 3)
        End If
        If Mid(numbers, 1, 1) = "0" Then
            numbers = Mid(numbers, 2)
        End If

        If Len(numbers) = 9 Then
            Return "966" & numbers
        Else
            Return numbers
        End If
    End Function
    ''' <summary>
    ''' Encodes each UTF-16 code unit as four uppercase hex digits, high byte first. A character
    ''' outside the Basic Multilingual Plane is a surrogate pair, so it yields two groups.
    ''' </summary>
    Public Function ConvertToUnicode(ByVal val As String) As String
        Dim retval As String = String.Empty
        For i As Integer = 0 To val.Length - 1
            retval += ConvertToUnicode(val(i))

        Next
        Return retval
    End Function
    Public Function ConvertToUnicode(ByVal ch As Char) As String
        Dim unicodeEnc As New UnicodeEncoding()
        Dim theBytes As Byte() = unicodeEnc.GetBytes(Convert.ToString(ch))
        ' UnicodeEncoding is little-endian, so byte 1 is the high byte. It is formatted without
        ' padding and the low byte with two digits. For example, "A" gives bytes 41 00, so "0" &
        ' "41" = "041", which is padded to "0041"; U+0627 gives bytes 27 06, so "627" becomes
        ' "0627".
        Return fourDigits(theBytes(1).ToString("X") & theBytes(0).ToString("X2"))
    End Function
    ''' <summary>
    ''' Left-pads with zeros to four characters. An empty string or one longer than four returns an
    ''' empty string.
    ''' </summary>
    Public Function fourDigits(ByVal val As String) As String
        Dim ret As String = String.Empty
        Select Case val.Length
            Case 1
                ret = "000" + val
            Case 2
                ret = "00" + val
            Case 3
                ret = "0" + val
            Case 4
                ret = val
        End Select
        Return ret
    End Function
    ''' <summary>
    ''' Maps a gateway result code string to a readable message in the language chosen by Lang; a
    ''' code not listed is returned unchanged.
    ''' </summary>
    Public Function ReturnResult(ByVal res As String) As String

        If Lang = "en" Then
            Select Case res
                Case "1" : Return "Message has been sent"
                Case "2" : Return "Balance = 0"
                Case "3" : Return "Insufficient balance"
                Case "4" : Return "user name number is not available"
                Case "5" : Return "Password is incorrect"
                Case "6" : Return "Web is not responding, try sending again"
                Case "9" : Return "demo version has been Expired"
                Case "12" : Return "you need to update your account,please review the Technical Support"
                Case "13" : Return "Sender Name is not accepted"
                Case "14" : Return "Sender Name used in sending is not defined"
                Case "15" : Return "Recipients numbers are incorrect or empty"
                Case "16" : Return "Sender Name is empty"
                Case "17" : Return "Message text is not encrypted correctly"
                Case "18" : Return "send stoped"
                Case "19" : Return "application type not defined"
                Case "-1" : Return "Cannot connect to the server"
                Case "-2" : Return "Cannot connect to database"
                Case Else : Return res
            End Select
        Else
            Select Case res

                Case "1" : Return "لقد تمت العملية بنجاح"
                Case "2" : Return "إن رصيدك لدى تقنيات قد إنتهى ولم يعد به أي رسائل. (لحل المشكلة قم بشحن رصيدك من الرسائل لدى تقنيات. لشحن رصيدك إتبع تعليمات شحن الرصيد)"
                Case "3" : Return "إن رصيدك الحالي لا يكفي لإتمام عملية الإرسال. (لحل المشكلة قم بشحن رصيدك من الرسائل لدى تقنيات. لشحن رصيدك إتبع تعليمات شحن الرصيد"
                Case "4" : Return "إن إسم المستخدم الذي إستخدمته للدخول إلى حساب الرسائل غير صحيح (تأكد من أن إسم المستخدم الذي إستخدمته هو نفسه الذي تستخدمه عند دخولك إلى موقع تقنيات)."
                Case "5" : Return "هناك خطأ في كلمة المرور (تأكد من أن كلمة المرور التي تم إستخدامها هي نفسها التي تستخدمها عند دخولك موقع تقنيات,إذا نسيت كلمة المرور إضغط على رابط نسيت كلمة المرور لتصلك رسالة على جوالك برقم المرور الخاص بك)"
                Case "6" : Return "إن صفحة الإرسال لاتجيب في الوقت الحالي (قد يكون هناك طلب كبير على الصفحة أو توقف مؤقت للصفحة فقط حاول مرة أخرى أو تواصل مع الدعم الفني إذا إستمر الخطأ)"
                Case "9" : Return "انتهت الفترة التجربية للبرنامج"
                Case "12" : Return "إن حسابك بحاجة إلى تحديث يرجى مراجعة الدعم الفني"
                Case "13" : Return "إن إسم المرسل الذي إستخدمته في هذه الرسالة لم يتم قبوله. (يرجى إرسال الرسالة بإسم مرسل آخر أو تعريف إسم المرسل لدى تقنيات)"
                Case "14" : Return "إن إسم المرسل الذي إستخدمته غير معرف لدى تقنيات. (يمكنك تعريف إسم المرسل من خلال صفحة إضافة إسم مرسل)"
                Case "15" : Return "يوجد رقم جوال خاطئ في الأرقام التي قمت بالإرسال لها. (تأكد من صحة الأرقام التي تريد الإرسال لها وأنها بالصيغة الدولية)"
                Case "16" : Return "الرسالة التي قمت بإرسالها لا تحتوي على إسم مرسل. (أدخل إسم مرسل عند إرسالك الرسالة)"
                Case "17" : Return "لم يتم ارسال نص الرسالة. الرجاء التأكد من ارسال نص الرسالة والتأكد من تحويل الرسالة الى يوني كود (الرجاء التأكد من استخدام الدالة()"
                Case "18" : Return "الارسال متوقف حاليا"
                Case "19" : Return "يوجد خلل في اصدار النسخة الرجاء مراجعةالدعم الفني"
                Case "-1" : Return "لم يتم التواصل مع خادم (Server) الإرسال تقنيات بنجاح. (قد يكون هناك محاولات إرسال كثيرة تمت معا , أو قد يكون هناك عطل مؤقت طرأ على الخادم إذا إستمرت المشكلة يرجى التواصل مع الدعم الفني)"
                Case "-2" : Return "لم يتم الربط مع قاعدة البيانات (Database) التي تحتوي على حسابك وبياناتك لدى تقنيات. (قد يكون هناك محاولات إرسال كثيرة تمت معا , أو قد يكون هناك عطل مؤقت طرأ على الخادم إذا إستمرت المشكلة يرجى التواصل مع الدعم الفني)"

                Case Else : Return res

            End Select
        End If

    End Function
    ''' <summary>
    ''' Appends one framed block per error to Log plus the year, two-digit month and two-digit day.
    ''' The lock keeps blocks from interleaving, and a failure while logging is swallowed; the
    ''' Finally still closes the writer.
    ''' </summary>
    Public Sub ErrorLog(ByVal ErrDesc As String, ByVal ErrNum As String, ByVal ErrLine As String, ByVal ErrModule As String, ByVal ErrForm As String)
        SyncLock Lck_Log
            Dim Tw As TextWriter = Nothing
            Try

                Dim Log As String = ""

                Log = "==================================================================================================="
                Log += vbCrLf & "Error Number: " & ErrNum
                Log += vbCrLf & "Error Description: " & ErrDesc
                Log += vbCrLf & "Error Line: " & ErrLine
                Log += vbCrLf & "Error Module: " & ErrModule
                Log += vbCrLf & "Error Form: " & ErrForm

                Log += vbCrLf & "==================================================================================================="
                ' Passing True opens the file for appending and creates it on the first error of
                ' the day.
                Tw = New StreamWriter(AppDomain.CurrentDomain.BaseDirectory & "\Log" & DateTime.Now.Year.ToString & DateTime.Now.Month.ToString("00") & DateTime.Now.Day.ToString("00") & ".txt", True)
                Tw.Write(Log + vbCrLf)
            Catch ex As Exception
            Finally
                If Tw IsNot Nothing Then
                    Tw.Close()
                    Tw.Dispose()
                End If
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Reads thirteen encrypted values from section "info1", keys "1" to "13", and decrypts each
    ''' one. A value that fails to decrypt becomes an empty string. Any other exception stops the
    ''' reads, so fields set before it keep their values and the rest stay Nothing.
    ''' </summary>
    Private Sub GetIniData()
        Try
            Dim appPath As String = AppDomain.CurrentDomain.BaseDirectory
            If Not appPath.EndsWith("\") Then appPath = appPath & "\"
            Dim ini As IniFile = New IniFile(appPath & "Startup.ini")
            If IO.File.Exists(appPath & "Startup.ini") Then
                ' Keys 1 to 5 build the connection, 6 to 9 drive queue selection, and 10 to 13
                ' hold the token, sender name and the two delivery statuses.
                Host = DecodeString(ini.ReadValue("info1", "1"), PassToEncrypt)
                Port = DecodeString(ini.ReadValue("info1", "2"), PassToEncrypt)
                DataBase = DecodeString(ini.ReadValue("info1", "3"), PassToEncrypt)
                UserName = DecodeString(ini.ReadValue("info1", "4"), PassToEncrypt)
                Password = DecodeString(ini.ReadValue("info1", "5"), PassToEncrypt)
                NotSentVal = DecodeString(ini.ReadValue("info1", "6"), PassToEncrypt)
                SuccessSent = DecodeString(ini.ReadValue("info1", "7"), PassToEncrypt)
                TrySentCount = DecodeString(ini.ReadValue("info1", "8"), PassToEncrypt)
                ThreadCount = DecodeString(ini.ReadValue("info1", "9"), PassToEncrypt)
                Token = DecodeString(ini.ReadValue("info1", "10"), PassToEncrypt)
                SenderName = DecodeString(ini.ReadValue("info1", "11"), PassToEncrypt)
                DeliveredVal = DecodeString(ini.ReadValue("info1", "12"), PassToEncrypt)
                NotDeliveredVal = DecodeString(ini.ReadValue("info1", "13"), PassToEncrypt)
            Else
                Host = ""
                Port = ""
                DataBase = ""
                UserName = ""
                Password = ""
                NotSentVal = ""
                SuccessSent = ""
                TrySentCount = ""
                ThreadCount = ""
                Token = ""
                SenderName = ""
                DeliveredVal = ""
                NotDeliveredVal = ""
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The lock makes overlapping ticks test IsBusy one at a time. RunWorkerAsync throws on a busy
    ''' worker, so without the IsBusy check an overlapping tick would log an error instead of
    ''' skipping. Exit Sub inside SyncLock still releases the lock.
    ''' </summary>
    Private Sub t1_tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SyncLock Lck_time
            Try

                If Host.Trim = "" Then Exit Sub


                If Not BackgroundWorker1.IsBusy Then
                    BackgroundWorker1.RunWorkerAsync()
                End If
            Catch ex As Exception
                ErrorLog(Err.Description, CStr(Err.Number), CStr(Err.Erl), "t1_tick", "Windows Service")
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Does the same as t1_tick for the delivery-report worker, under its own lock, so the two
    ''' passes can run at the same time.
    ''' </summary>
    Private Sub t2_tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SyncLock Lck_timeDLT
            Try

                If Host.Trim = "" Then Exit Sub


                If Not BGWDLR.IsBusy Then
                    BGWDLR.RunWorkerAsync()
                End If
            Catch ex As Exception
                ErrorLog(Err.Description, CStr(Err.Number), CStr(Err.Erl), "t2_tick", "Windows Service")
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread provided by BackgroundWorker1. Lck also keeps two Send passes
    ''' from running at once.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        SyncLock Lck

            Try
                Send()
            Catch ex As Exception
                ErrorLog(Err.Description, CStr(Err.Number), CStr(Err.Erl), "BackgroundWorker1_DoWork", "Windows Service")
            End Try
        End SyncLock

    End Sub
    ''' <summary>
    ''' Only CryptographicException is caught here; any other exception reaches the caller's
    ''' handler.
    ''' </summary>
    Function DecodeString(ByVal TextToDecode As String, ByVal Pass As String) As String
        Dim Obj3Des As New Simple3Des(Pass)
        Try
            Return Obj3Des.DecryptData(TextToDecode)
        Catch ex As System.Security.Cryptography.CryptographicException
            ErrorLog(ex.ToString, "", "", "DecodeString", "PublicVar")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Checks every accepted row that has a MESSAGEID, with no row limit, calling GetDLR one row at
    ''' a time. GetDLR rethrows failures, and the Catch below then ends the pass for the rows still
    ''' left; they are checked again on the next tick.
    ''' </summary>
    Private Sub BGWDLR_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BGWDLR.DoWork

        Try

            Dim connectionString As String = "User Id=" & UserName & ";Password=" & Password & ";Data Source=" & Host & ":" & Port & "/" & DataBase & ";Pooling=false;"
            Dim dt As New DataTable()
            Using oraCon As New OracleConnection(connectionString)
                oraCon.Open()

                ' The one parameter is bound by position, since BindByName is left at its default.
                Dim adp = New OracleDataAdapter("SELECT * FROM SMS_Q WHERE STATUS = :status and MESSAGEID IS NOT NULL ", oraCon)
                adp.SelectCommand.Parameters.Add("status", SuccessSent)
                adp.Fill(dt)
                If dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Rows
                        Dim dlrResult As DlrResp = GetDLR(row)
                        Dim DltQue As String = String.Empty
                        Dim DltStatus As String = String.Empty
                        ' Only a "201" status code is acted on. Any other answer, or one that doesn't
                        ' parse, leaves the row as SuccessSent, so it is asked about again on the
                        ' next pass.
                        If dlrResult.statusCode?.Trim = "201" Then
                            For Each dl As DlrData In dlrResult.data
                                ' Only the exact trimmed values "delivered" and "not delivered"
                                ' choose a new status; the comparison is case-sensitive.
                                If dl.msgStatus.Trim = "delivered" Then
                                    ' Oracle treats NULL as empty in ||, so on a NULL TAQ_RESP
                                    ' this stores "**" followed by the full report body.
                                    DltQue = "UPDATE SMS_Q SET STATUS=:status, " & "TAQ_RESP=TAQ_RESP || '**' || :taqResp WHERE ID=:id"
                                    DltStatus = DeliveredVal

                                ElseIf dl.msgStatus.Trim = "not delivered" Then
                                    DltQue = "UPDATE SMS_Q SET STATUS=:status, " & "TAQ_RESP=TAQ_RESP || '**' || :taqResp WHERE ID=:id"
                                    DltStatus = NotDeliveredVal

                                End If
                                If Not DltQue = "" Then
                                    Using cmd As OracleCommand = New OracleCommand(DltQue, oraCon)
                                        cmd.Parameters.Add("status", DltStatus)
                                        cmd.Parameters.Add("taqResp", dlrResult.ResponseText)
                                        cmd.Parameters.Add("id", row("ID"))
                                        cmd.ExecuteNonQuery()
                                    End Using
                                End If
                            Next
                        Else

                        End If

                    Next
                End If
            End Using

        Catch ex As Exception
            ErrorLog(ex.ToString, "", "", "BGWDLR_DoWork", "PublicVar")
        End Try
    End Sub
    ''' <summary>
    ''' Posts the message id and recipient as JSON to GatewayUrl plus "v1/messages/dlr" with the
    ''' row's bearer token, and returns the parsed reply with ResponseText set to the raw body.
    ''' </summary>
    Private Function GetDLR(ByVal r As DataRow) As DlrResp

        Try
            Dim DLRResponse As String
            Try
                ' ServicePointManager settings are process-wide, so this assignment and the one in
                ' SendSmsWithByteArrayAsync overwrite each other for connections opened
                ' afterwards.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                ServicePointManager.Expect100Continue = True
                Dim request As HttpWebRequest = CType(WebRequest.Create(ConfigurationManager.AppSettings("GatewayUrl") & "v1/messages/dlr"), HttpWebRequest)
                request.Method = "POST"
                request.ContentType = "application/json"
                request.Headers.Add("Authorization", "Bearer " & r("TOKEN"))
                Dim dlrBodyObj As New DlrBody()
                dlrBodyObj.msgId = r("MESSAGEID")
                dlrBodyObj.recipients = r("MOBILE_NUMBER")
                Dim jsonString As String = DLRBodyJSONSerialize(dlrBodyObj)
                Dim byteArray As Byte() = Encoding.UTF8.GetBytes(jsonString)
                ' ContentLength is taken from the UTF-8 byte count rather than the string length,
                ' so multi-byte characters are counted correctly.
                request.ContentLength = byteArray.Length
                Dim dataStream As Stream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
                dataStream.Close()

                Using reader As New StreamReader(request.GetResponse().GetResponseStream())
                    DLRResponse = reader.ReadToEnd()
                End Using
                ' A body that doesn't parse leaves an empty DlrResp, with no statusCode.
                Dim dlrResult As DlrResp = If(DLRRespJSONDeserialize(DLRResponse), New DlrResp())
                dlrResult.ResponseText = DLRResponse
                Return dlrResult
            Catch ex As WebException
                ' An HTTP error status arrives as a WebException that carries the gateway's body;
                ' it is parsed the same way, so the caller sees the gateway's own statusCode. A
                ' timeout or DNS failure has no Response, the read fails, and the original
                ' exception is thrown instead.
                Using response As WebResponse = ex.Response

                    Try
                        Using respStream As Stream = response.GetResponseStream()
                            Using reader As New StreamReader(respStream)
                                DLRResponse = reader.ReadToEnd()

                            End Using
                        End Using
                        Dim dlrResult As DlrResp = If(DLRRespJSONDeserialize(DLRResponse), New DlrResp())
                        dlrResult.ResponseText = DLRResponse
                        Return dlrResult
                    Catch ex2 As Exception
                        Throw ex
                    End Try

                End Using
            Catch ex As Exception
                Throw ex
            End Try
        Finally


        End Try
    End Function


#Region " Component Designer generated code "

    ''' <summary>
    ''' InitializeComponent creates the two BackgroundWorker instances; assigning them to the
    ''' WithEvents fields is what hooks up the DoWork handlers.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        ' Run from a console or debugger, the service starts in-process and stops on Enter;
        ' otherwise it is handed to the Service Control Manager.
        If Environment.UserInteractive Then

            Dim ServiceBase As New SendSMS
            ServiceBase.TestStartupAndStop()

        Else
            Dim ServicesToRun() As System.ServiceProcess.ServiceBase

            ServicesToRun = New System.ServiceProcess.ServiceBase() {New SendSMS}

            System.ServiceProcess.ServiceBase.Run(ServicesToRun)
        End If
    End Sub
    Protected Sub TestStartupAndStop()
        ' OnStart ignores args, so Nothing is enough. The timers fire on pool threads while this
        ' thread waits on ReadLine.
        OnStart(Nothing)

        Console.WriteLine("Service started. Press Enter to stop.")
        Console.ReadLine()

        OnStop()


    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' Using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.BGWDLR = New System.ComponentModel.BackgroundWorker()
        '
        'ServiceName
        '
        Me.ServiceName = "Service1"

    End Sub

    ''' <summary>
    ''' The Handles clauses on the DoWork methods attach to whichever instance is assigned to these
    ''' fields.
    ''' </summary>
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents BGWDLR As System.ComponentModel.BackgroundWorker


#End Region

    ''' <summary>
    ''' Fans out the same per-row sends as Send, but awaits them instead of blocking a thread.
    ''' </summary>
    Public Async Function ProcessMultipleRequestsAsync(ByVal Dt As DataTable) As Task
        Dim requestTasks As New List(Of Task)()
        For Each row As DataRow In Dt.Rows
            requestTasks.Add(SendSmsWithByteArrayAsync(row))
        Next
        Await Task.WhenAll(requestTasks)
    End Function

    ''' <summary>
    ''' Waits for a semaphore slot, posts the row as JSON to GatewayUrl plus "v1/messages" with the
    ''' row's bearer token, and sorts the result into success or failure. A non-success status and
    ''' any exception both count as failure. SaveToDatabaseAsync then runs exactly once for the row
    ''' in every case.
    ''' </summary>
    Public Async Function SendSmsWithByteArrayAsync(ByVal row As DataRow) As Task
        Await sendSemaphore.WaitAsync()
        Dim isFailed As Boolean = False
        Dim errorMessage As String = ""
        Dim smsId As String = row("ID").ToString()
        Dim respItems As New UserResponse()
        ' If an exception occurs before the body is read, this stays Nothing, and Convert.ToString
        ' turns it into an empty string for the save.
        Dim responseBody As Object
        Try
            Try
                Dim smsPayload As New SendClass With {
                    .body = row("SMS_BODY").ToString(),
                    .recipients = row("MOBILE_NUMBER").ToString(),
                    .sender = row("SENDER").ToString(),
                    .smsId = row("ID").ToString()
                }
                Dim jsonBody As String = Await JSONSerialize(smsPayload)
                Dim bodyBytes As Byte() = Encoding.UTF8.GetBytes(jsonBody)
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls13
                ServicePointManager.Expect100Continue = True
                Dim content As New ByteArrayContent(bodyBytes)
                content.Headers.ContentType = New MediaTypeHeaderValue("application/json")
                Dim request As New HttpRequestMessage(HttpMethod.Post, ConfigurationManager.AppSettings("GatewayUrl") & "v1/messages")
                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", row("TOKEN").ToString())
                request.Content = content
                ' ConfigureAwait(False) lets continuations resume on any pool thread, which
                ' matters because Send blocks its own thread in Task.WaitAll.
                Dim httpResponse As HttpResponseMessage = Await client.SendAsync(request).ConfigureAwait(False)
                responseBody = Await httpResponse.Content.ReadAsStringAsync().ConfigureAwait(False)
                ' IsSuccessStatusCode covers status codes 200 to 299.
                If httpResponse.IsSuccessStatusCode Then
                    ' JSONDeserialize returns Nothing instead of throwing when the body does not
                    ' parse; the row is then marked sent without a MESSAGEID.
                    respItems = Await JSONDeserialize(responseBody)
                    isFailed = False
                Else
                    isFailed = True
                    errorMessage = String.Format("API Error: {0} - {1}", httpResponse.StatusCode, responseBody)
                End If
            Catch ex As Exception
                Dim innerText As String = If(ex.InnerException Is Nothing, "", ex.InnerException.ToString())
                isFailed = True
                errorMessage = errorMessage + "Exception: " + ex.Message + "  " + innerText
                ErrorLog(ex.ToString() & " " & innerText, "", "", "SendSMSWithByteArrayAsync", "SendSMS")
            End Try
        Finally
            ' Releasing in Finally returns the slot even when the send throws, and the slot is
            ' free before the database write starts.
            sendSemaphore.Release()
        End Try
        ' A failed send increments SEND_COUNT. Once it reaches TrySentCount the row no longer
        ' matches Send's query. For example, with TrySentCount "3", three failures take SEND_COUNT
        ' from 0 to 3, and 3 < 3 is false.
        Await SaveToDatabaseAsync(Convert.ToString(responseBody), isFailed, row("ID"), respItems)
    End Function

    ''' <summary>
    ''' Each call opens its own non-pooled connection, so concurrent saves never share one. If the
    ''' update fails, the error goes only to local_errors.txt, and the row keeps its STATUS and
    ''' SEND_COUNT, so a later pass selects it again.
    ''' </summary>
    Private Async Function SaveToDatabaseAsync(ByVal TaqResp As String, ByVal IsFail As Boolean, ByVal ID As String, ByVal RespItems As UserResponse) As Task
        Try
            Dim connectionString As String = "User Id=" & UserName & ";Password=" & Password & ";Data Source=" & Host & ":" & Port & "/" & DataBase & ";Pooling=false;"
            Using oraCon As New OracleConnection(connectionString)
                Dim commandText As String
                If IsFail Then
                    commandText = "UPDATE SMS_Q SET SEND_COUNT=SEND_COUNT+1, TAQ_RESP=TAQ_RESP || '**' || :taqResp WHERE ID=:id"
                Else
                    commandText = "UPDATE SMS_Q SET STATUS=:status, TAQ_RESP=TAQ_RESP || '**' || :taqResp , MESSAGEID=:messageId WHERE ID=:id"
                End If
                Using command As New OracleCommand(commandText, oraCon)
                    ' Binding by name is needed here because the parameters are added in an order
                    ' that differs from the placeholders in the SQL.
                    command.BindByName = True
                    If Not IsFail Then
                        command.Parameters.Add("status", SuccessSent)
                        ' A missing response object or messageId is stored as NULL. BGWDLR_DoWork
                        ' requires MESSAGEID IS NOT NULL, so such a row never gets a delivery
                        ' report.
                        command.Parameters.Add("messageId", If(CObj(RespItems?.messageId), DBNull.Value))
                    End If
                    command.Parameters.Add("taqResp", TaqResp)
                    command.Parameters.Add("id", ID)
                    Await oraCon.OpenAsync()
                    Await command.ExecuteNonQueryAsync()
                    ' The transaction log line is written only after the update succeeds.
                    SaveTransactionLog(ID, TaqResp)
                End Using
            End Using
        Catch ex As Exception
            File.AppendAllText(AppDomain.CurrentDomain.BaseDirectory & "\local_errors.txt", String.Format("{0}: {1}{2}", DateTime.Now, ex.Message, vbCrLf))
        End Try
    End Function

End Class
