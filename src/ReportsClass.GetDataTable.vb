' Builds and runs one SQL Server query that reports spending from the caller's table, grouped by
' budget unit, outlay year, plan code, account kind, business code and outlay code, next to budget
' figures for each group. The innermost select joins the caller's table to ActMain and turns NULLs
' into blanks or zero. That result is joined to the plan and outlay code tables, grouped, and kept
' only at set code levels. Two correlated subqueries then read bgtBudget and bgtMonth for each
' group. Only the table name comes from the caller; every other filter value is a literal.
Imports ToolsFun
Imports DB.BasicData.DAT
Partial Public Class ReportsClass
    ''' <summary>
    ''' Because the field is Shared, one value is held for the whole application domain rather than
    ''' per instance or request.
    ''' </summary>
    Public Shared ParentPage As System.Web.UI.Page

    ''' <summary>
    ''' parTable is placed into the FROM clause with the alias EV. It must therefore name a table,
    ''' or a parenthesised subquery, that has acmYear, acmNo and the acv/acp columns read below.
    ''' </summary>
    Public Shared Function GetDataTable(ByVal parTable As String) As System.Data.DataTable
        Dim pSQL As String = ""
        '「播免預算運用明細表」
        pSQL = " SELECT  "
        pSQL += " ISNULL((SELECT "
        ' Returns three sums joined by ';' in one string. The first covers source codes outside
        ' 20/30/40/50, the second covers those codes, and both leave out kinds 1, 2 and 4. The
        ' third sums only kind 4. A NULL source code falls into the first bucket.
        pSQL += " CONVERT(VARCHAR(20),SUM(CASE WHEN ISNULL(bgtBgtSourceCode,'') NOT IN ('20','30','40','50') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END))+';'+CONVERT(VARCHAR(20),SUM(CASE WHEN bgtBgtSourceCode     IN ('20','30','40','50') AND ISNULL(bgtKind,'0') NOT IN ('1','2','4') THEN bgtMoney ELSE 0 END))+';'+CONVERT(VARCHAR(20),SUM(CASE WHEN bgtKind='4' THEN bgtMoney ELSE 0 END)) FROM   bgtBudget B"
        pSQL += " WHERE "
        ' The same cutoff and year literals appear again in the NOT EXISTS probe, the monthly
        ' subquery and its probe, so they must be changed together.
        pSQL += "  B.bgtDate<='2008/12/31' AND "
        pSQL += "  B.bgtYear=96 AND "
        pSQL += "  (((1=1 "
        ' This outlay-year test turns into a wildcard when the group's acvOutlayYear is 0. For
        ' example, with 0, NULLIF gives NULL, the right side becomes the row's own year, and the
        ' comparison is always true.
        pSQL += " AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(acvOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))"
        ' The first branch needs exact equality on every key and blank teacher, source and
        ' work-unit codes.
        pSQL += " AND ISNULL(B.bgtPlanCode, '')  = ISNULL(plnPlanCode,'')"
        pSQL += " AND ISNULL(B.bgtOutlayCode, '') = ISNULL(oulOutlayCode,'')"
        pSQL += " AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(acmBgtUnitNo,'')"
        pSQL += " AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ''"
        pSQL += " AND ISNULL(B.bgtTeaCode, '')  = ''"
        pSQL += " AND ISNULL(B.bgtBgtSourceCode, '')  = ''"
        pSQL += " AND ISNULL(B.bgtAccKind, '')  = ISNULL(acvAccKind,'')"
        pSQL += " AND ISNULL(B.bgtBizCode, '')  = ISNULL(acvBizCode,'')"
        pSQL += " )"
        pSQL += " OR"
        ' The second branch uses prefix matches. A budget row counts when its codes begin with the
        ' group's codes, and a blank group value matches anything.
        pSQL += " (1=1 "
        pSQL += " AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(acvOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))"
        pSQL += " AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(plnPlanCode,'')+'%'"
        pSQL += " AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(oulOutlayCode,'')+'%'"
        ' Unlike the '+%' prefix tests, these test the value as the whole pattern, so a blank unit
        ' or account kind matches any value, but a set value must match exactly unless it holds
        ' wildcards itself.
        pSQL += " AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(NULLIF(acmBgtUnitNo,''),'%')"
        pSQL += " AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(acvAccKind,''),'%')"
        pSQL += " AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(acvBizCode,'')+'%'"
        ' In this branch, only rows with flag '0' or '2' count. Any other flag value is skipped
        ' here.
        pSQL += " AND (ISNULL(B.bgtIndepFlag,'0')='0'"
        ' A flag-'2' row is left out when another budget row in the same group covers it at the
        ' same or a broader level. Covering means BZ's codes are prefixes of B's codes, and BZ's
        ' blank fields match anything.
        pSQL += " OR (ISNULL(B.bgtIndepFlag,'0')='2' AND NOT EXISTS"
        pSQL += " (SELECT * FROM bgtBudget BZ"
        pSQL += " WHERE(1 = 1)"
        pSQL += " AND BZ.bgtDate<='2008/12/31' "
        pSQL += " And BZ.bgtYear = 96"
        pSQL += "      AND ISNULL(BZ.bgtOutlayYear, BZ.bgtYear) = ISNULL(NULLIF(acvOutlayYear,0),ISNULL(BZ.bgtOutlayYear, BZ.bgtYear))"
        pSQL += " AND ISNULL(BZ.bgtPlanCode, '')  LIKE ISNULL(plnPlanCode,'')+'%'"
        pSQL += " AND ISNULL(BZ.bgtOutlayCode, '') LIKE ISNULL(oulOutlayCode,'')+'%'"
        pSQL += " AND ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo), '')  LIKE ISNULL(NULLIF(acmBgtUnitNo,''),'%')"
        pSQL += " AND ISNULL(BZ.bgtAccKind, '')  LIKE ISNULL(NULLIF(acvAccKind,''),'%')"
        pSQL += " AND ISNULL(BZ.bgtBizCode, '')  LIKE ISNULL(acvBizCode,'')+'%'"
        ' This stops B from counting as its own coverer, along with any row whose keys are all the
        ' same as B's.
        pSQL += " AND NOT (ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(BZ.bgtOutlayYear, BZ.bgtYear)"
        pSQL += " AND ISNULL(B.bgtPlanCode, '')  = ISNULL(BZ.bgtPlanCode,'')"
        pSQL += " AND ISNULL(B.bgtOutlayCode, '') = ISNULL(BZ.bgtOutlayCode,'')"
        pSQL += " AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')"
        pSQL += " AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')"
        pSQL += " AND ISNULL(B.bgtTeaCode, '')  = ISNULL(BZ.bgtTeaCode,'')"
        pSQL += " AND ISNULL(B.bgtBgtSourceCode, '') = ISNULL(BZ.bgtBgtSourceCode,'')"
        pSQL += " AND ISNULL(B.bgtAccKind, '')  = ISNULL(BZ.bgtAccKind,'')"
        pSQL += "                       AND ISNULL(B.bgtBizCode, '')  = ISNULL(BZ.bgtBizCode,'')"
        pSQL += "        AND ISNULL(B.bgtKind, '')  = ISNULL(BZ.bgtKind,'')"
        pSQL += " )"
        pSQL += " AND ISNULL(B.bgtKind, '')  LIKE ISNULL(NULLIF(BZ.bgtKind,''),'%')"
        pSQL += " AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(BZ.bgtOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))"
        pSQL += " AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(BZ.bgtPlanCode,'')+'%'"
        pSQL += " AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(BZ.bgtOutlayCode,'')+'%'"
        pSQL += " AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(NULLIF(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),''),'%')"
        pSQL += " AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(NULLIF(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),''),'%')"
        pSQL += "              AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(BZ.bgtTeaCode,'')+'%'"
        pSQL += "      AND ISNULL(B.bgtBgtSourceCode,'') LIKE ISNULL(NULLIF(BZ.bgtBgtSourceCode,''),'%')"
        pSQL += " AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(BZ.bgtAccKind,''),'%')"
        pSQL += " AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(BZ.bgtBizCode,'')+'%'"
        pSQL += " ))"
        pSQL += " )"
        pSQL += " )))"
        ' SUM over no matching rows gives NULL, and the concatenation then stays NULL, so a group
        ' with no budget rows shows '0;0;0'.
        pSQL += " ),'0;0;0')"
        ' These two columns come back as constant zeros from this query.
        pSQL += " AS 預算金額,0.0 AS 預備金或追加減預算金額,0.0 AS 流入流出金額"
        pSQL += "  ,ISNULL((SELECT SUM(bgtmMoney) "
        pSQL += " FROM   bgtBudget B LEFT OUTER JOIN bgtMonth BM ON B.bgtYear=BM.bgtYear AND B.bgtNo=BM.bgtNo "
        ' These filters sit in the ON clause of the LEFT JOIN. A budget row that fails them still
        ' joins, with a NULL bgtmMoney, and so adds nothing to the SUM rather than removing the
        ' row.
        pSQL += " AND ISNULL(bgtKind,'0') NOT IN ('1','2')"
        pSQL += " AND BM.bgtmMonth<=MONTH('2008/12/31')"
        pSQL += " WHERE "
        pSQL += " B.bgtDate<='2008/12/31' AND "
        pSQL += " B.bgtYear=96 AND "
        ' The matching rules here repeat the budget subquery word for word, so both subqueries
        ' pick the same budget rows for a group.
        pSQL += "  (((1=1 "
        pSQL += " AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(acvOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))"
        pSQL += " AND ISNULL(B.bgtPlanCode, '')  = ISNULL(plnPlanCode,'')"
        pSQL += " AND ISNULL(B.bgtOutlayCode, '') = ISNULL(oulOutlayCode,'')"
        pSQL += " AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(acmBgtUnitNo,'')"
        pSQL += " AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ''"
        pSQL += " AND ISNULL(B.bgtTeaCode, '')  = ''"
        pSQL += " AND ISNULL(B.bgtBgtSourceCode, '')  = ''"
        pSQL += "  AND ISNULL(B.bgtAccKind, '')  = ISNULL(acvAccKind,'')"
        pSQL += " AND ISNULL(B.bgtBizCode, '')  = ISNULL(acvBizCode,'')"
        pSQL += " )"
        pSQL += "  OR"
        pSQL += " (1=1 "
        pSQL += " AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(acvOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))"
        pSQL += " AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(plnPlanCode,'')+'%'"
        pSQL += " AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(oulOutlayCode,'')+'%'"
        pSQL += " AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(NULLIF(acmBgtUnitNo,''),'%')"
        pSQL += " AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(acvAccKind,''),'%')"
        pSQL += " AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(acvBizCode,'')+'%'"
        pSQL += " AND (ISNULL(B.bgtIndepFlag,'0')='0'"
        pSQL += " OR (ISNULL(B.bgtIndepFlag,'0')='2' AND NOT EXISTS"
        pSQL += " (SELECT * FROM bgtBudget BZ"
        pSQL += " WHERE(1 = 1)"
        pSQL += " AND BZ.bgtDate<='2008/12/31' "
        pSQL += " AND BZ.bgtYear=96 "
        pSQL += " AND ISNULL(BZ.bgtOutlayYear, BZ.bgtYear) = ISNULL(NULLIF(acvOutlayYear,0),ISNULL(BZ.bgtOutlayYear, BZ.bgtYear))"
        pSQL += " AND ISNULL(BZ.bgtPlanCode, '')  LIKE ISNULL(plnPlanCode,'')+'%'"
        pSQL += " AND ISNULL(BZ.bgtOutlayCode, '') LIKE ISNULL(oulOutlayCode,'')+'%'"
        pSQL += " AND ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo), '')  LIKE ISNULL(NULLIF(acmBgtUnitNo,''),'%')"
        pSQL += "  AND ISNULL(BZ.bgtAccKind, '')  LIKE ISNULL(NULLIF(acvAccKind,''),'%')"
        pSQL += "  AND ISNULL(BZ.bgtBizCode, '')  LIKE ISNULL(acvBizCode,'')+'%'"
        pSQL += " AND NOT (ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(BZ.bgtOutlayYear, BZ.bgtYear)"
        pSQL += "           AND ISNULL(B.bgtPlanCode, '')  = ISNULL(BZ.bgtPlanCode,'')"
        pSQL += "           AND ISNULL(B.bgtOutlayCode, '') = ISNULL(BZ.bgtOutlayCode,'')"
        pSQL += "           AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  = ISNULL(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),'')"
        pSQL += "            AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  = ISNULL(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),'')"
        pSQL += "            AND ISNULL(B.bgtTeaCode, '')  = ISNULL(BZ.bgtTeaCode,'')"
        pSQL += "            AND ISNULL(B.bgtBgtSourceCode, '') = ISNULL(BZ.bgtBgtSourceCode,'')"
        pSQL += "            AND ISNULL(B.bgtAccKind, '')  = ISNULL(BZ.bgtAccKind,'')"
        pSQL += " AND ISNULL(B.bgtBizCode, '')  = ISNULL(BZ.bgtBizCode,'')"
        pSQL += "            AND ISNULL(B.bgtKind, '')  = ISNULL(BZ.bgtKind,'')"
        pSQL += "            )"
        pSQL += "     AND ISNULL(B.bgtKind, '')  LIKE ISNULL(NULLIF(BZ.bgtKind,''),'%')"
        pSQL += "      AND ISNULL(B.bgtOutlayYear, B.bgtYear) = ISNULL(NULLIF(BZ.bgtOutlayYear,0),ISNULL(B.bgtOutlayYear, B.bgtYear))"
        pSQL += "       AND ISNULL(B.bgtPlanCode, '')  LIKE ISNULL(BZ.bgtPlanCode,'')+'%'"
        pSQL += "      AND ISNULL(B.bgtOutlayCode, '') LIKE ISNULL(BZ.bgtOutlayCode,'')+'%'"
        pSQL += "         AND ISNULL(ISNULL(B.bgtDepCode,B.bgtWorkUnitNo), '')  LIKE ISNULL(NULLIF(ISNULL(BZ.bgtDepCode,BZ.bgtWorkUnitNo),''),'%')"
        pSQL += "       AND ISNULL(ISNULL(B.bgtWorkUnitNo,B.bgtDepCode), '')  LIKE ISNULL(NULLIF(ISNULL(BZ.bgtWorkUnitNo,BZ.bgtDepCode),''),'%')"
        pSQL += "      AND ISNULL(B.bgtTeaCode, '')  LIKE ISNULL(BZ.bgtTeaCode,'')+'%'"
        pSQL += "      AND ISNULL(B.bgtBgtSourceCode,'') LIKE ISNULL(NULLIF(BZ.bgtBgtSourceCode,''),'%')"
        pSQL += "        AND ISNULL(B.bgtAccKind, '')  LIKE ISNULL(NULLIF(BZ.bgtAccKind,''),'%')"
        pSQL += "         AND ISNULL(B.bgtBizCode, '')  LIKE ISNULL(BZ.bgtBizCode,'')+'%'"
        pSQL += "     ))"
        pSQL += "   )"
        pSQL += " )))"
        ' Groups with no allocation rows get 0, not NULL.
        pSQL += " ),0) AS 累計分配數"
        ' The correlated subqueries read acvOutlayYear, plnPlanCode and the other grouping columns
        ' from this derived table, one row per group.
        pSQL += " ,* FROM ( SELECT "
        ' TOP is what lets this derived table carry its own ORDER BY in SQL Server. 100 PERCENT
        ' keeps every group, and the outer ORDER BY then sets the order returned.
        pSQL += "  TOP 100 PERCENT"
        ' Money counts as paid only when its kind is 11 or above and the voucher year equals the
        ' pay year (acpPayYear1, or acpPayYear when that is NULL). The prepay flag then sends it
        ' to 實支數 or to 暫付數.
        pSQL += " acmBgtUnitNo,acvOutlayYear,CP.plnPlanCode AS plnPlanCode,acvAccKind,acvBizCode,oulOutlayCode,SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')<>'1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END)) AS 實支數"
        pSQL += " ,SUM((CASE WHEN ISNULL(acvPrePayFlag,'0')='1' AND acvMoney_Kind>=11 AND acmYear=IsNull(acpPayYear1, acpPayYear)  THEN EV.acvMoney ELSE 0 END)) AS 暫付數"
        pSQL += " ,0.0 AS 未核銷會簽數"
        ' 會簽數 and 標餘款 split the rows between them: a row goes to 標餘款 only when ResFlag is 3 and
        ' its kind is 1 or 2, and to 會簽數 otherwise.
        pSQL += " ,SUM((CASE WHEN acvMoney_ResFlag<>3 OR acvMoney_Kind NOT IN (1,2) THEN EV.acvMoney ELSE 0 END)) AS 會簽數"
        pSQL += " ,0.0 AS 執行率,0.0 AS 可動支餘額"
        pSQL += " ,SUM((CASE WHEN acvMoney_Kind=3 THEN EV.acvMoney ELSE 0 END)) AS 決標未執行數"
        pSQL += " ,SUM((CASE WHEN acvMoney_ResFlag=3 AND acvMoney_Kind IN (1,2) THEN EV.acvMoney ELSE 0 END)) AS 標餘款"
        ' Unlike the other sums, this one adds acvAdjustMoney, and only for kind 12 in the
        ' matching pay year.
        pSQL += " ,SUM((CASE WHEN acvMoney_Kind=12 AND acmYear= IsNull(acpPayYear1, acpPayYear) THEN EV.acvAdjustMoney ELSE 0 END)) AS 繳回款"
        pSQL += " FROM ("
        ' Blanks and NULLs are made the same here, so GROUP BY and the ISNULL comparisons in the
        ' subqueries treat a missing code and an empty code alike.
        pSQL += " SELECT ISNULL(M.acmTeaCode,'') AS acmTeaCode,ISNULL(ISNULL(M.acmBgtUnitNo,M.acmWorkUnitNo),'') AS acmBgtUnitNo,ISNULL(ISNULL(M.acmWorkUnitNo,M.acmBgtUnitNo),'') AS acmWorkUnitNo"
        pSQL += " ,ISNULL(acvPlanCode,'') AS acvPlanCode,ISNULL(acvOutlayYear,0) AS acvOutlayYear,ISNULL(acvOutlayCode,'') AS acvOutlayCode"
        pSQL += " ,ISNULL(acvBgtSourceCode,'') AS acvBgtSourceCode,ISNULL(acvAccKind,'') AS acvAccKind,ISNULL(acvBizCode,'') AS acvBizCode"
        pSQL += " ,acvPrePayFlag"
        pSQL += " ,acvMoney,acvAdjustMoney,acvMoney_Kind,acvMoney_ResFlag"
        pSQL += " ,EV.acmYear,EV.acmNo"
        pSQL += " ,ISNULL(M.acmBgtKind,'0') AS acmBgtKind"
        pSQL += " ,ISNULL(acvMemo,M.acmMemo) AS acvMemo"
        pSQL += " ,EV.acvNo2,EV.acpPayYear"
        pSQL += " , EV.acpPayYear1       ,ISNULL(M.acmWordNum,'') AS acmWordNum,ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(M.acmSourWordNum,'')),M.acmWordNum),'') AS acmTopWordNum,ISNULL(ISNULL(EV.acmPayName,M.acmPayName),'') AS acmPayName"
        pSQL += " ,EV.acvNo,acvSubNo,M.acmMarkDate,EV.acmMarkDateM1,EV.acmMarkDateM2,EV.acpMarkDateP,EV.acpMarkDateP1"
        pSQL += " ,VMoney,V1Money,V2Money,PVMoney,PV1Money "
        pSQL += " ,NULL AS acvBgtYear      ,NULL AS acvBgtMonth"
        pSQL += " ,EV.acmNo1,acvNo1,acmNo2,acpPayNo,acpPayNo1,acvSubNo1"
        pSQL += " FROM  "
        pSQL += parTable & "  EV JOIN ActMain M ON M.acmYear=EV.acmYear AND M.acmNo=EV.acmNo"
        ' This join filter builds a key from the top word number (or the source, then the plain
        ' word number), a '-' and the line number (or the sub-number, or 0), and keeps only keys
        ' with a fixed prefix.
        pSQL += " AND ISNULL(ISNULL(ISNULL(NULLIF(M.acmTopWordNum,''),NULLIF(acmSourWordNum,'')),M.acmWordNum),'')+'-'+LTRIM(ISNULL(ISNULL(acvNo,acvSubNo),0)) LIKE '09605742%' "
        pSQL += " WHERE(EV.acmYear = 96)"
        pSQL += " ) EV"
        pSQL += " LEFT OUTER JOIN codPlanCode CP"
        ' A code with NULLIF turns blank into NULL, so it matches no code entry. Each nonblank
        ' plan code joins every entry whose code is its prefix, so one voucher line can fall into
        ' several plan-code groups.
        pSQL += " ON  NULLIF(EV.acvPlanCode,'') LIKE CP.plnPlanCode+'%'"
        ' Code entries are versioned by outlay year, so a line with outlay year 0 finds only
        ' entries whose version is 0.
        pSQL += " AND CP.codCodeVer=EV.acvOutlayYear"
        pSQL += " LEFT OUTER JOIN codOutlayCode CU"
        pSQL += " ON  NULLIF(EV.acvOutlayCode,'') LIKE CU.oulOutlayCode+'%'"
        pSQL += " AND CU.codCodeVer=EV.acvOutlayYear"
        ' Grouping by the joined codes, not the voucher's own codes, rolls lines up to the code
        ' entry they matched.
        pSQL += " GROUP BY acmBgtUnitNo,acvOutlayYear,CP.plnPlanCode,acvAccKind,acvBizCode,oulOutlayCode"
        ' Groups with no matching outlay entry get a NULL MAX, the BETWEEN is unknown, and the
        ' group is dropped. Only groups whose outlay level range includes 1 stay.
        pSQL += " HAVING      (( (1 BETWEEN MAX(CU.oulLevel)  AND MAX(ISNULL(CU.oulLevelEnd,CU.oulLevel ))) "
        pSQL += " ) ) "
        pSQL += " AND "
        ' For example, a line whose plan code matches entries at levels 1, 3 and 5 makes three
        ' groups, and only the level-5 group passes this test.
        pSQL += " ((  (5 BETWEEN MIN(CP.plnLevel) AND MAX(ISNULL(CP.plnLevelEnd,CP.plnLevel))) "
        pSQL += " )"
        pSQL += " )"
        pSQL += " ORDER BY acmBgtUnitNo,acvOutlayYear,CP.plnPlanCode,acvAccKind,acvBizCode,oulOutlayCode) EV "
        ' Blank plan or outlay codes are swapped for 'zzzzzz' only for sorting, which places them
        ' after ordinary codes; the values returned are not changed.
        pSQL += " ORDER BY acmBgtUnitNo,acvOutlayYear,(CASE WHEN plnPlanCode='' THEN 'zzzzzz' ELSE plnPlanCode END),acvAccKind,acvBizCode,(CASE WHEN oulOutlayCode='' THEN 'zzzzzz' ELSE oulOutlayCode END)"
        ' The finished text is run as it stands, and the rows come back with the grouping columns,
        ' the sums and the subquery columns.
        Return MsDbFun.GetDbTable(pSQL)
    End Function

End Class
