Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
''' <summary>
''' Serves a search page over voucher payment lines. It reads its filters from the query string and
''' binds the matching rows to DataGrid1. When BtnSave is clicked, it writes edited exchange numbers
''' and their make and pass dates back to actPayVisa or actPayVisa1 inside one transaction.
''' </summary>
Public Class FrmGBA2Voucher
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' The grid is bound only on the first request. Postbacks rebuild it from view state, and
    ''' DataGrid1_PageIndexChanged requeries when the page changes. BtnSave_Click reads the text
    ''' boxes and labels that view state restores, so rebinding here on a postback would overwrite
    ''' the user's edits before the save.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            DataGrid1.DataSource = LoadDataSet(-1)
            DataGrid1.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' Delegates the query to GetPayDetailDT and passes its filter values through unchanged.
    ''' parNewPageIndex is not forwarded. On the side, it fills the three total labels from the
    ''' returned rows, so the labels depend on the computed columns 報支金額, 轉正金額 and 繳回款 produced by
    ''' GetDetailSql.
    ''' </summary>
    Private Function GetDataDT(Optional ByVal parAcmYear As Integer = 0, _
                               Optional ByVal parBDate As String = Nothing, Optional ByVal parEDate As String = Nothing, _
                           Optional ByVal parOulYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, _
                           Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAccKind As String = Nothing, _
                           Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parWorkUserName As String = Nothing, _
                           Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parBgtSource As String = Nothing, _
                           Optional ByVal parBizCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, _
                           Optional ByVal parMemo As String = Nothing, Optional ByVal parPayName As String = Nothing, Optional ByVal parCaseNo As String = Nothing, _
                           Optional ByVal parExchNo As String = Nothing, _
                           Optional ByVal parExchNoState As String = Nothing, _
                           Optional ByVal parGroupNo As String = Nothing, Optional ByVal parPayMoney As Double = 0, _
                           Optional ByVal parNewPageIndex As Integer = -1) As DataTable
        Dim My_Dt As DataTable = GetPayDetailDT(parAcmYear, parBDate, parEDate, _
                                                       parOulYear, parOulCode, parPlanCode, parAccKind, _
                                                       parWorkDepCode, parWorkUserName, _
                                                       parBgtDepCode, parBgtSource, _
                                                       parBizCode, parAcmWordNum, parMemo, parPayName, parCaseNo, _
                                                       parExchNo, parExchNoState, parGroupNo, parPayMoney)
        Dim ii As Integer

        ' Totals are computed only on the first request and only when a group filter is given. In
        ' VB a string compared with Nothing is treated as "", so an empty group number also skips
        ' the totals. On later postbacks the labels keep their view-state text.
        If ((Not IsPostBack) AndAlso parGroupNo <> Nothing) Then
            '顯示 總計
            Dim parPayTotal As Double = 0
            Dim parOffsetTotal As Double = 0
            Dim parPayBackTotal As Double = 0
            For ii = 0 To My_Dt.Rows.Count - 1
                ' Appending "" turns a DBNull cell into an empty string, which Val reads as 0, so
                ' rows without an amount add nothing. For example, cells of 1000, DBNull and 2500
                ' give a total of 3500.
                parPayTotal = parPayTotal + Val(My_Dt.Rows(ii).Item("報支金額") & "")
                parOffsetTotal = parOffsetTotal + Val(My_Dt.Rows(ii).Item("轉正金額") & "")
                parPayBackTotal = parPayBackTotal + Val(My_Dt.Rows(ii).Item("繳回款") & "")
            Next
            ' The "#,0" format inserts group separators and drops decimals, so 1234567.4 is shown
            ' as 1,234,567.
            LBPayTotal.Text = Format(parPayTotal, "#,0")
            LBOffsetTotal.Text = Format(parOffsetTotal, "#,0")
            LBPayBackTotal.Text = Format(parPayBackTotal, "#,0")
        End If
        Return My_Dt
    End Function
    ''' <summary>
    ''' Every filter comes from the query string. A missing key yields Nothing, which converts to 0
    ''' for the Integer and Double parameters and counts as "no filter" for strings. Non-numeric
    ''' text in AcmYear or payMoney makes the implicit conversion and CDbl throw before any query
    ''' runs.
    ''' </summary>
    Private Function LoadDataSet(Optional ByVal parNewPageIndex As Integer = -1) As DataTable
        Return GetDataDT(Request.QueryString("AcmYear"), Request.QueryString("BDate"), Request.QueryString("EDate"), _
                     Request.QueryString("OulYear"), Request.QueryString("OulCode"), Request.QueryString("PlanCode"), Request.QueryString("AccKind"), _
                     Request.QueryString("WorkDepCode"), Request.QueryString("WorkUserName"), _
                     Request.QueryString("BgtDepCode"), Request.QueryString("BgtSource"), _
                     Request.QueryString("BizCode"), Request.QueryString("AcmWordNum"), Request.QueryString("Memo"), Request.QueryString("PayName"), Request.QueryString("CaseNo"), _
                     Request.QueryString("ExchNo"), Request.QueryString("ExchNoState"), Request.QueryString("GroupNo"), CDbl(Request.QueryString("payMoney")), parNewPageIndex)
    End Function
    ''' <summary>
    ''' Builds the inner row set as two SELECTs joined by UNION ALL. The first reads ordinary
    ''' payment lines from ActPayVisa/ActPay; the second reads offset lines from ActPayVisa1/ActPay1
    ''' joined back to their original ActPayVisa row. Each branch left-joins its GBA table, whose
    ''' non-null values take precedence via ISNULL, and inner-joins the GBA2_ActTran rule table, so
    ''' rows without a matching rule are dropped. Both branches must return the same columns in the
    ''' same order. Note the parameter order: the end date comes first and the start date second.
    ''' </summary>
    Private Function GetBaseSql(Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing, Optional ByVal parExchNo As String = Nothing, _
                              Optional ByVal parExchNoState As String = Nothing, Optional ByVal parGroupNo As String = Nothing, Optional ByVal parAcmYear As Integer = 0, _
                              Optional ByVal parAcmWordNum As String = Nothing) As String
        ' A zero year is replaced by the current work year from GetWorkCYear. The year is then
        ' written into the SQL as an integer literal, not as a parameter.
        If parAcmYear = 0 Then parAcmYear = ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0)
        Dim mySql As String
        ' Ungrouped payments get a synthetic group key beginning with '_', so every pay number
        ' still has a distinct key; for example pay number 37 becomes '_37-0'. GetDetailSql later
        ' turns any key starting with '_' back into an empty string.
        mySql = mySql & " SELECT PV.acmYear,ISNULL(P.acpGroupNo,'_'+LTRIM(P.acpPayNo)+'-0') AS acpGroupNo,ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag) As acvPrePayFlag" & vbCrLf
        mySql = mySql & ",P.acpMemo,P.acpPayCnt" & vbCrLf
        mySql = mySql & ",ISNULL(PVB.acvOutlayYear,PV.acvOutlayYear) AS acvOutlayYear,ISNULL(PVB.acvBgtSourceCode,PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        mySql = mySql & ",ISNULL(PVB.acvAccKind,PV.acvAccKind) AS acvAccKind,ISNULL(PVB.acvPlanCode,PV.acvPlanCode) AS acvPlanCode,ISNULL(PVB.acvOutlayCode,PV.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        ' The NULL columns here (Prv_acvExchNo, expanlno and, further on, acvExchNo1,
        ' acvAdjustMoney, the second W-exchange fields and their dates) have real counterparts in
        ' the offset branch. They keep the column count and order aligned for UNION ALL.
        mySql = mySql & ",ISNULL(PV.acvMemo,P.acpMemo) AS acvMemo,PV.acvMoney,NULL AS Prv_acvExchNo,NULL AS expanlno" & vbCrLf
        ' Payee name precedence: actMain2 when the line has an acmNo2, otherwise actMain1 when it
        ' has an acmNo, otherwise the ActMain header. Any step that finds no row or a NULL name
        ' falls through to the next.
        mySql = mySql & ",ISNULL(ISNULL((CASE WHEN PV.acmNo2 IS NOT NULL THEN (SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV.acmYear And M2.acmNo=PV.acmNo And M2.acmNo1=PV.acmNo1 And M2.acmNo2=PV.acmNo2) END)" & vbCrLf
        mySql = mySql & "       ,(CASE WHEN PV.acmNo IS NOT NULL THEN (SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV.acmYear And M1.acmNo=PV.acmNo And M1.acmNo1=PV.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf
        ' NULLIF turns empty strings into NULL so the chain skips them. For example, a top word
        ' number of '' and a source word number of 'A12' yield 'A12'; if both are empty,
        ' acmWordNum is used.
        mySql = mySql & ",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo"
        ' The exchange kind comes from the prepay flag (GBA value first), defaulting to '0'. The
        ' same expression is matched against trnExchKind in the rule join, so the column shows
        ' which kind selected the rule.
        mySql = mySql & ",ISNULL(ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag),'0') As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf
        ' The first branch has no offset keys, so acpPayNo1 is set to 0. GetDetailSql relies on
        ' that zero to count these rows as 報支金額. GBAFlag is 1 when a GBA override row was joined
        ' and 0 otherwise.
        mySql = mySql & ",PV.acmNo,PV.acvNo,PV.acmNo1,PV.acvNo1,PV.acmNo2,PV.acvNo2,PV.acpPayYear,PV.acpPayNo,PV.acvSubNo,0 AS acpPayNo1,NULL AS acvSubNo1,(CASE WHEN PVB.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag,ISNULL(PV.acvTranBNo,'') As acvTranBNo" & vbCrLf
        mySql = mySql & " , PV.acvTranID "
        mySql = mySql & " , '1' As SelectFlag "
        mySql = mySql & " , PV.acvExchNo, Null As acvExchNo1, Null As acvAdjustMoney  "
        mySql = mySql & " , P.acpMarkDate  "
        mySql = mySql & " ,   PV.acvBizCode "
        mySql = mySql & " , P.acpPassDate  "
        mySql = mySql & " , PV.acvWExchNo, Null As acvWExchNo1, Null As Prv_acvWExchNo  "
        mySql = mySql & " , PV.acvWExchMakeDate, PV.acvWExchPassDate,NULL AS acvWExchMakeDate1,NULL AS acvWExchPassDate1 "
        ' The date filters that follow are appended to this JOIN's ON clause rather than to the
        ' WHERE clause. With an inner join the effect on the result is the same.
        mySql = mySql & " FROM ActPayVisa PV Join ActPay P ON " & "PV.acmYear=" & parAcmYear & vbCrLf
        If SDate <> Nothing Or EDate <> Nothing Then
            ' The pay date is rebuilt as yyyy/MM/dd by adding 1911 to acpPayYear and zero-padding
            ' month and day; for example year 112, month 3, day 5 becomes '2023/03/05'. The
            ' comparison is a string comparison, so the start and end values must use the same
            ' fixed-width form. Doubling single quotes keeps a value with an apostrophe inside the
            ' SQL string literal.
            If SDate <> Nothing Then mySql = mySql & "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>='" & Replace(SDate, "'", "''") & "'" & vbCrLf
            If EDate <> Nothing Then mySql = mySql & "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<='" & Replace(EDate, "'", "''") & "' " & vbCrLf
        End If
        ' acmNoPrv, when present, replaces acmNo as the link to the pay header and to ActMain. The
        ' pay year must also equal the accounting year in this branch.
        mySql = mySql & " And PV.acmYear=PV.acpPayYear AND PV.acmYear=P.acmYear And IsNull(PV.acmNoPrv,PV.acmNo)=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo" & vbCrLf
        mySql = mySql & " LEFT OUTER JOIN" & vbCrLf
        ' The GBA table is left-joined on the full line key, so a line with no GBA row keeps its
        ' own values through the ISNULL chains above. Because the comparison uses equality, a NULL
        ' key column on either side never matches.
        mySql = mySql & " ActPayVisaGBA PVB ON PVB.acmYear=PV.acmYear And IsNull(PVB.acmNoPrv,PVB.acmNo)=IsNull(PV.acmNoPrv,PV.acmNo) And PVB.acvNo=PV.acvNo" & vbCrLf
        mySql = mySql & " And PVB.acpPayYear=PV.acpPayYear And PVB.acpPayNo=PV.acpPayNo And PVB.acvSubNo=PV.acvSubNo" & vbCrLf
        mySql = mySql & " And PVB.acmNo1=PV.acmNo1 And PVB.acvNo1=PV.acvNo1" & vbCrLf
        mySql = mySql & " And PVB.acmNo2=PV.acmNo2 And PVB.acvNo2=PV.acvNo2" & vbCrLf
        mySql = mySql & " JOIN ActMain M ON M.acmYear=PV.acmYear AND M.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) " & vbCrLf
        ' The rule join matches a rule whose plan code is a prefix of the line's plan code. An
        ' empty rule column for budget kind, product visa kind or exchange kind acts as a
        ' wildcard. When several rules match, the same line is returned once per rule.
        mySql = mySql & " JOIN GBA2_ActTran T ON T.trnYear=PV.acmYear AND ISNULL(PVB.acvPlanCode,PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR  T.trnExchKind=ISNULL(ISNULL(PVB.acvPrePayFlag,PV.acvPrePayFlag),'0'))" & vbCrLf
        ' When the budget kind is '1' and the line is not prepaid, the rule's trnBgtKindSet must
        ' equal the line's acvBgtKindSet, or '2' when that is blank. In all other cases the
        ' expression compares trnBgtKindSet with itself, which passes.
        mySql = mySql & " And IsNull(T.trnBgtKindSet,'')=(Case When IsNull(M.acmBgtKind,'0')='1' And IsNull(PV.acvPrePayFlag,'0')='0' Then IsNull(NullIF(PV.acvBgtKindSet,''),'2') Else IsNull(T.trnBgtKindSet,'') End) " & vbCrLf
        ' The rule's trnNegative, if set, must agree with the sign of the amount: '1' for negative
        ' money and '0' otherwise.
        mySql = mySql & "  AND (T.trnNegative='' OR T.trnNegative=(CASE WHEN PV.acvMoney<0 THEN '1' ELSE '0' END))   " & vbCrLf
        mySql = mySql & " WHERE 1=1 And PV.acmYear =" & parAcmYear & vbCrLf
        ' Lines whose amount is NULL or zero are left out of the first branch.
        mySql = mySql & " And Isnull(PV.acvMoney,0) <> 0 " & vbCrLf
        ' An explicit exchange number overrides the state filter. State '2' keeps lines with a
        ' non-empty W exchange number, since LIKE '_%' needs at least one character. State '1'
        ' keeps lines where it is NULL or empty. Any other state adds no condition.
        If parExchNo <> Nothing Then
            mySql = mySql & " And ( PV.acvWExchNo ='" & Replace(parExchNo, "'", "''") & "' )"
        Else
            If parExchNoState = "2" Then
                mySql = mySql & " And ( PV.acvWExchNo Like '_%' )"
            ElseIf parExchNoState = "1" Then
                mySql = mySql & " And (  IsNull(PV.acvWExchNo,'') Not Like '_%' )  "
            End If
        End If
        ' Rows without a group compare as '', but an empty parGroupNo counts as Nothing, so this
        ' filter never selects ungrouped rows.
        If parGroupNo <> Nothing Then mySql = mySql & " And IsNull(P.acpGroupNo,'') = '" & Replace(parGroupNo, "'", "''") & "' "
        ' Unlike the selected acmWordNum column, this chain does not NULLIF empty strings. A
        ' header whose acmTopWordNum is '' therefore compares '' with the filter instead of
        ' falling through to the source word number.
        If parAcmWordNum <> Nothing Then mySql = mySql & " And  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),M.acmWordNum) ='" & Replace(parAcmWordNum, "'", "''") & "'"
        'offset data
        mySql = mySql & " UNION ALL " & vbCrLf
        ' Offset rows build their synthetic group key from both pay numbers; pay 37 with offset
        ' number 2 gives '_37-2'. Each value tries the GBA row first, then the offset line, then
        ' the original line's value.
        mySql = mySql & " SELECT PV1.acmYear,ISNULL(P1.acpGroupNo,'_'+LTRIM(P1.acpPayNo)+'-'+LTRIM(P1.acpPayNo1)) AS acpGroupNo,ISNULL(ISNULL(PV1B.acvPrePayFlag,PV1.acvPrePayFlag),PV.acvPrePayFlag) As acvPrePayFlag" & vbCrLf
        mySql = mySql & ",ISNULL(P1.acpMemo,P.acpMemo) AS acpMemo,P.acpPayCnt" & vbCrLf
        mySql = mySql & ",ISNULL(ISNULL(PV1B.acvOutlayYear,PV1.acvOutlayYear),PV.acvOutlayYear) AS acvOutlayYear,ISNULL(ISNULL(PV1B.acvBgtSourceCode,PV1.acvBgtSourceCode),PV.acvBgtSourceCode) AS acvBgtSourceCode" & vbCrLf
        mySql = mySql & ",ISNULL(ISNULL(PV1B.acvAccKind,PV1.acvAccKind),PV.acvAccKind) AS acvAccKind,ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(PV1B.acvOutlayCode,PV1.acvOutlayCode),PV.acvOutlayCode) AS acvOutlayCode" & vbCrLf
        ' Prv_acvExchNo carries the original line's exchange number so it can be shown next to the
        ' offset line's own numbers.
        mySql = mySql & ",ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),P.acpMemo) AS acvMemo,PV1.acvMoney ,PV.acvExchNo AS Prv_acvExchNo,NULL AS expanlno" & vbCrLf
        mySql = mySql & ",ISNULL(ISNULL((CASE WHEN PV1.acmNo2 IS NOT NULL THEN (SELECT M2.acmPayName FROM actMain2 M2 WHERE M2.acmYear=PV1.acmYear And M2.acmNo=PV1.acmNo And M2.acmNo1=PV1.acmNo1 And M2.acmNo2=PV1.acmNo2) END)" & vbCrLf
        mySql = mySql & "       ,(CASE WHEN PV1.acmNo IS NOT NULL THEN (SELECT M1.acmPayName FROM actMain1 M1 WHERE M1.acmYear=PV1.acmYear And M1.acmNo=PV1.acmNo And M1.acmNo1=PV1.acmNo1) END)),M.acmPayName) As acmPayName" & vbCrLf
        mySql = mySql & ",ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum) AS acmWordNum,M.acmWorkUnitNo,acmWorkUserNo"
        ' Offset rows always report exchange kind '2', and the rule join below accepts only rules
        ' with trnExchKind '' or '2'.
        mySql = mySql & ",'2' As trnExchKind,T.trnAccountType,T.trnEntryNo,T.trnDcId,T.trnTranKind " & vbCrLf
        mySql = mySql & ",PV1.acmNo,PV1.acvNo,PV1.acmNo1,PV1.acvNo1,PV1.acmNo2,PV1.acvNo2,PV1.acpPayYear,PV1.acpPayNo,PV1.acvSubNo,PV1.acpPayNo1,PV1.acvSubNo1,(CASE WHEN PV1B.acvNo IS NULL THEN 0 ELSE 1 END) AS GBAFlag,ISNULL(PV1.acvTranBNo,'') As acvTranBNo" & vbCrLf
        mySql = mySql & " , PV1.acvTranID"
        ' SelectFlag is '0' for an offset row whose original line has no exchange number yet, and
        ' '1' otherwise; a NULL offset pay number also gives '1'.
        mySql = mySql & " , (Case When PV1.acpPayNo1 is Null Then '1' When IsNull(PV1.acpPayNo1 ,'')<>'' And IsNull(PV.acvExchNo ,'')='' Then '0' Else '1' End ) As SelectFlag "
        mySql = mySql & " , PV1.acvExchNo, PV1.acvExchNo1, PV1.acvAdjustMoney  "
        mySql = mySql & " , P1.acpMarkDate  "
        mySql = mySql & " , IsNull(PV1.acvBizCode, PV.acvBizCode) As acvBizCode  "
        mySql = mySql & " , P1.acpPassDate  "
        mySql = mySql & " , PV1.acvWExchNo, PV1.acvWExchNo1, PV.acvWExchNo As Prv_acvWExchNo  "
        mySql = mySql & " ,PV1.acvWExchMakeDate,PV1.acvWExchPassDate, PV1.acvWExchMakeDate1, PV1.acvWExchPassDate1 "
        mySql = mySql & " FROM ActPayVisa1 PV1 Join ActPay1 P1 ON " & "PV1.acmYear=" & parAcmYear & vbCrLf
        If SDate <> Nothing Or EDate <> Nothing Then
            ' For offset lines the date uses acpPayYear1 when it is set, falling back to
            ' acpPayYear, with the same +1911 yyyy/MM/dd string comparison as the first branch.
            If SDate <> Nothing Then mySql = mySql & "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>='" & Replace(SDate, "'", "''") & "' " & vbCrLf
            If EDate <> Nothing Then mySql = mySql & "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<='" & Replace(EDate, "'", "''") & "' " & vbCrLf
        End If
        ' The offset header's year must equal its effective pay year, and the offset line is tied
        ' to its header by acpPayNo1 as well as the pay number.
        mySql = mySql & " And  P1.acmYear=IsNull(P1.acpPayYear1, P1.acpPayYear) AND PV1.acmYear=P1.acmYear And IsNull(PV1.acmNoPrv,PV1.acmNo)=P1.acmNo And PV1.acpPayYear=P1.acpPayYear And PV1.acpPayNo=P1.acpPayNo " & vbCrLf
        mySql = mySql & " And PV1.acpPayNo1=P1.acpPayNo1 " & vbCrLf
        mySql = mySql & " LEFT OUTER JOIN" & vbCrLf
        mySql = mySql & " ActPayVisa1GBA PV1B ON PV1B.acmYear=PV1.acmYear And IsNull(PV1B.acmNoPrv, PV1B.acmNo)=IsNull(PV1.acmNoPrv,PV1.acmNo) And PV1B.acvNo=PV1.acvNo" & vbCrLf
        mySql = mySql & " And PV1B.acpPayYear=PV1.acpPayYear And PV1B.acpPayNo=PV1.acpPayNo And PV1B.acvSubNo=PV1.acvSubNo" & vbCrLf
        mySql = mySql & " And PV1B.acmNo1=PV1.acmNo1 And PV1B.acvNo1=PV1.acvNo1" & vbCrLf
        mySql = mySql & " And PV1B.acmNo2=PV1.acmNo2 And PV1B.acvNo2=PV1.acvNo2" & vbCrLf
        mySql = mySql & " And PV1B.acpPayNo1=PV1.acpPayNo1 And PV1B.acvSubNo1=PV1.acvSubNo1 And PV1B.acvSubNo=PV1.acvSubNo " & vbCrLf
        mySql = mySql & " JOIN ActMain M ON M.acmYear=PV1.acmYear AND M.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) "
        ' This inner join requires the original visa line and its pay header to exist. An offset
        ' line without them is dropped, and P supplies acpPayCnt and acpProdVisaKind to the rule
        ' join.
        mySql = mySql & " JOIN (ActPayVisa PV Join ActPay P ON     PV.acmYear=P.acmYear And IsNull(PV.acmNoPrv,PV.acmNo)=P.acmNo And PV.acpPayYear=P.acpPayYear And PV.acpPayNo=P.acpPayNo) " & vbCrLf
        mySql = mySql & "   ON PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo " & _
                        "  And PV1.acvNo=PV.acvNo " & _
                        "  And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1 " & _
                        "  And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2 " & _
                        " And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo AND PV1.acvSubNo=PV.acvSubNo " & vbCrLf
        ' The offset rule join has no trnBgtKindSet condition, unlike the first branch. The plan
        ' code used for the prefix match falls back through GBA, offset line and original line.
        mySql = mySql & " JOIN GBA2_ActTran T ON T.trnYear=PV1.acmYear AND ISNULL(ISNULL(PV1B.acvPlanCode,PV1.acvPlanCode),PV.acvPlanCode) LIKE T.trnPlanCode+'%' AND (T.trnBgtKind='' OR T.trnBgtKind=ISNULL(M.acmBgtKind,'0')) AND (T.trnProdVisaKind='' OR T.trnProdVisaKind=ISNULL(P.acpProdVisaKind,'0')) AND (T.trnExchKind='' OR T.trnExchKind='2') " & vbCrLf
        mySql = mySql & "  AND (T.trnNegative='' OR T.trnNegative=(CASE WHEN PV1.acvMoney<0 THEN '1' ELSE '0' END))   " & vbCrLf
        mySql = mySql & " WHERE 1=1 And PV1.acmYear =" & parAcmYear & " " & vbCrLf
        ' An offset line is kept when either its amount or its adjustment amount is non-zero.
        mySql = mySql & " And Not ( IsNull(PV1.acvMoney,0) = 0 And Isnull(PV1.acvAdjustMoney,0) = 0) "
        If parExchNo <> Nothing Then
            ' The exchange number may match either of the offset line's two W exchange columns.
            mySql = mySql & " And ( PV1.acvWExchNo ='" & Replace(parExchNo, "'", "''") & "' Or PV1.acvWExchNo1 ='" & Replace(parExchNo, "'", "''") & "' )"
        Else
            If parExchNoState = "2" Then
                mySql = mySql & " And ( PV1.acvWExchNo Like '_%' Or PV1.acvWExchNo1  Like '_%' )"
            ElseIf parExchNoState = "1" Then
                ' SQL evaluates AND before OR, so state '1' keeps two kinds of rows: those with
                ' positive money and no first W exchange number, or those with a positive
                ' adjustment and no second one. For example, money 0 with adjustment 300 and an
                ' empty second number is kept.
                mySql = mySql & " And ( IsNull(PV1.acvMoney,0) > 0 " & _
                                " And IsNull(PV1.acvWExchNo,'') Not Like '_%' Or   " & _
                                " ( IsNull(PV1.acvAdjustMoney,0) >0 And IsNull(PV1.acvWExchNo1,'')  Not Like '_%' ) )  "
            End If
        End If
        ' Same group rule as the first branch, applied to the offset header's group number.
        If parGroupNo <> Nothing Then mySql = mySql & " And IsNull(P1.acpGroupNo,'') = '" & Replace(parGroupNo, "'", "''") & "'"
        If parAcmWordNum <> Nothing Then mySql = mySql & " And  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),M.acmWordNum) ='" & Replace(parAcmWordNum, "'", "''") & "'"
        Return mySql
    End Function
    ''' <summary>
    ''' Wraps GetBaseSql's row set as MyDS. It left-joins header, code and department tables for
    ''' display names, adds the three amount columns the page totals, applies the remaining filters
    ''' as quoted literals, and orders the result. It runs no SQL itself; GetPayDetailDT executes
    ''' the returned text.
    ''' </summary>
    Private Function GetDetailSql(Optional ByVal parAcmYear As Integer = 0, _
                           Optional ByVal parBDate As String = Nothing, Optional ByVal parEDate As String = Nothing, _
                           Optional ByVal parOulYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, _
                           Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAccKind As String = Nothing, _
                           Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parWorkUserName As String = Nothing, _
                           Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parBgtSource As String = Nothing, _
                           Optional ByVal parBizCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, _
                           Optional ByVal parMemo As String = Nothing, Optional ByVal parPayName As String = Nothing, Optional ByVal parCaseNo As String = Nothing, _
                           Optional ByVal parExchNo As String = Nothing, _
                           Optional ByVal parExchNoState As String = Nothing, _
                           Optional ByVal parGroupNo As String = Nothing, Optional ByVal parPayMoney As Double = 0) As String

        Dim mySql As String

        mySql = mySql & " Select "
        ' The word number shown here uses the IsNull chain without NULLIF. MyDS.acmWordNum,
        ' included later through MyDS.*, uses the NULLIF form.
        mySql = mySql & " IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),M.acmWordNum) As acmWordNum,  DN.dptName as WorkDepName , PN.plnPlanName as PlanName , O.oulOutlayName as OulName "
        mySql = mySql & " , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) as  acmWorkUnitNo  "
        mySql = mySql & " , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) as  acmWorkUserNo  "
        mySql = mySql & " , IsNull(M1.acmMarkDate, M.acmMarkDate) as  acmMarkDate  "
        mySql = mySql & " , MyDS.acvMoney, IsNull(IsNull(MyDS.acvMemo, M1.acmMemo), M.acmMemo) AS acvMemo  "
        mySql = mySql & ", MyDS.acmYear , MyDS.acmNo, MyDS.acmNo1, MyDS.acmNo2, MyDS.acvNo,  MyDS.acvNo1,  MyDS.acvNo2,  MyDS.acpPayYear, MyDS.acpPayNo,  MyDS.acpPayNo1,  MyDS.acvSubNo,  MyDS.acvNo,  MyDS.acvSubNo1  "
        ' The first branch sets acpPayNo1 to 0, so its rows land in 報支金額, while offset rows with a
        ' positive acpPayNo1 land in 轉正金額. For example, an original row of 500 gives 報支 500 and 轉正
        ' 0; an offset row of -200 gives 報支 0 and 轉正 -200. 繳回款 is the adjustment amount, which is
        ' NULL for original rows.
        mySql = mySql & " , (Case When MyDS.acpPayNo>0 and IsNull(MyDS.acpPayNo1,0)=0 Then MyDS.acvMoney Else 0 End) As 報支金額 "
        mySql = mySql & " , (Case When IsNull(MyDS.acpPayNo1,0)>0 Then MyDS.acvMoney Else 0 End) As 轉正金額, MyDS.acvAdjustMoney AS 繳回款   "
        mySql = mySql & " , MyDS.acvExchNo "
        mySql = mySql & " , MyDS.acvExchNo1, MyDS.acvAdjustMoney "
        ' Synthetic '_' keys become empty strings here, so ungrouped rows show no group number.
        mySql = mySql & ", (Case When Left( acpGroupNo,1)='_' Then '' Else acpGroupNo  End) As acpGroupNo "
        mySql = mySql & " , MyDS.*  "
        mySql = mySql & " From ( "
        ' GetBaseSql takes the end date first, so the arguments are passed as end date, then start
        ' date.
        mySql = mySql & GetBaseSql(parEDate, parBDate, parExchNo, parExchNoState, parGroupNo, parAcmYear, parAcmWordNum)
        mySql = mySql & " ) MyDS "
        ' Header rows are joined with LEFT JOIN so a missing header only leaves display columns
        ' NULL. The plan and outlay names are looked up by the line's outlay year as the code
        ' version.
        mySql = mySql & " Left Join actMain M On MyDS.acmYear= M.acmYear And MyDS.acmNo=M.acmNo  "
        mySql = mySql & " Left Join actMain1 M1 On M1.acmYear = MyDS.acmYear And M1.acmNo=MyDS.acmNo And M1.acmNo1=MyDS.acmNo1 "
        mySql = mySql & " Left Join actMain2 M2 On M2.acmYear = MyDS.acmYear And M2.acmNo=MyDS.acmNo And M2.acmNo1=MyDS.acmNo1 And M2.acmNo2=MyDS.acmNo2 "
        mySql = mySql & " Left Join codPlanCode PN On PN.codCodeVer = MyDS.acvOutlayYear And PN.plnPlanCode = MyDS.acvPlanCode   "
        mySql = mySql & " Left Join codOutlayCode O On O.codCodeVer = MyDS.acvOutlayYear And O.oulOutlayCode = MyDS.acvOutlayCode   "
        ' The department name comes from the actMain1 work unit when present, otherwise from the
        ' header's.
        mySql = mySql & " Left Join codDepartName DN On DN.dptCode = IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo), '')   "
        mySql = mySql & " Where 1=1    "
        '查詢 Start '
        If parBgtDepCode <> Nothing Then mySql = mySql & " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))='" & Replace(parBgtDepCode, "'", "''") & "' "
        ' The work department filter uses the same actMain1-then-header precedence as the
        ' displayed acmWorkUnitNo.
        If parWorkDepCode <> Nothing Then mySql = mySql & " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)='" & Replace(parWorkDepCode, "'", "''") & "'"
        ' Outlay code and plan code filters are prefix matches through LIKE with a trailing '%'.
        If parOulCode <> Nothing Then mySql = mySql & " And MyDS.acvOutlayCode like '" & Replace(parOulCode, "'", "''") & "%' "
        ' parOulYear is written as a quoted literal and compared with acvOutlayYear; 0 or less
        ' means no filter.
        If parOulYear > 0 Then mySql = mySql & " And MyDS.acvOutlayYear ='" & parOulYear & "' "
        If parPlanCode <> Nothing Then mySql = mySql & " And MyDS.acvPlanCode Like '" & Replace(parPlanCode, "'", "''") & "%' "
        If parAccKind <> Nothing Then mySql = mySql & " And MyDS.acvAccKind = '" & Replace(parAccKind, "'", "''") & "'  "
        If parBgtSource <> Nothing Then mySql = mySql & " And MyDS.acvBgtSourceCode = '" & Replace(parBgtSource, "'", "''") & "'"
        If parBizCode <> Nothing Then mySql = mySql & " And MyDS.acvBizCode ='" & Replace(parBizCode, "'", "''") & "' "
        ' The work-user filter is a prefix match on the user number, despite the parameter's name.
        If parWorkUserName <> Nothing Then mySql = mySql & " And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) Like '" & Replace(parWorkUserName, "'", "''") & "%' "
        If parPayName <> Nothing Then mySql = mySql & " And IsNull(IsNull(M2.acmPayName , M1.acmPayName), M.acmPayName ) Like '" & Replace(parPayName, "'", "''") & "%' "
        ' The case number exists only on actMain2, so with this filter rows without an actMain2
        ' match produce NULL and are excluded.
        If parCaseNo <> Nothing Then mySql = mySql & " And  M2.acmProdCaseNum Like '" & Replace(parCaseNo, "'", "''") & "%' "
        ' The memo filter is a contains match on the first non-null of line, actMain1 and header
        ' memo.
        If parMemo <> Nothing Then mySql = mySql & " And IsNull(IsNull(MyDS.acvMemo, M1.acmMemo), M.acmMemo) Like '%" & Replace(parMemo, "'", "''") & "%'"
        ' The amount matches either acvMoney or acvAdjustMoney. A value of 0 disables the filter,
        ' so zero amounts cannot be searched for.
        If parPayMoney <> 0 Then mySql = mySql & " And  (MyDS.acvMoney=" & parPayMoney & " Or MyDS.acvAdjustMoney=" & parPayMoney & " )  "
        '查詢 End '
        mySql = mySql & " Order By (Case When Left( acpGroupNo,1)='_' Then '' Else acpGroupNo  End) Desc, MyDS.acpPassDate Desc, IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),M.acmWordNum) Desc "
        ' The appended ordering puts grouped rows first by group number descending (blank groups
        ' sort last), then by pass date and word number, both descending.
        Return mySql
    End Function

    ''' <summary>
    ''' Executes the SQL text from GetDetailSql and returns it as a DataTable. Before that, it
    ''' normalises two inputs: an outlay code of the form year:code and a missing accounting year.
    ''' </summary>
    Private Function GetPayDetailDT(Optional ByVal parAcmYear As Integer = 0, _
       Optional ByVal parBDate As String = Nothing, Optional ByVal parEDate As String = Nothing, _
       Optional ByVal parOulYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, _
       Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAccKind As String = Nothing, _
       Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parWorkUserName As String = Nothing, _
       Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parBgtSource As String = Nothing, _
       Optional ByVal parBizCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, _
       Optional ByVal parMemo As String = Nothing, Optional ByVal parPayName As String = Nothing, Optional ByVal parCaseNo As String = Nothing, _
       Optional ByVal parExchNo As String = Nothing, _
       Optional ByVal parExchNoState As String = Nothing, _
       Optional ByVal parGroupNo As String = Nothing, Optional ByVal parPayMoney As Double = 0) As DataTable

        If parOulCode <> Nothing Then
            ' Only a colon after the first character splits the value. For example "112:0101"
            ' becomes year 112 and code "0101", replacing any passed-in year. A non-numeric part
            ' before the colon makes CInt throw.
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = CInt(parOulCode.Split(":"c)(0))
                parOulCode = parOulCode.Split(":"c)(1)
            End If
        End If
        If parAcmYear <= 0 Then parAcmYear = ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0)
        Try
            Dim mySql As String = GetDetailSql(parAcmYear, parBDate, parEDate, _
                                 parOulYear, parOulCode, parPlanCode, parAccKind, _
                                 parWorkDepCode, parWorkUserName, _
                                 parBgtDepCode, parBgtSource, _
                                 parBizCode, parAcmWordNum, parMemo, parPayName, parCaseNo, _
                                 parExchNo, parExchNoState, parGroupNo, parPayMoney)
            ' GetDbTable receives the finished SQL text with no command parameters. Any error is
            ' rethrown to GetDataDT and up to the page.
            Return ToolsFun.MsDbFun.GetDbTable(mySql, Nothing, Nothing, Nothing, -1)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function GetPayDetailDT2(Optional ByVal parAcmYear As Integer = 0, _
      Optional ByVal parBDate As String = Nothing, Optional ByVal parEDate As String = Nothing, _
      Optional ByVal parOulYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, _
      Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAccKind As String = Nothing, _
      Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parWorkUserName As String = Nothing, _
      Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parBgtSource As String = Nothing, _
      Optional ByVal parBizCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, _
      Optional ByVal parMemo As String = Nothing, Optional ByVal parPayName As String = Nothing, Optional ByVal parCaseNo As String = Nothing, _
      Optional ByVal parExchNo As String = Nothing, _
      Optional ByVal parExchNoState As String = Nothing, _
      Optional ByVal parGroupNo As String = Nothing, Optional ByVal parPayMoney As Double = 0) As DataTable

        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = CInt(parOulCode.Split(":"c)(0))
                parOulCode = parOulCode.Split(":"c)(1)
            End If
        End If
        If parAcmYear <= 0 Then parAcmYear = ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0)

        ' This method opens the connection itself; the Finally block below disposes the command
        ' and closes it.
        Dim Sqlcn As SqlConnection
        Sqlcn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        Sqlcn.Open()
        Dim sSqlCm As New SqlCommand
        With sSqlCm
            .CommandType = CommandType.Text
            .Connection = Sqlcn

            .CommandText &= " Select "
            .CommandText &= " IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),M.acmWordNum) As acmWordNum,  DN.dptName as WorkDepName , PN.plnPlanName as PlanName , O.oulOutlayName as OulName "
            .CommandText &= " , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) as  acmWorkUnitNo  "
            .CommandText &= " , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) as  acmWorkUserNo  "
            .CommandText &= " , IsNull(M1.acmMarkDate, M.acmMarkDate) as  acmMarkDate  "
            .CommandText &= " , MyDS.acvMoney, IsNull(IsNull(MyDS.acvMemo, M1.acmMemo), M.acmMemo) AS acvMemo  "
            .CommandText &= ", MyDS.acmYear , MyDS.acmNo, MyDS.acmNo1, MyDS.acmNo2, MyDS.acvNo,  MyDS.acvNo1,  MyDS.acvNo2,  MyDS.acpPayYear, MyDS.acpPayNo,  MyDS.acpPayNo1,  MyDS.acvSubNo,  MyDS.acvNo,  MyDS.acvSubNo1  "
            .CommandText &= " , (Case When MyDS.acpPayNo>0 and IsNull(MyDS.acpPayNo1,0)=0 Then MyDS.acvMoney Else 0 End) As 報支金額 "
            .CommandText &= " , (Case When IsNull(MyDS.acpPayNo1,0)>0 Then MyDS.acvMoney Else 0 End) As 轉正金額, MyDS.acvAdjustMoney AS 繳回款   "
            .CommandText &= " , MyDS.acvExchNo "
            .CommandText &= " , MyDS.acvExchNo1, MyDS.acvAdjustMoney "
            .CommandText &= ", (Case When Left( acpGroupNo,1)='_' Then '' Else acpGroupNo  End) As acpGroupNo "
            .CommandText &= " , MyDS.*  "
            .CommandText &= " From ( "
            .CommandText &= GetBaseSql(parEDate, parBDate, parExchNo, parExchNoState, parGroupNo, parAcmYear, parAcmWordNum)
            .CommandText &= " ) MyDS "
            .CommandText &= " Left Join actMain M On MyDS.acmYear= M.acmYear And MyDS.acmNo=M.acmNo  "
            .CommandText &= " Left Join actMain1 M1 On M1.acmYear = MyDS.acmYear And M1.acmNo=MyDS.acmNo And M1.acmNo1=MyDS.acmNo1 "
            .CommandText &= " Left Join actMain2 M2 On M2.acmYear = MyDS.acmYear And M2.acmNo=MyDS.acmNo And M2.acmNo1=MyDS.acmNo1 And M2.acmNo2=MyDS.acmNo2 "
            .CommandText &= " Left Join codPlanCode PN On PN.codCodeVer = MyDS.acvOutlayYear And PN.plnPlanCode = MyDS.acvPlanCode   "
            .CommandText &= " Left Join codOutlayCode O On O.codCodeVer = MyDS.acvOutlayYear And O.oulOutlayCode = MyDS.acvOutlayCode   "
            .CommandText &= " Left Join codDepartName DN On DN.dptCode = IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo), '')   "
            .CommandText &= " Where 1=1    "
            '查詢 Start '
            If parBgtDepCode <> Nothing Then .CommandText &= " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))=@parBgtDepCode "
            If parWorkDepCode <> Nothing Then .CommandText &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode "
            If parOulCode <> Nothing Then .CommandText &= " And MyDS.acvOutlayCode like @parOulCode +'%' "
            If parOulYear > 0 Then .CommandText &= " And MyDS.acvOutlayYear =@parOulYear "
            If parPlanCode <> Nothing Then .CommandText &= " And MyDS.acvPlanCode Like @parPlanCode + '%' "
            If parAccKind <> Nothing Then .CommandText &= " And MyDS.acvAccKind =@parAccKind  "
            If parBgtSource <> Nothing Then .CommandText &= " And MyDS.acvBgtSourceCode = @parBgtSource "
            If parBizCode <> Nothing Then .CommandText &= " And MyDS.acvBizCode =@parBizCode "
            If parWorkUserName <> Nothing Then .CommandText &= " And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) Like @parWorkUserName +'%' "
            If parPayName <> Nothing Then .CommandText &= " And IsNull(IsNull(M2.acmPayName , M1.acmPayName), M.acmPayName ) Like @parPayName +'%' "
            If parCaseNo <> Nothing Then .CommandText &= " And  M2.acmProdCaseNum Like @parCaseNo +'%' "
            If parMemo <> Nothing Then .CommandText &= " And IsNull(IsNull(MyDS.acvMemo, M1.acmMemo), M.acmMemo) Like '%' + @parMemo +'%'"
            If parPayMoney <> 0 Then .CommandText &= " And  (MyDS.acvMoney=@parPayMoney Or MyDS.acvAdjustMoney=@parPayMoney )  "
            '查詢 End '

            With .Parameters
                ' Both year parameters are always added, but the text built here embeds the year
                ' as a literal and never references them.
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@AcmYear", parAcmYear))
                If parBDate <> Nothing Then
                    ' The date strings are converted with StrToDate only after GetBaseSql has
                    ' already embedded the raw strings. The conversion affects only the @SDate and
                    ' @EDate parameter values.
                    parBDate = ToolsFun.WebDateFun.StrToDate(parBDate, 1)
                    .Add(New SqlParameter("@SDate", parBDate))
                End If
                If parEDate <> Nothing Then
                    parEDate = ToolsFun.WebDateFun.StrToDate(parEDate, 31)
                    .Add(New SqlParameter("@EDate", parEDate))
                End If
                If parOulYear > 0 Then .Add(New SqlParameter("@parOulYear", parOulYear))
                If parOulCode <> Nothing Then .Add(New SqlParameter("@parOulCode", parOulCode))
                If parBgtDepCode <> Nothing Then .Add(New SqlParameter("@parBgtDepCode", parBgtDepCode))
                If parWorkDepCode <> Nothing Then .Add(New SqlParameter("@parWorkDepCode", parWorkDepCode))
                If parExchNo <> Nothing Then .Add(New SqlParameter("@parExchNo", parExchNo))
                If parPlanCode <> Nothing Then .Add(New SqlParameter("@parPlanCode", parPlanCode))
                If parAccKind <> Nothing Then .Add(New SqlParameter("@parAccKind", parAccKind))
                If parWorkUserName <> Nothing Then .Add(New SqlParameter("@parWorkUserName", parWorkUserName))
                If parBgtSource <> Nothing Then .Add(New SqlParameter("@parBgtSource", parBgtSource))
                If parBizCode <> Nothing Then .Add(New SqlParameter("@parBizCode", parBizCode))
                If parAcmWordNum <> Nothing Then .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
                If parPayName <> Nothing Then .Add(New SqlParameter("@parPayName", parPayName))
                If parCaseNo <> Nothing Then .Add(New SqlParameter("@parCaseNo", parCaseNo))
                If parMemo <> Nothing Then .Add(New SqlParameter("@parMemo", parMemo))
                If parGroupNo <> Nothing Then .Add(New SqlParameter("@parGroupNo", parGroupNo))
                If parPayMoney <> 0 Then .Add(New SqlParameter("@parPayMoney", parPayMoney))
            End With
            ' The ORDER BY is appended after the parameters because the WHERE conditions had to be
            ' complete first.
            .CommandText &= " Order By acpGroupNo Desc, MyDS.acpMarkDate Desc , IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum),M.acmWordNum) Desc "

        End With
        Try
            ' Cleanup in Finally runs on both success and failure, so the connection opened above
            ' is closed even when the query throws.
            Dim myDt As DataTable = ToolsFun.MsDbFun.GetDbTable(sSqlCm, Nothing, Nothing, -1)
            Return myDt
        Catch ex As Exception
            Throw ex
        Finally
            With sSqlCm
                .Dispose()
            End With
            ToolsFun.MsDbFun.CloseConn(Sqlcn)
        End Try
    End Function


    ''' <summary>
    ''' Uses ReportFun.GetPayDetailSQL instead of GetBaseSql as the inner row set. It keeps only
    ''' rows with acvMoney_ResFlag '1' and acvMoney_Kind above 10, takes the amounts from that set's
    ''' PVMoney and PV1Money columns, and rejoins actPayVisa, actPayVisa1, actPay and actPay1 to get
    ''' exchange numbers, group numbers and memos. Every filter, including group and exchange state,
    ''' is applied in this outer WHERE.
    ''' </summary>
    Private Function GetPayDetailDT1(Optional ByVal parAcmYear As Integer = 0, _
        Optional ByVal parBDate As String = Nothing, Optional ByVal parEDate As String = Nothing, _
        Optional ByVal parOulYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, _
        Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAccKind As String = Nothing, _
        Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parWorkUserName As String = Nothing, _
        Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parBgtSource As String = Nothing, _
        Optional ByVal parBizCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, _
        Optional ByVal parMemo As String = Nothing, Optional ByVal parPayName As String = Nothing, Optional ByVal parCaseNo As String = Nothing, _
        Optional ByVal parExchNo As String = Nothing, _
        Optional ByVal parExchNoState As String = Nothing, _
        Optional ByVal parGroupNo As String = Nothing, Optional ByVal parPayMoney As Double = 0) As DataTable

        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = CInt(parOulCode.Split(":"c)(0))
                parOulCode = parOulCode.Split(":"c)(1)
            End If
        End If
        If parAcmYear <= 0 Then parAcmYear = ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0)

        Dim Sqlcn As SqlConnection
        Sqlcn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        Sqlcn.Open()
        Dim sSqlCm As New SqlCommand
        With sSqlCm
            .CommandType = CommandType.Text
            .Connection = Sqlcn

            .CommandText &= " Select "
            .CommandText &= " M.acmWordNum,  DN.dptName as WorkDepName , PN.plnPlanName as PlanName , O.oulOutlayName as OulName "
            .CommandText &= " , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) as  acmWorkUnitNo  "
            .CommandText &= " , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) as  acmWorkUserNo  "
            .CommandText &= " , IsNull(M1.acmMarkDate, M.acmMarkDate) as  acmMarkDate  "
            .CommandText &= " , MyDS.acvMoney, IsNull(IsNull(MyDS.acvMemo, M1.acmMemo), M.acmMemo) AS acvMemo  "
            .CommandText &= ", MyDS.acmYear , MyDS.acmNo, MyDS.acmNo1, MyDS.acmNo2, MyDS.acvNo,  MyDS.acvNo1,  MyDS.acvNo2,  MyDS.acpPayYear, MyDS.acpPayNo,  MyDS.acpPayNo1,  MyDS.acvSubNo,  MyDS.acvNo,  MyDS.acvSubNo1  "
            .CommandText &= " , PVMoney As 報支金額 "
            .CommandText &= " , PV1Money As 轉正金額 "
            ' Returned money counts only when acvMoney_Kind is 12 and the header year equals the
            ' pay year; otherwise the column is 0.
            .CommandText &= " , (CASE WHEN MyDS.acvMoney_Kind=12 AND M.acmYear=MyDS.acpPayYear THEN MyDS.acvAdjustMoney ELSE 0 END) AS 繳回款 "

            ' The exchange number comes from the original line when there is no offset pay number,
            ' and from the offset line otherwise. The group number is chosen from the two pay
            ' headers the same way.
            .CommandText &= " , (Case When IsNull(MyDS.acpPayNo1,0) = 0  Then MyPV.acvExchNo Else MyPV1.acvExchNo End ) As acvExchNo "
            .CommandText &= " , MyPV1.acvExchNo1, MyPV1.acvAdjustMoney  " & _
                            " , ( Case When IsNull(MyDS.acpPayNo1,0) = 0  Then ISNULL(MyP.acpGroupNo,'')  Else ISNULL(MyP1.acpGroupNo,'')  End ) AS acpGroupNo "
            .CommandText &= " , MyDS.*  "
            .CommandText &= " From ( "
            .CommandText &= DB.LSBAct.DAT.ReportFun.GetPayDetailSQL(parEDate, parBDate, DB.LSBAct.DAT.REnum.SqlKind.OfTable, parAcmYear, True, True, True, True, True, Nothing, 5, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            .CommandText &= " ) MyDS "
            .CommandText &= " Left Join actMain M On MyDS.acmYear= M.acmYear And MyDS.acmNo=M.acmNo  "
            .CommandText &= " Left Join actMain1 M1 On M1.acmYear = MyDS.acmYear And M1.acmNo=MyDS.acmNo And M1.acmNo1=MyDS.acmNo1 "
            .CommandText &= " Left Join actMain2 M2 On M2.acmYear = MyDS.acmYear And M2.acmNo=MyDS.acmNo And M2.acmNo1=MyDS.acmNo1 And M2.acmNo2=MyDS.acmNo2 "
            .CommandText &= " Left Join codPlanCode PN On PN.codCodeVer = MyDS.acvOutlayYear And PN.plnPlanCode = MyDS.acvPlanCode   "
            .CommandText &= " Left Join codOutlayCode O On O.codCodeVer = MyDS.acvOutlayYear And O.oulOutlayCode = MyDS.acvOutlayCode   "
            .CommandText &= " Left Join codDepartName DN On DN.dptCode = IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo), '')   "
            ' The extra condition on acpPayNo1 means the original-line join matches only rows
            ' without an offset number, so for offset rows every MyPV column is NULL. The
            ' IsNull(...,0) terms let NULL keys compare as 0.
            .CommandText &= " Left Join actPayVisa MyPV On MyPV.acmYear   = MyDS.acmYear " & _
                            " And MyPV.acmNo      = IsNull(MyDS.acmNo, 0) " & _
                            " And MyPV.acmNo1     = IsNull(MyDS.acmNo1, 0) " & _
                            " And MyPV.acmNo2     = IsNull(MyDS.acmNo2, 0) " & _
                            " And MyPV.acvNo      = IsNull(MyDS.acvNo, 0) " & _
                            " And MyPV.acvNo1     = IsNull(MyDS.acvNo1, 0) " & _
                            " And MyPV.acvNo2     = IsNull(MyDS.acvNo2, 0) " & _
                            " And MyPV.acpPayYear = IsNull(MyDS.acpPayYear, 0) " & _
                            " And MyPV.acpPayNo   = IsNull(MyDS.acpPayNo, 0) " & _
                            " And MyPV.acvSubNo   = IsNull(MyDS.acvSubNo, 0) " & _
                            " And IsNull(MyDS.acpPayNo1,0) = 0 "
            ' The offset-line join uses the full key including acpPayNo1 and acvSubNo1, with NULL
            ' inner keys compared as 0.
            .CommandText &= " Left Join actPayVisa1 MyPV1 On MyPV1.acmYear       = MyDS.acmYear " & _
                            " And MyPV1.acmNo      = IsNull(MyDS.acmNo, 0) " & _
                            " And MyPV1.acmNo1     = IsNull(MyDS.acmNo1, 0) " & _
                            " And MyPV1.acmNo2     = IsNull(MyDS.acmNo2, 0) " & _
                            " And MyPV1.acvNo      = IsNull(MyDS.acvNo, 0) " & _
                            " And MyPV1.acvNo1     = IsNull(MyDS.acvNo1, 0) " & _
                            " And MyPV1.acvNo2     = IsNull(MyDS.acvNo2, 0) " & _
                            " And MyPV1.acpPayYear = IsNull(MyDS.acpPayYear, 0) " & _
                            " And MyPV1.acpPayNo   = IsNull(MyDS.acpPayNo, 0) " & _
                            " And MyPV1.acvSubNo   = IsNull(MyDS.acvSubNo, 0) " & _
                            " And MyPV1.acpPayNo1  = IsNull(MyDS.acpPayNo1, 0) " & _
                            " And MyPV1.acvSubNo1  = IsNull(MyDS.acvSubNo1, 0) "
            ' As with MyPV, the original pay header is joined only for rows without an offset
            ' number, and MyP1 supplies the header for offset rows.
            .CommandText &= " Left Join actPay MyP On MyP.acmYear       = MyDS.acmYear " & _
                            " And MyP.acmNo      = IsNull(MyDS.acmNo, 0) " & _
                            " And MyP.acpPayYear = IsNull(MyDS.acpPayYear, 0) " & _
                            " And MyP.acpPayNo   = IsNull(MyDS.acpPayNo, 0) " & _
                            " And IsNull(MyDS.acpPayNo1,0) = 0  "
            .CommandText &= " Left Join actPay1 MyP1 On MyP1.acmYear       = MyDS.acmYear " & _
                            " And MyP1.acmNo      = IsNull(MyDS.acmNo, 0) " & _
                            " And MyP1.acpPayYear = IsNull(MyDS.acpPayYear, 0) " & _
                            " And MyP1.acpPayNo   = IsNull(MyDS.acpPayNo, 0) " & _
                            " And MyP1.acpPayNo1  = IsNull(MyDS.acpPayNo1, 0) "
            ' The year is parameterised here; the inner report SQL receives it as an argument.
            .CommandText &= " Where MyDS.acmYear=@parAcmYear " & _
                            " And acvMoney_ResFlag='1' " & _
                            " And acvMoney_Kind>10 "
            '查詢 Start '
            If parBgtDepCode <> Nothing Then .CommandText &= " And IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo))=@parBgtDepCode "
            If parWorkDepCode <> Nothing Then .CommandText &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo)=@parWorkDepCode "
            If parOulCode <> Nothing Then .CommandText &= " And MyDS.acvOutlayCode like @parOulCode +'%' "
            If parOulYear > 0 Then .CommandText &= " And MyDS.acvOutlayYear =@parOulYear "
            If parPlanCode <> Nothing Then .CommandText &= " And MyDS.acvPlanCode Like @parPlanCode + '%' "
            If parAccKind <> Nothing Then .CommandText &= " And MyDS.acvAccKind =@parAccKind  "
            If parWorkUserName <> Nothing Then .CommandText &= " And IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) Like @parWorkUserName +'%' "
            If parBgtSource <> Nothing Then .CommandText &= " And MyDS.acvBgtSourceCode = @parBgtSource "
            If parBizCode <> Nothing Then .CommandText &= " And MyDS.acvBizCode =@parBizCode "
            ' This filter compares the plain header acmWordNum, not the top or source word number
            ' used by the other queries.
            If parAcmWordNum <> Nothing Then .CommandText &= " And M.acmWordNum =@parAcmWordNum "
            If parPayName <> Nothing Then .CommandText &= " And IsNull(IsNull(M2.acmPayName , M1.acmPayName), M.acmPayName ) Like @parPayName +'%' "
            If parCaseNo <> Nothing Then .CommandText &= " And  M2.acmProdCaseNum Like @parCaseNo +'%' "
            If parMemo <> Nothing Then .CommandText &= " And IsNull(IsNull(IsNull(IsNull(MyDS.acvMemo, MyP1.acpMemo), MyP.acpMemo), M1.acmMemo), M.acmMemo) Like '%' + @parMemo +'%'"
            ' Unlike the other queries, only a positive amount enables the money filter. It tests
            ' the two derived amounts rather than acvMoney and acvAdjustMoney.
            If parPayMoney > 0 Then .CommandText &= " And  (PVMoney=@parPayMoney Or PV1Money=@parPayMoney )  "
            ' The offset header's group number takes precedence over the original header's.
            If parGroupNo <> Nothing Then .CommandText &= " And IsNull(MyP1.acpGroupNo, MyP.acpGroupNo) = @parGroupNo "
            If parExchNo <> Nothing Then
                ' An exchange number may match the original line's number or either of the offset
                ' line's two numbers.
                .CommandText &= " And ( MyPV.acvExchNo =@parExchNo Or MyPV1.acvExchNo =@parExchNo Or MyPV1.acvExchNo1 =@parExchNo )"
            Else
                If parExchNoState = "2" Then
                    .CommandText &= " And ( MyPV.acvExchNo Like '_%' Or MyPV1.acvExchNo  Like '_%' Or MyPV1.acvExchNo1  Like '_%' )"
                ElseIf parExchNoState = "1" Then
                    ' State '1' keeps rows where the original line has no exchange number. For
                    ' offset rows that exist (a non-zero MyPV1 year), it also keeps those missing
                    ' either of the two offset exchange numbers.
                    .CommandText &= " And ( IsNull(MyPV.acvExchNo,'') Not Like '_%' Or " & _
                                    " (  IsNull(MyPV1.acmYear,0)>0 " & _
                                    " And ( IsNull(MyPV1.acvExchNo,'') Not Like '_%' Or IsNull(MyPV1.acvExchNo1,'')  Not Like '_%' )) )  "
                End If
            End If
            '查詢 End '

            With .Parameters
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@AcmYear", parAcmYear))
                ' Here the date strings go to the parameters unconverted, unlike in
                ' GetPayDetailDT2.
                If parBDate <> Nothing Then .Add(New SqlParameter("@SDate", parBDate))
                If parEDate <> Nothing Then .Add(New SqlParameter("@EDate", parEDate))
                If parOulYear > 0 Then .Add(New SqlParameter("@parOulYear", parOulYear))
                If parOulCode <> Nothing Then .Add(New SqlParameter("@parOulCode", parOulCode))
                If parBgtDepCode <> Nothing Then .Add(New SqlParameter("@parBgtDepCode", parBgtDepCode))
                If parWorkDepCode <> Nothing Then .Add(New SqlParameter("@parWorkDepCode", parWorkDepCode))
                If parExchNo <> Nothing Then .Add(New SqlParameter("@parExchNo", parExchNo))
                If parPlanCode <> Nothing Then .Add(New SqlParameter("@parPlanCode", parPlanCode))
                If parAccKind <> Nothing Then .Add(New SqlParameter("@parAccKind", parAccKind))
                If parWorkUserName <> Nothing Then .Add(New SqlParameter("@parWorkUserName", parWorkUserName))
                If parBgtSource <> Nothing Then .Add(New SqlParameter("@parBgtSource", parBgtSource))
                If parBizCode <> Nothing Then .Add(New SqlParameter("@parBizCode", parBizCode))
                If parAcmWordNum <> Nothing Then .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
                If parPayName <> Nothing Then .Add(New SqlParameter("@parPayName", parPayName))
                If parCaseNo <> Nothing Then .Add(New SqlParameter("@parCaseNo", parCaseNo))
                If parMemo <> Nothing Then .Add(New SqlParameter("@parMemo", parMemo))
                If parGroupNo <> Nothing Then .Add(New SqlParameter("@parGroupNo", parGroupNo))
                If parPayMoney > 0 Then .Add(New SqlParameter("@parPayMoney", parPayMoney))
            End With
            .CommandText &= " Order By acpGroupNo Desc,  M.acmWordNum Desc "

        End With
        ' There is no Catch, so errors propagate unchanged while Finally still disposes the
        ' command and closes the connection.
        Try
            Dim myDt As DataTable = ToolsFun.MsDbFun.GetDbTable(sSqlCm, Nothing, Nothing, -1)
            Return myDt
        Finally
            sSqlCm.Dispose()
            ToolsFun.MsDbFun.CloseConn(Sqlcn)
        End Try
    End Function


    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

    End Sub
    'data comes from database
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        ' Header, footer and pager items lack the row controls, so only data-bearing item types
        ' are converted.
        If e.Item.ItemType = ListItemType.Item Or _
           e.Item.ItemType = ListItemType.SelectedItem Or _
           e.Item.ItemType = ListItemType.AlternatingItem Or _
           e.Item.ItemType = ListItemType.EditItem Then
            ' The bound date text in cell 1 and the two exchange-date text boxes in cell 15 are
            ' converted in place with WDateToCDate. The text boxes therefore show the converted
            ' form, and BtnSave_Click compares and saves that form.
            e.Item.Cells(1).Text = DB.Base.BIZ.BaseBiz.WDateToCDate(e.Item.Cells(1).Text)
            Dim txtMakeDate As TextBox = CType(e.Item.Cells(15).FindControl("txtacvExchMakeDate"), TextBox)
            Dim txtPassDate As TextBox = CType(e.Item.Cells(15).FindControl("txtacvExchPassDate"), TextBox)
            txtMakeDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(txtMakeDate.Text)
            txtPassDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(txtPassDate.Text)
        End If
    End Sub
    'page comes to next page
    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        Dim myPageCount As Integer
        ' Each page change reruns the full query and rebinds, so the grid always pages over fresh
        ' data.
        DataGrid1.CurrentPageIndex = e.NewPageIndex

        Dim myDt As DataTable
        myDt = LoadDataSet(-1)

        ' Page count is the ceiling of rows divided by page size; for example 45 rows at 20 per
        ' page gives 2, plus 1 for the remainder, so 3 pages indexed 0 to 2.
        myPageCount = myDt.Rows.Count \ DataGrid1.PageSize
        If (myDt.Rows.Count Mod DataGrid1.PageSize) > 0 Then
            myPageCount += 1
        End If
        ' A requested index beyond the last page is clamped to the last page. This covers rows
        ' that disappeared since the pager was rendered: with 3 pages, a request for page 5 shows
        ' page index 2.
        If e.NewPageIndex > myPageCount - 1 Then DataGrid1.CurrentPageIndex = myPageCount - 1
        DataGrid1.DataSource = myDt
        DataGrid1.DataBind()
    End Sub
    'Update ActPayVisa Exch
    Private Sub UpdatePayActVisa(ByVal parSqlCm As SqlCommand, _
    ByVal parAccNo As String, ByVal parTableName As String, ByVal parAcmYear As Integer, _
    ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcmNo2 As Integer, _
    ByVal parAcvNo As Integer, ByVal parAcvNo1 As Integer, ByVal parAcvNo2 As Integer, _
    ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvSubNo As Integer, _
    Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcvSubNo1 As Integer = 0, _
    Optional ByVal parAccNo1 As String = Nothing, Optional ByVal parAcvExchMakeDate As String = Nothing, _
    Optional ByVal parAcvExchPassDate As String = Nothing, _
    Optional ByVal parAcvExchMakeDate1 As String = Nothing, _
    Optional ByVal parAcvExchPassDate1 As String = Nothing)
        ' Writes the W exchange number and its make and pass dates for one visa line through the
        ' caller's command, so it joins the caller's open transaction. The table is actPayVisa1
        ' when both offset keys are positive, and actPayVisa otherwise.
        With parSqlCm
            ' The same command object is reused for every grid row. Old parameters must be
            ' cleared, or the second row would declare each parameter name twice.
            If .Parameters.Count > 0 Then .Parameters.Clear()
            '一般來說acvWExchMakeDate與acvWExchPassDate同起同落(應該同時更新)
            '但若是有輸入acvWExchMakeDate無acvWExchPassDate時, 程式不給更新此二欄位,
            '所以要讀user input
            .CommandText = " Update " & IIf(parAcpPayNo1 > 0 And parAcvSubNo1 > 0, "actPayVisa1", "actPayVisa") & " Set  acvWExchNo = @parAccNo " & _
            "      ,acvWExchMakeDate = @parAcvExchMakeDate " & _
            "      ,acvWExchPassDate = @parAcvExchPassDate "
            ' An empty account number (Nothing also compares equal to "") clears acvWTranID along
            ' with storing NULL as the exchange number.
            If parAccNo = "" Then
                .CommandText &= " , acvWTranID = Null "
            End If
            ' Offset lines also carry the second W exchange number and its dates. An empty second
            ' number clears acvWTranID1.
            If parAcpPayNo1 > 0 AndAlso parAcvSubNo1 > 0 Then
                .CommandText &= " , acvWExchNo1= @parAccNo1 "
                .CommandText &= " , acvWExchMakeDate1 = @parAcvExchMakeDate1 " & " , acvWExchPassDate1 = @parAcvExchPassDate1 "
                If parAccNo1 = "" Then
                    .CommandText &= " , acvWTranID1 = Null "
                End If
            End If
            ' The full line key is matched, so at most the single addressed line is updated. For
            ' offset lines the two offset keys are added below.
            .CommandText &= " Where acmYear    = @parAcmYear " & _
                                " And acmNo      = @parAcmNo " & _
                                " And acmNo1     = @parAcmNo1 " & _
                                " And acmNo2     = @parAcmNo2 " & _
                                " And acvNo      = @parAcvNo " & _
                                " And acvNo1     = @parAcvNo1 " & _
                                " And acvNo2     = @parAcvNo2 " & _
                                " And acpPayYear = @parAcpPayYear " & _
                                " And acpPayNo   = @parAcpPayNo " & _
                                " And acvSubNo   = @parAcvSubNo "
            If parAcpPayNo1 > 0 AndAlso parAcvSubNo1 > 0 Then
                .CommandText &= " And acpPayNo1  = @paracpPayNo1" & _
                                " And acvSubNo1  = @parAcvSubNo1 "
            End If
            With .Parameters
                ' An empty account number is stored as NULL rather than an empty string.
                .Add(New SqlParameter("@parAccNo", IIf(parAccNo = "", DBNull.Value, parAccNo)))
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlParameter("@parAcmNo2", parAcmNo2))
                .Add(New SqlParameter("@parAcvNo", parAcvNo))
                .Add(New SqlParameter("@parAcvNo1", parAcvNo1))
                .Add(New SqlParameter("@parAcvNo2", parAcvNo2))
                .Add(New SqlParameter("@parAcpPayYear", parAcpPayYear))
                .Add(New SqlParameter("@parAcpPayNo", parAcpPayNo))
                .Add(New SqlParameter("@parAcvSubNo", parAcvSubNo))
                ' Empty date text is stored as NULL; any other text is passed as entered and
                ' converted by SQL Server.
                .Add(New SqlParameter("@parAcvExchMakeDate", If(Not String.IsNullOrEmpty(parAcvExchMakeDate), parAcvExchMakeDate, DBNull.Value)))
                .Add(New SqlParameter("@parAcvExchPassDate", If(Not String.IsNullOrEmpty(parAcvExchPassDate), parAcvExchPassDate, DBNull.Value)))
                If parAcpPayNo1 > 0 AndAlso parAcvSubNo1 > 0 Then
                    .Add(New SqlParameter("@parAcpPayNo1", parAcpPayNo1))
                    .Add(New SqlParameter("@parAcvSubNo1", parAcvSubNo1))
                    .Add(New SqlParameter("@parAccNo1", parAccNo1))
                    .Add(New SqlParameter("@parAcvExchMakeDate1", If(Not String.IsNullOrEmpty(parAcvExchMakeDate1), parAcvExchMakeDate1, DBNull.Value)))
                    .Add(New SqlParameter("@parAcvExchPassDate1", If(Not String.IsNullOrEmpty(parAcvExchPassDate1), parAcvExchPassDate1, DBNull.Value)))

                End If
            End With
            ' GetDbVal executes the update on the shared command; its return value is not used.
            ToolsFun.MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
        End With
    End Sub
    'Update ActPayVisa Exch
    Private Sub UpdatePayActVisa_GBA1(ByVal parSqlCm As SqlCommand, _
        ByVal parAccNo As String, ByVal parTableName As String, ByVal parAcmYear As Integer, _
        ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcmNo2 As Integer, _
        ByVal parAcvNo As Integer, ByVal parAcvNo1 As Integer, ByVal parAcvNo2 As Integer, _
        ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvSubNo As Integer, _
        Optional ByVal parAcpPayNo1 As Integer = 0, Optional ByVal parAcvSubNo1 As Integer = 0, _
        Optional ByVal parAccNo1 As String = Nothing, Optional ByVal parAcvExchMakeDate As String = Nothing, _
        Optional ByVal parAcvExchPassDate As String = Nothing, _
        Optional ByVal parAcvExchMakeDate1 As String = Nothing, _
        Optional ByVal parAcvExchPassDate1 As String = Nothing)
        ' Same statement shape as UpdatePayActVisa, but it writes the non-W columns (acvExchNo,
        ' acvExchMakeDate, acvExchPassDate, and acvTranID when cleared) with the same values.
        ' BtnSave_Click calls it only for accounting years 105 and above.
        With parSqlCm
            If .Parameters.Count > 0 Then .Parameters.Clear()
            '一般來說acvExchMakeDate與acvExchPassDate同起同落(應該同時更新)
            '但若是有輸入acvExchMakeDate無acvExchPassDate時, 程式不給更新此二欄位,
            '所以要讀user input
            .CommandText = " Update " & IIf(parAcpPayNo1 > 0 And parAcvSubNo1 > 0, "actPayVisa1", "actPayVisa") & " Set  acvExchNo = @parAccNo " & _
            "      ,acvExchMakeDate = @parAcvExchMakeDate " & _
            "      ,acvExchPassDate = @parAcvExchPassDate "
            If parAccNo = "" Then
                .CommandText &= " , acvTranID = Null "
            End If
            If parAcpPayNo1 > 0 AndAlso parAcvSubNo1 > 0 Then
                .CommandText &= " , acvExchNo1= @parAccNo1 "
                .CommandText &= " , acvExchMakeDate1 = @parAcvExchMakeDate1 " & " , acvExchPassDate1 = @parAcvExchPassDate1 "
                If parAccNo1 = "" Then
                    .CommandText &= " , acvTranID1 = Null "
                End If
            End If
            .CommandText &= " Where acmYear    = @parAcmYear " & _
                                " And acmNo      = @parAcmNo " & _
                                " And acmNo1     = @parAcmNo1 " & _
                                " And acmNo2     = @parAcmNo2 " & _
                                " And acvNo      = @parAcvNo " & _
                                " And acvNo1     = @parAcvNo1 " & _
                                " And acvNo2     = @parAcvNo2 " & _
                                " And acpPayYear = @parAcpPayYear " & _
                                " And acpPayNo   = @parAcpPayNo " & _
                                " And acvSubNo   = @parAcvSubNo "
            If parAcpPayNo1 > 0 AndAlso parAcvSubNo1 > 0 Then
                .CommandText &= " And acpPayNo1  = @paracpPayNo1" & _
                                " And acvSubNo1  = @parAcvSubNo1 "
            End If
            With .Parameters
                .Add(New SqlParameter("@parAccNo", IIf(parAccNo = "", DBNull.Value, parAccNo)))
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@parAcmNo", parAcmNo))
                .Add(New SqlParameter("@parAcmNo1", parAcmNo1))
                .Add(New SqlParameter("@parAcmNo2", parAcmNo2))
                .Add(New SqlParameter("@parAcvNo", parAcvNo))
                .Add(New SqlParameter("@parAcvNo1", parAcvNo1))
                .Add(New SqlParameter("@parAcvNo2", parAcvNo2))
                .Add(New SqlParameter("@parAcpPayYear", parAcpPayYear))
                .Add(New SqlParameter("@parAcpPayNo", parAcpPayNo))
                .Add(New SqlParameter("@parAcvSubNo", parAcvSubNo))
                .Add(New SqlParameter("@parAcvExchMakeDate", If(Not String.IsNullOrEmpty(parAcvExchMakeDate), parAcvExchMakeDate, DBNull.Value)))
                .Add(New SqlParameter("@parAcvExchPassDate", If(Not String.IsNullOrEmpty(parAcvExchPassDate), parAcvExchPassDate, DBNull.Value)))
                If parAcpPayNo1 > 0 AndAlso parAcvSubNo1 > 0 Then
                    .Add(New SqlParameter("@parAcpPayNo1", parAcpPayNo1))
                    .Add(New SqlParameter("@parAcvSubNo1", parAcvSubNo1))
                    .Add(New SqlParameter("@parAccNo1", parAccNo1))
                    .Add(New SqlParameter("@parAcvExchMakeDate1", If(Not String.IsNullOrEmpty(parAcvExchMakeDate1), parAcvExchMakeDate1, DBNull.Value)))
                    .Add(New SqlParameter("@parAcvExchPassDate1", If(Not String.IsNullOrEmpty(parAcvExchPassDate1), parAcvExchPassDate1, DBNull.Value)))

                End If
            End With
            ToolsFun.MsDbFun.GetDbVal(parSqlCm, Nothing, Nothing, -1)
        End With
    End Sub

    ''' <summary>
    ''' Saves all edited grid rows in one transaction on a single connection and command. Each row's
    ''' key comes from hidden labels. Changes are detected by comparing the text boxes with the
    ''' original values kept in each text box's ToolTip or in companion labels, and either every
    ''' row's update commits or none does.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim sqlCn As SqlClient.SqlConnection
        sqlCn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        sqlCn.Open()
        Dim sqlCm As SqlCommand = sqlCn.CreateCommand
        sqlCm.CommandType = CommandType.Text
        ' The transaction must be attached to the command before any update, because a command on
        ' a connection with an open transaction must carry that transaction.
        Dim sqlTrn As SqlTransaction = sqlCn.BeginTransaction
        sqlCm.Connection = sqlCn
        sqlCm.Transaction = sqlTrn
        Try
            With DataGrid1
                Dim i, iacmYear, iacmNo, iacmNo1, iacmNo2, iacvNo, iacvNo1 As Integer
                Dim iacvNo2, iacpPayYear, iacpPayNo, iacvSubNo, iacpPayNo1, iacvSubNo1 As Integer
                For i = 0 To .Items.Count - 1
                    ' Integer.TryParse sets the result to 0 when the text is empty or not numeric.
                    ' Blank offset labels therefore give 0, which routes the update to actPayVisa.
                    Integer.TryParse(MyClassLibrary.DataFun.CTypeObject(.Items(i).FindControl("labacmYear"), False), iacmYear)
                    Integer.TryParse(MyClassLibrary.DataFun.CTypeObject(.Items(i).FindControl("labacmNo"), False), iacmNo)
                    Integer.TryParse(MyClassLibrary.DataFun.CTypeObject(.Items(i).FindControl("labacmNo1"), False), iacmNo1)
                    Integer.TryParse(MyClassLibrary.DataFun.CTypeObject(.Items(i).FindControl("labacmNo2"), False), iacmNo2)
                    Integer.TryParse(MyClassLibrary.DataFun.CTypeObject(.Items(i).FindControl("labacvNo"), False), iacvNo)
                    Integer.TryParse(MyClassLibrary.DataFun.CTypeObject(.Items(i).FindControl("labacvNo1"), False), iacvNo1)
                    Integer.TryParse(MyClassLibrary.DataFun.CTypeObject(.Items(i).FindControl("labacvNo2"), False), iacvNo2)
                    Integer.TryParse(MyClassLibrary.DataFun.CTypeObject(.Items(i).FindControl("labacpPayYear"), False), iacpPayYear)
                    Integer.TryParse(MyClassLibrary.DataFun.CTypeObject(.Items(i).FindControl("labacpPayNo"), False), iacpPayNo)
                    Integer.TryParse(MyClassLibrary.DataFun.CTypeObject(.Items(i).FindControl("labacvSubNo"), False), iacvSubNo)
                    Integer.TryParse(MyClassLibrary.DataFun.CTypeObject(.Items(i).FindControl("labacpPayNo1"), False), iacpPayNo1)
                    Integer.TryParse(MyClassLibrary.DataFun.CTypeObject(.Items(i).FindControl("labacvSubNo1"), False), iacvSubNo1)
                    ' A row is written when an account number (trimmed) or the make date, pass
                    ' date or second make date differs from its original, or when the second pass
                    ' date differs. The date comparisons are exact and untrimmed.
                    If Not (Trim(CType(.Items(i).FindControl("TBdgAccNo"), TextBox).ToolTip) = Trim(CType(.Items(i).FindControl("TBdgAccNo"), TextBox).Text) AndAlso _
                         Trim(CType(.Items(i).FindControl("TBdgOffSetAccNo"), TextBox).ToolTip) = Trim(CType(.Items(i).FindControl("TBdgOffSetAccNo"), TextBox).Text) AndAlso _
                         CType(.Items(i).FindControl("txtacvExchMakeDate"), TM.ServerControl.DatePickerTextBox).Text = _
                         CType(.Items(i).FindControl("labacvExchMakeDate"), Label).Text AndAlso _
                         CType(.Items(i).FindControl("txtacvExchPassDate"), TM.ServerControl.DatePickerTextBox).Text = _
                         CType(.Items(i).FindControl("labacvExchPassDate"), Label).Text AndAlso _
                         CType(.Items(i).FindControl("txtacvExchMakeDate1"), TM.ServerControl.DatePickerTextBox).Text = _
                         CType(.Items(i).FindControl("labacvExchMakeDate1"), Label).Text) OrElse _
                         CType(.Items(i).FindControl("txtacvExchPassDate1"), TM.ServerControl.DatePickerTextBox).Text <> _
                         CType(.Items(i).FindControl("labacvExchPassDate1"), Label).Text Then
                        '更新actPayVisa
                        UpdatePayActVisa(sqlCm, CType(.Items(i).FindControl("TBdgAccNo"), TextBox).Text, "actPayVisa", iacmYear, _
                                         iacmNo, iacmNo1, iacmNo2, _
                                         iacvNo, iacvNo1, iacvNo2, _
                                         iacpPayYear, iacpPayNo, iacvSubNo, _
                                         iacpPayNo1, iacvSubNo1, _
                                         CType(.Items(i).FindControl("TBdgOffSetAccNo"), TextBox).Text, _
                                         CType(.Items(i).FindControl("txtacvExchMakeDate"), TM.ServerControl.DatePickerTextBox).Text, _
                                         CType(.Items(i).FindControl("txtacvExchPassDate"), TM.ServerControl.DatePickerTextBox).Text, _
                                         CType(.Items(i).FindControl("txtacvExchMakeDate1"), TM.ServerControl.DatePickerTextBox).Text, _
                                         CType(.Items(i).FindControl("txtacvExchPassDate1"), TM.ServerControl.DatePickerTextBox).Text)
                        ' For accounting years below 105 only the W columns are written; from 105
                        ' on, the non-W exchange columns receive the same values in the same
                        ' transaction.
                        If Not iacmYear < 105 Then
                            UpdatePayActVisa_GBA1(sqlCm, CType(.Items(i).FindControl("TBdgAccNo"), TextBox).Text, "actPayVisa", iacmYear, _
                                         iacmNo, iacmNo1, iacmNo2, _
                                         iacvNo, iacvNo1, iacvNo2, _
                                         iacpPayYear, iacpPayNo, iacvSubNo, _
                                         iacpPayNo1, iacvSubNo1, _
                                         CType(.Items(i).FindControl("TBdgOffSetAccNo"), TextBox).Text, _
                                         CType(.Items(i).FindControl("txtacvExchMakeDate"), TM.ServerControl.DatePickerTextBox).Text, _
                                         CType(.Items(i).FindControl("txtacvExchPassDate"), TM.ServerControl.DatePickerTextBox).Text, _
                                         CType(.Items(i).FindControl("txtacvExchMakeDate1"), TM.ServerControl.DatePickerTextBox).Text, _
                                         CType(.Items(i).FindControl("txtacvExchPassDate1"), TM.ServerControl.DatePickerTextBox).Text)

                        End If
                    End If
                Next i

            End With
            ' Commit happens only after every row has been processed, so a failure on any row
            ' leaves all earlier rows unwritten.
            sqlTrn.Commit()
            ToolsFun.WebMsgFun.Show("已儲存")
        Catch ex As Exception
            ' On any exception the whole batch is rolled back and the exception text is shown to
            ' the user.
            sqlTrn.Rollback()
            ToolsFun.WebMsgFun.Show(ex.Message)
        Finally
            ' Cleanup runs whether the save committed or rolled back.
            sqlCm.Dispose()
            sqlTrn.Dispose()
            sqlCn.Close()
            sqlCn.Dispose()
        End Try
    End Sub
    Private Sub GetGroupNoPayMoney(ByVal parSqlCm As SqlCommand, ByVal parGroupNo As String, Optional ByVal parCn As SqlConnection = Nothing)
        Dim mySql As String

        mySql = mySql & "  Select Sum(acvMoney) As PayTotalMoney From actPayVisa PVD " & vbCrLf &
        " Join actPay PD On PD.acmYear=PVD.acmYear And PD.acmNo=PVD.acmNo " & vbCrLf &
        " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo =PVD.acpPayNo  Where   IsNull( PD.acpGroupNo,'') = @parGroupNo   "
    End Sub
    Private Sub GetGroupNoOffSetMoney(ByVal parSqlCm As SqlCommand, ByVal parGroupNo As String, Optional ByVal parCn As SqlConnection = Nothing)
        Dim mySql As String

        mySql = mySql & ", ( Select Sum(acvMoney) From actPayVisa PVD " & vbCrLf &
        " Join actPay PD On PD.acmYear=PVD.acmYear And PD.acmNo=PVD.acmNo " & vbCrLf &
        " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo =PVD.acpPayNo  Where   IsNull( PD.acpGroupNo,'') = @parGroupNo ) As PayTotalMoney "

        mySql = mySql & ", ( Select Sum(acvMoney) From actPayVisa1 PVD1 " & vbCrLf &
        " Join actPay PD1 On PD1.acmYear=PVD1.acmYear And PD1.acmNo=PVD1.acmNo " & vbCrLf &
        " And PD1.acpPayYear=PVD1.acpPayYear And PD1.acpPayNo =PVD1.acpPayNo  Where   IsNull( PD1.acpGroupNo,'') = @parGroupNo ) As OffsetTotalMoney "

        mySql = mySql & ", ( Select Sum(acvAdjustMoney) From actPayVisa1 PVD1 " & vbCrLf &
        " Join actPay PD1 On PD1.acmYear=PVD1.acmYear And PD1.acmNo=PVD1.acmNo " & vbCrLf &
        " And PD1.acpPayYear=PVD1.acpPayYear And PD1.acpPayNo =PVD1.acpPayNo  Where   IsNull( PD1.acpGroupNo,'') = @parGroupNo ) As PayBackTotalMoney "
    End Sub
    Private Sub GetGroupNoPayBackMoney(ByVal parSqlCm As SqlCommand, ByVal parGroupNo As String, Optional ByVal parCn As SqlConnection = Nothing)
        Dim mySql As String

        mySql = mySql & ", ( Select Sum(acvMoney) From actPayVisa PVD " & vbCrLf &
        " Join actPay PD On PD.acmYear=PVD.acmYear And PD.acmNo=PVD.acmNo " & vbCrLf &
        " And PD.acpPayYear=PVD.acpPayYear And PD.acpPayNo =PVD.acpPayNo  Where   IsNull( PD.acpGroupNo,'') = @parGroupNo ) As PayTotalMoney "

        mySql = mySql & ", ( Select Sum(acvMoney) From actPayVisa1 PVD1 " & vbCrLf &
        " Join actPay PD1 On PD1.acmYear=PVD1.acmYear And PD1.acmNo=PVD1.acmNo " & vbCrLf &
        " And PD1.acpPayYear=PVD1.acpPayYear And PD1.acpPayNo =PVD1.acpPayNo  Where   IsNull( PD1.acpGroupNo,'') = @parGroupNo ) As OffsetTotalMoney "

        mySql = mySql & ", ( Select Sum(acvAdjustMoney) From actPayVisa1 PVD1 " & vbCrLf &
        " Join actPay PD1 On PD1.acmYear=PVD1.acmYear And PD1.acmNo=PVD1.acmNo " & vbCrLf &
        " And PD1.acpPayYear=PVD1.acpPayYear And PD1.acpPayNo =PVD1.acpPayNo  Where   IsNull( PD1.acpGroupNo,'') = @parGroupNo ) As PayBackTotalMoney "
    End Sub

    ''' <summary>
    ''' Returns GetBaseSql's rows alone, as MyDS.*, without the display joins, computed amount
    ''' columns or outer filters. Only the date, exchange, group and word-number conditions built
    ''' into the inner SQL apply.
    ''' </summary>
    Private Function GetPayDetailDT11(Optional ByVal parAcmYear As Integer = 0, _
        Optional ByVal parBDate As String = Nothing, Optional ByVal parEDate As String = Nothing, _
        Optional ByVal parOulYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, _
        Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAccKind As String = Nothing, _
        Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parWorkUserName As String = Nothing, _
        Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parBgtSource As String = Nothing, _
        Optional ByVal parBizCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, _
        Optional ByVal parMemo As String = Nothing, Optional ByVal parPayName As String = Nothing, Optional ByVal parCaseNo As String = Nothing, _
        Optional ByVal parExchNo As String = Nothing, _
        Optional ByVal parExchNoState As String = Nothing, _
        Optional ByVal parGroupNo As String = Nothing, Optional ByVal parPayMoney As Double = 0) As DataTable

        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = CInt(parOulCode.Split(":"c)(0))
                parOulCode = parOulCode.Split(":"c)(1)
            End If
        End If
        If parAcmYear <= 0 Then parAcmYear = ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0)

        Dim Sqlcn As SqlConnection
        Sqlcn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
        Sqlcn.Open()
        Dim sSqlCm As New SqlCommand
        With sSqlCm
            .CommandType = CommandType.Text
            .Connection = Sqlcn

            .CommandText &= " Select "
            .CommandText &= "  MyDS.*  "
            .CommandText &= " From ( "
            .CommandText &= GetBaseSql(parEDate, parBDate, parExchNo, parExchNoState, parGroupNo, parAcmYear, parAcmWordNum)
            .CommandText &= " ) MyDS "
            .CommandText &= " Where 1=1    "
            With .Parameters
                .Add(New SqlParameter("@parAcmYear", parAcmYear))
                .Add(New SqlParameter("@AcmYear", parAcmYear))
                ' As in GetPayDetailDT2, the dates are converted only for parameters that the text
                ' does not reference; the inner SQL already holds the raw strings.
                If parBDate <> Nothing Then
                    parBDate = ToolsFun.WebDateFun.StrToDate(parBDate, 1)
                    .Add(New SqlParameter("@SDate", parBDate))
                End If
                If parEDate <> Nothing Then
                    parEDate = ToolsFun.WebDateFun.StrToDate(parEDate, 31)
                    .Add(New SqlParameter("@EDate", parEDate))
                End If
                If parAcmWordNum <> Nothing Then .Add(New SqlParameter("@parAcmWordNum", parAcmWordNum))
            End With
        End With
        ' Errors are rethrown after Finally disposes the command and closes the connection opened
        ' above.
        Try
            Dim myDt As DataTable = ToolsFun.MsDbFun.GetDbTable(sSqlCm, Nothing, Nothing, -1)
            Return myDt
        Catch ex As Exception
            Throw ex
        Finally
            With sSqlCm
                .Dispose()
            End With
            ToolsFun.MsDbFun.CloseConn(Sqlcn)
        End Try
    End Function
End Class
