' The product reads PeachAPI asks for as DX text: details for a list of parts, a multi-search, one product's
' tables, the lines of a transaction, and the mobile user login.
Partial Public Class PeachOnlineServer

    ''' <summary>
    ''' These product columns are looked up on every details request; extra fields asked for are
    ''' appended after them.
    ''' </summary>
    Private Const DetailFields As String = "Descr,BarCode,GrpCode,SubGroup,TaxCode,Price1,Price2,Price3,Price4,Price5,Price6,CurrCost,LastCost,AveCost,UnitQty,PackSize,Markup,PrefSupp,InStkQty,CustOrdQty,SuppOrdQty,BkOrdQty,Location,MinLvlQty,MaxLvlQty,picturefile"
    ''' <summary>
    ''' With a WHArea, these stock columns are overwritten from the area's ProdCsgn row.
    ''' </summary>
    Private Const AreaFields As String = "InStkQty,CustOrdQty,SuppOrdQty,BkOrdQty,Location,MinLvlQty,MaxLvlQty"

    Public Function GetCustomerPricingDTObj(ByVal values() As Object) As DataTable
        ' Slot 0 passes through unchanged; every other slot goes through Arg, so a short array
        ' gives empty strings and fnTrue of an empty string.
        Return GetCustomerPricingDT(values(0), Arg(values, 1), Arg(values, 2), fnTrue(Arg(values, 3)), fnTrue(Arg(values, 4)), fnTrue(Arg(values, 5)),
                                    Arg(values, 6), fnTrue(Arg(values, 7)), Arg(values, 8), fnTrue(Arg(values, 9)))
    End Function

    ' values: parts DX (Part first or named, Qty, anything else passed through), WHArea, CustCode, SuppCode, DBLocation,
    ' rebate, extra product fields, pricing date, future pricing, alternate supplier. One row per part, in order; the
    ' product's picturefile is always a column, and each extra field a column under the name asked (PictureFile too).
    Public Function GetProductDetailsDXObj(ByVal values() As Object) As String
        Try
            ' ReadDX accepts the parts DX with or without its leading count cell.
            Dim dtIn As DataTable = ReadDX(Arg(values, 0))
            Dim area As String = Arg(values, 1), cust As String = Arg(values, 2), lcn As String = Arg(values, 4)
            Dim supp As String = Arg(values, 3)
            ' The alternate supplier in slot 9 is used only when SuppCode is blank.
            If supp = "" Then supp = Arg(values, 9)
            ' A blank WHArea passes; a given one must exist as a row of csgnarea.
            If Not AreaExists(lcn, area) Then Throw New Exception("Invalid WHArea")
            ' The part column is the one named Part, else the first column.
            Dim partCol As String = If(dtIn.Columns.Contains("Part"), "Part", dtIn.Columns(0).ColumnName)
            Dim flds As New List(Of String)(DetailFields.Split(","c))
            ' Each extra field must be a plain identifier, or FieldName throws. The duplicate
            ' check is case-sensitive, so PictureFile is added beside picturefile.
            For Each f As String In Arg(values, 6).Split(","c)
                If Trim(f) > "" AndAlso Not flds.Contains(Trim(f)) Then flds.Add(FieldName(f))
            Next
            Dim parts As New List(Of String)
            For Each r As DataRow In dtIn.Rows
                parts.Add(Trim(r(partCol) & ""))
            Next
            Dim prod As DataTable = Lookup(lcn, "Product", "Part", "", flds.ToArray, parts.ToArray)

            Dim dt As New DataTable("Product")
            ' Output columns are UID, Part and Descr first, then the input's own columns except
            ' the part column, then the looked-up fields and the computed ones.
            For Each c As String In {"UID", "Part", "Descr"}
                dt.Columns.Add(c)
            Next
            For Each c As DataColumn In dtIn.Columns
                If c.ColumnName <> partCol And Not dt.Columns.Contains(c.ColumnName) Then dt.Columns.Add(c.ColumnName)
            Next
            For Each c As String In flds.Concat({"OrderQty", "SuppPart", "SuppCost", "SuppFOB", "Price", "CustomerPrice", "PricingLevels"})
                ' DataTable finds columns ignoring case, so a field that differs only in case from
                ' an existing column is added as its own column under the name asked.
                If Not dt.Columns.Contains(c) OrElse dt.Columns(c).ColumnName <> c Then dt.Columns.Add(c)
            Next
            For i As Integer = 0 To dtIn.Rows.Count - 1
                Dim r As DataRow = dt.NewRow
                For Each c As DataColumn In dtIn.Columns
                    ' Input cells are copied by column name; Part and OrderQty are set after this.
                    r(c.ColumnName) = dtIn.Rows(i)(c)
                Next
                ' The trimmed part replaces the input's part value.
                r("Part") = parts(i)
                If dtIn.Columns.Contains("Qty") Then r("OrderQty") = dtIn.Rows(i)("Qty")
                dt.Rows.Add(r)
            Next
            ' dt and prod were both built in parts order, so CopyCols can pair their rows by
            ' index.
            CopyCols(dt, prod, flds.Concat({"UID"}))
            ' Price starts as Price1 and is replaced by CustomerPrice when a customer is given.
            CopyCols(dt, prod, {"Price1"}, "Price")
            ' A blank UID means the part wasn't found in Product.
            For Each r As DataRow In dt.Select("IsNull(UID, '') = ''")
                r("Descr") = "Not Found"
            Next
            ' ProdCsgn is keyed by Part and Area, with the area repeated once per part so both key
            ' arrays have the same length.
            If area > "" Then CopyCols(dt, Lookup(lcn, "ProdCsgn", "Part", "Area", AreaFields.Split(","c), parts.ToArray, Enumerable.Repeat(area, parts.Count).ToArray), AreaFields.Split(","c))
            ' ProdAlt is keyed by the product part (SuppProd) and the supplier code.
            If supp > "" Then CopyCols(dt, Lookup(lcn, "ProdAlt", "SuppProd", "SuppCode", {"SuppPart", "SuppCost", "SuppFOB"}, parts.ToArray, Enumerable.Repeat(supp, parts.Count).ToArray), {"SuppPart", "SuppCost", "SuppFOB"})
            If cust > "" Then
                ' Pricing gets a copy holding only the Part column, so the columns PriceTable adds
                ' don't land on dt. The empty server address keeps pricing local.
                Dim prc As DataTable = PriceTable(dt.DefaultView.ToTable(False, "Part"), lcn, cust, "", Arg(values, 7), fnTrue(Arg(values, 8)))
                ' A "!" table name is PriceTable's error message, returned as the result.
                If Mid(prc.TableName, 1, 1) = "!" Then Return prc.TableName
                CopyCols(dt, prc, {"CustomerPrice", "PricingLevels"})
                CopyCols(dt, prc, {"CustomerPrice"}, "Price")
            End If
            Return CreateDXFromDataTable(dt)
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ' values: search text, extra where, products/alternates/references wanted, WHArea, DBLocation, max records, CustCode,
    ' SuppCode, rebate, pricing qty, extra product fields, extra reference fields, suppress hidden, sort alternates.
    ' Five typed DX tables joined by "~~": product, alternate, reference, break, supplier.
    Public Function GetProductMultiSearchDXObj(ByVal values() As Object) As String
        Try
            Dim srch As String = Arg(values, 0), lcn As String = Arg(values, 6), area As String = Arg(values, 5)
            ' A blank or non-numeric max records value becomes 0.
            Dim cust As String = Arg(values, 8), supp As String = Arg(values, 9), maxRecs As Integer = CInt(Val(Arg(values, 7)))
            If srch = "" Then Throw New Exception("Need Search String")
            If Not AreaExists(lcn, area) Then Throw New Exception("Invalid WHArea")
            ' The extra where text is wrapped in parentheses and added to all three queries.
            Dim cond As String = If(Arg(values, 1) > "", " and (" & Arg(values, 1) & ")", "")
            Dim prodFlds As String = "product.part,product.descr,product.barcode,product.grpcode,product.subgroup,product.taxcode,product.price1,product.instkqty,product.unitqty,product.packsize,product.prefsupp"
            Dim from As String = "product"
            If area > "" Then
                prodFlds &= ",prodcsgn.instkqty as areainstkqty,prodcsgn.location as arealocation"
                ' With a WHArea, product is left joined to that area's ProdCsgn row. Its ? comes
                ' before the where clause's marks, so the area is the first argument below.
                from = "(product left join prodcsgn on (product.part = prodcsgn.part and prodcsgn.area = ?))"
            End If
            Dim sqls() As String = {
                "select " & prodFlds & ExtraFields(Arg(values, 12)) & " from " & from & " where (product.part like ? or product.descr like ?)" & cond & " order by product.part",
                "select prodalt.supppart,prodalt.suppcode,product.part,product.descr,product.price1,product.instkqty from prodalt inner join product on prodalt.suppprod = product.part where prodalt.supppart like ?" & cond & " order by prodalt.supppart",
                "select product.part,product.descr,product.oem,product.barcode,product.codefield" & ExtraFields(Arg(values, 13)) & " from product where (product.oem like ? or product.codefield like ? or product.barcode = ?)" & cond & " order by product.part"}
            Dim args As New List(Of Object())
            ' The product search matches parts starting with the text or descriptions containing
            ' it: for "AB" the patterns are AB* and *AB*.
            args.Add(If(area > "", New Object() {area, srch & "*", "*" & srch & "*"}, New Object() {srch & "*", "*" & srch & "*"}))
            args.Add(New Object() {srch & "*"})
            ' References match an OEM or code field starting with the text, or a barcode equal to
            ' it.
            args.Add(New Object() {srch & "*", srch & "*", srch})
            Dim tables As New List(Of DataTable)
            For i As Integer = 0 To 2
                ' Slots 2 to 4 choose which of the three queries run; a query not asked for gives
                ' an empty table in its place.
                tables.Add(If(fnTrue(Arg(values, 2 + i)), Query(sqls(i), "Product", lcn, "pbs.mdb", maxRecs, args(i)), New DataTable))
            Next
            Dim brk As New DataTable, sup As New DataTable
            brk.Columns.Add("Part") : brk.Columns.Add("Qty", GetType(Double)) : brk.Columns.Add("Price", GetType(Double))
            sup.Columns.Add("Part") : sup.Columns.Add("SuppCode") : sup.Columns.Add("SuppPart")
            Dim found As DataTable = tables(0)
            ' Pricing happens only when a customer is given and the product query ran, since a
            ' skipped query's table has no part column.
            If cust > "" And found.Columns.Contains("part") Then
                found = PriceTable(found, lcn, cust, "", "", False)
                If Mid(found.TableName, 1, 1) = "!" Then Return found.TableName
                For Each r As DataRow In found.Rows
                    ' Each "qty:price" item of PricingLevels becomes a break row; Val ignores the
                    ' space left after the ", " separator.
                    For Each b As String In (r("PricingLevels") & "").Split(","c)
                        If InStr(b, ":") > 0 Then brk.Rows.Add(r("part"), Val(b.Split(":"c)(0)), Val(b.Split(":"c)(1)))
                    Next
                Next
            End If
            ' Looks up the supplier's own part numbers for the found parts, repeating the supplier
            ' code once per part; parts with no SuppPart are left out.
            If supp > "" And found.Rows.Count > 0 Then
                Dim parts() As String = found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("part") & "")).ToArray
                Dim alt As DataTable = Lookup(lcn, "ProdAlt", "SuppProd", "SuppCode", {"SuppPart"}, parts, Enumerable.Repeat(supp, parts.Length).ToArray)
                For Each r As DataRow In alt.Rows
                    If Trim(r("SuppPart") & "") > "" Then sup.Rows.Add(r("SuppProd"), supp, r("SuppPart"))
                Next
            End If
            ' Always returns five tables in this order, empty ones included, so callers can split
            ' on "~~" by position.
            Return String.Join("~~", {CreateTypedDXFromDataTable(found), CreateTypedDXFromDataTable(tables(1)), CreateTypedDXFromDataTable(tables(2)), CreateTypedDXFromDataTable(brk), CreateTypedDXFromDataTable(sup)})
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ' values: fields ("[productcontrolfields]" for all; "x as y" gives a column named xasy), part, navigate, buffer,
    ' DBLocation, db, Area, ProdAlt, ProdCsgn, ProdGrph, dxUpdate, dxTable, filterSQL.
    ' Eight counted DX tables joined by "~~": product, prodalt, prodcsgn, prodgrph, prodlcn, pdf (empty), pack, kit.
    Public Function GetProductDataDXObj(ByVal values() As Object) As String
        Try
            Dim part As String = Arg(values, 1), lcn As String = Arg(values, 4), db As String = Arg(values, 5)
            Dim area As String = Arg(values, 6)
            Dim flds As New List(Of String)
            For Each f As String In Arg(values, 0).Split(","c)
                f = Trim(f)
                ' This token selects every product column.
                If f = "[productcontrolfields]" Then
                    flds.Add("product.*")
                ElseIf InStr(LCase(f), " as ") > 0 Then
                    ' For "Price1 as P" the source is Price1 and the column is named Price1asP,
                    ' because spaces are removed from the whole token.
                    Dim src As String = FieldName(Trim(Mid(f, 1, InStr(LCase(f), " as "))))
                    flds.Add("product." & src & " as " & FieldName(f.Replace(" ", "")))
                ElseIf f > "" Then
                    flds.Add("product." & FieldName(f))
                End If
            Next
            ' Unless product.* was asked for, picturefile and then part are inserted at the front
            ' when missing, so part leads the list. An aliased field doesn't count as present.
            For Each f As String In {"product.picturefile", "product.part"}
                If Not flds.Contains("product.*") And Not flds.Contains(f, StringComparer.OrdinalIgnoreCase) Then flds.Insert(0, f)
            Next
            Dim sqls As New List(Of String) From {"select " & String.Join(",", flds) & " from product where product.part = ?"}
            ' A section not asked for keeps its place as an empty table, so each of the eight
            ' slots stays at its position.
            sqls.Add(If(fnTrue(Arg(values, 7)), "select * from prodalt where suppprod = ? order by suppcode", ""))
            sqls.Add(If(fnTrue(Arg(values, 8)), "select * from prodcsgn where part = ?" & If(area > "", " and area = ?", "") & " order by area", ""))
            sqls.Add(If(fnTrue(Arg(values, 9)), "select * from prodgrph where part = ? order by [year], [month]", ""))
            sqls.Add("select * from prodlcn where part = ?")
            sqls.AddRange({"", "select * from prodpack where part = ?", "select * from kit where kitcode = ?"})
            Dim dx As New List(Of String)
            For Each sql As String In sqls
                ' Every query gets both the part and the area, but Query binds only as many as it
                ' has ? marks. So the area is used only by the ProdCsgn query, and only when one
                ' is given. All queries use the db from slot 5.
                dx.Add(CreateDXFromDataTable(If(sql > "", Query(sql, "Product", lcn, db, 0, part, area), New DataTable)))
            Next
            Return String.Join("~~", dx)
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ' values: transaction ID (CO and SO in pbo.mdb), WHArea, DBLocation, area details wanted. Counted DX of its lines
    ' with the product's fields, or "" when it has none.
    Public Function GetStktransProductDXObj(ByVal values() As Object) As String
        Try
            ' The ID is upper-cased, so the CO/SO test below ignores case.
            Dim id As String = UCase(Arg(values, 0)), area As String = Arg(values, 1), lcn As String = Arg(values, 2)
            If Not AreaExists(lcn, area) Then Throw New Exception("Invalid WHArea")
            ' IDs starting CO or SO read stktrans from pbo.mdb, and any other ID from pbs.mdb. The
            ' product columns come from a left join, so lines whose part isn't in product keep
            ' blank product fields.
            Dim db As String = If(Mid(id, 1, 2) = "CO" Or Mid(id, 1, 2) = "SO", "pbo.mdb", "pbs.mdb")
            Dim sql As String = "select s.uid, s.id, s.lne, s.part, s.[desc] as descr, s.ord, s.supp, s.price, s.nett, s.supppart, s.partslabour, " &
                "p.unitqty, p.packsize, p.weight, p.volume, p.taxcode, p.markup, p.price1, p.price2, p.price3, p.price4, p.price5, p.price6, p.barcode, p.picturefile " &
                "from stktrans as s left join pbs.product as p on s.part = p.part where s.id = ? order by s.lne"
            Dim dt As DataTable = Query(sql, "Stktrans", lcn, db, 0, id)
            ' A transaction with no lines returns an empty string rather than an empty DX.
            If dt.Rows.Count = 0 Then Return ""
            For Each c As String In {"PackingDetails", "AreaDetails", "LocationList"}
                dt.Columns.Add(c, GetType(String))
            Next
            For Each r As DataRow In dt.Rows
                ' PackingDetails is a small JSON object of the product's packing fields, built for
                ' each line.
                r("PackingDetails") = "{""UnitQty"":""" & r("unitqty") & """,""PackSize"":""" & r("packsize") & """,""Weight"":""" & r("weight") & """,""Volume"":""" & r("volume") & """}"
                ' Area details are looked up only when asked for and a WHArea is given; otherwise
                ' the column is left unset. Each line costs one or two more queries.
                If fnTrue(Arg(values, 3)) And area > "" Then r("AreaDetails") = JsonRows(Query("select * from prodcsgn where part = ? and area = ?", "ProdCsgn", lcn, "pbs.mdb", 0, r("part"), area))
                r("LocationList") = JsonRows(Query("select * from prodlcn where part = ?", "ProdLcn", lcn, "pbs.mdb", 0, r("part")))
            Next
            Return CreateDXFromDataTable(dt)
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ' values: DBLocation, user, PIN (userlist option_mobilepin). "logo~~lastapi~~DX": the modified dates (yyyyMMddHHmmss)
    ' of the company logo and of this library, and the user's other userlist rows.
    Public Function GetMobileUserPDXObj(ByVal values() As Object) As String
        Try
            Dim lcn As String = Arg(values, 0)
            ' Reads every userlist row for the user as field and value pairs.
            Dim dt As DataTable = Query("select field, [value] from userlist where username = ? order by field", "options", lcn, "pbs.mdb", 0, Arg(values, 1))
            Dim pin() As DataRow = dt.Select("field = 'option_mobilepin'")
            ' The stored PIN is trimmed and must equal the given one exactly. An empty given PIN
            ' is always refused, and so is a user with no PIN row.
            If pin.Length = 0 OrElse Trim(pin(0)("value") & "") <> Arg(values, 2) OrElse Arg(values, 2) = "" Then Return "!Invalid Username and Password"
            ' The PIN row is removed so that it is not sent back.
            dt.Rows.Remove(pin(0))
            Dim logo As String = ""
            ' logo.png wins over logo.jpg; with neither file present, the logo part is empty.
            For Each f As String In {"logo.png", "logo.jpg"}
                If logo = "" And File.Exists(lcn & "\peachonline\" & f) Then logo = Format(File.GetLastWriteTime(lcn & "\peachonline\" & f), "yyyyMMddHHmmss")
            Next
            ' CodeBase is a URI, so it is turned into a local path before the assembly file's last
            ' write time is read.
            Dim api As String = Format(File.GetLastWriteTime(New Uri(GetType(PeachOnlineServer).Assembly.CodeBase).LocalPath), "yyyyMMddHHmmss")
            Return logo & "~~" & api & "~~" & CreateDXFromDataTable(dt)
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ' Row by row, src's columns into dt's (into one column named into, when given).
    Private Sub CopyCols(ByVal dt As DataTable, ByVal src As DataTable, ByVal cols As IEnumerable(Of String), Optional ByVal into As String = "")
        ' Row i of src goes to row i of dt, so src must have at least as many rows in the same
        ' order, as Lookup and PriceTable give.
        For i As Integer = 0 To dt.Rows.Count - 1
            For Each f As String In cols
                dt.Rows(i)(If(into = "", f, into)) = src.Rows(i)(f)
            Next
        Next
    End Sub

    Private Function Arg(ByVal values() As Object, ByVal i As Integer) As String
        ' A short array, a missing slot or Nothing gives an empty string; anything else comes back
        ' as trimmed text.
        If values Is Nothing OrElse i >= values.Length OrElse values(i) Is Nothing Then Return ""
        Return Trim(values(i) & "")
    End Function

    Private Function FieldName(ByVal f As String) As String
        f = Trim(f)
        ' Only a letter or underscore followed by word characters is accepted, so "Price1" passes
        ' while "Price 1" or "a;b" throw.
        If Not Text.RegularExpressions.Regex.IsMatch(f, "^[A-Za-z_]\w*$") Then Throw New Exception("Invalid field: " & f)
        Return f
    End Function

    Private Function ExtraFields(ByVal list As String) As String
        Dim s As String = ""
        For Each f As String In list.Split(","c)
            ' For "Oem, Weight" this gives ",product.Oem,product.Weight"; blank items are skipped.
            If Trim(f) > "" Then s &= ",product." & FieldName(f)
        Next
        Return s
    End Function

    Private Function AreaExists(ByVal lcn As String, ByVal area As String) As Boolean
        ' No area means no check.
        If area = "" Then Return True
        Return Query("select area from csgnarea where area = ?", "CsgnArea", lcn, "pbs.mdb", 0, area).Rows.Count > 0
    End Function

    ' A DX table with or without the count cell that starts each row (a header starting with a count or blank has it).
    Private Function ReadDX(ByVal dx As String) As DataTable
        ' Rows are split on "~|" and cells on "~_".
        Dim rows() As String = Split(dx, "~|"), head() As String = Split(rows(0), "~_")
        ' For a header "1~_Part~_Qty" the first cell is numeric, so skip is 1 and the columns are
        ' Part and Qty.
        Dim skip As Integer = If(head(0) = "" OrElse IsNumeric(head(0)), 1, 0)
        Dim dt As New DataTable("dx")
        For c As Integer = skip To head.Length - 1
            dt.Columns.Add(head(c))
        Next
        For r As Integer = 1 To rows.Length - 1
            Dim cells() As String = Split(rows(r), "~_"), dr As DataRow = dt.NewRow
            ' Cells beyond the header are ignored, and missing ones stay empty.
            For c As Integer = skip To Math.Min(cells.Length, head.Length) - 1
                dr(c - skip) = cells(c)
            Next
            dt.Rows.Add(dr)
        Next
        Return dt
    End Function

    Private Function JsonRows(ByVal dt As DataTable) As String
        Dim rows As New List(Of String)
        For Each r As DataRow In dt.Rows
            Dim cells As New List(Of String)
            For Each c As DataColumn In dt.Columns
                ' Backslashes and quotes are escaped, and "~" becomes "-". This keeps the DX
                ' separators, which all start with "~", out of JSON placed in a DX cell. Every
                ' value comes out as a string.
                cells.Add("""" & c.ColumnName & """:""" & (r(c) & "").Replace("\", "\\").Replace("""", "\""").Replace("~", "-") & """")
            Next
            rows.Add("{" & String.Join(",", cells) & "}")
        Next
        Return "[" & String.Join(",", rows) & "]"
    End Function

End Class
