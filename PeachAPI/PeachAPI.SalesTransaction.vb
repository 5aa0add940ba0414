Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Web
Imports System.Xml.Serialization
Imports System.IO
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports System.Web.UI
Imports System.Reflection
Imports System.Web.UI.WebControls

Partial Public Class PeachAPI
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Validates a JSON header and parts list, fills gaps from the customer, GL, product and info
    ''' data, then hands the rows to the IE or CO update routine. Any failure is caught and comes
    ''' back as a string starting with "!", so callers test the first character of the result and
    ''' don't catch exceptions.
    ''' </summary>
    Private Function prepareSalesTransaction(ByVal TrnType As String, ByVal DBLocation As String, ByVal ServerIP As String, ByVal jsonHeader As String, jsonPartsList As String, ByVal WHArea As String, ByVal IncExTax As String) As String

        Dim Res As String = ""
        Dim ErrMsg As String

        Try
            WHArea = Trim(WHArea)
            ' The warehouse area is validated as received, before the consignment default from the
            ' info flags can fill a blank one further down.
            If Not validateCsgnArea(DBLocation, ServerIP, WHArea) Then
                Throw New Exception("!Invalid WHArea")
            End If

            IncExTax = Trim(UCase(IncExTax))
            ' Only "I" or "X" is accepted. Trimming and upper-casing first lets " i " through as
            ' "I".
            If IncExTax <> "I" And IncExTax <> "X" Then
                Throw New Exception("Invalid Tax Request. Must be I = Include or X = Exclude")
            End If

            'load the dataTable
            Dim dtH As New DataTable
            Dim rowH As DataRow
            ' A blank header string skips conversion and leaves an empty table, so the row-count
            ' check below rejects it with a clear message.
            If (jsonHeader > "") Then
                dtH = convertJSONToDatatable(jsonHeader)
            End If
            If dtH.Rows.Count = 0 Then
                Throw New Exception("Header details incomplete")
            End If
            ' Only the first header row is used; any extra rows in the header JSON are ignored.
            rowH = dtH.Rows(0)
            Dim dtP As New DataTable
            If (jsonPartsList > "") Then
                dtP = convertJSONToDatatable(jsonPartsList)
            End If
            If dtP.Rows.Count = 0 Then
                Throw New Exception("Parts list incomplete")
            End If

            ' DataTable column lookups ignore case, so "custcode" here and "CustCode" or
            ' "Custcode" elsewhere refer to the same column.
            If dtH.Columns.Contains("custcode") = False Then : Throw New Exception("CustCode missing") : End If
            If dtH.Columns.Contains("OrderNo") = False Then : Throw New Exception("OrderNo missing") : End If
            ' PmtMethod is required only for IE requests; CO requests may omit it entirely.
            If TrnType = "IE" Then
                If dtH.Columns.Contains("PmtMethod") = False Then : Throw New Exception("PmtMethod missing") : End If
            End If

            If Share.xTrim(rowH("custcode"), False) = "" Then : Throw New Exception("CustCode cannot be blank") : End If
            If Share.xTrim(rowH("orderno"), False) = "" Then : Throw New Exception("OrderNo cannot be blank") : End If
            ' The order number is stored back upper-cased, so the posting routines receive the
            ' normalised value.
            rowH("orderno") = UCase(Share.xTrim(rowH("orderno"), False))

            If TrnType = "IE" Then
                If Share.xTrim(rowH("pmtmethod"), False) = "" Then : Throw New Exception("PmtMethod cannot be blank") : End If
                ' Only a payment method from 1 to 9 is allowed; anything else, including a
                ' non-numeric value, falls into the Else branch and is rejected.
                If Share.xVal(rowH("pmtmethod")) > 0 AndAlso Share.xVal(rowH("pmtmethod")) < 10 Then
                Else
                    Throw New Exception("PmtMethod must be between 1 and 9")
                End If
            End If

            'add header fields we need but not necessarily send
            If dtH.Columns.Contains("Name") = False Then : dtH.Columns.Add("Name", Type.GetType("System.String")) : End If
            If dtH.Columns.Contains("Address1") = False Then : dtH.Columns.Add("Address1", Type.GetType("System.String")) : End If
            If dtH.Columns.Contains("Address2") = False Then : dtH.Columns.Add("Address2", Type.GetType("System.String")) : End If
            If dtH.Columns.Contains("Address3") = False Then : dtH.Columns.Add("Address3", Type.GetType("System.String")) : End If
            If dtH.Columns.Contains("DelNme") = False Then : dtH.Columns.Add("DelNme", Type.GetType("System.String")) : End If
            If dtH.Columns.Contains("DelAd1") = False Then : dtH.Columns.Add("DelAd1", Type.GetType("System.String")) : End If
            If dtH.Columns.Contains("DelAd2") = False Then : dtH.Columns.Add("DelAd2", Type.GetType("System.String")) : End If
            If dtH.Columns.Contains("DelAd3") = False Then : dtH.Columns.Add("DelAd3", Type.GetType("System.String")) : End If
            If dtH.Columns.Contains("Courier") = False Then : dtH.Columns.Add("Courier", Type.GetType("System.String")) : End If
            If dtH.Columns.Contains("Note") = False Then : dtH.Columns.Add("Note", Type.GetType("System.String")) : End If
            If dtH.Columns.Contains("Reference") = False Then : dtH.Columns.Add("Reference", Type.GetType("System.String")) : End If
            If dtH.Columns.Contains("Status") = False Then : dtH.Columns.Add("Status", Type.GetType("System.String")) : End If
            If dtH.Columns.Contains("Freight") = False Then : dtH.Columns.Add("Freight", Type.GetType("System.Double")) : End If
            ' These optional columns are added empty when absent, so the reads below never fail on
            ' a missing column.
            If dtH.Columns.Contains("transDate") = False Then : dtH.Columns.Add("transDate", Type.GetType("System.String")) : End If
            If dtH.Columns.Contains("transID") = False Then : dtH.Columns.Add("transID", Type.GetType("System.String")) : End If
            If dtH.Columns.Contains("Comments") = False Then : dtH.Columns.Add("Comments", Type.GetType("System.String")) : End If

            Dim transAppends As String = ""
            ' Comments is rebuilt from the caller's comment plus transID and transDate tags. For
            ' example, Comments "Rush" and transID "T9" with no transDate become "Comments: Rush
            ' [TransID: T9]".
            If Share.xTrim(dtH.Rows(0)("Comments"), False) > "" Then
                transAppends = "Comments: " & Share.xTrim(dtH.Rows(0)("Comments"), False)
            End If
            If Share.xTrim(dtH.Rows(0)("transID"), False) > "" Then
                transAppends &= " [TransID: " & Share.xTrim(dtH.Rows(0)("transID"), False) & "]"
            End If
            If Share.xTrim(dtH.Rows(0)("transDate"), False) > "" Then
                transAppends &= " [TransDate: " & Share.xTrim(dtH.Rows(0)("transDate"), False) & "]"
            End If
            dtH.Rows(0)("Comments") = Share.xTrim(transAppends, False)

            ' Part, Qty and Price must all exist as columns; individual blank values are handled
            ' per line further down.
            If dtP.Columns.Contains("Part") = False Then : Throw New Exception("Part missing") : End If
            If dtP.Columns.Contains("Qty") = False Then : Throw New Exception("Qty missing") : End If
            If dtP.Columns.Contains("Price") = False Then : Throw New Exception("Price missing") : End If

            'get customer data from cusotmer file 
            Dim dsCust As New DataSet
            Dim rowCust As DataRow

            Dim sql = "Select uid, name, custcode, billto, address1, address2, address3, pcode, delad1, delad2, delad3, delpcode, gstexempt, abn "
            ' Single quotes in the customer code are doubled so the value stays inside the SQL
            ' string literal.
            sql &= "from customer where custcode = '" & Replace(Share.xTrim(rowH("Custcode"), False), "'", "''") & "'"
            ' A blank ServerIP means the database is read locally from DBLocation; otherwise the
            ' same SQL is sent as a getpbsdatadx command to the remote server. The GL and product
            ' lookups below follow the same pattern.
            If ServerIP = "" Then
                dsCust = GetPBSData(sql, "Customer", DBLocation, "PBS.mdb", 0, False, "", "", False, "")
            Else
                Dim DBLocationX As String = "pbs.mdb"
                Dim maxRecs As String = "0"
                Dim xtypeData As Boolean = True
                Dim cmd As String = "f=getpbsdatadx&sql=" & Share.fnWeb(sql) & "&lcn=" & DBLocation &
                                       "&db=" & DBLocationX & "&maxrecs=" & maxRecs &
                                       "&typeData=" & xtypeData
                Dim XX = GetServerData(ServerIP, cmd)
                dsCust = XX
            End If
            ' An unknown customer stops the request, because the name, address and tax details
            ' below all come from this row.
            If dsCust.Tables(0).Rows.Count = 0 Then
                Throw New Exception("CustCode not valid - add customer to system first")
            End If
            ' Only the first matching customer row is used.
            rowCust = dsCust.Tables(0).Rows(0)

            'get company data FLAGS via INFO
            Dim rowFlags As DataRow = getInfoFields(DBLocation, ServerIP)
            If IsNothing(rowFlags) Then
                Throw New Exception("Cannot get info settings")
            End If


            If Share.xTrim(rowH("Name"), False) = "" Then : rowH("Name") = Share.xTrim(rowCust("Name"), False) : End If
            'if Address1 has a value, dont overwrite it
            If Share.xTrim(rowH("Address1"), False) = "" Then : rowH("Address1") = Share.xTrim(rowCust("Address1"), False) : rowH("Address2") = Share.xTrim(rowCust("Address2"), False) : rowH("Address3") = Share.xTrim(Share.xTrim(rowCust("Address3"), False) & " " & Share.xTrim(rowCust("PCode"), False), False) : End If

            'populate delivery fields if delnme is blank which indicates no delivery address passed in
            'We can use the existing address1,2/3 fields if they are populated
            If Share.xTrim(rowH("DelNme"), False) = "" Then : rowH("DelNme") = Share.xTrim(rowCust("Name"), False) : End If
            ' The delivery address is filled only when DelAd1 is blank, independently of DelNme. A
            ' caller-supplied delivery name can therefore end up paired with the customer's stored
            ' delivery address.
            If Share.xTrim(rowH("DelAd1"), False) = "" Then : rowH("DelAd1") = Share.xTrim(rowCust("DelAd1"), False) : rowH("DelAd2") = Share.xTrim(rowCust("DelAd2"), False) : rowH("DelAd3") = Share.xTrim(Share.xTrim(rowCust("DelAd3"), False) & " " & Share.xTrim(rowCust("DelPCode"), False), False) : End If

            'this would occure when the caller has not prepared the header table correctly. 
            'values/columns that are being added here should actually be set by the caller

            If dtH.Columns.Contains("GLCode") = False Then : dtH.Columns.Add("GLCode", Type.GetType("System.String")) : End If
            If dtH.Columns.Contains("DeptCode") = False Then : dtH.Columns.Add("DeptCode", Type.GetType("System.String")) : End If
            If dtH.Columns.Contains("Salesman") = False Then : dtH.Columns.Add("Salesman", Type.GetType("System.String")) : End If
            If dtH.Columns.Contains("AdjustStock") = False Then : dtH.Columns.Add("AdjustStock", Type.GetType("System.String")) : End If

            'this option allows the request to specifiy they want the stock full processed in the orders file, but the stock
            'adjustment is not applied because that part they are doing manually after.
            If dtH.Columns.Contains("DontAdjustStock") = False Then : dtH.Columns.Add("DontAdjustStock", Type.GetType("System.String")) : End If
            ' AdjustStock always starts as "1". It changes to "0" only for an IE request whose
            ' DontAdjustStock flag is set.
            dtH.Rows(0)("AdjustStock") = "1"

            ' GLCode is always cleared, so a caller-supplied GLCode never survives. Only a
            ' verified SalesGLCode on an IE request can set it.
            dtH.Rows(0)("GLCode") = ""
            If Share.xTrim(dtH.Rows(0)("DeptCode"), False) > "" Then
                ' Department codes longer than three characters are cut to the first three, so
                ' "SALES" becomes "SAL", and the result is then upper-cased.
                If Share.xTrim(dtH.Rows(0)("DeptCode"), False).Length > 3 Then : dtH.Rows(0)("DeptCode") = Mid(Share.xTrim(dtH.Rows(0)("DeptCode"), False), 1, 3) : End If
            End If
            dtH.Rows(0)("DeptCode") = UCase(Share.xTrim(dtH.Rows(0)("DeptCode"), False))
            ' A blank salesman defaults to "API". Either value is upper-cased.
            If Share.xTrim(dtH.Rows(0)("Salesman"), False) = "" Then : dtH.Rows(0)("Salesman") = "API" : End If
            dtH.Rows(0)("Salesman") = UCase(Share.xTrim(dtH.Rows(0)("Salesman"), False))

            If TrnType = "IE" Then
                If dtH.Columns.Contains("SalesGLCode") Then
                    If Share.xTrim(dtH.Rows(0)("SalesGLCode"), False) > "" Then
                        'load up gledger data then call up the data from the server
                        Dim dsGL As New DataSet
                        ' The sales GL code is looked up only to confirm it exists. An unknown
                        ' code rejects the whole request rather than being ignored.
                        Dim sqlGL = "Select glcode from gledger where glcode = '" & Replace(Share.xTrim(dtH.Rows(0)("SalesGLCode"), False), "'", "''") & "'"
                        If ServerIP = "" Then
                            dsGL = GetPBSData(sqlGL, "GLedger", DBLocation, "PBS.mdb", 0, False, "", "", False, "")
                        Else
                            Dim DBLocationX As String = "pbs.mdb"
                            Dim maxRecs As String = "0"
                            Dim xtypeData As Boolean = True
                            Dim cmd As String = "f=getpbsdatadx&sql=" & Share.fnWeb(sqlGL) & "&lcn=" & DBLocation &
                                                   "&db=" & DBLocationX & "&maxrecs=" & maxRecs &
                                                   "&typeData=" & xtypeData
                            Dim XX = GetServerData(ServerIP, cmd)
                            dsGL = XX
                        End If

                        If dsGL.Tables(0).Rows.Count = 0 Then
                            Throw New Exception("GLCode not valid")
                        Else
                            dtH.Rows(0)("GLCode") = UCase(Share.xTrim(dtH.Rows(0)("SalesGLCode"), False))
                        End If
                    End If
                End If
            End If

            If TrnType = "IE" Then
                ' This check always passes, because DontAdjustStock was added above if it was
                ' missing; only its value matters.
                If dtH.Columns.Contains("DontAdjustStock") Then
                    If Share.xTrue(dtH.Rows(0)("DontAdjustStock")) Then
                        dtH.Rows(0)("AdjustStock") = "0"
                    End If
                End If
            End If

            ' This table is built with the product columns so the lookup can fill each line by its
            ' Part value. Later code treats a blank UID as a part that was not found.
            Dim dsP As New DataSet
            dsP.Tables.Add("Product")
            dsP.Tables(0).Columns.Add("UID", Type.GetType("System.String"))
            dsP.Tables(0).Columns.Add("Part", Type.GetType("System.String"))
            dsP.Tables(0).Columns.Add("Descr", Type.GetType("System.String"))
            dsP.Tables(0).Columns.Add("CurrCost", Type.GetType("System.Double"))
            dsP.Tables(0).Columns.Add("LastCost", Type.GetType("System.Double"))
            dsP.Tables(0).Columns.Add("AveCost", Type.GetType("System.Double"))
            dsP.Tables(0).Columns.Add("Price1", Type.GetType("System.Double"))
            dsP.Tables(0).Columns.Add("Price2", Type.GetType("System.Double"))
            dsP.Tables(0).Columns.Add("Taxcode", Type.GetType("System.String"))

            Dim emptyNote As Boolean
            ' emptyNote is True when the parts list has a Note column at all, not when a note is
            ' empty.
            emptyNote = dtP.Columns.Contains("Note")

            ' One product row is added per request line, in the same order, so later code can pair
            ' lookup rows with request lines by index.
            For ctrT = 0 To dtP.Rows.Count - 1
                Dim rowL As DataRow = dsP.Tables(0).NewRow
                rowL("Part") = UCase(Share.xTrim(dtP.Rows(ctrT)("Part"), False))
                If emptyNote = True Then
                    ' A line with a blank part but a non-blank note becomes a free-text line, with
                    ' the note as its description.
                    If Share.xTrim(rowL("Part"), False) = "" And Share.xTrim(dtP.Rows(ctrT)("Note"), False) > "" Then
                        rowL("Descr") = Share.xTrim(dtP.Rows(ctrT)("Note"), False)
                    End If
                End If

                dsP.Tables(0).Rows.Add(rowL)
            Next


            'get the details from the product table
            If ServerIP = "" Then
                dsP = GetXDS(dsP, DBLocation & "\Pbs.mdb", "Product", "Part", "")
            Else
                ' For a remote server, the lookup table is serialised and sent with Product as the
                ' table and Part as the index.
                Dim dxData As String = CreateDXFromDataTable(dsP.Tables(0), 0, False)
                Dim tableName As String = "Product"
                Dim index1 As String = "Part"
                Dim index2 As String = ""
                Dim sCmd As String = "f=GetXDX" &
                                    "&dxData=" & Share.fnWeb(dxData) &
                                    "&lcn=" & DBLocation & "\\" & "pbs.mdb"
                sCmd &= "&tablename=" & tableName &
                        "&index1=" & index1 &
                        "&index2=" & index2
                dsP = GetServerData(ServerIP, sCmd)
            End If
            ' A dataset name starting with "!" carries an error message from the lookup, and that
            ' message is raised as the request's error.
            If Mid(dsP.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsP.DataSetName)
            End If

            'add the Qty and Price to the dataset
            dsP.Tables(0).Columns.Add("Qty", Type.GetType("System.Double")) : dsP.Tables(0).Columns.Add("Price", Type.GetType("System.Double"))
            dsP.Tables(0).Columns.Add("RefPrice", Type.GetType("System.Double"))

            Dim lstInvalidParts As New List(Of String)
            'now populate the qty, price and other fields from the columns in dtP
            For ctr = 0 To dsP.Tables(0).Rows.Count - 1
                Dim row As DataRow = dsP.Tables(0).Rows(ctr)
                If Share.xTrim(row("UID"), False) = "" Then
                    ' A line without a UID passes only if its part is blank or it carries a
                    ' description from a note; otherwise its code is collected as invalid.
                    If Share.xTrim(row("Part"), False) = "" Or (emptyNote = True And Share.xTrim(row("Descr"), False) > "") Then
                        'this is a custom part nothing to be done
                    Else
                        lstInvalidParts.Add(Share.xTrim(row("Part"), False))
                    End If
                Else
                    ' Rows are paired with request lines by position. Qty and price are copied
                    ' only when the part codes at the same index agree, ignoring case; otherwise
                    ' they stay empty.
                    If UCase(Share.xTrim(row("Part"), False)) = UCase(Share.xTrim(dtP.Rows(ctr)("Part"), False)) Then
                        row("Qty") = Share.xVal(dtP.Rows(ctr)("Qty"))
                        row("Price") = Share.xVal(dtP.Rows(ctr)("Price"))
                        ' RefPrice starts as Price2 when the RefPriceB flag is set, otherwise
                        ' Price1. It is then raised to at least the selling price: with Price1 10
                        ' and a price of 12 it becomes 12, while a price of 8 leaves it at 10.
                        If Share.xTrue(rowFlags("RefPriceB")) Then
                            row("RefPrice") = Share.xVal(row("Price2"))
                        Else
                            row("RefPrice") = Share.xVal(row("Price1"))
                        End If
                        If Share.xVal(row("RefPrice")) < Share.xVal(row("Price")) Then
                            row("RefPrice") = Share.xVal(row("Price"))
                        End If

                    End If
                End If
            Next
            ' All unknown parts are reported together in one message, for example "Invalid Parts
            ' List: ABC,XYZ", instead of failing on the first one.
            If lstInvalidParts.Count > 0 Then
                Throw New Exception("Invalid Parts List: " & String.Join(",", lstInvalidParts))
            End If
            ' With consignment enabled, a blank warehouse area takes the CsgnWH default from the
            ' info flags, and the result is upper-cased.
            If fnTrue(rowFlags("CsgnYN")) Then
                If WHArea = "" Then : WHArea = rowFlags("CsgnWH") : End If
                WHArea = UCase(WHArea)
            End If


            Dim pbsDate As String = rowFlags("PbsDate")
            pbsDate = checkPBSDate(DBLocation, ServerIP, pbsDate)
            ' The checked system date is written back into the flags row, so the posting routine
            ' uses the same date that the due date is based on.
            rowFlags("PbsDate") = pbsDate

            'get the DueDate. 1. try the mobileduedate first, 2. else try the duedate, 3. else use system date as fallback
            Dim Duedate As String = Format(CDate(pbsDate), "dd/MMM/yyyy")
            If dtH.Columns.Contains("MobileDueDate") Then
                Dim systemDateExport As Date = CDate(Format(CDate(pbsDate), "dd/MMM/yyyy"))
                Dim tempDate As String = Share.xTrim(dtH.Rows(0)("MobileDueDate"), False)
                If IsDate(tempDate) Then
                    tempDate = Format(CDate(tempDate), "dd/MMM/yyyy")
                    If CDate(tempDate) >= systemDateExport Then
                        Duedate = tempDate
                    End If
                End If
            End If
            If Not dtH.Columns.Contains("DueDate") Then : dtH.Columns.Add("DueDate", Type.GetType("System.String")) : End If
            ' A DueDate the caller already supplied is kept when it parses as a date; otherwise
            ' the computed value is used.
            If Not IsDate(Share.xTrim(dtH.Rows(0)("DueDate"), False)) Then
                dtH.Rows(0)("DueDate") = Duedate
            End If


            ' IE and CO go to their own posting routines. Any other TrnType passes every check and
            ' returns an empty string.
            If TrnType = "IE" Then
                Res = updateIETransation(DBLocation, ServerIP, rowFlags, dsP, rowCust, dtH.Rows(0), WHArea, IncExTax)
            ElseIf TrnType = "CO" Then ' Credit note 
                Res = updateCOTransation(DBLocation, ServerIP, rowFlags, dsP, rowCust, dtH.Rows(0), WHArea, IncExTax)
            End If
        Catch ex As Exception
            ' Errors are returned as "!" plus the message rather than thrown, matching the "!"
            ' convention checked on lookup results above.
            ErrMsg = "!" & ex.Message
            Return ErrMsg
        End Try

        Return Res
    End Function

End Class
