<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the gateway stand-in on a free local port, named in this test domain's
''' config file before anything reads it; SMS_Q in the PostgreSQL that stubs/setup.sh makes; and
''' the settings window driven as a user drives it, each message box read and closed.
''' </summary>
Public Module Fixture
    Public Const KnownToken As String = "known-token"
    Public Const Database As String = "User Id=taqnyat;Password=taqnyat;Data Source=127.0.0.1:5432/taqnyat;Pooling=false;"
    ' The window's fields in their order, and what a user types into them.
    Public ReadOnly Fields As String() = {"TxtHost", "TxtPort", "TxtDataBase", "TxtUserName", "TxtPassword", "TxtNotSentVal", "TxtSuccessSent", "TxtTrySentCount", "TxtThreadCount", "TxtDeliveredValue", "TxtNotDeliveredVal"}
    Public ReadOnly Settings As String() = {"127.0.0.1", "5432", "taqnyat", "taqnyat", "taqnyat", "0", "1", "3", "10", "2", "3"}
    ' The settings window keeps Startup.ini beside the test host; the service and both logs use
    ' the tests' own folder.
    Public ReadOnly SettingsFile As String = Path.Combine(Application.StartupPath, "Startup.ini")
    Public ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly GatewayUrl As String = StartGateway()

    Private Function StartGateway() As String
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim url As String = "http://127.0.0.1:" & port & "/"
        PointGatewayAt(url)
        Call New Threading.Thread(Sub() SmsGateway.Gateway.Main({port.ToString(), KnownToken})) With {.IsBackground = True}.Start()
        Threading.Thread.Sleep(500)
        Return url
    End Function

    Public Sub PointGatewayAt(ByVal url As String)
        Dim configFile As String = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
        Dim config As XDocument = XDocument.Load(configFile)
        config.Root.Elements("appSettings").Remove()
        config.Root.AddFirst(<appSettings><add key="GatewayUrl" value=<%= url %>/></appSettings>)
        config.Save(configFile)
        ' Mono read the config file before the first test: have it read the file again.
        Dim configSystem As Object = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        configSystem.GetType().GetField("cfg", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(configSystem, Nothing)
    End Sub

    ''' <summary>Empties SMS_Q and removes the settings and log files that the last test left.</summary>
    Public Sub StartClean()
        Execute("DELETE FROM SMS_Q")
        For Each leftOver In Directory.GetFiles(Folder, "*Log*.txt").Concat({SettingsFile, Path.Combine(Folder, "Startup.ini")})
            File.Delete(leftOver)
        Next
    End Sub

    Public Sub Execute(ByVal sql As String, ParamArray values As Object())
        Using connection As New OracleConnection(Database), command As New OracleCommand(sql, connection)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.Add("p" & i, values(i))
            Next
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Queues a message as the system that feeds SMS_Q does; its body names the row.</summary>
    Public Sub Queue(ByVal body As String, ByVal mobile As String, ByVal token As String, Optional ByVal status As Integer = 0, Optional ByVal priority As Integer = 1, Optional ByVal messageId As String = Nothing)
        Execute("INSERT INTO SMS_Q (MOBILE_NUMBER, SMS_BODY, SENDER, TOKEN, STATUS, PRIORITY, MESSAGEID) VALUES (:mobile, :body, 'Sender', :token, :status, :priority, :messageId)",
                mobile, body, token, status, priority, If(CObj(messageId), DBNull.Value))
    End Sub

    Public Function Row(ByVal body As String) As DataRow
        Dim table As New DataTable
        Using connection As New OracleConnection(Database)
            connection.Open()
            Dim adapter As New OracleDataAdapter("SELECT * FROM SMS_Q WHERE SMS_BODY = :body", connection)
            adapter.SelectCommand.Parameters.Add("body", body)
            adapter.Fill(table)
        End Using
        Return table.Rows(0)
    End Function

    Public Function DayFile(ByVal name As String) As String
        Return Path.Combine(Folder, name & DateTime.Now.Year & DateTime.Now.Month.ToString("00") & DateTime.Now.Day.ToString("00") & ".txt")
    End Function

    ''' <summary>Runs what a click does; returns the text of each message box it showed, closed.</summary>
    Public Function Messages(ByVal action As Action) As List(Of String)
        Dim shown As New List(Of String)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                           shown.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                                           box.Close()
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return shown
    End Function

    Public Function OpenSettings() As TaqnyatSystemSettings.FrmSetting
        Dim form As New TaqnyatSystemSettings.FrmSetting()
        form.Show()
        Return form
    End Function

    Public Function Field(ByVal form As Form, ByVal name As String) As Control
        Return form.Controls.Find(name, True).Single()
    End Function

    Public Function Click(ByVal form As Form, ByVal button As String) As List(Of String)
        Return Messages(Sub() CType(Field(form, button), Button).PerformClick())
    End Function

    Public Sub Type(ByVal form As Form, ByVal values As String())
        For i As Integer = 0 To Fields.Length - 1
            Field(form, Fields(i)).Text = values(i)
        Next
    End Sub

    Public Sub SaveSettings(ByVal values As String())
        Using form As TaqnyatSystemSettings.FrmSetting = OpenSettings()
            Type(form, values)
            Assert.Equal({"Save setting successfully"}, Click(form, "BtnSave"))
        End Using
    End Sub

    ''' <summary>
    ''' Saves the settings through the window and moves Startup.ini to the service's folder, where
    ''' it stands when both programs are installed in one folder.
    ''' </summary>
    Public Sub SaveServiceSettings(ByVal values As String())
        SaveSettings(values)
        File.Move(SettingsFile, Path.Combine(Folder, "Startup.ini"))
    End Sub
End Module
