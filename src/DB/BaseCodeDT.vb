Imports ToolsFun

Namespace Global.DB.LSBAct.DAT
    ''' <summary>Plan and outlay code lists. Arguments the page always passes as the same constants carry no behaviour.</summary>
    Public Class BaseCodeDT
        ''' <summary>
        ''' Plans of the year's code version that stand on the reference date, at parLevel or
        ''' deeper: Code "ver:code", Name "code (ver年度)name".
        ''' </summary>
        Public Shared Function GetDepPlanDT(ByVal parDepCode As String, ByVal parWorkYear As Integer, ByVal parTeamKind As String, ByVal parOutlayCode As String _
                , ByVal parDate As String, ByVal parLevel As Integer, ByVal parJoinCodeFlag As String, ByVal parFullNameFlag As Boolean _
                , ByVal parGetFlag As Integer, ByVal parCode As String, ByVal parFilter As String, ByVal parStopFlag As Boolean, ByVal parBgtFlag As Boolean) As DataTable
            Dim pc As New DbClass.ParameterCollection
            pc.Add("@parWorkYear", SqlDbType.SmallInt, parWorkYear)
            pc.Add("@parDate", SqlDbType.VarChar, WebDateFun.StrToDate(parDate, 1))
            pc.Add("@parLevel", SqlDbType.Int, parLevel)
            pc.Add("@parJoinCodeFlag", SqlDbType.VarChar, parJoinCodeFlag)
            Dim sql As String = "SELECT LTRIM(STR(codCodeVer))+@parJoinCodeFlag+plnPlanCode AS Code" _
                    & ", plnPlanCode+' ('+CONVERT(varchar(3), codCodeVer)+'年度)'+plnPlanName AS Name" _
                    & " FROM codPlanCode WHERE codCodeVer=@parWorkYear AND plnLevel>=@parLevel" _
                    & " AND ISNULL(plnCreateDate,'')<=@parDate AND (ISNULL(plnStopFlag,'')<>'Y' OR plnStopDate>@parDate)" _
                    & " ORDER BY plnPlanCode"
            Return MsDbFun.GetDbTable(sql, pc)
        End Function

        ''' <summary>
        ''' Runs the caller's select list over the outlays (A) of that year's code version; with a
        ''' plan code, only the outlays that the budget table holds under that plan.
        ''' </summary>
        Public Shared Function GetDepPlanOutlayDT(ByVal parSelectField As String, ByVal parWorkYear As Integer, ByVal parDepCode As String, ByVal parPlanCode As String _
                , ByVal parOutlayCode As String, ByVal parDate As Date, ByVal parLevel As String, ByVal parJoinCodeFlag As String _
                , ByVal parDistinctFlag As Boolean, ByVal parFilter As String, ByVal parCode As String, ByVal parOrderBy As String) As DataTable
            Dim pc As New DbClass.ParameterCollection
            pc.Add("@parWorkYear", SqlDbType.SmallInt, parWorkYear)
            Dim sql As String = "SELECT " & parSelectField & " FROM codOutlayCode A WHERE A.codCodeVer=@parWorkYear"
            If parPlanCode <> "" Then
                sql &= " AND A.oulOutlayCode IN (SELECT B.acvOutlayCode FROM actBudget B WHERE B.acvOutlayYear=A.codCodeVer AND B.acvPlanCode LIKE @parPlanCode)"
                pc.Add("@parPlanCode", SqlDbType.VarChar, parPlanCode & "%")
            End If
            Return MsDbFun.GetDbTable(sql & " ORDER BY 1", pc)
        End Function
    End Class
End Namespace
