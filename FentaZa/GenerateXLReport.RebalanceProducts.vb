' Recomputes each product's closing stock quantity and value by adding up stock transactions due
' after a given date and combining those sums with the product's stored stock quantity and average
' cost. It puts a primary key on ProductPart so transactions can be matched with Rows.Find, and
' clears the key again when done. An optional area filter is cut out of the caller's WHERE text
' and narrows both the query and the transfer handling. Progress goes out through the shared Args
' object and the Report_Progress event. Failures inside the Try return the table with its name
' prefixed by "!".
Option Compare Text
Imports GemBox.Spreadsheet
Imports System.Web

Partial Public Class GenerateXLReport
    Function RebalanceProducts(ByVal dxDate As String, ByVal dbLocation As String, _
                               ByVal dtProduct As DataTable, ByVal wheresql As String, _
                               ByVal formName As String, ByVal serverIP As String) As DataTable
        Dim rs As New DataTable
        Dim dt As Date = dxDate
        ' This step runs before the Try, so a duplicate or null ProductPart that makes setting the
        ' key fail throws straight to the caller instead of being reported through the table name.
        Dim pk(1) As DataColumn
        pk(0) = dtProduct.Columns("ProductPart")
        dtProduct.PrimaryKey = pk
        Args.Data = "" : Args.DataFunction = "Generating Prior Balances..." : Args.DataDuration = 0 : Args.DataSuccess = True : Args.FormName = formName
        RaiseEvent Report_Progress("FentaZa", Args)
        Try
            Dim i, cst, st, et As Integer, Sql1, pm, dPart As String
            pm = ""
            Sql1 = "Select id, trntype, part,fromarea, toarea, reference,supp,cost,price,nett, status from stktrans"
            ' In Jet syntax #...# delimits a date, and > keeps only transactions due strictly
            ' after the as-of date.
            Sql1 &= " where duedate >#" & Format(dt, "dd/MMM/yyyy") & "#"

            If wheresql > "" Then
                ' Takes the first quoted literal after prodcsgn.area as the area. For example,
                ' text "... and prodcsgn.area = 'SHOP1' and ..." gives pm = SHOP1. With fewer than
                ' two quotes after the marker, pm stays empty and no area filter applies.
                If InStr(wheresql, "prodcsgn.area") > 0 Then
                    st = InStr(wheresql, "prodcsgn.area")
                    cst = 0
                    et = 0
                    For i = st To Len(wheresql)
                        If Mid(wheresql, i, 1) = "'" Then
                            If cst = 0 Then
                                cst = i
                            Else
                                et = i
                                Exit For
                            End If
                        End If
                    Next
                    If cst > 0 And et > 0 Then
                        pm = Mid(wheresql, cst + 1, et - cst - 1)
                        Sql1 = Sql1 & " and (stktrans.fromarea = '" & pm & "' or stktrans.toarea = '" & pm & "')"
                    End If
                End If
            End If
            Sql1 &= " order by Part"
            If serverIP = "" Then
                Dim data1 As DataSet = NetObj.GetPBSData(Sql1, "stktrans", dbLocation, "", 0, False, "", "", False, "")
                ' A DataSetName starting with "!" signals failure, and it is rethrown so the Catch
                ' returns it in the table name.
                If Mid(data1.DataSetName, 1, 1) = "!" Then Throw New Exception(data1.DataSetName)
                rs = data1.Tables(0)
            Else
                ' The same SQL goes to the server as the sql parameter of a query string, and only
                ' the first returned table is used.
                Dim data1 As DataSet = NetObj.GetServerData(serverIP, "f=getpbsdatadx&sql=" & Sql1 & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false") : If Mid(data1.DataSetName, 1, 1) = "!" Then Throw New Exception(data1.DataSetName)
                rs = data1.Tables(0)
            End If

            Dim z1 As Integer
            ' The accumulators are zeroed first so that a repeated call does not add onto earlier
            ' sums.
            For z1 = 0 To dtProduct.Rows.Count - 1
                dtProduct.Rows(z1)("productfwdieqty") = 0
                dtProduct.Rows(z1)("productfwdieval") = 0
                dtProduct.Rows(z1)("productfwdgiqty") = 0
                dtProduct.Rows(z1)("productfwdgival") = 0
                dtProduct.Rows(z1)("productclosingqty") = 0
                dtProduct.Rows(z1)("productclosingqty") = 0
            Next

            For i = 0 To rs.Rows.Count - 1
                If i Mod 100 = 0 Then
                    Args.Data = i
                    If i = 0 Then
                        Args.DataFunction = "Scanning Transactions..."
                    Else
                        Args.DataFunction = "Scanning Transactions: " & Str(i)
                    End If

                    Args.DataDuration = 0 : Args.DataSuccess = True : Args.FormName = formName : RaiseEvent Report_Progress("FentaZa", Args)
                End If
                ' Appending "" turns DBNull into an empty string, so blank parts are skipped. A
                ' part with no matching product row is ignored.
                dPart = Trim(rs.Rows(i)("part") & "")
                If dPart > "" Then
                    Dim dr As DataRow = dtProduct.Rows.Find(dPart)
                    If Not IsNothing(dr) Then
                        ' For IE, TI and CC, quantity adds supp and value adds supp times cost.
                        ' For example, supp 5 at cost 2.5 adds 5 and 12.5.
                        If rs.Rows(i)("Trntype") = "IE" Or rs.Rows(i)("Trntype") = "TI" Or rs.Rows(i)("Trntype") = "CC" Then 'qty only here
                            dr("productfwdieqty") = Val(dr("productfwdieqty") & "") + Val(rs.Rows(i)("supp") & "")
                            dr("productfwdieval") = Val(dr("productfwdieval") & "") + (Val(rs.Rows(i)("supp") & "") * Val(rs.Rows(i)("cost") & ""))
                        End If
                        ' For GI, the value is supp times price, whereas for ST below it is the
                        ' stored nett amount as it stands.
                        If rs.Rows(i)("Trntype") = "GI" Then
                            dr("productfwdgiqty") = Val(dr("productfwdgiqty") & "") + Val(rs.Rows(i)("supp") & "")
                            dr("productfwdgival") = Val(dr("productfwdgival") & "") + (Val(rs.Rows(i)("supp") & "") * Val(rs.Rows(i)("price") & ""))
                        End If
                        If rs.Rows(i)("Trntype") = "ST" Then
                            dr("productfwdgiqty") = Val(dr("productfwdgiqty") & "") + Val(rs.Rows(i)("supp") & "")
                            dr("productfwdgival") = Val(dr("productfwdgival") & "") + Val(rs.Rows(i)("nett") & "") ' fwdgi will be nett if sold for zero.
                        End If

                        If pm > "" Then ' area-by stock filtering..
                            ' Only finalised BT rows count, and only when an area was found. A
                            ' move from the area subtracts from the GI totals and a move into it
                            ' adds to them, so a row whose from and to areas both match nets to
                            ' zero.
                            If rs.Rows(i)("Trntype") = "BT" And xTrim(rs.Rows(i)("Status")) = "F" Then ' in  POS stock adjusts only
                                If UCase(rs.Rows(i)("FromArea") & "") = UCase(pm) Then
                                    dr("productfwdgiqty") = Val(dr("productfwdgiqty") & "") - Val(rs.Rows(i)("supp") & "")
                                    dr("productfwdgival") = Val(dr("productfwdgival") & "") - (Val(rs.Rows(i)("supp") & "") * Val(rs.Rows(i)("price") & ""))
                                End If

                                If UCase(rs.Rows(i)("ToArea") & "") = UCase(pm) Then
                                    dr("productfwdgiqty") = Val(dr("productfwdgiqty") & "") + Val(rs.Rows(i)("supp") & "")
                                    dr("productfwdgival") = Val(dr("productfwdgival") & "") + (Val(rs.Rows(i)("supp") & "") * Val(rs.Rows(i)("price") & ""))
                                End If
                            End If
                        End If
                    Else
                    End If
                End If
            Next i
            Dim z3 As Integer
            For z3 = 0 To dtProduct.Rows.Count - 1
                ' Closing quantity is the stock quantity plus IE minus GI. For example, instk 10,
                ' fwdie 4 and fwdgi 3 give 11. With avecost 2, fwdieval 8 and fwdgival 6, the
                ' value is 20 + 8 - 6 = 22. When an area is set, prodcsgninstkqty takes the place
                ' of productinstkqty.
                If pm = "" Then
                    dtProduct.Rows(z3)("productclosingqty") = Val(dtProduct.Rows(z3)("productinstkqty") & "") + Val(dtProduct.Rows(z3)("productfwdieqty") & "") - Val(dtProduct.Rows(z3)("productfwdgiqty") & "")
                    dtProduct.Rows(z3)("productclosingval") = Val(dtProduct.Rows(z3)("productinstkqty") & "") * Val(dtProduct.Rows(z3)("productavecost") & "") + Val(dtProduct.Rows(z3)("productfwdieval") & "") - Val(dtProduct.Rows(z3)("productfwdgival") & "")

                Else
                    dtProduct.Rows(z3)("productclosingqty") = Val(dtProduct.Rows(z3)("prodcsgninstkqty") & "") + Val(dtProduct.Rows(z3)("productfwdieqty") & "") - Val(dtProduct.Rows(z3)("productfwdgiqty") & "")
                    dtProduct.Rows(z3)("productclosingval") = Val(dtProduct.Rows(z3)("prodcsgninstkqty") & "") * Val(dtProduct.Rows(z3)("productavecost") & "") + Val(dtProduct.Rows(z3)("productfwdieval") & "") - Val(dtProduct.Rows(z3)("productfwdgival") & "")

                End If
            Next
            ' Setting the key forced AllowDBNull off, so dropping the key and resetting it leaves
            ' the caller free to add or edit rows.
            dtProduct.PrimaryKey = Nothing
            dtProduct.Columns("productpart").AllowDBNull = True
            Return dtProduct
        Catch ex As Exception
            ' The rows may still hold partial sums, and the primary key may still be set.
            dtProduct.TableName = "!" & ex.Message
            Return dtProduct
        End Try
    End Function

End Class
