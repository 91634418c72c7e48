' Builds a budget-execution detail report for one working year and sends it to the browser as an
' Excel file. Page_Load checks the session and menu rights, reads report and login-mode flags from
' the menu's mode string on the first request, and fills the department, plan and outlay dropdowns
' in a fixed order. BtnPrint_Click turns the selections into filters, opens one connection, reads
' code levels, a budget summary from GetBgtDT and per-case rows from GetReport41DT, then writes
' totals into the first row before export. Most other functions return SQL fragments that
' GetReport41Sql nests into a three-level ROLLUP query.
Imports System.Data.SqlClient
Imports System.Text
Imports DB.Base.BIZ
Imports DB.LSBAct.DAT.BasicData
Imports ToolsFun
Imports ToolsFun.ServerClass

''' <summary>
''' Field values live for one request only, because ASP.NET creates a new page instance each time;
''' anything BtnPrint_Click needs must be read again in Page_Load on the postback.
''' </summary>
Public Class FrmReport41
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' Holds the end date as ROC-year text; Page_Load gives it a default on the first request, and
    ''' BtnPrint_Click converts it with WebDateFun.StrToDate to set both the date filter and the
    ''' report caption.
    ''' </summary>
    Protected WithEvents TBEDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents DDLBgtDepName As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBAcmWordNum As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents DDLPlanName As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLOul As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBPayName As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Its selected value is compared with "0" and "1" in BtnPrint_Click, where it adds budget-kind
    ''' codes for GetBgtDT and is passed on as the case pass filter of GetReport41Sql.
    ''' </summary>
    Protected WithEvents DDLVisa As Global.System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Compared with "0" and "1" like DDLVisa; it adds its own budget-kind codes and becomes the
    ''' pay pass mode, where "1" limits pay amounts to passed pays dated by their pass date.
    ''' </summary>
    Protected WithEvents DDLPay As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents BtnPrint As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UCEDate As Global.ComponentArt.Web.UI.Calendar
    Protected WithEvents GridView1 As Global.System.Web.UI.WebControls.GridView

    ''' <summary>
    ''' Working year in ROC numbering, reloaded from the session on every request: the code adds
    ''' 1911 to get the Gregorian year and compares it with the current year minus 1911. A missing
    ''' session value converts to 0.
    ''' </summary>
    Dim intDefYear As Integer
    ''' <summary>
    ''' Empty during the print postback, because it is only filled while parsing the menu mode on a
    ''' first load; Page_Load reads it just to choose the department list.
    ''' </summary>
    Dim strModFlag As String    ' 1單位模式登入 , 2署(局)模式登入
    Dim strRptFlag As String    ' 要列印的AP代碼
    ''' <summary>
    ''' Reloaded from the session on each request; in any mode other than "2" it restricts the
    ''' department list to this unit.
    ''' </summary>
    Dim strDefDepCode As String    ' 登入單位

    ''' <summary>
    ''' The session check, the year and unit reads and the menu permission test run on every
    ''' request, postbacks included; flag parsing, the default date and dropdown filling run only on
    ''' the first GET, so postbacks keep the user's selections.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckSession(Me, Session("Default_UserName"), 1)

        intDefYear = Session("Default_Year")
        strDefDepCode = Session("Default_UnitNo")

        Dim MnuNo As String = Request.QueryString("MenuID")

        ' VB compares a string with Nothing as with an empty string, so a missing MenuID and an
        ' empty one both take the denial branch.
        If MnuNo <> Nothing Then
            Dim sl As SortedList = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(MnuNo)
            ' Appending "" turns a missing or null PK_MnuNo into an empty string; an empty key
            ' means the menu lookup found no entry, and access is refused.
            If (sl.Item("PK_MnuNo") & "") = "" Then
                Call WebMsgFun.Show("您沒有權限進入此單元。")
                ' Response.End stops the request, so neither the rest of Page_Load nor any event
                ' handler runs after a denial.
                Response.End()
            Else
                ' Menu flags are parsed only on the first request; on postbacks strRptFlag and
                ' strModFlag keep their empty defaults.
                If Not IsPostBack Then
                    Dim argArray() As String
                    Dim i As Integer, ParamName As String
                    ' mnuMode holds name=value pairs joined by '&'; each pair is split on '=' and
                    ' the name is matched case-insensitively. For example "Mod=2&RptFlag=R1" sets
                    ' strModFlag to "2" and strRptFlag to "R1"; unknown names are ignored.
                    argArray = Split(sl("mnuMode") & "", "&")
                    For i = 0 To UBound(argArray)
                        ParamName = LCase(Split(argArray(i), "=")(0))
                        Select Case ParamName
                            Case LCase("RptFlag")     ' 列印格式代碼
                                ' Takes only the second piece of the pair, so a value that itself
                                ' contains '=' is cut at that point.
                                strRptFlag = Split(argArray(i), "=")(1) & ""
                            Case LCase("Mod")   ' 1單位模式登入 , 2署(局)模式登入
                                strModFlag = Split(argArray(i), "=")(1) & ""
                        End Select
                    Next
                End If
            End If
        Else
            Call WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        If IsPostBack = False Then
            ' When the working year is earlier than the current ROC year, the default end date is
            ' the last day of that year; otherwise it is the last day of the current month, built
            ' in Gregorian form with Date.DaysInMonth and converted by BaseBiz.WDateToCDate.
            If intDefYear < Date.Today.Year - 1911 Then
                Me.TBEDate.Text = intDefYear & "/" & "12" & "/" & "31"
            Else
                Me.TBEDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(Date.Today.Year & "/" & Date.Today.Month & "/" & Date.DaysInMonth(Date.Today.Year, Date.Today.Month))
            End If
            ' Mode "2" lists every department with no unit filter and passes "......" as an extra
            ' item text; any other mode, including an empty one, restricts the list to the login
            ' unit and passes no such text.
            If strModFlag = "2" Then
                WebDDListFun.SetItems(Me.DDLBgtDepName, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Nothing, 0, False, Nothing, Nothing), "......")
            Else
                WebDDListFun.SetItems(Me.DDLBgtDepName, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, strDefDepCode, Nothing, Nothing, 0, False, Nothing, Nothing))
            End If

            ' Order matters: LoadPlanData refills DDLPlanName, GetPreviousPlan appends
            ' earlier-year plans and inserts the "A" and "B" items behind the first item, and
            ' LoadOulData reads DDLPlanName.SelectedValue, so it has to run last.
            Call LoadPlanData()
            Call GetPreviousPlan()
            Call LoadOulData()
        End If
    End Sub

    Private Sub LoadPlanData()
        ' Builds a Gregorian date string in the working year with today's month and day;
        ' intDefYear 100, for example, gives year 2011. GetDepPlanDT receives it as its date
        ' argument.
        Dim qsDate As String = (intDefYear + 1911) & "/" & Date.Today.Month & "/" & Date.Today.Day

        ' ':' is passed as the join character; LoadOulData and BtnPrint_Click later split plan
        ' values on ':' into a code version and a plan code.
        WebDDListFun.SetItems(Me.DDLPlanName, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(Nothing, intDefYear, Nothing, Nothing, qsDate, 1, ":", False, 2, Nothing, Nothing, False, False), "......")
    End Sub

    ''' <summary>
    ''' Appends the plans that earlier-year visa lines point to, then inserts two pseudo plans whose
    ''' values "A" and "B" BtnPrint_Click turns into current-year and earlier-year case filters.
    ''' </summary>
    Private Sub GetPreviousPlan()
        ' GetFlag 2 adds the descendant-plan join and an OR branch that also matches through child
        ' plans; WorkYear stays 0, so the SQL takes its year from WebDateFun.GetWorkCYear with no
        ' date and applies no date window.
        Dim cmdString As String = GetLastPlanCodeSQL(GetFlag:=2, JoinCodeFlag:=":")
        Dim dtPlan As DataTable = MsDbFun.GetDbTable(cmdString)
        For i As Integer = 0 To dtPlan.Rows.Count - 1
            ' Column 0 is the Code column, built as version plus ':' plus plan code, and column 1
            ' is the Name, so values match the 'version:code' form the rest of the page splits;
            ' version 105 and plan 0101 give "105:0101".
            WebDDListFun.AddItem(DDLPlanName.Items, dtPlan.Rows(i).Item(0), dtPlan.Rows(i).Item(1))
        Next
        '執行狀況(以前年度本年度) 
        Dim LI As New ListItem
        LI.Value = "A"
        LI.Text = "全部(本年度)"
        ' Inserting at indexes 1 and 2 keeps whatever item SetItems placed first at the top; "A"
        ' and "B" contain no ':', which LoadOulData and BtnPrint_Click rely on to tell them apart
        ' from real plans.
        DDLPlanName.Items.Insert(1, LI)
        LI = New ListItem
        LI.Value = "B"
        LI.Text = "全部(以前年度)"
        DDLPlanName.Items.Insert(2, LI)
    End Sub

    ''' <summary>
    ''' Refills DDLOul with the outlay codes of the selected plan. A value without exactly one ':'
    ''' (empty, "A" or "B") falls back to the working year and no plan code; "105:0101" uses year
    ''' 105 and plan 0101. The optional code reselects an item after the refill.
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        Dim WorkYear As Integer = 0, PlanCode As String = ""
        If DDLPlanName.SelectedValue <> "" Then
            Dim ArPlanCode() As String = DDLPlanName.SelectedValue.Split(":")
            If UBound(ArPlanCode) = 1 Then
                ' Val returns 0 for non-numeric text, which the reselect step treats like a
                ' missing year.
                WorkYear = Val(ArPlanCode(0))
                PlanCode = ArPlanCode(1)
            Else
                WorkYear = intDefYear
                PlanCode = ""
            End If
        Else
            WorkYear = intDefYear
            PlanCode = ""
        End If
        ' The select text makes each value "version:outlay code" and each label the code followed
        ' by its name, matching the ':' split BtnPrint_Click applies to DDLOul; today's date is
        ' passed as the reference date.
        WebDDListFun.SetItems(Me.DDLOul, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", WorkYear, Nothing, PlanCode, Nothing, Date.Today.Date, Nothing, ":", True, Nothing, Nothing, Nothing), "......", Nothing, False, False)

        If parOulCode <> Nothing Then
            ' The lookup key is rebuilt as year:code, using the working year when Val produced 0;
            ' outlay code 5101 with WorkYear 0 and intDefYear 113 searches for "113:5101".
            DDLOul.SelectedIndex = WebDDListFun.FindIdx(DDLOul.Items, IIf(WorkYear = 0, intDefYear & ":" & parOulCode, WorkYear & ":" & parOulCode))
        End If
    End Sub

    ''' <summary>
    ''' Returns, without running it, a SELECT of plan codes that visa lines of one year reference
    ''' through an earlier outlay year. SelectField replaces or extends the Code/Name list,
    ''' FullNameFlag adds the parent name, GetFlag chooses between leaf-only rows (1), no child join
    ''' (0) and child matching (2), and JoinCodeFlag prefixes codes with the version. Being Shared,
    ''' it needs no page instance.
    ''' </summary>
    Public Shared Function GetLastPlanCodeSQL(Optional ByVal WorkYear As Integer = 0 _
            , Optional ByVal DepCode As String = Nothing _
            , Optional ByVal TeamKind As String = Nothing _
            , Optional ByVal OutlayCode As String = Nothing _
            , Optional ByVal LevelStr As String = Nothing _
            , Optional ByVal DateStr As String = Nothing _
            , Optional ByVal oulYear As Integer = 0 _
            , Optional ByVal Code As String = Nothing _
            , Optional ByVal SelectField As String = Nothing _
            , Optional ByVal Filter As String = Nothing _
            , Optional ByVal GetFlag As Integer = 1 _
            , Optional ByVal FullNameFlag As Boolean = False _
            , Optional ByVal JoinCodeFlag As String = ":") As String
        Dim cmdString As String
        ' A SelectField that does not start with ',' becomes the whole select list; one that
        ' starts with ',' is appended after the generated Code and Name columns.
        If SelectField <> Nothing AndAlso SelectField.StartsWith(",") = False Then
            cmdString = "SELECT " & SelectField
        Else
            ' JoinCodeFlag shapes only the Code column here; the same character is used further on
            ' to split Code and OutlayCode filter values.
            If JoinCodeFlag <> "" Then
                ' With ':' the Code column reads like "105:0101", the version text followed by the
                ' plan code; an empty JoinCodeFlag leaves the code bare.
                cmdString = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                cmdString = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                ' The Name shows the code, the version in parentheses and, when a direct parent C
                ' exists, the parent name joined by '－' before the plan's own name.
                cmdString = cmdString _
                        & "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                cmdString = cmdString & "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.plnPlanName as Name"
            End If
            ' Extra columns follow Name, so the caller's text has to begin with its own comma.
            If SelectField <> Nothing Then
                cmdString = cmdString & SelectField
            End If
        End If

        cmdString = cmdString _
                & " FROM actVisa W Join actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear Join codPlanCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvPlanCode='' or  W.acvPlanCode Like A.plnPlanCode+'%')"
        If GetFlag > 0 Then
            ' B is any plan of the same version whose code extends A's code by at least one
            ' character, that is, a descendant of A.
            cmdString = cmdString & " LEFT OUTER Join codPlanCode B ON A.codCodeVer=B.codCodeVer" _
                    & " AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"
            ' A LevelStr that StrFun.atoi turns into a non-zero number becomes a minimum level;
            ' other text is appended after A.plnLevel as written and must carry its own operator.
            ' Placed in the B join's ON clause, a failing A level only blanks B instead of
            ' removing the A row.
            If LevelStr <> Nothing Then
                If StrFun.atoi(LevelStr) <> 0 Then
                    cmdString = cmdString & " AND A.plnLevel >=" & StrFun.atoi(LevelStr) & " "
                Else
                    cmdString = cmdString & " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If

        If FullNameFlag Then
            ' C is the direct parent of A: same version, A's code starts with C's code plus at
            ' least one character, and A is exactly one level deeper.
            cmdString = cmdString _
                    & " LEFT OUTER Join codPlanCode C ON A.codCodeVer=C.codCodeVer" _
                    & " AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If

        Dim filterSql As String = ""

        ' When Code or OutlayCode carries the join character, StrFun.atoi of that text is taken as
        ' oulYear; a result of 0 leaves oulYear as passed, because YCnt <> Nothing compares an
        ' Integer with 0.
        If JoinCodeFlag <> "" Then
            Dim YCnt As Integer = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                YCnt = StrFun.atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                YCnt = StrFun.atoi(OutlayCode)
            End If
            If YCnt <> Nothing Then
                oulYear = YCnt
            End If
        End If

        ' A WorkYear of 0 is replaced by the year WebDateFun.GetWorkCYear derives from DateStr, so
        ' the year condition is never left out.
        If WorkYear = 0 Then WorkYear = WebDateFun.GetWorkCYear(DateStr)

        ' filterSql always starts with the year test, so it is non-empty from here on and the
        ' WHERE wraps it in parentheses.
        filterSql = " W.acmYear=" & WorkYear
        If DateStr <> Nothing Then
            Dim SDate, EDate As String
            ' DateStr is either one value or a 'start,end' pair; the start is converted with 1 and
            ' the end with 31 as the second StrToDate argument. A plan qualifies when it was
            ' created by the end and either has no stop flag 'Y' or was stopped after the start.
            If DateStr.IndexOf(",") >= 0 Then
                Dim DateArray() As String = DateStr.Split(",")
                SDate = WebDateFun.StrToDate(DateArray(0), 1)
                EDate = WebDateFun.StrToDate(DateArray(1), 31)
            Else
                ' A single value serves as both start and end, each converted with its own day
                ' argument.
                SDate = WebDateFun.StrToDate(DateStr, 1)
                EDate = WebDateFun.StrToDate(DateStr, 31)
            End If
            filterSql = filterSql & "  AND (ISNULL( A.plnCreateDate,'')<='" & EDate & "' AND ( ISNULL(A.plnStopFlag,'')<>'Y' OR A.plnStopDate>'" & SDate & "')) "
        End If

        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                ' With a join character only the part after it is the LIKE pattern, so "105:01%"
                ' gives A.plnPlanCode Like '01%'; callers supply any wildcards, and single quotes
                ' are doubled.
                filterSql = filterSql & " AND A.plnPlanCode Like '" & Replace(Code.Split(JoinCodeFlag)(1), "'", "''") & "' "
            Else
                filterSql = filterSql & " AND A.plnPlanCode Like '" & Replace(Code, "'", "''") & "' "
            End If
        End If

        ' This WHERE copy of the level test is the one that actually removes plans outside the
        ' level range.
        If LevelStr <> Nothing Then
            If StrFun.atoi(LevelStr) <> 0 Then
                filterSql = filterSql & " AND A.plnLevel >=" & StrFun.atoi(LevelStr) & " "
            Else
                filterSql = filterSql & " AND A.plnLevel " & LevelStr & " "
            End If
        End If

        If DepCode <> Nothing Then
            ' The case department is acmBgtUnitNo when it is non-empty and acmWorkUnitNo
            ' otherwise; NullIF turns '' into NULL so IsNull can fall through.
            filterSql = filterSql & " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & Replace(DepCode, "'", "''") & "')"
        End If
        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                ' Lines with no outlay code pass this test for any OutlayCode; the pattern is the
                ' part after the join character when there is one.
                filterSql = filterSql & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & Replace(OutlayCode.Split(JoinCodeFlag)(1), "'", "''") & "')"
            Else
                filterSql = filterSql & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & Replace(OutlayCode, "'", "''") & "')"
            End If
        End If

        If Filter <> Nothing Then
            ' Filter is appended as written, so it must be complete SQL over the aliases W, M, A,
            ' B or C.
            filterSql = filterSql & " AND " & Filter
        End If

        If filterSql <> Nothing Then
            cmdString = cmdString & " WHERE (" & filterSql & ")"
        Else
            cmdString = cmdString & " WHERE 1=1 "
        End If

        ' GetFlag 2 ORs a copy of the whole filter with ' A.' replaced by ' B.', so a plan also
        ' qualifies when one of its descendants meets the filter; only references preceded by a
        ' space are switched. " W.acmYear=113 AND A.plnLevel >=2" yields a copy testing B.plnLevel
        ' >=2.
        If GetFlag = 2 Then
            cmdString = cmdString & " OR (" & filterSql.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                ' GetFlag 1 keeps leaf plans only, those with no descendant B; with FullNameFlag
                ' it also keeps plans that have a parent C. GetFlag 0 adds neither test and has no
                ' B join.
                cmdString = cmdString & " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                cmdString = cmdString & " AND B.plnPlanCode IS NULL"
            End If
        End If
        Return cmdString
    End Function
    ' 檢查是否已有Y98_v_actBaseDtl View物件，
    ' 若沒有則新增一個
    Private Sub ChkViewTable()
        ' Probes the view named after intDefYear by selecting from it; any SqlException, not only
        ' a missing object, leads to CreateView, while other exceptions are rethrown.
        Try
            Dim sqlCmd As String = "Select * From Y" & intDefYear & "_v_actBaseDtl"
            MsDbFun.GetDbTable(sqlCmd)
        Catch ex As SqlClient.SqlException
            CreateView()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub CreateView()
        ' Reads SqlFiles/View_actBaseDtl.sql under the page's folder and replaces every occurrence
        ' of the text @parAcmYear with the working year before running it, so the script uses that
        ' token as a text placeholder rather than a bound parameter.
        Dim sqlCmd As String = BaseBiz.ReadFromTextFile(Server.MapPath(".") & "/SqlFiles/View_actBaseDtl.sql")
        sqlCmd = sqlCmd.Replace("@parAcmYear", intDefYear)
        Try
            MsDbFun.GetDbExec(sqlCmd)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Builds the report in one pass: parse the end date and caption, map dropdowns to filter
    ''' values, query on a single connection, add summary columns to row 0, then export.
    ''' </summary>
    Protected Sub BtnPrint_Click(sender As Object, e As EventArgs) Handles BtnPrint.Click
        ' The caption starts at January 1 of the working year; the end date's month and day are
        ' appended when the converted date splits into three parts.
        Dim strDesc As String = "中華民國" & intDefYear & "年1月1日 至 " & intDefYear & "年"
        ' A converted end date whose month and day parts are exactly "12" and "31" is cleared, so
        ' the queries get no date filter and cover the whole year while the caption still shows
        ' that day. Text that does not split into three '/'-parts leaves the caption without month
        ' and day.
        Dim strEDate As String = WebDateFun.StrToDate(Me.TBEDate.Text, 0) & ""
        Dim dates As String() = strEDate.Split("/")
        If dates.Length = 3 Then
            If dates(1) = "12" AndAlso dates(2) = "31" Then
                strEDate = ""
            End If
            strDesc &= dates(1) & "月" & dates(2) & "日"
        End If

        ' Both are passed on unchanged: acmPass filters cases by pass flag and pass date, acvPPass
        ' decides how pay amounts are filtered and dated.
        Dim acmPass As String = Me.DDLVisa.SelectedValue
        Dim acvPPass As String = Me.DDLPay.SelectedValue
        ' 預算來源欄位
        Dim strBgtKind As String = ""

        ' Builds a comma list of budget-kind codes for GetBgtDT's pass mode: DDLVisa "0" adds
        ' 10,11 and "1" adds 1; DDLPay "0" adds 60,70 and "1" adds 6,7. DDLVisa "1" with DDLPay
        ' "0" gives "1, 60,70"; other values add nothing.
        Select Case Me.DDLVisa.SelectedValue
            Case "0"
                If strBgtKind <> "" Then strBgtKind = strBgtKind & ", "
                strBgtKind = strBgtKind & "10,11"
            Case "1"
                If strBgtKind <> "" Then strBgtKind = strBgtKind & ", "
                strBgtKind = strBgtKind & "1"
        End Select
        Select Case Me.DDLPay.SelectedValue
            Case "0"
                If strBgtKind <> "" Then strBgtKind = strBgtKind & ", "
                strBgtKind = strBgtKind & "60,70"
            Case "1"
                If strBgtKind <> "" Then strBgtKind = strBgtKind & ", "
                strBgtKind = strBgtKind & "6,7"
        End Select


        ' strAcmKind stays empty unless "A" or "B" is chosen or the outlay branch sets it; an
        ' empty strPlanCodeVer later reads as 0 through Val.
        Dim strPayName As String = Trim(Me.TBPayName.Text),
                strAcmWordNum As String = Trim(Me.TBAcmWordNum.Text),
                strAcmKind As String = "",
                strAcmKindSql As String,
                strPlanCodeVer As String = "",
                strPlanCode As String = "",
                strOulCode As String = "",
                strAcvBgtDepCode As String = Me.DDLBgtDepName.SelectedValue,
                strAcvBgtDepName As String = ""

        ' 設定參數
        ' 資料為全比為 0 資料為以前年度 1
        If Me.DDLPlanName.SelectedValue = "A" Then
            ' "A" sets kind "0" and "B" kind "1"; the Integer assigned to a String becomes "0" or
            ' "1", which GetBgtDT and GetReport41DT receive as the case budget-kind filter.
            strAcmKindSql = " IsNull(M.acmBgtKind ,'0') ='0' "
            strAcmKind = 0
        ElseIf Me.DDLPlanName.SelectedValue = "B" Then
            strAcmKindSql = " IsNull(M.acmBgtKind ,'0') ='1' "
            strAcmKind = 1
        Else
            If Me.DDLPlanName.SelectedValue <> "" Then
                ' A real plan value is "version:code"; "105:0101" gives version 105 and plan 0101,
                ' used later as a prefix filter.
                strPlanCodeVer = DDLPlanName.SelectedValue.Split(":")(0)
                strPlanCode = DDLPlanName.SelectedValue.Split(":")(1)
            End If
        End If
        '預算科目
        If Me.DDLOul.SelectedValue <> "" Then
            ' IndexOf > 0 requires text before the ':'. For plan "A" the version comes from the
            ' outlay value; with no plan chosen it becomes 0, meaning any outlay year; with a real
            ' plan the plan's version is kept, and with "B" it stays empty, which Val reads as 0.
            ' The part after ':' is the outlay filter.
            If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                If strAcmKind = "0" Then
                    strPlanCodeVer = DDLOul.SelectedValue.Split(":")(0)
                Else
                    If DDLPlanName.SelectedValue = "" Then
                        strPlanCodeVer = "0"
                    End If
                End If
                strOulCode = DDLOul.SelectedValue.Split(":")(1)
            Else
                ' An outlay value without ':' and no plan switches to earlier-year cases, kind
                ' "1", with version 0; the whole value is then the outlay code.
                If DDLPlanName.SelectedValue = "" Then
                    strAcmKindSql = " IsNull(M.acmBgtKind ,'0') ='1' "
                    strAcmKind = 1
                End If
                strPlanCodeVer = "0"
                strOulCode = DDLOul.SelectedValue
            End If
        End If

        ' 計算出計畫、業務、屬性科目層級數
        Dim SqlCnPlan As SqlConnection = MsDbFun.NewConn()
        ' This connection is shared by the level lookup, GetBgtDT (which creates and drops its
        ' temp table on it) and GetReport41DT. It is closed after both data queries, or when building
        ' the report fails.
        SqlCnPlan.Open()
        Dim dt As DataTable
        Try
            ' Version 0, meaning none chosen, looks levels up in the working year; otherwise in
            ' the selected version.
            Dim dtPlanOulLevel As DataTable = GetPlanOulLevel(IIf(Val(strPlanCodeVer) = 0, intDefYear, Val(strPlanCodeVer)), strPlanCode, strOulCode, SqlCnPlan)

            Dim strPlanLevel As String = "1", strOulLevel As String = "1"
            ' GetPlanOulLevel returns one row whose levels default to 1 when a code is empty or
            ' not found, so both level strings come from it.
            If dtPlanOulLevel.Rows.Count > 0 Then
                strPlanLevel = dtPlanOulLevel.Rows(0).Item("plnLevel")
                strOulLevel = dtPlanOulLevel.Rows(0).Item("oulLevel")
            End If

            ' 取得單位名稱
            If strAcvBgtDepCode <> "" Then
                strAcvBgtDepName = GetBgtDepName(strAcvBgtDepCode)
            Else
                ' With no department selected the report shows 全部 as the unit.
                strAcvBgtDepName = "全部"
            End If

            ' 取得資料
            Dim dtBgt As DataTable = GetBgtDT(intDefYear, strEDate, strBgtKind, Val(strPlanCodeVer), strAcvBgtDepCode, strPlanCode, strOulCode, strPayName, strAcmWordNum, strAcmKind, strPlanLevel, strOulLevel, SqlCnPlan)
            ' The blank argument leaves parAdjMoneyAccKindSeparateFlag False, so each adjustment
            ' source is summed across both account kinds.
            dt = GetReport41DT(strEDate, strAcvBgtDepCode, Val(strPlanCodeVer), strPlanCode, strOulCode, strPayName, strAcmWordNum, acmPass, acvPPass, strAcmKind, , SqlCnPlan)

            ' 新增欄位
            dt.Columns.Add("列印日期", Type.GetType("System.String"))
            dt.Columns.Add("資料日期", Type.GetType("System.String"))
            dt.Columns.Add("全年預算數經常門", Type.GetType("System.String"))
            dt.Columns.Add("全年預算數資本門", Type.GetType("System.String"))
            dt.Columns.Add("全年預算數", Type.GetType("System.String"))
            dt.Columns.Add("增減調整數經常門", Type.GetType("System.String"))
            dt.Columns.Add("增減調整數資本門", Type.GetType("System.String"))
            dt.Columns.Add("增減調整數", Type.GetType("System.String"))
            dt.Columns.Add("全年可用數經常門", Type.GetType("System.String"))
            dt.Columns.Add("全年可用數資本門", Type.GetType("System.String"))
            dt.Columns.Add("全年可用數", Type.GetType("System.String"))
            dt.Columns.Add("全年簽證數經常門", Type.GetType("System.String"))
            dt.Columns.Add("全年簽證數資本門", Type.GetType("System.String"))
            dt.Columns.Add("全年簽證數", Type.GetType("System.String"))
            dt.Columns.Add("保留標餘款經常門", Type.GetType("System.String"))
            dt.Columns.Add("保留標餘款資本門", Type.GetType("System.String"))
            dt.Columns.Add("保留標餘款", Type.GetType("System.String"))
            dt.Columns.Add("剩餘可用數經常門", Type.GetType("System.String"))
            dt.Columns.Add("剩餘可用數資本門", Type.GetType("System.String"))
            dt.Columns.Add("剩餘可用數", Type.GetType("System.String"))
            dt.Columns.Add("預算來源", Type.GetType("System.String"))
            dt.Columns.Add("經費單位", Type.GetType("System.String"))

            ' An empty result still gets one blank row, so the caption and print date have a row
            ' to go into and the export has at least one row.
            If dt.Rows.Count = 0 Then
                Dim dr As DataRow = dt.NewRow()
                dt.Rows.Add(dr)
            End If

            ' Caption, print date and totals are written to row 0 only, alongside that row's own
            ' case data; other rows leave these columns empty.
            dt.Rows(0).Item("資料日期") = strDesc
            ' The print date uses the ROC year, for example 2011 - 1911 = 100, followed by the
            ' month and day.
            dt.Rows(0).Item("列印日期") = (Now.Year - 1911) & "/" & Format(Now.Date, "MM/dd")

            Dim 全年預算數 As Double = 0, 增減調整數 As Double = 0, 全年可用數 As Double = 0, 全年簽證數 As Double = 0, 保留標餘款 As Double = 0, 剩餘可用數 As Double = 0
            If dtBgt.Rows.Count > 0 Then
                ' Totals are reset and filled only when the budget summary has rows; otherwise
                ' these columns stay empty.
                Dim rwTotal As DataRow = dt.Rows(0)
                ' 合計項目設定為0
                rwTotal("全年預算數經常門") = 0
                rwTotal("增減調整數經常門") = 0
                rwTotal("全年可用數經常門") = 0
                rwTotal("全年簽證數經常門") = 0
                rwTotal("保留標餘款經常門") = 0
                rwTotal("剩餘可用數經常門") = 0

                rwTotal("全年預算數資本門") = 0
                rwTotal("增減調整數資本門") = 0
                rwTotal("全年可用數資本門") = 0
                rwTotal("全年簽證數資本門") = 0
                rwTotal("保留標餘款資本門") = 0
                rwTotal("剩餘可用數資本門") = 0

                rwTotal("全年預算數") = 0
                rwTotal("增減調整數") = 0
                rwTotal("全年可用數") = 0
                rwTotal("全年簽證數") = 0
                rwTotal("保留標餘款") = 0
                rwTotal("剩餘可用數") = 0

                ' 計算金額
                For i As Integer = 0 To dtBgt.Rows.Count - 1
                    ' 全年預算數
                    全年預算數 = Val(dtBgt.Rows(i).Item("預算金額").split(";")(0) & "")
                    ' 增減數
                    增減調整數 = Val(dtBgt.Rows(i).Item("預算金額").split(";")(1)) + Val(dtBgt.Rows(i).Item("預算金額").split(";")(2))
                    ' 全年可用數
                    全年可用數 = 全年預算數 + 增減調整數
                    ' 全年簽證數
                    全年簽證數 = Val(dtBgt.Rows(i).Item("會簽數") & "")
                    ' 保留標餘款
                    保留標餘款 = Val(dtBgt.Rows(i).Item("標餘款") & "")
                    ' 剩餘可用數
                    剩餘可用數 = 全年可用數 - 全年簽證數 - 保留標餘款

                    ' 預算金額 arrives as text with at least three ';' parts: the annual budget, then
                    ' two adjustments that are added together. For "1000;200;-50" with 會簽數 300 and
                    ' 標餘款 100 the row gives budget 1000, adjustment 150, available 1150 and
                    ' remaining 1150 - 300 - 100 = 750. acvAccKind "1" feeds the 經常門 totals; every
                    ' other value feeds 資本門.
                    If dtBgt.Rows(i).Item("acvAccKind") = "1" Then
                        rwTotal("全年預算數經常門") += 全年預算數
                        rwTotal("增減調整數經常門") += 增減調整數
                        rwTotal("全年可用數經常門") += 全年可用數
                        rwTotal("全年簽證數經常門") += 全年簽證數
                        rwTotal("保留標餘款經常門") += 保留標餘款
                        rwTotal("剩餘可用數經常門") += 剩餘可用數
                    Else
                        rwTotal("全年預算數資本門") += 全年預算數
                        rwTotal("增減調整數資本門") += 增減調整數
                        rwTotal("全年可用數資本門") += 全年可用數
                        rwTotal("全年簽證數資本門") += 全年簽證數
                        rwTotal("保留標餘款資本門") += 保留標餘款
                        rwTotal("剩餘可用數資本門") += 剩餘可用數
                    End If

                    ' The overall totals take every summary row, so each equals the sum of its 經常門
                    ' and 資本門 columns.
                    rwTotal("全年預算數") += 全年預算數
                    rwTotal("增減調整數") += 增減調整數
                    rwTotal("全年可用數") += 全年可用數
                    rwTotal("全年簽證數") += 全年簽證數
                    rwTotal("保留標餘款") += 保留標餘款
                    rwTotal("剩餘可用數") += 剩餘可用數
                Next
                ' Source and unit labels are written only together with the totals; the source is
                ' shown as "全部" whatever the visa and pay selections are.
                dt.Rows(0).Item("預算來源") = "全部"
                dt.Rows(0).Item("經費單位") = strAcvBgtDepName
            End If

        Finally
            ' With the close in Finally and the export after the block, a failed query skips the
            ' export and the exception leaves the handler.
            SqlCnPlan.Close()
        End Try

        ' Exports the whole table, detail rows plus the ROLLUP total row, under the file name
        ' Report41.xls.
        ExcelHelper.ShowExcelObj.ShowExcel(dt, "Report41.xls")

    End Sub

    ''' <summary>
    ''' Returns a select-list fragment: a correlated sum of actVisa amounts for the outer case M,
    ''' counting lines whose acmNoPrv, or acmNo when null, equals the case number; it is named as
    ''' the 經常門 column for kind "1" and the 資本門 column for any other kind.
    ''' </summary>
    Private Function GetAcvAccKindVMoney(ByVal parAcvAccKind As String) As String
        Dim ret As String
        ret = "( Select " _
                & vbCrLf & "       Sum(acvMoney) As acvMoney " _
                & vbCrLf & "   From actVisa VD " _
                & vbCrLf & "   Where VD.acmYear=M.acmYear And IsNull(VD.acmNoPrv, VD.acmNo)=M.acmNo) And VD.acvAccKind='" & parAcvAccKind & "')" _
                & vbCrLf & " As " & IIf(parAcvAccKind = "1", "[預算經常門]", "[預算資本門]") _
                & vbCrLf

        Return ret
    End Function

    ''' <summary>
    ''' Same fragment over actVisa2, named as the contract (決標) column for the given kind.
    ''' </summary>
    Private Function GetAcvAccKindV2Money(ByVal parAcvAccKind As String) As String
        Dim ret As String
        ret = "( Select " _
                & vbCrLf & "       Sum(acvMoney) As acvMoney " _
                & vbCrLf & "   From actVisa2 VD " _
                & vbCrLf & "   Where VD.acmYear=M.acmYear And IsNull(VD.acmNoPrv, VD.acmNo)=M.acmNo) And VD.acvAccKind='" & parAcvAccKind & "')" _
                & vbCrLf & " As " & IIf(parAcvAccKind = "1", "[決標經常門]", "[決標資本門]") _
                & vbCrLf

        Return ret
    End Function

#Region "SQL Text"

    ' 取得預算執行明細表資料
    Private Function GetReport41DT(ByVal parEDate As String _
                                   , Optional ByVal parAcvBgtDepCode As String = Nothing _
                                   , Optional ByVal parOulYear As Integer = 0 _
                                   , Optional ByVal parPlanCode As String = Nothing _
                                   , Optional ByVal parOulCode As String = Nothing _
                                   , Optional ByVal parAcmPayName As String = Nothing _
                                   , Optional ByVal parAcmWordNum As String = Nothing _
                                   , Optional parMPass As String = "" _
                                   , Optional parPPass As String = "" _
                                   , Optional ByVal parAcmBgtKind As String = Nothing _
                                   , Optional ByVal parAdjMoneyAccKindSeparateFlag As Boolean = False _
                                   , Optional ByVal parSqlCn As SqlConnection = Nothing _
                                   ) As DataTable
        ' Each If below mirrors the test GetReport41Sql uses to emit a placeholder, so a parameter
        ' exists whenever the text refers to it; SQL Server rejects a command that refers to a
        ' variable nobody bound.
        Dim sqlstr As String
        Dim ret As DataTable

        Dim pc As New DbClass.ParameterCollection
        Dim prm As New SqlClient.SqlParameter

        With prm
            .ParameterName = "@parAcmYear"
            .SqlDbType = SqlDbType.SmallInt
            ' Bound unconditionally because the generated SQL filters on @parAcmYear in every
            ' case.
            .Value = intDefYear
            .Size = 0
        End With
        pc.Add(prm)

        ' The end date text is bound as DateTime and must be convertible; an empty string binds
        ' nothing, and the SQL then leaves out every date test.
        If parEDate <> "" Then
            prm = New SqlClient.SqlParameter
            With prm
                .ParameterName = "@parEDate"
                .SqlDbType = SqlDbType.DateTime
                .Value = parEDate
                .Size = 0
            End With
            pc.Add(prm)
        End If

        ' An outlay year of 0 means any year: neither this parameter nor its SQL test is produced.
        If Val(parOulYear) > 0 Then
            prm = New SqlClient.SqlParameter
            With prm
                .ParameterName = "@parAcvOutlayYear"
                .SqlDbType = SqlDbType.SmallInt
                .Value = parOulYear
                .Size = 0
            End With
            pc.Add(prm)
        End If
        If parPlanCode <> "" Then
            prm = New SqlClient.SqlParameter
            With prm
                .ParameterName = "@parAcvPlanCode"
                .SqlDbType = SqlDbType.VarChar
                ' Plan, outlay and pay-name filters get a trailing % for prefix LIKE matching, so
                ' plan 01 matches 01, 0101 and 0102. The word number is matched exactly.
                .Value = parPlanCode & "%"
                .Size = 0
            End With
            pc.Add(prm)
        End If
        If parOulCode <> "" Then
            prm = New SqlClient.SqlParameter
            With prm
                .ParameterName = "@parAcvOutlayCode"
                .SqlDbType = SqlDbType.VarChar
                .Value = parOulCode & "%"
                .Size = 0
            End With
            pc.Add(prm)
        End If

        If parAcmPayName <> "" Then
            prm = New SqlClient.SqlParameter
            With prm
                .ParameterName = "@parAcmPayName"
                .SqlDbType = SqlDbType.VarChar
                .Value = parAcmPayName & "%"
                .Size = 0
            End With
            pc.Add(prm)
        End If
        If parAcmWordNum <> "" Then
            prm = New SqlClient.SqlParameter
            With prm
                .ParameterName = "@parAcmWordNum"
                .SqlDbType = SqlDbType.VarChar
                .Value = parAcmWordNum
                .Size = 0
            End With
            pc.Add(prm)
        End If
        ' Budget kind "0" or "1" from BtnPrint_Click; cases with a null kind count as "0" in the
        ' SQL.
        If parAcmBgtKind <> "" Then
            prm = New SqlClient.SqlParameter
            With prm
                .ParameterName = "@parAcmBgtKind"
                .SqlDbType = SqlDbType.VarChar
                .Value = parAcmBgtKind
                .Size = 0
            End With
            pc.Add(prm)
        End If
        ' The department test uses the visa line's acvBgtDepCode, unlike GetLastPlanCodeSQL, which
        ' uses the case's unit fields.
        If parAcvBgtDepCode <> "" Then
            prm = New SqlClient.SqlParameter
            With prm
                .ParameterName = "@parAcvBgtDepCode"
                .SqlDbType = SqlDbType.VarChar
                .Value = parAcvBgtDepCode
                .Size = 0
            End With
            pc.Add(prm)
        End If

        sqlstr = GetReport41Sql(parEDate, parAcvBgtDepCode, Val(parOulYear), parPlanCode, parOulCode, parAcmPayName, parAcmWordNum, parMPass, parPPass, parAcmBgtKind, parAdjMoneyAccKindSeparateFlag)
        ' Runs on the caller's connection, so it shares the session BtnPrint_Click opened.
        ret = MsDbFun.GetDbTable(sqlstr, pc, parSqlCn)

        Return ret
    End Function

    ' 取得預算執行明細表資料 SQL Text
    Private Function GetReport41Sql(ByVal parEDate As String _
                                    , Optional ByVal parAcvBgtDepCode As String = Nothing _
                                    , Optional ByVal parOulYear As Integer = 0 _
                                    , Optional ByVal parPlanCode As String = Nothing _
                                    , Optional ByVal parOulCode As String = Nothing _
                                    , Optional ByVal parAcmPayName As String = Nothing _
                                    , Optional ByVal parAcmWordNum As String = Nothing _
                                    , Optional parMPass As String = "" _
                                    , Optional parPPass As String = "" _
                                    , Optional ByVal parAcmBgtKind As String = Nothing _
                                    , Optional ByVal parAdjMoneyAccKindSeparateFlag As Boolean = False _
                                    ) As String
        ' Produces three nested levels: the innermost select takes every actVisa line of the year
        ' plus one correlated subquery column per amount; the middle level joins actMain, applies
        ' the filters and derives named amounts through GetSelectTxt; the outer level groups per
        ' case through GetGroupBySelectTxt.
        Dim sb As New StringBuilder
        sb.Append("  Select " & vbCrLf)
        sb.Append(GetGroupBySelectTxt(parEDate, parPPass, parAdjMoneyAccKindSeparateFlag) & vbCrLf)
        sb.Append("  From ( " & vbCrLf)
        sb.Append("  Select " & vbCrLf)
        sb.Append(GetSelectTxt(parAdjMoneyAccKindSeparateFlag) & vbCrLf)
        sb.Append("  From (" & vbCrLf)
        sb.Append("          Select " & vbCrLf)
        sb.Append("              * " & vbCrLf)
        ' GetSelectTxt must get the same flag: split mode adds per-kind columns ending in 1 and 2,
        ' the default adds one column per source without a kind suffix, such as
        ' acvAdjustMoney_V1_accKind, and the middle select refers to whichever set exists.
        If parAdjMoneyAccKindSeparateFlag Then
            sb.Append(GetAcvAdjustMoney_V1SqlTxt("1", parEDate) & vbCrLf)
            sb.Append(GetAcvAdjustMoney_V1SqlTxt("2", parEDate) & vbCrLf)
            sb.Append(GetAcvAdjustMoney_V2SqlTxt("1", parEDate) & vbCrLf)
            sb.Append(GetAcvAdjustMoney_V2SqlTxt("2", parEDate) & vbCrLf)
            sb.Append(GetAcvAdjustMoney_PVSqlTxt("1", parEDate, parPPass) & vbCrLf)
            sb.Append(GetAcvAdjustMoney_PVSqlTxt("2", parEDate, parPPass) & vbCrLf)
            sb.Append(GetAcvAdjustMoney_PV1SqlTxt("1", parEDate, parPPass) & vbCrLf)
            sb.Append(GetAcvAdjustMoney_PV1SqlTxt("2", parEDate, parPPass) & vbCrLf)
        Else
            sb.Append(GetAcvAdjustMoney_V1SqlTxt("", parEDate) & vbCrLf)
            sb.Append(GetAcvAdjustMoney_V2SqlTxt("", parEDate) & vbCrLf)
            sb.Append(GetAcvAdjustMoney_PVSqlTxt("", parEDate, parPPass) & vbCrLf)
            sb.Append(GetAcvAdjustMoney_PV1SqlTxt("", parEDate, parPPass) & vbCrLf)
        End If
        ' Contract amounts are always split by kind because both GetSelectTxt branches read
        ' acvMoney_V2_accKind1 and 2; pay amounts come as RealAcvMoney_PV for pre-pay flag "0" and
        ' TempAcvMoney_PV for "1".
        sb.Append(GetAcvMoney_V2SqlTxt("1", parEDate) & vbCrLf)
        sb.Append(GetAcvMoney_V2SqlTxt("2", parEDate) & vbCrLf)
        sb.Append(GetAcvMoney_PVSqlTxt(parEDate, parPPass, "0") & vbCrLf)
        sb.Append(GetAcvMoney_PVSqlTxt(parEDate, parPPass, "1") & vbCrLf)
        sb.Append(GetAcvMoney_PV1SqlTxt(parEDate, parPPass) & vbCrLf)
        ' The innermost level takes every actVisa column plus the appended subquery columns; every
        ' correlated subquery refers to this alias V.
        sb.Append("          From actVisa V " & vbCrLf)
        sb.Append("          Where acmYear=@parAcmYear " & vbCrLf)
        sb.Append("  ) V " & vbCrLf)
        sb.Append("   Join actMain M " & vbCrLf)
        ' Lines join their own case on acmNo, while the middle select reports acmNoPrv when
        ' present, so lines of a follow-up case are grouped under the earlier case number.
        sb.Append("ON M.acmYear=V.acmYear AND M.acmNo=V.acmNo" & vbCrLf)
        sb.Append(" And V.acmYear=@parAcmYear  " & vbCrLf)
        ' The case pass filter is embedded as a quoted literal with quotes doubled; cases with a
        ' null flag count as "0".
        If parMPass <> "" Then
            sb.Append(" And IsNull(M.acmPassFlag,'0') ='" & Replace(parMPass, "'", "''") & "'")
        End If

        If parEDate <> "" Then
            ' Pass filter "1" dates cases by pass date. Otherwise acmDate is used, and when it is
            ' null a 'yyyy/mm/dd' string is built from the ROC year plus 1911 with month and day
            ' padded to two digits, a missing day becoming '01'.
            If parMPass = "1" Then
                sb.Append(" And M.acmPassDate <=@parEDate ")
            Else
                sb.Append("                  And (M.acmDate<=@parEDate OR (M.acmDate IS NULL AND  (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<=@parEDate)) " & vbCrLf)
            End If
        End If

        If parPlanCode <> "" Then
            sb.Append(" And V.acvPlanCode Like @parAcvPlanCode" & vbCrLf)
        End If
        If parOulCode <> "" Then
            sb.Append(" And V.acvOutlayCode Like @parAcvOutlayCode" & vbCrLf)
        End If
        ' A given outlay year must match exactly, unlike the prefix tests on plan and outlay
        ' codes.
        If Val(parOulYear) > 0 Then
            sb.Append(" And V.acvOutlayYear = @parAcvOutlayYear" & vbCrLf)
        End If
        If parAcmBgtKind <> "" Then
            sb.Append(" And IsNull(M.acmBgtKind ,'0') = @parAcmBgtKind" & vbCrLf)
        End If
        ' 承辦於請示基本資料填入 .... 取第一項( ActMain2 acmPayCode 相關欄位 )
        If parAcmPayName <> "" Then
            ' The pay name is tested against acmPayName of one actMain2 row of the case, picked by
            ' TOP 1 with no ORDER BY.
            sb.Append(" And (SELECT TOP 1 acmPayName FROM actMain2 M2 WHERE M2.acmYear=V.acmYear AND M2.acmNo=V.acmNo) Like @parAcmPayName " & vbCrLf)
        End If
        If parAcmWordNum <> Nothing Then
            ' Matches the case's top word number, else its source word number, else its own, the
            ' same expression the middle select returns as acmWordNum.
            sb.Append(" And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum)=@parAcmWordNum " & vbCrLf)
        End If
        If parAcvBgtDepCode <> "" Then
            sb.Append(" And acvBgtDepCode =@parAcvBgtDepCode" & vbCrLf)
        End If
        sb.Append("  ) DS " & vbCrLf)
        ' ROLLUP also produces subtotals per year and per year plus case. HAVING keeps only the
        ' grand total, where all three columns are grouped, and the full detail rows.
        ' GetGroupBySelectTxt keys its CASE expressions on the same GROUPING tests.
        sb.Append("  Group By acmYear, acmNo, acmWordNum " & vbCrLf)
        sb.Append("  WITH ROLLUP " & vbCrLf)
        sb.Append("  HAVING " & vbCrLf)
        sb.Append("   (Grouping(acmYear) =1 And Grouping(acmNo)=1 and Grouping(acmWordNum)=1)" & vbCrLf)
        sb.Append("   OR " & vbCrLf)
        sb.Append("   (Grouping(acmYear) =0 And Grouping(acmNo)=0 and Grouping(acmWordNum)=0)" & vbCrLf)

        Return sb.ToString
    End Function

#Region "  Sql From "
    Private Function GetAcvAdjustMoney_V1SqlTxt(ByVal parAcvAccKind As String, ByVal parDate As String) As String
        'acvNoPrv <> acvNo
        Dim sb As New System.Text.StringBuilder
        sb.Append("              ,(Select Sum(IsNull(V1.acvAdjustMoney,0)) As acvMoney " & vbCrLf)
        sb.Append("                      From ActVisa1 V1 " & vbCrLf)
        sb.Append("                  Join actMain1 M1 On M1.acmYear=V1.acmYear And M1.acmNo=IsNull(V1.acmNoPrv,V1.acmNo) " & vbCrLf)
        If parDate <> Nothing Then
            sb.Append("                  And (M1.acmDate<=@parEDate OR (M1.acmDate IS NULL AND  (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@parEDate)) " & vbCrLf)
        End If
        ' Correlation uses the line's own acmNo and acvNo, not acmNoPrv.
        sb.Append("              Where V1.acmYear = V.acmYear And V1.acmNo = V.acmNo And V1.acvNo = V.acvNo  " & vbCrLf)
        If parAcvAccKind <> Nothing Then
            ' A null kind on the adjustment line inherits the outer line's kind; the kind is
            ' embedded as a literal, and the shown callers pass "1", "2" or "".
            sb.Append("                  And IsNull(V1.acvAccKind, V.acvAccKind)='" & parAcvAccKind & "' " & vbCrLf)
        End If
        sb.Append("      ) As acvAdjustMoney_V1_accKind" & parAcvAccKind & vbCrLf)

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Sums contract amounts from ActVisa2 for the outer line; the actMain2 header must also agree
    ''' on acmNo1 and acmNo2. The kind comes from the contract line, else the matching ActVisa1
    ''' line, else the outer visa line, and the alias ends with the kind, for example
    ''' acvMoney_V2_accKind1.
    ''' </summary>
    Private Function GetAcvMoney_V2SqlTxt(ByVal parAcvAccKind As String, ByVal parDate As String) As String
        'acvNoPrv <> acvNo
        Dim sb As New System.Text.StringBuilder
        sb.Append("      ,(Select Sum(IsNull(V2.acvMoney,0)) As acvMoney " & vbCrLf)
        sb.Append("              From ActVisa2 V2 " & vbCrLf)
        sb.Append("              Join actMain2 M2 On M2.acmYear=V2.acmYear And M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) " & vbCrLf)
        sb.Append("                  And M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2 " & vbCrLf)
        If parDate <> Nothing Then
            sb.Append("                  And (M2.acmDate<=@parEDate OR (M2.acmDate IS NULL AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@parEDate)) " & vbCrLf)
        End If
        ' The left join to actVisa1 only supplies a fallback kind; a contract line without a
        ' matching ActVisa1 row is still counted.
        sb.Append("              Left Join actVisa1 V1 On V1.acmYear=V2.acmYear And V1.acmNo=V2.acmNo And V1.acvNo=V2.acvNo" & vbTab & vbTab & "  " & vbCrLf)
        sb.Append("                          And V2.acmNo1 = V1.acmNo1 And V2.acvNo1 = V1.acvNo1  " & vbCrLf)
        sb.Append("              Where V2.acmYear = V.acmYear And V2.acmNo = V.acmNo And V2.acvNo = V.acvNo  " & vbCrLf)
        If parAcvAccKind <> Nothing Then
            sb.Append("                  And IsNull(IsNull(V2.acvAccKind, V1.acvAccKind), V.acvAccKind)='" & parAcvAccKind & "' " & vbCrLf)
        End If
        sb.Append("      ) As acvMoney_V2_accKind" & parAcvAccKind & vbCrLf)

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Same joins and kind fallback as GetAcvMoney_V2SqlTxt but summing acvAdjustMoney, named
    ''' acvAdjustMoney_V2_accKind plus the kind.
    ''' </summary>
    Private Function GetAcvAdjustMoney_V2SqlTxt(ByVal parAcvAccKind As String, ByVal parDate As String) As String
        'acvNoPrv <> acvNo
        Dim sb As New System.Text.StringBuilder
        sb.Append("      ,(Select Sum(IsNull(V2.acvAdjustMoney,0)) As acvMoney " & vbCrLf)
        sb.Append("              From ActVisa2 V2 " & vbCrLf)
        sb.Append("              Join actMain2 M2 On M2.acmYear=V2.acmYear And M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) " & vbCrLf)
        sb.Append("                  And M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2 " & vbCrLf)
        If parDate <> Nothing Then
            sb.Append("                  And (M2.acmDate<=@parEDate OR (M2.acmDate IS NULL AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@parEDate)) " & vbCrLf)
        End If
        sb.Append("              Left Join actVisa1 V1 On V1.acmYear=V2.acmYear And V1.acmNo=V2.acmNo And V1.acvNo=V2.acvNo" & vbTab & vbTab & "  " & vbCrLf)
        sb.Append("                          And V2.acmNo1 = V1.acmNo1 And V2.acvNo1 = V1.acvNo1  " & vbCrLf)
        sb.Append("              Where V2.acmYear = V.acmYear And V2.acmNo = V.acmNo And V2.acvNo = V.acvNo  " & vbCrLf)
        If parAcvAccKind <> Nothing Then
            sb.Append("                  And IsNull(IsNull(V2.acvAccKind, V1.acvAccKind), V.acvAccKind)='" & parAcvAccKind & "' " & vbCrLf)
        End If
        sb.Append("      ) As acvAdjustMoney_V2_accKind" & parAcvAccKind & vbCrLf)

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Sums pay amounts from ActPayVisa for the outer line across both account kinds. Pass flag "1"
    ''' keeps only passed pays dated by pass date; any other flag keeps all pays, dated by acmDate
    ''' with a fallback built from the pay month and day. The pre-pay flag both filters lines, null
    ''' counting as "0", and names the column.
    ''' </summary>
    Private Function GetAcvMoney_PVSqlTxt(ByVal parDate As String, ByVal parPassFlag As String, ByVal parAcvPrePayFlag As String) As String
        'acvNoPrv <> acvNo
        Dim sb As New System.Text.StringBuilder
        sb.Append("      ,(Select Sum(IsNull(acvMoney,0) ) as acvMoney_Out " & vbCrLf)
        sb.Append("              From ActPayVisa PV " & vbCrLf)
        sb.Append("              Join actPay P On P.acmYear=PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo)" & vbCrLf)
        sb.Append("                  And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo" & vbCrLf)
        If parPassFlag = "1" Then
            sb.Append("                  And IsNull(P.acpPassFlag,'0')='1' " & vbCrLf)
            If parDate <> Nothing Then
                sb.Append("                  And P.acpPassDate<=@parEDate" & vbCrLf)
            End If
        Else
            If parDate <> Nothing Then
                sb.Append("                  And (P.acmDate<=@parEDate OR (P.acmDate IS NULL AND  (LTRIM(P.acmYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(P.acpPayDay,1)),2))<=@parEDate)) " & vbCrLf)
            End If
        End If
        sb.Append("              Where (PV.acmYear = V.acmYear And PV.acmNo = V.acmNo And PV.acvNo = V.acvNo) " & vbCrLf)
        sb.Append("                  And IsNull(PV.acvPrePayFlag,'0')='" & parAcvPrePayFlag & "'" & vbCrLf)
        If parAcvPrePayFlag = "1" Then
            sb.Append("          ) As TempAcvMoney_PV " & vbCrLf)
        Else
            sb.Append("          ) As RealAcvMoney_PV " & vbCrLf)
        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Pay adjustments with the same pass and date rules; a null kind is read as '', so such lines
    ''' count only when no kind is requested.
    ''' </summary>
    Private Function GetAcvAdjustMoney_PVSqlTxt(ByVal parAcvAccKind As String, ByVal parDate As String, ByVal parPassFlag As String) As String
        'acvNoPrv <> acvNo
        Dim sb As New System.Text.StringBuilder
        sb.Append("      ,(Select Sum(IsNull(acvAdjustMoney,0) ) as acvMoney_Out " & vbCrLf)
        sb.Append("              From ActPayVisa PV " & vbCrLf)
        sb.Append("              Join actPay P On P.acmYear=PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo)" & vbCrLf)
        sb.Append("                  And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo" & vbCrLf)
        If parPassFlag = "1" Then
            sb.Append("                  And IsNull(P.acpPassFlag,'0')='1' " & vbCrLf)
            If parDate <> Nothing Then
                sb.Append("                  And P.acpPassDate<=@parEDate" & vbCrLf)
            End If
        Else
            If parDate <> Nothing Then
                sb.Append("                  And (P.acmDate<=@parEDate OR (P.acmDate IS NULL AND  (LTRIM(P.acmYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(P.acpPayDay,1)),2))<=@parEDate)) " & vbCrLf)
            End If
        End If
        sb.Append("              Where (PV.acmYear = V.acmYear And PV.acmNo = V.acmNo And PV.acvNo = V.acvNo)" & vbCrLf)
        If parAcvAccKind <> Nothing Then
            sb.Append("     And IsNull(acvAccKind,'')='" & parAcvAccKind & "'" & vbCrLf)
        End If
        sb.Append("          ) As acvAdjustMoney_PV_accKind" & parAcvAccKind & vbCrLf)

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Sums actPayVisa1 amounts for the outer line under the same pass and date rules, joined to
    ''' actPay1 on the extra acpPayNo1 key; not split by kind, named acvMoney_PV1.
    ''' </summary>
    Public Function GetAcvMoney_PV1SqlTxt(ByVal parDate As String, ByVal parPassFlag As String)
        'acvNoPrv <> acvNo
        Dim sb As New System.Text.StringBuilder
        sb.Append("      ,(Select Sum(IsNull(PV1.acvMoney,0) ) as acvMoney_Out " & vbCrLf)
        sb.Append("              From actPayVisa1 PV1 " & vbCrLf)
        sb.Append("              Join actPay1 P1 On P1.acmYear=PV1.acmYear And P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) " & vbCrLf)
        sb.Append("                  And P1.acpPayYear=PV1.acpPayYear And P1.acpPayNo=PV1.acpPayNo And P1.acpPayNo1=PV1.acpPayNo1 " & vbCrLf)
        If parPassFlag = "1" Then
            sb.Append("                  And IsNull(P1.acpPassFlag,'0')='1' " & vbCrLf)
            If parDate <> Nothing Then
                sb.Append("                  And P1.acpPassDate<=@parEDate" & vbCrLf)
            End If
        Else
            If parDate <> Nothing Then
                sb.Append("                  And (P1.acmDate<=@parEDate OR (P1.acmDate IS NULL AND  (LTRIM(P1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(P1.acpPayDay,1)),2))<=@parEDate)) " & vbCrLf)
            End If
        End If
        sb.Append("              Where PV1.acmYear = V.acmYear And PV1.acmNo = V.acmNo And PV1.acvNo = V.acvNo" & vbCrLf)
        sb.Append("      ) As acvMoney_PV1" & vbCrLf)

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Adjustment sums from actPayVisa1; the left join to actPayVisa on the full key lets a line
    ''' with no kind take the kind of its matching pay line, and '' when neither has one.
    ''' </summary>
    Public Function GetAcvAdjustMoney_PV1SqlTxt(ByVal parAcvAccKind As String, ByVal parDate As String, ByVal parPassFlag As String)
        'acvNoPrv <> acvNo
        Dim sb As New System.Text.StringBuilder
        sb.Append("      ,(Select Sum(IsNull(PV1.acvAdjustMoney,0) ) as acvMoney_Out " & vbCrLf)
        sb.Append("              From actPayVisa1 PV1 " & vbCrLf)
        sb.Append("              Join actPay1 P1 On P1.acmYear=PV1.acmYear And P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo) " & vbCrLf)
        sb.Append("                  And P1.acpPayYear=PV1.acpPayYear And P1.acpPayNo=PV1.acpPayNo And P1.acpPayNo1=PV1.acpPayNo1 " & vbCrLf)
        If parPassFlag = "1" Then
            sb.Append("                  And IsNull(P1.acpPassFlag,'0')='1' " & vbCrLf)
            If parDate <> Nothing Then
                sb.Append("                  And P1.acpPassDate<=@parEDate" & vbCrLf)
            End If
        Else
            If parDate <> Nothing Then
                sb.Append("                  And (P1.acmDate<=@parEDate OR (P1.acmDate IS NULL AND  (LTRIM(P1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(P1.acpPayDay,1)),2))<=@parEDate)) " & vbCrLf)
            End If
        End If
        sb.Append("          Left Join actPayVisa PV On PV.acmYear=PV1.acmYear And PV.acmNo=PV1.acmNo And PV.acvNo=PV1.acvNo " & vbCrLf)
        sb.Append("                      And PV.acmNo1=PV1.acmNo1 And PV.acvNo1=PV1.acvNo1 " & vbCrLf)
        sb.Append("                      And PV.acmNo2=PV1.acmNo2 And PV.acvNo2=PV1.acvNo2 " & vbCrLf)
        sb.Append("                      And PV.acpPayYear=PV1.acpPayYear And PV.acpPayNo=PV1.acpPayNo And PV.acvSubNo=PV1.acvSubNo " & vbCrLf)
        sb.Append("              Where PV1.acmYear = V.acmYear And PV1.acmNo = V.acmNo And PV1.acvNo = V.acvNo" & vbCrLf)
        If parAcvAccKind <> Nothing Then
            sb.Append("     And IsNull(IsNull(PV1.acvAccKind, PV.acvAccKind), '')='" & parAcvAccKind & "'" & vbCrLf)
        End If
        sb.Append("      ) As acvAdjustMoney_PV1_accKind" & parAcvAccKind & vbCrLf)

        Return sb.ToString
    End Function
#End Region

#Region "Function 預算科目及執行科目 "
    ' 計畫、用途名稱，決標科目及名稱，核銷科目及名稱
    Private Function GetPlanOulName_VSqlTxt(ByVal parAcvAccKind As String) As String
        '借用此 Function 取得 actVisa 科目
        Dim sb As New System.Text.StringBuilder
        ' Lists plan and outlay codes with their names for every actVisa line of one case, naming
        ' both codes at the line's outlay year; the case keys come in as @parAcmYear and
        ' @parAcmNo.
        sb.Append("Select " & vbCrLf)
        sb.Append(" V.acvPlanCode, V.acvOutlayCode, P.plnPlanName, O.oulOutlayName" & vbCrLf)
        sb.Append("From actVisa V " & vbCrLf)
        sb.Append("  Left Join codPlanCode P On P.codCodeVer=V.acvOutlayYear And P.plnPlanCode=V.acvPlanCode  " & vbCrLf)
        sb.Append("  Left Join codOutlayCode O On O.codCodeVer=V.acvOutlayYear And O.oulOutlayCode=V.acvOutlayCode  " & vbCrLf)
        sb.Append("  Where V.acmYear=@parAcmYear And IsNull(V.acmNoPrv, V.acmNo)=@parAcmNo " & vbCrLf)
        If parAcvAccKind <> Nothing Then
            sb.Append("  And IsNull(V.acvAccKind, '')='" & parAcvAccKind & "'" & vbCrLf)
        End If

        Return sb.ToString
    End Function

    ' 計畫、用途名稱，決標科目及名稱，核銷科目及名稱
    Private Function GetPlanOulName_V(ByVal parAcmYear As Integer,
                                      ByVal parAcmNo As Integer,
                                      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing) As String
        ' Builds a multi-line subject text for one case. Rows are sorted by plan and outlay code;
        ' a new plan writes its name plus its first outlay name indented by a full-width space, a
        ' repeated plan adds only a changed outlay, and exact repeats are skipped. Rows
        ' (P1,O1),(P1,O1),(P1,O2),(P2,O3) give P1, O1, O2, P2, O3 on separate lines.
        Dim sqlstr As String
        Dim ret As DataTable

        Dim pc As New DbClass.ParameterCollection
        Dim prm As New SqlClient.SqlParameter
        With prm
            .ParameterName = "@parAcmYear"
            .SqlDbType = SqlDbType.SmallInt
            .Value = parAcmYear
            .Size = 0
        End With
        pc.Add(prm)
        prm = New SqlClient.SqlParameter
        With prm
            .ParameterName = "@parAcmNo"
            ' SmallInt limits the case number to 32767; larger numbers cannot be bound.
            .SqlDbType = SqlDbType.SmallInt
            .Value = parAcmNo
            .Size = 0
        End With
        pc.Add(prm)

        ' Only kind "2" lines are listed, so a case without any returns an empty string.
        sqlstr = GetPlanOulName_VSqlTxt("2")
        ret = MsDbFun.GetDbTable(sqlstr, pc, parSqlCn)

        Dim strPlanOulName As String
        ' Sorting the DefaultView and reading through it is what makes the previous-row
        ' comparisons work; the underlying rows keep their order.
        ret.DefaultView.Sort = "acvPlanCode, acvOutlayCode"
        strPlanOulName = ""
        For I As Integer = 0 To ret.DefaultView.Count - 1
            If I > 0 Then
                If ret.DefaultView(I).Item("acvPlanCode") & "" <> ret.DefaultView(I - 1).Item("acvPlanCode") & "" Then
                    If strPlanOulName <> "" Then
                        strPlanOulName = strPlanOulName & vbLf
                    End If
                    strPlanOulName &= ret.DefaultView(I).Item("plnPlanName") & vbLf & "　" & ret.DefaultView(I).Item("oulOutlayName")
                Else
                    If ret.DefaultView(I).Item("acvOutlayCode") & "" <> ret.DefaultView(I - 1).Item("acvOutlayCode") & "" Then
                        If strPlanOulName <> "" Then
                            strPlanOulName = strPlanOulName & vbLf
                        End If
                        strPlanOulName &= "　" & ret.DefaultView(I).Item("oulOutlayName")
                    End If
                End If
            Else
                If strPlanOulName <> "" Then
                    strPlanOulName = strPlanOulName & vbLf
                End If
                strPlanOulName &= ret.DefaultView(I).Item("plnPlanName") & vbLf & "　" & ret.DefaultView(I).Item("oulOutlayName")
            End If

        Next I
        ret.AcceptChanges()

        Return strPlanOulName
    End Function

    '借用此 Function 取得 actVisa2 科目
    Private Function GetPlanOulName_V2SqlTxt(ByVal parDate As String, ByVal parAcvAccKind As String) As String
        'actVisa2.acvNoPrv <> acvNo
        Dim sb As New System.Text.StringBuilder
        ' Lists contract lines of one case with plan and outlay codes taken from the actVisa line
        ' V they link to by visa key, with names resolved at that line's outlay year; the actMain2
        ' header date filter applies when a date is given.
        sb.Append("       Select" & vbCrLf)
        sb.Append("                IsNull(IsNull(V.acvOutlayYear , V.acvOutlayYear), V.acvOutlayYear ) As acvOutlayYear " & vbCrLf)
        sb.Append("                , IsNull(IsNull(V.acvPlanCode , V.acvPlanCode), V.acvPlanCode ) As acvPlanCode " & vbCrLf)
        sb.Append("                , IsNull(IsNull(V.acvOutlayCode , V.acvOutlayCode), V.acvOutlayCode ) As acvOutlayCode " & vbCrLf)
        sb.Append("                , plnPlanName, oulOutlayName " & vbCrLf)
        sb.Append("              From ActVisa2 V2 " & vbCrLf)
        sb.Append("              Join actMain2 M2 On M2.acmYear=V2.acmYear And M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) " & vbCrLf)
        sb.Append("                  And M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2 " & vbCrLf)
        If parDate <> Nothing Then
            sb.Append("                  And (M2.acmDate<=@parEDate OR (M2.acmDate IS NULL AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@parEDate)) " & vbCrLf)
        End If
        sb.Append("              Left Join actVisa1 V1 On V1.acmYear=V2.acmYear And V1.acmNo=V2.acmNo And V1.acvNo=V2.acvNo" & vbTab & vbTab & "  " & vbCrLf)
        sb.Append("              Left Join actVisa V On V.acmYear=V2.acmYear And V.acmNo=V2.acmNo And V.acvNo=V2.acvNo" & vbTab & vbTab & "  " & vbCrLf)
        sb.Append("              Left Join codPlanCode P On P.codCodeVer=IsNull(IsNull(V.acvOutlayYear , V.acvOutlayYear), V.acvOutlayYear ) And P.plnPlanCode=IsNull(IsNull(V.acvPlanCode , V.acvPlanCode), V.acvPlanCode )   " & vbCrLf)
        sb.Append("              Left Join codOutlayCode O On O.codCodeVer=IsNull(IsNull(V.acvOutlayYear , V.acvOutlayYear), V.acvOutlayYear ) And O.oulOutlayCode=IsNull(IsNull(V.acvOutlayCode , V.acvOutlayCode), V.acvOutlayCode )  " & vbCrLf)
        sb.Append("              Where V2.acmYear = @parAcmYear And IsNull(V2.acmNoPrv, V2.acmNoPrv) = @parAcmNo  " & vbCrLf)
        If parAcvAccKind <> Nothing Then
            sb.Append("  And IsNull(IsNull(V2.acvAccKind, V1.acvAccKind), V.acvAccKind)='" & parAcvAccKind & "'" & vbCrLf)
        End If

        Return sb.ToString
    End Function

    ' 計畫、用途名稱，決標科目及名稱，核銷科目及名稱
    Private Function GetPlanOulName_V2(ByVal parDate As String,
                                       ByVal parAcmYear As Integer,
                                       ByVal parAcmNo As Integer,
                                       Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing) As String

        ' Same text assembly as GetPlanOulName_V over contract lines. @parEDate is always bound,
        ' while the SQL text refers to it only when parDate is non-empty.
        Dim sqlstr As String
        Dim ret As DataTable

        Dim pc As New DbClass.ParameterCollection
        Dim prm As New SqlClient.SqlParameter
        With prm
            .ParameterName = "@parAcmYear"
            .SqlDbType = SqlDbType.SmallInt
            .Value = parAcmYear
            .Size = 0
        End With
        pc.Add(prm)
        prm = New SqlClient.SqlParameter
        With prm
            .ParameterName = "@parAcmNo"
            .SqlDbType = SqlDbType.SmallInt
            .Value = parAcmNo
            .Size = 0
        End With
        pc.Add(prm)

        prm = New SqlClient.SqlParameter
        With prm
            .ParameterName = "@parEDate"
            .SqlDbType = SqlDbType.DateTime
            .Value = parDate
            .Size = 0
        End With
        pc.Add(prm)

        sqlstr = GetPlanOulName_V2SqlTxt(parDate, "2")
        ret = MsDbFun.GetDbTable(sqlstr, pc, parSqlCn)

        Dim strPlanOulName As String
        ret.DefaultView.Sort = "acvPlanCode, acvOutlayCode"
        strPlanOulName = ""
        For I As Integer = 0 To ret.DefaultView.Count - 1
            If I > 0 Then
                If ret.DefaultView(I).Item("acvPlanCode") & "" <> ret.DefaultView(I - 1).Item("acvPlanCode") & "" Then
                    If strPlanOulName <> "" Then
                        strPlanOulName = strPlanOulName & vbLf
                    End If
                    strPlanOulName &= ret.DefaultView(I).Item("plnPlanName") & vbLf & "　" & ret.DefaultView(I).Item("oulOutlayName")
                Else
                    If ret.DefaultView(I).Item("acvOutlayCode") & "" <> ret.DefaultView(I - 1).Item("acvOutlayCode") & "" Then
                        If strPlanOulName <> "" Then
                            strPlanOulName = strPlanOulName & vbLf
                        End If
                        strPlanOulName &= "　" & ret.DefaultView(I).Item("oulOutlayName")
                    End If
                End If
            Else
                If strPlanOulName <> "" Then
                    strPlanOulName = strPlanOulName & vbLf
                End If
                strPlanOulName &= ret.DefaultView(I).Item("plnPlanName") & vbLf & "　" & ret.DefaultView(I).Item("oulOutlayName")
            End If
        Next I
        ret.AcceptChanges()

        Return strPlanOulName
    End Function

    '借用此 Function 取得 actPay 科目
    Private Function GetPlanOulName_PVSqlTxt(ByVal parDate As String, ByVal parPassFlag As String, ByVal parAcvAccKind As String) As String
        'acvNoPrv <> acvNo
        Dim sb As New System.Text.StringBuilder
        ' Lists pay lines of one case with codes and names resolved at the pay line's outlay year;
        ' pass and date rules match GetAcvMoney_PVSqlTxt, and the kind is embedded as a literal
        ' with a null kind read as ''.
        sb.Append("       Select " & vbCrLf)
        sb.Append("          acvPlanCode, acvOutlayCode, plnPlanName, oulOutlayName " & vbCrLf)
        sb.Append("              From ActPayVisa PV " & vbCrLf)
        sb.Append("              Join actPay P On P.acmYear=PV.acmYear And P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo)" & vbCrLf)
        sb.Append("                  And P.acpPayYear=PV.acpPayYear And P.acpPayNo=PV.acpPayNo" & vbCrLf)
        If parPassFlag = "1" Then
            sb.Append("                  And IsNull(P.acpPassFlag,'0')='1' " & vbCrLf)
            If parDate <> Nothing Then
                sb.Append("                  And P.acpPassDate<=@parEDate" & vbCrLf)
            End If
        Else
            If parDate <> Nothing Then
                sb.Append("                  And (P.acmDate<=@parEDate OR (P.acmDate IS NULL AND  (LTRIM(P.acmYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(P.acpPayDay,1)),2))<=@parEDate)) " & vbCrLf)
            End If
        End If
        sb.Append("  Left Join codPlanCode PN On PN.codCodeVer=PV.acvOutlayYear And PN.plnPlanCode=PV.acvPlanCode  " & vbCrLf)
        sb.Append("  Left Join codOutlayCode O On O.codCodeVer=PV.acvOutlayYear And O.oulOutlayCode=PV.acvOutlayCode  " & vbCrLf)
        sb.Append("              Where (PV.acmYear = @parAcmYear And IsNull(PV.acmNoPrv, PV.acmNo) =@parAcmNo  ) " & vbCrLf)
        sb.Append("                  And IsNull(PV.acvAccKind,'')='" & parAcvAccKind & "'" & vbCrLf)

        Return sb.ToString
    End Function

    ' 計畫、用途名稱，決標科目及名稱，核銷科目及名稱
    Private Function GetPlanOulName_PV(ByVal parDate As String,
                                       ByVal parAcmYear As Integer, ByVal parAcmNo As Integer,
                                       ByVal parPassFlag As String, ByVal parAcvAccKind As String,
                                       Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing) As String
        ' Binds year, case number and end date, then assembles the plan/outlay text from the
        ' sorted rows the same way as the other GetPlanOulName methods.
        Dim sqlstr As String
        Dim ret As DataTable

        Dim pc As New DbClass.ParameterCollection
        Dim prm As New SqlClient.SqlParameter
        With prm
            .ParameterName = "@parAcmYear"
            .SqlDbType = SqlDbType.SmallInt
            .Value = parAcmYear
            .Size = 0
        End With
        pc.Add(prm)
        prm = New SqlClient.SqlParameter
        With prm
            .ParameterName = "@parAcmNo"
            .SqlDbType = SqlDbType.SmallInt
            .Value = parAcmNo
            .Size = 0
        End With
        pc.Add(prm)
        prm = New SqlClient.SqlParameter
        With prm
            .ParameterName = "@parEDate"
            .SqlDbType = SqlDbType.DateTime
            .Value = parDate
            .Size = 0
        End With
        pc.Add(prm)

        sqlstr = GetPlanOulName_V2SqlTxt(parDate, "2")
        ret = MsDbFun.GetDbTable(sqlstr, pc, parSqlCn)

        Dim strPlanOulName As String
        ret.DefaultView.Sort = "acvPlanCode, acvOutlayCode"
        strPlanOulName = ""
        For I As Integer = 0 To ret.DefaultView.Count - 1
            If I > 0 Then
                If ret.DefaultView(I).Item("acvPlanCode") & "" <> ret.DefaultView(I - 1).Item("acvPlanCode") & "" Then
                    If strPlanOulName <> "" Then
                        strPlanOulName = strPlanOulName & vbLf
                    End If
                    strPlanOulName &= ret.DefaultView(I).Item("plnPlanName") & vbLf & "　" & ret.DefaultView(I).Item("oulOutlayName")
                Else
                    If ret.DefaultView(I).Item("acvOutlayCode") & "" <> ret.DefaultView(I - 1).Item("acvOutlayCode") & "" Then
                        If strPlanOulName <> "" Then
                            strPlanOulName = strPlanOulName & vbLf
                        End If
                        strPlanOulName &= "　" & ret.DefaultView(I).Item("oulOutlayName")
                    End If
                End If
            Else
                If strPlanOulName <> "" Then
                    strPlanOulName = strPlanOulName & vbLf
                End If
                strPlanOulName &= ret.DefaultView(I).Item("plnPlanName") & vbLf & "　" & ret.DefaultView(I).Item("oulOutlayName")
            End If
        Next I
        ret.AcceptChanges()

        Return strPlanOulName
    End Function

#End Region

    ''' <summary>
    ''' Middle select list, evaluated once per visa line joined to its case. Key columns are the
    ''' year, the case number (acmNoPrv, or acmNo when null) and the first non-null word number.
    ''' Descriptive fields come from one actMain2 row of the case; amounts combine the subquery
    ''' columns GetReport41Sql generates, so the flag must match the one used there.
    ''' </summary>
    Private Function GetSelectTxt(Optional ByVal parAdjMoneyAccKindSeparateFlag As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder

        ' 只列KEY.總預算號 1.年度 2.預算號
        sb.Append("      V.acmYear, IsNull(V.acmNoPrv, V.acmNo) AS acmNo" & vbCrLf)
        ' 只列KEY.總預算號 3.教育部文字號
        sb.Append("     , IsNull(ISNULL(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum " & vbCrLf)
        ' 只列 KEY 相同時,以最先登記為主 11.專案名稱 本年度再簽案，以預決算增減(單位層)登記基本資料之專案名稱欄位為主  
        sb.Append("     , (SELECT TOP 1 acmProdCaseName FROM actMain2 M2 WHERE M2.acmYear=V.acmYear AND M2.acmNo=V.acmNo) AS 專案名稱 " & vbCrLf)
        ' 只列KEY 承辦人
        sb.Append("     , M.acmWorkUserNo AS 承辦人" & vbCrLf)
        ' 只列 KEY 相同時,以最後一筆資料為主 4.登記日期
        sb.Append("     , M.acmMarkDate AS 登記日期 " & vbCrLf)

        ' *** 列出同KEY資料需要旳Column ***

        ' 8.決標金額 - 含Adjust金額
        sb.Append("  , acvMoney_V2_accKind1 As 決標經常門 " & vbCrLf)
        ' Contract columns stay NULL when a line has no contract rows of that kind, while 決標金額
        ' counts them as 0.
        sb.Append("  , acvMoney_V2_accKind2   AS 決標資本門 " & vbCrLf)
        sb.Append("  , IsNull(acvMoney_V2_accKind1,0) + IsNull(acvMoney_V2_accKind2,0) AS 決標金額 " & vbCrLf)
        ' 4.得標廠商
        sb.Append("  , (SELECT TOP 1 acmPayName FROM actMain2 M2 WHERE M2.acmYear=V.acmYear AND M2.acmNo=V.acmNo) AS 得標廠商 " & vbCrLf)
        ' 5.決標事由
        sb.Append("  , (SELECT TOP 1 acmMemo FROM actMain2 M2 WHERE M2.acmYear=V.acmYear AND M2.acmNo=V.acmNo) AS 決標事由 " & vbCrLf)
        ' The request reason comes from the case itself, unlike the contract reason, and is the
        ' last fallback for 專案名稱 and 事由 in the outer select.
        sb.Append("  , M.acmMemo AS 請示事由 " & vbCrLf)
        ' 7.案號
        sb.Append("  , (SELECT TOP 1 acmProdCaseNum FROM actMain2 M2 WHERE M2.acmYear=V.acmYear AND M2.acmNo=V.acmNo) AS 案號 " & vbCrLf)
        ' 15.簽約日期
        sb.Append("  , (SELECT TOP 1 acmProdCaseVDate FROM actMain2 M2 WHERE M2.acmYear=V.acmYear AND M2.acmNo=V.acmNo) AS 簽約日期 " & vbCrLf)

        ' *** 報支相關金額 ***

        ' 10.實支金額
        sb.Append("   , IsNull(RealAcvMoney_PV ,0) + ISNULL(AcvMoney_PV1,0) AS 實支金額 " & vbCrLf)
        ' 5.報支金額 ... 原 acvPass='0' 已報支
        sb.Append("   , IsNull(RealAcvMoney_PV ,0) + IsNull(TempAcvMoney_PV,0)   AS 報支金額 " & vbCrLf)

        ' Both branches output the same column names, so the outer select does not depend on the
        ' flag; they differ only in reading each adjustment source as two per-kind columns or as
        ' one.
        If parAdjMoneyAccKindSeparateFlag Then
            ' 列出預算資料
            ' 3.1預算金額
            sb.Append("  , V.acvMoney      " & vbCrLf)
            ' The full line amount goes to 預算金額 and, by the line's kind, to 預算經常門 or 預算資本門; a line
            ' of any other kind counts in 預算金額 only.
            sb.Append("  AS 預算金額 " & vbCrLf)
            ' V.ACCKIND 1 的為經常門
            sb.Append("  , (CASE WHEN V.acvAccKind='1' THEN  V.acvMoney  ELSE 0 END ) AS 預算經常門 " & vbCrLf)
            ' V.ACCKIND 2 的為資本門
            sb.Append("  , (CASE WHEN V.acvAccKind='2' THEN  V.acvMoney  ELSE 0 END ) AS 預算資本門 " & vbCrLf)
            ' 2.1再簽調整金額
            sb.Append("  , IsNull(acvAdjustMoney_V1_accKind1  ,0) + ISNULL( acvAdjustMoney_V1_accKind2,0) AS 再簽調整金額 " & vbCrLf)
            ' 6.1決標調整金額
            sb.Append("  , IsNull(acvAdjustMoney_V2_accKind1  ,0) + IsNull(acvAdjustMoney_V2_accKind2 ,0) AS 決標調整金額 " & vbCrLf)
            ' 8.1報支調整金額
            sb.Append("  , IsNull(acvAdjustMoney_PV_accKind1  ,0) + IsNull(acvAdjustMoney_PV_accKind2 ,0)  AS 報支調整數 " & vbCrLf)
            ' 11.1繳回款
            sb.Append("  , IsNull(acvAdjustMoney_PV1_accKind1 ,0) + IsNull(acvAdjustMoney_PV1_accKind2,0) AS 繳回款 " & vbCrLf)
            ' 12.預付金額 ... 報支(Temp)-實支(報支數)
            sb.Append("   , IsNull(TempAcvMoney_PV,0) - ISNULL(acvMoney_PV1,0) - ISNULL(acvAdjustMoney_PV1_accKind1,0)- ISNULL(acvAdjustMoney_PV1_accKind2,0) AS 預付金額 " & vbCrLf)
            ' 18.未決標完畢(1.決標金額(Adjust後)+1.再簽調整金額 <> 3.1全年預算數)
            sb.Append("  , (CASE WHEN IsNull(acvMoney_V2_accKind1,0) + IsNull(acvMoney_V2_accKind2,0) >0 And IsNull(acvAdjustMoney_V1_accKind1,0) + ISNULL( acvAdjustMoney_V1_accKind2,0) +IsNull(acvAdjustMoney_V2_accKind1,0) + IsNull(acvAdjustMoney_V2_accKind2,0)+ IsNull(acvMoney_V2_accKind1,0) + IsNull(acvMoney_V2_accKind2,0) <> V.acvMoney " & vbCrLf)
            sb.Append("  THEN 'V' " & vbCrLf)
            sb.Append("  ELSE  " & vbCrLf)
            sb.Append("          '' " & vbCrLf)
            sb.Append("  END) As 未決標完畢 " & vbCrLf)
            sb.Append("  " & vbTab & vbTab & ", V.acvMoney - IsNull(acvAdjustMoney_V1_accKind1,0) - IsNull(acvAdjustMoney_V1_accKind2,0) - IsNull(acvAdjustMoney_V2_accKind1,0) - IsNull(acvAdjustMoney_V2_accKind2,0) " & vbCrLf)
            sb.Append("  " & vbTab & vbTab & "- " & vbCrLf)
            sb.Append("  " & vbTab & " (IsNull(RealAcvMoney_PV ,0) + IsNull(acvMoney_PV1,0) + IsNull(acvAdjustMoney_PV_accKind1,0) + IsNull(acvAdjustMoney_PV_accKind2,0) +  IsNull(acvAdjustMoney_PV1_accKind1,0)+  IsNull(acvAdjustMoney_PV1_accKind2,0)  )  " & vbCrLf)
            sb.Append("  " & vbTab & " AS 未核銷會簽數 " & vbCrLf)
            ' 14.未核銷金額
            sb.Append("  " & vbTab & " " & vbTab & ",  V.acvMoney " & vbCrLf)
            sb.Append("                  - IsNull(acvAdjustMoney_V1_accKind1 ,0) - IsNull(acvAdjustMoney_V1_accKind2 ,0) " & vbCrLf)
            sb.Append("                  - IsNull(acvAdjustMoney_V2_accKind1 ,0) - IsNull(acvAdjustMoney_V2_accKind2 ,0) " & vbCrLf)
            sb.Append("  " & vbTab & vbTab & "        - IsNull(acvAdjustMoney_PV_accKind1 ,0) - IsNull(acvAdjustMoney_PV_accKind2 ,0)" & vbCrLf)
            sb.Append("  " & vbTab & vbTab & "        - IsNull(acvAdjustMoney_PV1_accKind1,0) - IsNull(acvAdjustMoney_PV1_accKind2,0)" & vbCrLf)
            sb.Append("  " & vbTab & "            - IsNull(RealAcvMoney_PV ,0) - IsNull(acvMoney_PV1,0) " & vbCrLf)
            sb.Append("  " & vbTab & "        AS 未核銷金額 " & vbCrLf)
            ' 會簽數  ...原是 acvPass = '0' 未報支 ... 改為 acvPrePayFlag='0' 未實支
            sb.Append("  " & vbTab & " " & vbTab & ", V.acvMoney   " & vbCrLf)
            ' 會簽數 is the line amount minus all four adjustment sources, with no payments deducted.
            sb.Append("              - (IsNull(acvAdjustMoney_V1_accKind1 ,0) + IsNull(acvAdjustMoney_V1_accKind2 ,0)) " & vbCrLf)
            sb.Append("              - (IsNull(acvAdjustMoney_V2_accKind1 ,0) + IsNull(acvAdjustMoney_V2_accKind2 ,0))  " & vbCrLf)
            sb.Append("              - (IsNull(acvAdjustMoney_PV_accKind1 ,0) + IsNull(acvAdjustMoney_PV_accKind2 ,0))   " & vbCrLf)
            sb.Append("              - (IsNull(acvAdjustMoney_PV1_accKind1,0) + IsNull(acvAdjustMoney_PV1_accKind2,0)) " & vbCrLf)
            sb.Append("  " & vbTab & " AS 會簽數 " & vbCrLf)
        Else
            ' 列出預算資料
            ' 3.1預算金額
            sb.Append("  , V.acvMoney      " & vbCrLf)
            ' 預算金額 is the raw line amount; adjustments are not deducted here.
            sb.Append("  AS 預算金額 " & vbCrLf)
            ' V.ACCKIND 1 的為經常門
            sb.Append("  , (CASE WHEN V.acvAccKind='1' THEN  V.acvMoney ELSE 0 END ) AS 預算經常門 " & vbCrLf)
            ' V.ACCKIND 2 的為資本門
            sb.Append("  , (CASE WHEN V.acvAccKind='2' THEN  V.acvMoney ELSE 0 END ) AS 預算資本門 " & vbCrLf)
            ' 2.1再簽調整金額
            sb.Append("  , IsNull(acvAdjustMoney_V1_accKind  ,0) AS 再簽調整金額 " & vbCrLf)
            ' 6.1決標調整金額
            sb.Append("  , IsNull(acvAdjustMoney_V2_accKind  ,0)  AS 決標調整金額 " & vbCrLf)
            ' 8.1報支調整金額
            sb.Append("  , IsNull(acvAdjustMoney_PV_accKind ,0)   AS 報支調整數 " & vbCrLf)
            ' 11.1繳回款
            sb.Append("  , IsNull(acvAdjustMoney_PV1_accKind,0)  AS 繳回款 " & vbCrLf)
            ' 12.預付金額 ... 報支(Temp)-實支(報支數)
            sb.Append("   , IsNull(TempAcvMoney_PV,0) - ISNULL(acvMoney_PV1,0) - ISNULL(acvAdjustMoney_PV1_accKind,0)  AS 預付金額 " & vbCrLf)
            ' 18.未決標完畢(1.決標金額(Adjust後)+1.再簽調整金額 <> 3.1全年預算數)
            sb.Append("  , (CASE WHEN IsNull(acvMoney_V2_accKind1,0) + IsNull(acvMoney_V2_accKind2,0) >0 And IsNull(acvAdjustMoney_V1_accKind,0)   +IsNull(acvAdjustMoney_V2_accKind,0)  + IsNull(acvMoney_V2_accKind1,0) + IsNull(acvMoney_V2_accKind2,0) <> V.acvMoney " & vbCrLf)
            ' 'V' marks a line that has contract amounts whose re-sign adjustment, contract
            ' adjustment and contract amount do not add up to the line amount: 100 + 50 + 800 =
            ' 950 against 1000 gives 'V'. A line with no contract amount gets ''.
            sb.Append("  THEN 'V' " & vbCrLf)
            sb.Append("  ELSE  " & vbCrLf)
            sb.Append("          '' " & vbCrLf)
            sb.Append("  END) As 未決標完畢 " & vbCrLf)
            sb.Append("  " & vbTab & vbTab & ", V.acvMoney - IsNull(acvAdjustMoney_V1_accKind,0) - IsNull(acvAdjustMoney_V2_accKind,0)" & vbCrLf)
            sb.Append("  " & vbTab & vbTab & "- " & vbCrLf)
            sb.Append("  " & vbTab & " (IsNull(RealAcvMoney_PV ,0) + IsNull(acvMoney_PV1,0) + IsNull(acvAdjustMoney_PV_accKind,0) +  IsNull(acvAdjustMoney_PV1_accKind,0)   )  " & vbCrLf)
            sb.Append("  " & vbTab & " AS 未核銷會簽數 " & vbCrLf)
            ' 14.未核銷金額
            sb.Append("  " & vbTab & " " & vbTab & ",  V.acvMoney " & vbCrLf)
            ' 未核銷金額 subtracts the same items in another order, so for the example it also gives
            ' 320.
            sb.Append("                  - IsNull(acvAdjustMoney_V1_accKind ,0) " & vbCrLf)
            sb.Append("                  - IsNull(acvAdjustMoney_V2_accKind ,0) " & vbCrLf)
            sb.Append("  " & vbTab & vbTab & "        - IsNull(acvAdjustMoney_PV_accKind ,0) " & vbCrLf)
            sb.Append("  " & vbTab & vbTab & "        - IsNull(acvAdjustMoney_PV1_accKind,0) " & vbCrLf)
            sb.Append("  " & vbTab & "            - IsNull(RealAcvMoney_PV ,0) - IsNull(acvMoney_PV1,0) " & vbCrLf)
            sb.Append("  " & vbTab & "        AS 未核銷金額 " & vbCrLf)
            ' 會簽數  ...原是 acvPass = '0' 未報支 ... 改為 acvPrePayFlag='0' 未實支
            sb.Append("  " & vbTab & " " & vbTab & ", V.acvMoney   " & vbCrLf)
            ' For the example 會簽數 is 1000 - 100 - 50 - 20 - 10 = 820, since payments are not
            ' deducted.
            sb.Append("              - (IsNull(acvAdjustMoney_V1_accKind ,0) ) " & vbCrLf)
            sb.Append("              - (IsNull(acvAdjustMoney_V2_accKind ,0) )  " & vbCrLf)
            sb.Append("              - (IsNull(acvAdjustMoney_PV_accKind ,0) )   " & vbCrLf)
            sb.Append("              - (IsNull(acvAdjustMoney_PV1_accKind,0) ) " & vbCrLf)
            sb.Append("  " & vbTab & " AS 會簽數 " & vbCrLf)
        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Variant select list that nets every adjustment out of the budget columns and reads project
    ''' name, case number and contract date from actMainProd; it refers to per-kind column names, so
    ''' it needs subquery columns built with kinds "1" and "2".
    ''' </summary>
    Private Function GetSelectTxtV1() As String
        Dim sb As New System.Text.StringBuilder

        ' 只列KEY.總預算號 1.年度 2.預算號
        sb.Append("      V.acmYear, IsNull(V.acmNoPrv, V.acmNo) AS acmNo" & vbCrLf)
        ' 只列KEY.總預算號 3.教育部文字號
        sb.Append("     , IsNull(ISNULL(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) As acmWordNum " & vbCrLf)
        ' 只列 KEY 相同時,以最先登記為主 11.專案名稱
        sb.Append("     , (SELECT TOP 1 acmProdCaseName FROM actMainProd MP WHERE MP.acmYear=V.acmYear AND MP.acmNo=V.acmNo) AS 專案名稱 " & vbCrLf)
        ' 只列KEY 承辦人
        sb.Append("     , M.acmWorkUserNo AS 承辦人" & vbCrLf)
        ' 只列 KEY 相同時,以最後一筆資料為主 4.登記日期
        sb.Append("     , M.acmMarkDate AS 登記日期 " & vbCrLf)

        ' *** 列出同KEY資料需要旳Column ***
        ' 3.預算金額 ... actVisa.acvMoney 扣除全部的調整數
        sb.Append("  , V.acvMoney      " & vbCrLf)
        ' For a line of 1000 with adjustments 100, 50, 20 and 10, 預算金額 here is 820.
        sb.Append("      - IsNull(acvAdjustMoney_V1_accKind1,0)- IsNull(acvAdjustMoney_V1_accKind2,0)     " & vbCrLf)
        sb.Append("      - IsNull(acvAdjustMoney_V2_accKind1,0)- IsNull(acvAdjustMoney_V2_accKind2,0)     " & vbCrLf)
        sb.Append("      - IsNull(acvAdjustMoney_PV_accKind1,0)- IsNull(acvAdjustMoney_PV_accKind2,0)     " & vbCrLf)
        sb.Append("      - IsNull(acvAdjustMoney_PV1_accKind1,0)- IsNull(acvAdjustMoney_PV1_accKind2,0)     " & vbCrLf)
        sb.Append("  AS 預算金額 " & vbCrLf)
        ' V.ACCKIND 1 的為經常門
        sb.Append("  , (CASE WHEN V.acvAccKind='1' THEN  V.acvMoney - IsNull(acvAdjustMoney_V1_accKind1,0) - IsNull(acvAdjustMoney_V2_accKind1,0) -IsNull(acvAdjustMoney_PV_accKind1,0) - IsNull(acvAdjustMoney_PV1_accKind1,0) ELSE 0 END ) AS 預算經常門 " & vbCrLf)
        ' V.ACCKIND 2 的為資本門
        sb.Append("  , (CASE WHEN V.acvAccKind='2' THEN  V.acvMoney - IsNull(acvAdjustMoney_V1_accKind2,0) - IsNull(acvAdjustMoney_V2_accKind2,0) -IsNull(acvAdjustMoney_PV_accKind2,0) - IsNull(acvAdjustMoney_PV1_accKind2,0) ELSE 0 END ) AS 預算資本門 " & vbCrLf)
        ' 4.再簽調整金額
        sb.Append("   , IsNull(acvAdjustMoney_V1_accKind1,0) + ISNULL( acvAdjustMoney_V1_accKind2,0) AS 再簽調整金額 " & vbCrLf)

        ' 5.決標經常門 - 含Adjust金額 
        sb.Append("  ,acvMoney_V2_accKind1 As 決標經常門 " & vbCrLf)
        sb.Append("  ,acvMoney_V2_accKind2   AS 決標資本門 " & vbCrLf)
        sb.Append("  , IsNull(acvMoney_V2_accKind1,0) + IsNull(acvMoney_V2_accKind2,0) AS 決標金額 " & vbCrLf)
        sb.Append("  , IsNull(acvAdjustMoney_V2_accKind1,0) + IsNull(acvAdjustMoney_V2_accKind2,0) AS 決標調整金額 " & vbCrLf)

        ' 6.得標廠商
        sb.Append("  , (SELECT TOP 1 acmPayName FROM actMain2 M2 WHERE M2.acmYear=V.acmYear AND M2.acmNo=V.acmNo) AS 得標廠商 " & vbCrLf)
        ' 7.案號
        sb.Append("  , (SELECT TOP 1 acmProdCaseNum FROM actMainProd MP WHERE MP.acmYear=V.acmYear AND MP.acmNo=V.acmNo) AS 案號 " & vbCrLf)
        ' 8.簽約日期
        sb.Append("  , (SELECT TOP 1 acmProdCaseVDate FROM actMainProd MP WHERE MP.acmYear=V.acmYear AND MP.acmNo=V.acmNo) AS 簽約日期 " & vbCrLf)

        ' *** 報支相關金額 ***

        ' 9.實支金額
        sb.Append("   , IsNull(RealAcvMoney_PV ,0) + ISNULL(AcvMoney_PV1,0) AS 實支金額 " & vbCrLf)
        ' 10.預付金額 ... 報支(Temp)-實支(報支數)
        sb.Append("   , IsNull(TempAcvMoney_PV,0) - ISNULL(acvMoney_PV1,0)  - ISNULL(acvAdjustMoney_PV1_accKind1,0)- ISNULL(acvAdjustMoney_PV1_accKind2,0) AS 預付金額 " & vbCrLf)
        ' 11.報支金額 ... 原 acvPass='0' 已報支
        sb.Append("   , IsNull(RealAcvMoney_PV ,0) + IsNull(TempAcvMoney_PV,0)   AS 報支金額 " & vbCrLf)
        ' 12.報支調整金額
        sb.Append("   , IsNull(acvAdjustMoney_PV_accKind1,0) +IsNull(acvAdjustMoney_PV_accKind2,0)  AS 報支調整數 " & vbCrLf)
        sb.Append("   , IsNull(acvAdjustMoney_PV1_accKind1,0)+IsNull(acvAdjustMoney_PV1_accKind2,0) AS 繳回款 " & vbCrLf)

        ' 17.未決標完畢(1.決標金額(Adjust後)+1.再簽調整金額 <> 3.1全年預算數)
        sb.Append("  , (CASE WHEN IsNull(acvMoney_V2_accKind1,0) + IsNull(acvMoney_V2_accKind2,0) >0 And IsNull(acvAdjustMoney_V1_accKind1,0) + ISNULL( acvAdjustMoney_V1_accKind2,0) +IsNull(acvAdjustMoney_V2_accKind1,0) + IsNull(acvAdjustMoney_V2_accKind2,0)+ IsNull(acvMoney_V2_accKind1,0) + IsNull(acvMoney_V2_accKind2,0) <> V.acvMoney " & vbCrLf)
        sb.Append("  THEN 'V' " & vbCrLf)
        sb.Append("  ELSE  " & vbCrLf)
        sb.Append("          '' " & vbCrLf)
        sb.Append("  END) As 未決標完畢 " & vbCrLf)
        ' 18.未核銷會簽數
        sb.Append("  " & vbTab & vbTab & ", V.acvMoney - IsNull(acvAdjustMoney_V1_accKind1,0) - IsNull(acvAdjustMoney_V1_accKind2,0) " & vbCrLf)
        sb.Append("  " & vbTab & vbTab & "- " & vbCrLf)
        sb.Append("  " & vbTab & " (IsNull(RealAcvMoney_PV ,0) + IsNull(acvMoney_PV1,0) + IsNull(acvAdjustMoney_PV_accKind1,0) + IsNull(acvAdjustMoney_PV_accKind2,0) +  IsNull(acvAdjustMoney_PV1_accKind1,0)+  IsNull(acvAdjustMoney_PV1_accKind2,0)  )  " & vbCrLf)
        sb.Append("  " & vbTab & " AS 未核銷會簽數 " & vbCrLf)
        ' 14.未核銷金額
        sb.Append("  " & vbTab & " " & vbTab & ", (CASE WHEN acvMoney_V2_accKind1 IS NULL AND acvMoney_V2_accKind2 IS NULL  " & vbCrLf)
        sb.Append("  " & vbTab & vbTab & vbTab & "THEN V.acvMoney - IsNull(acvAdjustMoney_V1_accKind1,0) - IsNull(acvAdjustMoney_V1_accKind2,0) " & vbCrLf)
        sb.Append("  " & vbTab & vbTab & vbTab & "ELSE " & vbCrLf)
        sb.Append("  " & vbTab & vbTab & vbTab & vbTab & " (IsNull(acvMoney_V2_accKind1,0) + IsNull(acvMoney_V2_accKind2,0))   " & vbCrLf)
        sb.Append("  " & vbTab & vbTab & "END)  " & vbCrLf)
        sb.Append("  " & vbTab & vbTab & "- " & vbCrLf)
        sb.Append("  " & vbTab & " (IsNull(RealAcvMoney_PV ,0) + IsNull(acvMoney_PV1,0) + IsNull(acvAdjustMoney_PV_accKind1,0) + IsNull(acvAdjustMoney_PV_accKind2,0) +  IsNull(acvAdjustMoney_PV1_accKind1,0)+  IsNull(acvAdjustMoney_PV1_accKind2,0)  )  " & vbCrLf)
        sb.Append("  " & vbTab & " AS 未核銷金額 " & vbCrLf)
        ' 13.會簽數  ...原是 acvPass = '0' 未報支 ... 改為 acvPrePayFlag='0' 未實支
        sb.Append("  " & vbTab & " " & vbTab & ", V.acvMoney   " & vbCrLf)
        sb.Append("              - (IsNull(acvAdjustMoney_V1_accKind1 ,0) + IsNull(acvAdjustMoney_V1_accKind2 ,0)) " & vbCrLf)
        sb.Append("              - (IsNull(acvAdjustMoney_V2_accKind1 ,0) + IsNull(acvAdjustMoney_V2_accKind2 ,0))  " & vbCrLf)
        sb.Append("              - (IsNull(acvAdjustMoney_PV_accKind1 ,0) + IsNull(acvAdjustMoney_PV_accKind2 ,0))   " & vbCrLf)
        sb.Append("              - (IsNull(acvAdjustMoney_PV1_accKind1,0) + IsNull(acvAdjustMoney_PV1_accKind2,0)) " & vbCrLf)
        sb.Append("  " & vbTab & " AS 會簽數 " & vbCrLf)

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Outer select over DS, grouped per year, case and word number WITH ROLLUP. Detail rows take
    ''' Max of each text or date field; the grand-total row gets '' or NULL for those, '總計' as word
    ''' number and NULL year and case. Amounts are summed on both kinds of row.
    ''' </summary>
    Private Function GetGroupBySelectTxt(ByVal parEDate As String, ByVal parPPassFlag As String, Optional ByVal parAdjMoneyAccKindSeparateFlag As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder

        ' 只列KEY.總預算號 1.年度 2.預算號
        sb.Append("      acmYear, acmNo " & vbCrLf)
        ' 只列KEY.總預算號 3.教育部文字號
        sb.Append("      , (Case When (Grouping(acmYear) =1 And Grouping(acmNo)=1 and Grouping(acmWordNum)=1) " & vbCrLf)
        sb.Append("              Then '總計'" & vbCrLf)
        sb.Append("              Else acmWordNum" & vbCrLf)
        sb.Append("         End ) As acmWordNum" & vbCrLf)

        ' 只列 KEY 相同時,以最先登記為主 11.專案名稱 本年度再簽案，以預決算增減(單位層)登記基本資料之專案名稱欄位為主 
        sb.Append("      , (Case When (Grouping(acmYear) =0 And Grouping(acmNo)=0 and Grouping(acmWordNum)=0) " & vbCrLf)
        ' Project name falls back to the contract reason, then the request reason; Max picks one
        ' value when a case has several lines.
        sb.Append("              Then  Max(IsNull(專案名稱,IsNull(決標事由, 請示事由)))" & vbCrLf)
        sb.Append("              Else ''" & vbCrLf)
        sb.Append("         End ) As 專案名稱" & vbCrLf)
        ' 只列KEY 承辦人
        sb.Append("      , (Case When (Grouping(acmYear) =0 And Grouping(acmNo)=0 and Grouping(acmWordNum)=0) " & vbCrLf)
        sb.Append("              Then  Max(承辦人)" & vbCrLf)
        sb.Append("              Else ''" & vbCrLf)
        sb.Append("         End ) As 承辦人" & vbCrLf)
        ' 只列 KEY 相同時,以最先登記為主 5.決標事由
        sb.Append("      , (Case When (Grouping(acmYear) =0 And Grouping(acmNo)=0 and Grouping(acmWordNum)=0) " & vbCrLf)
        sb.Append("              Then  Max(IsNull(決標事由, 請示事由))" & vbCrLf)
        sb.Append("              Else ''" & vbCrLf)
        sb.Append("         End ) As 事由" & vbCrLf)
        ' 只列 KEY 相同時 4.登記日期
        sb.Append("      , (Case When (Grouping(acmYear) =0 And Grouping(acmNo)=0 and Grouping(acmWordNum)=0) " & vbCrLf)
        sb.Append("              Then  Max(登記日期)" & vbCrLf)
        sb.Append("              Else Null " & vbCrLf)
        sb.Append("         End ) As 登記日期" & vbCrLf)

        ' *** 同KEY資料Group ***

        ' 預算金額
        sb.Append("      , Sum(預算金額) As 預算金額" & vbCrLf)
        ' prevBudget
        ' 經常門
        sb.Append("      , Sum(預算經常門) As 預算經常門" & vbCrLf)
        ' 資本門
        sb.Append("      , Sum(預算資本門) As 預算資本門" & vbCrLf)
        ' 再簽調整金額
        sb.Append("      , Sum(再簽調整金額) As 再簽調整金額" & vbCrLf)
        ' 決標 prevContract
        ' 經常門
        sb.Append("      , Sum(決標經常門) As 決標經常門" & vbCrLf)
        ' 資本門
        sb.Append("      , Sum(決標資本門) As 決標資本門" & vbCrLf)
        ' Sums contract totals in which missing contract kinds already count as 0 from the middle
        ' select.
        sb.Append("      , Sum(決標金額) As 決標金額" & vbCrLf)
        ' 決標調整金額
        sb.Append("      , Sum(決標調整金額) As 決標調整金額" & vbCrLf)

        ' 提供策稽核報表使用
        sb.Append("      , (Case When (Grouping(acmYear) =0 And Grouping(acmNo)=0 and Grouping(acmWordNum)=0) " & vbCrLf)
        ' Contractor name is the largest value among the case's lines; the total row shows ''.
        sb.Append("              Then  Max(得標廠商)" & vbCrLf)
        sb.Append("              Else ''" & vbCrLf)
        sb.Append("         End ) As 得標廠商" & vbCrLf)
        ' 只列 KEY 相同時,以最先登記為主 案號
        sb.Append("      , (Case When (Grouping(acmYear) =0 And Grouping(acmNo)=0 and Grouping(acmWordNum)=0) " & vbCrLf)
        sb.Append("              Then  Max(案號)" & vbCrLf)
        sb.Append("              Else ''" & vbCrLf)
        sb.Append("         End ) As 案號" & vbCrLf)
        ' 只列 KEY 相同時,以最先登記為主 簽約日期
        sb.Append("      , (Case When (Grouping(acmYear) =0 And Grouping(acmNo)=0 and Grouping(acmWordNum)=0) " & vbCrLf)
        sb.Append("              Then  Max(簽約日期)" & vbCrLf)
        sb.Append("              Else Null " & vbCrLf)
        sb.Append("         End ) As 簽約日期" & vbCrLf)
        ' 報支
        ' 實支金額
        sb.Append("      , Sum(實支金額) As 實支金額" & vbCrLf)
        ' 報支Temp
        sb.Append("      , Sum(預付金額) As 預付金額" & vbCrLf)
        ' 報支金額
        sb.Append("      , Sum(報支金額) As 報支金額" & vbCrLf)
        ' 報支調整金額
        sb.Append("      , Sum(IsNull(報支調整數,0)) As 報支調整數" & vbCrLf)
        ' 繳回款
        sb.Append("      , Sum(IsNull(繳回款,0)) As 繳回款" & vbCrLf)
        ' 提供策稽核報表使用
        sb.Append("      , (Case When (Grouping(acmYear) =0 And Grouping(acmNo)=0 and Grouping(acmWordNum)=0) " & vbCrLf)
        sb.Append("              Then  Max(未決標完畢)" & vbCrLf)
        sb.Append("              Else ''" & vbCrLf)
        sb.Append("         End ) As 未決標完畢" & vbCrLf)
        ' 未核銷會簽數
        sb.Append("      , Sum(未核銷會簽數) As 未核銷會簽數" & vbCrLf)
        ' 未核銷金額
        sb.Append("      , Sum(未核銷金額) As 未核銷金額" & vbCrLf)
        ' 會簽數
        sb.Append("      , Sum(會簽數) As 會簽數" & vbCrLf)

        ' Parameter 指定月
        ' 科目資料, 需再考量包含金額問題 方式為 Function
        ' 計畫、用途名稱，決標科目及名稱，核銷科目及名稱
        sb.Append("      , dbo.GetPlanOulName_V(acmYear, acmNo, '2') As 預算科目" & vbCrLf)
        ' End date and pay pass flag are embedded as quoted literals with quotes doubled; with no
        ' end date NULL is passed instead.
        If parEDate <> Nothing Then
            ' Parameter 指定月
            sb.Append("      , dbo.GetPlanOulName_V2(acmYear, acmNo, '2','" & Replace(parEDate, "'", "''") & "') As 決標科目" & vbCrLf)
            sb.Append("      , dbo.GetPlanOulName_PV(acmYear, acmNo, '2','" & Replace(parEDate, "'", "''") & "', '" & Replace(parPPassFlag, "'", "''") & "') As 核銷科目" & vbCrLf)
        Else
            sb.Append("      , dbo.GetPlanOulName_V2(acmYear, acmNo, '2', Null) As 決標科目" & vbCrLf)
            sb.Append("      , dbo.GetPlanOulName_PV(acmYear, acmNo, '2', Null, '" & Replace(parPPassFlag, "'", "''") & "') As 核銷科目" & vbCrLf)
        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Simpler outer select: text fields use Max without grouping tests, so the total row shows
    ''' maxima as well, and the end date is embedded unconditionally, giving '' when none is set. It
    ''' has no 會簽數 column.
    ''' </summary>
    Private Function GetGroupBySelectTxtV1(ByVal parEDate As String, ByVal parPPassFlag As String) As String
        Dim sb As New System.Text.StringBuilder

        ' 只列KEY.總預算號 1.年度 2.預算號
        sb.Append("      acmYear, acmNo " & vbCrLf)
        ' 只列KEY.總預算號 3.教育部文字號
        sb.Append("      , (Case When (Grouping(acmYear) =1 And Grouping(acmNo)=1 and Grouping(acmWordNum)=1) " & vbCrLf)
        sb.Append("              Then '總計'" & vbCrLf)
        sb.Append("              Else acmWordNum" & vbCrLf)
        sb.Append("         End ) As acmWordNum" & vbCrLf)
        ' 11.專案名稱
        sb.Append("      , Max(專案名稱) As 專案名稱" & vbCrLf)
        ' 只列KEY 承辦人
        sb.Append("      , Max(承辦人) As 承辦人" & vbCrLf)
        ' 登記日期
        sb.Append("      , Max(登記日期) As 登記日期" & vbCrLf)

        ' *** 同KEY資料Group ***

        ' 預算金額
        sb.Append("      , Sum(預算金額) As 預算金額" & vbCrLf)
        ' prevBudget
        ' 經常門
        sb.Append("      , Sum(預算經常門) As 預算經常門" & vbCrLf)
        ' 資本門
        sb.Append("      , Sum(預算資本門) As 預算資本門" & vbCrLf)
        ' 再簽調整金額
        sb.Append("      , Sum(再簽調整金額) As 再簽調整金額" & vbCrLf)
        ' 決標 prevContract
        ' 經常門
        sb.Append("      , Sum(決標經常門) As 決標經常門" & vbCrLf)
        ' 資本門
        sb.Append("      , Sum(決標資本門) As 決標資本門" & vbCrLf)
        sb.Append("      , Sum(決標金額) As 決標金額" & vbCrLf)
        ' 決標調整金額
        sb.Append("      , Sum(決標調整金額) As 決標調整金額" & vbCrLf)

        ' 提供策稽核報表使用
        sb.Append("      , Max(得標廠商) As 得標廠商" & vbCrLf)
        sb.Append("      , Max(案號) As 案號" & vbCrLf)
        sb.Append("      , Max(簽約日期) As 簽約日期" & vbCrLf)
        ' 報支
        ' 實支金額
        sb.Append("      , Sum(實支金額) As 實支金額" & vbCrLf)
        ' 報支Temp
        sb.Append("      , Sum(預付金額) As 預付金額" & vbCrLf)
        ' 報支金額
        sb.Append("      , Sum(報支金額) As 報支金額" & vbCrLf)
        ' 報支調整金額
        sb.Append("      , Sum(報支調整數) As 報支調整數" & vbCrLf)
        sb.Append("      , Sum(繳回款) As 繳回款" & vbCrLf)
        ' 提供策稽核報表使用
        sb.Append("      , Max(未決標完畢) As 未決標完畢" & vbCrLf)
        ' 未核銷會簽數
        sb.Append("      , Sum(未核銷會簽數) As 未核銷會簽數" & vbCrLf)
        ' 未核銷金額
        sb.Append("      , Sum(未核銷金額) As 未核銷金額" & vbCrLf)

        ' Parameter 指定月
        ' 科目資料, 需再考量包含金額問題 方式為 Function
        ' 計畫、用途名稱，決標科目及名稱，核銷科目及名稱
        sb.Append("      , dbo.GetPlanOulName_V(acmYear, acmNo, '2') As 預算科目" & vbCrLf)
        sb.Append("      , dbo.GetPlanOulName_V2(acmYear, acmNo, '2','" & Replace(parEDate, "'", "''") & "') As 決標科目" & vbCrLf)
        sb.Append("      , dbo.GetPlanOulName_PV(acmYear, acmNo, '2','" & Replace(parEDate, "'", "''") & "', '" & Replace(parPPassFlag, "'", "''") & "') As 核銷科目" & vbCrLf)

        Return sb.ToString
    End Function
#End Region

#Region "取得竉體預算金額資料"
    ''' <summary>
    ''' Fetches the summary rows behind the totals: it builds a grouping key, creates a table
    ''' through ReportFun.CreatePayDetailTmpDT with the "##TC02" argument on the caller's
    ''' connection, groups it through ReportFun.GetPayGroupDT and drops it by the returned name.
    ''' parPassMode is the budget-kind list built in BtnPrint_Click.
    ''' </summary>
    Private Function GetBgtDT(ByVal parAcmYear As Integer,
                              ByVal parEDate As String,
                              ByVal parPassMode As String,
                              Optional ByVal parAcvOutlayYear As Integer = 0,
                              Optional ByVal parAcvBgtDepCode As String = Nothing,
                              Optional ByVal parAcvPlanCode As String = Nothing,
                              Optional ByVal parAcvOutlayCode As String = Nothing,
                              Optional ByVal parAcmPayName As String = Nothing,
                              Optional ByVal parAcmWordNum As String = Nothing,
                              Optional ByVal parAcmBgtKind As String = Nothing,
                              Optional ByVal parPlanLevel As String = "1",
                              Optional ByVal parOulLevel As String = "1",
                              Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing) As DataTable
        ' The grouping key starts with "門" and gains one character per filter given: "預" for a
        ' department, "計" for a plan, "用" for an outlay code; a department plus an outlay code
        ' gives "門預用".
        Dim UcodPlanCode As String = "門"

        If parAcvBgtDepCode <> Nothing Then
            UcodPlanCode = UcodPlanCode & "預"
        End If
        If parAcvPlanCode <> Nothing Then
            UcodPlanCode = UcodPlanCode & "計"
        End If
        If parAcvOutlayCode <> Nothing Then
            UcodPlanCode = UcodPlanCode & "用"
        End If

        ' 先計算出執行數
        Dim TmpDTTable As String = DB.LSBAct.DAT.ReportFun.CreatePayDetailTmpDT(parEDate, Nothing, 2, StrFun.atoi(parAcmYear), True, True, True, True, True, "##TC02", parSqlCn, False, parPassMode)
        ' Year, outlay year, department, plan, outlay, pay name, word number, levels, budget kind,
        ' table name and pass mode go in by position; the literals around them are the same on
        ' every call.
        Dim ReportDT As DataTable = DB.LSBAct.DAT.ReportFun.GetPayGroupDT(UcodPlanCode, parEDate, Nothing, parAcmYear, Nothing, _
                                                                          StrFun.atoi(parAcvOutlayYear), Nothing, Nothing, parAcvBgtDepCode, Nothing, _
                                                                          Nothing, parAcvPlanCode, parAcvOutlayCode, Nothing, Nothing, _
                                                                          parAcmPayName, parAcmWordNum, Nothing, False, False, _
                                                                          False, False, Nothing, parPlanLevel, parOulLevel, _
                                                                          2, Nothing, Nothing, -1, -1, _
                                                                          Nothing, True, True, False, True, _
                                                                          True, "0", Nothing, 3, 0, _
                                                                          False, "0", parAcmBgtKind, TmpDTTable, Nothing, _
                                                                          Nothing, False, parPassMode, 0)
        Try
            ' Drop errors are swallowed, so a failed cleanup does not discard the rows already
            ' read.
            MsDbFun.GetDbVal(" Drop Table " & TmpDTTable, Nothing, parSqlCn)
        Catch ex As Exception

        End Try

        Return ReportDT
    End Function

    ' 計算出計畫、業務、屬性科目層級數
    Private Function GetPlanOulLevel(ByVal parOulYear As Integer,
                                     ByVal parPlanCode As String,
                                     ByVal parOulCode As String,
                                     Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing) As DataTable
        Dim sqlstr As String
        Dim ret As DataTable

        ' Selects from no table, only two scalar subqueries, so it returns exactly one row; a code
        ' that is empty or not found in that version gives level 1.
        sqlstr = "Select " & vbCrLf _
                 & "   ISNULL((SELECT TOP 1 plnLevel " & vbCrLf _
                 & "               FROM codPlanCode " & vbCrLf _
                 & "               WHERE codCodeVer=@parOulYear " & vbCrLf _
                 & "                   AND plnPlanCode =@parPlanCode " & vbCrLf _
                 & "           ) ,1)AS plnLevel" & vbCrLf _
                 & "   ,ISNULL((SELECT  TOP 1 OulLevel " & vbCrLf _
                 & "               FROM codOutlayCode " & vbCrLf _
                 & "               WHERE codCodeVer=@parOulYear  " & vbCrLf _
                 & "                   AND oulOutlayCode=@parOulCode " & vbCrLf _
                 & "           ),1) AS oulLevel" & vbCrLf


        ' Parameters are bound by name; an empty code is bound as an empty string, and a miss
        ' falls back to level 1.
        Dim pc As New DbClass.ParameterCollection
        Dim prm As New SqlClient.SqlParameter
        With prm
            .ParameterName = "@parOulYear"
            .SqlDbType = SqlDbType.SmallInt
            .Value = parOulYear
            .Size = 0
        End With
        pc.Add(prm)
        prm = New SqlClient.SqlParameter
        With prm
            .ParameterName = "@parPlanCode"
            .SqlDbType = SqlDbType.VarChar
            .Value = parPlanCode
            .Size = 0
        End With
        pc.Add(prm)
        prm = New SqlClient.SqlParameter
        With prm
            .ParameterName = "@parOulCode"
            .SqlDbType = SqlDbType.VarChar
            .Value = parOulCode
            .Size = 0
        End With
        pc.Add(prm)

        ret = MsDbFun.GetDbTable(sqlstr, pc, parSqlCn)

        Return ret
    End Function

    ''' <summary>
    ''' Looks up the department name by code; appending "" turns a missing or null result into an
    ''' empty string.
    ''' </summary>
    Private Function GetBgtDepName(ByVal parAcvBgtDepCode As String,
                                     Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing) As String
        Dim sqlstr As String
        Dim ret As String

        sqlstr = " Select dptName From codDepartName Where dptCode=@parAcvBgtDepCode "

        Dim pc As New DbClass.ParameterCollection
        Dim prm As New SqlClient.SqlParameter
        With prm
            .ParameterName = "@parAcvBgtDepCode"
            .SqlDbType = SqlDbType.VarChar
            .Value = parAcvBgtDepCode
            .Size = 0
        End With
        pc.Add(prm)

        ret = MsDbFun.GetDbVal(sqlstr, pc, parSqlCn) & ""

        Return ret
    End Function
#End Region
End Class
