' Lists payment detail rows for the session's default year, filtered by plan, outlay code, date
' range, departments, report type, status, word number, payee, memo and amount, and lets the user
' assign a group word number to rows. Page_Load checks the session and menu permission, makes sure
' RptGroupWordNum exists, then fills the filter lists, with the plan list filled before the outlay
' list because the outlay list depends on the chosen plan. Printing and paging both run one of two
' queries, chosen by CBShowType: LoadDataSet reads a temp table built on its own connection, and
' GetNewDataDT reads the payment and visa tables directly. While the grid binds, the group
' word-number box is kept only on the first row of each run of equal values, and BtnSave_Click
' writes changed boxes back to RptGroupWordNum by deleting and then inserting. The year in
' intDefYear sits 1911 behind the Gregorian year, as the conversions in the code show.
Imports System.Data.SqlClient
Imports InformationSecurityDefense

Public Class FrmListRptDtl
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Default year, read from the session at the start of every Page_Load, so every query and save
    ''' in the request uses it. A missing session value gives 0 through CInt. Adding or subtracting
    ''' 1911 converts between this year and the Gregorian year.
    ''' </summary>
    Dim intDefYear As Integer
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The session is checked before the default year is read from it.
        Call DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1)
        intDefYear = CInt(Session("Default_Year"))

        Dim strIDX As String
        ' VB compares a string with Nothing as with an empty string, so a missing or empty MenuID
        ' takes the no-permission branch below.
        strIDX = Request.QueryString("MenuID")

        If strIDX <> Nothing Then
            Dim aryMenu As SortedList
            aryMenu = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(strIDX)

            ' Appending an empty string turns Nothing from a missing key into text, so a menu
            ' entry without PK_MnuNo shows the no-permission message. Response.End then stops the
            ' request, so nothing after it runs.
            If aryMenu("PK_MnuNo") & "" = "" Then
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                If Not IsPostBack Then
                    Dim aryModes As String()
                    aryModes = Split(aryMenu("mnuMode") & "", "&")
                    For I As Integer = 0 To UBound(aryModes)
                        Dim strMode As String = LCase(Split(aryModes(I), "=")(0))
                    Next
                End If
            End If
        Else
            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        ' Runs on first load only, because postbacks keep control values in view state. The table
        ' check comes first so that the later queries joining RptGroupWordNum can find the table.
        If Not IsPostBack Then
            Call CheckGroupWordNumTable()
            ' The search range starts on the first day of the default year.
            TBBDate.Text = intDefYear & "/01/01"
            ' A past default year ends the range on its last day. The current year or a later one
            ' ends the range on the last day of the current month, which DaysInMonth supplies (for
            ' example 29 for a leap February) before WDateToCDate converts the Gregorian string.
            If intDefYear < Date.Today.Year - 1911 Then
                TBEDate.Text = intDefYear & "/12/31"
            Else
                TBEDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(Date.Today.Year & "/" & Date.Today.Month & "/" & Date.DaysInMonth(Date.Today.Year, Date.Today.Month))
            End If
            ' Both department lists are filled from the same GetDepDT result.
            ToolsFun.WebDDListFun.SetItems(DDLBgtDepName, DB.BasicData.DAT.BasicDataDT.GetDepDT(), "......") '計畫所屬機關
            ToolsFun.WebDDListFun.SetItems(DDLWorkDepName, DB.BasicData.DAT.BasicDataDT.GetDepDT(), "......") '計畫提報機關

            ' LoadPlanData must run before LoadOulData, because LoadOulData reads
            ' DDLPlanName.SelectedValue to choose which outlay codes to offer.
            Call LoadPlanData()

            Call LoadOulData()
        End If
    End Sub

    ''' <summary>
    ''' "Where 1=2" returns no rows and only checks that RptGroupWordNum can be queried. A
    ''' SqlException with number 208, a missing table, creates the table. Any other exception is
    ''' swallowed so the page still loads.
    ''' </summary>
    Private Sub CheckGroupWordNumTable()
        Dim strSql As String
        strSql = " Select * From RptGroupWordNum Where 1=2"
        Try
            ToolsFun.MsDbFun.GetDbTable(strSql)
        Catch sqlEx As SqlException
            '該SQL指令中未包含資料表[RptGroupWordNum] 欄位[
            If sqlEx.Number = 208 Then
                ' The create script holds two statements separated by semicolons, and both go to
                ' the server in this one GetDbExec call.
                ToolsFun.MsDbFun.GetDbExec(Me.GetCreateGroupWordNumTableSql())
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Builds the script that runs when RptGroupWordNum is missing: the table plus a clustered
    ''' primary key over acmYear, grpWordNum and acmWordNum, so the same group and word-number pair
    ''' can appear only once per year. WITH NOCHECK skips validation of existing rows when the key
    ''' is added.
    ''' </summary>
    Private Function GetCreateGroupWordNumTableSql() As String
        Dim CreateSql As String
        CreateSql = " CREATE TABLE [RptGroupWordNum] ( " & vbCrLf _
            & "               [acmYear] [smallint] NOT NULL  " & vbCrLf _
            & "           , " & vbTab & "[grpWordNum] [varchar] (10) COLLATE Chinese_Taiwan_Stroke_CI_AS NOT NULL  " & vbCrLf _
            & "           ," & vbTab & "[acmWordNum] [varchar] (10) COLLATE Chinese_Taiwan_Stroke_CI_AS NOT NULL  " & vbCrLf _
            & "           ) ON [PRIMARY]  " & vbCrLf _
            & "   ;  " & vbCrLf _
            & "   ALTER TABLE [dbo].[RptGroupWordNum] WITH NOCHECK ADD  " & vbCrLf _
            & "           CONSTRAINT [PK_RptGroupWordNum] PRIMARY KEY  CLUSTERED   " & vbCrLf _
            & "       (  " & vbCrLf _
            & "           [acmYear]  " & vbCrLf _
            & "       ," & vbTab & "[grpWordNum]  " & vbCrLf _
            & "       ,   [acmWordNum]  " & vbCrLf _
            & "       )  ON [PRIMARY]   " & vbCrLf _
            & "  ;  " & vbCrLf
        Return CreateSql
    End Function

    Private Sub LoadPlanData()
        ' Today's month and day placed in the default year, converted to Gregorian by adding 1911;
        ' this is the date GetDepPlanDT receives.
        Dim CurDate As String = (intDefYear + 1911) & "/" & Date.Today.Month & "/" & Date.Today.Day
        ' Item values use ':' as a separator, and later code splits them into a version before the
        ' colon and a plan code after it.
        ToolsFun.WebDDListFun.SetItems(DDLPlanName, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(, intDefYear, , , CurDate, 1, ":", , 2), "......")
    End Sub

    Protected Sub BtnPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        ' A new search starts on the first page with no row selected, so a page index left over
        ' from an earlier result can't point past the new data.
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
        Dim dt As DataTable
        ' CBShowType picks GetNewDataDT, which reads the payment tables directly, over
        ' LoadDataSet, which reads the temp table. The paging handler makes the same choice, so
        ' both show the same rows.
        If CBShowType.Checked Then
            dt = Me.GetNewDataDT()
        Else
            dt = LoadDataSet()
        End If
        DataGrid1.DataSource = dt
        DataGrid1.DataBind()

    End Sub

    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        Dim iPlanCodeVer As Integer = 0
        Dim sPlanCode As String = ""
        Dim sOulCodeCondi As String
        Dim aryP As String()
        ' Only outlay codes starting with 0251 or 04 are offered, the same prefixes GetNewDataDT
        ' applies for reports 6 and 7.
        sOulCodeCondi = " And (A.oulOutlayCode Like '0251%' Or A.oulOutlayCode Like '04%' ) "

        ' A plan value such as "5:A12" gives version 5 and code "A12", and Val returns 0 for a
        ' version that isn't numeric. A value with no colon, or with more than one, passes version
        ' 0 and an empty code.
        If DDLPlanName.SelectedValue <> "" Then
            aryP = DDLPlanName.SelectedValue.Split(":")
            If UBound(aryP) = 1 Then
                iPlanCodeVer = Val(aryP(0))
                sPlanCode = aryP(1)
            Else
                iPlanCodeVer = 0
                sPlanCode = ""
            End If
        End If
        ' Each item's value is "version:outlayCode" and its text is the code, three spaces and the
        ' name. DISTINCT drops duplicate pairs from the joined rows.
        ToolsFun.WebDDListFun.SetItems(DDLOul, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name " _
                                                                                            , iPlanCodeVer, , sPlanCode, , Date.Today.Date, , ":", True, , sOulCodeCondi), "......", Nothing, False, False)
        If Not parOulCode = Nothing Then
            ' The version part of the lookup key falls back to intDefYear when no plan version was
            ' found, matching the item format built above.
            DDLOul.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLOul.Items, IIf(iPlanCodeVer = 0, intDefYear & ":" & parOulCode, iPlanCodeVer & ":" & parOulCode))
        End If

    End Sub


    Private Function LoadDataSet() As DataTable
        Dim strSql As String
        Dim cn As SqlConnection
        Dim strDefTempTable As String

        cn = ToolsFun.MsDbFun.NewConn()
        ' Builds the temp table on cn and returns its name, which the query below uses as DS. The
        ' filter values are HTML-encoded before they are passed. cn is created here and later
        ' given to the command, so the query runs on the connection that owns the table.
        strDefTempTable = DB.DALRIVIKFun.DAT.BaseFun.CreatePayDetailTmpDT(Defense_XSS.XSSHtmlEncode(TBEDate.Text), Nothing, intDefYear, Defense_XSS.XSSHtmlEncode(DDLOul.SelectedValue), Defense_XSS.XSSHtmlEncode(DDLPlanName.SelectedValue), , , Defense_XSS.XSSHtmlEncode(DDLBgtDepName.SelectedValue), Defense_XSS.XSSHtmlEncode(DDLWorkDepName.SelectedValue), Defense_XSS.XSSHtmlEncode(DDLRptName.SelectedValue), "##_TD", cn)


        ' Columns shared by every report type. acmNo1 is turned to 0 when null, so the output
        ' never carries a null acmNo1.
        strSql = " Select M.acmWordNum, DS.acmYear, DS.acmNo, DS.acmNoPrv, DS.acvNo " _
            & vbCrLf & "           , IsNull(DS.acmNo1,0) As acmNo1, DS.acvNo1, DS.acmNo2, DS.acvNo2 " _
            & vbCrLf & "           , DS.acpPayYear, DS.acpPayNo, DS.acvSubNo " _
            & vbCrLf & "           , DS.acpPayNo1, DS.acvSubNo1 " _
            & vbCrLf & "           , DS.acvMoney " _
            & vbCrLf & "           , P.plnPlanCode + ' ' + P.plnPlanName As PlanName " _
            & vbCrLf & "           , O.oulOutlayCode + ' ' + O.oulOutlayName As OulName    " _
            & vbCrLf & "           , O.oulOutlayCode, M.acmKidNum, PP.acpPayName As acmPayName  " _
            & vbCrLf & "           , DS.acvExchNo, GW.grpWordNum " _
            & vbCrLf
        ' Reports 6 and 7 add two columns. DefFlag is '1' when any answer group has all its
        ' columns empty: with gov_y filled but report_y and report_n both empty, the second group
        ' is empty and the flag is '1'. acmMemo takes the first non-null of the report memo, the
        ' DS memo as NVARCHAR(255), the payment memo, the sub-case memo and the main memo.
        If DDLRptName.SelectedValue = "6" Then
            strSql &= " , ( Case When  " _
                    & vbCrLf & "                  (IsNull(gov_y,'')='' And IsNull(gov_n,'')='')  " _
                    & vbCrLf & "               Or (IsNull(report_y,'')='' And IsNull(report_n,'')='')  " _
                    & vbCrLf & "               Or (IsNull(proc_s,'')='' And IsNull(proc_p,'')='' And IsNull(proc_o,'')='' )  " _
                    & vbCrLf & "               Or (IsNull(check_y,'')='' And IsNull(check_n,'')='')  " _
                    & vbCrLf & "       Then '1' Else '0' End) As  DefFlag " _
                    & vbCrLf & "   , IsNull(R6.acmMemo,ISNULL( CONVERT(NVARCHAR(255), DS.acmMemo),ISNULL(ISNULL(PP.acpMemo,M1.acmMemo),M.acmMemo))) As acmMemo " _
                    & vbCrLf
        ElseIf DDLRptName.SelectedValue = "7" Then
            ' Report 7 uses the same scheme over its own four answer groups, with the memo taken
            ' from Report7 first.
            strSql &= "  , (Case When " _
                    & vbCrLf & "              (IsNull(subsidy_y,'')='' And IsNull(subsidy_n,'')='') " _
                    & vbCrLf & "           Or (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " _
                    & vbCrLf & "           Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " _
                    & vbCrLf & "           Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " _
                    & vbCrLf & "       Then '1' Else '0' End) As  DefFlag " _
                    & vbCrLf & "   , IsNull(R7.acmMemo,ISNULL(CONVERT(NVARCHAR(255), DS.acmMemo),ISNULL(ISNULL(PP.acpMemo,M1.acmMemo),M.acmMemo))) As acmMemo " _
                    & vbCrLf
        End If
        ' Every join here is a left join, so each temp-table row survives even when its plan,
        ' outlay, case, payment or group mapping is missing. The payment matches on the previous
        ' case number when DS has one, and on DS.acmNo otherwise, with null pay year and pay
        ' number taken as 0. The group mapping is looked up by the main case's own acmWordNum.
        strSql &= "   From   " _
            & vbCrLf & "              " & strDefTempTable & "   DS " _
            & vbCrLf & "  Left Join codPlanCode P On P.codCodever =DS.acvOutlayYear and p.plnPlanCode = DS.acvPlanCode " _
            & vbCrLf & "  Left Join codOutlayCode O On   O.codCodever =DS.acvOutlayYear and O.oulOutlayCode = DS.acvOutlaycode " _
            & vbCrLf & "  Left Join actMain M on M.acmYear=DS.acmYear and M.acmNo=ds.acmNoPrv " _
            & vbCrLf & "  Left Join actMain1 M1 on M1.acmYear=DS.acmYear and M1.acmNo=DS.acmNoPrv And M1.acmNo1=DS.acmNo1 " _
            & vbCrLf & "  Left Join actPay PP On PP.acmYear=DS.acmYear And PP.acmNo=IsNull(DS.acmNoPrv, DS.acmNo)  And IsNull(PP.acmNo1,0)=DS.acmNo1 And IsNull(PP.acpPayYear,0)=IsNull(DS.acpPayYear,0) And IsNull(PP.acpPayNo,0)=IsNull(DS.acpPayNo,0) " _
            & vbCrLf & "  Left Join RptGroupWordNum GW On GW.acmYear=M.acmYear And GW.acmWordNum=M.acmWordNum "

        ' The report table is joined only for reports 6 and 7, and the answer columns used by
        ' DefFlag and by the status filters exist only through this join. These conditions must
        ' therefore stay in step with those filters. Null key parts on the DS side compare as 0.
        If DDLRptName.SelectedValue = "6" Then
            strSql = strSql & " Left Join Report6 R6 On DS.acmYear=R6.acmYear And IsNull(DS.acmNoPrv, DS.acmNo)=IsNull(R6.acmNoPrv, R6.acmNo) And R6.acvNo=IsNull(DS.acvNo,0) " _
                                 & "                           And IsNull(DS.acmNo1,0)= R6.acmNo1  And R6.acvNo1=IsNull(DS.acvNo1,0) " _
                                 & "                           And IsNull(DS.acmNo2,0)= R6.acmNo2  And R6.acvNo2=IsNull(DS.acvNo2,0) " _
                                 & "                           And IsNull(DS.acpPayYear,0)= R6.acpPayYear  And IsNull(DS.acpPayNo,0)= R6.acpPayNo And R6.acvSubNo=IsNull(DS.acvSubNo,0) " _
                                 & "                           And IsNull(DS.acpPayNo1,0)= R6.acpPayNo1  And R6.acvSubNo1=IsNull(DS.acvSubNo1,0) " _
                                 & vbCrLf
        ElseIf DDLRptName.SelectedValue = "7" Then
            ' Unlike the report 6 join, this one matches the case number on DS.acmNo itself, not
            ' on the previous case number.
            strSql = strSql & " Left Join Report7 R7 On DS.acmYear=R7.acmYear And DS.acmNo = R7.acmNo And R7.acvNo=ISNULL(DS.acvNo,0) " _
                                & "                           And IsNull(DS.acmNo1,0)= R7.acmNo1   And  R7.acvNo1=ISNULL(DS.acvNo1,0) " _
                                & "                           And IsNull(DS.acmNo2,0)= R7.acmNo2  And  R7.acvNo2=ISNULL(DS.acvNo2,0) " _
                                & "                           And IsNull(DS.acpPayYear,0)= R7.acpPayYear And IsNull(DS.acpPayNo,0)= R7.acpPayNo  And R7.acvSubNo=ISNULL(DS.acvSubNo,0) " _
                                & "                           And IsNull(DS.acpPayNo1,0)= R7.acpPayNo1 And  R7.acvSubNo1 =ISNULL(DS.acvSubNo1,0) " _
                                & vbCrLf
        End If

        ' 1=1 lets each optional filter below begin with And. Rows whose money and adjust money
        ' are both zero or null are dropped.
        strSql = strSql _
          & vbCrLf & " Where 1=1 And (IsNull(acvMoney,0) <>0 Or IsNull(acvAdjustMoney,0)<>0) " _
          & vbCrLf
        ' The DefFlag expression is repeated here because SQL Server doesn't let WHERE refer to a
        ' select-list alias. An empty status adds no filter.
        If Defense_XSS.XSSHtmlEncode(DDLRptName.SelectedValue) = "6" And Defense_XSS.XSSHtmlEncode(DDLStatus.SelectedValue) <> "" Then
            strSql &= " And  ( Case When  " _
                & vbCrLf & "                  (IsNull(gov_y,'')='' And IsNull(gov_n,'')='')  " _
                & vbCrLf & "               Or (IsNull(report_y,'')='' And IsNull(report_n,'')='')  " _
                & vbCrLf & "               Or (IsNull(proc_s,'')='' And IsNull(proc_p,'')='' And IsNull(proc_o,'')='' )  " _
                & vbCrLf & "               Or (IsNull(check_y,'')='' And IsNull(check_n,'')='')  " _
                & vbCrLf & "       Then '1' Else '0' End) =@parStatus "
        End If
        If Defense_XSS.XSSHtmlEncode(DDLRptName.SelectedValue) = "7" And Defense_XSS.XSSHtmlEncode(DDLStatus.SelectedValue) <> "" Then
            strSql &= " And (Case When " _
                & vbCrLf & "              (IsNull(subsidy_y,'')='' And IsNull(subsidy_n,'')='') " _
                & vbCrLf & "           Or (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " _
                & vbCrLf & "           Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " _
                & vbCrLf & "           Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " _
                & vbCrLf & "       Then '1' Else '0' End) =@parStatus "
        End If

        ' Exact match against either the group word number, or the top word number, then the
        ' source word number, then the own word number, whichever is found first.
        If TBAcmWordNum.Text <> "" Then
            strSql &= " And (GW.grpWordNum =@parAcmWordNum Or IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum ) "
        End If

        ' A value of 0 keeps payment rows that have a number but no payee name, and 1 keeps those
        ' with a name; any other value adds no filter.
        If DDLPayNameFlag.SelectedValue = "0" Then
            strSql &= " And ( IsNull(PP.acpPayNo,0) >0 And IsNull(PP.acpPayName,'')='' ) "
        ElseIf DDLPayNameFlag.SelectedValue = "1" Then
            strSql &= " And ( IsNull(PP.acpPayNo,0) >0 And IsNull(PP.acpPayName,'')<>'' )  "
        End If
        If Trim(TBPayName.Text) <> "" Then
            ' The payee is matched by the payment's name, falling back to the temp table's name.
            strSql &= " And  IsNull(PP.acpPayName, IsNull(DS.acmPayName, '')) Like @parPayName " & vbCrLf
        End If
        ' Commas are removed, so "1,250" reads as 1250, and text that Val can't read gives 0,
        ' which adds no filter. The number goes into the SQL text itself rather than into a
        ' parameter.
        If Val(Me.TBMoney.Text.Replace(",", "")) <> 0 Then
            strSql &= " And  IsNull(DS.acvMoney,0) = " & Val(Me.TBMoney.Text.Replace(",", "")) & vbCrLf
        End If

        ' Each filter that names a parameter needs a matching Add under the same test below, or
        ' the command fails. The budget unit is the sub-case budget unit, else the sub-case work
        ' unit, else the main case budget unit, else the main case work unit.
        If DDLBgtDepName.SelectedValue <> Nothing Then
            strSql &= " ANd  IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) =@parAcmBgtDepCode  "
        End If
        If DDLWorkDepName.SelectedValue <> Nothing Then
            strSql &= " And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo),'') = @parAcmWorkDepCode "
        End If


        ' The memo filter applies only to reports 6 and 7. For other report values, a filled memo
        ' box adds no condition.
        If Me.TBAcmMemo.Text <> Nothing Then
            If (DDLRptName.SelectedValue = "6") Then
                strSql &= " And IsNull(R6.acmMemo, DS.acmMemo) Like  @parAcmMemo "
            ElseIf DDLRptName.SelectedValue = "7" Then
                strSql &= " And IsNull(R7.acmMemo, DS.acmMemo) Like  @parAcmMemo "
            End If
        End If
        ' Rows are sorted by payee name first, then by the group word number or its fallback, then
        ' by the sub-case and payment numbers.
        strSql = strSql _
            & "ORDER BY DS.acmPayName, ISNULL(GW.grpWordNum, IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) ) , DS.acmNo1, DS.acpPayNo,DS.acpPayNo1"

        Dim cm As New SqlCommand
        With cm
            .CommandText = strSql
            .Connection = cn
            .CommandType = CommandType.Text
            With .Parameters
                .Add(New SqlParameter("@acmYear", intDefYear))
                If Me.TBBDate.Text <> Nothing Then
                    .Add(New SqlParameter("@SDate", SqlDbType.DateTime))
                    .Item("@SDate").Value = ToolsFun.WebDateFun.StrToDate(Me.TBBDate.Text)
                End If

                If Me.TBEDate.Text <> Nothing Then
                    .Add(New SqlParameter("@EDate", SqlDbType.DateTime))
                    .Item("@EDate").Value = ToolsFun.WebDateFun.StrToDate(Me.TBEDate.Text)
                End If

                If DDLOul.SelectedValue <> Nothing Then
                    If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                        ' An outlay value of "3:0251" gives "0251%", a prefix for LIKE. IndexOf >
                        ' 0 requires text before the colon; otherwise the whole encoded value is
                        ' used.
                        .Add(New SqlParameter("@parOulCode", Defense_XSS.XSSHtmlEncode(DDLOul.SelectedValue).Split(":")(1) & "%"))
                    Else
                        .Add(New SqlParameter("@parOulCode", Defense_XSS.XSSHtmlEncode(DDLOul.SelectedValue) & "%"))
                    End If
                End If
                If DDLPlanName.SelectedValue <> Nothing Then
                    If DDLPlanName.SelectedValue.IndexOf(":") > 0 Then
                        .Add(New SqlParameter("@parPlanCode", Defense_XSS.XSSHtmlEncode(DDLPlanName.SelectedValue).Split(":")(1) & "%"))
                    Else
                        .Add(New SqlParameter("@parPlanCode", Defense_XSS.XSSHtmlEncode(DDLPlanName.SelectedValue) & "%"))
                    End If
                End If

                If Defense_XSS.XSSHtmlEncode(DDLBgtDepName.SelectedValue) <> Nothing Then
                    .Add(New SqlParameter("@parAcmBgtDepCode", Defense_XSS.XSSHtmlEncode(DDLBgtDepName.SelectedValue)))
                End If
                If Defense_XSS.XSSHtmlEncode(DDLWorkDepName.SelectedValue) <> Nothing Then
                    .Add(New SqlParameter("@parAcmWorkDepCode", Defense_XSS.XSSHtmlEncode(DDLWorkDepName.SelectedValue)))
                End If

                If Defense_XSS.XSSHtmlEncode(TBAcmWordNum.Text) <> Nothing Then
                    .Add(New SqlParameter("@parAcmWordNum", Defense_XSS.XSSHtmlEncode(TBAcmWordNum.Text)))
                End If

                If Defense_XSS.XSSHtmlEncode(TBAcmMemo.Text) <> Nothing Then
                    ' The memo text is wrapped in %, so LIKE matches it anywhere in the column.
                    .Add(New SqlParameter("@parAcmMemo", "%" & TBAcmMemo.Text & "%"))
                End If

                If Trim(TBPayName.Text) <> "" Then
                    ' The payee text is wrapped in % in the same way.
                    .Add(New SqlParameter("@parPayName", "%" & TBPayName.Text & "%"))
                End If

                ' An empty status adds no parameter, matching the status filters above, which are
                ' skipped in that case.
                If Defense_XSS.XSSHtmlEncode(DDLStatus.SelectedValue) <> "" Then
                    .Add(New SqlParameter("@parStatus", Defense_XSS.XSSHtmlEncode(DDLStatus.SelectedValue)))
                End If
            End With

        End With
        ' The command runs on cn, the connection that created the temp table, and then cn is
        ' closed.
        Try
            LoadDataSet = ToolsFun.MsDbFun.GetDbTable(cm)
        Finally
            ToolsFun.MsDbFun.CloseConn(cn)
        End Try
    End Function

    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        ' ItemIndex is -1 for the header and footer and 0 for the first data row, so those always
        ' keep their box. A later row whose seventh cell equals the row before it hides its box,
        ' leaving one editable box per run of equal values, and BtnSave_Click skips hidden boxes.
        ' A run that spans two pages shows a box on each page.
        If e.Item.ItemIndex > 0 Then
            If e.Item.Cells(6).Text = DataGrid1.Items(e.Item.ItemIndex - 1).Cells(6).Text Then
                Dim TBdgGroupWordNum As TextBox
                TBdgGroupWordNum = e.Item.FindControl("TBdgGroupWordNum")
                TBdgGroupWordNum.Visible = False
            End If
        End If
    End Sub

    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        ' The query runs again with the same CBShowType choice, because the grid keeps no data
        ' between requests.
        Me.DataGrid1.CurrentPageIndex = e.NewPageIndex
        Dim MaxPage As Integer
        Dim dt As DataTable
        If CBShowType.Checked Then
            dt = Me.GetNewDataDT()
        Else
            dt = LoadDataSet()
        End If

        ' This is a ceiling division. For example, 45 rows with a page size of 20 gives 2, then 3
        ' because of the remainder of 5. If the data has shrunk since the last request, the
        ' requested page is clamped to the last one, or to the first when there are no rows.
        MaxPage = dt.Rows.Count \ DataGrid1.PageSize
        If (dt.Rows.Count Mod DataGrid1.PageSize) > 0 Then
            MaxPage += 1
        End If

        If e.NewPageIndex > (MaxPage - 1) Then
            DataGrid1.CurrentPageIndex = Math.Max(MaxPage - 1, 0)
        End If
        DataGrid1.DataSource = dt
        DataGrid1.DataBind()

    End Sub

    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Builds the link for a row. An acmKidNum of "other", in any letter case, goes to the
    ''' case-other page. Otherwise the most specific nonzero number decides, tested from sub-payment
    ''' down: acmNo1 2 with acpPayNo 5 gives the payment page, because the payment number is tested
    ''' first. Every key goes into the query string whichever page is chosen.
    ''' </summary>
    Public Function GetUrlTxt(ByVal parAcmWordNum As String, ByVal parAcmKidNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcmNo2 As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0) As String
        Dim strHref As String
        Dim strPara As String
        Select Case LCase(parAcmKidNum)
            Case "other"
                strHref = "~/UI.Case.Web/FrmCaseOther.aspx?MenuID=1722&"

            Case Else
                If parAcpPayNo1 > 0 Then
                    strHref = "~/UI.OffSet.Web/FrmOffSetV1.aspx?MenuID=1723&"
                ElseIf parAcpPayNo > 0 Then
                    strHref = "~/UI.ActProdPay.Web/FrmActPay.aspx?MenuID=1721&"
                ElseIf parAcmNo2 > 0 Then
                    strHref = "~/UI.Case.Web/FrmCaseBid.aspx?MenuID=1713&"
                ElseIf parAcmNo1 > 0 Then
                    strHref = "~/UI.ActProdApply.Web/FrmActSubApply.aspx?MenuID=1712&"
                Else
                    strHref = "~/UI.ActProdApply.Web/FrmActApply.aspx?MenuID=1711&"
                End If
        End Select

        strPara = "acmkidnum=" & parAcmKidNum & "&acmwordnum=" & parAcmWordNum & "&acmyear=" & parAcmYear & "&acmno=" & parAcmNo & "&acmno1=" & parAcmNo1 & "&acmno2=" & parAcmNo2 & "&acppayyear=" & parAcpPayYear & "&acppayno=" & parAcpPayNo & "&acppayno1=" & parAcpPayNo1

        Return strHref & strPara
    End Function

    ''' <summary>
    ''' Writes each visible group word-number box whose trimmed text differs from its trimmed
    ''' ToolTip. All rows share one connection and each row runs as its own batch, so rows written
    ''' before a failure stay written.
    ''' </summary>
    Protected Sub BtnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim I As Integer
        Dim TBdgGroupWordNum As TextBox
        Dim cn As SqlConnection
        cn = ToolsFun.MsDbFun.NewConn()
        Dim strSql As String
        For I = 0 To DataGrid1.Items.Count - 1
            TBdgGroupWordNum = DataGrid1.Items(I).FindControl("TBdgGroupWordNum")
            If TBdgGroupWordNum.Visible = True Then
                If Trim(TBdgGroupWordNum.Text) <> Trim(TBdgGroupWordNum.ToolTip) Then
                    'Update
                    strSql = " Delete From RptGroupWordNum Where acmYear= " & intDefYear & " And acmWordNum='" & Replace(DataGrid1.Items(I).Cells(6).Text, "'", "''") & "'" _
                        & vbCrLf & "; " _
                        + vbCrLf
                    ' A blank box, or one equal to the row's own word number, only deletes. Any
                    ' other value inserts the new pair, which the primary key keeps unique per
                    ' year.
                    If Trim(TBdgGroupWordNum.Text) <> "" And Trim(TBdgGroupWordNum.Text) <> DataGrid1.Items(I).Cells(6).Text Then
                        '新增
                        strSql &= " Insert RptGroupWordNum (acmYear, grpWordNum, acmWordNum) Values(" & intDefYear & ", '" & Replace(TBdgGroupWordNum.Text, "'", "''") & "', '" & Replace(DataGrid1.Items(I).Cells(6).Text, "'", "''") & "')  "
                    End If
                    ToolsFun.MsDbFun.GetDbExec(strSql, , cn)

                End If
            End If
        Next
        ToolsFun.MsDbFun.CloseConn(cn)

    End Sub

    ''' <summary>
    ''' Reads actPay and actPayVisa directly, with optional actPay1 and actPayVisa1 sub-payment
    ''' lines. Where a sub-line exists, IsNull makes its plan, outlay and money replace those of the
    ''' visa line, and a Case expression does the same for the exchange number.
    ''' </summary>
    Private Function GetNewDataDT() As DataTable
        Dim strSql As String
        strSql = " Select PV.acmYear, PV.acmNo, PV.acmNoPrv, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo, PV1.acpPayNo1, PV1.acvSubNo1 " _
            & vbCrLf & "           , IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode " _
            & vbCrLf & "           , PN.plnPlanCode +' ' + PN.plnPlanName As PlanName " _
            & vbCrLf & "           , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear " _
            & vbCrLf & "           , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As oulOutlayCode " _
            & vbCrLf & "           , O.oulOutlayCode +' '+  O.oulOutlayName As OulName " _
            & vbCrLf & "           , P.acpPayName As acmPayName  " _
            & vbCrLf & "           , GW.grpWordNum, IsNull(IsNull(M.acmTopWordNum, acmSourWordNum), M.acmWordNum) As acmWordNum  " _
            & vbCrLf & "           , IsNull(PV1.acvMoney, PV.acvMoney) As acvMoney" _
            & vbCrLf & "           , (Case When PV1.acvSubNo1 Is Null Then PV.acvExchNo Else PV1.acvExchNo End) As acvExchNo " _
            & vbCrLf & "           , M.acmKidNum "

        ' DefFlag is built as in LoadDataSet. The memo falls back from the report memo to the
        ' sub-payment memo, then to the payment memo.
        If DDLRptName.SelectedValue = "6" Then
            strSql &= " , ( Case When  " _
                    & vbCrLf & "                  (IsNull(gov_y,'')='' And IsNull(gov_n,'')='')  " _
                    & vbCrLf & "               Or (IsNull(report_y,'')='' And IsNull(report_n,'')='')  " _
                    & vbCrLf & "               Or (IsNull(proc_s,'')='' And IsNull(proc_p,'')='' And IsNull(proc_o,'')='' )  " _
                    & vbCrLf & "               Or (IsNull(check_y,'')='' And IsNull(check_n,'')='')  " _
                    & vbCrLf & "       Then '1' Else '0' End) As  DefFlag " _
                    & vbCrLf & "   , IsNull(R6.acmMemo, IsNull(P1.acpMemo, P.acpMemo)) As acmMemo " _
                    & vbCrLf
        ElseIf Defense_XSS.XSSHtmlEncode(DDLRptName.SelectedValue) = "7" Then
            strSql &= "  , (Case When " _
                    & vbCrLf & "              (IsNull(subsidy_y,'')='' And IsNull(subsidy_n,'')='') " _
                    & vbCrLf & "           Or (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " _
                    & vbCrLf & "           Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " _
                    & vbCrLf & "           Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " _
                    & vbCrLf & "       Then '1' Else '0' End) As  DefFlag " _
                    & vbCrLf & "   , IsNull(R7.acmMemo, IsNull(P1.acpMemo, P.acpMemo)) As acmMemo " _
                    & vbCrLf
        End If


        ' Both sides are limited to @parAcmYear inside the join. A payment matches on its previous
        ' case number when present, and on the line's sub-case, payment year and payment number.
        strSql &= " From (actPay P Join actPayVisa PV On P.acmYear =@parAcmYear And PV.acmYear= @parAcmYear " _
                & vbCrLf & " And P.acmYear =PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " _
                & vbCrLf & " And P.acpPayNo=PV.acpPayNo And IsNull(P.acmNo1,0)=PV.acmNo1 And IsNull(P.acpPayYear,0)=PV.acpPayYear) " _
                & vbCrLf & " Left Join ( actPay1 P1 Join actPayVisa1 PV1 On P1.acmYear =@parAcmYear And PV1.acmYear = @parAcmYear " _
                & vbCrLf & "             And P1.acmYear =PV1.acmYear And P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) And P1.acpPayNo=PV1.acpPayNo " _
                & vbCrLf & "             And P1.acpPayNo1=PV1.acpPayNo1 ) " _
                & vbCrLf & " On PV1.acmYear =PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo =PV.acvNo " _
                & vbCrLf & "    And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1 " _
                & vbCrLf & "    And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2 " _
                & vbCrLf & "    And PV1.acpPayYear =PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo  " _
                & vbCrLf & "  Left Join actMain M On M.acmYear=IsNull(PV1.acmYear, PV.acmYear) And M.acmNo=IsNull(IsNull(PV1.acmNoPrv, PV1.acmNo), IsNull(PV.acmNoprv, PV.acmNo)) " _
                & vbCrLf & "  Left Join codPlanCode PN On PN.codCodever =IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) and PN.plnPlanCode = IsNull(PV1.acvPlanCode, PV.acvPlanCode) " _
                & vbCrLf & "  Left Join codOutlayCode O On   O.codCodever =IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) and O.oulOutlayCode = IsNull(PV1.acvOutlayCode, PV.acvOutlayCode)  " _
                & vbCrLf & "  Left Join RptGroupWordNum GW On GW.acmYear=M.acmYear And GW.acmWordNum=IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) " _
                & vbCrLf

        ' Report rows match the visa line with nulls taken as 0. The sub-payment keys come from
        ' PV1, which are null, and so 0, when a row has no sub-line.
        If DDLRptName.SelectedValue = "6" Then
            strSql = strSql & " Left Join Report6 R6 On PV.acmYear=R6.acmYear And IsNull(PV.acmNoPrv, PV.acmNo)=IsNull(R6.acmNoPrv, R6.acmNo) And R6.acvNo=IsNull(PV.acvNo,0) " _
                            & vbCrLf & "                           And IsNull(PV.acmNo1,0)=R6.acmNo1 And R6.acvNo1=IsNull(PV.acvNo1,0) " _
                            & vbCrLf & "                           And IsNull(PV.acmNo2,0)=R6.acmNo2 And R6.acvNo2=IsNull(PV.acvNo2,0) " _
                            & vbCrLf & "                           And IsNull(PV.acpPayYear,0)= R6.acpPayYear And IsNull(PV.acpPayNo,0)= R6.acpPayNo And R6.acvSubNo=IsNull(PV.acvSubNo, 0) " _
                            & vbCrLf & "                           And IsNull(PV1.acpPayNo1,0)= R6.acpPayNo1 And R6.acvSubNo1=IsNull(PV1.acvSubNo1, 0)  " _
                            & vbCrLf
        ElseIf DDLRptName.SelectedValue = "7" Then
            strSql = strSql & " Left Join Report7 R7 On PV.acmYear=R7.acmYear And IsNull(PV.acmNoPrv, PV.acmNo)=IsNull(R7.acmNoPrv, R7.acmNo) And R7.acvNo=IsNull(PV.acvNo,0) " _
                            & vbCrLf & "                           And IsNull(PV.acmNo1,0)= R7.acmNo1 And  R7.acvNo1=IsNull(PV.acvNo1,0) " _
                            & vbCrLf & "                           And IsNull(PV.acmNo2,0)= R7.acmNo2 And  R7.acvNo2=IsNull(PV.acvNo2,0)" _
                            & vbCrLf & "                           And IsNull(PV.acpPayYear,0)= R7.acpPayYear And IsNull(PV.acpPayNo,0)= R7.acpPayNo And R7.acvSubNo= IsNull(PV.acvSubNo,0) " _
                            & vbCrLf & "                           And IsNull(PV1.acpPayNo1,0)= R7.acpPayNo1 And  R7.acvSubNo1 =IsNull(PV1.acvSubNo1,0)  " _
                            & vbCrLf
        End If
        ' Keeps rows with nonzero money, or with a positive adjust money on a sub-line.
        strSql = strSql _
            & " Where 1=1 And (IsNull(IsNull(PV1.acvMoney, PV.acvMoney),0) <>0 Or IsNull(PV1.acvAdjustMoney,0) >0)  " _
            & vbCrLf

        ' Report 6 limits outlay codes to the 0251 prefix and report 7 to 04, the same prefixes
        ' LoadOulData offers.
        If DDLRptName.SelectedValue = "6" Then
            strSql &= " And IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) Like '0251%'  "
        ElseIf DDLRptName.SelectedValue = "7" Then
            strSql &= " And IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) Like '04%'  "
        End If
        If Me.DDLPlanName.SelectedValue <> "" Then
            strSql &= " And IsNull(PV1.acvPlanCode, PV.acvPlanCode) Like  @parPlanCode "
        End If
        If Me.DDLOul.SelectedValue <> Nothing Then
            strSql &= " And IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) Like  @parOulCode "
        End If
        ' The date range filters on the visa line's date and includes both ends.
        If Me.TBBDate.Text <> Nothing Then
            strSql &= " And PV.acvDate >= @SDate "
        End If
        If Me.TBEDate.Text <> Nothing Then
            strSql &= " And PV.acvDate <= @EDate "
        End If

        If DDLRptName.SelectedValue = "6" And DDLStatus.SelectedValue <> "" Then
            strSql = strSql & " And  ( Case When  " _
                & vbCrLf & "                  (IsNull(gov_y,'')='' And IsNull(gov_n,'')='')  " _
                & vbCrLf & "               Or (IsNull(report_y,'')='' And IsNull(report_n,'')='')  " _
                & vbCrLf & "               Or (IsNull(proc_s,'')='' And IsNull(proc_p,'')='' And IsNull(proc_o,'')='' )  " _
                & vbCrLf & "               Or (IsNull(check_y,'')='' And IsNull(check_n,'')='')  " _
                & vbCrLf & "       Then '1' Else '0' End) =@parStatus "
        End If
        If Defense_XSS.XSSHtmlEncode(DDLRptName.SelectedValue) = "7" And Defense_XSS.XSSHtmlEncode(DDLStatus.SelectedValue) <> "" Then
            strSql = strSql & " And (Case When " _
                & vbCrLf & "              (IsNull(subsidy_y,'')='' And IsNull(subsidy_n,'')='') " _
                & vbCrLf & "           Or (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " _
                & vbCrLf & "           Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " _
                & vbCrLf & "           Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " _
                & vbCrLf & "       Then '1' Else '0' End) =@parStatus "
        End If

        ' Prefix match on "word-payNo-payNo1", trying the group word number first and the plain
        ' word number second. For word A100 with payment 3 and no sub-payment, the key is
        ' "A100-3-0". Typing "A100-3" compares its first 6 characters and matches.
        If Me.TBAcmWordNum.Text <> "" Then
            strSql &= " And ( Left(IsNull(GW.grpWordNum, IsNull(IsNull(M.acmTopWordNum, acmSourWordNum), M.acmWordNum))  +'-'+ Ltrim(IsNull(PV.acpPayNo,0)) +'-'+ Ltrim(IsNull(PV1.acpPayNo1,0) ), Len(@parAcmWordNum))=@parAcmWordNum  " _
                    & vbCrLf & "      Or Left(IsNull(IsNull(M.acmTopWordNum, acmSourWordNum), M.acmWordNum)  +'-'+ Ltrim(IsNull(PV.acpPayNo,0)) +'-'+ Ltrim(IsNull(PV1.acpPayNo1,0)) , Len(@parAcmWordNum)) =@parAcmWordNum ) "
        End If

        ' Unlike LoadDataSet, these pay-name tests don't require a payment number.
        If DDLPayNameFlag.SelectedValue = "0" Then
            strSql &= " And  IsNull(P.acpPayName,'') ='' " & vbCrLf
        ElseIf DDLPayNameFlag.SelectedValue = "1" Then
            strSql &= " And  IsNull(P.acpPayName,'') <>'' " & vbCrLf
        End If
        If Trim(TBPayName.Text) <> "" Then
            strSql &= " And  IsNull(P.acpPayName, '') Like @parAcpPayName " & vbCrLf
        End If
        If Val(Me.TBMoney.Text.Replace(",", "")) <> 0 Then
            strSql &= " And  IsNull(IsNull(PV1.acvMoney, PV.acvMoney),0) = " & Val(Me.TBMoney.Text.Replace(",", "")) & vbCrLf
        End If

        ' Here the budget unit comes from the payment and the work unit from the main case.
        If DDLBgtDepName.SelectedValue <> Nothing Then
            strSql &= "  And  IsNull(P.acpBgtUnitNo,'') =@parAcmBgtDepCode  "
        End If
        If DDLWorkDepName.SelectedValue <> Nothing Then
            strSql &= " And IsNull(M.acmWorkUnitNo,'') = @parAcmWorkDepCode "
        End If

        If Me.TBAcmMemo.Text <> Nothing Then
            If DDLRptName.SelectedValue = "6" Then
                strSql = strSql & " And IsNull(R6.acmMemo, P.acpMemo) Like  @parAcmMemo "
            ElseIf DDLRptName.SelectedValue = "7" Then
                strSql = strSql & " And IsNull(R7.acmMemo, P.acpMemo) Like  @parAcmMemo "
            End If
        End If
        ' Sorting first on the group word number, or on the word number when there is no group,
        ' keeps rows of one group next to each other, so DataGrid1_ItemDataBound hides the
        ' repeated boxes per run.
        strSql = strSql & " Order By IsNull(GW.grpWordNum,  IsNull(IsNull(M.acmTopWordNum, acmSourWordNum), M.acmWordNum)), P.acpPayName, PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo, PV1.acpPayNo1, PV1.acvSubNo "
        Dim cm As New SqlCommand
        Dim cn As SqlConnection
        cn = ToolsFun.MsDbFun.NewConn()
        With cm
            .CommandText = strSql
            .Connection = cn
            .CommandType = CommandType.Text
            With .Parameters
                ' Named @parAcmYear because the joins above use that name; any other name would
                ' make the command fail.
                .Add(New SqlParameter("@parAcmYear", intDefYear))
                If Me.TBBDate.Text <> Nothing Then
                    .Add(New SqlParameter("@SDate", SqlDbType.DateTime))
                    .Item("@SDate").Value = ToolsFun.WebDateFun.StrToDate(Me.TBBDate.Text)
                End If

                If Me.TBEDate.Text <> Nothing Then
                    .Add(New SqlParameter("@EDate", SqlDbType.DateTime))
                    .Item("@EDate").Value = ToolsFun.WebDateFun.StrToDate(Me.TBEDate.Text)
                End If

                If Me.DDLOul.SelectedValue <> Nothing Then
                    If Defense_XSS.XSSHtmlEncode(DDLOul.SelectedValue).IndexOf(":") > 0 Then
                        .Add(New SqlParameter("@parOulCode", Defense_XSS.XSSHtmlEncode(DDLOul.SelectedValue).Split(":")(1) & "%"))
                    Else
                        .Add(New SqlParameter("@parOulCode", Defense_XSS.XSSHtmlEncode(DDLOul.SelectedValue) & "%"))
                    End If
                End If
                If DDLPlanName.SelectedValue <> Nothing Then
                    If DDLPlanName.SelectedValue.IndexOf(":") > 0 Then
                        .Add(New SqlParameter("@parPlanCode", Defense_XSS.XSSHtmlEncode(DDLPlanName.SelectedValue).Split(":")(1) & "%"))
                    Else
                        .Add(New SqlParameter("@parPlanCode", Defense_XSS.XSSHtmlEncode(DDLPlanName.SelectedValue) & "%"))
                    End If
                End If
                If Defense_XSS.XSSHtmlEncode(Me.DDLBgtDepName.SelectedValue) <> Nothing Then
                    .Add(New SqlParameter("@parAcmBgtDepCode", Defense_XSS.XSSHtmlEncode(Me.DDLBgtDepName.SelectedValue)))
                End If
                If Defense_XSS.XSSHtmlEncode(DDLWorkDepName.SelectedValue) <> Nothing Then
                    .Add(New SqlParameter("@parAcmWorkDepCode", Defense_XSS.XSSHtmlEncode(DDLWorkDepName.SelectedValue)))
                End If
                If Defense_XSS.XSSHtmlEncode(Me.TBAcmWordNum.Text) <> Nothing Then
                    .Add(New SqlParameter("@parAcmWordNum", Defense_XSS.XSSHtmlEncode(Me.TBAcmWordNum.Text)))
                End If

                If Defense_XSS.XSSHtmlEncode(Me.TBAcmMemo.Text) <> Nothing Then
                    .Add(New SqlParameter("@parAcmMemo", "%" & Me.TBAcmMemo.Text & "%"))
                End If

                If Trim(TBPayName.Text) <> "" Then
                    .Add(New SqlParameter("@parAcpPayName", "%" & TBPayName.Text & "%"))
                End If

                If Defense_XSS.XSSHtmlEncode(DDLStatus.SelectedValue) <> "" Then
                    .Add(New SqlParameter("@parStatus", Defense_XSS.XSSHtmlEncode(DDLStatus.SelectedValue)))
                End If
            End With

        End With
        ' On failure the message is shown and the function returns an empty table. The connection
        ' is closed either way.
        Try
            Return ToolsFun.MsDbFun.GetDbTable(cm)
        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
            Return New DataTable
        Finally
            ToolsFun.MsDbFun.CloseConn(cn)
        End Try

    End Function

End Class
