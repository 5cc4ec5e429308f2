' Runs against the site that ./run.sh starts on 127.0.0.1:8080, with its database on port 3307.
Public Class PrintPageTests
    ''' <summary>
    ''' One shared client for every test; the 20-second timeout makes a request that gets no answer
    ''' throw instead of hanging, which WaitForPage depends on.
    ''' </summary>
    Private Shared ReadOnly Site As New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:8080/"), .Timeout = TimeSpan.FromSeconds(20)}
    ''' <summary>
    ''' Climbs four folders up from the test output directory to reach src, the site root whose
    ''' Web.config and App_Data these tests read and edit directly.
    ''' </summary>
    Private Shared ReadOnly SitePath As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../src"))
    Private Shared ReadOnly LogPath As String = Path.Combine(SitePath, "App_Data/ErrorLog.txt")
    ''' <summary>
    ''' Bank is sent as S%26B so the page receives the ampersand as data and the receipt test can
    ''' check it comes back HTML-encoded.
    ''' </summary>
    Private Const Receipt As String = "ReqType=KioskReceipt&RefNo=R1&TransferDate=16/12/2026&CurrencyCode=INR&TotalFee=500&CardType=VISA&Bank=S%26B&TxnId=T9&Doctor=Rao&Session=AM&Token=4&Regfee=100&Consfee=400&Total=500&PatientNo=P77"

    Private Shared Function GetPage(ByVal query As String) As String
        ' Blocking on Result wraps any failure, including a timeout, in an AggregateException.
        Return Site.GetStringAsync("TV_TVPrint.aspx?" & query).Result
    End Function

    ' The page method's answer, "d", as a string: Nothing when it is null.
    Private Shared Function PostToken(ByVal json As String) As String
        ' The JSON body's property names tkn and typ are the page method's parameter names.
        Dim response = Site.PostAsync("TV_TVPrint.aspx/TokenPrintAsync", New StringContent(json, Text.Encoding.UTF8, "application/json")).Result
        ' ASP.NET page methods wrap their return value in a "d" property; GetString gives Nothing
        ' for a JSON null.
        Return Text.Json.JsonDocument.Parse(response.Content.ReadAsStringAsync().Result).RootElement.GetProperty("d").GetString()
    End Function

    Private Shared Function LogLength() As Long
        ' Zero when the log does not exist yet, so a first logged failure still counts as growth.
        Return If(File.Exists(LogPath), New FileInfo(LogPath).Length, 0)
    End Function

    ' Asks for the page until it holds the text while the site restarts on a changed Web.config;
    ' a request that meets the application as it unloads gets no answer and times out.
    Private Shared Function WaitForPage(ByVal query As String, ByVal text As String) As String
        ' If all tries fail, the caller gets an empty string and its own assertion fails.
        Dim page As String = ""
        ' Up to five tries, each after a 2-second pause, so the restart gets at least 10 seconds
        ' to finish.
        For i As Integer = 1 To 5
            Threading.Thread.Sleep(2000)
            Try
                page = GetPage(query)
                If page.Contains(text) Then Exit For
            Catch ex As AggregateException
            End Try
        Next
        Return page
    End Function

    Private Shared Sub Sql(ByVal query As String, ByVal ParamArray values() As Object)
        ' Talks to the database directly, not through the site, so rows can be changed before a
        ' page is requested.
        Using connection As New MySqlConnector.MySqlConnection("Server=127.0.0.1;Port=3307;Database=hospital;User ID=kiosk;Password=kiosk"), command As New MySqlConnector.MySqlCommand(query, connection)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub TokenSlipIsFilledThenPrintedThenClosed()
        Dim page As String = GetPage("ReqType=Token&TokenNo=12&Type=RV&Name=Asha")
        Assert.Contains("<h3>City Hospital</h3>", page)
        Assert.Contains("<h4>Revisit</h4>", page)
        Assert.Contains("<h1>12</h1>", page)
        Assert.Matches("<div>\d\d/\d\d/\d{4} \d\d:\d\d:\d\d [AP]M</div>", page)
        Assert.Contains("<div>Kiosk Registered. Patient Name: Asha</div>", page)
        Dim printAt As Integer = page.IndexOf("window.print();")
        ' Checks that the print call comes before the delayed dialog close; if either script is
        ' missing, IndexOf gives -1 and the check fails.
        Assert.InRange(printAt, 0, page.IndexOf("dialog('close');},2000);") - 1)
    End Sub

    <Fact>
    Public Sub ReceiptIsFilledAndTxnTypePrintsVisitLinesAsZero()
        Dim page As String = GetPage(Receipt)
        Assert.Contains("<h3>City Hospital</h3>", page)
        Assert.Contains("<tr><td>Doctor</td><td>Dr.Rao</td></tr>", page)
        Assert.Contains("<tr><td>Consultation Fee</td><td>400</td></tr>", page)
        Assert.Contains("<tr><td>Amount Paid</td><td>INR 500</td></tr>", page)
        Assert.Contains("<tr><td>Bank</td><td>S&amp;B</td></tr>", page)
        Assert.Contains("<tr><td>Transaction ID</td><td>T9</td></tr>", page)
        Assert.Contains("window.print();", page)

        ' With TxnType=OP, the Doctor and Consultation Fee lines print 0, while Total still prints
        ' 500.
        page = GetPage(Receipt & "&TxnType=OP")
        Assert.Contains("<tr><td>Doctor</td><td>0</td></tr>", page)
        Assert.Contains("<tr><td>Consultation Fee</td><td>0</td></tr>", page)
        Assert.Contains("<tr><td>Total</td><td>500</td></tr>", page)
    End Sub

    <Fact>
    Public Sub PageMethodAnswersWithTheSlipAndLogsOnlyAFailure()
        Dim before As Long = LogLength()
        Dim slip As String = PostToken("{""tkn"":""7"",""typ"":""NR""}")
        Assert.Contains("<h3>City Hospital</h3>", slip)
        Assert.Contains("<h4>New Registration</h4>", slip)
        Assert.Contains("<h1>NR - 7</h1>", slip)
        ' No unreplaced placeholder may remain in the slip.
        Assert.DoesNotContain("[KioskMessage]", slip)
        ' An unchanged log length shows that a successful call writes nothing to it.
        Assert.Equal(before, LogLength())

        ' A null token makes the method answer null, and the failure is logged.
        Assert.Null(PostToken("{""tkn"":null,""typ"":""NR""}"))
        Assert.True(LogLength() > before)
    End Sub

    <Fact>
    Public Sub TokenGenerateTypeSPrintsTheTokenAloneAndOthersPrefixTheType()
        ' Under the setting value S, type NR prints only the number with a generic Token heading.
        Dim page As String = GetPage("ReqType=Token&TokenNo=7&Type=NR")
        Assert.Contains("<h1>7</h1>", page)
        Assert.Contains("<h4>Token</h4>", page)

        Dim webConfig As String = Path.Combine(SitePath, "Web.config")
        Dim original As String = File.ReadAllText(webConfig)
        Try
            ' Replace changes every value="S" attribute, and the site restarts because Web.config
            ' changed.
            File.WriteAllText(webConfig, original.Replace("value=""S""", "value=""T"""))
            page = WaitForPage("ReqType=Token&TokenNo=7&Type=NR", "<h1>NR7</h1>")
            Assert.Contains("<h1>NR7</h1>", page)
            Assert.Contains("<h4>New Registration</h4>", page)
        Finally
            ' Restoring in Finally keeps the other tests on the original setting even when an
            ' assertion fails.
            File.WriteAllText(webConfig, original)
            WaitForPage("ReqType=Token&TokenNo=7&Type=NR", "<h1>7</h1>")
        End Try
    End Sub

    <Fact>
    Public Sub AddressJoinsOnlyTheColumnsThatAreNotNull()
        Try
            ' Only Address2 remains, so the page renders it directly followed by the phone text.
            Sql("UPDATE Hospital SET HospitalAddress1 = NULL, HospitalAddress3 = NULL, HospitalAddress4 = NULL")
            Assert.Contains("<div>Anna NagarPhone : 044-2626 1000<div class='clear'></div> Email : care@cityhospital.example</div>", GetPage("ReqType=Token&TokenNo=1&Type=RV"))
            ' With all four address lines null, a line break stands in for the address, and the
            ' phone label changes form.
            Sql("UPDATE Hospital SET HospitalAddress2 = NULL")
            Assert.Contains("<div><br/>Phone: 044-2626 1000 Email : care@cityhospital.example</div>", GetPage("ReqType=Token&TokenNo=1&Type=RV"))
        Finally
            ' Runs even after a failed assertion, so other tests see the full address again.
            Sql("UPDATE Hospital SET HospitalAddress1 = @p0, HospitalAddress2 = @p1, HospitalAddress3 = @p2, HospitalAddress4 = @p3", "12 Park Road", "Anna Nagar", "Chennai", "600040")
        End Try
    End Sub

    <Fact>
    Public Sub MissingTokenNoShowsPrintFailedAndLogs()
        Dim before As Long = LogLength()
        ' Omitting TokenNo takes the failure path: an error script instead of printing, plus a log
        ' entry.
        Dim page As String = GetPage("ReqType=Token&Type=RV")
        Assert.Contains("ShowError('Error','Print Failed ');", page)
        Assert.DoesNotContain("window.print();", page)
        Assert.True(LogLength() > before)
    End Sub

    <Fact>
    Public Sub UnknownReqTypeRendersNoSlip()
        ' Lower-case token is not treated as Token, so the print area is left empty.
        Dim page As String = GetPage("ReqType=token&TokenNo=1&Type=RV")
        Assert.Contains("<div id=""PrintAreaDiv""></div>", page)
        Assert.DoesNotContain("window.print();", page)
    End Sub
End Class
