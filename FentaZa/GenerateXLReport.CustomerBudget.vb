' Spreads each customer's annual budget across twelve month columns and sets it against actual
' monthly sales, writing the results into the caller's customer DataTable. Company settings
' (PbsDate, year-end month and the monthly Budget(n) percentages) are read first, either directly
' or through a server request, and they fix the first month of the window: the start of the
' financial year, or the month after PbsDate for a rolling 12 months. CustGrph sales from that
' month onward are added into a1..a12 by primary-key lookup, after which b1..b12 receive the
' budget share, v1..v12 the difference, and the Total and TotalYTD columns the sums. String
' comparisons such as grpby > "" are case-insensitive under Option Compare Text.
Option Compare Text

Imports System.Web
Imports PeachOnlineServer.NetObj
Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Returns dtCustomer itself, changed in place; on any exception its TableName is set to "!"
    ''' plus the message, so callers must check that prefix rather than catch.
    ''' </summary>
    Public Function GenerateCustomerBudget(ByVal summaryOnly As Boolean, ByVal grpbyfld As String, ByVal grpbyfld2 As String, ByVal whereSQL As String, ByVal dbLocation As String, ByVal dtCustomer As DataTable, ByVal formName As String, ByVal serverIP As String, ByVal rolling12MthYN As Boolean) As DataTable
        Dim dtBudget As New DataTable
        Args.Data = ""
        Args.DataFunction = "Generating Report..."
        Args.DataDuration = 0
        Args.DataSuccess = True
        Args.FormName = formName
        RaiseEvent Report_Progress("FentaZa", Args)
        Try
            Dim Ds As DataSet
            Dim dtData As DataTable
            Dim dtPBSInfo As DataTable
            Dim vsql As String
            Dim startYr As Integer
            Dim i As Integer, xi As Integer, xk As Integer
            Dim dte As Date
            Dim xFieldVal As String
            Dim row As DataRow
            Dim yr1, mth1, no As Integer
            Dim grpby As String, grpby2 As String
            Dim pBud As Double, pTotBud As Double, pAct As Double, pTotAct As Double, pVar As Double, pTotVar As Double
            Dim mnthVar As Double, rc As Integer
            Dim YearEndMth As Integer
            Dim col As New colDetails
            Dim rowParent As DataRow
            Dim StartMth As Integer
            Dim FieldTo As String
            Dim FieldFrom As String
            Dim FieldVal As String
            Dim FieldNo As String
            Dim FieldNoTo As String
            Dim KeyArray() As Object
            Dim StartMth1 As Integer
            Dim EndMth1 As Integer
            Dim QuarterYr As Integer
            Dim BudFormulaVal() As Single
            Dim dtInfo1 As DataTable
            Dim strSQL As String
            Dim strSQL1 As String
            ' Both settings queries take the direct path when serverIP is empty and otherwise pass
            ' the SQL to GetServerData inside an &-separated parameter string.
            strSQL1 = "Select Name, PbsDate,YearEndMth from Info,PBSInfo"
            If serverIP = "" Then
                dtInfo1 = GetPBSData(strSQL1, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                strSQL1 = "f=getpbsdatadx&sql=" & strSQL1 & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtInfo1 = GetServerData(serverIP, strSQL1).Tables(0)
            End If
            If dtInfo1.Rows.Count = 0 Then
                Throw New ArgumentException("Info Data Not found...")
            End If
            strSQL = "Select * from PbsInfo"
            If serverIP = "" Then
                dtPBSInfo = GetPBSData(strSQL, "PBSInfo", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                strSQL = "f=getpbsdatadx&sql=" & strSQL & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtPBSInfo = GetServerData(serverIP, strSQL).Tables(0)
            End If
            If dtPBSInfo.Rows.Count = 0 Then
                Throw New ArgumentException("PBSInfo Data Not found...")
            End If
            ' Slots 1..12 hold each financial month's share of the annual budget; slot 0 is
            ' unused. A stored Budget(3) of 10 gives 0.10, and a zero or empty entry falls back to
            ' an even 1/12.
            ReDim BudFormulaVal(12)
            For rc = 1 To 12
                Dim strBud As String = "Budget(" & Trim(Str(rc)) & ")"
                If Val(dtPBSInfo.Rows(0)(strBud) & "") <> 0 Then
                    BudFormulaVal(rc) = Val(dtPBSInfo.Rows(0)(strBud) & "") / 100
                Else
                    BudFormulaVal(rc) = 1 / 12
                End If
            Next
            grpby = ""
            grpby2 = ""
            ' Grouping fields are ignored unless summaryOnly is set, so a detail report is always
            ' keyed by customer code.
            If summaryOnly = True Then
                If grpbyfld > "" Then grpby = grpbyfld
                If grpbyfld2 > "" Then grpby2 = grpbyfld2
            End If
            dte = dtInfo1.Rows(0)("PbsDate")
            YearEndMth = Val(dtInfo1.Rows(0)("YearEndMth") & "")
            If YearEndMth = 0 Then YearEndMth = 6
            For i = 0 To dtCustomer.Rows.Count - 1
                If grpby = "" Then
                    ' A blank key is given Chr(31) so the key column holds a non-empty value
                    ' before it becomes the primary key.
                    If xTrim(dtCustomer.Rows(i)("CustomerCustCode")) = "" Then dtCustomer.Rows(i)("CustomerCustCode") = Chr(31)
                    If Asc(dtCustomer.Rows(i)("CustomerCustCode") & "") = 32 Then
                        dtCustomer.Rows(i)("CustomerCustCode") = " "c
                    End If
                End If
                If grpby > "" Then
                    If xTrim(dtCustomer.Rows(i)(grpby.Replace(".", ""))) = "" Then dtCustomer.Rows(i)(grpby.Replace(".", "")) = Chr(31)
                End If
                If grpby2 > "" Then
                    If xTrim(dtCustomer.Rows(i)(grpby2.Replace(".", ""))) = "" Then dtCustomer.Rows(i)(grpby2.Replace(".", "")) = Chr(31)
                End If
            Next
            ' Dropping the "formula_" prefix exposes the a/b/v month columns and the total columns
            ' under the plain names used below.
            For xi = 0 To dtCustomer.Columns.Count - 1
                dtCustomer.Columns(xi).ColumnName = dtCustomer.Columns(xi).ColumnName.Replace("formula_", "")
            Next
            ReDim KeyArray(0)
            If grpby = "" And grpby2 = "" Then
                dtCustomer.PrimaryKey = New DataColumn() {dtCustomer.Columns("CustomerCustCode")}
            End If
            If grpby > "" And grpby2 = "" Then
                dtCustomer.PrimaryKey = New DataColumn() {dtCustomer.Columns(grpby.Replace(".", ""))}
            End If
            If grpby > "" And grpby2 > "" Then
                dtCustomer.PrimaryKey = New DataColumn() {dtCustomer.Columns(grpby.Replace(".", "")), dtCustomer.Columns(grpby2.Replace(".", ""))}
            End If
            ' Window start for a financial year: with YearEndMth 6 and PbsDate in March 2024,
            ' StartMth is 7 and startYr is 2023, so month 1 is July 2023. A year-end of 12 makes
            ' the window start in January of PbsDate's year.
            StartMth = YearEndMth + 1
            startYr = Year(dte)
            If Month(dte) <= YearEndMth Then
                startYr = Year(dte) - 1
            End If

            If StartMth > 12 Then
                StartMth = 1
                startYr = Year(dte)
            End If
            ' CHECK IF ROLLING 12Mths is required 
            If rolling12MthYN = True Then
                startYr = Year(dte) - 1    ' current year less 1
                StartMth = Month(dte) + 1
                If StartMth > 12 Then
                    startYr = startYr + 1
                    StartMth = 1
                End If
            End If
            ' create xfield from Sales
            xFieldVal = ""
            If grpby = "" Then
                xFieldVal = "Select custgrph.custcode,custgrph.month,custgrph.year,custgrph.salesval from CustGrph "
            End If
            If grpby > "" And grpby2 = "" Then
                xFieldVal = "Select " & grpby & ",custgrph.custcode,custgrph.month,custgrph.year,custgrph.salesval from CustGrph "
            End If
            If grpby > "" And grpby2 > "" Then
                xFieldVal = "Select " & grpby & "," & grpby2 & ",custgrph.custcode,custgrph.month,custgrph.year,custgrph.salesval from CustGrph "
            End If
            xFieldVal = xFieldVal & " inner join customer on customer.custcode=custgrph.custcode "
            xFieldVal = xFieldVal & " where  CustGrph.CustCode >'.' "
            If whereSQL > "" Then
                xFieldVal = xFieldVal & " and " & whereSQL & "  "
            End If
            ' Year*12+Month turns a month into one comparable number, so only sales on or after
            ' the window start are fetched.
            xFieldVal = xFieldVal & " and (CustGrph.Year*12 + CustGrph.Month) >=(" & Str(startYr) & "*12+" & Str(StartMth) & ") "
            xFieldVal = xFieldVal & " order by CustGrph.CustCode,CustGrph.Year,CustGrph.Month"
            If serverIP = "" Then
                Ds = GetPBSData(xFieldVal, "CustGrph", dbLocation, "", 0, False, "", "", False, "")
            Else
                ' The SQL is embedded in an &-separated request string, so "<" and "&" are swapped
                ' for "`" and "^" before it is sent.
                xFieldVal = xFieldVal.Replace("<", "`").Replace("&", "^")
                vsql = "f=getpbsdatadx&sql=" & xFieldVal & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                Ds = GetServerData(serverIP, vsql)
            End If
            ' A DataSetName beginning with "!" carries an error message in place of data.
            If Mid(Ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(Ds.DataSetName)
            End If
            dtData = Ds.Tables(0)
            For xi = 0 To dtData.Rows.Count - 1
                row = dtData.Rows(xi)
                ' The lookup key is built to match the primary key chosen above: the customer
                ' code, or one or two group values with the "customer." prefix removed.
                If grpby = "" And grpby2 = "" Then
                    KeyArray(0) = row("CustCode") & ""
                End If
                If grpby > "" And grpby2 = "" Then
                    KeyArray(0) = row(grpby.Replace("customer.", "")) & ""
                End If
                If grpby > "" And grpby2 > "" Then
                    ReDim KeyArray(1)
                    KeyArray(0) = row(grpby.Replace("customer.", "")) & ""
                    KeyArray(1) = row(grpby2.Replace("customer.", "")) & ""
                End If
                Dim Drow As DataRow = dtCustomer.Rows.Find(KeyArray)
                If Not IsNothing(Drow) Then
                    mth1 = row("Month")
                    yr1 = row("Year")
                    ' Month offset from the window start: with a July 2023 start, a September 2023
                    ' row gives 2, and the value goes into a3. Sales that land past the last month
                    ' column are skipped by the Contains check.
                    no = (mth1 + (yr1 * 12)) - (StartMth + (startYr * 12)) ' month no to insert acts and subsequent month calcs
                    FieldTo = "a" & Trim(Str(no + 1))
                    FieldFrom = "b" & Trim(Str(no + 1))
                    FieldVal = "v" & Trim(Str(no + 1))
                    If dtCustomer.Columns.Contains(FieldTo) Then
                        Drow(FieldTo) = Val(Drow(FieldTo) & "") + Val(row("SalesVal") & "")
                        Drow(FieldTo) = Math.Round(Drow(FieldTo), 0)
                    End If
                End If
                ' A progress event fires every 100 rows, starting with row 0.
                If xi Mod 100 = 0 Then
                    Args.Data = xi
                    Args.DataFunction = "Generating Customer Budget :   " & Str(xi)
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If
            Next
            StartMth1 = 0
            EndMth1 = 0
            pBud = 0 : pAct = 0 : mnthVar = 0 : pVar = 0
            pTotBud = 0 : pTotAct = 0 : pTotVar = 0
            ' StartMth1 is the month number of PbsDate within the window: March 2024 against a
            ' July 2023 start gives 9, so the YTD totals cover months 1..9. A rolling window
            ' always ends at PbsDate, so it is 12 there.
            StartMth1 = Month(dte) + (Year(dte) * 12) - (StartMth + (startYr * 12)) + 1
            If rolling12MthYN = True Then StartMth1 = 12
            QuarterYr = 1
            ' In a rolling window, QuarterYr marks where the current financial year begins. With
            ' YearEndMth 6, PbsDate in March gives (6-3)+1=4, and column 4 is July; PbsDate in
            ' September gives 12-3+1=10, and column 10 is July again.
            If rolling12MthYN = True Then
                If Month(dte) > YearEndMth Then
                    QuarterYr = 12 - (Month(dte) - YearEndMth) + 1
                Else
                    QuarterYr = (YearEndMth - Month(dte)) + 1
                End If
            End If
            For xi = 0 To dtCustomer.Rows.Count - 1
                pBud = 0 : pAct = 0 : mnthVar = 0
                pTotBud = 0 : pTotBud = 0 : pTotAct = 0 : pTotVar = 0
                rc = 0  'reset every customer
                rowParent = dtCustomer.Rows(xi)
                For xk = 1 To 12
                    FieldNo = "a" & Trim(Str(xk))
                    FieldNoTo = "b" & Trim(Str(xk))
                    FieldVal = "v" & Trim(Str(xk))
                    ' rc maps each window column to its financial-year month so that the right
                    ' Budget(n) share is used. With YearEndMth 6 and PbsDate in March, column 1
                    ' (April) gives (-3+1+11) Mod 12 + 1 = 10. Once the offset passes 12, rc
                    ' counts on from its last value and wraps from 12 to 1, so with PbsDate in
                    ' September columns 10..12 get 1..3.
                    If rolling12MthYN = True Then
                        If Month(dte) - YearEndMth + xk > 12 Then
                            If rc >= 12 Then
                                rc = 0
                            End If
                            rc = rc + 1
                        Else
                            rc = (Month(dte) - YearEndMth + xk + 11) Mod 12 + 1
                        End If
                    Else
                        rc = xk
                    End If
                    '----------------------------------------- work out the Budget
                    'BudFormula returns the percent. of the adjustment to be applied to each month.
                    rowParent(FieldNoTo) = Val(rowParent(FieldNoTo) & "") + (Val(rowParent("CustomerBudget") & "") * BudFormulaVal(rc))
                    ' The budget share is added to any value already in the b column and then
                    ' rounded to whole units.
                    rowParent(FieldNoTo) = Math.Round(rowParent(FieldNoTo), 0)
                    '------------------------------------ calc variance (a - b)
                    mnthVar = Val(rowParent(FieldNo) & "") - Val(rowParent(FieldNoTo) & "")
                    rowParent(FieldVal) = (mnthVar)
                    pBud = pBud + rowParent(FieldNo)
                    pAct = pAct + rowParent(FieldNoTo)
                    ' Only columns from QuarterYr through StartMth1 count toward the YTD totals.
                    ' The variance is written again here, though it holds the same value as above.
                    If xk >= QuarterYr And xk <= StartMth1 Then
                        pTotBud = pTotBud + rowParent(FieldNo)
                        pTotAct = pTotAct + rowParent(FieldNoTo)
                        mnthVar = Val(rowParent(FieldNo) & "") - Val(rowParent(FieldNoTo) & "")
                        rowParent(FieldVal) = (mnthVar)
                    End If
                Next
                ' The Total columns cover all twelve months, while the TotalYTD columns cover only
                ' the YTD range.
                rowParent.Item("aTotalYTD") = pTotBud
                rowParent.Item("bTotalYTD") = pTotAct
                rowParent.Item("vTotalYTD") = pTotBud - pTotAct
                rowParent.Item("aTotal") = pBud
                rowParent.Item("bTotal") = pAct
                rowParent.Item("vTotal") = pBud - pAct
                ' The annual budget now lives only in the b columns, so the source figure is
                ' cleared.
                rowParent.Item("CustomerBudget") = 0
            Next

            ' In a rolling report the "Total Year" heading becomes "Total 12Mths", and every other
            ' property of that column is carried over unchanged.
            If rolling12MthYN = True Then
                For i = 0 To colArray.Count - 1
                    If colArray(i).Text = "Total Year" Then
                        col.Text = "Total 12Mths"
                        col.Field = colArray(i).Field
                        col.Width = colArray(i).Width
                        col.Total = colArray(i).Total
                        col.Format = colArray(i).Format
                        col.Border = colArray(i).Border
                        col.Formula = colArray(i).Formula
                        col.RowNumber = colArray(i).RowNumber
                        col.OrgFormula = colArray(i).OrgFormula
                        colArray.RemoveAt(i)
                        colArray.Insert(i, col)
                        Exit For
                    End If
                Next
            End If
            ' The key is cleared and the leading key columns accept nulls again so the returned
            ' table is no longer bound by the lookup constraints.
            dtCustomer.PrimaryKey = Nothing
            dtCustomer.Columns(0).AllowDBNull = True
            If grpby > "" Then dtCustomer.Columns(1).AllowDBNull = True
            If grpby2 > "" Then dtCustomer.Columns(2).AllowDBNull = True
            Return dtCustomer
        Catch ex As Exception
            ' The "!" prefix follows the same error convention that is checked on DataSetName
            ' above.
            dtCustomer.TableName = "!" & ex.Message
            Return dtCustomer
        End Try
    End Function

End Class
