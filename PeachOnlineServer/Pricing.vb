' Customer prices for a table of parts (NetObj.GetCustomerPricingDT): the price level of the customer, or of the
' customer it prices as, future prices from their start date, the customer's special (F8) price from CustPrce (by part,
' else a discount by subgroup or group), current promotions unless the customer takes none, and the quantity breaks
' (PQtyN:PriceN) the product's cheaper levels give.
Friend Module CustomerPricing

    ''' <summary>
    ''' Works on dt in place, one row per part in its Part column, and returns dt with Taxcode,
    ''' CustomerPrice, F8Price, PricingLevels and CustomerPart filled. Any failure returns an empty
    ''' table named "!" plus the message.
    ''' </summary>
    Function PriceTable(ByVal dt As DataTable, ByVal DBLocation As String, ByVal CustCode As String, ByVal ServerIP As String,
                        ByVal PricingDate As String, ByVal FuturePricing As Boolean) As DataTable
        Try
            ' With a server address the whole table is priced remotely, with the rebate, promo and
            ' F8-only flags sent as false. The remote first table is returned in place of dt.
            If ServerIP > "" Then
                Dim ds As DataSet = GetServerData(ServerIP, "f=getcustomerpricingdx&dxproduct=" & fnWeb(CreateDXFromDataTable(dt)) & "&lcn=" & DBLocation &
                    "&custcode=" & CustCode & "&rebate=false&promoyn=false&F8Only=false&ServerIP=&showQtyPriceYN=false&PricingDate=" & PricingDate & "&FuturePricing=" & FuturePricing)
                ' A "!" DataSetName is rethrown, so the catch below turns it into the "!" table
                ' name.
                If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(Mid(ds.DataSetName, 2))
                Return ds.Tables(0)
            End If
            ' Lookup always returns one row per key, with a blank UID when the customer is
            ' missing, so the UID is tested rather than the row count.
            Dim cust As DataRow = Lookup(DBLocation, "Customer", "CustCode", "", {"PriceLvl", "PriceAs", "NoPromo"}, {CustCode}).Rows(0)
            If Trim(cust("UID") & "") = "" Then Throw New Exception("Customer not found")
            Dim lvlRow As DataRow = cust
            ' A PriceAs customer that isn't found has a blank PriceLvl, which Val makes 0 and the
            ' check below makes level 1.
            If Trim(cust("PriceAs") & "") > "" Then lvlRow = Lookup(DBLocation, "Customer", "CustCode", "", {"PriceLvl"}, {Trim(cust("PriceAs"))}).Rows(0)
            Dim lvl As Integer = CInt(Val(lvlRow("PriceLvl") & ""))
            ' Any level outside 1 to 6 falls back to 1; for example, 0 or 9 both become 1.
            If lvl < 1 Or lvl > 6 Then lvl = 1
            Dim onDate As Date = Today
            If IsDate(PricingDate) Then onDate = CDate(PricingDate)

            ' Specials are read for both the customer and its PriceAs code, or for the customer
            ' code twice when there is no PriceAs, so rows of either can match.
            Dim specials As DataTable = Query("select * from custprce where custcode = ? or custcode = ?", "CustPrce", DBLocation, "pbs.mdb", 0, CustCode, If(Trim(cust("PriceAs") & "") > "", Trim(cust("PriceAs")), CustCode))
            Dim flds As New List(Of String)({"TaxCode", "GrpCode", "SubGroup", "ProStDate", "ProFinDate", "FutStartDt"})
            For n As Integer = 1 To 6
                flds.AddRange({"Price" & n, "Promo" & n, "Future" & n, "PQty" & n})
            Next
            Dim parts As New List(Of String)
            For Each r As DataRow In dt.Rows
                parts.Add(Trim(r("Part") & ""))
            Next
            ' Lookup keeps the key order, so prod row i is the product for dt row i, which the
            ' loop below relies on.
            Dim prod As DataTable = Lookup(DBLocation, "Product", "Part", "", flds.ToArray, parts.ToArray)

            For Each c As String In {"Taxcode", "PricingLevels", "CustomerPart"}
                If Not dt.Columns.Contains(c) Then dt.Columns.Add(c, GetType(String))
            Next
            For Each c As String In {"CustomerPrice", "F8Price"}
                If Not dt.Columns.Contains(c) Then dt.Columns.Add(c, GetType(Double))
            Next
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim p As DataRow = prod.Rows(i), r As DataRow = dt.Rows(i)
                Dim price As Double = Val(p("Price" & lvl) & "")
                ' A zero price at the customer's level falls back to Price1.
                If price = 0 Then price = Val(p("Price1") & "")
                ' The future price replaces the price when future pricing is asked for or its
                ' start date is on or before the pricing date, but only when it is positive.
                If (FuturePricing Or (IsDate(p("FutStartDt")) AndAlso CDate(p("FutStartDt")) <= onDate)) And Val(p("Future" & lvl) & "") > 0 Then price = Val(p("Future" & lvl) & "")
                Dim f8 As Double = 0, custPart As String = ""
                ' Keys are tried in the order Part, SubGroup, Group, and the f8 = 0 test keeps the
                ' first match. Subgroup and group specials only count in rows whose Part is empty.
                For Each k As String In {"Part", "SubGroup", "Group"}
                    Dim key As String = Trim(p(If(k = "Group", "GrpCode", k)) & "")
                    Dim sp() As DataRow = specials.Select("[" & k & "] = '" & key.Replace("'", "''") & "'" & If(k = "Part", "", " and Part = ''"))
                    If f8 = 0 And key > "" And sp.Length > 0 Then
                        ' A part special with a positive Price uses that price. Otherwise Disc is
                        ' a percentage off the price so far: price 200 with Disc 15 gives 200 * 85
                        ' / 100 = 170.00.
                        f8 = If(k = "Part" And Val(sp(0)("Price") & "") > 0, Val(sp(0)("Price") & ""), Math.Round(price * (100 - Val(sp(0)("Disc") & "")) / 100, 2))
                        If k = "Part" Then custPart = Trim(sp(0)("CustomerPart") & "")
                    End If
                Next
                ' A special that works out to 0 counts as none.
                If f8 > 0 Then price = f8
                Dim promo As Double = Val(p("Promo" & lvl) & "")
                ' A promotion applies only if the customer's NoPromo isn't set, the promo is
                ' positive and below the price so far, and the pricing date falls within its start
                ' and finish dates, both inclusive.
                If Not fnTrue(cust("NoPromo")) And promo > 0 And promo < price And IsDate(p("ProStDate")) And IsDate(p("ProFinDate")) Then
                    If CDate(p("ProStDate")) <= onDate And CDate(p("ProFinDate")) >= onDate Then price = promo
                End If
                Dim breaks As New List(Of String)
                ' Only higher levels give breaks, and only when cheaper than the final price:
                ' level 2, price 10, PQty4 12 and Price4 9 adds "12:9". Breaks are joined with ",
                ' ".
                For n As Integer = lvl + 1 To 6
                    Dim q As Double = Val(p("PQty" & n) & ""), pn As Double = Val(p("Price" & n) & "")
                    If q > 0 And pn > 0 And pn < price Then breaks.Add(q & ":" & pn)
                Next
                r("Taxcode") = Trim(p("TaxCode") & "")
                r("CustomerPrice") = price
                r("F8Price") = f8
                r("PricingLevels") = String.Join(", ", breaks)
                r("CustomerPart") = custPart
            Next
            Return dt
        Catch ex As Exception
            ' The error travels in the table name; callers test its first character for "!".
            Return New DataTable("!" & ex.Message)
        End Try
    End Function

    ' The Access engine's rows for sql, its ? marks taken in order from args (extra args are left unused).
    Function Query(ByVal sql As String, ByVal table As String, ByVal lcn As String, ByVal db As String, ByVal maxRecs As Integer, ByVal ParamArray args() As Object) As DataTable
        ' Counts the ? marks and binds that many args, so two marks with three args drop the
        ' third.
        Dim n As Integer = sql.Count(Function(ch) ch = "?"c)
        Return AccessEngine.AccessDatabase.Fill(DbFile(lcn, db), sql, table, maxRecs, args.Take(n).ToArray)
    End Function

    ' One row per key, in order, with the named columns filled from the table (blank UID when not found).
    Function Lookup(ByVal DBLocation As String, ByVal table As String, ByVal key1 As String, ByVal key2 As String,
                    ByVal fields() As String, ByVal keys1() As String, Optional ByVal keys2() As String = Nothing) As DataTable
        ' Builds a one-table DataSet of keys, one row per key with empty UID and field columns,
        ' for GetXDS to fill from Pbs.mdb under DBLocation.
        Dim ds As New DataSet
        Dim t As DataTable = ds.Tables.Add(table)
        t.Columns.Add("UID", GetType(String))
        t.Columns.Add(key1, GetType(String))
        If key2 > "" Then t.Columns.Add(key2, GetType(String))
        For Each f As String In fields
            If Not t.Columns.Contains(f) Then t.Columns.Add(f, GetType(String))
        Next
        For i As Integer = 0 To keys1.Length - 1
            Dim r As DataRow = t.NewRow
            r(key1) = keys1(i)
            ' When key2 is given, keys2 must be at least as long as keys1.
            If key2 > "" Then r(key2) = keys2(i)
            t.Rows.Add(r)
        Next
        ds = GetXDS(ds, DBLocation & "\Pbs.mdb", table, key1, key2)
        ' An error from GetXDS, named with a leading "!", becomes an exception for the caller's
        ' catch.
        If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(Mid(ds.DataSetName, 2))
        Return ds.Tables(0)
    End Function

End Module
