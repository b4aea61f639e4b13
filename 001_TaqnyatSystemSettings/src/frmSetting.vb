' Settings form for an SMS sender that reads from an Oracle queue table and sends through an HTTP
' gateway. Users can test the Oracle connection, test the gateway token against the account
' balance endpoint, and save settings. Each of the thirteen field values is encoded with
' EncodeString under PassToEncrypt and stored under numbered keys in section info1 of Startup.ini
' next to the executable. On load, the form reads those same keys back and decodes them. The
' key-to-field mapping in BtnSave_Click and FrmSetting_Load must stay identical, or values land in
' the wrong boxes.
Imports System.IO
Imports System.Net
Imports Oracle.ManagedDataAccess.Client

Public Class FrmSetting


    ''' <summary>
    ''' ANSI Win32 profile-string reader; the form itself reads and writes Startup.ini through
    ''' IniFile.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" _
 (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Long, ByVal lpFileName As String) As Long

    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" _
            (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Long


    ''' <summary>
    ''' Opens a real connection and runs a query, so success means the credentials work and the
    ''' SMS_Q table is readable by that user.
    ''' </summary>
    Private Sub BtnTestConn_Click(sender As Object, e As EventArgs) Handles BtnTestConn.Click
        Dim ConnectionString As String = String.Empty
        Try
            ' Checks run in order and stop at the first empty field, focusing it; Trim is used
            ' only for the emptiness test.
            If TxtHost.Text.Trim = "" Then MessageBox.Show("Please enter host", programname) : TxtHost.Focus() : Exit Sub
            If TxtPort.Text.Trim = "" Then MessageBox.Show("Please enter port", programname) : TxtPort.Focus() : Exit Sub
            If TxtDataBase.Text.Trim = "" Then MessageBox.Show("Please enter database", programname) : TxtDataBase.Focus() : Exit Sub
            If TxtUserName.Text.Trim = "" Then MessageBox.Show("Please enter user name", programname) : TxtUserName.Focus() : Exit Sub
            If TxtPassword.Text.Trim = "" Then MessageBox.Show("Please enter password", programname) : TxtPassword.Focus() : Exit Sub

            ' The untrimmed box text is used from here on, so stray spaces stay in the connection
            ' string.
            Dim host, Port, database, user, pass As String
            host = TxtHost.Text : Port = TxtPort.Text
            database = TxtDataBase.Text
            user = TxtUserName.Text : pass = TxtPassword.Text
            '---------------------------------------------------------------------------------
            ConnectionString = "User Id=" & user & ";Password=" & pass & ";Data Source=" & host & ":" & Port & "/" & database & ";Pooling=false;"

            Dim dt As New DataTable

            ' Pooling is off in the string, so disposing the connection closes the physical
            ' session rather than parking it in a pool.
            Using con As New OracleConnection(ConnectionString)
                con.Open()
                ' Any failure here, such as a missing table or bad login, jumps to the Catch, so
                ' the success message below is never shown.
                Dim da As New OracleDataAdapter("SELECT * FROM SMS_Q ", con)
                da.Fill(dt)
            End Using

            MessageBox.Show("Connected to Oracle Database successfully", programname)

        Catch ex As Exception
            ' Errors are passed to ErrorLog rather than shown as a failure message from this
            ' method.
            ErrorLog(ex.ToString, "BtnTestConn_Click", "FrmSetting", 1)
        End Try
    End Sub

    Private Sub BtnExit_Click(sender As Object, e As EventArgs) Handles BtnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Sends the token as a Bearer header to the gateway's account/balance endpoint and shows the
    ''' raw response body, on success or on an HTTP error.
    ''' </summary>
    Private Sub BtnTestToken_Click(sender As Object, e As EventArgs) Handles BtnTestToken.Click
        Dim responseText As String
        Try

            If TxtToken.Text.Trim = "" Then MessageBox.Show("Please enter taqnyast token", programname) : TxtToken.Focus() : Exit Sub

            ' This setting is process-wide, so it also affects later requests made anywhere in the
            ' program.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            System.Net.ServicePointManager.Expect100Continue = True

            ' GatewayUrl is joined directly to the path, so it must end with a slash; a value
            ' ending in "/api/" gives ".../api/account/balance".
            Dim request As HttpWebRequest = CType(WebRequest.Create(ConfigurationManager.AppSettings("GatewayUrl") & "account/balance"), HttpWebRequest)
            request.Method = "GET"
            request.ContentType = "application/json"
            request.Headers.Add("Authorization", "Bearer " & TxtToken.Text)

            ' GetResponse throws WebException for error status codes such as 401, so the gateway's
            ' error body is read in the handler below instead.
            Dim reader As New StreamReader(request.GetResponse().GetResponseStream())

            responseText = reader.ReadToEnd()
            reader.Close()
            MessageBox.Show(responseText, programname)

        Catch ex As System.Net.WebException
            ' With no response at all, such as a DNS failure or timeout, ex.Response is Nothing.
            ' Reading it then fails, and the original WebException goes to ErrorLog.
            Using response As WebResponse = ex.Response
                ' This branch runs when the server replied with an error status; the gateway's
                ' error text is shown in place of the balance.
                Try
                    Using data As Stream = response.GetResponseStream
                        Using reader = New StreamReader(data)
                            responseText = reader.ReadToEnd()
                        End Using
                    End Using
                    MessageBox.Show(responseText, programname)
                Catch exp As Exception
                    ErrorLog(ex.ToString, "BtnTestToken_Click", "FrmSetting", 1)
                End Try
            End Using

        Catch exp As Exception
            ' Non-network failures, such as a missing GatewayUrl setting, are logged here.
            ErrorLog(exp.ToString, "BtnTestToken_Click", "FrmSetting", 1)

        End Try
    End Sub




    ''' <summary>
    ''' Validates the fields, then writes all thirteen encoded values; nothing is written until
    ''' every check passes.
    ''' </summary>
    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        Try
            If TxtHost.Text.Trim = "" Then MessageBox.Show("Please enter host", programname) : TxtHost.Focus() : Exit Sub
            If TxtPort.Text.Trim = "" Then MessageBox.Show("Please enter port", programname) : TxtPort.Focus() : Exit Sub
            If TxtDataBase.Text.Trim = "" Then MessageBox.Show("Please enter database", programname) : TxtDataBase.Focus() : Exit Sub
            If TxtUserName.Text.Trim = "" Then MessageBox.Show("Please enter user name", programname) : TxtUserName.Focus() : Exit Sub
            If TxtPassword.Text.Trim = "" Then MessageBox.Show("Please enter password", programname) : TxtPassword.Focus() : Exit Sub
            ' Status values and counts are required; the token and sender name have no checks and
            ' are saved even when empty.
            If TxtNotSentVal.Text.Trim = "" Then MessageBox.Show("Please enter not sent (status) value", programname) : TxtNotSentVal.Focus() : Exit Sub
            If TxtSuccessSent.Text.Trim = "" Then MessageBox.Show("Please enter sucess sent value", programname) : TxtSuccessSent.Focus() : Exit Sub
            If TxtTrySentCount.Text.Trim = "" Then MessageBox.Show("Please enter try to send count", programname) : TxtTrySentCount.Focus() : Exit Sub
            If TxtThreadCount.Text.Trim = "" Then MessageBox.Show("Please enter thread count", programname) : TxtThreadCount.Focus() : Exit Sub


            ' IsNumeric accepts forms like "1.5" or "-3", so only non-numeric text is rejected.
            If Not IsNumeric(TxtNotSentVal.Text.Trim) Then MessageBox.Show("Please enter not sent (status) as numeric value", programname) : TxtNotSentVal.Focus() : Exit Sub
            If Not IsNumeric(TxtSuccessSent.Text.Trim) Then MessageBox.Show("Please enter sucess sent (status) as numeric value", programname) : TxtSuccessSent.Focus() : Exit Sub

            If Not IsNumeric(TxtTrySentCount.Text.Trim) Then MessageBox.Show("Please enter try to send count as numeric value", programname) : TxtTrySentCount.Focus() : Exit Sub
            If Not IsNumeric(TxtThreadCount.Text.Trim) Then MessageBox.Show("Please enter thread count as numeric value", programname) : TxtThreadCount.Focus() : Exit Sub

            ' Only the retry count is capped: "100" passes, "150" is rejected; the thread count
            ' has no upper bound here.
            If Val(TxtTrySentCount.Text.Trim) > 100 Then MessageBox.Show("Please enter try to thread count less than or equal 100", programname) : TxtTrySentCount.Focus() : Exit Sub


            ' Delivery status fields are checked after the count cap, so an over-limit retry count
            ' is reported first.
            If TxtDeliveredValue.Text.Trim = "" Then MessageBox.Show("Please enter delivered (status) value", programname) : TxtDeliveredValue.Focus() : Exit Sub
            If TxtNotDeliveredVal.Text.Trim = "" Then MessageBox.Show("Please enter not delivered (status) value", programname) : TxtNotDeliveredVal.Focus() : Exit Sub

            If Not IsNumeric(TxtDeliveredValue.Text.Trim) Then MessageBox.Show("Please enter delivered (status) as numeric value", programname) : TxtDeliveredValue.Focus() : Exit Sub
            If Not IsNumeric(TxtNotDeliveredVal.Text.Trim) Then MessageBox.Show("Please enter not delivered (status) as numeric value", programname) : TxtNotDeliveredVal.Focus() : Exit Sub

            Dim startUp As String
            startUp = Application.StartupPath
            ' StartupPath normally lacks a trailing backslash; adding one keeps the file name from
            ' fusing with the folder name.
            If Not startUp.EndsWith("\") Then startUp += "\"

            Dim s As New IniFile(startUp & "Startup.ini")

            ' Keys 1 to 13 must match the reads in FrmSetting_Load; each value is encoded
            ' separately with the same PassToEncrypt.
            s.WriteValue("info1", "1", EncodeString(TxtHost.Text, PassToEncrypt))
            s.WriteValue("info1", "2", EncodeString(TxtPort.Text, PassToEncrypt))
            s.WriteValue("info1", "3", EncodeString(TxtDataBase.Text, PassToEncrypt))
            s.WriteValue("info1", "4", EncodeString(TxtUserName.Text, PassToEncrypt))
            s.WriteValue("info1", "5", EncodeString(TxtPassword.Text, PassToEncrypt))
            s.WriteValue("info1", "6", EncodeString(TxtNotSentVal.Text, PassToEncrypt))
            s.WriteValue("info1", "7", EncodeString(TxtSuccessSent.Text, PassToEncrypt))
            s.WriteValue("info1", "8", EncodeString(TxtTrySentCount.Text, PassToEncrypt))
            s.WriteValue("info1", "9", EncodeString(TxtThreadCount.Text, PassToEncrypt))
            s.WriteValue("info1", "10", EncodeString(TxtToken.Text, PassToEncrypt))
            s.WriteValue("info1", "11", EncodeString(TxtSenderName.Text, PassToEncrypt))
            s.WriteValue("info1", "12", EncodeString(TxtDeliveredValue.Text, PassToEncrypt))
            s.WriteValue("info1", "13", EncodeString(TxtNotDeliveredVal.Text, PassToEncrypt))

            MessageBox.Show("Save setting successfully", programname)

        Catch ex As Exception
            ErrorLog(ex.ToString, "BtnSave_Click", "FrmSetting", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the boxes from Startup.ini when it exists; otherwise the fields keep their designer
    ''' values.
    ''' </summary>
    Private Sub FrmSetting_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim startUp As String
            startUp = Application.StartupPath
            If Not startUp.EndsWith("\") Then startUp += "\"
            ' The file is only read here, never created, so a first run shows an empty form until
            ' the user saves.
            If File.Exists(startUp & "Startup.ini") Then

                Dim s As New IniFile(startUp & "Startup.ini")
                ' Decoding uses the same PassToEncrypt as saving; a file written with another key
                ' or edited by hand may fail and reach the Catch, leaving later boxes unfilled.
                TxtHost.Text = DecodeString(s.ReadValue("info1", "1"), PassToEncrypt)
                TxtPort.Text = DecodeString(s.ReadValue("info1", "2"), PassToEncrypt)
                TxtDataBase.Text = DecodeString(s.ReadValue("info1", "3"), PassToEncrypt)
                TxtUserName.Text = DecodeString(s.ReadValue("info1", "4"), PassToEncrypt)
                TxtPassword.Text = DecodeString(s.ReadValue("info1", "5"), PassToEncrypt)

                TxtNotSentVal.Text = DecodeString(s.ReadValue("info1", "6"), PassToEncrypt)
                TxtSuccessSent.Text = DecodeString(s.ReadValue("info1", "7"), PassToEncrypt)
                TxtTrySentCount.Text = DecodeString(s.ReadValue("info1", "8"), PassToEncrypt)
                TxtThreadCount.Text = DecodeString(s.ReadValue("info1", "9"), PassToEncrypt)
                TxtToken.Text = DecodeString(s.ReadValue("info1", "10"), PassToEncrypt)
                TxtSenderName.Text = DecodeString(s.ReadValue("info1", "11"), PassToEncrypt)

                TxtDeliveredValue.Text = DecodeString(s.ReadValue("info1", "12"), PassToEncrypt)
                TxtNotDeliveredVal.Text = DecodeString(s.ReadValue("info1", "13"), PassToEncrypt)
            End If
        Catch ex As Exception
            ErrorLog(ex.ToString, "FrmSetting_Load", "FrmSetting", 1)
        End Try
    End Sub


End Class
