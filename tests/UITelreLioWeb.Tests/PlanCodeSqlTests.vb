Imports System.Data.SqlClient

''' <summary>FrmReport41.GetLastPlanCodeSQL's SQL, run on the seed data through the SQL Server stand-in.</summary>
Public Class PlanCodeSqlTests
    ' The connection string of src/Web.config.
    Private Const ConnectionString As String = "Data Source=127.0.0.1,14330;Initial Catalog=TelreLio;User ID=telrelio;Password=telrelio;Encrypt=false"

    ''' <summary>
    ''' Runs the SQL on its own connection and returns the Code column as one comma-joined string.
    ''' Codes are sorted ordinally, so the result doesn't depend on the row order the server
    ''' returns. For example, "112:05" comes before "112:0501" because it is a prefix of it. A query
    ''' with no rows gives "".
    ''' </summary>
    Private Shared Function Plans(ByVal sql As String) As String
        Dim table As New DataTable
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Using cmd As New SqlCommand(sql, conn)
                ' The reader is loaded in full while the connection is still open; the Using
                ' blocks then close both.
                table.Load(cmd.ExecuteReader())
            End Using
        End Using
        Return String.Join(",", table.Rows.Cast(Of DataRow)().Select(Function(r) r("Code") & "").OrderBy(Function(c) c, StringComparer.Ordinal))
    End Function

    <Fact>
    Public Sub GivesEarlierYearsPlansWithVisasThisYear()
        ' For working year 113, GetFlag 2 with ":" as the join mark gives only year-112 plans,
        ' each coded as year:plan.
        Assert.Equal("112:05,112:0501", Plans(FrmReport41.GetLastPlanCodeSQL(WorkYear:=113, GetFlag:=2, JoinCodeFlag:=":")))
    End Sub

    <Fact>
    Public Sub GetFlagAndFullName_ChooseLeafOrParentPlans()
        ' With GetFlag at its default only the leaf plan 0501 comes back; GetFlag 0 adds its
        ' parent 05.
        Assert.Equal("112:0501", Plans(FrmReport41.GetLastPlanCodeSQL(WorkYear:=113)))
        Assert.Equal("112:05,112:0501", Plans(FrmReport41.GetLastPlanCodeSQL(WorkYear:=113, GetFlag:=0)))

        Dim table As New DataTable
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            ' FullNameFlag makes the Name column carry the code, the year label and the parent and
            ' child names joined by "－". Single() also checks that exactly one row came back.
            table.Load(New SqlCommand(FrmReport41.GetLastPlanCodeSQL(WorkYear:=113, FullNameFlag:=True), conn).ExecuteReader())
        End Using
        Assert.Equal("0501 (112年度)舊計畫－舊子計畫", table.Rows.Cast(Of DataRow)().Single()("Name"))
    End Sub

    <Fact>
    Public Sub LevelDateCodeAndOutlay_Filter()
        ' LevelStr accepts a bare value ("2") as well as one with an operator ("= 1").
        Assert.Equal("112:0501", Plans(FrmReport41.GetLastPlanCodeSQL(WorkYear:=113, GetFlag:=0, LevelStr:="2")))
        Assert.Equal("112:05", Plans(FrmReport41.GetLastPlanCodeSQL(WorkYear:=113, GetFlag:=0, LevelStr:="= 1")))
        ' A single date in year 113 keeps both plans, while a range lying wholly in 111 keeps
        ' none.
        Assert.Equal("112:05,112:0501", Plans(FrmReport41.GetLastPlanCodeSQL(WorkYear:=113, GetFlag:=0, DateStr:="113/6/1")))
        Assert.Equal("", Plans(FrmReport41.GetLastPlanCodeSQL(WorkYear:=113, GetFlag:=0, DateStr:="111/1/1,111/12/31")))
        Assert.Equal("112:05", Plans(FrmReport41.GetLastPlanCodeSQL(WorkYear:=113, GetFlag:=0, Code:="112:05")))
        ' An outlay code limits plans to those that use it: 112:21 keeps both, 112:31 none.
        Assert.Equal("112:05,112:0501", Plans(FrmReport41.GetLastPlanCodeSQL(WorkYear:=113, GetFlag:=0, OutlayCode:="112:21")))
        Assert.Equal("", Plans(FrmReport41.GetLastPlanCodeSQL(WorkYear:=113, GetFlag:=0, OutlayCode:="112:31")))
    End Sub
End Class
