Option Compare Text

Imports FentaZa.CRM
Imports FentaZa.AuditSystem.TableUpdates
Imports FentaZa.stockController
Imports FentaZa.pbsExchangeRates
Imports FentaZa.pbsReportingDB
Imports FentaZa.includeFuncs.getPrdPrice_

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Turns each ledger row's period amounts into a fraction of its category total and returns the
    ''' same DataTable. It changes nothing unless rptExtraOptions has the form "rptDiff:vsDiff" and
    ''' vsDiff is true. CBool throws on parts that are not Boolean or numeric text.
    ''' </summary>
    Public Function calcProfitLossPerc(ByVal dt As DataTable, ByVal rptExtraOptions As String) As DataTable
        Dim dr As DataRow
        Dim glledgerType As String
        Dim comments As String
        Dim rptDiff As Boolean, vsDiff As Boolean
        Dim dy As Integer
        Dim pColIdxLY As Integer
        Dim pColIdxLMTD As Integer
        Dim pColIdxYTD As Integer
        Dim pColIdxMTD As Integer

        If InStr(rptExtraOptions, ":") > 0 Then
            rptDiff = CBool(rptExtraOptions.Split(":")(0))
            vsDiff = CBool(rptExtraOptions.Split(":")(1))
            ' With "False:True", only Formula_gply and Formula_gpytd are set, with year-to-date
            ' read from total index 5. With "True:True", the year-to-date index moves to 7 and
            ' both month-to-date columns are also set.
            If vsDiff Then
                pColIdxLY = 1
                pColIdxYTD = 5
                If rptDiff Then pColIdxYTD = 7
                pColIdxLMTD = 3
                pColIdxMTD = 9

                dy = 0
                glledgerType = ""
                comments = ""

                For dy = 0 To dt.Rows.Count - 1
                    dr = dt.Rows(dy)
                    ' Option Compare Text makes the string tests below case-insensitive, so
                    ' "income" also matches "Income".
                    glledgerType = xTrim(dr("gledgertype"))
                    comments = xTrim(dr("comments"))
                    If glledgerType = "Income" Then 'Profit Formula1
                        ' For example, Formula_ly 2500 with GLINTotal(1) = 10000 stores 0.25.
                        ' Because "/" divides Doubles, a zero total stores Infinity or NaN and
                        ' raises no exception.
                        dr("Formula_gply") = xVal(dr("Formula_ly")) / GLINTotal(pColIdxLY)
                        dr("Formula_gpytd") = xVal(dr("Formula_ytd")) / GLINTotal(pColIdxYTD)
                        If rptDiff Then
                            dr("Formula_gplmtd") = xVal(dr("Formula_LMTD")) / GLINTotal(pColIdxLMTD)
                            dr("Formula_gpmtd") = xVal(dr("Formula_MTD")) / GLINTotal(pColIdxMTD)
                        End If
                    End If
                    If glledgerType = "Direct Expenses" Then 'Profit Formula1
                        dr("Formula_gply") = xVal(dr("Formula_ly")) / GLDETotal(pColIdxLY)
                        dr("Formula_gpytd") = xVal(dr("Formula_ytd")) / GLDETotal(pColIdxYTD)
                        If rptDiff Then
                            dr("Formula_gplmtd") = xVal(dr("Formula_LMTD")) / GLDETotal(pColIdxLMTD)
                            dr("Formula_gpmtd") = xVal(dr("Formula_MTD")) / GLDETotal(pColIdxMTD)
                        End If
                    End If
                    If glledgerType = "Overhead Expenses" Then 'Profit Formula1
                        dr("Formula_gply") = xVal(dr("Formula_ly")) / GLOETotal(pColIdxLY)
                        dr("Formula_gpytd") = xVal(dr("Formula_ytd")) / GLOETotal(pColIdxYTD)
                        If rptDiff Then
                            dr("Formula_gplmtd") = xVal(dr("Formula_LMTD")) / GLOETotal(pColIdxLMTD)
                            dr("Formula_gpmtd") = xVal(dr("Formula_MTD")) / GLOETotal(pColIdxMTD)
                        End If
                    End If
                    ' Gross and nett profit totals are measured against income, so they come out
                    ' as margins. This test runs last, so it overwrites any value a ledger-type
                    ' branch set on the same row.
                    If (comments = "T:Gross Profit") Or (comments = "T:Nett Profit") Then
                        dr("Formula_gply") = xVal(dr("Formula_ly")) / GLINTotal(pColIdxLY)    'ly
                        dr("Formula_gpytd") = xVal(dr("Formula_ytd")) / GLINTotal(pColIdxYTD)    'ytd
                        If rptDiff Then
                            dr("Formula_gplmtd") = xVal(dr("Formula_LMTD")) / GLINTotal(pColIdxLMTD)    'lmtd
                            dr("Formula_gpmtd") = xVal(dr("Formula_MTD")) / GLINTotal(pColIdxMTD)    'mtd
                        End If
                    End If
                Next
            End If
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Maps a grouping column to a readable caption taken from row rwCnt, which must be a valid row
    ''' index. Each test below reassigns gPaths, and any later block that matches overwrites vs. The
    ''' result is an empty string when no name matches or the source column is absent.
    ''' </summary>
    Public Function getGroupCaption(ByVal dt As DataTable, ByVal rwCnt As Integer, ByVal columnName As String) As String
        Dim vs As String = ""
        Dim x As String
        Dim gPaths As Boolean = LCase(columnName) = "part" Or LCase(columnName) = "kitcode" Or LCase(columnName) = "kitpart"
        If gPaths Then 'stock
            ' The first description column present wins: product, then stock transaction, then kit
            ' product.
            If dt.Columns.Contains("productdescr") Then
                vs = xTrim(dt.Rows(rwCnt)("productdescr"))
            ElseIf dt.Columns.Contains("stktransdescr") Then
                vs = xTrim(dt.Rows(rwCnt)("stktransdescr"))
            ElseIf dt.Columns.Contains("kitproductdescr") Then
                vs = xTrim(dt.Rows(rwCnt)("kitproductdescr"))
            End If
        End If
        gPaths = LCase(columnName) = "custcode" Or LCase(columnName) = "customer"
        If gPaths Then
            If dt.Columns.Contains("customername") Then vs = xTrim(dt.Rows(rwCnt)("customername"))
        End If
        gPaths = LCase(columnName) = "suppcode" Or LCase(columnName) = "prefsupp"
        If gPaths Then
            If dt.Columns.Contains("suppliername") Then vs = xTrim(dt.Rows(rwCnt)("suppliername"))
        End If
        gPaths = LCase(columnName) = "grpcode"
        If gPaths Then
            If dt.Columns.Contains("groupname") Then vs = xTrim(dt.Rows(rwCnt)("groupname"))
        End If
        ' Group and subgroup columns both read the same groupname column.
        gPaths = LCase(columnName) = "subgroup"
        If gPaths Then
            If dt.Columns.Contains("groupname") Then vs = xTrim(dt.Rows(rwCnt)("groupname"))
        End If
        gPaths = LCase(columnName) = "salesman"
        If gPaths Then
            If dt.Columns.Contains("salesmanname") Then vs = xTrim(dt.Rows(rwCnt)("salesmanname"))
        End If
        gPaths = LCase(columnName) = "glcode"
        If gPaths Then
            If dt.Columns.Contains("gledgername") Then vs = xTrim(dt.Rows(rwCnt)("gledgername"))
        End If
        gPaths = LCase(columnName) = "uncode" Or LCase(columnName) = "dgcode"
        If gPaths Then
            If dt.Columns.Contains("dnggoodsdescription") Then vs = xTrim(dt.Rows(rwCnt)("dnggoodsdescription"))
        End If
        ' These captions are fixed labels, not values read from the row.
        If reportType = "G" Then
            gPaths = LCase(columnName) = "batch"
            If gPaths Then vs = "Batch"
            gPaths = LCase(columnName) = "bankctrl"
            If gPaths Then vs = "Bank Control"
            gPaths = LCase(columnName) = "division"
            If gPaths Then vs = "Division"
        End If
        gPaths = LCase(columnName) = "enteredfrom"
        If gPaths Then
            gPaths = dt.Columns.Contains("pbstransenteredfrom")
            If gPaths Then
                ' Each code test resets gPaths before its assignment, so at most one label
                ' applies. A code outside this list leaves vs empty.
                x = UCase(xTrim(dt.Rows(rwCnt)("pbstransenteredfrom"))) : gPaths = x = "WI" : If gPaths Then vs = "Workshop"
                gPaths = x = "IE" : If gPaths Then vs = "Invoice"
                gPaths = x = "POS" : If gPaths Then vs = "POS Sale"
                gPaths = x = "GI" : If gPaths Then vs = "Goods In"
                gPaths = x = "BT" : If gPaths Then vs = "Branch Transfer"
                gPaths = x = "JC" : If gPaths Then vs = "Job Card"
                gPaths = x = "ST" : If gPaths Then vs = "Stocktake"
                gPaths = x = "CO" : If gPaths Then vs = "Customer Order"
                gPaths = x = "SO" : If gPaths Then vs = "Supplier Order"
                gPaths = x = "BO" : If gPaths Then vs = "Backorder"
                gPaths = x = "KM" : If gPaths Then vs = "Kit Manufacture"
                gPaths = x = "CC" : If gPaths Then vs = "Customer Consignment"
                gPaths = x = "SC" : If gPaths Then vs = "Supplier Consignment"
            End If
        End If
        ' A column named "code" is captioned with the mechanic's name, and only when the
        ' mechanicname column exists.
        gPaths = LCase(columnName) = "code"
        If gPaths Then
            If dt.Columns.Contains("mechanicname") Then vs = xTrim(dt.Rows(rwCnt)("mechanicname"))
        End If
        gPaths = LCase(columnName) = "brand"
        If gPaths Then
            If dt.Columns.Contains("brandname") Then vs = xTrim(dt.Rows(rwCnt)("brandname"))
        End If
        Return vs
    End Function
End Class
