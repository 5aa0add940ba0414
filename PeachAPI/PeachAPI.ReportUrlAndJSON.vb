' Builds report links, returns mobile user settings, and converts between DataTables, JSON and CSV
' for the API page. getReportUrl maps one of a fixed set of report names to a title, filter, sort
' and optional count query. It joins them into two "~"-separated option strings that differ only
' in their fifth field, encodes each with numericX_vb into an xlreport.aspx link, and returns both
' links with a record count as JSON. getMobileUser reads user data through getMobileUserPDX and
' returns it as JSON with a logodate field in front. convertJSONToDatatable and
' convertDatatableToJSON share the shape {"name":[{...},...]}, and cleanText undoes the
' serializer's escaping on the JSON produced here and in the product search code.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Collections.Generic
Imports System.Web.Script.Serialization

Partial Public Class PeachAPI
    Inherits System.Web.UI.Page


#Region "Functions"

    ''' <summary>
    ''' Returns {"report":[{"recordcount":..,"pdf":..,"xls":..}]}, or "!" plus a message.
    ''' </summary>
    Private Function getReportUrl(ByVal connKey As String, ByVal RptName As String, ByVal RptOpts As String, ByVal RptType As String, ByVal CustSuppCode As String, ByVal getCount As Boolean) As String
        Dim conObj As New connectionProfile
        conObj = validateDBArray(connKey, False)
        ' This is True when the validation message starts with "!", meaning validation failed.
        Dim isValid As Boolean = Mid(conObj.ErrorMsg, 1, 1) = "!"
        If isValid Then Return "!Validation failed"

        Dim lcn As String = conObj.DBLcn
        Dim serverIP As String = conObj.ServerIP

        ' This check sits outside the Try, so an empty code raises an exception to the caller
        ' instead of returning "!" text.
        If CustSuppCode = "" Then Throw New Exception("Customer/Supplier Code not provided")

        Dim jsonString As String = ""

        Try
            Dim reportPin As String
            ' A report pin is required because it becomes part of custanalKey below.
            reportPin = getGlobalKeyValue("option_reportpincode", lcn, serverIP)
            If reportPin = "" Then Throw New Exception("Report Pin not generated, login to V12 to auto-create and try again...")
            Dim pdfOpts As DataRow = getInfoFields(lcn, serverIP)
            If IsNothing(pdfOpts) Then Throw New Exception("Cannot get info settings")
            ' The company name is cut to its first 20 characters; a 26-character name keeps 20. It
            ' then goes into custanalKey as "@" + name + "@" + pin.
            Dim compName As String = Mid(xTrim(pdfOpts("Name"), False), 1, 20)
            Dim isGroup As Boolean = False
            Dim disregardApp As Boolean = False

            Dim rName As String = LCase(RptName)
            Dim schema As String = lcn
            Dim delim As String = "~"
            Dim PReviewRpt As Boolean = False
            Dim isAPI As Boolean = False
            Dim isProduct As Boolean = False
            Dim isTotFormat As Boolean = False
            Dim isPricing As Boolean = False
            Dim isMulti As Boolean = False
            Dim custanalKey As String = "@" + compName + "@" + reportPin
            Dim hdrMsg As String = ""
            Dim orderBy As String = ""
            Dim whereClause As String = ""
            Dim groupField As String = ""
            Dim subGroupField As String = ""
            Dim rptFields As String = ""
            Dim groupLen As Boolean = False
            Dim recCountSql As String = ""
            Dim Rsp As Integer = 0

            ' The same escaped code is used as the customer for customer reports and as the
            ' supplier for supplier reports.
            Dim Billto As String = CustSuppCode.Replace("'", "''")
            Dim SuppCode As String = CustSuppCode.Replace("'", "''")
            rName = LCase(rName)

            Dim rptTitle As String = ""
            ' Each block below matches one lower-cased report name and sets the title
            ' ("letter|caption|"), filter, sort ("field_|Ascending") and usually a count query.
            ' The names are distinct, so at most one block applies.
            If rName = "24 month $ sales" Then
                rptTitle = "C|24 month $ Sales|"
                whereClause = "where (customer.custcode='" & Billto & "')"
                orderBy = "CustCode_|Ascending"
                ' This report has no count query, so Rsp keeps the preset 2 whether or not a count
                ' is requested.
                Rsp = 2
            End If
            If rName = "unpaid invoices" Then
                rptTitle = "C|Unpaid Customer Invoices|"
                whereClause = "where (pbstrans.billto='" & Billto & "')"
                orderBy = "CustCode_|Ascending"
                ' The * wildcards in LIKE follow Access syntax, matching the pbs.mdb database.
                recCountSql = "select count(*) as reccount from pbstrans where (pbstrans.billto='" & Billto & "') and (pbstrans.id like 'IE*' or pbstrans.id like 'TI*' or pbstrans.id like 'JN*' ) and pbstrans.unpaid <> 0 "
            End If
            If rName = "customer price list" Then
                rptTitle = "P|Customer Price List|"
                ' RptOpts is used verbatim as the filter only if it contains "where" in any case.
                ' Otherwise there is no filter, and the count covers the whole product table.
                If InStr(LCase(RptOpts), "where") > 0 Then
                    whereClause = RptOpts
                End If
                Dim optionName As String = "N"
                Dim optionAsk4OrigPrice As Boolean = False
                Dim optionUseLastNMonths As Boolean = False
                Dim googleWarehouse As Boolean = False
                Dim informIsDrawn As Boolean = False
                Dim requireDateFrom As String = ""
                Dim groupDetails As Boolean = False
                Dim Numpla As Boolean = False
                ' Nine comma-joined values with the customer code first; the Booleans become
                ' "False". For example: "C001,N,False,False,False,False,,False,False".
                Dim optionList As New List(Of String)
                optionList.Add(Billto)
                optionList.Add(optionName)
                optionList.Add(CStr(optionAsk4OrigPrice))
                optionList.Add(CStr(optionUseLastNMonths))
                optionList.Add(CStr(googleWarehouse))
                optionList.Add(CStr(informIsDrawn))
                optionList.Add(requireDateFrom)
                optionList.Add(CStr(groupDetails))
                optionList.Add(CStr(Numpla))
                rptFields = String.Join(",", optionList)
                orderBy = "Part_|Ascending"
                recCountSql = "select count(*) as reccount from product " & whereClause
            End If
            If rName = "customer orders" Then
                rptTitle = "C|Orders by Part|"
                whereClause = "where (customer.custcode='" & Billto & "')"
                orderBy = "CustCode_|Ascending"
                recCountSql = "select count(*) as reccount from pbo.Stktrans where (stktrans.reference='" & Billto & "') and Stktrans.ID like 'CO*'"
            End If

            If rName = "customer backorders" Then
                rptTitle = "C|Customer BackOrders|"
                whereClause = "where (customer.custcode='" & Billto & "')"
                orderBy = "CustCode_|Ascending"
                recCountSql = "select count(*) as reccount from pbo.Stktrans  where (stktrans.reference='" & Billto & "') and Stktrans.ID like 'BO*'"
            End If

            If rName = "12 month sales by group" Then
                ' The range runs from 12 months before the system date in pbsdate up to that date.
                ' Both ends are formatted dd/MMM/yyyy to fit the # date literals in the filter.
                Dim sdt As String = Format(CDate(pdfOpts("pbsdate")), "dd/MMM/yyyy")
                Dim fdt As String = Format(DateAdd(DateInterval.Month, -12, CDate(pdfOpts("pbsdate"))), "dd/MMM/yyyy")
                rptTitle = "T|24mth Sales Customer/Group|"
                whereClause = "where pbstrans.duedate >= datevalue(#" & fdt & "#) "
                whereClause = whereClause & "and pbstrans.duedate <= datevalue(#" & sdt & "#) "
                whereClause = whereClause & "and (customer.custcode='" & Billto & "')"
                ' "$" must match exactly while "qty" is matched in any case. Any other value
                ' leaves rptFields empty.
                If RptOpts = "$" Then
                    rptFields = "$ Sales,12 Month,CustCode"
                ElseIf LCase(RptOpts) = "qty" Then
                    rptFields = "Qty Sold,12 Month,CustCode"
                End If

                ' The report groups by customer with product group as the sub-group. The block
                ' below is the same except that it sub-groups by part.
                isGroup = True
                groupField = "Customer.Custcode"
                subGroupField = "Stktrans.GrpCode"
                recCountSql = "select count(*) as reccount from Stktrans where (stktrans.reference='" & Billto & "') and stktrans.ID like 'IE*'"
            End If
            If rName = "12 month sales by product" Then
                Dim sdt As String = Format(CDate(pdfOpts("pbsdate")), "dd/MMM/yyyy")
                Dim fdt As String = Format(DateAdd(DateInterval.Month, -12, CDate(pdfOpts("pbsdate"))), "dd/MMM/yyyy")
                rptTitle = "T|24mth Sales Customer/Product|"
                whereClause = "where pbstrans.duedate >= datevalue(#" & fdt & "#) "
                whereClause = whereClause & "and pbstrans.duedate <= datevalue(#" & sdt & "#) "
                whereClause = whereClause & "and (customer.custcode='" & Billto & "')"
                If RptOpts = "$" Then
                    rptFields = "$ Sales,12 Month,CustCode"
                ElseIf LCase(RptOpts) = "qty" Then
                    rptFields = "Qty Sold,12 Month,CustCode"
                End If

                isGroup = True
                groupField = "Customer.Custcode"
                subGroupField = "Stktrans.Part"
                recCountSql = "select count(*) as reccount from Stktrans where (stktrans.reference='" & Billto & "') and stktrans.ID like 'IE*'"
            End If
            If rName = "unpaid supplier invoices" Then
                rptTitle = "S|Unpaid Supplier Invoices|"
                whereClause = "where (pbstrans.billto='" & SuppCode & "')"
                orderBy = "SuppCode_|Ascending"
                recCountSql = "select count(*) as reccount from pbstrans where (pbstrans.billto='" & SuppCode & "') and pbstrans.id like 'GI*' and pbstrans.suspended = false and pbstrans.dontpost = false and pbstrans.unpaid <> 0"
            End If
            If rName = "supplier return for credit" Then
                rptTitle = "S|Supplier Return for Credit|"
                whereClause = "where (pbstrans.suppcode='" & SuppCode & "')"
                orderBy = "SuppCode_|Ascending"
                ' This report's field list is just the literal "true".
                rptFields = "true"
                recCountSql = "select count(*) as reccount from pbstrans left join stktrans on pbstrans.id = stktrans.id "
                recCountSql &= "where (pbstrans.suppcode='" & SuppCode & "') and (pbstrans.id like 'GIR*' and stktrans.part is not null) "
                recCountSql &= "and pbstrans.suspended = true "

            End If
            If rName = "supplier order details" Then
                rptTitle = "S|Order Details|"
                whereClause = "where (supplier.suppcode='" & SuppCode & "')"
                orderBy = "SuppCode_|Ascending"
                recCountSql = "select count(*) as reccount from pbo.Stktrans where (stktrans.reference='" & SuppCode & "') and Stktrans.ID like 'SO*'"
            End If
            If rName = "supplier order summary" Then
                rptTitle = "S|Order Summary|"
                whereClause = "where (supplier.suppcode='" & SuppCode & "')"
                orderBy = "SuppCode_|Ascending"
                recCountSql = "select count(*) as reccount from pbo.pbstrans where (pbstrans.suppcode='" & SuppCode & "') and pbstrans.ID like 'SO*'"
            End If
            If rName = "delivery dockets" Then
                rptTitle = "S|Delivery Dockets|"
                whereClause = "where (supplier.suppcode='" & SuppCode & "')"
                orderBy = "SuppCode_|Ascending"
                recCountSql = "select count(*) as reccount from pbstrans inner join stktrans on pbstrans.id = stktrans.id where (pbstrans.suppcode='" & SuppCode & "') and pbstrans.ID like 'GI*' and pbstrans.InvNo = 'DEL DKT' and stktrans.part is not null"
            End If
            ' Any name not matched above returns "!Incorrect Report Name".
            If rptTitle = "" Then Throw New Exception("Incorrect Report Name")

            Dim optionsT As String = ""
            ' There are 18 positional fields joined by "~", with "1" in the fifth slot for the PDF
            ' link; optionsX is identical except for "2" there. Every value, including the filter
            ' and RptOpts, must be free of "~", or the fields after it shift.
            optionsT = CStr(PReviewRpt) & delim & rptTitle & delim & whereClause & delim & schema & delim & "1" & delim & groupField & delim & subGroupField & delim & CStr(isGroup) & delim & CStr(disregardApp)
            optionsT &= delim & rptFields & delim & CStr(isTotFormat) & delim & CStr(isAPI) & delim & CStr(isProduct) & delim & CStr(isPricing)
            optionsT &= delim & CStr(groupLen) & delim & hdrMsg & delim & custanalKey & delim & orderBy

            Dim optionsX As String = ""
            optionsX = CStr(PReviewRpt) & delim & rptTitle & delim & whereClause & delim & schema & delim & "2" & delim & groupField & delim & subGroupField & delim & CStr(isGroup) & delim & CStr(disregardApp)
            optionsX &= delim & rptFields & delim & CStr(isTotFormat) & delim & CStr(isAPI) & delim & CStr(isProduct) & delim & CStr(isPricing)
            optionsX &= delim & CStr(groupLen) & delim & hdrMsg & delim & custanalKey & delim & orderBy

            ' Counting runs only when it is requested and a count query exists. A "!" result or an
            ' empty table leaves Rsp unchanged, at 0 or 2.
            If getCount Then
                If recCountSql > "" Then
                    Dim recDS As New DataSet
                    Dim errDS As New DataSet
                    If serverIP = "" Then
                        recDS = GetPBSData(recCountSql, "Count", lcn, "pbs.mdb", 0, False, "", "", False, "")
                    Else
                        Dim dbase As String = "pbs.mdb"
                        Dim maxrecs As String = "0"
                        Dim TypeData As Boolean = True
                        Dim dxs As String = "f=getpbsdatadx&sql=" & fnWeb(recCountSql) & "&lcn=" & lcn & "&db=" & dbase & "&maxrecs=" & maxrecs & "&typeData=" & CStr(TypeData)
                        recDS = GetServerData(serverIP, dxs)
                    End If
                    If Mid(recDS.DataSetName, 1, 1) <> "!" Then
                        If recDS.Tables(0).Rows.Count > 0 Then
                            Rsp = CInt(recDS.Tables(0).Rows(0)("RecCount"))
                        End If
                    End If
                End If
            End If

            ' A single-row table named "report" produces the JSON key "report".
            Dim dt As New DataTable("report")
            dt.Columns.Add("recordcount")
            dt.Columns.Add("pdf")
            dt.Columns.Add("xls")
            Dim dr As DataRow
            dr = dt.NewRow()
            dr("recordcount") = Rsp
            ' The links are relative paths; the options are passed through numericX_vb before
            ' being put in the query string.
            dr("pdf") = "/peachonline/xlreport.aspx?x=" & numericX_vb(optionsT)
            dr("xls") = "/peachonline/xlreport.aspx?x=" & numericX_vb(optionsX)
            dt.Rows.Add(dr)

            jsonString = convertDatatableToJSON(dt)

            Return jsonString

        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns {"logodate":"...","options":[...]} for a valid user, or "!" plus a message.
    ''' </summary>
    Private Function getMobileUser(ByVal connKey As String, ByVal UserName As String, ByVal Pwd As String) As String
        Dim conObj As New connectionProfile
        conObj = validateDBArray(connKey, False)
        Dim isValid As Boolean = Mid(conObj.ErrorMsg, 1, 1) = "!"
        If isValid Then Return "!Validation failed"

        Dim lcn As String = conObj.DBLcn
        Dim serverIP As String = conObj.ServerIP

        Dim infoStr As String = ""
        Dim defErrMsg As String = "Invalid Username and Password"
        Dim dt As DataTable
        Try
            ' A missing user name and a missing password give the same message.
            If UserName = "" Then Throw New Exception(defErrMsg)
            If Pwd = "" Then Throw New Exception(defErrMsg)

            ' Only the database location is passed, and serverIP is not used in this method.
            infoStr = getMobileUserPDX(lcn, UserName, Pwd)
            If Mid(infoStr, 1, 1) = "!" Then
                ' Every "!" in the text is removed, not only the leading one, and the Catch adds a
                ' single "!" back.
                Throw New Exception(infoStr.Replace("!", ""))
            Else
                Dim logoDate As String = ""
                Dim lastapiDate As String = ""
                Dim delim As String = ChrW(31)
                ' With "~~" present, the text must hold a logo date, a last API date and then the
                ' DX data. Without it, the whole text is treated as DX and logodate stays empty.
                If InStr(infoStr, "~~") > 0 Then
                    infoStr = infoStr.Replace("~~", delim)
                    logoDate = infoStr.Split(delim)(0)
                    lastapiDate = infoStr.Split(delim)(1)
                    infoStr = infoStr.Split(delim)(2)
                End If
                dt = New DataTable("options")
                dt = CreateDataTableFromDX(infoStr)
                ' The table is renamed after conversion so the JSON key is always "options".
                dt.TableName = "options"
                Dim jsonString As String
                jsonString = convertDatatableToJSON(dt)
                Dim jsonHeader As String = "{" & fnQ("logodate") & ":" & fnQ(logoDate) & ","
                ' The leading "{" of {"options":[...]} is dropped and the header is put in its
                ' place, giving {"logodate":"x","options":[...]}.
                Dim jsonResult As String = jsonHeader & Mid(jsonString, 2, jsonString.Length)
                Return jsonResult
            End If
        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Reads only the first key of the top-level object, whose value must be an array of flat
    ''' objects. Columns are created as keys first appear, so a row without a key gets no value
    ''' there. For example, {"parts":[{"part":"A1"},{"part":"B2","qty":"3"}]} gives table "parts"
    ''' with columns part and qty. An empty object fails at Keys(0).
    ''' </summary>
    Private Function convertJSONToDatatable(ByVal jsonData As String) As DataTable
        Dim ser As New Script.Serialization.JavaScriptSerializer
        ser.MaxJsonLength = 999999999
        Dim Jdata = ser.Deserialize(Of Dictionary(Of String, Object))(jsonData)

        Dim Jdatatable As String = Jdata.Keys(0)
        Dim jcount As Integer = Jdata(Jdatatable).count
        Dim x As Integer = 0
        Dim Dtable As New DataTable
        For x = 0 To jcount - 1
            Dim Dtr As DataRow = Dtable.NewRow()
            For Each Jrow In Jdata(Jdatatable)(x)
                Dim JColName As String = Jrow.Key
                ' Values are converted to String, so nested objects or arrays cannot be stored.
                Dim JColval As String = Jrow.Value
                If Dtable.Columns.Contains(JColName) = False Then
                    Dtable.Columns.Add(JColName)
                End If
                Dtr.Item(JColName) = JColval
            Next
            Dtable.Rows.Add(Dtr)
        Next
        Dtable.TableName = Jdatatable

        Return Dtable
    End Function

    ''' <summary>
    ''' Writes {"tableName":[{"col":"value",...},...]}. Appending "" turns every value into text, so
    ''' DBNull becomes "" and numbers become strings, for example
    ''' {"report":[{"recordcount":"2",...}]}.
    ''' </summary>
    Private Function convertDatatableToJSON(ByVal dt As DataTable) As String
        With dt
            Dim JsonString As String
            Dim sBuilder As New System.Text.StringBuilder("")
            Dim jTable As String

            If dt.TableName > "" Then
                jTable = dt.TableName
            Else
                jTable = "datatable"
            End If
            ' The table name is inserted without escaping, so it must not contain a double quote.
            sBuilder.Append("{""" & jTable & """:")
            Dim serializer As New Script.Serialization.JavaScriptSerializer
            serializer.MaxJsonLength = 999999999
            JsonString = serializer.Serialize(From dtRow As DataRow In dt.Rows Select dt.Columns.Cast(Of DataColumn)().ToDictionary(Function(col) col.ColumnName, Function(col) dtRow(col) & ""))
            sBuilder.Append(cleanText(JsonString))
            sBuilder.Append("}")
            Return sBuilder.ToString
        End With

    End Function

    ''' <summary>
    ''' Each value is trimmed, and the separator, CR and LF are replaced by spaces, so each row
    ''' stays on one line with a fixed field count. With "," as the separator, "a,b" becomes "a b".
    ''' No trailing line break follows the last row.
    ''' </summary>
    Private Function createCSVFromDataTable(ByVal dt As DataTable, ByVal csvSep As String, Optional ByVal csvIncHeader As Boolean = False) As String
        Dim builder As New System.Text.StringBuilder("")
        Dim row, strHdr, str As String
        strHdr = ""
        Dim xi, xii As Integer
        If csvIncHeader Then
            strHdr = ""
            For xi = 0 To dt.Columns.Count - 1 Step 1
                If strHdr > "" Then strHdr &= csvSep
                strHdr &= dt.Columns(xi).ColumnName
            Next
            builder.AppendLine(strHdr)
        End If

        For xi = 0 To dt.Rows.Count - 1 Step 1
            str = ""
            For xii = 0 To dt.Columns.Count - 1 Step 1
                If str > "" Then str &= csvSep
                str &= (xTrim(dt.Rows(xi)(xii), False)).Replace(csvSep, " ").Replace(Chr(10), " ").Replace(Chr(13), " ")
            Next
            If xi = dt.Rows.Count - 1 Then
                builder.Append(str)
            Else
                builder.AppendLine(str)
            End If
        Next

        row = builder.ToString
        Return builder.ToString
    End Function

    Private Function cleanText(ByVal strVal As Object) As String
        strVal = strVal.replace("\u0026", "&")
        strVal = strVal.replace("\u0027\u0027", "\""")
        strVal = strVal.replace("\u0027", "'")
        strVal = strVal.replace("''", "\""")
        strVal = strVal.replace("\u003c", "<")
        strVal = strVal.replace("\u003e", ">")
        ' Runs of exactly 20 null escapes are removed before any remaining single ones become
        ' spaces. A run of 21 therefore leaves one space.
        strVal = strVal.replace("\u0000\u0000\u0000\u0000\u0000\u0000\u0000\u0000\u0000\u0000\u0000\u0000\u0000\u0000\u0000\u0000\u0000\u0000\u0000\u0000", "")
        strVal = strVal.replace("\u0000", " ")
        Return CStr(strVal)
    End Function

#End Region

End Class
