Namespace Global.ToolsFun
    Public Class DbClass
        ''' <summary>The SqlParameters that a caller fills and hands to MsDbFun.</summary>
        Public Class ParameterCollection
            Inherits List(Of SqlClient.SqlParameter)

            Public Overloads Sub Add(ByVal name As String, ByVal type As SqlDbType, ByVal value As Object)
                Add(New SqlClient.SqlParameter(name, type) With {.Value = value})
            End Sub
        End Class
    End Class
End Namespace
