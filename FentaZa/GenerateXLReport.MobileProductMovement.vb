Option Compare Text
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class GenerateXLReport


    ''' <summary>
    ''' Produces a product-movement spreadsheet for one location over a date range, optionally
    ''' restricted to one or more consignment areas. It reads the location name, each product's
    ''' InStkQty and the stock transactions due on or after the start date from the remote server
    ''' through NetObj. Each transaction is added to a per-product bucket by type, split by whether
    ''' its day is within the range or after its end. Opening and closing quantities are derived
    ''' from InStkQty and those buckets, and one row per product plus a totals row goes to
    ''' exportDStoXLS.
    ''' </summary>
    Function mobile_report2(ByVal dateFrom As String, ByVal dateTo As String, ByVal csgnArea As String, ByVal activeOnly As Boolean, ByVal dbLcn As String, serverIP As String) As Xitem
        Dim dr1, dr2 As DataRow
        Dim ds1, ds2 As DataSet
        Dim dt1 As DataTable
        Dim maxDate As Date
        Dim strSQL, sDate, eDate, sDateU As String
        Dim dateU As Date
        Dim dt2 As DataTable
        Dim dv1 As DataView
        Dim trnType, strData, inputParms, inputFields As String
        Dim hasdata As Boolean

        Dim rptTitle As String = "Product Movement"
        Dim csgnLoc As String = ""
        Dim csgnName As String = ""
        Dim reportDesc As String = ""
        Dim xi As New Xitem
        Dim TotActualTotStk, TotActualLocStk, TotSOH, ProjLine4Wings, PurchaseQty, PurchaseVal, Gap As Double
        Dim vLastMonthActual As Boolean

        strData = ""
        dt1 = New DataTable
        hasdata = False

        ' activeOnly is turned into text and compared case-insensitively, so only True sets
        ' hasdata; hasdata later decides whether all-zero product rows are dropped.
        If LCase(Trim("" & activeOnly)) = "true" Then
            hasdata = True
        End If

        sDate = Format(CDate(dateFrom), "dd/MMM/yyyy").ToString
        sDateU = Format(CDate(dateTo), "dd/MMM/yyyy").ToString
        ' dateU keeps only the day of dateTo, so the range test further down compares whole days.
        dateU = CDate(Format(CDate(dateTo), "dd/MMM/yyyy").ToString)
        csgnLoc = csgnArea

        'GET FROM/TO LOCATION NAME
        strSQL = "Select Name, pbsdate from info"
        inputParms = "f=getpbsdatadx&sql=" & strSQL & "&lcn=" & dbLcn & "&db=pbs.mdb" & _
                "&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
        inputFields = inputParms
        strData = NetObj.GetServerDataDX(serverIP, inputFields)
        dt1 = NetObj.CreateTypedDataTableFromDX(strData)
        If dt1.Rows.Count > 0 Then
            ' The Name of the first info row becomes the name passed to the export; if info
            ' returns no rows, the name and the report description both stay empty.
            csgnName = dt1.Rows(0).Item("Name")
            csgnLoc = ""
            reportDesc = "Date Range: " & sDate & " - " & sDateU
            ' Only an area text that sorts after "." under the text comparison counts as a given
            ' area, so it is added to the description.
            If csgnArea > "." Then
                reportDesc = reportDesc & "  Csgn: " & csgnArea
            End If
        End If

        ds1 = New DataSet
        ' The same area test is used here and for the transaction query, so the product list and
        ' the transactions are always filtered the same way.
        If csgnArea > "." Then
            ' A comma marks a list of areas, and extendCsgnArea builds that condition against the
            ' "area" column; a single area is matched directly, with embedded quotes doubled.
            If InStr(csgnArea, ",") > 0 Then
                strSQL = "Select distinct Part, InStkQty from ProdCsgn where part > '.' "
                strSQL = strSQL & " and " & extendCsgnArea(csgnArea, "area")
                strSQL = strSQL & " order by part"
            Else
                strSQL = "Select distinct Part, InStkQty from ProdCsgn where part > '.' and area = '" & Replace(csgnArea, "'", "''") & "' order by part"
            End If
        Else
            strSQL = "Select distinct Part, InStkQty from Product where part > '.' order by part"
        End If
        inputParms = "f=getpbsdatadx&sql=" & fnWeb(strSQL) & "&lcn=" & dbLcn & "&db=pbs.mdb" & _
            "&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
        inputFields = inputParms
        ds1 = NetObj.GetServerData(serverIP, inputFields)

        ds2 = New DataSet
        ' Only transactions due on or after the start date are fetched; there is no upper bound,
        ' so later transactions also arrive and are sent to the FWD buckets below.
        strSQL = "Select Part, trntype, Duedate, Supp from stktrans where part > '.' and duedate >=#" & sDate & "# "
        If csgnArea > "." Then
            If InStr(csgnArea, ",") > 0 Then
                strSQL = strSQL & " and " & extendCsgnArea(csgnArea, "fromarea")
            Else
                strSQL = strSQL & "and fromarea = '" & Replace(csgnArea, "'", "''") & "' "
            End If
        End If
        strSQL = strSQL & " order by part, duedate "

        inputParms = "f=getpbsdatadx&sql=" & fnWeb(strSQL) & "&lcn=" & dbLcn & "&db=pbs.mdb" & _
            "&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
        inputFields = inputParms
        ds2 = NetObj.GetServerData(serverIP, inputFields)

        'add the field initial, final, balance and changes '
        ds1.Tables.Item(0).Columns.Add("Initial", System.Type.GetType("System.Double"))
        ds1.Tables.Item(0).Columns.Add("Final", System.Type.GetType("System.Double"))
        ds1.Tables.Item(0).Columns.Add("Balance", System.Type.GetType("System.Double"))
        ds1.Tables.Item(0).Columns.Add("Changes", System.Type.GetType("System.Double"))

        ds1.Tables.Item(0).Columns.Add("IE", System.Type.GetType("System.Double"))
        ds1.Tables.Item(0).Columns.Add("GI", System.Type.GetType("System.Double"))
        ds1.Tables.Item(0).Columns.Add("ST", System.Type.GetType("System.Double"))
        ds1.Tables.Item(0).Columns.Add("BT", System.Type.GetType("System.Double"))
        ds1.Tables.Item(0).Columns.Add("BF", System.Type.GetType("System.Double"))
        ds1.Tables.Item(0).Columns.Add("FWDIE", System.Type.GetType("System.Double"))
        ds1.Tables.Item(0).Columns.Add("FWDGI", System.Type.GetType("System.Double"))
        ds1.Tables.Item(0).Columns.Add("FWDST", System.Type.GetType("System.Double"))
        ds1.Tables.Item(0).Columns.Add("FWDBT", System.Type.GetType("System.Double"))
        ds1.Tables.Item(0).Columns.Add("FWDBF", System.Type.GetType("System.Double"))


        dv1 = New DataView
        dv1.Table = ds1.Tables.Item(0)
        trnType = ""
        maxDate = Nothing

        ' When the server returns no transaction table, the loop is skipped and the bucket columns
        ' stay empty.
        If ds2.Tables.Count > 0 Then
            For icnt As Integer = 0 To ds2.Tables(0).Rows.Count - 1
                dr2 = ds2.Tables(0).Rows(icnt)
                trnType = dr2.Item("trntype")
                ' Reformatting to a day drops the time, so a transaction at 14:30 on the end day
                ' still counts as within the range.
                maxDate = Format(CDate(dr2.Item("DueDate")), "dd/MMM/yyyy").ToString
                ' The filter finds the product row whose Part matches the trimmed transaction
                ' part; only the first match is updated, and transactions for parts missing from
                ' the product list are ignored.
                dv1.RowFilter = "Part = '" & Replace(xTrim(dr2.Item("Part")), "'", "''") & "'"
                If dv1.Count > 0 Then
                    If maxDate <= dateU Then
                        ' IE and TI are summed into the same bucket; any other transaction type is
                        ' not counted anywhere.
                        If trnType = "IE" Or trnType = "TI" Then
                            dv1.Item(0).Item("IE") = xVal(dv1.Item(0).Item("IE")) + xVal(dr2.Item("Supp"))
                        ElseIf trnType = "GI" Then
                            dv1.Item(0).Item("GI") = xVal(dv1.Item(0).Item("GI")) + xVal(dr2.Item("Supp"))
                        ElseIf trnType = "ST" Then
                            dv1.Item(0).Item("ST") = xVal(dv1.Item(0).Item("ST")) + xVal(dr2.Item("Supp"))
                        ElseIf trnType = "BT" Then
                            dv1.Item(0).Item("BT") = xVal(dv1.Item(0).Item("BT")) + xVal(dr2.Item("Supp"))
                        ElseIf trnType = "BF" Then
                            dv1.Item(0).Item("BF") = xVal(dv1.Item(0).Item("BF")) + xVal(dr2.Item("Supp"))
                        End If
                    Else
                        If trnType = "IE" Or trnType = "TI" Then
                            dv1.Item(0).Item("FWDIE") = xVal(dv1.Item(0).Item("FWDIE")) + xVal(dr2.Item("Supp"))
                        ElseIf trnType = "GI" Then
                            dv1.Item(0).Item("FWDGI") = xVal(dv1.Item(0).Item("FWDGI")) + xVal(dr2.Item("Supp"))
                        ElseIf trnType = "ST" Then
                            dv1.Item(0).Item("FWDST") = xVal(dv1.Item(0).Item("FWDST")) + xVal(dr2.Item("Supp"))
                        ElseIf trnType = "BT" Then
                            dv1.Item(0).Item("FWDBT") = xVal(dv1.Item(0).Item("FWDBT")) + xVal(dr2.Item("Supp"))
                        ElseIf trnType = "BF" Then
                            dv1.Item(0).Item("FWDBF") = xVal(dv1.Item(0).Item("FWDBF")) + xVal(dr2.Item("Supp"))
                        End If
                    End If
                End If
            Next
        End If
        ' The filter is cleared so that later use of the table sees every product row.
        dv1.RowFilter = ""
        For icnt As Integer = 0 To ds1.Tables.Item(0).Rows.Count - 1
            dr1 = ds1.Tables(0).Rows(icnt)
            ' Initial is InStkQty with the later movements applied as for Final, plus IE and BT
            ' minus GI, BF and ST within the range; with no later movements, for
            ' InStkQty 10, IE 3, GI 2, BT 1, BF 0 and ST 4 it is 10+3-2+1-0-4 = 8.
            dr1.Item("Initial") = xVal(dr1.Item("InStkQty")) + xVal(dr1.Item("FWDIE")) - xVal(dr1.Item("FWDGI")) + xVal(dr1.Item("FWDBT")) - xVal(dr1.Item("FWDBF")) - xVal(dr1.Item("FWDST"))
            dr1.Item("Initial") = xVal(dr1.Item("Initial")) + xVal(dr1.Item("IE"))
            dr1.Item("Initial") = xVal(dr1.Item("Initial")) - xVal(dr1.Item("GI"))
            dr1.Item("Initial") = xVal(dr1.Item("Initial")) + xVal(dr1.Item("BT"))
            dr1.Item("Initial") = xVal(dr1.Item("Initial")) - xVal(dr1.Item("BF"))
            dr1.Item("Initial") = xVal(dr1.Item("Initial")) - xVal(dr1.Item("ST"))

            ' Final starts from the same InStkQty but applies only the movements dated after the
            ' end of the range, with the same signs as Initial.
            dr1.Item("Final") = xVal(dr1.Item("InStkQty"))
            dr1.Item("Final") = xVal(dr1.Item("Final")) + xVal(dr1.Item("FWDIE"))
            dr1.Item("Final") = xVal(dr1.Item("Final")) - xVal(dr1.Item("FWDGI"))
            dr1.Item("Final") = xVal(dr1.Item("Final")) + xVal(dr1.Item("FWDBT"))
            dr1.Item("Final") = xVal(dr1.Item("Final")) - xVal(dr1.Item("FWDBF"))
            dr1.Item("Final") = xVal(dr1.Item("Final")) - xVal(dr1.Item("FWDST"))
        Next


        ' dt2 is the table handed to the export; its column order sets the spreadsheet column
        ' order, and Part must stay first because the formatting below treats column 0
        ' differently.
        dt2 = New DataTable

        dt2.Columns.Add("Part", System.Type.GetType("System.String"))
        dt2.Columns.Add("Opening", System.Type.GetType("System.Double"))
        dt2.Columns.Add("Invoices", System.Type.GetType("System.Double"))
        dt2.Columns.Add("Transfers", System.Type.GetType("System.Double"))
        dt2.Columns.Add("GoodsIn", System.Type.GetType("System.Double"))
        dt2.Columns.Add("Stocktake", System.Type.GetType("System.Double"))
        dt2.Columns.Add("Closing", System.Type.GetType("System.Double"))
        dt2.Columns.Add("Balance", System.Type.GetType("System.Double"))
        dt2.Columns.Add("XLSDEF", System.Type.GetType("System.String"))

        TotActualTotStk = 0
        TotActualLocStk = 0
        ProjLine4Wings = 0
        TotSOH = 0
        PurchaseQty = 0
        PurchaseVal = 0
        Gap = 0

        vLastMonthActual = False
        ' Every product row produces one candidate output row, read from the working columns
        ' through Val so empty cells become 0.
        For Rw As Integer = 0 To ds1.Tables(0).Rows.Count - 1
            dr1 = dt2.NewRow

            dr1("Part") = ds1.Tables(0).Rows(Rw).Item("Part") & ""
            dr1("Opening") = Val(ds1.Tables(0).Rows(Rw).Item("Initial") & "")
            dr1("Invoices") = Val(ds1.Tables(0).Rows(Rw).Item("IE") & "")
            ' Transfers is BF minus BT; with BF 5 and BT 2 it shows 3.
            dr1("Transfers") = Val(ds1.Tables(0).Rows(Rw).Item("BF") & "") - Val(ds1.Tables(0).Rows(Rw).Item("BT") & "")
            dr1("GoodsIn") = Val(ds1.Tables(0).Rows(Rw).Item("GI") & "")
            dr1("Stocktake") = Val(ds1.Tables(0).Rows(Rw).Item("ST") & "")
            dr1("Closing") = Val(ds1.Tables(0).Rows(Rw).Item("Final") & "")
            ' Balance is Final minus Initial; with Final 12 and Initial 8 it shows 4.
            dr1("Balance") = Val(ds1.Tables(0).Rows(Rw).Item("Final") & "") - Val(ds1.Tables(0).Rows(Rw).Item("Initial") & "")

            ' The running totals are added before the activity check, so the totals row includes
            ' products that are left out of the sheet.
            TotActualTotStk = TotActualTotStk + Val(dr1.Item("Opening") & "")
            TotActualLocStk = TotActualLocStk + Val(dr1.Item("Invoices") & "")
            PurchaseVal = PurchaseVal + Val(dr1.Item("Transfers") & "")
            PurchaseQty = PurchaseQty + Val(dr1.Item("GoodsIn") & "")
            TotSOH = TotSOH + Val(dr1.Item("Stocktake") & "")
            Gap = Gap + Val(dr1.Item("Closing") & "")
            ProjLine4Wings = ProjLine4Wings + Val(dr1.Item("Balance") & "")

            ' exclude rows where there is no activity and opt to ignore no-activity
            vLastMonthActual = False
            ' A row counts as active when any of its seven figures is non-zero.
            If Val(dr1("Opening") & "") <> 0 Or Val(dr1("Invoices") & "") <> 0 Or Val(dr1("Transfers") & "") <> 0 Then vLastMonthActual = True
            If Val(dr1("GoodsIn") & "") <> 0 Or Val(dr1("Stocktake") & "") <> 0 Or Val(dr1("Closing") & "") <> 0 Or Val(dr1("Balance") & "") <> 0 Then vLastMonthActual = True
            ' Inactive rows are dropped only when activeOnly was True; otherwise every product is
            ' listed.
            If vLastMonthActual Or hasdata = False Then
                dt2.Rows.Add(dr1)
            End If
        Next

        ' The totals row is always added last, even when no product rows were kept.
        dr1 = dt2.NewRow

        dr1("Part") = "Total"
        dr1("Opening") = TotActualTotStk
        dr1("Invoices") = TotActualLocStk
        dr1("Transfers") = PurchaseVal
        dr1("GoodsIn") = PurchaseQty
        dr1("Stocktake") = TotSOH
        dr1("Closing") = Gap
        dr1("Balance") = ProjLine4Wings


        ' Only the totals row sets XLSDEF; the product rows leave it empty.
        dr1("XLSDEF") = "G:"
        dt2.Rows.Add(dr1)

        'extended properties'
        dt2.Columns(0).ExtendedProperties.Add("ExcelBorder", "BorderRight")
        dt2.Columns(0).ExtendedProperties.Add("ExcelWidth", "5000")
        ' The loop runs from column 1 to the end, so it also gives the XLSDEF column the numeric
        ' format, width, border and alignment.
        For ix As Integer = 1 To dt2.Columns.Count - 1
            dt2.Columns(ix).ExtendedProperties.Add("ExcelWidth", "2500")
            dt2.Columns(ix).ExtendedProperties.Add("ExcelFormat", "#")
            dt2.Columns(ix).ExtendedProperties.Add("ExcelBorder", "BorderRight")
            dt2.Columns(ix).ExtendedProperties.Add("ExcelAlignment", "Center")
        Next
        ' The title, location name, an empty text, the date and area description and 2 go to
        ' exportDStoXLS, and its Xitem is returned unchanged.
        xi = exportDStoXLS(dt2, rptTitle, csgnName, "", reportDesc, 2)

        Return xi

    End Function

End Class
