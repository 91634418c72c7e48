Imports ToolsFun

Namespace Global.DB.SystemData.DAT
    Public Class SysDataDT
        ''' <summary>The menu record of that number as column name to value; empty when there is none.</summary>
        Public Shared Function GetMenuModeDT(ByVal menuNo As String) As SortedList
            Dim pc As New DbClass.ParameterCollection
            pc.Add("@parMnuNo", SqlDbType.VarChar, menuNo)
            Dim dt As DataTable = MsDbFun.GetDbTable("SELECT PK_MnuNo, mnuName, mnuMode FROM sysMenu WHERE PK_MnuNo=@parMnuNo", pc)
            Dim ret As New SortedList
            If dt.Rows.Count > 0 Then
                For Each col As DataColumn In dt.Columns
                    ret(col.ColumnName) = dt.Rows(0)(col)
                Next
            End If
            Return ret
        End Function
    End Class
End Namespace
