' Provides the page's data-access helpers for the Peach back end, with failures reported in-band
' by a leading "!" on a result string or on a DataSet or DataTable name. Most private functions
' pack their arguments into an Object array in a fixed order and pass it to a new
' PeachOnlineServer instance. getWebDataCall and the remote branch of UpdatePbsDataDX instead send
' form-encoded text with a numeric key that fnKey appends. Results come back as DataSets or as
' delimited "dx" text, which CreateDataTableFromDX turns into a DataTable of strings.
' getInfoFields retries once when it sees the "!" marker, and validField limits which field names
' may be used for each table key.
Imports System.Web.UI
Imports System.Text
Imports System.Data
Imports System.Math
Imports System.Threading
Imports System.Globalization
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web
Imports Microsoft.VisualBasic
Imports System.Web.Compilation
Imports System.Data.OleDb
Imports System.Net
Imports System.Web.Script.Serialization
Imports System.Net.Mail

Partial Public Class PeachAPI
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Strips a table prefix from joined column names, so "info.Name" becomes "Name". If that name
    ''' is already taken it appends the first free counter: "Name1", then "Name2", and so on. The
    ''' table is renamed in place and the same instance is returned. Any exception is swallowed,
    ''' which can leave the table only partly renamed.
    ''' </summary>
    Private Function cleanDuplicateDTHeaders(dt As DataTable) As DataTable
        Try
            Dim i As Integer
            Dim ColName As String = ""
            Dim fld As String = ""
            Dim lFld As String = ""
            For i = 0 To dt.Columns.Count - 1
                ColName = dt.Columns(i).ColumnName
                If InStr(ColName, ".") > 0 Then
                    ' Only the first two dot-separated segments are used, so "a.b.c" is renamed to
                    ' "b".
                    fld = ColName.Split(".")(0)
                    lFld = ColName.Split(".")(1)
                    If Not dt.Columns.Contains(lFld) Then
                        dt.Columns(i).ColumnName = lFld

                    Else
                        Dim ctr As Integer = 0
                        ' The loop always ends, because each pass tries a new suffix and the table
                        ' has a finite number of columns.
                        While 1
                            ctr = ctr + 1
                            If Not dt.Columns.Contains(lFld & ctr) Then
                                dt.Columns(i).ColumnName = lFld & ctr
                                Exit While
                            End If
                        End While
                    End If
                End If

            Next

        Catch ex As Exception

        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Checks a field name against a fixed list chosen by the table key, ignoring case on both the
    ''' key and the field. An unrecognised table key leaves FieldList empty, so no real field name
    ''' matches and the function returns False.
    ''' </summary>
    Private Function validField(ByVal dbTable As String, ByVal dbField As String) As Boolean
        Dim s As String, FieldList$ = ""
        Dim aFields() As String
        ' Each table key has its own list. The *UPD lists are narrower than their read lists, so a
        ' field can be readable but not updatable (for example InStkQty is in PRODUCT but not in
        ' PRODUCTUPD).
        If UCase(dbTable) = "PRODUCT" Then FieldList = LCase("Part,Descr,BarCode,GrpCode,Price1,Price2,Price3,Price4,Price5,Price6,PriceLvl,TaxCode,Promo1,Promo2,Promo3,Promo4,Promo5,ProStDate,ProFinDate,Future1,Future2,Future3,Future4,Future5,FutStartDt,LastCost,AveCost,CurrCost,FutCost,Duty,Weight,Location,OEM,SubGroup,SalQtyMtd,PurQtyMtd,SalQtyYtd,PurQtyYtd,SalQtyLy,PurQtyLy,InStkQty,MinLvlQty,MaxLvlQty,CustOrdQty,SuppOrdQty,BkOrdQty,FPurDate,LPurDate,FSaleDate,LSaleDate,Notes,PrefSupp,Active,Markup,CodeField,UnitQty,PackSize,Volume,Deposit,Labline1,Labline2,Labline3,Labline4,Specs1,Specs2,Specs3,UnitSale,PrefSupp2,KitManual,PQty1,PQty2,PQty3,PQty4,Pqty5,Pqty6,AveSale,FixPrice,CreateDate,Promo6,Future6,LabRetail,Zerostock,Tag,Category,STUpdated,LastModified,PriceList,SuppOrdDate,Brand,PriceFRetail,Core,Ave3Month,Ave6Month,Ave9Month,Ave12Month,DGCode,JCOrdQty,JCOrdVal,PictureFile")
        If UCase(dbTable) = "PRODUCTUPD" Then FieldList = LCase("Active,BarCode,Brand,Category,CodeField,Core,CurrCost,Deposit,Descr,DGCode,Duty,FixPrice,FutStartDt,Future1,Future2,Future3,Future4,Future5,Future6,GrpCode,KitManual,Labline1,Labline2,Labline3,Labline4,LabRetail,LastCost,Location,Markup,MaxLvlQty,MinLvlQty,Notes,OEM,PackSize,PictureFile,PQty1,PQty2,PQty3,PQty4,Pqty5,Pqty6,PrefSupp,PrefSupp2,Price1,Price2,Price3,Price4,Price5,Price6,PriceFRetail,PriceList,PriceLvl,ProFinDate,Promo1,Promo2,Promo3,Promo4,Promo5,Promo6,ProStDate,Specs1,Specs2,Specs3,SubGroup,Tag,TaxCode,UnitQty,UnitSale,Volume,Weight,Zerostock")
        If UCase(dbTable) = "PRODCSGN" Then FieldList = LCase("Area,InStkQty,SalQtyMtd,PurQtyMtd,MinLvlQty,MaxLvlQty,UseQtyMtd,SalQtyYtd,Location,SalQtyM1,SalQtyM2,SalQtyM3,AveSale,TotSale,SalQtyLY,PurQtyLY,UseQtyYtd,UseQtyLy,FPurDate,LPurDate,FSaleDate,LSaleDate,CustOrdQty,SuppOrdQty,BkOrdQty,SuppordDate,JCOrdQty,JCOrdVal,STUpdated,Ave3Month,Ave6Month,Ave9Month,Ave12Month")
        If UCase(dbTable) = "PRODCSGNUPD" Then FieldList = LCase("Location,MinLvlQty,MaxLvlQty")
        If UCase(dbTable) = "PRODFILTER" Then FieldList = LCase("Part,GrpCode,SubGroup,PrefSupp,PrefSupp2,Brand,CodeField,Category,PriceList,LastModified")

        ' "120Days" is a field name that starts with a digit, and it is matched as plain text like
        ' every other entry.
        If UCase(dbTable) = "CUSTOMERGET" Then FieldList = LCase("CustCode,BillTo,Name,Address1,Address2,Address3,PCode,Delad1,Delad2,Delad3,DelPCode,Phone,Fax,Internet,Mobile,Contact1,Contact2,SalesMan,Area,RptCode,PriceLvl,PriceAs,FSale,LSale,CrdLmt,Terms,BsbNo,AcctNo,Current,ThirtyDays,SixtyDays,NinetyDays,Total,Bank,Branch,Drawer,LastPdAmt,LastPdDate,AcnNo,FrtRate,Courier,Future,Notes,BkOrd,ChkCredit,Budget,CashDisc,NoPromo,Financed,120Days,MktCode,NoFreight,Rebate,Fee,Cycle,ABN,GSTExempt,LastModified,ID,AccountsEmail,SalesEmail,EmailInvoiceYN,CustomerType,CreateDate,CommRate")
        If UCase(dbTable) = "CUSTOMERUPD" Then FieldList = LCase("Name,Address1,Address2,Address3,PCode,Delad1,Delad2,Delad3,DelPCode,Phone,Fax,Internet,Mobile,Contact1,Contact2,SalesMan,Area,RptCode,PriceLvl,PriceAs,FSale,LSale,CrdLmt,Terms,BsbNo,AcctNo,Bank,Branch,Drawer,AcnNo,FrtRate,Courier,Notes,BkOrd,Budget,Financed,MktCode,NoFreight,Fee,Cycle,ABN,GSTExempt,ID,AccountsEmail,SalesEmail,EmailInvoiceYN,CustomerType,CommRate")

        If UCase(dbTable) = "PBSTRANSFLD" Then FieldList = LCase("ID,Name,CustCode,BillTo,OrderNo,PackSlip,Area,TrnType,Date,DueDate,InvNo,Reference,BatchNo,SubTotal,GST,Freight,Total,Paid,UnPaid,PmtMethod,Items,DeptCode,Message,Salesman,ShipDate,Courier,Cartons,Connote,Weight,PackedBy,CheckedBy,Address1,Address2,Address3,DelNme,Delad1,Delad2,Delad3,SuppCode,TransTime,Internet,Status,OrderStatus")
        If UCase(dbTable) = "PBSTRANSFILT" Then FieldList = LCase("ID,CustCode,BillTo,OrderNo,PackSlip,Area,TrnType,InvNo,Reference,BatchNo,PmtMethod,DeptCode,Salesman,Courier,Connote,PackedBy,CheckedBy,SuppCode")

        If UCase(dbTable) = "STKTRANSFLD" Then FieldList = LCase("Lne,ID,Part,Desc,Ord,Supp,BkOrd,RefPrice,Price,Nett,GST,SuppPart,Disc,DueDate,GrpCode,SubGroup,Location,ShipDate")

        ' Splitting on commas means a list entry must match the whole lowercased field name, not
        ' just part of it.
        aFields = FieldList.Split(",")
        Return aFields.Contains(LCase(dbField))

    End Function

    '----------------------------------------------------------------------------------------
    ' GetInfoFields
    '----------------------------------------------------------------------------------------
    Friend Function getInfoFields(ByVal DBLocation As String, ByVal serverIP As String) As System.Data.DataRow
        ' Reads a single row of company-wide settings from four tables joined without conditions.
        ' The caller gets that first row, or Nothing on any failure, so callers must check for
        ' Nothing before reading columns.
        Try
            ' These locals set the remote request: database file, record limit "0", typed data on,
            ' and a flag that allows only one retry.
            Dim sqlInfo As String, db$ = "pbs.mdb", MaxRecords$ = "0", TypedData As Boolean = True, ServerRetry As Boolean = False
            sqlInfo = "select info.Name, PbsDate, GSTIncPrice, TaxRateG, SalesCtrl,PurchCtrl,AddFreight, GLYN, CsgnYN,CsgnWH,POSFreightIncGst, "
            sqlInfo &= "info.YearEndMth,pbsinfo.UpdateCurrentCost,PriceFOB,PackToObserveOrderLevel,PackConversion,ROUnitQty, "
            sqlInfo &= "EmailCSV,RefPriceB,SyncLocationQty "
            sqlInfo &= " from info,pbsinfo,businfo,glinfo"
            Dim ds As New DataSet
            Dim WebData$
            ' Runs at most twice. If the first result's DataSetName starts with "!", it waits
            ' through Delay() and tries again; the second result is kept whatever it holds.
            While 1
                ' An empty serverIP reads the local database through GetPBSData. Otherwise the SQL
                ' and options are sent as form-style parameters to the remote server.
                If serverIP = "" Then
                    ds = GetPBSData(sqlInfo, "Info", DBLocation, "pbs.mdb")
                Else
                    WebData = "f=getpbsdatadx&sql=" & fnWeb(sqlInfo) & "&lcn=" & DBLocation & "&db=" & db & "&maxrecs=" & MaxRecords & "&typeData=" & TypedData
                    ds = GetServerData(serverIP, WebData)
                End If
                If Mid(ds.DataSetName, 1, 1) = "!" And Not ServerRetry Then
                    ServerRetry = True
                    Delay()
                Else
                    Exit While
                End If
            End While

            ' No rows raises an exception that the Catch below turns into Nothing. An error
            ' DataSet without tables also ends up as Nothing through the same Catch.
            If ds.Tables(0).Rows.Count = 0 Then Throw New Exception("Peach Info fields not valid")

            Return ds.Tables(0).Rows(0)

        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    '----------------------------------------------------------------------------------------
    ' getWebDataCall
    ' Common handling for call to webserver, including posting data
    '----------------------------------------------------------------------------------------
    Public Function getWebDataCall(ByVal serverIP As String, ByVal param As String) As String
        ' Posts param to the fixed server page with a key appended and returns the response
        ' decoded as UTF-8. Every failure, including a server reply that starts with "!", comes
        ' back as "!Error: " plus the message with its "!" characters removed. For example, a
        ' reply "!Bad" becomes "!Error: Bad", so callers only need to test the first character.
        Try
            Dim url As String = setProtocol(serverIP) & "/peachonline/peachonlineserver.aspx"
            Dim ResultData As String = ""
            Using client As New WebClient()
                ' Setting Proxy to Nothing makes the request connect directly instead of through a
                ' system proxy.
                client.Proxy = Nothing
                client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                ' The body is encoded as ASCII, so characters outside that range cannot travel in
                ' it as-is. The content-type header tells the server to read it as form fields.
                Dim postData As Byte() = Encoding.ASCII.GetBytes(fnKey(param))
                Dim response As Byte() = client.UploadData(New Uri(url), "POST", postData)
                ResultData = Encoding.UTF8.GetString(response)

                If Mid(ResultData, 1, 1) = "!" Then
                    Throw New Exception(ResultData)
                End If

            End Using
            Return ResultData

        Catch ex As Exception
            Return "!Error: " & Replace(ex.Message, "!", "")
        End Try
    End Function

    Friend Function setProtocol(ServerIP As String) As String
        Dim prtcl As String = "http://"
        If InStr(LCase(ServerIP), "http") = 1 Then prtcl = ""
        Return prtcl & ServerIP
    End Function


    ''' <summary>
    ''' Returns the parameter string with "&amp;key=&lt;number&gt;" appended. If a key is already
    ''' present, addKey returns "" and the string passes through unchanged.
    ''' </summary>
    Private Function fnKey(strParam As String) As String
        Return strParam & addKey(strParam)

    End Function


    ''' <summary>
    ''' Builds the key as the sum of each character code times the square of its 1-based position,
    ''' over at most the first 300 characters. The sum is reduced modulo 10,000,000 and then
    ''' 90,000,000 is added, which always gives eight digits from 90000000 to 99999999. For example,
    ''' "ab" gives 97*1 + 98*4 = 489, so the result is "&amp;key=90000489".
    ''' </summary>
    Private Function addKey(ByVal strParam As String) As String
        Dim value As Double


        Dim ret As String = ""
        Dim ln As Integer = Len(strParam)
        For i As Integer = 1 To ln
            If i <= 300 Then
                ' The i <= 300 test stops characters past position 300 from adding to the sum,
                ' although the loop still walks the whole string.
                value = value + (Asc(Mid(strParam, i, 1)) * i * i)
            End If
        Next

        value = (value Mod 10000000) + 90000000

        If InStr(LCase(strParam), "&key=") = 0 Then
            ' Str puts a leading space before a positive number, and Trim removes it so the key is
            ' digits only.
            Return "&key=" & Trim(Str(value)) & ret
        Else
            Return ""
        End If

    End Function


    '----------------------------------------------------------------------------------------
    ' GetServerData
    '----------------------------------------------------------------------------------------
    Public Function GetServerData(ByVal ServerURL As String, ByVal postdata As String) As System.Data.DataSet
        ' Switches the current thread to the en-AU culture before the call. This affects how
        ' numbers and dates are formatted and parsed on this thread for the rest of the request.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")

        ' values(2) declares three slots (0 to 2). Only the URL and the post data are filled in,
        ' by position.
        Dim values(2) As Object
        values(0) = ServerURL
        values(1) = postdata
        Dim PeachOnlineServer As New Global.PeachOnlineServer.PeachOnlineServer
        Dim expectedType As String = ""
        Return PeachOnlineServer.GetServerDataObj(values)
    End Function
    ''' <summary>
    ''' Same as GetServerData, but returns the server's result as a string instead of a DataSet.
    ''' </summary>
    Public Function GetServerDataDX(ByVal ServerURL As String, ByVal postdata As String) As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Dim values(2) As Object
        values(0) = ServerURL
        values(1) = postdata
        Dim PeachOnlineServer As New Global.PeachOnlineServer.PeachOnlineServer
        Dim expectedType As String = ""
        Return PeachOnlineServer.GetServerDataDXObj(values)
    End Function

    '----------------------------------------------------------------------------------------
    ' GetProductDetailsDX
    '----------------------------------------------------------------------------------------
    Private Function GetProductDetailsDX(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal SuppCode As String, ByVal DBLocation As String, ByVal RebateYN As Boolean, Optional ProductFields As String = "", Optional PricingDate As String = "", Optional FuturePricing As Boolean = False, Optional AltSuppCode As String = "") As String
        ' The argument order in this array is what the matching server method reads by index, so
        ' adding or reordering a parameter shifts every later slot. The same rule applies to each
        ' wrapper below.
        Dim values(10) As Object
        values(0) = dx
        values(1) = WHArea
        values(2) = CustCode
        values(3) = SuppCode
        values(4) = DBLocation
        values(5) = RebateYN
        values(6) = ProductFields
        values(7) = PricingDate
        values(8) = FuturePricing
        values(9) = AltSuppCode
        Dim PeachOnlineServer As New Global.PeachOnlineServer.PeachOnlineServer
        Dim expectedType As String = ""
        Return PeachOnlineServer.GetProductDetailsDXObj(values)
    End Function
    '----------------------------------------------------------------------------------------
    ' GetProductMultiSearchDX
    '----------------------------------------------------------------------------------------
    Private Function GetProductMultiSearchDX(ByVal Srch As String, ByVal sqlWhere As String, ByVal productsYN As Boolean, _
                                             ByVal alternatesYN As Boolean, ByVal referenceYN As Boolean, ByVal WHArea As String,
                                             ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String,
                                             ByVal SuppCode As String, ByVal RebateYN As Boolean, ByVal PricingQty As Single,
                                             Optional ByVal ExtraProdFlds As String = "", Optional ByVal ExtraRefFlds As String = "",
                                             Optional ByVal SuppressHidden As Boolean = False, Optional ByVal SortAltByPrimary As Boolean = False) As String
        ' Sixteen arguments go into slots 0 to 15 in declaration order, and the optional extras
        ' and flags take the last four slots.
        Dim values(16) As Object
        values(0) = Srch
        values(1) = sqlWhere
        values(2) = productsYN
        values(3) = alternatesYN
        values(4) = referenceYN
        values(5) = WHArea
        values(6) = DBLocation
        values(7) = SearchRecords
        values(8) = CustCode
        values(9) = SuppCode
        values(10) = RebateYN
        values(11) = PricingQty
        values(12) = ExtraProdFlds
        values(13) = ExtraRefFlds
        values(14) = SuppressHidden
        values(15) = SortAltByPrimary
        Dim PeachOnlineServer As New Global.PeachOnlineServer.PeachOnlineServer
        Dim expectedType As String = ""
        Return PeachOnlineServer.GetProductMultiSearchDXObj(values)
    End Function
    '----------------------------------------------------------------------------------------
    ' GetstktransProductDX
    '----------------------------------------------------------------------------------------
    Private Function GetStktransProductDX(ByVal srchID As String, ByVal WHArea As String, ByVal DBLocation As String, Optional ByVal AreaDetailsYN As Boolean = False) As String
        ' Packs the search ID, area, location and the optional area-details flag for the
        ' stock-transaction product lookup.
        Dim values(4) As Object
        values(0) = srchID
        values(1) = WHArea
        values(2) = DBLocation
        values(3) = AreaDetailsYN
        Dim PeachOnlineServer As New Global.PeachOnlineServer.PeachOnlineServer
        Dim expectedType As String = ""
        Return PeachOnlineServer.GetStktransProductDXObj(values)
    End Function

    '----------------------------------------------------------------------------------------
    ' GetProductDataDX
    '----------------------------------------------------------------------------------------
    Private Function GetProductDataDX(ByVal productcontrolfields As String, ByVal part As String, ByVal navigate As Integer, _
                                      ByVal bufferRecords As Integer, ByVal DBLocation As String, ByVal db As String,
                                      ByVal Area As String, ByVal ProdAlt As Boolean, ByVal ProdCsgn As Boolean,
                                      ByVal ProdGrph As Boolean, ByVal dxUpdate As String, ByVal dxTable As String,
                                      Optional ByVal filterSQL As String = "") As String
        ' Slot 12 holds filterSQL and defaults to "", so callers that leave it out still fill
        ' every slot up to it.
        Dim values(13) As Object
        values(0) = productcontrolfields
        values(1) = part
        values(2) = navigate
        values(3) = bufferRecords
        values(4) = DBLocation
        values(5) = db
        values(6) = Area
        values(7) = ProdAlt
        values(8) = ProdCsgn
        values(9) = ProdGrph
        values(10) = dxUpdate
        values(11) = dxTable
        values(12) = filterSQL
        Dim PeachOnlineServer As New Global.PeachOnlineServer.PeachOnlineServer
        Dim expectedType As String = ""
        Return PeachOnlineServer.GetProductDataDXObj(values)
    End Function

    '----------------------------------------------------------------------------------------
    ' GetPBSData
    '----------------------------------------------------------------------------------------
    Private Function GetPBSData(ByVal SrchSQL$, ByVal SrchTbl$, ByVal DBLocation$, Optional ByVal db$ = "", Optional ByVal maxRecords% = 0, _
               Optional ByVal TypedData As Boolean = False, Optional ByVal RemoteServerIP$ = "", Optional ByVal pageField$ = "", _
               Optional ByVal ownerLock As Boolean = False, Optional ByVal key$ = "") As DataSet
        ' Passes the SQL, table name, location and paging and locking options through unchanged.
        ' The returned DataSet carries failures as a DataSetName starting with "!", which
        ' getInfoFields tests for.
        Dim values(10) As Object
        values(0) = SrchSQL
        values(1) = SrchTbl
        values(2) = DBLocation
        values(3) = db
        values(4) = maxRecords
        values(5) = TypedData
        values(6) = RemoteServerIP
        values(7) = pageField
        values(8) = ownerLock
        values(9) = key
        Dim PeachOnlineServer As New Global.PeachOnlineServer.PeachOnlineServer
        Dim expectedType As String = ""
        Return PeachOnlineServer.GetPBSDataObj(values)
    End Function

    '----------------------------------------------------------------------------------------
    ' GetXDS
    '----------------------------------------------------------------------------------------
    Private Function GetXDS(ByVal ds As DataSet, ByVal db As String, ByVal TableName As String, ByVal Index1 As String, ByVal Index2 As String) As DataSet
        ' Hands an existing DataSet to the server method together with a database name, a table
        ' name and two index names.
        Dim values(5) As Object
        values(0) = ds
        values(1) = db
        values(2) = TableName
        values(3) = Index1
        values(4) = Index2
        Dim PeachOnlineServer As New Global.PeachOnlineServer.PeachOnlineServer
        Dim expectedType As String = ""
        Return PeachOnlineServer.GetXDSObj(values)
    End Function

    '----------------------------------------------------------------------------------------
    ' GetCustomerPricingDT
    '----------------------------------------------------------------------------------------
    Private Function GetCustomerPricingDT(ByVal dtProduct As DataTable, ByVal DBLocation As String, ByVal CustCode As String, ByVal RebateYN As Boolean, ByVal PromoYN As Boolean, Optional ByVal F8Only As Boolean = False, Optional ByVal ServerIP As String = "", Optional ByVal showqtypriceYN As Boolean = False, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As DataTable
        ' Passes the product table and pricing options, such as customer, rebate, promo, date and
        ' future pricing, and returns the DataTable the server produces.
        Dim values(10) As Object
        values(0) = dtProduct
        values(1) = DBLocation
        values(2) = CustCode
        values(3) = RebateYN
        values(4) = PromoYN
        values(5) = F8Only
        values(6) = ServerIP
        values(7) = showqtypriceYN
        values(8) = PricingDate
        values(9) = FuturePricing
        Dim PeachOnlineServer As New Global.PeachOnlineServer.PeachOnlineServer
        Dim expectedType As String = ""
        Return PeachOnlineServer.GetCustomerPricingDTObj(values)
    End Function

    '----------------------------------------------------------------------------------------
    ' UpdatePbsDataDX
    '----------------------------------------------------------------------------------------
    Private Function UpdatePbsDataDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String, Optional ByVal remoteServerIP As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key$ = "") As String
        ' Replaces "&" with "^" and "<" with "`" before either branch. In the remote branch this
        ' keeps the payload from containing an "&" that would split it into separate form
        ' parameters.
        dx = dx.Replace("&", "^").Replace("<", "`")
        Dim values(7) As Object
        values(0) = dx
        values(1) = dxTable
        values(2) = dbLocation
        values(3) = db
        values(4) = remoteServerIP
        values(5) = ownerLock
        values(6) = key
        Dim PeachOnlineServer As New Global.PeachOnlineServer.PeachOnlineServer
        Dim expectedType As String = ""
        ' With no remote server the update goes straight to the server object. Otherwise it is
        ' sent as a keyed form string through GetServerDataDXObj with a two-slot payload.
        If remoteServerIP = "" Then
            Return PeachOnlineServer.UpdatePbsDataDXObj(values)
        Else
            'UPDATE ON REMOTE SERVER THROUGH HTTP RATHER THAN WEBSERVICE
            Dim webdata$ = "f=updatepbsdatadx&" & "dx=" & dx & "&tbl=" & dxTable & "&lcn=" & dbLocation & "&db=" & db & _
                "&serverip=" & "" & "&ownerlock=" & CStr(ownerLock)
            values = New Object(2) {}
            values(0) = remoteServerIP
            ' fnKey adds "&key=" computed over the whole request string, so any change to the
            ' fields above changes the key.
            values(1) = fnKey(webdata)
            Return PeachOnlineServer.GetServerDataDXObj(values)
        End If
    End Function


    '----------------------------------------------------------------------------------------
    ' updateFileDataDelimited
    '----------------------------------------------------------------------------------------
    Private Function updateFileDataDelimited(ByVal folderName As String, ByVal fileName As String, ByVal fileHeaderRow As String, ByVal fileDetailsRow As String) As String
        ' Passes a folder, a file name, a header row and a detail row, and returns the server's
        ' string result.
        Dim values(3) As Object
        values(0) = folderName
        values(1) = fileName
        values(2) = fileHeaderRow
        values(3) = fileDetailsRow
        Dim PeachOnlineServer As New Global.PeachOnlineServer.PeachOnlineServer
        Dim expectedType As String = ""
        Return PeachOnlineServer.updateFileDataDelimitedOBJ(values)
    End Function

    '----------------------------------------------------------------------------------------
    ' UpdateTransactionDX
    '----------------------------------------------------------------------------------------
    Private Function UpdateTransactionDX(ByVal dx As String, ByVal TrnType As String, ByVal dbLocation As String) As String
        ' Uses the same "&" and "<" substitution as UpdatePbsDataDX before the transaction text is
        ' handed to the server object.
        dx = dx.Replace("&", "^").Replace("<", "`")
        Dim values(3) As Object
        values(0) = dx
        values(1) = TrnType
        values(2) = dbLocation
        Dim PeachOnlineServer As New Global.PeachOnlineServer.PeachOnlineServer
        Dim expectedType As String = ""
        Return PeachOnlineServer.UpdateTransactionDXobj(values)
    End Function
    '----------------------------------------------------------------------------------------
    ' RefreshPbsDate
    '----------------------------------------------------------------------------------------
    Private Function RefreshPbsDate(ByVal DBLocation As String) As String
        ' Sends only the location. values(1) declares two slots, and the second is left empty.
        Dim values(1) As Object
        values(0) = DBLocation
        Dim PeachOnlineServer As New Global.PeachOnlineServer.PeachOnlineServer
        Dim expectedType As String = ""
        Return PeachOnlineServer.RefreshPbsDateObj(values)
    End Function

    ''' <summary>
    ''' Parses "dx" text into a DataTable of string columns. "~|" separates records, "~_" separates
    ''' fields, and the first record holds the column names. Each record begins with a field
    ''' separator, so element 0 of every split is skipped. For example, "~_Part~_Descr~|~_A1~_Bolt"
    ''' gives the columns Part and Descr and one row with A1 and Bolt.
    ''' </summary>
    Private Function CreateDataTableFromDX(dx As String) As DataTable
        Dim PbsMsg$ = ""

        Dim fld As String
        Dim record As String
        Dim dxString As String
        Dim colField As String
        Dim dxArray() As String
        Dim fields() As String
        Dim colArray() As String
        Dim dt As DataTable = New DataTable("dt")
        Dim ctr, s, recCount As Integer

        ' ASCII control characters 31, 30 and 29 act as internal separators that cannot be
        ' confused with the tilde sequences.
        colField = ChrW(31)
        fld = ChrW(30)
        record = ChrW(29)

        ' "~~" is replaced first, so in text like "~~_" the pair "~~" is taken before "~_" can
        ' match. Changing this order changes where fields split.
        dx = dx.Replace("~~", colField)
        dx = dx.Replace("~_", fld)
        dx = dx.Replace("~|", record)

        dxArray = dx.Split(record)
        colArray = dxArray(0).Split(fld)
        ctr = 0
        ' Header entries that are empty are skipped, and data in those positions is dropped. A
        ' repeated column name makes Columns.Add throw here, outside the Try, so the exception
        ' reaches the caller.
        For s = 1 To colArray.Length - 1
            If colArray(s) > "" Then
                dt.Columns.Add(colArray(s), Type.GetType("System.String"))
                ctr = ctr + 1
            End If
        Next

        ' Text with no record separator yields columns but no rows.
        Try
            For recCount = 1 To dxArray.Length - 1
                fields = dxArray(recCount).Split(fld)
                Dim dr As DataRow = dt.NewRow
                ' A record with more fields than the header indexes past colArray and throws. The
                ' Catch then returns the rows added so far.
                For s = 1 To fields.Length - 1
                    If colArray(s) > "" Then
                        ' Values are trimmed, and appending "" turns Nothing into an empty string.
                        dr(colArray(s)) = Trim(fields(s) & "")
                    End If
                Next
                dt.Rows.Add(dr)
            Next
            Return dt

        Catch ex As Exception
            PbsMsg = ex.Message
            ' Errors are reported in-band: the table name becomes "!" followed by the first 100
            ' characters of the message, matching the "!" convention used elsewhere.
            dt.TableName = "!" & Mid(PbsMsg, 1, 100)
            Return dt
        End Try
    End Function

End Class
