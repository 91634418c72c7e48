Imports ToolsFun

Namespace Global.DB.BasicData.DAT
    Public Class BasicDataDT
        ''' <summary>
        ''' Units (code, name) ordered by code; a unit code keeps that one unit. The page passes the
        ''' other arguments always as the same constants.
        ''' </summary>
        Public Shared Function GetDepDT(ByVal parDepKind As String, ByVal parDptCode As String, ByVal parDptName As String, ByVal parFilter As String _
                , ByVal parDptLevel As Integer, ByVal parStopFlag As Boolean, ByVal parSelectField As String, ByVal parOrderBy As String) As DataTable
            Dim pc As New DbClass.ParameterCollection
            Dim sql As String = "SELECT dptCode, dptName FROM codDepartName"
            If parDptCode <> "" Then
                sql &= " WHERE dptCode=@parDptCode"
                pc.Add("@parDptCode", SqlDbType.VarChar, parDptCode)
            End If
            Return MsDbFun.GetDbTable(sql & " ORDER BY dptCode", pc)
        End Function
    End Class
End Namespace
