Imports ToolsFun.MsDbFun

Namespace Global.DB.Base.BIZ

    Public Module BaseBiz
        ''' <summary>
        ''' Turns a Gregorian date into the pages' ROC form: "2026/12/31" gives "115/12/31".
        ''' </summary>
        Public Function WDateToCDate(ByVal strDate As String) As String
            Dim dtmDate As Date = Date.Parse(strDate, CultureInfo.InvariantCulture)
            ' The ROC year is not padded: 2026 gives "115/12/31" and 2000 gives "89/12/31". A year
            ' of 1911 or earlier gives 0 or a negative year. Month and day always keep two digits.
            Return (dtmDate.Year - 1911) & "/" & dtmDate.ToString("MM/dd", CultureInfo.InvariantCulture)
        End Function
    End Module

End Namespace

Namespace Global.DB.LSBAct.DAT

    Public Module BasicData
        ''' <summary>
        ''' A request whose session holds no user name is told so and sent to the sign-in page,
        ''' which comes back to this page afterwards.
        ''' </summary>
        Public Sub CheckSession(ByVal page As Page, ByVal parUserName As Object, ByVal parMode As Object)
            ' Concatenating with "" turns Nothing into "", so a missing session entry is treated
            ' the same as an empty user name.
            If parUserName & "" = "" Then
                ' The alert script is written before the redirect script and the browser runs them
                ' in order, so the user dismisses the message before the page moves on.
                ToolsFun.WebMsgFun.Show("您尚未登入或已逾時，請重新登入。")
                ' The raw URL is URL-encoded so that its own "?" and "&" stay inside the one
                ' ReturnUrl value. ResolveUrl turns "~" into the application's root path.
                page.Response.Write("<script type=""text/javascript"">location.href='" & page.ResolveUrl("~/SignIn.aspx") & "?ReturnUrl=" & HttpUtility.UrlEncode(page.Request.RawUrl) & "';</script>")
                ' Ending the response here keeps the rest of the page from being written after the
                ' two scripts.
                page.Response.End()
            End If
        End Sub
    End Module

    Public Module BaseCodeDT
        ''' <summary>
        ''' Gives the plans of the year's code version: Code "version:planCode", Name
        ''' "planCode planName".
        ''' </summary>
        Public Function GetDepPlanDT(Optional ByVal parOption1 As Object = Nothing, Optional ByVal intYear As Integer = 0, Optional ByVal parOption3 As Object = Nothing, Optional ByVal parOption4 As Object = Nothing, Optional ByVal parDate As Object = Nothing, Optional ByVal parOption6 As Object = Nothing, Optional ByVal strSeparator As String = ":", Optional ByVal parOption8 As Object = Nothing, Optional ByVal parOption9 As Object = Nothing) As DataTable
            ' STR pads the version number to ten characters and LTRIM strips that padding. So
            ' version 115 with plan "A1" gives Code "115:A1", and Name is "A1 " followed by the
            ' plan name.
            Dim cm As New SqlCommand(" Select LTRIM(STR(codCodeVer)) + @parSeparator + plnPlanCode As Code, plnPlanCode + ' ' + plnPlanName As Name " _
                                     & " From codPlanCode Where codCodeVer = @parYear Order By plnPlanCode ")
            cm.Parameters.AddWithValue("@parSeparator", strSeparator)
            ' The 0 is bound as it is, so leaving intYear out asks for version 0 rather than all
            ' versions. GetDepPlanOutlayDT differs: there, 0 drops the version filter.
            cm.Parameters.AddWithValue("@parYear", intYear)
            Return GetDbTable(cm)
        End Function

        ''' <summary>
        ''' Runs "Select strSelect" over codOutlayCode aliased A, narrowed by the code version and
        ''' the plan when they are given, and by strCondition.
        ''' </summary>
        Public Function GetDepPlanOutlayDT(ByVal strSelect As String, Optional ByVal intCodeVer As Integer = 0, Optional ByVal parOption3 As Object = Nothing, Optional ByVal strPlanCode As String = "", Optional ByVal parOption5 As Object = Nothing, Optional ByVal parDate As Object = Nothing, Optional ByVal parOption7 As Object = Nothing, Optional ByVal strSeparator As String = ":", Optional ByVal parOption9 As Boolean = False, Optional ByVal parOption10 As Object = Nothing, Optional ByVal strCondition As String = "") As DataTable
            Dim cm As New SqlCommand
            ' strSelect and strCondition are pasted into the text as given. strCondition must
            ' therefore read as a continuation of the Where clause: it starts with " And " and
            ' names columns through alias A. "1=1" lets every filter begin with And.
            Dim strSql As String = " Select " & strSelect & " From codOutlayCode A Where 1=1 "
            ' Version 0 and an empty plan code each drop their filter, so GetDepPlanOutlayDT("*")
            ' gives every outlay code of every version.
            If intCodeVer <> 0 Then strSql &= " And A.codCodeVer = @parCodeVer " : cm.Parameters.AddWithValue("@parCodeVer", intCodeVer)
            If strPlanCode <> "" Then strSql &= " And A.plnPlanCode = @parPlanCode " : cm.Parameters.AddWithValue("@parPlanCode", strPlanCode)
            ' Order By 1 sorts on whichever column strSelect names first.
            cm.CommandText = strSql & strCondition & " Order By 1 "
            Return GetDbTable(cm)
        End Function
    End Module

End Namespace

Namespace Global.DB.SystemData.DAT

    Public Module SysDataDT
        ''' <summary>
        ''' Gives "PK_MnuNo" and "mnuMode" of the menu row; an unknown id gives an empty list.
        ''' </summary>
        Public Function GetMenuModeDT(ByVal strMenuID As String) As SortedList
            Dim cm As New SqlCommand(" Select PK_MnuNo, mnuMode From sysMenu Where PK_MnuNo = @parMnuNo ")
            ' Val reads the leading number and CInt rounds it. So "12abc" looks up menu 12, and
            ' text with no leading number looks up menu 0.
            cm.Parameters.AddWithValue("@parMnuNo", CInt(Val(strMenuID)))
            Dim sltMenu As New SortedList
            ' Each row writes the same two keys, so with several matches the last row read wins;
            ' with no match the list stays empty.
            For Each dr As DataRow In GetDbTable(cm).Rows
                sltMenu("PK_MnuNo") = dr("PK_MnuNo")
                sltMenu("mnuMode") = dr("mnuMode")
            Next
            Return sltMenu
        End Function
    End Module

End Namespace

Namespace Global.DB.BasicData.DAT

    Public Module BasicDataDT
        ''' <summary>
        ''' Gives the agencies as Code and Name.
        ''' </summary>
        Public Function GetDepDT(Optional ByVal parOption1 As Object = Nothing, Optional ByVal parOption2 As Object = Nothing, Optional ByVal parOption3 As Object = Nothing, Optional ByVal parOption4 As Object = Nothing, Optional ByVal parOption5 As Object = Nothing, Optional ByVal parOption6 As Object = Nothing, Optional ByVal parOption7 As Object = Nothing, Optional ByVal parOption8 As Object = Nothing) As DataTable
            Return GetDbTable(" Select depNo As Code, depName As Name From codDepartment Order By depNo ")
        End Function
    End Module

End Namespace

Namespace Global.DB.DALRIVIKFun.DAT

    Public Module BaseFun
        ''' <summary>
        ''' Builds the temp table strTableName on cn from the year's payment visa lines, each
        ''' sub-line of actPayVisa1 taking the place of its line, up to the end date and narrowed
        ''' by outlay and plan ("version:code"), both agencies and the report type (6: outlay
        ''' codes 0251..., 7: 04...). acmNoPrv holds the case number that actMain is keyed by.
        ''' Gives the table's name.
        ''' </summary>
        Public Function CreatePayDetailTmpDT(ByVal strEDate As String, Optional ByVal parBDate As Object = Nothing, Optional ByVal intYear As Integer = 0, Optional ByVal strOulCode As String = "", Optional ByVal strPlanCode As String = "", Optional ByVal parOption6 As Object = Nothing, Optional ByVal parOption7 As Object = Nothing, Optional ByVal strBgtDep As String = "", Optional ByVal strWorkDep As String = "", Optional ByVal strRptName As String = "", Optional ByVal strTableName As String = "##_TD", Optional ByVal cn As SqlConnection = Nothing) As String
            Dim cm As New SqlCommand
            ' Dropping first lets the table be rebuilt on the same connection. A "##" name is a
            ' SQL Server global temp table, visible to other connections while it exists. Each
            ' actPayVisa line yields one row per matching actPayVisa1 sub-line, or one row when it
            ' has none. Each IsNull prefers the sub-line's value over the line's. actPay and
            ' actMain are found by acmNoPrv when it is set, else by acmNo; actPay's null acmNo1
            ' and acpPayYear count as 0 in the match.
            Dim strSql As String = " Drop Table If Exists " & strTableName & " ; " & vbCrLf _
                & " Select PV.acmYear, PV.acmNo, IsNull(PV.acmNoPrv, PV.acmNo) As acmNoPrv, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2 " & vbCrLf _
                & "      , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo, PV1.acpPayNo1, PV1.acvSubNo1 " & vbCrLf _
                & "      , IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) As acvOutlayYear, IsNull(PV1.acvPlanCode, PV.acvPlanCode) As acvPlanCode " & vbCrLf _
                & "      , IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) As acvOutlayCode, IsNull(PV1.acvMoney, PV.acvMoney) As acvMoney " & vbCrLf _
                & "      , IsNull(PV1.acvAdjustMoney, PV.acvAdjustMoney) As acvAdjustMoney, IsNull(PV1.acvExchNo, PV.acvExchNo) As acvExchNo " & vbCrLf _
                & "      , IsNull(PV1.acvMemo, PV.acvMemo) As acmMemo, P.acpPayName As acmPayName " & vbCrLf _
                & " Into " & strTableName & vbCrLf _
                & " From actPayVisa PV " & vbCrLf _
                & " Left Join actPayVisa1 PV1 On PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1 " & vbCrLf _
                & "      And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2 And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo " & vbCrLf _
                & " Left Join actPay P On P.acmYear=PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) And P.acpPayNo=PV.acpPayNo " & vbCrLf _
                & "      And IsNull(P.acmNo1,0)=PV.acmNo1 And IsNull(P.acpPayYear,0)=PV.acpPayYear " & vbCrLf _
                & " Left Join actMain M On M.acmYear=PV.acmYear And M.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) " & vbCrLf _
                & " Where PV.acmYear = @parYear "
            cm.Parameters.AddWithValue("@parYear", intYear)
            ' The end date comes in ROC form; StrToDate reads "115/12/31" as 31 December 2026. The
            ' bound is inclusive, and an empty text drops it.
            If strEDate & "" <> "" Then strSql &= " And PV.acvDate <= @parEDate " : cm.Parameters.AddWithValue("@parEDate", ToolsFun.WebDateFun.StrToDate(strEDate))
            ' A code of the form "version:code" also narrows the outlay year to its version.
            For Each aryCode As String() In {New String() {strOulCode, "acvOutlayCode", "@parOulCode"}, New String() {strPlanCode, "acvPlanCode", "@parPlanCode"}}
                If aryCode(0) & "" = "" Then Continue For
                ' "115:0251" splits into version 115 and code 0251. The code is matched on the
                ' last part, and only with exactly two parts is the version also bound, as
                ' @parOulCodeVer, against the outlay year. "0251" alone matches the code only. A
                ' text with two colons matches its last part and adds no version.
                Dim aryPart As String() = Split(aryCode(0), ":")
                strSql &= " And IsNull(PV1." & aryCode(1) & ", PV." & aryCode(1) & ") = " & aryCode(2)
                cm.Parameters.AddWithValue(aryCode(2), aryPart(UBound(aryPart)))
                ' The plan's version narrows the same acvOutlayYear column, so when both codes
                ' carry a version they must agree or no row is kept.
                If UBound(aryPart) = 1 Then strSql &= " And IsNull(PV1.acvOutlayYear, PV.acvOutlayYear) = " & aryCode(2) & "Ver" : cm.Parameters.AddWithValue(aryCode(2) & "Ver", CInt(Val(aryPart(0))))
            Next
            ' The budget agency falls back to the work agency. A line with no actMain row has both
            ' values null, so it drops out under either agency filter.
            If strBgtDep & "" <> "" Then strSql &= " And IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) = @parBgtDep " : cm.Parameters.AddWithValue("@parBgtDep", strBgtDep)
            If strWorkDep & "" <> "" Then strSql &= " And M.acmWorkUnitNo = @parWorkDep " : cm.Parameters.AddWithValue("@parWorkDep", strWorkDep)
            ' Report "6" keeps outlay codes beginning 0251 and report "7" those beginning 04; any
            ' other report name adds no such filter.
            If strRptName = "6" Or strRptName = "7" Then
                strSql &= " And IsNull(PV1.acvOutlayCode, PV.acvOutlayCode) Like @parRptOul "
                cm.Parameters.AddWithValue("@parRptOul", IIf(strRptName = "6", "0251%", "04%"))
            End If
            cm.CommandText = strSql
            ' cn must already be open: ExecuteNonQuery does not open it and throws on Nothing. The
            ' table lives with that session, so the caller reads it on the same cn before closing
            ' it.
            cm.Connection = cn
            cm.ExecuteNonQuery()
            Return strTableName
        End Function
    End Module

End Namespace
