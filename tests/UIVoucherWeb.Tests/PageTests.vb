' Tests of FrmGBA2Voucher as it is served by ./run.sh (nginx, fastcgi-mono-server4, the SQL Server stand-in, PostgreSQL):
' each GETs the page and posts it back as a browser does, after the sample rows are loaded afresh.
Public Class PageTests
    Private Const PAGE As String = "http://127.0.0.1:8080/FrmGBA2Voucher.aspx"
    Private Const PG As String = "Host=127.0.0.1;Username=voucher;Password=voucher;Database=voucher"
    ''' <summary>
    ''' One shared client is used for every request of every test.
    ''' </summary>
    Private Shared ReadOnly Client As New HttpClient()

    ''' <summary>
    ''' xUnit makes a new instance for each test, so sample.sql is run again before every test. The
    ''' folders are searched upward from the build output. If no ancestor holds stubs/sample.sql,
    ''' myDir becomes Nothing and the loop throws.
    ''' </summary>
    Public Sub New()
        Dim myDir As New IO.DirectoryInfo(AppContext.BaseDirectory)
        While Not IO.File.Exists(IO.Path.Combine(myDir.FullName, "stubs", "sample.sql"))
            myDir = myDir.Parent
        End While
        Execute(IO.File.ReadAllText(IO.Path.Combine(myDir.FullName, "stubs", "sample.sql")))
    End Sub

    <Fact>
    Public Sub ListShowsTheYearsRowsWithRocDates()
        Dim myRows = GridRows(GetPage("AcmYear=115"))
        Assert.Equal({"文具轉正", "碳粉", "文具", "第三期", "第二期"}, Memos(myRows))
        Assert.Equal({"G01", "115/02/02", "A115001"}, Cells(myRows(0)).Take(3))
        ' ASP.NET joins naming-container IDs with "$", so a row's input is found by the end of its
        ' name.
        Assert.Equal("115/01/11", Inputs(myRows(2)).First(Function(i) i.Key.EndsWith("$txtacvExchMakeDate")).Value)
    End Sub

    <Fact>
    Public Sub GroupShowsItsTotals()
        Dim myHtml As String = GetPage("AcmYear=115&GroupNo=G01")
        Assert.Equal("3,000", LabelText(myHtml, "LBPayTotal"))
        Assert.Equal("800", LabelText(myHtml, "LBOffsetTotal"))
        Assert.Equal("200", LabelText(myHtml, "LBPayBackTotal"))
    End Sub

    <Fact>
    Public Sub PagerShowsTheNextPage()
        Dim myHtml As String = GetPage("AcmYear=115")
        ' PagerTarget finds the control behind the link "2", and PostBack sends that control as
        ' __EVENTTARGET instead of pressing BtnSave.
        Assert.Equal({"第一期", "高鐵票轉正", "住宿費", "高鐵票"}, Memos(GridRows(PostBack("AcmYear=115", myHtml, Nothing, PagerTarget(myHtml, 2)))))
    End Sub

    <Fact>
    Public Sub SaveWritesTheChangedRow()
        Dim myHtml As String = GetPage("AcmYear=115")
        Dim myAnswer As String = PostBack("AcmYear=115", myHtml, New Dictionary(Of String, String) From {
            {RowField(myHtml, "碳粉", "TBdgAccNo"), "N115002"}, {RowField(myHtml, "碳粉", "txtacvExchMakeDate"), "115/05/01"}})
        Assert.Equal("已儲存", Alert(myAnswer))
        ' The page is fetched again, so the values must come back from the database, not from the
        ' posted form.
        Dim myRow = Inputs(GridRows(GetPage("AcmYear=115")).First(Function(r) Cells(r)(7) = "碳粉"))
        Assert.Contains("N115002", myRow.Values)
        Assert.Contains("115/05/01", myRow.Values)
        ' Scalar goes straight to PostgreSQL, so this SQL uses PostgreSQL's || and not T-SQL's +.
        Assert.Equal("N115002 115/05/01", Scalar("SELECT acvExchNo || ' ' || acvExchMakeDate FROM ActPayVisa WHERE acmYear = 115 AND acpPayNo = 2"))
    End Sub

    <Fact>
    Public Sub FiltersNarrowTheList()
        Dim myCases As New Dictionary(Of String, String()) From {
            {"AcmYear=115&ExchNoState=1", {"文具轉正", "碳粉", "第二期", "第一期", "住宿費"}},
            {"AcmYear=115&ExchNoState=2", {"文具", "第三期", "高鐵票轉正", "高鐵票"}},
            {"AcmYear=115&OulCode=115:O11", {"第二期", "高鐵票轉正", "高鐵票"}},
            {"AcmYear=115&OulCode=114:O11", {}},
            {"AcmYear=115&BDate=2026/02/01&EDate=2026/02/28", {"文具轉正", "住宿費", "高鐵票"}},
            {"AcmYear=115&GroupNo=G01", {"文具轉正", "碳粉", "文具"}},
            {"AcmYear=115&PayName=李", {"高鐵票轉正", "住宿費", "高鐵票"}},
            {"AcmYear=115&payMoney=5000", {"第一期"}},
            {"AcmYear=115&payMoney=200", {"文具轉正"}},
            {"AcmYear=104", {"海報"}}}
        For Each myCase In myCases
            ' SequenceEqual also checks the order. The query is the failure message, so a failing
            ' case names itself.
            Assert.True(myCase.Value.SequenceEqual(Memos(GridRows(GetPage(myCase.Key)))), myCase.Key)
        Next
        ' no AcmYear: this ROC year
        Assert.Equal(Memos(GridRows(GetPage("AcmYear=" & (Date.Today.Year - 1911)))), Memos(GridRows(GetPage(""))))
    End Sub

    <Fact>
    Public Sub GridTurnsWesternDatesToRocAndLeavesRocDates()
        Dim myRow As String = GridRows(GetPage("AcmYear=115&ExchNo=W115003")).Single()
        Assert.Equal("115/02/14", Cells(myRow)(1))
        Dim myInputs = Inputs(myRow)
        Assert.Equal("115/02/13", myInputs.First(Function(i) i.Key.EndsWith("$txtacvExchMakeDate")).Value)
        Assert.Equal("115/02/14", myInputs.First(Function(i) i.Key.EndsWith("$txtacvExchPassDate")).Value)
    End Sub

    <Fact>
    Public Sub SaveWritesEachRowToItsTableAndColumns()
        Dim myHtml As String = GetPage("AcmYear=115")
        Assert.Equal("已儲存", Alert(PostBack("AcmYear=115", myHtml, New Dictionary(Of String, String) From {
            {RowField(myHtml, "文具轉正", "TBdgAccNo"), "N115011"}, {RowField(myHtml, "文具轉正", "TBdgOffSetAccNo"), "N115011B"},
            {RowField(myHtml, "文具", "TBdgAccNo"), ""}})))
        ' an offset row goes to ActPayVisa1, both numbers, the acvExch* columns too from year 105 on
        Assert.Equal("N115011 N115011B N115011 N115011B", Scalar("SELECT acvWExchNo || ' ' || acvWExchNo1 || ' ' || acvExchNo || ' ' || acvExchNo1 FROM ActPayVisa1 WHERE acpPayNo = 1"))
        ' an emptied number clears the number and both TranIDs
        Assert.Equal("0", Scalar("SELECT count(*) FROM ActPayVisa WHERE acpPayNo = 1 AND acmYear = 115 AND coalesce(acvWExchNo, acvWTranID, acvExchNo, acvTranID) IS NOT NULL"))
        ' an untouched row is not written: its acvExchNo would have taken acvWExchNo
        Assert.Equal("", Scalar("SELECT coalesce(acvExchNo, '') FROM ActPayVisa WHERE acmYear = 115 AND acpPayNo = 7"))
        ' before year 105 only the acvWExch* columns
        myHtml = GetPage("AcmYear=104")
        Assert.Equal("已儲存", Alert(PostBack("AcmYear=104", myHtml, New Dictionary(Of String, String) From {{RowField(myHtml, "海報", "TBdgAccNo"), "N104001"}})))
        Assert.Equal("N104001 E104001", Scalar("SELECT acvWExchNo || ' ' || acvExchNo FROM ActPayVisa WHERE acmYear = 104"))
    End Sub

    <Fact>
    Public Sub SaveRollsBackAllOnADatabaseError()
        Dim myHtml As String = GetPage("AcmYear=115")
        Dim myAnswer As String = PostBack("AcmYear=115", myHtml, New Dictionary(Of String, String) From {
            {RowField(myHtml, "碳粉", "TBdgAccNo"), "N115002"}, {RowField(myHtml, "第二期", "TBdgAccNo"), New String("9"c, 30)}})
        Assert.Contains("value too long for type character varying(20)", Alert(myAnswer))
        ' The 碳粉 row was valid, but its number is still empty, so its write was undone along with
        ' the failing row.
        Assert.Equal("", Scalar("SELECT coalesce(acvWExchNo, '') FROM ActPayVisa WHERE acmYear = 115 AND acpPayNo = 2"))
    End Sub

    <Fact>
    Public Sub PagerPastTheLastPageShowsTheLastPage()
        Dim myHtml As String = GetPage("AcmYear=115")
        ' Rows are deleted after the first page was fetched, so the posted view state still offers
        ' a page 2 that the data no longer fills.
        Execute("DELETE FROM ActPayVisa WHERE acmYear = 115 AND acpPayNo >= 4")
        Assert.Equal({"文具轉正", "碳粉", "文具", "高鐵票轉正", "高鐵票"}, Memos(GridRows(PostBack("AcmYear=115", myHtml, Nothing, PagerTarget(myHtml, 2)))))
    End Sub

    Private Shared Function GetPage(ByVal parQuery As String) As String
        ' Result blocks until the response arrives. The tests are synchronous, so there is no
        ' await.
        Return Client.GetStringAsync(PAGE & "?" & parQuery).Result
    End Function

    ' posts the form back with its fields, some changed: through BtnSave, or as parTarget's __doPostBack
    Private Shared Function PostBack(ByVal parQuery As String, ByVal parHtml As String, ByVal parChanges As Dictionary(Of String, String), Optional ByVal parTarget As String = Nothing) As String
        ' Every input of the page is posted, including the hidden __VIEWSTATE and
        ' __EVENTVALIDATION, so ASP.NET takes the request as a postback of that page.
        Dim myFields As Dictionary(Of String, String) = Inputs(parHtml)
        If parChanges IsNot Nothing Then
            For Each myChange In parChanges
                myFields(myChange.Key) = myChange.Value
            Next
        End If
        ' Submit inputs are dropped by Inputs, so only the one button or event target set here
        ' reaches the server.
        If parTarget Is Nothing Then myFields("BtnSave") = "儲存" Else myFields("__EVENTTARGET") = parTarget
        Dim myAnswer As HttpResponseMessage = Client.PostAsync(PAGE & "?" & parQuery, New FormUrlEncodedContent(myFields)).Result
        Dim myHtml As String = myAnswer.Content.ReadAsStringAsync().Result
        ' The response body is the assert message, so a server error page shows up in the test
        ' output.
        Assert.True(myAnswer.IsSuccessStatusCode, myHtml)
        Return myHtml
    End Function

    ' the name and value of each text and hidden input
    Private Shared Function Inputs(ByVal parHtml As String) As Dictionary(Of String, String)
        Dim myInputs As New Dictionary(Of String, String)
        For Each myTag As Match In Regex.Matches(parHtml, "<input [^>]*>")
            ' Posting every submit button would look to ASP.NET like several clicks, so each is
            ' skipped. An input without a value gets "", and a repeated name keeps the last value.
            If myTag.Value.Contains("type=""submit""") Then Continue For
            Dim myValue As Match = Regex.Match(myTag.Value, " value=""([^""]*)""")
            myInputs(Regex.Match(myTag.Value, " name=""([^""]*)""").Groups(1).Value) = Net.WebUtility.HtmlDecode(myValue.Groups(1).Value)
        Next
        Return myInputs
    End Function

    Private Shared Function GridRows(ByVal parHtml As String) As List(Of String)
        ' Only rows holding a TBdgAccNo input are kept. This drops header and pager rows, since
        ' they have no such input.
        Return Regex.Matches(parHtml, "<tr>(.*?)</tr>", RegexOptions.Singleline).Select(Function(m) m.Groups(1).Value).Where(Function(r) r.Contains("TBdgAccNo")).ToList()
    End Function

    Private Shared Function Cells(ByVal parRow As String) As List(Of String)
        ' Tags inside a cell are stripped and entities decoded, so a cell gives its plain text.
        ' Memos and RowField take index 7 as the memo column.
        Return Regex.Matches(parRow, "<td>(.*?)</td>", RegexOptions.Singleline).Select(Function(m) Net.WebUtility.HtmlDecode(Regex.Replace(m.Groups(1).Value, "<[^>]*>", "")).Trim()).ToList()
    End Function

    Private Shared Function Memos(ByVal parRows As List(Of String)) As String()
        Return parRows.Select(Function(r) Cells(r)(7)).ToArray()
    End Function

    ' the name of control parId in the grid row whose memo is parMemo
    Private Shared Function RowField(ByVal parHtml As String, ByVal parMemo As String, ByVal parId As String) As String
        ' First throws when no row has that memo or the row has no control ending in "$" & parId.
        Return Inputs(GridRows(parHtml).First(Function(r) Cells(r)(7) = parMemo)).Keys.First(Function(k) k.EndsWith("$" & parId))
    End Function

    Private Shared Function PagerTarget(ByVal parHtml As String, ByVal parPage As Integer) As String
        ' ASP.NET renders a pager link as __doPostBack('target','') with each apostrophe encoded
        ' as &#39;. The link whose text is parPage gives the target, or "" when there is none.
        Return Regex.Match(parHtml, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">" & parPage & "</a>").Groups(1).Value
    End Function

    Private Shared Function LabelText(ByVal parHtml As String, ByVal parId As String) As String
        Return Regex.Match(parHtml, "<span id=""" & parId & """>([^<]*)</span>").Groups(1).Value
    End Function

    Private Shared Function Alert(ByVal parHtml As String) As String
        Return Regex.Unescape(Regex.Match(parHtml, "alert\(""((?:[^""\\]|\\.)*)""\)").Groups(1).Value)
    End Function

    Private Shared Function Scalar(ByVal parSql As String) As String
        Using myCn As New NpgsqlConnection(PG), myCm As New NpgsqlCommand(parSql, myCn)
            myCn.Open()
            ' A NULL or missing result gives "" through Convert.ToString.
            Return Convert.ToString(myCm.ExecuteScalar())
        End Using
    End Function

    Private Shared Sub Execute(ByVal parSql As String)
        Using myCn As New NpgsqlConnection(PG), myCm As New NpgsqlCommand(parSql, myCn)
            myCn.Open()
            ' Npgsql runs the several statements of sample.sql in this single call.
            myCm.ExecuteNonQuery()
        End Using
    End Sub
End Class
