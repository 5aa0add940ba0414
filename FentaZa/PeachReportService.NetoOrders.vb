' Calls the Neto web API for three operations: fetching new orders, looking up customers by
' username, and setting order status with notes. Each function passes its params string through
' GenRpt.alphaX, splits it on "~", builds a JSON body and posts it with postNetoWebClientCall. An
' error acknowledgement, an invalid key, an unresolved host or a leading "!" in the reply is
' turned into an exception. The two readers convert the JSON reply with createDataTableFromJSON
' and return it serialized by NetObj.CreateDXFromDataTable, while the updater returns "Success".
' Every failure inside a Try comes back as a single "!" followed by the message.
Option Compare Text

Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI.WebControls
Imports System.Web.Script.Serialization
Imports System.Data.SqlClient
Imports Microsoft.Reporting.WebForms
Imports System.Math

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page


#Region "Web Methods- Neto Orders, Neto Customers, Update Neto Orders"

    ''' <summary>
    ''' The fields after splitting are: 0 into firstParam, 1 the URL, 2 the API key, 3 and 4 the
    ''' placed-date range, and 5 a ship state. Fewer than six fields throws before the Try, so the
    ''' caller gets an exception rather than a "!" string.
    ''' </summary>
    Private Function getNetoOrders(ByVal params As String) As String
        Dim retstring As String
        Dim Netoapi As String
        Dim postbody As String
        Dim filterdateplacedFrom As String
        Dim filterdateplacedTo As String
        Dim url As String
        Dim firstParam As String
        Dim filterstate As String
        Dim resultxml1 As String = ""
        Dim dt As DataTable

        params = GenRpt.alphaX(params)
        Dim arr() As String = params.Split("~")
        firstParam = arr(0)
        url = arr(1)
        Netoapi = arr(2)
        filterdateplacedFrom = arr(3)
        filterdateplacedTo = arr(4)
        filterstate = arr(5)
        dt = New DataTable
        Try
            Dim strAction As String
            strAction = "GetOrder"
            Dim sb As New Text.StringBuilder("")
            sb = New Text.StringBuilder("")
            ' The body is written with single quotes, and each one is swapped for a double quote
            ' before posting. Only orders with status New are requested.
            sb.Append("{")
            sb.Append("'Filter': {")
            'load status of new
            sb.Append("'OrderStatus': ['New'],")

            ' Dates that IsDate rejects are left out of the filter. A from date of 26/02/2016,
            ' read in the current culture, becomes "2016-02-26 00:00:00", and the to date gets
            ' 23:59:59, so both ends of the range cover whole days.
            If filterdateplacedFrom > "" Then
                If IsDate(filterdateplacedFrom) Then
                    filterdateplacedFrom = Format(CDate(filterdateplacedFrom), "yyyy-MM-dd") & " 00:00:00"
                    sb.Append("'DatePlacedFrom' : '" & filterdateplacedFrom & "',")
                End If
            End If
            If filterdateplacedTo > "" Then
                If IsDate(filterdateplacedTo) Then
                    filterdateplacedTo = Format(CDate(filterdateplacedTo), "yyyy-MM-dd") & " 23:59:59"
                    sb.Append("'DatePlacedTo' : '" & filterdateplacedTo & "',")
                End If
            End If
            ' Lists the fields requested in the reply; the dotted names select fields within
            ' OrderPayment and OrderLine.
            sb.Append("'OutputSelector':[")
            sb.Append("'ID'")
            sb.Append(",'OrderID'")
            sb.Append(",'BillAddress'")
            sb.Append(",'ShipAddress'")
            sb.Append(",'BillPhone'")
            sb.Append(",'BillFax'")
            sb.Append(",'ShipPhone'")
            sb.Append(",'ShipFax'")
            sb.Append(",'ShippingTotal'")
            sb.Append(",'DatePlaced'")
            sb.Append(",'DateRequired'")
            sb.Append(",'GrandTotal'")
            sb.Append(",'Email'")
            sb.Append(",'Username'")
            sb.Append(",'DeliveryInstruction'")
            sb.Append(",'PurchaseOrderNumber'")
            sb.Append(",'TaxInclusive'")
            sb.Append(",'SalesChannel'")
            sb.Append(",'OrderPayment'")
            sb.Append(",'OrderPayment.PaymentType'")
            sb.Append(",'OrderPayment.DatePaid'")

            sb.Append(",'OrderLine'")
            sb.Append(",'OrderLine.Quantity'")
            sb.Append(",'OrderLine.ProductName'")
            sb.Append(",'OrderLine.UnitPrice'")
            sb.Append(",'OrderLine.CostPrice'")
            sb.Append("]")
            sb.Append("}")
            sb.Append("}")
            postbody = sb.ToString().Replace("'", Chr(34))
            resultxml1 = postNetoWebClientCall(url, strAction, Netoapi, postbody)
            'this may now be an error message
            If InStr(resultxml1, ("'Ack':'Error'").Replace("'", Chr(34))) > 0 Then
                Dim Message As String
                Message = translateNetoErrorMessage(resultxml1, "Error Getting Summary Data from NETO")
                Throw New Exception(Message)
            End If
            If InStr(resultxml1, "Invalid API Key") > 0 Then
                Throw New Exception("Invalid API Key")
            End If
            If InStr(resultxml1, "The remote name could not be resolved") > 0 Then
                Throw New Exception("The remote name could not be resolved")
            End If
            'now check for leading "!"
            If Mid(resultxml1, 1, 1) = "!" Then
                Throw New Exception(resultxml1)
            End If

            dt = createDataTableFromJSON(resultxml1)
            ' createDataTableFromJSON reports failure by giving the table a name that starts with
            ' "!".
            If Mid(dt.TableName, 1, 1) = "!" Then
                Throw New Exception(dt.TableName)
            End If

            dt.TableName = "Pbstrans"
            ' The optional state filter runs on the ShipState column. Apostrophes are doubled so
            ' the value stays a single RowFilter literal; for example, O'Hare becomes 'O''Hare'. A
            ' reply without that column makes RowFilter throw, and the Catch returns that as a "!"
            ' string.
            If filterstate > "" Then
                Dim dv As New DataView
                dv.Table = dt
                dv.RowFilter = "ShipState = '" & filterstate.Replace("'", "''") & "'"
                dt = dv.ToTable
            End If

            Dim pstrxml As String

            pstrxml = NetObj.CreateDXFromDataTable(dt, 0)
            retstring = pstrxml

        Catch ex As Exception
            ' Every "!" is removed before one is prefixed, so callers can test the first character
            ' alone.
            retstring = "!" & ex.Message.Replace("!", "")
        End Try
        Return retstring
    End Function

    ''' <summary>
    ''' The fields are: 1 the URL, 2 the API key, and 3 the usernames separated by "|". At least
    ''' four fields are needed, or the split indexing throws before the Try.
    ''' </summary>
    Private Function getNetoCustomerData(ByVal params As String) As String
        Dim retstring As String
        Dim firstParam As String
        Dim Netoapi As String
        Dim postbody As String
        Dim url As String

        Dim resultxml1 As String = ""
        Dim dt As DataTable

        params = GenRpt.alphaX(params)
        Dim arr() As String = params.Split("~")
        firstParam = arr(0)
        url = arr(1)
        Netoapi = arr(2)
        Dim emailstring As String
        emailstring = arr(3)
        dt = New DataTable
        Try
            Dim strAction As String
            strAction = "GetCustomer"
            Dim sb As New Text.StringBuilder("")
            sb = New Text.StringBuilder("")
            sb.Append("{")
            sb.Append("'Filter': {")
            sb.Append("'Username':[")
            Dim emailarr() As String = emailstring.Replace("'", "\u0027").Split("|")
            sb.Append("'" & String.Join("','", emailarr) & "'")
            sb.Append("],")
            sb.Append("'OutputSelector':[")
            sb.Append("'ID'")
            sb.Append(",'Username'")
            sb.Append(",'EmailAddress'")
            sb.Append("]")
            sb.Append("}")
            sb.Append("}")

            postbody = sb.ToString().Replace("'", Chr(34))
            resultxml1 = postNetoWebClientCall(url, strAction, Netoapi, postbody)
            'this may now be an error message
            If InStr(resultxml1, ("'Ack':'Error'").Replace("'", Chr(34))) > 0 Then
                Dim Message As String
                Message = translateNetoErrorMessage(resultxml1, "Error Getting Data from NETO")
                Throw New Exception(Message)
            End If
            If InStr(resultxml1, "Invalid API Key") > 0 Then
                Throw New Exception("Invalid API Key")
            End If
            If InStr(resultxml1, "The remote name could not be resolved") > 0 Then
                Throw New Exception("The remote name could not be resolved")
            End If
            'now check for leading "!"
            If Mid(resultxml1, 1, 1) = "!" Then
                Throw New Exception(resultxml1)
            End If

            dt = createDataTableFromJSON(resultxml1)
            If Mid(dt.TableName, 1, 1) = "!" Then
                Throw New Exception(dt.TableName)
            End If

            dt.TableName = "Customer"

            Dim pstrxml As String

            pstrxml = NetObj.CreateDXFromDataTable(dt, 0)
            retstring = pstrxml


        Catch ex As Exception
            retstring = "!" & ex.Message.Replace("!", "")
        End Try
        Return retstring
    End Function

    ''' <summary>
    ''' The fields are: 1 the URL, 2 the API key, 3 the new status (blank means "Dispatched"), and 4
    ''' a comma-separated list of OrderID_note items. At least five fields are needed.
    ''' </summary>
    Private Function updateNetoOrders(ByVal params As String) As String
        Dim retstring As String

        Dim firstParam As String
        Dim Netoapi As String
        Dim postbody As String
        Dim url As String
        Dim arr() As String
        Dim NetoOrderArr() As String
        Dim resultxml1 As String = ""

        params = GenRpt.alphaX(params)
        arr = params.Split("~")
        firstParam = arr(0)
        url = arr(1)
        Netoapi = arr(2)

        Dim newstatus As String
        newstatus = arr(3)
        Dim Neworderlist As String
        Neworderlist = arr(4)

        NetoOrderArr = Neworderlist.Split(",")
        Try
            Dim strAction As String

            If Trim(newstatus) = "" Then
                newstatus = "Dispatched"
            End If

            Dim NewOrderText As String
            Dim newstr As String
            Dim OrderId As String
            NewOrderText = ""
            OrderId = ""
            newstr = ""


            ' Each item is replaced in place by its JSON object. "16017562_26-02-2016" with status
            ' Dispatched becomes {'OrderID':
            ' '16017562','OrderStatus':['Dispatched'],'InternalOrderNotes':'26-02-2016'}. An item
            ' with no underscore throws, and the whole update returns a "!" message; any text
            ' after a second underscore is dropped.
            For i = 0 To NetoOrderArr.Length - 1
                NewOrderText = ""
                '16017562_26-02-2016
                OrderId = NetoOrderArr(i).Split("_")(0)
                newstr = NetoOrderArr(i).Split("_")(1)

                NewOrderText = "{'OrderID': '" & OrderId & "'"
                NewOrderText = NewOrderText & ",'OrderStatus':['" & newstatus & "']"
                NewOrderText = NewOrderText & ",'InternalOrderNotes':'" & newstr & "'"
                NewOrderText = NewOrderText & "}"
                NetoOrderArr(i) = NewOrderText
            Next


            Dim JsonString As String
            JsonString = String.Join(",", NetoOrderArr)

            strAction = "UpdateOrder"

            Dim sb As New Text.StringBuilder("")
            sb = New Text.StringBuilder("")
            sb.Append("{")
            sb.Append("'Order': [")
            sb.Append(JsonString)
            sb.Append("]")
            sb.Append("}")
            postbody = sb.ToString().Replace("'", Chr(34))

            ' This runs after the quote swap, so any ";" in the status or notes reaches the API as
            ' an apostrophe.
            postbody = postbody.Replace(";", "'")

            resultxml1 = postNetoWebClientCall(url, strAction, Netoapi, postbody)
            If InStr(resultxml1, ("'Ack':'Error'").Replace("'", Chr(34))) > 0 Then
                Dim Message As String
                Message = translateNetoErrorMessage(resultxml1, "Error Updating NETO")
                Throw New Exception(Message)
            End If
            If InStr(resultxml1, "Invalid API Key") > 0 Then
                Throw New Exception("Invalid API Key")
            End If
            If InStr(resultxml1, "The remote name could not be resolved") > 0 Then
                Throw New Exception("The remote name could not be resolved")
            End If
            'now check for leading "!"
            If Mid(resultxml1, 1, 1) = "!" Then
                Throw New Exception(resultxml1)
            End If

            ' Only the error checks above are applied to the reply; any other response counts as
            ' success.
            retstring = "Success"

        Catch ex As Exception
            retstring = "!" & ex.Message.Replace("!", "")
        End Try
        Return retstring
    End Function

#End Region


End Class
