''' <summary>
''' The jobs of both pages, each run as a user runs it, then the rules they rest on. Years keep the
''' tests' data apart (tests/TestData.sql); the tests that save put back what they changed.
''' </summary>
Public Class PageTests
    ''' <summary>
    ''' Both paths carry the menu as their only query parameter, which RefusesWithoutAMenuOrASession
    ''' relies on: it cuts the path at "?" to drop the menu and at "=" to swap in another menu
    ''' number.
    ''' </summary>
    Private Const ListPage As String = "FrmListRptDtl.aspx?MenuID=1801"
    Private Const RepoPage As String = "FrmMisApplyRepo.aspx?MenuID=1802"

    ''' <summary>
    ''' Posts the search form with the given name and value pairs and gives the rows found.
    ''' </summary>
    Private Shared Function Print(browser As Browser, ParamArray aryField As String()) As String()
        ' Fields not named here keep whatever the last answer's form held, because Post starts
        ' from the current page's inputs and selects; later calls in a test therefore clear an
        ' earlier filter by posting it as "".
        browser.Post(Fields(aryField), "BtnPrint")
        ' Lines sorts the "number amount" strings as text, not by amount, so "W001 1200" comes
        ' before "W001 300" because '1' sorts before '3'.
        Return browser.Lines()
    End Function

    ''' <summary>
    ''' Takes names and values in pairs; an odd count throws on the missing value. A later duplicate
    ''' name overwrites an earlier one, and a Nothing value makes Post leave the field out, as it
    ''' does for an unchecked box.
    ''' </summary>
    Private Shared Function Fields(ParamArray aryField As String()) As Dictionary(Of String, String)
        Dim dicField As New Dictionary(Of String, String)
        For I As Integer = 0 To aryField.Length - 1 Step 2
            dicField(aryField(I)) = aryField(I + 1)
        Next
        Return dicField
    End Function

    Private Shared Function Value(browser As Browser, strName As String) As String
        ' Expects the value attribute to come before the name attribute, joined by exactly one
        ' space; if no such input exists the match fails and "" is returned. strName is put into
        ' the pattern without escaping.
        Return Regex.Match(browser.Html, "<input[^>]*value=""([^""]*)"" name=""" & strName & """").Groups(1).Value
    End Function

    Private Shared Function PagerTarget(browser As Browser, strPageNo As String) As String
        ' Finds the pager link whose text is exactly the page number and returns the first
        ' __doPostBack argument, which is the postback event target. The quotes may be raw or
        ' HTML-encoded as &#39;. The result is "" when there is no such page.
        Return Regex.Match(browser.Html, "__doPostBack\((?:'|&#39;)([^'&]*)(?:'|&#39;),[^>]*>" & strPageNo & "</a>").Groups(1).Value
    End Function

    <Theory, InlineData(ListPage), InlineData(RepoPage)>
    Sub OpensWithTheDateRangeAndFilledLists(strPage As String)
        ' Subtracting 1911 from the current Gregorian year gives the ROC year that sign-in takes.
        Dim browser As Browser = Browser.Open(strPage, Date.Today.Year - 1911)
        Assert.Equal((Date.Today.Year - 1911) & "/01/01", Value(browser, "TBBDate"))
        ' The default end date is the last day of the current month, built from the ROC year, the
        ' zero-padded month and DaysInMonth; in February of a leap year it ends in "/02/29".
        Assert.Equal((Date.Today.Year - 1911) & Date.Today.ToString("/MM/") & Date.DaysInMonth(Date.Today.Year, Date.Today.Month), Value(browser, "TBEDate"))
        ' The check is limited to the DDLWorkDepName list, from its name to the first closing
        ' select tag, so a matching option in another list does not count.
        Assert.Contains("<option value=""A02"">乙機關</option>", Regex.Match(browser.Html, "DDLWorkDepName.*?</select>", RegexOptions.Singleline).Value)
        Assert.Contains("<option value=""115:P02"">P02 計畫二</option>", browser.Html)
        ' Only outlay codes of reports 6 (0251...) and 7 (04...) are offered.
        Assert.Contains("<option value=""115:04010000"">04010000   補助費</option>", browser.Html)
        ' Searches the whole page, so this digit string must not appear anywhere in it, not only
        ' among the options.
        Assert.DoesNotContain("03000000", browser.Html)
    End Sub

    <Theory, InlineData(ListPage), InlineData(RepoPage)>
    Sub DateRangeOfAPastYearEndsOnDecember31(strPage As String)
        ' A past year's range runs to December 31 rather than to the end of the current month.
        Dim browser As Browser = Browser.Open(strPage, 114)
        Assert.Equal("114/01/01", Value(browser, "TBBDate"))
        Assert.Equal("114/12/31", Value(browser, "TBEDate"))
    End Sub

    <Theory, InlineData(ListPage), InlineData(RepoPage)>
    Sub PrintsFromTheDetailTable(strPage As String)
        Dim browser As Browser = Browser.Open(strPage, 115)
        ' With no fields given, the page's own defaults are posted.
        Assert.Equal({"W001 1200", "W001 300", "W002 450"}, Print(browser))
        ' DDLRptName changes, and every other field keeps the value the previous answer returned.
        Assert.Equal({"W003 700", "W004 800"}, Print(browser, "DDLRptName", "7"))
        ' A line joins only the payment of its own sub-case and payment year.
        Assert.Equal({"W101 100", "W101 200", "W101 300"}, Print(Browser.Open(strPage, 111)))
    End Sub

    <Theory, InlineData(ListPage), InlineData(RepoPage)>
    Sub PrintsFromThePaymentTables(strPage As String)
        Dim browser As Browser = Browser.Open(strPage, 115)
        Assert.Equal({"W001 1200", "W001 300", "W002 450"}, Print(browser, "CBShowType", "on"))
        Assert.Equal({"W004 800"}, Print(browser, "CBShowType", "on", "DDLRptName", "7"))
        ' The year is fixed at sign-in, so reaching year 111's data needs a fresh browser.
        browser = Browser.Open(strPage, 111)
        ' A line joins only the payment of its own sub-case and payment year.
        Assert.Equal({"W101 100", "W101 200", "W101 300"}, Print(browser, "CBShowType", "on"))
        ' A report 7 answer keyed by the previous case number is found, with its memo.
        Assert.Equal({"W102 400"}, Print(browser, "CBShowType", "on", "DDLRptName", "7", "TBAcmMemo", "前案"))
    End Sub

    <Theory, InlineData(ListPage), InlineData(RepoPage)>
    Sub StatusFilterKeepsRowsByTheirAnswerGroups(strPage As String)
        Dim browser As Browser = Browser.Open(strPage, 115)
        Assert.Equal({"W001 1200"}, Print(browser, "DDLStatus", "0"))
        Assert.Equal({"W001 300", "W002 450"}, Print(browser, "DDLStatus", "1"))
        Assert.Equal({"W001 1200"}, Print(browser, "DDLStatus", "0", "CBShowType", "on"))
        ' Nothing removes CBShowType from the post, so the box goes unchecked even though the
        ' previous answer rendered it checked.
        Assert.Equal({"W003 700"}, Print(browser, "DDLStatus", "0", "CBShowType", Nothing, "DDLRptName", "7"))
        ' DDLRptName is still 7 from the call before, so status 1 here applies to report 7's rows.
        Assert.Equal({"W004 800"}, Print(browser, "DDLStatus", "1"))
    End Sub

    <Theory, InlineData(ListPage), InlineData(RepoPage)>
    Sub FiltersNarrowTheDetailAndThePaymentRows(strPage As String)
        Dim browser As Browser = Browser.Open(strPage, 115)
        ' Each assertion below clears the previous filter with "" and sets the next one, so each
        ' result depends on the one before it.
        Assert.Equal({"W001 1200"}, Print(browser, "TBEDate", "115/03/01"))
        Assert.Equal({"W002 450"}, Print(browser, "TBEDate", "115/12/31", "DDLOul", "115:02510200"))
        Assert.Equal({"W001 1200", "W001 300"}, Print(browser, "DDLOul", "", "DDLPlanName", "115:P01"))
        Assert.Equal({"W002 450"}, Print(browser, "DDLPlanName", "", "DDLBgtDepName", "A02"))
        Assert.Equal({"W001 1200", "W001 300"}, Print(browser, "DDLBgtDepName", "", "DDLWorkDepName", "A01"))
        Assert.Equal({"W001 1200"}, Print(browser, "DDLWorkDepName", "", "TBPayName", "甲"))
        Assert.Equal({"W003 700"}, Print(browser, "TBPayName", "", "DDLRptName", "7", "TBAcmMemo", "說明"))
        ' Switches back to report 6, clears the memo and checks the box, so the assertions that
        ' follow filter the payment rows.
        Assert.Equal({"W002 450"}, Print(browser, "DDLRptName", "6", "TBAcmMemo", "", "CBShowType", "on", "DDLBgtDepName", "A02"))
        Assert.Equal({"W002 450"}, Print(browser, "DDLBgtDepName", "", "DDLOul", "115:02510200"))
        Assert.Equal({"W001 1200", "W001 300"}, Print(browser, "DDLOul", "", "DDLPlanName", "115:P01"))
        Assert.Equal({"W001 1200", "W001 300"}, Print(browser, "DDLPlanName", "", "DDLWorkDepName", "A01"))
        ' The box checked earlier in this sequence is still posted. A single-day range on
        ' 115/03/02 keeps only the 300 payment.
        Assert.Equal({"W001 300"}, Print(browser, "DDLWorkDepName", "", "TBBDate", "115/03/02", "TBEDate", "115/03/02"))
    End Sub

    <Theory, InlineData(ListPage), InlineData(RepoPage)>
    Sub PayeeFlagKeepsRowsWithOrWithoutAPayee(strPage As String)
        Dim browser As Browser = Browser.Open(strPage, 115)
        Assert.Equal({"W001 300"}, Print(browser, "DDLPayNameFlag", "0"))
        Assert.Equal({"W001 1200", "W002 450"}, Print(browser, "DDLPayNameFlag", "1"))
        Assert.Equal({"W001 300"}, Print(browser, "DDLPayNameFlag", "0", "CBShowType", "on"))
    End Sub

    <Theory, InlineData(ListPage), InlineData(RepoPage)>
    Sub AmountTypedWithCommasFilters(strPage As String)
        Dim browser As Browser = Browser.Open(strPage, 115)
        ' "1,200" typed with a comma still matches the amount 1200.
        Assert.Equal({"W001 1200"}, Print(browser, "TBMoney", "1,200"))
        Assert.Equal({"W001 1200"}, Print(browser, "TBMoney", "1,200", "CBShowType", "on"))
    End Sub

    <Theory, InlineData(ListPage), InlineData(RepoPage)>
    Sub DocumentNumberMatchesExactlyOrByPaymentPrefix(strPage As String)
        Dim browser As Browser = Browser.Open(strPage, 115)
        Assert.Equal({"W001 1200", "W001 300"}, Print(browser, "TBAcmWordNum", "W001"))
        ' Without the box, only an exact number matches, so "W00" finds nothing.
        Assert.Empty(Print(browser, "TBAcmWordNum", "W00"))
        ' With the box checked the number is matched as a prefix of "number-payNo-payNo1".
        Assert.Equal({"W001 300"}, Print(browser, "TBAcmWordNum", "W001-2", "CBShowType", "on"))
        ' The box is still checked from the call before, so "W00" now matches all three rows as a
        ' prefix.
        Assert.Equal({"W001 1200", "W001 300", "W002 450"}, Print(browser, "TBAcmWordNum", "W00"))
    End Sub

    <Theory, InlineData(ListPage), InlineData(RepoPage)>
    Sub PagesThroughTheResults(strPage As String)
        Dim browser As Browser = Browser.Open(strPage, 113)
        ' Year 113 has 12 rows: 10 fill the first grid page and 2 are left for page 2.
        Assert.Equal(10, Print(browser).Length)
        ' The empty field set posts the form unchanged except for __EVENTTARGET, which raises the
        ' pager link's postback without a button.
        browser.Post(Fields(), strTarget:=PagerTarget(browser, "2"))
        Assert.Equal(2, browser.Lines().Length)
    End Sub

    <Theory, InlineData(ListPage), InlineData(RepoPage)>
    Sub PageIndexIsClampedWhenTheResultsShrink(strPage As String)
        Dim browser As Browser = Browser.Open(strPage, 113)
        Print(browser)
        ' The amount filter and the request for page 2 go in one post. Only 6 rows remain, which
        ' fit on one page, so the first page is shown.
        browser.Post(Fields("TBMoney", "500"), strTarget:=PagerTarget(browser, "2"))
        Assert.Equal(6, browser.Lines().Length)
        ' Results that have shrunk to none show the grid's first page, empty.
        Print(browser, "TBMoney", "")
        ' The blank amount in the call before brought back 12 rows, so a page 2 link exists again
        ' before 999, which matches nothing, is applied.
        browser.Post(Fields("TBMoney", "999"), strTarget:=PagerTarget(browser, "2"))
        ' The grid table is still rendered even with no rows.
        Assert.Matches("<table[^>]*id=""DataGrid1""", browser.Html)
        Assert.Empty(browser.Lines())
    End Sub

    <Theory>
    <InlineData(ListPage, "UI.Case.Web/FrmCaseOther.aspx?MenuID=1722 UI.OffSet.Web/FrmOffSetV1.aspx?MenuID=1723 UI.ActProdPay.Web/FrmActPay.aspx?MenuID=1721 UI.Case.Web/FrmCaseBid.aspx?MenuID=1713 UI.ActProdApply.Web/FrmActSubApply.aspx?MenuID=1712 UI.ActProdApply.Web/FrmActApply.aspx?MenuID=1711")>
    <InlineData(RepoPage, "Pay/FrmOtherApply.aspx?MenuID=1332 Pay/FrmOffSet.aspx?MenuID=1333 Pay/FrmCaseApply.aspx?MenuID=1331 Bid/FrmCaseBid.aspx?MenuID=1323 Act/FrmCaseSubApply.aspx?MenuID=1322 Act/FrmCaseApply.aspx?MenuID=1321")>
    Sub RowLinksFollowTheKindAndTheDeepestKey(strPage As String, strTargets As String)
        Dim browser As Browser = Browser.Open(strPage, 113)
        ' With amount 500, year 113 yields exactly the six rows W301 to W306.
        Print(browser, "TBMoney", "500")
        ' W301 is of kind "Other"; W302 has payNo1, W303 payNo, W304 acmNo2, W305 acmNo1, W306 none.
        Dim aryTarget As String() = strTargets.Split(" "c)
        For I As Integer = 0 To 5
            Dim strWordNum As String = "W30" & (I + 1)
            ' Single throws unless the number appears in exactly one row. Cell 9 holds the link,
            ' and decoding the href turns &amp; into &.
            Dim strHref As String = WebUtility.HtmlDecode(Regex.Match(browser.Rows().Single(Function(r) r(6) = strWordNum)(9), "href=""([^""]*)""").Groups(1).Value)
            Assert.Contains(aryTarget(I) & "&acmkidnum=", strHref)
            ' The case I = 1 is W302, whose link must carry the full key down to acppayno1.
            If I = 1 Then Assert.EndsWith("&acmwordnum=W302&acmyear=113&acmno=2&acmno1=0&acmno2=0&acppayyear=113&acppayno=1&acppayno1=1", strHref)
        Next
    End Sub

    <Theory, InlineData(ListPage), InlineData(RepoPage)>
    Sub SavesGroupNumbers(strPage As String)
        Dim browser As Browser = Browser.Open(strPage, 112)
        Print(browser)
        ' The box's name attribute identifies the row being saved. BtnSave posts the new value
        ' along with the rest of the form.
        browser.Post(Fields(browser.GroupBox("W201").Name, "G1"), "BtnSave")
        Print(browser)
        Assert.Equal("G1", browser.GroupBox("W201").Text)
        ' Searching the document number field with a group number finds the rows in that group.
        Assert.Equal({"W201 100"}, Print(browser, "TBAcmWordNum", "G1"))
        ' The row's own number clears the group.
        browser.Post(Fields(browser.GroupBox("W201").Name, "W201"), "BtnSave")
        ' Clears the search so that W201's row is listed again.
        Print(browser, "TBAcmWordNum", "")
        Assert.Equal("", browser.GroupBox("W201").Text)
        ' With the box checked a row shows its document's top number, and the group saved for it.
        Print(browser, "CBShowType", "on")
        ' T204 appears as a number only while the box is checked, because each row then shows its
        ' document's top number.
        browser.Post(Fields(browser.GroupBox("T204").Name, "G4"), "BtnSave")
        Print(browser)
        Assert.Equal("G4", browser.GroupBox("T204").Text)
        browser.Post(Fields(browser.GroupBox("T204").Name, ""), "BtnSave")
    End Sub

    <Theory, InlineData(ListPage), InlineData(RepoPage)>
    Sub GroupSaveSkipsHiddenAndUnchangedBoxes(strPage As String)
        Dim browser As Browser = Browser.Open(strPage, 112)
        Print(browser)
        ' W202 has two rows next to each other; only the first shows its box, so only it is saved.
        Assert.Single(browser.Rows().Where(Function(r) r(6) = "W202" AndAlso r(7).Contains("<input")))
        browser.Post(Fields(browser.GroupBox("W202").Name, "G2"), "BtnSave")
        Print(browser)
        Assert.Equal("G2", browser.GroupBox("W202").Text)
        ' A blank box clears the group.
        browser.Post(Fields(browser.GroupBox("W202").Name, ""), "BtnSave")
        Print(browser)
        Assert.Equal("", browser.GroupBox("W202").Text)
        ' A box left as it was is not written, so it keeps what another user saved meanwhile.
        Dim other As Browser = Browser.Open(strPage, 112)
        ' The second Browser has its own cookie container, so it signs in as a separate session.
        Print(other)
        other.Post(Fields(other.GroupBox("W203").Name, "G3"), "BtnSave")
        ' This browser's form still holds W203's old blank box. Posting it unchanged must leave
        ' the other session's G3 in place.
        browser.Post(Fields(), "BtnSave")
        Print(other)
        Assert.Equal("G3", other.GroupBox("W203").Text)
        other.Post(Fields(other.GroupBox("W203").Name, ""), "BtnSave")
    End Sub

    <Theory, InlineData(ListPage), InlineData(RepoPage)>
    Sub RefusesWithoutAMenuOrASession(strPage As String)
        Const Refusal As String = "您沒有權限進入此單元。"
        ' Dropping the query removes the MenuID from the page path.
        Dim browser As Browser = Browser.Open(strPage.Split("?"c)(0), 115)
        Assert.Contains(Refusal, browser.Html)
        ' Checks that the refusal answer declares utf-8 as its character set.
        Assert.Equal("utf-8", browser.CharSet)
        Assert.DoesNotContain("DataGrid1", browser.Html)
        ' Keeps the path up to "MenuID" and appends 9999, a menu number the site refuses.
        Assert.Contains(Refusal, browser.Visit(strPage.Split("="c)(0) & "=9999"))
        ' A new Browser has never signed in, so the page answers with a script redirect to sign-in
        ' that carries the return URL.
        Assert.Contains("location.href='/SignIn.aspx?ReturnUrl=", New Browser().Visit(strPage))
    End Sub
End Class
