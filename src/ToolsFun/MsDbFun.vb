Imports System.Data.SqlClient

Namespace Global.ToolsFun
    ''' <summary>
    ''' Database access on the Web.config connection string "TelreLioDB". A connection that the
    ''' caller gives is used as it is; without one, each call opens and closes its own.
    ''' </summary>
    Public Class MsDbFun
        Public Shared Function NewConn() As SqlConnection
            Return New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("TelreLioDB").ConnectionString)
        End Function

        Public Shared Function GetDbTable(ByVal sql As String, Optional ByVal parameters As DbClass.ParameterCollection = Nothing, Optional ByVal conn As SqlConnection = Nothing) As DataTable
            Dim table As New DataTable
            Run(sql, parameters, conn, Sub(cmd) table.Load(cmd.ExecuteReader()))
            Return table
        End Function

        ''' <summary>The first column of the first row, Nothing when there is none.</summary>
        Public Shared Function GetDbVal(ByVal sql As String, Optional ByVal parameters As DbClass.ParameterCollection = Nothing, Optional ByVal conn As SqlConnection = Nothing) As Object
            Dim value As Object = Nothing
            Run(sql, parameters, conn, Sub(cmd) value = cmd.ExecuteScalar())
            Return value
        End Function

        Public Shared Sub GetDbExec(ByVal sql As String, Optional ByVal parameters As DbClass.ParameterCollection = Nothing, Optional ByVal conn As SqlConnection = Nothing)
            Run(sql, parameters, conn, Sub(cmd) cmd.ExecuteNonQuery())
        End Sub

        Private Shared Sub Run(ByVal sql As String, ByVal parameters As DbClass.ParameterCollection, ByVal conn As SqlConnection, ByVal work As Action(Of SqlCommand))
            Dim own As Boolean = conn Is Nothing
            If own Then
                conn = NewConn()
                conn.Open()
            End If
            Try
                Using cmd As New SqlCommand(sql, conn)
                    If parameters IsNot Nothing Then cmd.Parameters.AddRange(parameters.ToArray())
                    work(cmd)
                    cmd.Parameters.Clear()
                End Using
            Finally
                If own Then conn.Close()
            End Try
        End Sub
    End Class
End Namespace
