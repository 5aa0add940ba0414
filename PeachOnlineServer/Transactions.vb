' UpdateTransactionDXobj: saves a transaction PeachAPI builds (header DX "~~" lines DX, with or without the count
' cell) as pbstrans and stktrans rows under a new ID (type and the next number; pbo.mdb for CO and SO), and moves stock
' for the lines with a part. An invoice (IE) adds its UnPaid to the bill-to customer's (BillTo, else CustCode) Current
' and Total.
Partial Public Class PeachOnlineServer

    ' values: fnWeb("headerDX~~linesDX"), IE/CO/SO/GI/BT/ST, DBLocation, for ST "prodlcn~~DX" or nothing.
    ' Returns the new ID (for ST with location rows "ID~rows written"), or "!" and the message.
    Public Function UpdateTransactionDXobj(ByVal ParamArray values() As Object) As String
        Try
            ' The "^" and "`" in the sent text are turned back into "&" and "<" before splitting
            ' on "~~", so dx(0) is the header DX and dx(1), when present, the lines DX; a missing
            ' second part reads an empty string instead.
            Dim dx() As String = Arg(values, 0).Replace("^", "&").Replace("`", "<").Split({"~~"}, StringSplitOptions.None)
            Dim typ As String = UCase(Arg(values, 1)), lcn As String = Arg(values, 2)
            ' The type is checked before anything is read or written, so an unknown type changes
            ' neither database.
            If Array.IndexOf({"IE", "CO", "SO", "GI", "BT", "ST"}, typ) < 0 Then Throw New Exception("Invalid transaction type: " & typ)
            Dim hdt As DataTable = ReadDX(dx(0)), lines As DataTable = ReadDX(If(dx.Length > 1, dx(1), ""))
            ' Both tables must have rows; only the first header row is used, and every lines row
            ' becomes a Stktrans row.
            If hdt.Rows.Count = 0 Or lines.Rows.Count = 0 Then Throw New Exception("Transaction details incomplete")
            Dim h As DataRow = hdt.Rows(0)
            ' Rows and IDs for CO and SO go to pbo.mdb and for the other types to pbs.mdb, while
            ' stock and customer balances are always updated in pbs.mdb.
            Dim mdb As String = DbFile(lcn, If(typ = "CO" Or typ = "SO", "pbo.mdb", "pbs.mdb")), pbs As String = DbFile(lcn, "pbs.mdb")
            Dim day As String = Col(h, "PbsDate")
            ' A header date that does not parse falls back to the date stored in info, and then to
            ' today when that is missing or does not parse either.
            If Not IsDate(day) Then
                Dim info As DataTable = Query("select PbsDate from info", "Info", lcn, "pbs.mdb", 1)
                day = If(info.Rows.Count > 0, info.Rows(0)(0) & "", "")
            End If
            Dim onDay As Date = If(IsDate(day), CDate(day), Today)
            ' The area is CsgnList and CsgnArea joined and uppercased, e.g. "" and "north" give
            ' "NORTH"; an empty area makes Move touch only the product row.
            Dim area As String = UCase(Col(h, "CsgnList") & Col(h, "CsgnArea"))
            ' Existing IDs IE7 and IE12 give IE13; with none of this type the result is IE1.
            Dim id As String = NextID(mdb, typ)

            Dim v As Dictionary(Of String, Object) = RowValues(h)
            v("ID") = id : v("TrnType") = typ : v("Area") = area : v("Items") = lines.Rows.Count : v("Date") = onDay : v("PbsDate") = onDay
            ' DueDate is the transaction day when the header has none or it is not a date.
            If Not v.ContainsKey("DueDate") OrElse Not IsDate(v("DueDate")) Then v("DueDate") = onDay
            If Not v.ContainsKey("TransactionType") Then v("TransactionType") = typ
            ' SalesTax is copied to GST and PayMethod to PmtMethod, so whichever of the names is a
            ' Pbstrans column gets the value, since Insert drops names that are not columns.
            If v.ContainsKey("SalesTax") Then v("GST") = v("SalesTax")
            If v.ContainsKey("PayMethod") Then v("PmtMethod") = v("PayMethod")
            ' SupplierOrdNo is replaced by the number part of the new ID, but only when the header
            ' already carries that field.
            If v.ContainsKey("SupplierOrdNo") Then v("SupplierOrdNo") = Mid(id, 3)
            ' E.g. Total 100 and InvPaid 40 give Paid 40 and UnPaid 60.
            If typ = "IE" Then v("Paid") = fnVal(v("InvPaid")) : v("UnPaid") = fnVal(v("Total")) - fnVal(v("InvPaid"))
            Insert(mdb, "Pbstrans", v)
            ' Current and Total of the customer both grow by UnPaid; BillTo is used when it is not
            ' blank, else CustCode.
            If typ = "IE" Then AccessEngine.AccessDatabase.Execute(pbs, "update customer set [Current] = [Current] + ?, Total = Total + ? where custcode = ?",
                                                                   v("UnPaid"), v("UnPaid"), If(Col(h, "BillTo") > "", Col(h, "BillTo"), Col(h, "CustCode")))

            For Each r As DataRow In lines.Rows
                v = RowValues(r)
                ' The header's ID, type, area, due date and From/To areas overwrite any same-named
                ' line values.
                v("ID") = id : v("TrnType") = typ : v("Area") = area : v("DueDate") = onDay
                v("FromArea") = Col(h, "FromArea") : v("ToArea") = Col(h, "ToArea")
                Insert(mdb, "Stktrans", v)
                Dim part As String = Col(r, "Part")
                ' A line without a part is still stored but moves no stock.
                If part = "" Then Continue For
                Select Case typ
                    Case "IE"
                        ' A missing AdjustStock column reads as "", which still takes the supplied
                        ' quantity out of stock; only "0" skips it.
                        If Col(h, "AdjustStock") <> "0" Then Move(pbs, "InStkQty", part, area, -fnVal(Col(r, "Supp")))
                    Case "CO"
                        Move(pbs, "CustOrdQty", part, area, fnVal(Col(r, "Ord")))
                    Case "SO"
                        Move(pbs, "SuppOrdQty", part, area, fnVal(Col(r, "Ord")))
                    Case "BT"
                        ' A transfer changes only the two area rows, leaving the product total
                        ' alone, except that a blank FromArea or ToArea makes that Bump hit the
                        ' product row.
                        Bump(pbs, "InStkQty", part, UCase(Col(h, "FromArea")), -fnVal(Col(r, "Qty")))
                        Bump(pbs, "InStkQty", part, UCase(Col(h, "ToArea")), fnVal(Col(r, "Qty")))
                    Case "ST"
                        Dim q As Double = fnVal(Col(r, "Qty"))
                        ' With no area the counted Qty replaces the product's InStkQty outright.
                        If area = "" Then
                            AccessEngine.AccessDatabase.Execute(pbs, "update product set InStkQty = ?, STUpdated = ? where part = ?", q, onDay, part)
                        Else
                            Dim had As DataTable = Query("select InStkQty from prodcsgn where part = ? and area = ?", "ProdCsgn", lcn, "pbs.mdb", 1, part, area)
                            ' With an area the difference is applied to both product and area,
                            ' e.g. 7 held and 10 counted add 3 to each; a missing area row counts
                            ' as 0 and Bump creates it.
                            Move(pbs, "InStkQty", part, area, q - If(had.Rows.Count > 0, fnVal(had.Rows(0)(0)), 0))
                            AccessEngine.AccessDatabase.Execute(pbs, "update prodcsgn set STUpdated = ? where part = ? and area = ?", onDay, part, area)
                        End If
                End Select
            Next

            ' The location argument splits at the first "~~" only; a result is added just for ST
            ' with both parts present.
            Dim lcnDX() As String = Arg(values, 3).Split({"~~"}, 2, StringSplitOptions.None)
            If typ = "ST" And lcnDX.Length = 2 Then Return id & "~" & WriteRows(pbs, lcnDX(0), ReadDX(lcnDX(1)))
            Return id
        Catch ex As Exception
            ' Any error comes back as "!" and its message instead of an ID.
            Return "!" & ex.Message
        End Try
    End Function

    Private Function Col(ByVal r As DataRow, ByVal name As String) As String
        ' A missing column or a Null reads as "", and values are trimmed.
        Return If(r.Table.Columns.Contains(name), Trim(r(name) & ""), "")
    End Function

    Private Function RowValues(ByVal r As DataRow) As Dictionary(Of String, Object)
        ' Keys ignore case, so the fixed names set later replace same-named columns of any case;
        ' uid is never copied.
        Dim v As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each c As DataColumn In r.Table.Columns
            If LCase(c.ColumnName) <> "uid" Then v(c.ColumnName) = Trim(r(c) & "")
        Next
        Return v
    End Function

    ' The type and one more than the highest number after it in this file's pbstrans IDs.
    Private Function NextID(ByVal mdb As String, ByVal typ As String) As String
        Dim n As Double = 0
        ' The * wildcard matches every ID starting with the type; Val of the rest turns a
        ' non-numeric tail into 0.
        For Each r As DataRow In AccessEngine.AccessDatabase.Fill(mdb, "select ID from pbstrans where ID like ?", "Pbstrans", 0, {typ & "*"}).Rows
            n = Math.Max(n, Val(Mid(r(0) & "", 3)))
        Next
        Return typ & (n + 1)
    End Function

    ' Inserts the values whose names are columns of table, each as the column's type.
    Private Sub Insert(ByVal mdb As String, ByVal table As String, ByVal v As Dictionary(Of String, Object))
        ' The 1=0 filter returns no rows, only the columns and their types.
        Dim schema As DataTable = AccessEngine.AccessDatabase.Fill(mdb, "select * from [" & table & "] where 1=0", table)
        Dim cols As New List(Of String), args As New List(Of Object)
        For Each k As String In v.Keys
            Dim c As DataColumn = schema.Columns(k)
            ' Values with no matching column are skipped silently.
            If c Is Nothing Then Continue For
            cols.Add("[" & c.ColumnName & "]")
            Dim s As String = v(k) & ""
            Select Case Type.GetTypeCode(c.DataType)
                Case TypeCode.String : args.Add(s)
                Case TypeCode.Boolean : args.Add(fnTrue(s))
                ' Date values pass through; text that is not a date is stored as Null.
                Case TypeCode.DateTime : args.Add(If(TypeOf v(k) Is Date, v(k), If(IsDate(s), CObj(CDate(s)), DBNull.Value)))
                Case Else : args.Add(fnVal(s))
            End Select
        Next
        AccessEngine.AccessDatabase.Execute(mdb, "insert into [" & table & "] (" & String.Join(", ", cols) & ") values (" &
                                            String.Join(", ", cols.Select(Function(x) "?")) & ")", args.ToArray())
    End Sub

    ' Adds qty to the product's field and, with an area, to the area's prodcsgn row.
    Private Sub Move(ByVal pbs As String, ByVal field As String, ByVal part As String, ByVal area As String, ByVal qty As Double)
        Bump(pbs, field, part, "", qty)
        ' The product row always changes; an area row only when area is not blank.
        If area > "" Then Bump(pbs, field, part, area, qty)
    End Sub

    ' Adds qty to field of the product (area "") or of its prodcsgn row for area, made when missing.
    Private Sub Bump(ByVal pbs As String, ByVal field As String, ByVal part As String, ByVal area As String, ByVal qty As Double)
        If area = "" Then
            AccessEngine.AccessDatabase.Execute(pbs, "update product set [" & field & "] = [" & field & "] + ? where part = ?", qty, part)
        ElseIf AccessEngine.AccessDatabase.Execute(pbs, "update prodcsgn set [" & field & "] = [" & field & "] + ? where part = ? and area = ?", qty, part, area) = 0 Then
            AccessEngine.AccessDatabase.Execute(pbs, "insert into prodcsgn (part, area, [" & field & "]) values (?, ?, ?)", part, area, qty)
        End If
    End Sub

End Class
