Imports ToolsFun
Imports DB.Base.BIZ

''' <summary>The Minguo date and numeral rules that the report pages rest on.</summary>
Public Class DateRulesTests

    <Fact>
    Public Sub StrToDateFillsAPartialDateToTheStartOrEndOfItsPeriod()
        ' The pages turn "113/05/31" into the SQL date and a year/month into its first or last day.
        Assert.Equal("2024/05/31", WebDateFun.StrToDate("113/05/31", 31))
        Assert.Equal("2024/02/01", WebDateFun.StrToDate("113/2", 1))
        Assert.Equal("2024/02/29", WebDateFun.StrToDate("113/2", 31))
        Assert.Equal("2024/12/31", WebDateFun.StrToDate("113", 31))
        Assert.Equal("2024/05/07", WebDateFun.StrToDate("2024/5/7", 1))
        Assert.Equal("", WebDateFun.StrToDate("", 1))
        Assert.Equal("113/13/01", WebDateFun.StrToDate("113/13/01", 1))
    End Sub

    <Fact>
    Public Sub MinguoDatesGoBothWays()
        Assert.Equal("113/05/01", BaseBiz.WDateToCDate((113 + 1911) & "/5/1"))
        Assert.Equal("", BaseBiz.WDateToCDate(""))
        Assert.Equal("113/12/31", WebDateFun.GetDateStr(CDate(WebDateFun.StrToDate("113/12", 31)), True))
        Assert.Equal(113, WebDateFun.GetWorkCYear("113/01/05", 0))
    End Sub

    <Fact>
    Public Sub YearsAreWrittenInChineseNumerals()
        Assert.Equal("一百一十三", BaseBiz.WNumToCNum(113))
        Assert.Equal("十五", BaseBiz.WNumToCNum(15))
        Assert.Equal("一百零五", BaseBiz.WNumToCNum(105))
        Assert.Equal("一千零一十", BaseBiz.WNumToCNum(1010))
    End Sub

    <Fact>
    Public Sub AtoiReadsOnlyTheLeadingNumber()
        ' "year:code" list values give their year; a level text such as "IN (2,3)" gives 0.
        Assert.Equal(113, StrFun.atoi("113:0437"))
        Assert.Equal(2, StrFun.atoi("2 ,3"))
        Assert.Equal(0, StrFun.atoi("IN (2,3)"))
        Assert.Equal(0.0, StrFun.atof(""))
    End Sub

End Class
