Imports TaqnyatSystemSettings

''' <summary>
''' FrmSetting's jobs, driven under Xvfb as a user drives them, then the rules they rest on.
''' </summary>
Public Class SettingsTests
    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test begins from the state StartClean
    ''' leaves, with no settings file written by an earlier test.
    ''' </summary>
    Public Sub New()
        StartClean()
    End Sub

    <Fact>
    Public Sub OpenShowsNothingWithoutAFileAndTheSavedValuesAfterASave()
        ' With no settings file, every field in Fields opens empty.
        Using form As FrmSetting = OpenSettings()
            Assert.All(Fields, Sub(name) Assert.Equal("", Field(form, name).Text))
        End Using
        SaveSettings(Settings)
        ' The written file must not contain the text "taqnyat" anywhere.
        Assert.DoesNotContain("taqnyat", File.ReadAllText(SettingsFile))
        Using form As FrmSetting = OpenSettings()
            ' A fresh window reads the file back, and the fields, taken in Fields order, match
            ' Settings one for one.
            Assert.Equal(Settings, Fields.Select(Function(name) Field(form, name).Text))
        End Using
    End Sub

    <Fact>
    Public Sub SaveStopsAtTheFirstFailingCheckAndWritesNothing()
        ' Each case: the field that is made wrong, its value, the message and the field that gets the focus.
        Dim cases = {
            ({"TxtHost", "", "Please enter host"}),
            ({"TxtThreadCount", "", "Please enter thread count"}),
            ({"TxtNotSentVal", "x", "Please enter not sent (status) as numeric value"}),
            ({"TxtTrySentCount", "101", "Please enter try to thread count less than or equal 100"}),
            ({"TxtDeliveredValue", " ", "Please enter delivered (status) value"}),
            ({"TxtNotDeliveredVal", "x", "Please enter not delivered (status) as numeric value"})}
        Using form As FrmSetting = OpenSettings()
            For Each [case] In cases
                ' Each round refills every field with valid values, so the case's own field is the
                ' first and only wrong one before TxtNotDeliveredVal.
                Type(form, Settings)
                ' A later field is wrong as well, so only the first failing check may speak.
                Field(form, "TxtNotDeliveredVal").Text = If([case](0) = "TxtNotDeliveredVal", [case](1), "")
                Field(form, [case](0)).Text = [case](1)
                ' Click returns the messages the click showed; expecting exactly one proves that
                ' no later check also reported.
                Assert.Equal({[case](2)}, Click(form, "BtnSave"))
                ' The failing field gets the focus, so the user lands where the fix is needed.
                Assert.Same(Field(form, [case](0)), form.ActiveControl)
                ' A failed check leaves nothing on disk, not even a partial file.
                Assert.False(File.Exists(SettingsFile))
            Next
            Type(form, Settings)
            ' 101 was refused above and 100 is accepted here, so the limit for TxtTrySentCount is
            ' inclusive.
            Field(form, "TxtTrySentCount").Text = "100"
            Assert.Equal({"Save setting successfully"}, Click(form, "BtnSave"))
        End Using
    End Sub

    <Fact>
    Public Sub TestConnectionReadsSmsQOrLogsTheError()
        Using form As FrmSetting = OpenSettings()
            Type(form, Settings)
            Assert.Equal({"Connected to Oracle Database successfully"}, Click(form, "BtnTestConn"))
            Field(form, "TxtPassword").Text = "wrong"
            ' A refused login shows no message; the error goes only to the day's log.
            Assert.Empty(Click(form, "BtnTestConn"))
            Dim log As String = File.ReadAllText(DayFile("Log"))
            Assert.Contains("Error Module: BtnTestConn_Click", log)
            Assert.Contains("password authentication failed", log)
            Field(form, "TxtDataBase").Text = ""
            ' An empty database is caught by a check and shown as a message, without being logged
            ' as a connection error.
            Assert.Equal({"Please enter database"}, Click(form, "BtnTestConn"))
        End Using
    End Sub

    <Fact>
    Public Sub TestTokenShowsTheGatewaysAnswer()
        Using form As FrmSetting = OpenSettings()
            ' Its group box is hidden from users; shown here so that its button can be clicked.
            Field(form, "GroupBox2").Visible = True
            Assert.Equal({"Please enter taqnyast token"}, Click(form, "BtnTestToken"))
            Field(form, "TxtToken").Text = KnownToken
            ' Single requires exactly one message, and a known token gets status 200 with a
            ' balance.
            Assert.StartsWith("{""statusCode"":200,""balance"":", Click(form, "BtnTestToken").Single())
            Field(form, "TxtToken").Text = "unknown-token"
            Assert.Equal({"{""statusCode"":401,""message"":""Unknown token""}"}, Click(form, "BtnTestToken"))
            ' A gateway out of reach gives no answer: the failure is logged, the window stays.
            PointGatewayAt("http://127.0.0.1:1/")
            Try
                Assert.Empty(Click(form, "BtnTestToken"))
            Finally
                ' The gateway is restored even if the assertion fails, so that later tests are not
                ' pointed at an unreachable port.
                PointGatewayAt(GatewayUrl)
            End Try
            Assert.Contains("Error Module: BtnTestToken_Click", File.ReadAllText(DayFile("Log")))
        End Using
    End Sub

    <Fact>
    Public Sub ExitClosesTheWindow()
        Dim form As FrmSetting = OpenSettings()
        Assert.Empty(Click(form, "BtnExit"))
        ' Exit disposes the window itself, which is why this test has no Using block.
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub IniFileKeepsSectionsApartAndValuesWhole()
        Dim ini As New IniFile(SettingsFile)
        ' A key that has never been written reads as an empty string, not Nothing.
        Assert.Equal("", ini.ReadValue("info1", "1"))
        ini.WriteValue("other", "1", "a=b")
        ini.WriteValue("info1", "1", "x")
        ini.WriteValue("info1", "1", "YQ==")
        ini.WriteValue("other", "2", "c")
        Assert.Equal("YQ==", ini.ReadValue("info1", "1"))
        Assert.Equal("a=b", ini.ReadValue("other", "1"))
        Assert.Equal("c", ini.ReadValue("other", "2"))
        Assert.Equal("", ini.ReadValue("info1", "2"))
        Assert.Equal("", ini.ReadValue("missing", "1"))
        ' Five lines are left: [other], 1=a=b, 2=c, [info1] and 1=YQ==. Overwriting replaced "x"
        ' in place, and key 2 joined its existing section.
        Assert.Equal(5, File.ReadAllLines(SettingsFile).Length)
    End Sub

    <Fact>
    Public Sub AValueThatFailsToDecryptReadsAsEmpty()
        Dim ini As New IniFile(SettingsFile)
        ' These raw values skip encoding. This one is valid Base64 but does not decrypt, so it
        ' shows as empty.
        ini.WriteValue("info1", "1", "bm90IGVuY3J5cHRlZA==")
        ini.WriteValue("info1", "2", EncodeString("5432", PassToEncrypt))
        ' Text that is not Base64 also reads as empty, and the window still opens.
        ini.WriteValue("info1", "3", "not Base64")
        Using form As FrmSetting = OpenSettings()
            Assert.Equal("", Field(form, "TxtHost").Text)
            Assert.Equal("5432", Field(form, "TxtPort").Text)
            Assert.Equal("", Field(form, "TxtDataBase").Text)
        End Using
        Assert.Contains("Error Module: DecodeString", File.ReadAllText(DayFile("Log")))
        ' The service's DecodeString also turns the same undecryptable value into an empty string.
        Assert.Equal("", New TaqnyatServiceSendSMS1.SendSMS().DecodeString("bm90IGVuY3J5cHRlZA==", PassToEncrypt))
    End Sub
End Class
