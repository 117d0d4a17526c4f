''' <summary>
''' Budgets and documents for the reports, in two units and two outlays. D01 has 5000, 200 added
''' (source 20), 300 transferred to D02's 2000, 100 frozen, and 400 carried from 112. 1130001 (D01, outlay 0251)
''' commits 1000, awards 800 and pays 500 of it; 1130002 (D02, outlay 0401, subsidy 0401) commits
''' 600, prepays 400 and settles 300 of that, 100 coming back; 1140003 of 114 carries 1130001 on.
''' </summary>
Public Module PayData

    ''' <summary>
    ''' Test constructors call this, so every test in those classes starts from the same rows.
    ''' </summary>
    Public Sub Load()
        ' The clearing also covers tables the inserts below never fill, such as actMain1, actVisa1
        ' and RptDtl08, so they start empty instead of keeping rows from other tests.
        Store.Clear("codDepartName", "codPlanCode", "codOutlayCode", "codSubCat", "bgtBudgetSet", "bgtBudget", "actMain", "actMain1", "actMain2",
                 "actVisa", "actVisa1", "actVisa2", "actPay", "actPay1", "actPayVisa", "actPayVisa1", "RptDtl08", "actExtraDtl", "actMainProd")
        ' D01's budget comes to 5000 plus 400 of outlay year 112, so 5400, with 200 from source 20
        ' and -300 from set 1, whose rows have no date of their own and whose set is dated
        ' 2024/2/1. 1130001's award of 800 and its payment of 500 both point at acmNo2 1 and
        ' acvNo2 1, which leaves 300 of the award. 1130002's payment 2 carries the prepay flag,
        ' and its actPayVisa1 row settles 300 with 100 adjusted. Plan 01 is level 2 and plan 0101
        ' is level 3.
        Store.Run("Insert Into codDepartName Values ('D01', N'會計室'), ('D02', N'總務科')",
               "Insert Into codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnLevelEnd) Values (113, '01', N'一般行政', 2, 2), (113, '0101', N'行政管理', 3, 3)",
               "Update codPlanCode Set plnAliasNo = '01234567890' Where plnPlanCode = '01'",
               "Insert Into codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel) Values (113, '0251', N'特別費', 2), (113, '0401', N'補助費', 2)",
               "Insert Into codSubCat Values (113, '0401', N'學生獎助', 1)",
               "Insert Into bgtBudgetSet (bgsYear, bgsNo, bgsDate, bgsMemo) Values (113, 1, '2024/2/1', N'流用')",
               "Insert Into bgtBudget (bgtYear, bgtNo, bgsNo, bgtDate, bgtDepCode, bgtOutlayYear, bgtPlanCode, bgtOutlayCode, bgtAccKind, bgtBgtSourceCode, bgtMoney, bgtKind) Values " &
               "(113, 1, NULL, '2024/1/1', 'D01', 113, '0101', '0251', '1', '10', 5000, '0'), (113, 2, NULL, '2024/1/1', 'D02', 113, '0101', '0401', '1', '10', 2000, '0'), " &
               "(113, 3, 1, NULL, 'D02', 113, '0101', '0401', '1', '10', 300, '4'), (113, 4, 1, NULL, 'D01', 113, '0101', '0251', '1', '10', -300, '4'), " &
               "(113, 5, NULL, '2024/1/1', 'D01', 113, '0101', '0251', '1', '10', 100, '1'), (113, 6, NULL, '2024/1/1', 'D01', 113, '0101', '0251', '1', '20', 200, '0'), " &
               "(113, 7, NULL, '2024/1/1', 'D01', 112, '0101', '0251', '1', '10', 400, '0')",
               "Insert Into actMain (acmYear, acmNo, acmWordNum, acmPayName, acmMemo, acmMarkDate, acmBgtUnitNo, acmWorkUnitNo, acmSubsidyCode, acmPassMod, acmBgtKind, acmbgtYear, acmbgtacmNo) Values " &
               "(113, 1, '1130001', N'甲公司', N'採購甲', '2024/3/1', 'D01', 'D01', NULL, 1, '0', NULL, NULL), (113, 2, '1130002', N'乙協會', N'補助乙', '2024/4/5', 'D02', 'D02', '0401', 1, '0', NULL, NULL), " &
               "(114, 3, '1140003', N'甲公司', N'保留甲', '2025/1/5', 'D01', 'D01', NULL, 1, '1', 113, 1)",
               "Insert Into actVisa (acmYear, acmNo, acvNo, acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney, acvAccKind) Values " &
               "(113, 1, 1, 113, '0101', '0251', 1000, '1'), (113, 2, 1, 113, '0101', '0401', 600, '1')",
               "Insert Into actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmMemo, acmMarkDate, acmProdCaseSDate, acmProdCaseEDate, acmPassMod) Values " &
               "(113, 1, 0, 1, N'決標甲', '2024/3/10', '2024/3/15', '2024/12/15', 3)",
               "Insert Into actVisa2 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvMoney) Values (113, 1, 1, 0, 0, 1, 1, 800)",
               "Insert Into actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpMemo, acpMarkDate, acpPrePayFlag, acpPassMod) Values " &
               "(113, 1, 0, 113, 1, N'付款甲', '2024/4/1', '0', 6), (113, 2, 0, 113, 2, N'暫付乙', '2024/4/10', '1', 6)",
               "Insert Into actPayVisa (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvPlanCode, acvMoney) Values " &
               "(113, 1, 1, 0, 0, 1, 1, 113, 1, 1, '0101', 500), (113, 2, 1, 0, 0, 0, 0, 113, 2, 1, '0101', 400)",
               "Insert Into actPay1 (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1, acpMemo, acpMarkDate, acpPassMod) Values (113, 2, 113, 2, 1, N'轉正乙', '2024/4/20', 7)",
               "Insert Into actPayVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acvMoney, acvAdjustMoney) Values " &
               "(113, 2, 1, 0, 0, 0, 0, 113, 2, 1, 1, 1, 300, 100)")
    End Sub

End Module
