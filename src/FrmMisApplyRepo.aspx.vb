' Builds a searchable report of nonzero-amount rows for the session's default year, shows it in a
' paged grid, and lets the user attach a group word number to each row's word number. Page_Load
' checks the session and the menu permission, then on first load makes sure the RptGroupWordNum
' table exists and fills the default dates and the department, plan and outlay lists.
' BtnPrint_Click and DataGrid1_PageIndexChanged both pick a query builder by CBShowType:
' GetNewDataDT joins the actPay and actPayVisa tables directly, and LoadDataSet reads a temporary
' table filled by CreatePayDetailTmpDT. Both builders read the same search controls, adding a SQL
' fragment and its parameter for each filled control. BtnSave_Click writes edited group numbers
' back to RptGroupWordNum, which both queries join to show grpWordNum.
Imports System.Web.UI.WebControls
Imports ToolsFun.WebStrFun
Imports DB.LSBAct.DAT
Imports DB.BasicData.DAT
Imports DB.SystemData.DAT
Imports ToolsFun.WebDDListFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebMsgFun
Imports MyClassLibrary.DateFunLib
Imports ToolsFun.WebDateFun
Imports DB.DALRIVIKFun.DAT.BaseFun
Imports ExcelHelper.ExcelHelper
Imports DB.Base.BIZ
Imports InformationSecurityDefense

Partial Public Class WebForm1
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Read from Session("Default_Year") at the top of every request, before any handler uses it.
    ''' The queries and BtnSave_Click use it as the year key, Page_Load compares it with
    ''' Date.Today.Year - 1911, and LoadPlanData adds 1911 to it to build a calendar date.
    ''' </summary>
    Dim intDefYear As Integer
   
    ''' <summary>
    ''' Runs on every request, postbacks included, so the session and menu checks happen before any
    ''' click or paging handler. When access is refused, Response.End stops the request, so no
    ''' control is filled and no event handler runs.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), "1")
        ' This must come before the first-load block below, which builds the default dates from
        ' it.
        intDefYear = Session("Default_Year")

        '  讀取傳遞引數
        Dim strMenuID As String = Request.QueryString.Item("MenuID")
        '  檢查權限 
        If strMenuID <> Nothing Then
            ' Access depends on the menu row found for MenuID. A missing PK_MnuNo key reads as
            ' Nothing, and & "" turns it into an empty string, so that case is refused the same
            ' way as an empty value.
            Dim sltMenuUserMode As SortedList = SysDataDT.GetMenuModeDT(strMenuID)
            '  檢查權限 
            If sltMenuUserMode("PK_MnuNo") & "" = "" Then
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                ' Ends the request right after the message is queued, so the first-load setup
                ' further down never runs for a refused user.
                Response.End()
            Else
                If IsPostBack = False Then
                    '---依model來啟動某些功能----
                    Dim strModeFun As String = sltMenuUserMode("mnuMode") & ""
                    ' mnuMode is split on & into name=value pairs, and only the lowercased name
                    ' before each = is matched. For example, "A=1&b=2" gives the names "a" and
                    ' "b".
                    Dim strModes() As String = Split(strModeFun, "&")
                    Dim i As Integer
                    For i = 0 To UBound(strModes)
                        Select Case LCase(Split(strModes(i), "=")(0))
                        End Select
                    Next
                End If
            End If
        Else
            ' A request without MenuID gets the same refusal as a menu without permission.
            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        ' Defaults are set only on first load, so on postbacks the user's typed dates and list
        ' choices are kept by view state and are not reset.
        If IsPostBack = False Then
            ' Runs before any query, because both report builders left-join RptGroupWordNum and
            ' would fail if the table were missing.
            Call CheckGroupWordNumTable()
            ' The start date is 1 January of the default year, written in the same year numbering
            ' as intDefYear.
            TBBDate.Text = intDefYear & "/01/01"

            ' A past year ends at 31 December, and the current year ends at the last day of the
            ' current month. For example, with today in 2024 the threshold is 2024 - 1911 = 113,
            ' so a default year of 112 gets 112/12/31.
            If intDefYear < (Date.Today.Year - 1911) Then
                TBEDate.Text = intDefYear & "/12/31"
            Else
                ' The calendar date of the month's last day is built first (in February 2024 that
                ' is 2024/2/29, from DaysInMonth), and BaseBiz.WDateToCDate then turns it into the
                ' text shown in the box.
                TBEDate.Text = BaseBiz.WDateToCDate(Date.Today.Year & "/" & Date.Today.Month & "/" & DateTime.DaysInMonth(Date.Today.Year, Date.Today.Month))
            End If

            Call SetItems(DDLBgtDepName, GetDepDT(), "......", Nothing, False, True)
            Call SetItems(DDLWorkDepName, GetDepDT(), "......", Nothing, False, True)
            ' The plan list must be filled before LoadOulData, which reads
            ' DDLPlanName.SelectedValue to choose the code version and the plan.
            Call LoadPlanData()
            Call LoadOulData()
        End If
    End Sub
    ''' <summary>
    ''' Tests whether RptGroupWordNum exists by running a query whose Where 1=2 can return no rows.
    ''' Only an error from this probe can lead to creating the table.
    ''' </summary>
    Private Sub CheckGroupWordNumTable()
        Dim strSql As String
        strSql = " Select * From RptGroupWordNum Where 1=2"
        Try
            GetDbTable(strSql)
        Catch ex As SqlClient.SqlException
            ' A SqlException with number 208, a missing table, makes the table be created. Any
            ' other exception is swallowed, and the page continues without the table.
            If ex.Number = 208 Then
                ' The script runs as one batch that creates the table and then adds its clustered
                ' primary key.
                strSql = GetCreateGroupWordNumTableSql()
                GetDbExec(strSql)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns the create script for RptGroupWordNum. The key (acmYear, grpWordNum, acmWordNum)
    ''' would allow one word number under several group numbers. BtnSave_Click keeps at most one by
    ''' deleting all of a word number's rows for the year before it inserts.
    ''' </summary>
    Private Function GetCreateGroupWordNumTableSql() As String
        Dim strSql As String

        strSql = " CREATE TABLE [RptGroupWordNum] ( " & vbCrLf & _
                 "               [acmYear] [smallint] NOT NULL  " & vbCrLf & _
                 "           , 	[grpWordNum] [varchar] (10) COLLATE Chinese_Taiwan_Stroke_CI_AS NOT NULL  " & vbCrLf & _
                 "           ,	[acmWordNum] [varchar] (10) COLLATE Chinese_Taiwan_Stroke_CI_AS NOT NULL  " & vbCrLf & _
                 "           ) ON [PRIMARY]  " & vbCrLf & _
                 "   ;  " & vbCrLf & _
                 "   ALTER TABLE [dbo].[RptGroupWordNum] WITH NOCHECK ADD  " & vbCrLf & _
                 "           CONSTRAINT [PK_RptGroupWordNum] PRIMARY KEY  CLUSTERED   " & vbCrLf & _
                 "       (  " & vbCrLf & _
                 "           [acmYear]  " & vbCrLf & _
                 "       ,	[grpWordNum]  " & vbCrLf & _
                 "       ,   [acmWordNum]  " & vbCrLf & _
                 "       )  ON [PRIMARY]   " & vbCrLf & _
                 "  ;  " & vbCrLf
        GetCreateGroupWordNumTableSql = strSql
    End Function
    ''' <summary>
    ''' Lists the plans valid on today's month and day in the default year, converted to a calendar
    ''' year by adding 1911. For example, default year 112 on 5 March gives "2023/3/5". LoadOulData
    ''' later splits the selected value on ":" and expects exactly two parts.
    ''' </summary>
    Private Sub LoadPlanData()
        Dim strTranDate As String = (intDefYear + 1911) & "/" & Date.Today.Month & "/" & Date.Today.Day
        Call SetItems(DDLPlanName, GetDepPlanDT(, intDefYear, , , strTranDate, 1, ":", False, 2), "......", Nothing, False, True)
    End Sub

    ''' <summary>
    ''' Every new search starts again at page 0 with no row selected, because the new result may
    ''' have fewer pages than the old page index needs.
    ''' </summary>
    Protected Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        '====翻頁時所有項次回復為未選取====
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
        Dim dtbReport As DataTable
        ' The checkbox picks the query. Both queries return the grid's shared columns under the
        ' same names, such as acmWordNum, grpWordNum, PlanName, OulName and acvMoney, so the one
        ' grid can show either result.
        If CBShowType.Checked = True Then
            dtbReport = GetNewDataDT()
          
        Else
            dtbReport = LoadDataSet()
        End If
        DataGrid1.DataSource = dtbReport
        DataGrid1.DataBind()

       
    End Sub

    ''' <summary>
    ''' Fills the outlay list for the selected plan, limited to outlay codes beginning with 0251 or
    ''' 04. Each item's value is "codeVersion:outlayCode", the form the report builders split on ":"
    ''' to build a Like prefix for the outlay code.
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        Dim intCodeVer As Integer = 0
        Dim strPlanCode As String = ""
        Dim strOulFilter As String
        strOulFilter = " And (A.oulOutlayCode Like '0251%' Or A.oulOutlayCode Like '04%' ) "
        ' With no plan chosen, the code version stays 0 and the plan code stays empty.
        If DDLPlanName.SelectedValue <> "" Then
            Dim strCode() As String = DDLPlanName.SelectedValue.Split(":")
            ' UBound 1 means exactly two parts, so "112:A01" gives version 112 and plan A01. Val
            ' turns a non-numeric version into 0, and any other number of parts falls back to 0
            ' and an empty plan code.
            If UBound(strCode) = 1 Then
                intCodeVer = Val(strCode(0))
                strPlanCode = strCode(1)
            Else
                intCodeVer = 0
                strPlanCode = ""
            End If
        End If
        ' The Code column joins the version and the outlay code with ':', using LTRIM(STR()) so
        ' the version has no padding. It is passed with today's date.
        Call SetItems(DDLOul, GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code" _
                                                 & ", A.oulOutlayCode+ '   '+ A.oulOutlayName as Name " _
                                                 , intCodeVer, , strPlanCode, , Date.Today.Date _
                                                 , , ":", True, , strOulFilter), "......", Nothing, False, False)
        If parOulCode <> Nothing Then
            ' The value to find is rebuilt in the same version:code form, using the default year
            ' as the version when no plan version is known. The index FindIdx returns becomes the
            ' selected index.
            DDLOul.SelectedIndex = FindIdx(DDLOul.Items, IIf(intCodeVer = 0, intDefYear & ":" & parOulCode, intCodeVer & ":" & parOulCode))
        End If
      
    End Sub
    ''' <summary>
    ''' First has CreatePayDetailTmpDT build the temporary table ##_TD on sqlConn from the end date,
    ''' year, outlay, plan, departments and report choice. It then queries that table on the same
    ''' connection. Because a ## table lives on the session that created it, the Select has to run
    ''' on sqlConn before CloseConn. The extra columns, joins and filters depend on DDLRptName.
    ''' </summary>
    Private Function LoadDataSet() As DataTable
        Dim strDefTempTable As String
        Dim strSQL As String
        Dim sqlConn As SqlClient.SqlConnection = NewConn()
        strDefTempTable = CreatePayDetailTmpDT(InformationSecurityDefense.XSSHtmlEncode(TBEDate.Text), , intDefYear _
                  , InformationSecurityDefense.XSSHtmlEncode(DDLOul.SelectedValue), InformationSecurityDefense.XSSHtmlEncode(DDLPlanName.SelectedValue), , , InformationSecurityDefense.XSSHtmlEncode(DDLBgtDepName.SelectedValue) _
                  , InformationSecurityDefense.XSSHtmlEncode(DDLWorkDepName.SelectedValue), InformationSecurityDefense.XSSHtmlEncode(DDLRptName.SelectedValue), "##_TD", sqlConn)
        ' These columns are shared by every report choice. acmNo1 is turned from null into 0 so
        ' that it matches the IsNull(...,0) comparisons in the joins below.
        strSQL = " Select M.acmWordNum, DS.acmYear, DS.acmNo, DS.acmNoPrv, DS.acvNo " & vbCrLf &
                 "           , IsNull(DS.acmNo1,0) As acmNo1, DS.acvNo1, DS.acmNo2, DS.acvNo2 " & vbCrLf &
                 "           , DS.acpPayYear, DS.acpPayNo, DS.acvSubNo " & vbCrLf &
                 "           , DS.acpPayNo1, DS.acvSubNo1 " & vbCrLf &
                 "           , DS.acvMoney " & vbCrLf &
                 "           , P.plnPlanCode + ' ' + P.plnPlanName As PlanName " & vbCrLf &
                 "           , O.oulOutlayCode + ' ' + O.oulOutlayName As OulName    " & vbCrLf &
                 "           , O.oulOutlayCode, M.acmKidNum, PP.acpPayName As acmPayName  " & vbCrLf &
                 "           , DS.acvExchNo, GW.grpWordNum " & vbCrLf
        ' Report choices "6" and "7" each add a DefFlag column and a memo that prefers the report
        ' table's memo over the row's own. DefFlag is '1' when any one answer group has all of its
        ' fields empty, for example both gov_y and gov_n blank. Otherwise it is '0'.
        If DDLRptName.SelectedValue = "6" Then
            strSQL &= " , ( Case When  " & vbCrLf &
                      "                  (IsNull(gov_y,'')='' And IsNull(gov_n,'')='')  " & vbCrLf &
                      "               Or (IsNull(report_y,'')='' And IsNull(report_n,'')='')  " & vbCrLf &
                      "               Or (IsNull(proc_s,'')='' And IsNull(proc_p,'')='' And IsNull(proc_o,'')='' )  " & vbCrLf &
                      "               Or (IsNull(check_y,'')='' And IsNull(check_n,'')='')  " & vbCrLf &
                      "       Then '1' Else '0' End) As  DefFlag " & vbCrLf &
                      "   , IsNull(R6.acmMemo, DS.acmMemo) As acmMemo " & vbCrLf
        ElseIf DDLRptName.SelectedValue = "7" Then
            ' The same flag rule applies here over the subsidy, finish, bgt and check answer
            ' groups.
            strSQL &= "  , (Case When " & vbCrLf &
                      "              (IsNull(subsidy_y,'')='' And IsNull(subsidy_n,'')='') " & vbCrLf &
                      "           Or (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " & vbCrLf &
                      "           Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " & vbCrLf &
                      "           Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " & vbCrLf &
                      "       Then '1' Else '0' End) As  DefFlag " & vbCrLf &
                      "   , IsNull(R7.acmMemo, DS.acmMemo) As acmMemo " & vbCrLf
        End If
        ' M and M1 are matched through acmNoPrv, while PP falls back to acmNo when acmNoPrv is
        ' null. A null payment year or payment number counts as 0 on both sides, so a row without
        ' a payment still finds its PP row keyed with zeros.
        strSQL &= "   From   " & vbCrLf &
                 "              " & strDefTempTable & "   DS " & vbCrLf &
                 "  Left Join codPlanCode P On P.codCodever =DS.acvOutlayYear and p.plnPlanCode = DS.acvPlanCode " & vbCrLf &
                 "  Left Join codOutlayCode O On   O.codCodever =DS.acvOutlayYear and O.oulOutlayCode = DS.acvOutlaycode " & vbCrLf &
                 "  Left Join actMain M on M.acmYear=DS.acmYear and M.acmNo=ds.acmNoPrv " & vbCrLf &
                 "  Left Join actMain1 M1 on M1.acmYear=DS.acmYear and M1.acmNo=DS.acmNoPrv And M1.acmNo1=DS.acmNo1 " & vbCrLf &
                 "  Left Join actPay PP On PP.acmYear=DS.acmYear And PP.acmNo=IsNull(DS.acmNoPrv, DS.acmNo) " & _
                 " And IsNull(PP.acmNo1,0)=DS.acmNo1 And IsNull(PP.acpPayYear,0)=IsNull(DS.acpPayYear,0) And IsNull(PP.acpPayNo,0)=IsNull(DS.acpPayNo,0) " & vbCrLf &
                 "  Left Join RptGroupWordNum GW On GW.acmYear=M.acmYear And GW.acmWordNum=M.acmWordNum "
        ' Report rows attach at case level. Any key that is zero or null in Report6 becomes null
        ' through NullIF and so matches whatever the row has, while the acv sub-numbers must be 0.
        ' For example, R6.acmNo1 = 0 matches a row with acmNo1 = 3, but R6.acmNo1 = 2 does not.
        If DDLRptName.SelectedValue = "6" Then
            strSQL &= " Left Join Report6 R6 On DS.acmYear=R6.acmYear And IsNull(DS.acmNoPrv, DS.acmNo)=IsNull(R6.acmNoPrv, R6.acmNo) And R6.acvNo=0 " & vbCrLf &
                      "                            And IsNull(DS.acmNo1,0)=IsNull(NullIF(R6.acmNo1, 0), IsNull(DS.acmNo1,0)) And R6.acvNo1=0 " & vbCrLf &
                      "                            And IsNull(DS.acmNo2,0)=IsNull(NullIF(R6.acmNo2, 0), IsNull(DS.acmNo2,0)) And R6.acvNo2=0 " & vbCrLf &
                      "                            And IsNull(DS.acpPayYear,0)=IsNull(NullIF(R6.acpPayYear,0),IsNull(DS.acpPayYear,0)) " & _
                      " And IsNull(DS.acpPayNo,0)=IsNull(NullIF(R6.acpPayNo,0),IsNull(DS.acpPayNo,0))  And R6.acvSubNo=0 " & vbCrLf &
                      "                            And IsNull(DS.acpPayNo1,0)=IsNull(NullIF(R6.acpPayNo1,0),IsNull(DS.acpPayNo1,0)) And R6.acvSubNo1=0 " & vbCrLf
        ElseIf DDLRptName.SelectedValue = "7" Then
            ' Uses the same zero-as-wildcard matching as the Report6 join, against Report7.
            strSQL &= " Left Join Report7 R7 On DS.acmYear=R7.acmYear And IsNull(DS.acmNoPrv, DS.acmNo)=IsNull(R7.acmNoPrv, R7.acmNo) And R7.acvNo=0 " & vbCrLf &
                      "                            And IsNull(DS.acmNo1,0)=IsNull(NullIF(R7.acmNo1,0), IsNull(DS.acmNo1,0))  And  R7.acvNo1=0 " & vbCrLf &
                      "                            And IsNull(DS.acmNo2,0)=IsNull(NullIF(R7.acmNo2,0), IsNull(DS.acmNo2,0))  And  R7.acvNo2=0 " & vbCrLf &
                      "                            And IsNull(DS.acpPayYear,0)=IsNull(NullIF(R7.acpPayYear,0),IsNull(DS.acpPayYear,0)) " & _
                      " And IsNull(DS.acpPayNo,0)=IsNull(NullIF(R7.acpPayNo,0), IsNull(DS.acpPayNo,0))  And R7.acvSubNo=0 " & vbCrLf &
                      "                            And IsNull(DS.acpPayNo1,0)=IsNull(NullIF(R7.acpPayNo1,0), IsNull(DS.acpPayNo1,0)) And  R7.acvSubNo1 =0 " & vbCrLf
        End If
        ' Rows with a zero or null amount are always dropped. The 1=1 lets every later filter
        ' begin with And.
        strSQL &= " Where 1=1 And IsNull(acvMoney,0) <>0 " & vbCrLf
        ' The status filter repeats the DefFlag expression because a Select alias cannot be used
        ' in Where. It applies only when report 6 is chosen and a status is selected, and it
        ' compares the computed flag with @parStatus.
        If InformationSecurityDefense.XSSHtmlEncode(DDLRptName.SelectedValue) = "6" And InformationSecurityDefense.XSSHtmlEncode(DDLStatus.SelectedValue) <> "" Then
            strSQL &= " And  ( Case When  " & vbCrLf &
                      "                  (IsNull(gov_y,'')='' And IsNull(gov_n,'')='')  " & vbCrLf &
                      "               Or (IsNull(report_y,'')='' And IsNull(report_n,'')='')  " & vbCrLf &
                      "               Or (IsNull(proc_s,'')='' And IsNull(proc_p,'')='' And IsNull(proc_o,'')='' )  " & vbCrLf &
                      "               Or (IsNull(check_y,'')='' And IsNull(check_n,'')='')  " & vbCrLf &
                      "       Then '1' Else '0' End) =@parStatus "
        End If
        If InformationSecurityDefense.XSSHtmlEncode(DDLRptName.SelectedValue) = "7" And InformationSecurityDefense.XSSHtmlEncode(DDLStatus.SelectedValue) <> "" Then
            strSQL &= " And (Case When " & vbCrLf &
                      "              (IsNull(subsidy_y,'')='' And IsNull(subsidy_n,'')='') " & vbCrLf &
                      "           Or (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " & vbCrLf &
                      "           Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " & vbCrLf &
                      "           Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " & vbCrLf &
                      "       Then '1' Else '0' End) =@parStatus "
        End If

        ' A typed word number matches either the group number or the row's own word number, so
        ' searching by a group number returns every word number grouped under it.
        If TBAcmWordNum.Text <> "" Then
            strSQL = strSQL & " And (GW.grpWordNum =@parAcmWordNum Or M.acmWordNum =@parAcmWordNum ) "
        End If

        ' Flag "0" keeps payments that have a number but no name, and "1" keeps those with a name.
        ' Any other value adds no filter. Rows without a payment number pass neither filter.
        If DDLPayNameFlag.SelectedValue = "0" Then
            strSQL = strSQL & " And ( IsNull(PP.acpPayNo,0) >0 And IsNull(PP.acpPayName,'')='' ) "
        ElseIf DDLPayNameFlag.SelectedValue = "1" Then
            strSQL = strSQL & " And ( IsNull(PP.acpPayNo,0) >0 And IsNull(PP.acpPayName,'')<>'' )  "
        End If

        ' The payee filter falls back to the temporary table's acmPayName when the payment has no
        ' name, and then to an empty string.
        If Trim(TBPayName.Text) <> "" Then
            strSQL = strSQL & " And  IsNull(PP.acpPayName, IsNull(DS.acmPayName, '')) Like @parAcpPayName " & vbCrLf
        End If


        ' Commas are removed before Val, so "1,200" filters on exactly 1200. Text that evaluates
        ' to 0, or is not a number, gives 0, which equals Nothing for a number, so no amount
        ' filter is added.
        If Val(Replace(TBMoney.Text, ",", "")) <> Nothing Then
            strSQL = strSQL & " And  IsNull(DS.acvMoney,0) = " & Val(Replace(TBMoney.Text, ",", "")) & vbCrLf
        End If

        ' In VB a String compared with Nothing equals the empty string, so an empty selection adds
        ' no filter. The budget unit is taken from M1 before M, and within each from acmBgtUnitNo
        ' before acmWorkUnitNo.
        If DDLBgtDepName.SelectedValue <> Nothing Then
            strSQL = strSQL & "  And  IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) =@parAcmBgtDepCode  "
        End If
        ' The work unit is taken from M1 before M. A missing unit compares as '' and so never
        ' equals a selected department.
        If DDLWorkDepName.SelectedValue <> Nothing Then
            strSQL = strSQL & "  And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo),'') = @parAcmWorkDepCode "
        End If
        ' The memo search applies only with report 6 or 7, the two choices that join a report
        ' table. With any other choice, the typed memo adds no SQL.
        If TBAcmMemo.Text <> Nothing Then
            If DDLRptName.SelectedValue = "6" Then
                strSQL = strSQL & " And IsNull(R6.acmMemo, DS.acmMemo) Like  @parAcmMemo "
            ElseIf DDLRptName.SelectedValue = "7" Then
                strSQL = strSQL & " And IsNull(R7.acmMemo, DS.acmMemo) Like  @parAcmMemo "
            End If
        End If

        ' A filter's parameter has to be added whenever its SQL fragment is. Otherwise SQL Server
        ' rejects the command because the variable is not declared.
        Dim dbcSelect As New SqlClient.SqlCommand
        With dbcSelect
            .CommandText = strSQL
            .Connection = sqlConn
            .CommandType = CommandType.Text
            With .Parameters
                .Add(New SqlClient.SqlParameter("@acmYear", intDefYear))
                If InformationSecurityDefense.XSSHtmlEncode(DDLStatus.SelectedValue) <> "" Then
                    .Add(New SqlClient.SqlParameter("@parStatus", InformationSecurityDefense.XSSHtmlEncode(DDLStatus.SelectedValue)))
                End If
                ' The dates pass through StrToDate and are bound as DateTime parameters.
                If TBBDate.Text <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@SDate", SqlDbType.DateTime))
                    dbcSelect.Parameters("@SDate").Value = StrToDate(TBBDate.Text)

                End If
                If TBEDate.Text <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@EDate", SqlDbType.DateTime))
                    dbcSelect.Parameters("@EDate").Value = StrToDate(TBEDate.Text)
                End If
                If DDLOul.SelectedValue <> Nothing Then
                    ' IndexOf > 0 needs text before the ':', so "112:0251" becomes the prefix
                    ' pattern "0251%". A value without a colon, or one that starts with ':', is
                    ' used whole with % appended.
                    If InformationSecurityDefense.XSSHtmlEncode(DDLOul.SelectedValue).IndexOf(":") > 0 Then
                        .Add(New SqlClient.SqlParameter("@parOulCode", InformationSecurityDefense.XSSHtmlEncode(DDLOul.SelectedValue).Split(":")(1) & "%"))
                    Else
                        .Add(New SqlClient.SqlParameter("@parOulCode", InformationSecurityDefense.XSSHtmlEncode(DDLOul.SelectedValue) & "%"))
                    End If
                End If
                If DDLPlanName.SelectedValue <> Nothing Then
                    ' This is the same version:code split as for the outlay, giving a plan-code
                    ' prefix pattern.
                    If InformationSecurityDefense.XSSHtmlEncode(DDLPlanName.SelectedValue).IndexOf(":") > 0 Then
                        .Add(New SqlClient.SqlParameter("@parPlanCode", InformationSecurityDefense.XSSHtmlEncode(DDLPlanName.SelectedValue).Split(":")(1) & "%"))
                    Else
                        .Add(New SqlClient.SqlParameter("@parPlanCode", InformationSecurityDefense.XSSHtmlEncode(DDLPlanName.SelectedValue) & "%"))
                    End If
                End If
                If DDLBgtDepName.SelectedValue <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parAcmBgtDepCode", InformationSecurityDefense.XSSHtmlEncode(DDLBgtDepName.SelectedValue)))
                End If
                If DDLWorkDepName.SelectedValue <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parAcmWorkDepCode", InformationSecurityDefense.XSSHtmlEncode(DDLWorkDepName.SelectedValue)))
                End If
                If TBAcmWordNum.Text <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parAcmWordNum", InformationSecurityDefense.XSSHtmlEncode(TBAcmWordNum.Text)))
                End If
                If TBAcmMemo.Text <> Nothing Then
                    ' The memo and payee patterns wrap the raw text in % for a match anywhere in
                    ' the field. Any % or _ the user types also acts as a Like wildcard.
                    .Add(New SqlClient.SqlParameter("@parAcmMemo", "%" & TBAcmMemo.Text & "%"))
                End If
                If Trim(TBPayName.Text) <> "" Then
                    .Add(New SqlClient.SqlParameter("@parAcpPayName", "%" & TBPayName.Text & "%"))
                End If
            End With
        End With
        ' Exceptions are not caught here and reach the calling handler. Finally still closes the
        ' connection in both outcomes.
        Try
            Return GetDbTable(dbcSelect)
        Finally
            CloseConn(sqlConn)
        End Try
    End Function

    ''' <summary>
    ''' Hides the group-number box on a row whose cell 6 text equals the cell 6 text of the row
    ''' before it, so only the first row of a run shows an editable box. ItemIndex &gt; 0 skips the
    ''' header, whose index is -1, and the first row of each page. Cell 6 holds the word number that
    ''' BtnSave_Click saves against.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemIndex > 0 Then
            If e.Item.Cells(6).Text = DataGrid1.Items(e.Item.ItemIndex - 1).Cells(6).Text Then
                Dim TBdgGroupWordNum As TextBox = CType(e.Item.FindControl("TBdgGroupWordNum"), TextBox)
                TBdgGroupWordNum.Visible = False
            End If
        End If
    End Sub


    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        Dim dtbReport As DataTable
        ' The requested page is set before requerying, and the filters are read again from the
        ' controls, so edits made to them since the last search take effect on the new page.
        DataGrid1.CurrentPageIndex = e.NewPageIndex
        If CBShowType.Checked = True Then
            dtbReport = GetNewDataDT()
        Else
            dtbReport = LoadDataSet()
        End If

        ' Rounds up to whole pages and clamps the index when the new result is shorter. For
        ' example, 45 rows at PageSize 20 give 3 pages, so a request for page index 5 shows
        ' index 2. With no rows, index 0 is shown.
        Dim intPageCount As Integer = dtbReport.Rows.Count \ DataGrid1.PageSize
        If dtbReport.Rows.Count Mod DataGrid1.PageSize > 0 Then intPageCount += 1
        If e.NewPageIndex > intPageCount - 1 Then
            DataGrid1.CurrentPageIndex = Math.Max(intPageCount - 1, 0)
        End If
        DataGrid1.DataSource = dtbReport
        DataGrid1.DataBind()


    End Sub

Protected Sub DataGrid1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DataGrid1.SelectedIndexChanged

End Sub
    ''' <summary>
    ''' The target page follows the deepest nonzero key, checked in the order payNo1, payNo,
    ''' acmNo2, acmNo1. For example, only acmNo1 = 2 leads to FrmCaseSubApply. A kid number of
    ''' "other", in any case, always leads to FrmOtherApply.
    ''' </summary>
    Public Function GetUrlTxt(ByVal parAcmWordNum As String, ByVal parAcmKidNum As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = 0 _
                           , Optional ByVal parAcmNo2 As Integer = 0, Optional ByVal parAcpPayYear As Integer = 0 _
                           , Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0) As String
        Dim strHref As String
        ' LCase makes "Other" and "OTHER" go to the same page as "other".
        Select Case LCase(parAcmKidNum)
            Case "other"
                strHref = "~/Pay/FrmOtherApply.aspx?MenuID=1332&"
            Case Else
                If parAcpPayNo1 > 0 Then
                    strHref = "~/Pay/FrmOffSet.aspx?MenuID=1333&"
                ElseIf parAcpPayNo > 0 Then
                    strHref = "~/Pay/FrmCaseApply.aspx?MenuID=1331&"
                ElseIf parAcmNo2 > 0 Then
                    strHref = "~/Bid/FrmCaseBid.aspx?MenuID=1323&"
                ElseIf parAcmNo1 > 0 Then
                    strHref = "~/Act/FrmCaseSubApply.aspx?MenuID=1322&"
                Else
                    strHref = "~/Act/FrmCaseApply.aspx?MenuID=1321&"
                End If
        End Select

        Dim strPara As String

        ' Every key is written to the query string, zeros included. For example, payNo 5 with no
        ' payNo1 gives FrmCaseApply.aspx?MenuID=1331&acmkidnum=... with acppayno=5&acppayno1=0 at
        ' the end.
        strPara = "acmkidnum=" & parAcmKidNum & "&acmwordnum=" & parAcmWordNum _
            & "&acmyear=" & parAcmYear & "&acmno=" & parAcmNo _
            & "&acmno1=" & parAcmNo1 & "&acmno2=" & parAcmNo2 _
            & "&acppayyear=" & parAcpPayYear & "&acppayno=" & parAcpPayNo & "&acppayno1=" & parAcpPayNo1
        Return strHref & strPara
    End Function

    ''' <summary>
    ''' Saves only rows whose box is visible, that is, the first row of each run of equal word
    ''' numbers on the current page. A row is saved when its trimmed text differs from the box's
    ''' trimmed ToolTip. Clearing the box, or typing the word number itself, deletes the grouping
    ''' without inserting a new one.
    ''' </summary>
    Protected Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim intI As Integer
        Dim sqlConn As SqlClient.SqlConnection = NewConn()
        Dim strSql As String
        Dim TBdgGroupWordNum As TextBox
        For intI = 0 To DataGrid1.Items.Count - 1
            TBdgGroupWordNum = CType(DataGrid1.Items(intI).FindControl("TBdgGroupWordNum"), TextBox)
            If TBdgGroupWordNum.Visible = True Then
                If Trim(TBdgGroupWordNum.Text) <> Trim(TBdgGroupWordNum.ToolTip) Then
                    ' The delete runs before the insert in the same batch, so a new group number
                    ' replaces the old one instead of hitting the primary key. Single quotes are
                    ' doubled so a ' stays inside the string literal.
                    strSql = " Delete From RptGroupWordNum Where acmYear= " & intDefYear & " And acmWordNum='" & Replace(DataGrid1.Items(intI).Cells(6).Text, "'", "''") & "'" & vbCrLf & _
                             "; " & vbCrLf
                    If Trim(TBdgGroupWordNum.Text) <> "" AndAlso Trim(TBdgGroupWordNum.Text) <> DataGrid1.Items(intI).Cells(6).Text Then
                        strSql &= " Insert RptGroupWordNum (acmYear, grpWordNum, acmWordNum) Values(" & intDefYear & ", '" & Replace(TBdgGroupWordNum.Text, "'", "''") & "', '" & Replace(DataGrid1.Items(intI).Cells(6).Text, "'", "''") & "')  "
                    End If
                    ' Each changed row runs as its own batch on the connection shared by the whole
                    ' loop.
                    GetDbExec(strSql, , sqlConn)
                End If
            End If
        Next
        CloseConn(sqlConn)
    End Sub

    ''' <summary>
    ''' Builds the report directly from actPay and actPayVisa, with optional actPay1 and actPayVisa1
    ''' rows. Where a PV1 row joins, its plan, outlay, amount and exchange number replace PV's. The
    ''' word number shown, grouped on and searched is acmTopWordNum, then acmSourWordNum, then
    ''' acmWordNum.
    ''' </summary>
    Private Function GetNewDataDT() As DataTable
        ' acvExchNo follows whether PV1.acvSubNo1 is null, meaning whether a PV1 row joined,
        ' rather than IsNull on the value itself. So a joined PV1 row with a null exchange number
        ' still gives null.
        Dim strSQL As String = " Select PV.acmYear, PV.acmNo, PV.acmNoPrv, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo, PV1.acpPayNo1, PV1.acvSubNo1 " & vbCrLf & _
                               "           , IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode " & vbCrLf & _
                               "           , PN.plnPlanCode +' ' + PN.plnPlanName As PlanName " & vbCrLf & _
                               "           , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear " & vbCrLf & _
                               "           , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As oulOutlayCode " & vbCrLf & _
                               "           , O.oulOutlayCode +' '+  O.oulOutlayName As OulName " & vbCrLf & _
                               "           , P.acpPayName As acmPayName  " & vbCrLf & _
                               "           , GW.grpWordNum, IsNull(IsNull(M.acmTopWordNum, acmSourWordNum), M.acmWordNum) As acmWordNum  " & vbCrLf & _
                               "           , IsNull(PV1.acvMoney, PV.acvMoney) As acvMoney" & vbCrLf & _
                               "           , (Case When PV1.acvSubNo1 Is Null Then PV.acvExchNo Else PV1.acvExchNo End) As acvExchNo " & vbCrLf & _
                               "           , M.acmKidNum "
        ' Gives the same DefFlag rule as in LoadDataSet, but the memo falls back to P1's payment
        ' memo and then to P's.
        If DDLRptName.SelectedValue = "6" Then
            strSQL = strSQL & " , ( Case When  " & vbCrLf & _
                              "                  (IsNull(gov_y,'')='' And IsNull(gov_n,'')='')  " & vbCrLf & _
                              "               Or (IsNull(report_y,'')='' And IsNull(report_n,'')='')  " & vbCrLf & _
                              "               Or (IsNull(proc_s,'')='' And IsNull(proc_p,'')='' And IsNull(proc_o,'')='' )  " & vbCrLf & _
                              "               Or (IsNull(check_y,'')='' And IsNull(check_n,'')='')  " & vbCrLf & _
                              "       Then '1' Else '0' End) As  DefFlag " & vbCrLf & _
                              "   , IsNull(R6.acmMemo, IsNull(P1.acpMemo, P.acpMemo)) As acmMemo " & vbCrLf

        ElseIf DDLRptName.SelectedValue = "7" Then
            strSQL = strSQL & "  , (Case When " & vbCrLf & _
                              "              (IsNull(subsidy_y,'')='' And IsNull(subsidy_n,'')='') " & vbCrLf & _
                              "           Or (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " & vbCrLf & _
                              "           Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " & vbCrLf & _
                              "           Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " & vbCrLf & _
                              "       Then '1' Else '0' End) As  DefFlag " & vbCrLf & _
                              "   , IsNull(R7.acmMemo, IsNull(P1.acpMemo, P.acpMemo)) As acmMemo " & vbCrLf
        End If
        ' P.acmNo is matched to PV.acmNoPrv when that is set, otherwise to PV.acmNo, and the
        ' sub-case, payment year and payment number to the line's. Both tables are limited to
        ' the default year.
        strSQL = strSQL & " From (actPay P Join actPayVisa PV On P.acmYear =@parAcmYear And PV.acmYear= @parAcmYear " & vbCrLf & _
                          " And P.acmYear =PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf & _
                          " And P.acpPayNo=PV.acpPayNo And IsNull(P.acmNo1,0)=PV.acmNo1 And IsNull(P.acpPayYear,0)=PV.acpPayYear) " & vbCrLf & _
                          " Left Join ( actPay1 P1 Join actPayVisa1 PV1 On P1.acmYear =@parAcmYear And PV1.acmYear = @parAcmYear " & vbCrLf & _
                          "             And P1.acmYear =PV1.acmYear And P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) And P1.acpPayNo=PV1.acpPayNo " & vbCrLf & _
                          "             And P1.acpPayNo1=PV1.acpPayNo1 ) " & vbCrLf & _
                          " On PV1.acmYear =PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo =PV.acvNo " & vbCrLf & _
                          "    And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1 " & vbCrLf & _
                          "    And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2 " & vbCrLf & _
                          "    And PV1.acpPayYear =PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo  " & vbCrLf & _
                          "  Left Join actMain M On M.acmYear=IsNull(PV1.acmYear, PV.acmYear) And M.acmNo=IsNull(IsNull(PV1.acmNoPrv, PV1.acmNo), IsNull(PV.acmNoprv, PV.acmNo)) " & vbCrLf & _
                          "  Left Join codPlanCode PN On PN.codCodever =IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) and PN.plnPlanCode = IsNull(PV1.acvPlanCode, PV.acvPlanCode) " & vbCrLf & _
                          "  Left Join codOutlayCode O On   O.codCodever =IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) and O.oulOutlayCode = IsNull(PV1.acvOutlayCode, PV.acvOutlayCode)  " & vbCrLf & _
                          "  Left Join RptGroupWordNum GW On GW.acmYear=M.acmYear And GW.acmWordNum=IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) " & vbCrLf
        ' Uses the same zero-as-wildcard matching as in LoadDataSet, keyed on PV. acpPayNo1 comes
        ' from PV1, which is null when no PV1 row joined and then counts as 0.
        If DDLRptName.SelectedValue = "6" Then
            strSQL = strSQL & " Left Join Report6 R6 On PV.acmYear=R6.acmYear And IsNull(PV.acmNoPrv, PV.acmNo)=IsNull(R6.acmNoPrv, R6.acmNo) And R6.acvNo=0 " & vbCrLf & _
                              "                           And IsNull(PV.acmNo1,0)=IsNull(NullIF(R6.acmNo1, 0), IsNull(PV.acmNo1,0)) And R6.acvNo1=0 " & vbCrLf & _
                              "                           And IsNull(PV.acmNo2,0)=IsNull(NullIF(R6.acmNo2, 0), IsNull(PV.acmNo2,0)) And R6.acvNo2=0 " & vbCrLf & _
                              "                           And IsNull(PV.acpPayYear,0)=IsNull(NullIF(R6.acpPayYear,0),IsNull(PV.acpPayYear,0)) " & _
                              " And IsNull(PV.acpPayNo,0)=IsNull(NullIF(R6.acpPayNo,0),IsNull(PV.acpPayNo,0))  And R6.acvSubNo=0 " & vbCrLf & _
                              "                           And IsNull(PV1.acpPayNo1,0)=IsNull(NullIF(R6.acpPayNo1,0),IsNull(PV1.acpPayNo1,0)) And R6.acvSubNo1=0 " & vbCrLf
        ElseIf DDLRptName.SelectedValue = "7" Then
            strSQL = strSQL & " Left Join Report7 R7 On PV.acmYear=R7.acmYear And IsNull(PV.acmNoPrv, PV.acmNo)=IsNull(R7.acmNoPrv, R7.acmNo) And R7.acvNo=0 " & vbCrLf & _
                              "                           And IsNull(PV.acmNo1,0)=IsNull(NullIF(R7.acmNo1,0), IsNull(PV.acmNo1,0))  And  R7.acvNo1=0 " & vbCrLf & _
                              "                           And IsNull(PV.acmNo2,0)=IsNull(NullIF(R7.acmNo2,0), IsNull(PV.acmNo2,0))  And  R7.acvNo2=0 " & vbCrLf & _
                              "                           And IsNull(PV.acpPayYear,0)=IsNull(NullIF(R7.acpPayYear,0),IsNull(PV.acpPayYear,0)) " & _
                              " And IsNull(PV.acpPayNo,0)=IsNull(NullIF(R7.acpPayNo,0), IsNull(PV.acpPayNo,0))  And R7.acvSubNo=0 " & vbCrLf & _
                              "                           And IsNull(PV1.acpPayNo1,0)=IsNull(NullIF(R7.acpPayNo1,0), IsNull(PV1.acpPayNo1,0)) And  R7.acvSubNo1 =0 " & vbCrLf
        End If
        ' The amount test uses PV1's money when a PV1 row joined, and PV's otherwise.
        strSQL = strSQL & " Where 1=1 And IsNull(IsNull(PV1.acvMoney, PV.acvMoney),0) <>0 " & vbCrLf
        ' Reports 6 and 7 each limit the rows to one of the two outlay prefixes that LoadOulData
        ' lists. Other choices keep all outlays.
        If DDLRptName.SelectedValue = "6" Then
            strSQL = strSQL & " And IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) Like '0251%'  "
        ElseIf DDLRptName.SelectedValue = "7" Then
            strSQL = strSQL & " And IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) Like '04%'  "
        End If
        If DDLOul.SelectedValue <> Nothing Then
            strSQL = strSQL & " And IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) Like  @parOulCode "
        End If
        If DDLPlanName.SelectedValue <> Nothing Then
            strSQL = strSQL & " And IsNull(PV1.acvPlanCode, PV.acvPlanCode) Like  @parPlanCode "
        End If
        ' Both dates bound PV.acvDate, and both ends are inclusive.
        If TBBDate.Text <> Nothing Then
            strSQL = strSQL & " And PV.acvDate >= @SDate "
        End If
        If TBEDate.Text <> Nothing Then
            strSQL = strSQL & " And PV.acvDate <= @EDate "
        End If
        If InformationSecurityDefense.XSSHtmlEncode(DDLRptName.SelectedValue) = "6" AndAlso InformationSecurityDefense.XSSHtmlEncode(DDLStatus.SelectedValue) <> "" Then
            strSQL = strSQL & " And  ( Case When  " & vbCrLf & _
                              "                  (IsNull(gov_y,'')='' And IsNull(gov_n,'')='')  " & vbCrLf & _
                              "               Or (IsNull(report_y,'')='' And IsNull(report_n,'')='')  " & vbCrLf & _
                              "               Or (IsNull(proc_s,'')='' And IsNull(proc_p,'')='' And IsNull(proc_o,'')='' )  " & vbCrLf & _
                              "               Or (IsNull(check_y,'')='' And IsNull(check_n,'')='')  " & vbCrLf & _
                              "       Then '1' Else '0' End) =@parStatus "
        End If
        If InformationSecurityDefense.XSSHtmlEncode(DDLRptName.SelectedValue) = "7" AndAlso InformationSecurityDefense.XSSHtmlEncode(DDLStatus.SelectedValue) <> "" Then
            strSQL = strSQL & " And (Case When " & vbCrLf & _
                              "              (IsNull(subsidy_y,'')='' And IsNull(subsidy_n,'')='') " & vbCrLf & _
                              "           Or (IsNull(finish_y,'')='' And IsNull(finish_n,'')='') " & vbCrLf & _
                              "           Or (IsNull(bgt_y,'')='' And IsNull(bgt_n,'')='')  " & vbCrLf & _
                              "           Or (IsNull(check_y,'')='' And IsNull(check_n,'')='') " & vbCrLf & _
                              "       Then '1' Else '0' End) =@parStatus "
        End If

        If TBAcmWordNum.Text <> "" Then
            ' Matches a prefix of the key wordNum-payNo-payNo1, built once with the group number
            ' and once with the word number. For example, word number A12 with payNo 3 and no PV1
            ' row gives "A12-3-0", so typing "A12-3" finds it.
            strSQL = strSQL & " And ( Left(IsNull(GW.grpWordNum, IsNull(IsNull(M.acmTopWordNum, acmSourWordNum), M.acmWordNum))  +'-'+ Ltrim(IsNull(PV.acpPayNo,0)) +'-'+ Ltrim(IsNull(PV1.acpPayNo1,0) ), Len(@parAcmWordNum))=@parAcmWordNum  " & vbCrLf & _
                              "      Or Left(IsNull(IsNull(M.acmTopWordNum, acmSourWordNum), M.acmWordNum)  +'-'+ Ltrim(IsNull(PV.acpPayNo,0)) +'-'+ Ltrim(IsNull(PV1.acpPayNo1,0)) , Len(@parAcmWordNum)) =@parAcmWordNum ) "
        End If
        ' Unlike in LoadDataSet, these flags do not require a payment number, because every row
        ' here has a P row from the inner join.
        If DDLPayNameFlag.SelectedValue = "0" Then
            strSQL = strSQL & " And  IsNull(P.acpPayName,'') ='' " & vbCrLf
        ElseIf DDLPayNameFlag.SelectedValue = "1" Then
            strSQL = strSQL & " And  IsNull(P.acpPayName,'') <>'' " & vbCrLf
        End If

        If Trim(TBPayName.Text) <> "" Then
            strSQL = strSQL & " And  IsNull(P.acpPayName, '') Like  @parPayName " & vbCrLf
        End If

        ' The amount is parsed the same way as in LoadDataSet, but compared with PV1's money when
        ' it is present.
        If Val(Replace(TBMoney.Text, ",", "")) <> Nothing Then
            strSQL = strSQL & " And  IsNull(IsNull(PV1.acvMoney, PV.acvMoney),0) = " & Val(Replace(TBMoney.Text, ",", "")) & vbCrLf
        End If

        ' The budget unit comes from the payment's acpBgtUnitNo, not from the case tables as in
        ' LoadDataSet.
        If DDLBgtDepName.SelectedValue <> Nothing Then
            strSQL = strSQL & "  And  IsNull(P.acpBgtUnitNo,'') =@parAcmBgtDepCode  "
        End If
        If DDLWorkDepName.SelectedValue <> Nothing Then
            strSQL = strSQL & " And IsNull(M.acmWorkUnitNo,'') = @parAcmWorkDepCode "
        End If
        If TBAcmMemo.Text <> Nothing Then
            If DDLRptName.SelectedValue = "6" Then
                strSQL = strSQL & " And IsNull(R6.acmMemo, P.acpMemo) Like  @parAcmMemo "
            ElseIf DDLRptName.SelectedValue = "7" Then
                strSQL = strSQL & " And IsNull(R7.acmMemo, P.acpMemo) Like  @parAcmMemo "
            End If

        End If
        ' Sorts by group number, or by word number when there is no group, then by payee name,
        ' then by the full key, so the rows of one group sit together in the grid.
        strSQL = strSQL & " Order By IsNull(GW.grpWordNum,  IsNull(IsNull(M.acmTopWordNum, acmSourWordNum), M.acmWordNum)), P.acpPayName, " &
                          "PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2, PV.acpPayYear, PV.acpPayNo, PV.acvSubNo, PV1.acpPayNo1, PV1.acvSubNo "
        Dim dbcSelect As New SqlClient.SqlCommand
        Dim sqlConn As SqlClient.SqlConnection = NewConn()
        With dbcSelect
            .CommandText = strSQL
            .Connection = sqlConn
            .CommandType = CommandType.Text
            With .Parameters
                ' @parAcmYear limits both the P/PV pair and the P1/PV1 pair to the default year.
                .Add(New SqlClient.SqlParameter("@parAcmYear", intDefYear))
                If InformationSecurityDefense.XSSHtmlEncode(DDLStatus.SelectedValue) <> "" Then
                    .Add(New SqlClient.SqlParameter("@parStatus", InformationSecurityDefense.XSSHtmlEncode(DDLStatus.SelectedValue)))
                End If
                If TBBDate.Text <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@SDate", SqlDbType.DateTime))
                    dbcSelect.Parameters("@SDate").Value = StrToDate(TBBDate.Text)
                End If
                If TBEDate.Text <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@EDate", SqlDbType.DateTime))
                    dbcSelect.Parameters("@EDate").Value = StrToDate(TBEDate.Text)
                End If
                If DDLOul.SelectedValue <> Nothing Then
                    If InformationSecurityDefense.XSSHtmlEncode(DDLOul.SelectedValue).IndexOf(":") > 0 Then
                        .Add(New SqlClient.SqlParameter("@parOulCode", InformationSecurityDefense.XSSHtmlEncode(DDLOul.SelectedValue).Split(":")(1) & "%"))
                    Else
                        .Add(New SqlClient.SqlParameter("@parOulCode", InformationSecurityDefense.XSSHtmlEncode(DDLOul.SelectedValue) & "%"))
                    End If
                End If
                If DDLPlanName.SelectedValue <> Nothing Then
                    If DDLPlanName.SelectedValue.IndexOf(":") > 0 Then
                        .Add(New SqlClient.SqlParameter("@parPlanCode", InformationSecurityDefense.XSSHtmlEncode(DDLPlanName.SelectedValue).Split(":")(1) & "%"))
                    Else
                        .Add(New SqlClient.SqlParameter("@parPlanCode", InformationSecurityDefense.XSSHtmlEncode(DDLPlanName.SelectedValue) & "%"))
                    End If
                End If
                If InformationSecurityDefense.XSSHtmlEncode(DDLBgtDepName.SelectedValue) <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parAcmBgtDepCode", InformationSecurityDefense.XSSHtmlEncode(DDLBgtDepName.SelectedValue)))
                End If
                If InformationSecurityDefense.XSSHtmlEncode(DDLWorkDepName.SelectedValue) <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parAcmWorkDepCode", InformationSecurityDefense.XSSHtmlEncode(DDLWorkDepName.SelectedValue)))
                End If
                If InformationSecurityDefense.XSSHtmlEncode(TBAcmWordNum.Text) <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parAcmWordNum", InformationSecurityDefense.XSSHtmlEncode(TBAcmWordNum.Text)))
                End If
                If InformationSecurityDefense.XSSHtmlEncode(TBAcmMemo.Text) <> Nothing Then
                    .Add(New SqlClient.SqlParameter("@parAcmMemo", "%" & TBAcmMemo.Text & "%"))
                End If
                If Trim(TBPayName.Text) <> "" Then
                    .Add(New SqlClient.SqlParameter("@parPayName", "%" & TBPayName.Text & "%"))
                End If

            End With
        End With
        ' On failure the message is shown and the function returns an empty table. The
        ' connection is closed in every case.
        Try
            Return GetDbTable(dbcSelect)
        Catch ex As Exception
            Call ToolsFun.WebMsgFun.Show(ex.Message)
            '回傳錯誤訊息
            Return New DataTable
        Finally
            '關閉連線
            CloseConn(sqlConn)
        End Try
    End Function
End Class
