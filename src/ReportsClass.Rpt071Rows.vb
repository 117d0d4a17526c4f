' Turns source ledger rows into detail-ledger rows in a target DataTable. SaveData1 selects one
' catalog code's rows and adds a detail row for each, a subtotal row for each run of equal pay
' names, and one catalog total row. InsertSubTotal1 adds a parent row summing the rows whose
' DataNo is exactly two characters longer than a given prefix. The catalog total rows from
' SaveData1 carry DataNo equal to the catalog code, so they can be summed this way. Both methods
' leave a RowFilter on the DefaultView they used and may add to the per-thread grand totals.
Imports ExcelHelper
Imports ToolsFun
Imports DB.Base.BIZ
Imports DB.SystemData.DAT
Imports DB.BasicData.DAT
Imports DB.LSBAct.DAT
Imports MyLibrary.DropDown

Partial Public Class ReportsClass

    ''' <summary>
    ''' These totals are kept per thread, so requests running at once do not mix them; they
    ''' only grow here, and only when parTotalFlag is True.
    ''' </summary>
    <ThreadStatic> Private Shared dblMyTotalPay As Double
    <ThreadStatic> Private Shared dblMyTotalKeep As Double
    <ThreadStatic> Private Shared dblMyTotalAll As Double
    <ThreadStatic> Private Shared dblMyTotalReturn As Double

    '明細帳-經額外函數
    Shared Function SaveData1(parDT As DataTable, ByRef parAimDT As DataTable, parCatalogNo As String, parCatalogName As String, Optional ByVal parTotalFlag As Boolean = False) As DataTable

        Dim myRow As DataRow
        Dim p As Integer

        Dim dblSumPay As Double = 0 '每類總和
        Dim dblSumKeep As Double = 0 '每類總和
        Dim dblSumTotal As Double = 0 '每類總和
        Dim dblSumReturn As Double = 0 '每類總和

        '取CSV裡的主類別連同子類別
        Dim strFilter As String

        ' Null codes compare as empty strings, and the match is exact, so child codes are not
        ' picked up here. The filter, and the sort below, remain on parDT's DefaultView after
        ' return.
        strFilter += "  IsNull(acmSubsidyCode,'') =  '" & parCatalogNo & "'"


        Dim dv As DataView = parDT.DefaultView
        dv.RowFilter = strFilter
        ' Sorting brings equal pay names together, so the change test in the loop closes each
        ' group exactly once.
        dv.Sort = "AcmPayName"

        Dim strPayName As String = ""
        Dim dblLastPay, dblLastKeep, dblLastTotal, dblLastReturn As Double
        Dim IndexNo As Integer
        Dim StrIndentText As String = "" '縮格字串

        ' The code length sets the indent: 2 characters gives none, 4 gives two full-width spaces
        ' and 6 gives three plus one half-width space. Odd lengths give a non-whole value such as
        ' 1.5, which matches no branch and so gets no indent.
        Dim IndexSreachCount As Double = Len(parCatalogNo) / 2
        If IndexSreachCount = 1 Then
        ElseIf IndexSreachCount = 2 Then
            StrIndentText = "　　"
        ElseIf IndexSreachCount = 3 Then
            StrIndentText = "　　　 "
        End If

        For p = 0 To dv.Count - 1


            ' This writes the indent into the source row itself, so the view and parDT keep the
            ' changed name.
            dv(p)("acmPayName") = StrIndentText & dv(p)("acmPayName") & ""

            ' The subtotal for the previous group is written before the current row's amounts are
            ' added below, so it holds only that group. For sorted names A, A, B it is emitted at
            ' p = 2 and covers the two A rows.
            If strPayName <> dv(p)("acmPayName") & "" And p > 0 Then

                myRow = parAimDT.NewRow

                IndexNo += 1
                ' IndexNo is raised before formatting, so the first number issued is IndexNo + 1 =
                ' 2. For catalog "01" that gives "01002", with Format padding to three digits.
                myRow("DataNo") = parCatalogNo & Format(IndexNo + 1, "00#")

                If dv.Count > 0 Then
                    myRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(dv(0)("acmYear")) & "年度"
                Else
                    myRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear(Nothing, 0)) & "年度"
                End If


                myRow("OulName") = StrIndentText & "小計"
                myRow("Pay") = dblLastPay
                myRow("KeepMoney") = dblLastKeep
                myRow("TotalMoney") = dblLastTotal
                myRow("ReturnMoney") = dblLastReturn

                ' Subtotals are appended at the end while detail rows go to the top, so the two
                ' kinds end up apart in parAimDT.
                parAimDT.Rows.Add(myRow)

                dblLastPay = 0
                dblLastKeep = 0
                dblLastTotal = 0
                dblLastReturn = 0
                strPayName = dv(p)("acmPayName") & ""
            Else
                strPayName = dv(p)("acmPayName") & ""
            End If


            ' Appending & "" turns DBNull into an empty string, and Val then yields 0, so blank
            ' amounts add nothing.
            dblLastPay += Val(dv(p)("已撥數") & "")
            dblLastKeep += Val(dv(p)("保留金額") & "")
            dblLastTotal += Val(dv(p)("已撥數") & "") + Val(dv(p)("保留金額") & "")
            dblLastReturn += Val(dv(p)("繳回款") & "")

            dblSumPay += Val(dv(p)("已撥數") & "")
            dblSumKeep += Val(dv(p)("保留金額") & "")
            dblSumTotal += Val(dv(p)("已撥數") & "") + Val(dv(p)("保留金額") & "")
            dblSumReturn += Val(dv(p)("繳回款") & "")

            myRow = parAimDT.NewRow
            IndexNo += 1
            myRow("DataNo") = parCatalogNo & Format(IndexNo + 1, "00#")
            myRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(dv(p)("acmYear")) & "年度"
            If IsDBNull(dv(p)("acmPayName")) Then
                myRow("OulName") = ""
            Else
                myRow("OulName") = dv(p)("acmPayName") & ""
            End If
            myRow("Memo") = dv(p)("摘要")
            myRow("PlanName") = dv(p)("工作計畫")
            myRow("Pay") = Val(dv(p)("已撥數") & "")
            myRow("KeepMoney") = dv(p)("保留金額")
            ' Val also turns a null KeepMoney into 0 here, even though the cell above holds the
            ' raw value.
            myRow("TotalMoney") = Val(myRow("Pay") & "") + Val(myRow("KeepMoney") & "")
            myRow("ReturnMoney") = Val(dv(p)("繳回款") & "")
            myRow("MarkDate") = dv(p)("acmMarkDate") '動支日期
            myRow("ReturnDate") = dv(p)("繳回日期")
            ' Each detail row is inserted at index 0, so detail rows end up in reverse of the
            ' sorted order.
            parAimDT.Rows.InsertAt(myRow, 0)

            ' Closes the final group, which otherwise never meets a name change.
            If p = dv.Count - 1 Then

                myRow = parAimDT.NewRow

                IndexNo += 1
                myRow("DataNo") = parCatalogNo & Format(IndexNo + 1, "00#")

                If dv.Count > 0 Then
                    myRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(dv(0)("acmYear")) & "年度"
                Else
                    myRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear(Nothing, 0)) & "年度"
                End If


                myRow("OulName") = StrIndentText & "小計"
                myRow("Pay") = dblLastPay
                myRow("KeepMoney") = dblLastKeep
                myRow("TotalMoney") = dblLastTotal
                myRow("ReturnMoney") = dblLastReturn

                parAimDT.Rows.Add(myRow)

                dblLastPay = 0
                dblLastKeep = 0
                dblLastTotal = 0
                dblLastReturn = 0
                strPayName = dv(p)("acmPayName") & ""


            End If

        Next

        '秀本類小計
        myRow = parAimDT.NewRow

        myRow("DataNo") = parCatalogNo
        If dv.Count > 0 Then
            myRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(dv(0)("acmYear")) & "年度"
        Else
            myRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear(Nothing, 0)) & "年度"
        End If

        myRow("OulName") = parCatalogName
        myRow("Pay") = dblSumPay
        myRow("KeepMoney") = dblSumKeep
        myRow("TotalMoney") = dblSumTotal
        myRow("ReturnMoney") = dblSumReturn
        ' The catalog total goes to the very top and carries the bare catalog code as DataNo,
        ' which InsertSubTotal1 can later match.
        parAimDT.Rows.InsertAt(myRow, 0)

        dv = Nothing

        ' Only calls with the flag set add to the per-thread grand totals; reset is done
        ' elsewhere.
        If parTotalFlag = True Then
            dblMyTotalPay = dblMyTotalPay + dblSumPay
            dblMyTotalKeep = dblMyTotalKeep + dblSumKeep
            dblMyTotalAll = dblMyTotalAll + dblSumTotal
            dblMyTotalReturn = dblMyTotalReturn + dblSumReturn
        End If

        Return parAimDT
    End Function

    '明細帳-加入小計行
    Shared Function InsertSubTotal1(ByVal parDataNo As String, ByVal parAimDT As DataTable, ByVal parCatalogNo As String, ByVal parCatalogName As String, Optional ByVal parTotalFlag As Boolean = False) As DataTable
        Dim myRow As DataRow
        Dim i As Integer

        Dim dblSumPay As Double = 0 '每類總和
        Dim dblSumKeep As Double = 0 '每類總和
        Dim dblSumTotal As Double = 0 '每類總和
        Dim dblSumReturn As Double = 0 '每類總和

        Dim strFilter As String
        ' Selects only direct children. For "01" it matches "0101" but not "01" itself or "01002".
        ' Concatenating onto the unset string just gives the text. The filter stays on
        ' parAimDT.DefaultView after return.
        strFilter += " DataNo Like '" & parDataNo & "%' And Len(DataNo)=Len('" & parDataNo & "')+2" '算自己及子項
        parAimDT.DefaultView.RowFilter = strFilter
        Dim dv As DataView = parAimDT.DefaultView
        For i = 0 To dv.Count - 1
            dblSumPay += Val(dv(i)("Pay") & "")
            dblSumKeep += Val(dv(i)("KeepMoney") & "")
            dblSumTotal += Val(dv(i)("TotalMoney") & "")
            dblSumReturn += Val(dv(i)("ReturnMoney") & "")

        Next
        myRow = parAimDT.NewRow
        myRow("DataNo") = parCatalogNo

        ' The date is copied from the first matched child. With no children the sums stay 0 and
        ' the current working year is used.
        If parAimDT.DefaultView.Count > 0 Then
            myRow("DataDate") = dv(0)("DataDate")
        Else
            myRow("DataDate") = "中華民國" & BaseBiz.WNumToCNum(WebDateFun.GetWorkCYear(Nothing, 0)) & "年度"
        End If

        myRow("OulName") = parCatalogName
        myRow("Pay") = dblSumPay
        myRow("KeepMoney") = dblSumKeep
        myRow("TotalMoney") = dblSumTotal
        myRow("ReturnMoney") = dblSumReturn
        ' Inserting at 0 places the parent above rows that are already there; called again for a
        ' higher level, it stacks headers in the order of the calls.
        parAimDT.Rows.InsertAt(myRow, 0)
        dv = Nothing

        If parTotalFlag = True Then
            dblMyTotalPay = dblMyTotalPay + dblSumPay
            dblMyTotalKeep = dblMyTotalKeep + dblSumKeep
            dblMyTotalAll = dblMyTotalAll + dblSumTotal
            dblMyTotalReturn = dblMyTotalReturn + dblSumReturn
        End If

        Return parAimDT
    End Function

End Class
