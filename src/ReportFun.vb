' The maker's DB.LSBAct.DAT library, written anew with only the members this page calls.
Namespace Global.DB.LSBAct.DAT
    Public Class REnum
        Public Enum SqlKind
            OfTable
        End Enum
    End Class

    Public Class ReportFun
        'pay rows (kind 11) and offset rows (kind 12) of @AcmYear, on the pay date from @SDate to @EDate when given;
        'the options after parAcmYear are not used by this page
        Public Shared Function GetPayDetailSQL(ByVal parEDate As String, ByVal parSDate As String, ByVal parSqlKind As REnum.SqlKind, _
                                               ByVal parAcmYear As Integer, ByVal ParamArray parOptions() As Object) As String
            Dim myKeys As String = "{0}.acmYear,{0}.acmNo,{0}.acmNo1,{0}.acmNo2,{0}.acvNo,{0}.acvNo1,{0}.acvNo2,{0}.acpPayYear,{0}.acpPayNo,{0}.acvSubNo" & _
                ",{0}.acvOutlayYear,{0}.acvPlanCode,{0}.acvOutlayCode,{0}.acvAccKind,{0}.acvBgtSourceCode,{0}.acvBizCode,{0}.acvMemo,{0}.acvMoney,'1' AS acvMoney_ResFlag"
            Dim myPayDate As String = "(LTRIM({0}.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM({0}.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM({0}.acpPayDay),2))"
            Dim myWhere As String = ""
            If parSDate <> Nothing Then myWhere &= " AND " & myPayDate & ">=@SDate"
            If parEDate <> Nothing Then myWhere &= " AND " & myPayDate & "<=@EDate"
            Return " SELECT " & String.Format(myKeys, "PV") & ",0 AS acpPayNo1,0 AS acvSubNo1,PV.acvMoney AS PVMoney,0 AS PV1Money,NULL AS acvAdjustMoney,11 AS acvMoney_Kind" & _
                   " FROM ActPayVisa PV JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=PV.acmNo AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & _
                   " WHERE PV.acmYear=@AcmYear" & String.Format(myWhere, "P") & _
                   " UNION ALL SELECT " & String.Format(myKeys, "PV1") & ",PV1.acpPayNo1,PV1.acvSubNo1,0 AS PVMoney,PV1.acvMoney AS PV1Money,PV1.acvAdjustMoney,12 AS acvMoney_Kind" & _
                   " FROM ActPayVisa1 PV1 JOIN ActPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=PV1.acmNo AND P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo AND P1.acpPayNo1=PV1.acpPayNo1" & _
                   " WHERE PV1.acmYear=@AcmYear" & String.Format(myWhere, "P1")
        End Function
    End Class
End Namespace
