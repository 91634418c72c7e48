Imports System.Data.SqlClient
Imports ToolsFun

Namespace Global.DB.LSBAct.DAT
    ''' <summary>
    ''' Execution figures per visa line and their totals against the budget table (actBudget).
    ''' Arguments the page always passes as the same constants carry no behaviour.
    ''' </summary>
    Public Class ReportFun
        ''' <summary>
        ''' The cut-off test of one document: its date, or with no date the one built from year+1911,
        ''' month and day (day 1 when empty), on or before @parEDate.
        ''' </summary>
        Private Shared Function DateRule(ByVal tableAlias As String, ByVal monthCol As String, ByVal dayCol As String) As String
            Return " And (" & tableAlias & ".acmDate<=@parEDate OR (" & tableAlias & ".acmDate IS NULL AND (LTRIM(" & tableAlias & ".acmYear+1911)+'/'+RIGHT('0'+LTRIM(" & tableAlias & "." & monthCol & "),2)+'/'+RIGHT('0'+LTRIM(IsNull(" & tableAlias & "." & dayCol & ",1)),2))<=@parEDate)) "
        End Function

        ''' <summary>
        ''' The pass and cut-off test of a document under the pass list: with an approved code only
        ''' approved documents up to their approval date, with a not-approved code only those not
        ''' approved, else all of them, each up to its own date.
        ''' </summary>
        Private Shared Function PassRule(ByVal codes As List(Of String), ByVal notPassed() As String, ByVal passed() As String, ByVal hasDate As Boolean _
                , ByVal tableAlias As String, ByVal prefix As String, ByVal monthCol As String, ByVal dayCol As String) As String
            If passed.Any(Function(c) codes.Contains(c)) Then
                Return " And IsNull(" & tableAlias & "." & prefix & "PassFlag,'0')='1'" & If(hasDate, " And " & tableAlias & "." & prefix & "PassDate<=@parEDate ", " ")
            End If
            Dim ret As String = If(hasDate, DateRule(tableAlias, monthCol, dayCol), "")
            If notPassed.Any(Function(c) codes.Contains(c)) Then
                ret &= " And IsNull(" & tableAlias & "." & prefix & "PassFlag,'0')='0' "
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Builds the global temp table parTmpTable on parSqlCn: one row per actVisa line of the year
        ''' with its keys, codes, payee, document number and amounts up to the cut-off date (an empty
        ''' cut-off is the whole year). parPassMode lists the pass codes: "10,11" visas not approved,
        ''' "1" approved visas, "60,70" payments not approved, "6,7" approved payments. Returns the
        ''' table's name.
        ''' </summary>
        Public Shared Function CreatePayDetailTmpDT(ByVal parEDate As String, ByVal parSDate As String, ByVal parDateKind As Integer, ByVal parAcmYear As Integer _
                , ByVal parVisaFlag As Boolean, ByVal parResignFlag As Boolean, ByVal parContractFlag As Boolean, ByVal parPayFlag As Boolean, ByVal parReturnFlag As Boolean _
                , ByVal parTmpTable As String, ByVal parSqlCn As SqlConnection, ByVal parPrePayFlag As Boolean, ByVal parPassMode As String) As String
            Dim codes As List(Of String) = (parPassMode & "").Split(","c).Select(Function(c) c.Trim()).ToList()
            Dim hasDate As Boolean = parEDate <> ""
            Dim pay As String = PassRule(codes, {"60", "70"}, {"6", "7"}, hasDate, "P", "acp", "acpPayMonth", "acpPayDay")
            Dim pay1 As String = PassRule(codes, {"60", "70"}, {"6", "7"}, hasDate, "P1", "acp", "acpPayMonth", "acpPayDay")
            Dim pc As New DbClass.ParameterCollection
            pc.Add("@parAcmYear", SqlDbType.SmallInt, parAcmYear)
            If hasDate Then pc.Add("@parEDate", SqlDbType.DateTime, parEDate)

            Dim sql As String = "SELECT V.acmYear, V.acmNo, V.acvNo, V.acvOutlayYear, V.acvBgtDepCode, V.acvPlanCode, V.acvOutlayCode, V.acvAccKind" _
                & ", IsNull(M.acmBgtKind,'0') AS acmBgtKind" _
                & ", (SELECT TOP 1 acmPayName FROM actMain2 M2 WHERE M2.acmYear=V.acmYear AND M2.acmNo=V.acmNo) AS acmPayName" _
                & ", IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) AS acmWordNum" _
                & ", IsNull(V.acvMoney,0) AS acvMoney" _
                & ", IsNull((SELECT Sum(V1.acvAdjustMoney) FROM actVisa1 V1 JOIN actMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv,V1.acmNo)" _
                & If(hasDate, DateRule("M1", "acmMonth", "acmDay"), "") _
                & " WHERE V1.acmYear=V.acmYear AND V1.acmNo=V.acmNo AND V1.acvNo=V.acvNo),0) AS acvAdjustMoney_V1"
            For Each col As String In {"acvMoney", "acvAdjustMoney"}
                sql &= ", IsNull((SELECT Sum(V2." & col & ") FROM actVisa2 V2 JOIN actMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) AND M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2" _
                    & If(hasDate, DateRule("M2", "acmMonth", "acmDay"), "") _
                    & " WHERE V2.acmYear=V.acmYear AND V2.acmNo=V.acmNo AND V2.acvNo=V.acvNo),0) AS " & col & "_V2"
            Next
            sql &= ", IsNull((SELECT Sum(PV.acvAdjustMoney) FROM actPayVisa PV JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & pay _
                & " WHERE PV.acmYear=V.acmYear AND PV.acmNo=V.acmNo AND PV.acvNo=V.acvNo),0) AS acvAdjustMoney_PV" _
                & ", IsNull((SELECT Sum(PV1.acvAdjustMoney) FROM actPayVisa1 PV1 JOIN actPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv,PV1.acmNo) AND P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo AND P1.acpPayNo1=PV1.acpPayNo1" & pay1 _
                & " WHERE PV1.acmYear=V.acmYear AND PV1.acmNo=V.acmNo AND PV1.acvNo=V.acvNo),0) AS acvAdjustMoney_PV1" _
                & " INTO " & parTmpTable _
                & " FROM actVisa V JOIN actMain M ON M.acmYear=V.acmYear AND M.acmNo=V.acmNo" _
                & " WHERE V.acmYear=@parAcmYear " & PassRule(codes, {"10", "11"}, {"1"}, hasDate, "M", "acm", "acmMonth", "acmDay")
            MsDbFun.GetDbExec("DROP TABLE IF EXISTS " & parTmpTable, Nothing, parSqlCn)
            MsDbFun.GetDbExec(sql, pc, parSqlCn)
            Return parTmpTable
        End Function

        ''' <summary>
        ''' Totals per accKind, and per unit, plan and outlay where parGroupFlag holds 預, 計 and 用,
        ''' of the budget table and the temp table parTmpTable, both limited by year, outlay year
        ''' (0 = any), unit, plan and outlay (code prefix) and budget kind, the temp table also by
        ''' payee (prefix) and document number. 預算金額 is "budget;adjustment1;adjustment2"; 會簽數 is
        ''' Σ(net - surplus) and 標餘款 Σ surplus, where net is the visa money less re-sign, contract
        ''' and payment adjustments and returns, and surplus, for a line with contract money, the
        ''' visa money less re-sign and contract adjustments less the contract money, else 0.
        ''' </summary>
        Public Shared Function GetPayGroupDT(ByVal parGroupFlag As String, ByVal parEDate As String, ByVal parSDate As String, ByVal parAcmYear As Integer, ByVal parAcmNo As String _
                , ByVal parAcvOutlayYear As Integer, ByVal parAcvNo As String, ByVal parBgtDepKind As String, ByVal parAcvBgtDepCode As String, ByVal parWorkUnitNo As String _
                , ByVal parTeamKind As String, ByVal parAcvPlanCode As String, ByVal parAcvOutlayCode As String, ByVal parAttrCode As String, ByVal parPayCode As String _
                , ByVal parAcmPayName As String, ByVal parAcmWordNum As String, ByVal parFilter As String, ByVal parSubTotalFlag As Boolean, ByVal parPlanNameFlag As Boolean _
                , ByVal parOutlayNameFlag As Boolean, ByVal parDepNameFlag As Boolean, ByVal parOrderBy As String, ByVal parPlanLevel As String, ByVal parOulLevel As String _
                , ByVal parDateKind As Integer, ByVal parTeamCode As String, ByVal parAttrLevel As String, ByVal parMonth As Integer, ByVal parDay As Integer _
                , ByVal parSelectField As String, ByVal parVisaFlag As Boolean, ByVal parResignFlag As Boolean, ByVal parPrePayFlag As Boolean, ByVal parContractFlag As Boolean _
                , ByVal parPayFlag As Boolean, ByVal parAcvPass As String, ByVal parAcvPrePay As String, ByVal parMoneyUnit As Integer, ByVal parRoundDigits As Integer _
                , ByVal parZeroFlag As Boolean, ByVal parAcmPass As String, ByVal parAcmBgtKind As String, ByVal parTmpTable As String, ByVal parGroupField As String _
                , ByVal parHaving As String, ByVal parReturnFlag As Boolean, ByVal parPassMode As String, ByVal parAcmBgtYear As Integer) As DataTable
            Dim keys As New List(Of String) From {"acvAccKind"}
            If parGroupFlag.Contains("預") Then keys.Add("acvBgtDepCode")
            If parGroupFlag.Contains("計") Then keys.Add("acvPlanCode")
            If parGroupFlag.Contains("用") Then keys.Add("acvOutlayCode")
            Dim pc As New DbClass.ParameterCollection
            pc.Add("@parAcmYear", SqlDbType.SmallInt, parAcmYear)
            Dim where As String = " WHERE acmYear=@parAcmYear"
            If parAcvOutlayYear > 0 Then
                where &= " AND acvOutlayYear=@parAcvOutlayYear"
                pc.Add("@parAcvOutlayYear", SqlDbType.SmallInt, parAcvOutlayYear)
            End If
            If parAcvBgtDepCode <> "" Then
                where &= " AND acvBgtDepCode=@parAcvBgtDepCode"
                pc.Add("@parAcvBgtDepCode", SqlDbType.VarChar, parAcvBgtDepCode)
            End If
            If parAcvPlanCode <> "" Then
                where &= " AND acvPlanCode LIKE @parAcvPlanCode"
                pc.Add("@parAcvPlanCode", SqlDbType.VarChar, parAcvPlanCode & "%")
            End If
            If parAcvOutlayCode <> "" Then
                where &= " AND acvOutlayCode LIKE @parAcvOutlayCode"
                pc.Add("@parAcvOutlayCode", SqlDbType.VarChar, parAcvOutlayCode & "%")
            End If
            If parAcmBgtKind <> "" Then
                where &= " AND acmBgtKind=@parAcmBgtKind"
                pc.Add("@parAcmBgtKind", SqlDbType.VarChar, parAcmBgtKind)
            End If
            Dim tmpWhere As String = where
            If parAcmPayName <> "" Then
                tmpWhere &= " AND acmPayName LIKE @parAcmPayName"
                pc.Add("@parAcmPayName", SqlDbType.NVarChar, parAcmPayName & "%")
            End If
            If parAcmWordNum <> "" Then
                tmpWhere &= " AND acmWordNum=@parAcmWordNum"
                pc.Add("@parAcmWordNum", SqlDbType.NVarChar, parAcmWordNum)
            End If

            Dim keyList As String = String.Join(", ", keys)
            Dim sql As String = "SELECT " & String.Join(", ", keys.Select(Function(k) "IsNull(B." & k & ", T." & k & ") AS " & k)) _
                & ", CONVERT(varchar(40), IsNull(B.abgMoney,0))+';'+CONVERT(varchar(40), IsNull(B.abgAdjustMoney1,0))+';'+CONVERT(varchar(40), IsNull(B.abgAdjustMoney2,0)) AS 預算金額" _
                & ", IsNull(T.會簽數,0) AS 會簽數, IsNull(T.標餘款,0) AS 標餘款" _
                & " FROM (SELECT " & keyList & ", Sum(abgMoney) AS abgMoney, Sum(abgAdjustMoney1) AS abgAdjustMoney1, Sum(abgAdjustMoney2) AS abgAdjustMoney2" _
                & " FROM actBudget" & where & " GROUP BY " & keyList & ") B" _
                & " FULL OUTER JOIN (SELECT " & keyList & ", Sum(淨額 - 標餘款) AS 會簽數, Sum(標餘款) AS 標餘款" _
                & " FROM (SELECT " & keyList & ", acvMoney - acvAdjustMoney_V1 - acvAdjustMoney_V2 - acvAdjustMoney_PV - acvAdjustMoney_PV1 AS 淨額" _
                & ", (CASE WHEN acvMoney_V2<>0 THEN acvMoney - acvAdjustMoney_V1 - acvAdjustMoney_V2 - acvMoney_V2 ELSE 0 END) AS 標餘款" _
                & " FROM " & parTmpTable & tmpWhere & ") D GROUP BY " & keyList & ") T" _
                & " ON " & String.Join(" AND ", keys.Select(Function(k) "B." & k & "=T." & k)) _
                & " ORDER BY " & String.Join(", ", keys.Select(Function(k) "IsNull(B." & k & ", T." & k & ")"))
            Return MsDbFun.GetDbTable(sql, pc)
        End Function
    End Class
End Namespace
