Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Data.OleDb
Imports PeachOnlineServer.PeachOnlineServer
Imports PeachAPI.ConnectionHelper
Imports System.Data.SqlClient
Imports System.Drawing.Text
Imports System.IO.Compression
Imports System.Timers
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Data

Partial Public Class PeachAPI
    Inherits System.Web.UI.Page

#Region "SALES LOGIC"
    'Functions to save new records to the Pbstrans.
    'This contains the records added at the commit time 
    'ie: when saving a new invoice or order.

    Private Function CreateStktransDT(trnType As String) As DataTable
        ' Builds the empty line-item table for one transaction type, and trnType picks the column
        ' layout. A code other than IE, CO, SO, GI, BT or ST returns a table named "Stktrans" with
        ' no columns, so later reads or writes by column name would fail. Unlike the Pbstrans
        ' builders, no starter row is added here; callers add one DataRow per line.
        Dim dtStkTrans As New DataTable("Stktrans")
        ' Every column in these tables is either String or Double. Quantities and most amounts are
        ' Doubles, while codes, descriptions and a few value-like fields stay as text.
        Dim strType = Type.GetType("System.String")
        Dim dblType = Type.GetType("System.Double")
        ' UCase makes the match case-insensitive, so "co" selects the same layout as "CO".
        ' Customer invoices (IE) and customer orders (CO) share this one line layout, and ApplyUID
        ' and CustomerPart appear only here. Each If tests a different literal, so at most one
        ' block runs. That keeps a column name from being added twice, which would make
        ' Columns.Add throw a DuplicateNameException.
        If UCase(trnType) = "IE" Or UCase(trnType) = "CO" Then
            dtStkTrans.Columns.Add("UID", dblType)
            dtStkTrans.Columns.Add("ApplyUID", dblType)
            dtStkTrans.Columns.Add("Lne", dblType)
            dtStkTrans.Columns.Add("Part", strType)
            dtStkTrans.Columns.Add("Desc", strType)
            dtStkTrans.Columns.Add("Taxcode", strType)
            dtStkTrans.Columns.Add("Ord", dblType)
            dtStkTrans.Columns.Add("Supp", dblType)
            dtStkTrans.Columns.Add("BOrd", dblType)
            dtStkTrans.Columns.Add("RefPrice", dblType)
            ' Disc and UnitCost are String columns while Price and Nett are Doubles. A discount or
            ' unit cost is therefore kept as the text supplied, and any arithmetic on it must
            ' convert it first.
            dtStkTrans.Columns.Add("Disc", strType)
            dtStkTrans.Columns.Add("Price", dblType)
            dtStkTrans.Columns.Add("Nett", dblType)
            dtStkTrans.Columns.Add("UnitCost", strType)
            dtStkTrans.Columns.Add("SerialNo", strType)
            dtStkTrans.Columns.Add("CustomerPart", strType)
            dtStkTrans.Columns.Add("IDLine", strType)
        End If

        ' The SO line layout has no ApplyUID, BOrd or Disc. It adds an ID string, a per-line
        ' SalesTax Double, and text fields Packslip, SOCOBkMark, Reference and StoredPart.
        If UCase(trnType) = "SO" Then
            dtStkTrans.Columns.Add("UID", dblType)
            dtStkTrans.Columns.Add("ID", strType)
            dtStkTrans.Columns.Add("Lne", dblType)
            dtStkTrans.Columns.Add("SuppPart", strType)
            dtStkTrans.Columns.Add("Part", strType)
            dtStkTrans.Columns.Add("Desc", strType)
            dtStkTrans.Columns.Add("Ord", dblType)
            dtStkTrans.Columns.Add("Supp", dblType)
            dtStkTrans.Columns.Add("Price", dblType)
            dtStkTrans.Columns.Add("Nett", dblType)
            dtStkTrans.Columns.Add("SalesTax", dblType)
            dtStkTrans.Columns.Add("Packslip", strType)
            dtStkTrans.Columns.Add("SOCOBkMark", strType)
            dtStkTrans.Columns.Add("Reference", strType)
            dtStkTrans.Columns.Add("StoredPart", strType)
            dtStkTrans.Columns.Add("IDLine", strType)
        End If

        ' GI is the widest line layout at 27 columns. It is the only one with Location, per-line
        ' Freight, PreTax and the numbered price columns. MU and PkSize are strings, while Cost
        ' and Freight are Doubles.
        If UCase(trnType) = "GI" Then
            dtStkTrans.Columns.Add("UID", dblType)
            dtStkTrans.Columns.Add("Lne", dblType)
            dtStkTrans.Columns.Add("Part", strType)
            dtStkTrans.Columns.Add("Desc", strType)
            dtStkTrans.Columns.Add("Ord", dblType)
            dtStkTrans.Columns.Add("Supp", dblType)
            dtStkTrans.Columns.Add("BOrd", dblType)
            dtStkTrans.Columns.Add("MU", strType)
            dtStkTrans.Columns.Add("PkSize", strType)
            dtStkTrans.Columns.Add("Cost", dblType)
            ' Six separate Double columns Price1 to Price6 exist, so a name built as "Price" & n
            ' resolves only for n from 1 to 6.
            dtStkTrans.Columns.Add("Price1", dblType)
            dtStkTrans.Columns.Add("Price2", dblType)
            dtStkTrans.Columns.Add("Price3", dblType)
            dtStkTrans.Columns.Add("Price4", dblType)
            dtStkTrans.Columns.Add("Price5", dblType)
            dtStkTrans.Columns.Add("Price6", dblType)
            dtStkTrans.Columns.Add("SuppPart", strType)
            dtStkTrans.Columns.Add("PreTax", dblType)
            dtStkTrans.Columns.Add("SalesTax", dblType)
            dtStkTrans.Columns.Add("Nett", dblType)
            dtStkTrans.Columns.Add("Freight", dblType)
            dtStkTrans.Columns.Add("PackSlip", strType)
            dtStkTrans.Columns.Add("Reference", strType)
            dtStkTrans.Columns.Add("SerialNo", strType)
            dtStkTrans.Columns.Add("StoredPart", strType)
            dtStkTrans.Columns.Add("IDLine", strType)
            dtStkTrans.Columns.Add("Location", strType)
        End If

        ' BT lines carry only UID, Lne, Part, Desc, a single Qty and IDLine. There are no price,
        ' cost or tax columns, so a BT line table holds quantities but no money amounts.
        If UCase(trnType) = "BT" Then
            dtStkTrans.Columns.Add("UID", dblType)
            dtStkTrans.Columns.Add("Lne", dblType)
            dtStkTrans.Columns.Add("Part", strType)
            dtStkTrans.Columns.Add("Desc", strType)
            dtStkTrans.Columns.Add("Qty", dblType)
            dtStkTrans.Columns.Add("IDLine", strType)
        End If

        ' ST rows have no UID, Lne or IDLine, so Part is the only field naming a line. No primary
        ' key or unique constraint is set, so nothing stops two rows with the same Part. NewCost
        ' is a String column.
        If UCase(trnType) = "ST" Then
            dtStkTrans.Columns.Add("Part", strType)
            dtStkTrans.Columns.Add("Qty", dblType)
            dtStkTrans.Columns.Add("NewCost", strType)
        End If

        ' The table goes back with columns only: no rows, no constraints and no primary key.
        Return dtStkTrans
    End Function

    Private Function CreatePbstransDT_IE() As DataTable

        ' Builds the one-row header table for an IE transaction, 71 columns in all. Every field on
        ' that single row gets a default, so callers can assign only the fields they know and read
        ' any other without checking for DBNull.
        Dim dtPbsTrans As New DataTable("Pbstrans")
        Dim strType = Type.GetType("System.String")
        Dim dblType = Type.GetType("System.Double")
        dtPbsTrans.Columns.Add("UID", dblType)
        dtPbsTrans.Columns.Add("TransactionType", strType)
        dtPbsTrans.Columns.Add("ID", strType)
        dtPbsTrans.Columns.Add("CustCode", strType)
        dtPbsTrans.Columns.Add("Billto", strType)
        dtPbsTrans.Columns.Add("Name", strType)
        dtPbsTrans.Columns.Add("Address1", strType)
        dtPbsTrans.Columns.Add("Address2", strType)
        dtPbsTrans.Columns.Add("Address3", strType)
        dtPbsTrans.Columns.Add("DelNme", strType)
        dtPbsTrans.Columns.Add("DelAd1", strType)
        dtPbsTrans.Columns.Add("DelAd2", strType)
        dtPbsTrans.Columns.Add("DelAd3", strType)
        dtPbsTrans.Columns.Add("Orderno", strType)
        dtPbsTrans.Columns.Add("PackSlip", strType)
        dtPbsTrans.Columns.Add("TaxNumber", strType)
        dtPbsTrans.Columns.Add("Salesman", strType)
        ' DueDate, EntryDate, PayDate and PbsDate are String columns. Dates therefore travel as
        ' text, and on the starter row they hold "" rather than any date value.
        dtPbsTrans.Columns.Add("DueDate", strType)
        dtPbsTrans.Columns.Add("Courier", strType)
        dtPbsTrans.Columns.Add("ConNote", strType)
        dtPbsTrans.Columns.Add("Cartons", strType)
        dtPbsTrans.Columns.Add("PackedBy", strType)
        dtPbsTrans.Columns.Add("Weight", strType)
        dtPbsTrans.Columns.Add("Labels", strType)
        dtPbsTrans.Columns.Add("SubTotal", dblType)
        dtPbsTrans.Columns.Add("Freight", dblType)
        dtPbsTrans.Columns.Add("Labour", dblType)
        dtPbsTrans.Columns.Add("SalesTax", dblType)
        dtPbsTrans.Columns.Add("Total", dblType)
        dtPbsTrans.Columns.Add("Note", strType)
        dtPbsTrans.Columns.Add("EntryDate", strType)
        dtPbsTrans.Columns.Add("COReference", strType)
        dtPbsTrans.Columns.Add("CsgnIE", strType)
        dtPbsTrans.Columns.Add("CsgnList", strType)
        dtPbsTrans.Columns.Add("CsgnFrom", strType)
        dtPbsTrans.Columns.Add("Recall", strType)
        dtPbsTrans.Columns.Add("Account", strType)
        dtPbsTrans.Columns.Add("Backorders", strType)
        dtPbsTrans.Columns.Add("Scan", strType)
        dtPbsTrans.Columns.Add("UserID", strType)
        dtPbsTrans.Columns.Add("CashDiscRate", strType)
        dtPbsTrans.Columns.Add("CashDiscAmount", strType)
        dtPbsTrans.Columns.Add("CommRate", strType)
        dtPbsTrans.Columns.Add("CommAmount", strType)
        dtPbsTrans.Columns.Add("PayDays", strType)
        dtPbsTrans.Columns.Add("PayDate", strType)
        dtPbsTrans.Columns.Add("PayMethod", strType)
        dtPbsTrans.Columns.Add("AllowCashDisc", strType)
        dtPbsTrans.Columns.Add("KitUpdating", strType)
        ' Tendered, Change and InvPaid are Doubles here, so they start at 0 on the starter row.
        ' The cash and commission rates and amounts just above are Strings and start as "".
        dtPbsTrans.Columns.Add("Tendered", dblType)
        dtPbsTrans.Columns.Add("Change", dblType)
        dtPbsTrans.Columns.Add("InvType", strType)
        dtPbsTrans.Columns.Add("CurrentDept", strType)
        dtPbsTrans.Columns.Add("AdjustStock", strType)
        dtPbsTrans.Columns.Add("GLCode", strType)
        dtPbsTrans.Columns.Add("Drawer", strType)
        dtPbsTrans.Columns.Add("Bank", strType)
        dtPbsTrans.Columns.Add("Branch", strType)
        dtPbsTrans.Columns.Add("BankReference", strType)
        dtPbsTrans.Columns.Add("InvoicedBy", strType)
        dtPbsTrans.Columns.Add("CheckedBy", strType)
        dtPbsTrans.Columns.Add("AuthCode", strType)
        dtPbsTrans.Columns.Add("COUserID", strType)
        dtPbsTrans.Columns.Add("InvPaid", dblType)
        dtPbsTrans.Columns.Add("ApplyInvoiceNo", strType)
        ' BatchID is a Double in this layout but a String in the CO, SO, GI and BT headers. The
        ' starter row therefore holds 0 here and "" there, and code moving BatchID between these
        ' tables must convert it.
        dtPbsTrans.Columns.Add("BatchID", dblType)
        dtPbsTrans.Columns.Add("PbsDate", strType)
        dtPbsTrans.Columns.Add("InterCompanyStatus", strType)
        dtPbsTrans.Columns.Add("RepriceInvoice", strType)
        dtPbsTrans.Columns.Add("Reference", strType)
        dtPbsTrans.Columns.Add("DeletedRows", strType)
        ' NewRow takes the schema as it stands, so it must come after every Columns.Add. A column
        ' added after this row exists would leave the row holding DBNull for it. The row is added
        ' first and then filled through Rows(0).
        Dim dr As DataRow = dtPbsTrans.NewRow()
        dtPbsTrans.Rows.Add(dr)
        For Each colPbstrans As DataColumn In dtPbsTrans.Columns
            ' Type.GetType returns the single runtime Type object for each type, so comparing with
            ' Is matches exactly the String and Double columns. Since every column here is one of
            ' the two, no field is left DBNull: Rows(0)("Total") reads 0 and Rows(0)("Name") reads
            ' "". A column of any other type would keep DBNull.
            If colPbstrans.DataType Is System.Type.GetType("System.String") Then dtPbsTrans.Rows(0)(colPbstrans.ColumnName) = ""
            ' The Integer literal 0 is widened on assignment into the Double column and stored as
            ' 0.0.
            If colPbstrans.DataType Is System.Type.GetType("System.Double") Then dtPbsTrans.Rows(0)(colPbstrans.ColumnName) = 0
        Next
        Return dtPbsTrans

    End Function

    Private Function CreatePbstransDT_CO() As DataTable

        ' The CO header has 46 columns. Compared with the IE header it drops PackSlip, TaxNumber
        ' and the payment and banking fields. It adds RefNote, OrderStatus, PackSlipNo,
        ' RetrievedFromQuote, StockOrder, QOType, Note2 and Note3.
        Dim dtPbsTrans As New DataTable("Pbstrans")
        Dim strType = Type.GetType("System.String")
        Dim dblType = Type.GetType("System.Double")

        dtPbsTrans.Columns.Add("UID", dblType)
        dtPbsTrans.Columns.Add("TransactionType", strType)
        dtPbsTrans.Columns.Add("ID", strType)
        dtPbsTrans.Columns.Add("CustCode", strType)
        dtPbsTrans.Columns.Add("Billto", strType)
        dtPbsTrans.Columns.Add("Name", strType)
        dtPbsTrans.Columns.Add("Address1", strType)
        dtPbsTrans.Columns.Add("Address2", strType)
        dtPbsTrans.Columns.Add("Address3", strType)
        dtPbsTrans.Columns.Add("DelNme", strType)
        dtPbsTrans.Columns.Add("DelAd1", strType)
        dtPbsTrans.Columns.Add("DelAd2", strType)
        dtPbsTrans.Columns.Add("DelAd3", strType)
        dtPbsTrans.Columns.Add("Orderno", strType)
        dtPbsTrans.Columns.Add("RefNote", strType)
        dtPbsTrans.Columns.Add("OrderStatus", strType)
        dtPbsTrans.Columns.Add("Salesman", strType)
        dtPbsTrans.Columns.Add("DueDate", strType)
        dtPbsTrans.Columns.Add("Courier", strType)
        dtPbsTrans.Columns.Add("ConNote", strType)
        dtPbsTrans.Columns.Add("Cartons", strType)
        dtPbsTrans.Columns.Add("PackedBy", strType)
        dtPbsTrans.Columns.Add("Weight", strType)
        dtPbsTrans.Columns.Add("Labels", strType)
        dtPbsTrans.Columns.Add("SubTotal", dblType)
        dtPbsTrans.Columns.Add("Freight", dblType)
        dtPbsTrans.Columns.Add("Labour", dblType)
        dtPbsTrans.Columns.Add("SalesTax", dblType)
        dtPbsTrans.Columns.Add("Total", dblType)
        dtPbsTrans.Columns.Add("Note", strType)
        dtPbsTrans.Columns.Add("Recall", strType)
        dtPbsTrans.Columns.Add("PackSlipNo", strType)
        dtPbsTrans.Columns.Add("Account", strType)
        dtPbsTrans.Columns.Add("Backorders", strType)
        dtPbsTrans.Columns.Add("UserID", strType)
        dtPbsTrans.Columns.Add("CsgnFrom", strType)
        dtPbsTrans.Columns.Add("CsgnList", strType)
        dtPbsTrans.Columns.Add("RetrievedFromQuote", strType)
        dtPbsTrans.Columns.Add("StockOrder", strType)
        dtPbsTrans.Columns.Add("DeletedRows", strType)

        dtPbsTrans.Columns.Add("QOType", strType)
        dtPbsTrans.Columns.Add("BatchID", strType)
        dtPbsTrans.Columns.Add("PbsDate", strType)
        dtPbsTrans.Columns.Add("Reference", strType)
        dtPbsTrans.Columns.Add("Note2", strType)
        dtPbsTrans.Columns.Add("Note3", strType)

        ' The default fill works the same way as in the IE header. The only Double columns here
        ' are UID, SubTotal, Freight, Labour, SalesTax and Total, so these start at 0. Every other
        ' field, BatchID included, starts as "".
        Dim dr As DataRow = dtPbsTrans.NewRow()
        dtPbsTrans.Rows.Add(dr)
        For Each colPbstrans As DataColumn In dtPbsTrans.Columns
            If colPbstrans.DataType Is System.Type.GetType("System.String") Then dtPbsTrans.Rows(0)(colPbstrans.ColumnName) = ""
            If colPbstrans.DataType Is System.Type.GetType("System.Double") Then dtPbsTrans.Rows(0)(colPbstrans.ColumnName) = 0
        Next
        Return dtPbsTrans

    End Function

    Private Function CreatePbstransDT_SO() As DataTable

        ' The SO header keys on SuppCode rather than CustCode and has no Freight or Labour. Its
        ' only Doubles are UID, SubTotal, SalesTax and Total, so those are the only fields that
        ' start at 0.
        Dim dtPbsTrans As New DataTable("Pbstrans")
        Dim strType = Type.GetType("System.String")
        Dim dblType = Type.GetType("System.Double")

        dtPbsTrans.Columns.Add("UID", dblType)
        dtPbsTrans.Columns.Add("TransactionType", strType)
        dtPbsTrans.Columns.Add("ID", strType)
        dtPbsTrans.Columns.Add("SuppCode", strType)
        dtPbsTrans.Columns.Add("Name", strType)
        dtPbsTrans.Columns.Add("Address1", strType)
        dtPbsTrans.Columns.Add("Address2", strType)
        dtPbsTrans.Columns.Add("Address3", strType)
        dtPbsTrans.Columns.Add("Reference", strType)
        dtPbsTrans.Columns.Add("Ship", strType)
        dtPbsTrans.Columns.Add("ShipDate", strType)
        dtPbsTrans.Columns.Add("EnterBy", strType)
        dtPbsTrans.Columns.Add("DelNme", strType)
        dtPbsTrans.Columns.Add("DelAd1", strType)
        dtPbsTrans.Columns.Add("DelAd2", strType)
        dtPbsTrans.Columns.Add("DelAd3", strType)
        dtPbsTrans.Columns.Add("SubTotal", dblType)
        dtPbsTrans.Columns.Add("SalesTax", dblType)
        dtPbsTrans.Columns.Add("Total", dblType)
        dtPbsTrans.Columns.Add("Note", strType)
        dtPbsTrans.Columns.Add("Recall", strType)

        dtPbsTrans.Columns.Add("SupplierOrdNo", strType)
        dtPbsTrans.Columns.Add("Imported", strType)
        dtPbsTrans.Columns.Add("KitMfg", strType)
        dtPbsTrans.Columns.Add("UpdateCurrentCost", strType)
        dtPbsTrans.Columns.Add("PbsUser", strType)
        dtPbsTrans.Columns.Add("AuthCode", strType)
        dtPbsTrans.Columns.Add("CsgnList", strType)
        dtPbsTrans.Columns.Add("CsgnFrom", strType)
        dtPbsTrans.Columns.Add("ConsolidateOrders", strType)
        dtPbsTrans.Columns.Add("ReplaceToDate", strType)
        dtPbsTrans.Columns.Add("DeletedRows", strType)

        dtPbsTrans.Columns.Add("BatchID", strType)
        dtPbsTrans.Columns.Add("PbsDate", strType)
        dtPbsTrans.Columns.Add("BillTo", strType)
        dtPbsTrans.Columns.Add("Status", strType)

        ' LastRODate and LastROInvoice are String columns. A fresh header holds "" in both, so
        ' code parsing them as a date or number must handle the empty case.
        dtPbsTrans.Columns.Add("LastRODate", strType)
        dtPbsTrans.Columns.Add("LastROInvoice", strType)

        Dim dr As DataRow = dtPbsTrans.NewRow()
        dtPbsTrans.Rows.Add(dr)
        For Each colPbstrans As DataColumn In dtPbsTrans.Columns
            If colPbstrans.DataType Is System.Type.GetType("System.String") Then dtPbsTrans.Rows(0)(colPbstrans.ColumnName) = ""
            If colPbstrans.DataType Is System.Type.GetType("System.Double") Then dtPbsTrans.Rows(0)(colPbstrans.ColumnName) = 0
        Next
        Return dtPbsTrans

    End Function

    Private Function CreatePbstransDT_GI() As DataTable

        ' The GI header, unlike the IE, CO and SO headers, has no ID column. It keeps SuppCode,
        ' OrderNo and InvNo as text. Its Doubles are UID, SubTotal, Freight, SalesTax and Total.
        Dim dtPbsTrans As New DataTable("Pbstrans")
        Dim strType = Type.GetType("System.String")
        Dim dblType = Type.GetType("System.Double")

        dtPbsTrans.Columns.Add("UID", dblType)
        dtPbsTrans.Columns.Add("TransactionType", strType)
        dtPbsTrans.Columns.Add("SuppCode", strType)
        dtPbsTrans.Columns.Add("Name", strType)
        dtPbsTrans.Columns.Add("Address1", strType)
        dtPbsTrans.Columns.Add("Address2", strType)
        dtPbsTrans.Columns.Add("Address3", strType)
        dtPbsTrans.Columns.Add("OrderNo", strType)
        dtPbsTrans.Columns.Add("InvNo", strType)
        dtPbsTrans.Columns.Add("DueDate", strType)
        dtPbsTrans.Columns.Add("EnterBy", strType)
        dtPbsTrans.Columns.Add("GLCode", strType)
        dtPbsTrans.Columns.Add("BillTo", strType)
        dtPbsTrans.Columns.Add("SubTotal", dblType)
        dtPbsTrans.Columns.Add("Freight", dblType)
        dtPbsTrans.Columns.Add("SalesTax", dblType)
        dtPbsTrans.Columns.Add("Total", dblType)

        dtPbsTrans.Columns.Add("CsgnGI", strType)
        dtPbsTrans.Columns.Add("CsgnList", strType)
        dtPbsTrans.Columns.Add("CsgnFrom", strType)
        dtPbsTrans.Columns.Add("DelDocket", strType)
        dtPbsTrans.Columns.Add("Recall", strType)
        dtPbsTrans.Columns.Add("KitMfg", strType)
        dtPbsTrans.Columns.Add("GITfr", strType)
        dtPbsTrans.Columns.Add("BackOrders", strType)
        dtPbsTrans.Columns.Add("DontUpdateSupplier", strType)
        dtPbsTrans.Columns.Add("UpdateCurrentCost", strType)
        dtPbsTrans.Columns.Add("PBSUser", strType)
        dtPbsTrans.Columns.Add("NSCogs", strType)
        dtPbsTrans.Columns.Add("UpdatePrefSupp", strType)
        dtPbsTrans.Columns.Add("BatchID", strType)
        dtPbsTrans.Columns.Add("PbsDate", strType)
        dtPbsTrans.Columns.Add("Reference", strType)
        dtPbsTrans.Columns.Add("DeletedRows", strType)
        dtPbsTrans.Columns.Add("PriorPeriodGI", strType)

        Dim dr As DataRow = dtPbsTrans.NewRow()
        dtPbsTrans.Rows.Add(dr)
        For Each colPbstrans As DataColumn In dtPbsTrans.Columns
            If colPbstrans.DataType Is System.Type.GetType("System.String") Then dtPbsTrans.Rows(0)(colPbstrans.ColumnName) = ""
            If colPbstrans.DataType Is System.Type.GetType("System.Double") Then dtPbsTrans.Rows(0)(colPbstrans.ColumnName) = 0
        Next
        Return dtPbsTrans

    End Function

    Private Function CreatePbstransDT_BT() As DataTable

        ' The BT header has no TransactionType or money columns, but it has both FromArea and
        ' ToArea. UID is its only Double, so after the fill loop UID is 0 and every other field is
        ' "".
        Dim dtPbsTrans As New DataTable("Pbstrans")
        Dim strType = Type.GetType("System.String")
        Dim dblType = Type.GetType("System.Double")

        dtPbsTrans.Columns.Add("UID", dblType)
        dtPbsTrans.Columns.Add("FromArea", strType)
        dtPbsTrans.Columns.Add("ToArea", strType)
        dtPbsTrans.Columns.Add("Status", strType)
        dtPbsTrans.Columns.Add("Name", strType)
        dtPbsTrans.Columns.Add("Address1", strType)
        dtPbsTrans.Columns.Add("Address2", strType)
        dtPbsTrans.Columns.Add("Address3", strType)
        dtPbsTrans.Columns.Add("DelNme", strType)
        dtPbsTrans.Columns.Add("DelAd1", strType)
        dtPbsTrans.Columns.Add("DelAd2", strType)
        dtPbsTrans.Columns.Add("DelAd3", strType)
        dtPbsTrans.Columns.Add("Orderno", strType)
        dtPbsTrans.Columns.Add("Reference", strType)
        dtPbsTrans.Columns.Add("DueDate", strType)
        dtPbsTrans.Columns.Add("Salesman", strType)
        dtPbsTrans.Columns.Add("Courier", strType)
        dtPbsTrans.Columns.Add("ConNote", strType)
        dtPbsTrans.Columns.Add("Cartons", strType)
        dtPbsTrans.Columns.Add("PackedBy", strType)
        dtPbsTrans.Columns.Add("CheckedBy", strType)
        dtPbsTrans.Columns.Add("InvoicedBy", strType)
        dtPbsTrans.Columns.Add("Message", strType)
        dtPbsTrans.Columns.Add("UserID", strType)
        dtPbsTrans.Columns.Add("BatchID", strType)
        dtPbsTrans.Columns.Add("DeletedRows", strType)

        Dim dr As DataRow = dtPbsTrans.NewRow()
        dtPbsTrans.Rows.Add(dr)
        For Each colPbstrans As DataColumn In dtPbsTrans.Columns
            If colPbstrans.DataType Is System.Type.GetType("System.String") Then dtPbsTrans.Rows(0)(colPbstrans.ColumnName) = ""
            If colPbstrans.DataType Is System.Type.GetType("System.Double") Then dtPbsTrans.Rows(0)(colPbstrans.ColumnName) = 0
        Next
        Return dtPbsTrans

    End Function

    Private Function CreatePbstransDT_ST() As DataTable

        ' The ST header holds just five String columns, with no UID and no Double. After the fill
        ' loop every field is "", and the loop's Double test never matches here.
        Dim dtPbsTrans As New DataTable("Pbstrans")
        Dim strType = Type.GetType("System.String")
        Dim dblType = Type.GetType("System.Double")

        dtPbsTrans.Columns.Add("CsgnArea", strType)
        dtPbsTrans.Columns.Add("Status", strType)
        dtPbsTrans.Columns.Add("Comment", strType)
        dtPbsTrans.Columns.Add("GLCode", strType)
        dtPbsTrans.Columns.Add("PBSUser", strType)

        Dim dr As DataRow = dtPbsTrans.NewRow()
        dtPbsTrans.Rows.Add(dr)
        For Each colPbstrans As DataColumn In dtPbsTrans.Columns
            If colPbstrans.DataType Is System.Type.GetType("System.String") Then dtPbsTrans.Rows(0)(colPbstrans.ColumnName) = ""
            If colPbstrans.DataType Is System.Type.GetType("System.Double") Then dtPbsTrans.Rows(0)(colPbstrans.ColumnName) = 0
        Next
        Return dtPbsTrans

    End Function

    '*************************************************************************************************	
    'Code for update customer orders
    '*************************************************************************************************	
    Private Function updateCustOrder(connKey As String, jsonHeader As String, jsonPartsList As String, WHArea As String, IncExTax As String) As String

        ' The profile returned by validateDBArray replaces the fresh instance. Only its ErrorMsg,
        ' DBLcn and ServerIP are read below.
        Dim DBConn As New connectionProfile
        DBConn = validateDBArray(connKey, False)
        ' Mid(...,1,1) takes the first character of ErrorMsg, and a leading "!" marks a failed
        ' validation. An empty ErrorMsg gives "" and so passes. The reply also starts with "!" so
        ' the caller sees the same marker, but the text of ErrorMsg is not passed back.
        If Mid(DBConn.ErrorMsg, 1, 1) = "!" Then
            Return "!Validation failed"
        Else


            ' DBLcn is handed on as the connection string, with ServerIP beside it. Nothing is
            ' opened or queried in this method.
            Dim strConn As String = DBConn.DBLcn
            Dim serverIP As String = DBConn.ServerIP

            ' The literal "CO" selects customer-order handling. The JSON header, parts list,
            ' WHArea and IncExTax pass through unchanged, and whatever prepareSalesTransaction
            ' returns goes back to the caller as is.
            Dim result As String = prepareSalesTransaction("CO", strConn, serverIP, jsonHeader, jsonPartsList, WHArea, IncExTax)
            Return result
        End If
    End Function

    '*************************************************************************************************	
    'Code for update customer invoices
    '*************************************************************************************************	

    Private Function updateCustInvoice(connKey As String, jsonHeader As String, jsonPartsList As String, WHArea As String, IncExTax As String) As String

        ' This matches updateCustOrder except for the transaction code. A change to the validation
        ' or the failure reply must be made in both methods to keep them alike.
        Dim DBConn As New connectionProfile
        DBConn = validateDBArray(connKey, False)
        If Mid(DBConn.ErrorMsg, 1, 1) = "!" Then
            Return "!Validation failed"
        Else


            Dim strConn As String = DBConn.DBLcn
            Dim serverIP As String = DBConn.ServerIP
            ' The literal "IE" marks an invoice. As with orders, the inputs go to
            ' prepareSalesTransaction untouched and its result is returned directly.
            Dim result As String = prepareSalesTransaction("IE", strConn, serverIP, jsonHeader, jsonPartsList, WHArea, IncExTax)
            Return result
        End If
    End Function

#End Region

End Class
