Imports System.Data.SqlClient
Imports Reports

''' <summary>ReportsClass's own queries, run on the SQL Server stand-in.</summary>
Public Class DatabaseTests

    ''' <summary>
    ''' Each of the two sets holds one positive and one negative bgtKind 4 row, and the report
    ''' should give one row per set, with the positive side as _I and the negative as _O.
    ''' </summary>
    <Fact>
    Public Sub Report11PairsTheInAndOutRowsOfEachTransfer()
        Store.Clear("bgtBudgetSet", "bgtBudget", "codDepartName")
        Store.Run("Insert Into codDepartName Values ('D01', N'會計室'), ('D02', N'總務科')",
               "Insert Into bgtBudgetSet (bgsYear, bgsNo, bgsDate, bgsMemo) Values (113, 1, '2024/3/1', N'流用一'), (113, 2, '2024/4/1', N'流用二')",
               "Insert Into bgtBudget (bgtYear, bgtNo, bgsNo, bgtDepCode, bgtOutlayYear, bgtOutlayCode, bgtMoney, bgtKind) Values " &
               "(113, 1, 1, 'D01', 113, '0201', 500, 4), (113, 2, 1, 'D02', 113, '0301', -500, 4), " &
               "(113, 3, 2, 'D02', 113, '0201', 300, 4), (113, 4, 2, 'D01', 113, '0301', -300, 4), (113, 5, 2, 'D01', 113, '0201', 900, 1)")

        ' The range 113/01/01 to 113/12/31 is all of 2024, so it takes in both sets, dated
        ' 2024/3/1 and 2024/4/1.
        Dim dt As DataTable = ReportsClass.GetReport11DT(113, "113/01/01", "113/12/31")

        ' Sorting by bgsNo makes Rows(0) set 1 whatever order the query gives, and the count of 2
        ' shows the bgtKind 1 row of 900 in set 2 adds no third row.
        Dim Rows = dt.Select("", "bgsNo")
        Assert.Equal(2, Rows.Length)
        ' Set 1 moved 500 into D01 (會計室) on outlay 0201 and out of D02 (總務科) on outlay 0301.
        Assert.Equal(500D, CDec(Rows(0)("bgtMoney_I")))
        Assert.Equal(-500D, CDec(Rows(0)("bgtMoney_O")))
        Assert.Equal("會計室", CStr(Rows(0)("dptName_I")))
        Assert.Equal("總務科", CStr(Rows(0)("dptName_O")))
        ' DS.* brings the budget row's own bgtDate first, so the set's date comes as bgtDate1.
        Assert.Equal(New Date(2024, 4, 1), CDate(Rows(1)("bgtDate1")))
        Assert.Equal("流用二", CStr(Rows(1)("bgsMemo")))
        ' From 113/05/01 on, both set dates fall before the start, so no rows come back.
        Assert.Empty(ReportsClass.GetReport11DT(113, "113/05/01", "113/12/31").Rows)
    End Sub

    <Fact>
    Public Sub SmallQueriesReadTheFirstRowAndEachDocumentLevel()
        Store.Clear("basBaseData", "actMain", "actMain1", "actPay", "actVisa1")
        ' Two basBaseData rows show which one is read, and document 113-7 gets a payment memo, an
        ' empty level-0 memo and actVisa1 rows at acmNo1 0 and 1.
        Store.Run("Insert Into basBaseData Values (N'測試機關'), (N'第二列')",
               "Insert Into actMain (acmYear, acmNo, acmMemo) Values (113, 7, N'主檔摘要')",
               "Insert Into actMain1 (acmYear, acmNo, acmNo1, acmMemo) Values (113, 7, 0, '')",
               "Insert Into actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpMemo) Values (113, 7, 0, 113, 5, N'付款摘要')",
               "Insert Into actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1) Values (113, 7, 1, 0, 1), (113, 7, 1, 1, 1)")

        Assert.Equal("測試機關", ReportsClass.GetSysOrgName())
        ' Passing payment 113-5 makes that actPay row's memo the answer.
        Assert.Equal("付款摘要", ReportsClass.GetMasterMemo(113, 7, 0, -1, 113, 5))
        ' An empty level memo falls back to the document's own.
        Assert.Equal("主檔摘要", ReportsClass.GetMasterMemo(113, 7, 0))
        ' Both actVisa1 rows of 113-7 are counted, one for each acmNo1 level.
        Assert.Equal(2, ReportsClass.CheckActMain1Data(113, 7))
    End Sub

    <Fact>
    Public Sub OffSetTotalSumsThePaymentsMovedToAnotherPlan()
        Store.Clear("actPayVisa", "actPayVisa1")
        ' Among the key fields passed, each extra actPayVisa1 row differs from the wanted one only
        ' in acpPayNo1 or acpPayNo, so a looser filter would add 99 or 300; the .5 shows the sum
        ' is not rounded.
        Store.Run("Insert Into actPayVisa (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvPlanCode, acvMoney) " &
               "Values (113, 7, 1, 0, 0, 0, 0, 113, 5, 1, 'P1', 2000), (113, 7, 1, 0, 0, 0, 0, 113, 5, 2, 'P2', 100), (113, 7, 1, 0, 0, 0, 0, 113, 6, 1, 'P1', 500)",
               "Insert Into actPayVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acvPlanCode, acvMoney) " &
               "Values (113, 7, 1, 0, 0, 0, 0, 113, 5, 1, 1, 1, 'P2', 1234.5), (113, 7, 1, 0, 0, 0, 0, 113, 5, 1, 2, 1, 'P1', 99), (113, 7, 1, 0, 0, 0, 0, 113, 6, 1, 1, 1, 'P2', 300)")

        ' Only this payment line's own moves count: not its second line's, nor another payment's.
        Assert.Equal(1234.5, ReportsClass.GetOffSetTotal(113, 7, 1, 0, 0, 0, 0, 113, 5, 1, 1, 1))
    End Sub

    <Fact>
    Public Sub AnErrorInTheDatabaseReachesTheCodeAsASqlException()
        ' Assert.Throws wants the exact type, so GetDbTable must let the SqlException out
        ' unwrapped; 208 is SQL Server's invalid object name error.
        Dim ex = Assert.Throws(Of SqlException)(Sub() ToolsFun.MsDbFun.GetDbTable("Select * From NoSuchTable"))
        Assert.Equal(208, ex.Number)
    End Sub

End Class
