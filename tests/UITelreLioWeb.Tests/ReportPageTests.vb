''' <summary>
''' FrmReport41 as the site serves it, on the seed data (Seed.sql, working year 113). Yearly
''' figures are worked out by hand from the seed: unit D01 budgets 1800 經常門 (adjustments 100 and
''' -50) and 5000 資本門; its visa lines net 520, 200 and 300 經常門 and 2900 資本門, of which 400 is
''' the contract surplus.
''' </summary>
Public Class ReportPageTests
    ''' <summary>
    ''' These are in the same order as the semicolon-separated figures in the assertions. Each name
    ''' gets a kind suffix (經常門 or 資本門), or none for the total across both kinds.
    ''' </summary>
    Private Shared ReadOnly FigureColumns As String() = {"全年預算數", "增減調整數", "全年可用數", "全年簽證數", "保留標餘款", "剩餘可用數"}

    ''' <summary>
    ''' Builds the form changes from alternating name/value arguments. An odd count fails when
    ''' reading pairs(i + 1), and a repeated name keeps its last value. Change() with no arguments
    ''' posts the form as served.
    ''' </summary>
    Private Shared Function Change(ParamArray pairs() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return d
    End Function

    ''' <summary>The yearly figures on the first row: budget, adjustment, available, visas, surplus, remaining.</summary>
    Private Shared Function Figures(ByVal rows As List(Of Dictionary(Of String, String)), Optional ByVal kind As String = "") As String
        ' Only rows(0) carries the yearly figures. With kind "經常門" it reads 全年預算數經常門, 增減調整數經常門 and
        ' so on, and an empty row list fails here.
        Return String.Join(";", FigureColumns.Select(Function(c) rows(0)(c & kind)))
    End Function

    Private Shared Function Cases(ByVal rows As List(Of Dictionary(Of String, String))) As String
        ' Ordinal order puts 總計 after every 教字 and 總字 number, since 總 and 計 have the higher code
        ' points.
        Return String.Join(",", rows.Select(Function(r) r("acmWordNum")).OrderBy(Function(w) w, StringComparer.Ordinal))
    End Function

    ''' <summary>
    ''' Each call uses a fresh browser session, signed in as unit D01 on menu 4101 for year 113.
    ''' </summary>
    Private Shared Function PrintUnitMode(ByVal changes As Dictionary(Of String, String)) As List(Of Dictionary(Of String, String))
        Dim b As New Browser
        Return b.Print(b.SignIn(113, "D01", "4101"), changes)
    End Function

    <Fact>
    Public Sub OpenPage_UnitMode_FillsCutOffUnitPlanAndOutlayLists()
        Dim page As String = New Browser().SignIn(113, "D01", "4101")

        ' The cut-off date defaults to the last day of the working year.
        Assert.Equal("113/12/31", Browser.FormFields(page)("TBEDate"))
        Assert.Equal({"D01=會計室"}, Browser.Options(page, "DDLBgtDepName"))
        ' The plan list gives the blank choice, then A and B, then this year's plans, then earlier
        ' years' plans; the outlay list holds only version 113.
        Assert.Equal({"=......", "A=全部(本年度)", "B=全部(以前年度)", "113:01=01 (113年度)一般行政", "113:0101=0101 (113年度)行政管理",
                      "113:02=02 (113年度)教育推廣", "112:05=05 (112年度)舊計畫", "112:0501=0501 (112年度)舊子計畫"}, Browser.Options(page, "DDLPlanName"))
        Assert.Equal({"=......", "113:21=21   業務費", "113:2101=2101   辦公費", "113:31=31   設備費"}, Browser.Options(page, "DDLOul"))
    End Sub

    <Fact>
    Public Sub Print_WholeYear_SendsCasesTotalRowAndYearlyFigures()
        Dim b As New Browser
        Dim rows As List(Of Dictionary(Of String, String)) = b.Print(b.SignIn(113, "D01", "4101"), Change())

        Assert.Contains("Report41.xls", b.Disposition)
        Assert.Contains("ms-excel", b.ContentType)
        Assert.Equal("教字001,教字002,教字004,總計", Cases(rows))
        Assert.Equal("4100.00", rows.Single(Function(r) r("acmWordNum") = "總計")("預算金額"))
        Assert.Equal("中華民國113年1月1日 至 113年12月31日", rows(0)("資料日期"))
        Assert.Equal("會計室", rows(0)("經費單位"))
        ' 經常門: budget 1800 plus adjustments 100 and -50 gives 1850 available. Visas are
        ' 520+200+300=1020, leaving 1850−1020=830.
        Assert.Equal("1800;50;1850;1020;0;830", Figures(rows, "經常門"))
        ' 資本門: of the 2900 visa, 400 is surplus, so visas are 2500 and 5000−2500−400=2100 remains.
        Assert.Equal("5000;0;5000;2500;400;2100", Figures(rows, "資本門"))
        Assert.Equal("6800;50;6850;3520;400;2930", Figures(rows))
        ' The awarded-item cell holds the plan name, a line feed, then the outlay name indented by
        ' a full-width space.
        Assert.Equal("教育推廣" & vbLf & "　設備費", rows.Single(Function(r) r("acmWordNum") = "教字001")("決標科目"))
    End Sub

    <Fact>
    Public Sub WithoutSignIn_ShowsOnlyTheSignInMessage()
        Dim page As String = New Browser().Get("FrmReport41.aspx?MenuID=4101")
        Assert.Contains("請先登入", page)
        Assert.DoesNotContain("DDLPlanName", page)
    End Sub

    <Fact>
    Public Sub MissingOrUnknownMenu_GivesNoPermissionAndNoForm()
        Dim b As New Browser
        ' Menu 9999 is unknown, and the second request in the same signed-in session has no MenuID
        ' at all.
        Dim unknown As String = b.SignIn(113, "D01", "9999")
        Dim missing As String = b.Get("FrmReport41.aspx")
        For Each page As String In {unknown, missing}
            Assert.Contains("您沒有權限進入此單元。", page)
            Assert.DoesNotContain("<form", page)
        Next
    End Sub

    <Fact>
    Public Sub BureauMode_ListsEveryUnitAndReportsThemAll()
        Dim b As New Browser
        Dim page As String = b.SignIn(113, "D01", "4102")
        Assert.Equal({"=......", "D01=會計室", "D02=總務處"}, Browser.Options(page, "DDLBgtDepName"))

        Dim rows As List(Of Dictionary(Of String, String)) = b.Print(page, Change())
        Assert.Equal("教字001,教字002,教字004,總字003,總計", Cases(rows))
        ' Unit D02 adds 2000 budget and 500 visas to D01's 6800 and 3520. Remaining is then
        ' 8850−4020−400=4430.
        Assert.Equal("8800;50;8850;4020;400;4430", Figures(rows))
        Assert.Equal("全部", rows(0)("經費單位"))
    End Sub

    <Fact>
    Public Sub CutOffDate_LimitsCasesAndAmountsAndSetsTheLabel()
        Dim rows As List(Of Dictionary(Of String, String)) = PrintUnitMode(Change("TBEDate", "113/3/31"))
        ' The month of the cut-off is padded to two digits in the label, while the start stays
        ' 1月1日.
        Assert.Equal("中華民國113年1月1日 至 113年03月31日", rows(0)("資料日期"))
        Assert.Equal("教字001,教字004,總計", Cases(rows))
        Assert.Equal("6800;50;6850;3900;0;2950", Figures(rows))

        rows = PrintUnitMode(Change("TBEDate", ""))
        ' An empty cut-off leaves the label ending at the year and gives the whole-year figures.
        Assert.Equal("中華民國113年1月1日 至 113年", rows(0)("資料日期"))
        Assert.Equal("6800;50;6850;3520;400;2930", Figures(rows))
    End Sub

    <Fact>
    Public Sub PlanChoice_ThisYearEarlierYearsOrOnePlan()
        Dim rows As List(Of Dictionary(Of String, String)) = PrintUnitMode(Change("DDLPlanName", "A"))
        Assert.Equal("教字001,教字002,總計", Cases(rows))
        ' A and B split the whole year: 6000+800=6800 budget and 3220+300=3520 visas.
        Assert.Equal("6000;50;6050;3220;400;2430", Figures(rows))

        rows = PrintUnitMode(Change("DDLPlanName", "B"))
        Assert.Equal("教字004,總計", Cases(rows))
        Assert.Equal("800;0;800;300;0;500", Figures(rows))

        rows = PrintUnitMode(Change("DDLPlanName", "113:0101"))
        Assert.Equal("教字001,教字002,總計", Cases(rows))
        Assert.Equal("1000;50;1050;720;0;330", Figures(rows))
    End Sub

    <Fact>
    Public Sub Outlay_TakesItsVersionOnlyWithThisYearsPlans()
        ' With 全部(本年度) the outlay's version 113 limits the outlay year; with no plan any year counts.
        Dim rows As List(Of Dictionary(Of String, String)) = PrintUnitMode(Change("DDLPlanName", "A", "DDLOul", "113:21"))
        Assert.Equal("1000;50;1050;720;0;330", Figures(rows))

        ' With no plan the outlay matches the earlier-year case 教字004 too, giving the full 經常門
        ' figures.
        rows = PrintUnitMode(Change("DDLOul", "113:21"))
        Assert.Equal("教字001,教字002,教字004,總計", Cases(rows))
        Assert.Equal("1800;50;1850;1020;0;830", Figures(rows))
    End Sub

    <Fact>
    Public Sub PassLists_CountOnlyApprovedOrNotApprovedDocuments()
        Dim rows As List(Of Dictionary(Of String, String)) = PrintUnitMode(Change("DDLVisa", "1"))
        Assert.Equal("教字001,教字004,總計", Cases(rows))
        ' Approved (1) and not approved (0) visas add back to the whole year: 3320+200=3520.
        Assert.Equal("6800;50;6850;3320;400;3130", Figures(rows))

        rows = PrintUnitMode(Change("DDLVisa", "0"))
        Assert.Equal("教字002,總計", Cases(rows))
        Assert.Equal("6800;50;6850;200;0;6650", Figures(rows))

        ' The return (actPayVisa1) sits on a payment document not approved.
        rows = PrintUnitMode(Change("DDLPay", "1"))
        ' Remaining is 6850−3530−400=2920.
        Assert.Equal("6800;50;6850;3530;400;2920", Figures(rows))
    End Sub

    <Fact>
    Public Sub PayeeAndDocumentNumber_LimitCasesAndVisas()
        Dim rows As List(Of Dictionary(Of String, String)) = PrintUnitMode(Change("TBPayName", "大同"))
        Assert.Equal("教字001,總計", Cases(rows))
        ' Keeping only payee 大同 drops 500 of visas, leaving 6850−3020−400=3430.
        Assert.Equal("6800;50;6850;3020;400;3430", Figures(rows))

        rows = PrintUnitMode(Change("TBAcmWordNum", "教字002"))
        Assert.Equal("教字002,總計", Cases(rows))
        Assert.Equal("6800;50;6850;200;0;6650", Figures(rows))
    End Sub
End Class
