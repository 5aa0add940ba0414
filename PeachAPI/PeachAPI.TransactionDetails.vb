Imports System.Web.Script.Serialization
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web
Imports System.Net.Mail
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Partial Public Class PeachAPI
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Fetches one customer (CO), internet (IE) or supplier (SO) order and returns it as a JSON
    ''' string, or as a string starting with "!" on any failure. The connection key is validated
    ''' first, which gives the database location and an optional server address. The order id is
    ''' normalised and prefixed, and queries are built for the order type. They run locally through
    ''' GetPBSData when there is no server address, or remotely through GetServerData. With splitHF
    ''' the header and line items are fetched separately and spliced into one JSON object; otherwise
    ''' a single joined query yields one row per line item.
    ''' </summary>
    Private Function getTransactionDetails(ByVal connKey As String, ByVal trnType As String, ByVal transID As String, Optional ByVal splitHF As Boolean = False) As String
        'Params:
        'trnType CO = Customer Order, IE = Internet Order, SO = Supplier Order
        Dim connProfile As New connectionProfile

        connProfile = validateDBArray(connKey)

        ' Failures are signalled by a leading "!" rather than an exception, both from
        ' validateDBArray and from this function's own result.
        If Mid(connProfile.ErrorMsg, 1, 1) = "!" Then
            getTransactionDetails = "!Validation failed"
            Exit Function
        End If

        Dim dbLcn As String = connProfile.DBLcn
        Dim svrIP As String = connProfile.ServerIP
        Dim JSONString As String = ""
        Dim myRow As Data.DataRow

        Try
            ' Trimming and upper-casing first means "co1234" is treated as "CO1234" by the type
            ' detection and prefix handling below.
            transID = UCase(Trim(transID))
            If transID = "" Then
                Throw New Exception("TransID not provided")
            End If
            trnType = UCase(Trim(trnType))
            ' With no type given, the first two characters of the id decide it, so "IE5501" gives
            ' "IE"; any other prefix fails the check below.
            If trnType = "" Then
                'Work out  transID type by looking at text in transID
                trnType = Mid(transID, 1, 2)
            End If
            If trnType <> "CO" And trnType <> "IE" And trnType <> "SO" Then
                'Invalid transID type
                Throw New Exception("TrnType must be either CO, IE, SO")
            End If
            'Remove "CO, IE, SO from the transID number
            transID = transID.Replace("CO", "").Replace("IE", "").Replace("SO", "")
            ' The type prefix is re-applied after stripping, so trnType "IE" with id "123", or a
            ' blank type with id "IE123", both end up as "IE123".
            transID = trnType & transID
            ' Doubling single quotes keeps the id inside the quoted literal of the WHERE clauses
            ' below, e.g. O'B becomes O''B.
            Dim sqlID As String = transID.Replace("'", "''")
            If splitHF = True Then
                Dim trnSQL As String = ""
                If trnType = "SO" Then
                    ' Supplier orders select no freight, gst, subtotal or customer columns and
                    ' join no customer table; the formatting code below relies on that split.
                    trnSQL = "Select p.id, p.suppcode, p.billto, p.duedate, p.name, p.orderno, p.reference, p.area, "
                    trnSQL &= "p.total, p.enterby, p.items, p.message,"
                    trnSQL &= "p.address1, p.address2, p.address3, p.delnme, p.delad1, p.delad2, p.delad3,p.status,p.orderstatus  "
                    trnSQL &= "from (pbstrans as p) "
                    trnSQL &= "where p.id ='" & sqlID & "'"
                Else
                    ' Customer and internet orders also pull the customer's internet and email
                    ' fields through the join on custcode.
                    trnSQL = "Select p.id, p.custcode, p.billto, p.duedate, p.name, p.orderno, p.invno, p.packslip, p.reference, p.area, "
                    trnSQL &= "p.subtotal, p.freight, p.gst, p.total, p.pmtmethod, p.salesman, p.items, p.message, p.courier, "
                    trnSQL &= "p.address1, p.address2, p.address3, p.delnme, p.delad1, p.delad2, p.delad3, "
                    trnSQL &= "c.internet, c.salesemail, c.accountsemail,p.status,p.orderstatus "
                    trnSQL &= "from (pbstrans as p inner join pbs.customer as c on p.custcode = c.custcode) "
                    trnSQL &= "where p.id ='" & sqlID & "'"
                End If

                Dim dtlSQL As String = ""
                If trnType = "SO" Then
                    dtlSQL = "select s.lne, p.id, s.part, s.desc, s.ord, s.supp "
                    dtlSQL &= "from pbstrans as p inner join stktrans as s on p.id = s.id "
                    dtlSQL &= "where p.id ='" & sqlID & "'  order by s.lne"
                Else
                    ' Supplier lines have no price or nett column, so only this variant carries
                    ' them.
                    dtlSQL = "select s.lne, p.id, s.part, s.desc, s.ord, s.supp, s.price, s.nett "
                    dtlSQL &= "from pbstrans as p inner join stktrans as s on p.id = s.id "
                    dtlSQL &= "where p.id ='" & sqlID & "'  order by s.lne"
                End If

                Dim db As String = "pbs.mdb"

                ' CO and SO read from pbo.mdb; only IE stays on the default pbs.mdb.
                If trnType = "CO" Then
                    db = "pbo.mdb"
                End If
                If trnType = "SO" Then
                    db = "pbo.mdb"
                End If

                Dim dsTransUnique As New DataSet
                ' An empty server address means the data is read locally; otherwise the same SQL
                ' is sent to the remote server as a request string.
                If svrIP = "" Then
                    dsTransUnique = GetPBSData(trnSQL, "Header", dbLcn, db)
                Else
                    Dim dmRows As String = "0"
                    Dim MarkAsTyped As Boolean = True
                    ' The SQL goes through Share.fnWeb before being placed in the request string.
                    ' The maxrecs and typeData values are passed as they stand, and the Boolean
                    ' concatenates as "True".
                    Dim url As String = "f=getpbsdatadx&sql=" & Share.fnWeb(trnSQL) & "&lcn=" & dbLcn & "&db=" & db & "&maxrecs=" & dmRows & "&typeData=" & MarkAsTyped
                    dsTransUnique = GetServerData(svrIP, url)
                End If
                ' A DataSetName starting with "!" carries the error text from the data call, and
                ' that text becomes the returned message.
                If Mid(dsTransUnique.DataSetName, 1, 1) = "!" Then
                    Throw New Exception(dsTransUnique.DataSetName)
                End If

                If dsTransUnique.Tables.Count = 0 Then
                    Throw New Exception("No Table Generated")
                End If
                ' An empty header result is reported as not found. The details result below is
                ' only checked for the "!" prefix, so an order with no line items is not rejected.
                If dsTransUnique.Tables(0).Rows.Count = 0 Then
                    Throw New Exception("Transaction: " & transID & " not found")
                End If

                Dim dsTransDeti As New DataSet
                If svrIP = "" Then
                    dsTransDeti = GetPBSData(dtlSQL, "Details", dbLcn, db)
                Else
                    Dim dmRows As String = "0"
                    Dim MarkAsTyped As Boolean = True
                    Dim url As String = "f=getpbsdatadx&sql=" & Share.fnWeb(dtlSQL) & "&lcn=" & dbLcn & "&db=" & db & "&maxrecs=" & dmRows & "&typeData=" & MarkAsTyped
                    dsTransDeti = GetServerData(svrIP, url)
                End If
                If Mid(dsTransDeti.DataSetName, 1, 1) = "!" Then
                    Throw New Exception(dsTransDeti.DataSetName)
                End If

                ' Money fields are rewritten as text with Format "#.00", so 5 becomes "5.00" and
                ' 0.5 becomes ".50" (no leading zero).
                myRow = dsTransUnique.Tables(0).Rows(0)
                ' Supplier rows have only Total among these fields; touching freight, gst,
                ' subtotal, price or nett on them would fail because those columns are not
                ' selected.
                If trnType = "SO" Then
                    'pbstrans:
                    'total
                    myRow("Total") = Format(fnVal(Share.xVal(myRow("Total"))), "#.00")
                Else

                    'pbstrans:
                    'total, freight, gst, subtotal
                    myRow("Total") = Format(fnVal(Share.xVal(myRow("Total"))), "#.00")
                    myRow("freight") = Format(fnVal(Share.xVal(myRow("freight"))), "#.00")
                    myRow("gst") = Format(fnVal(Share.xVal(myRow("gst"))), "#.00")
                    myRow("subtotal") = Format(fnVal(Share.xVal(myRow("subtotal"))), "#.00")
                    'stktrans:
                    'price, nett
                    Dim idx As Integer
                    ' Line-item money is formatted only for CO and IE; supplier details pass
                    ' through unchanged.
                    For idx = 0 To dsTransDeti.Tables(0).Rows.Count - 1 Step 1

                        myRow = dsTransDeti.Tables(0).Rows(idx)
                        myRow("price") = Format(fnVal(Share.xVal(myRow("price"))), "#.00")
                        myRow("nett") = Format(fnVal(Share.xVal(myRow("nett"))), "#.00")
                    Next idx
                End If

                ' Both tables are renamed right before conversion, so local and remote results
                ' carry the same names.
                dsTransUnique.Tables(0).TableName = "Header"
                dsTransDeti.Tables(0).TableName = "Details"

                Dim strJSONUnique As String = convertDatatableToJSON(dsTransUnique.Tables(0))
                Dim strJSONDeti As String = convertDatatableToJSON(dsTransDeti.Tables(0))

                ' The last character of the header JSON and the first character of the details
                ' JSON are dropped and the rest joined with a comma. If the two were
                ' {"Header":[...]} and {"Details":[...]}, the result is
                ' {"Header":[...],"Details":[...]}.
                JSONString = Mid(strJSONUnique, 1, strJSONUnique.Length - 1) & "," & Mid(strJSONDeti, 2, strJSONDeti.Length)

            Else
                ' Without splitHF, one joined query returns one row per line item, with the header
                ' columns repeated in every row, ordered by s.lne.
                Dim trnSQL As String = ""
                If trnType = "SO" Then
                    trnSQL = "Select p.id, p.suppcode, p.billto, p.duedate, p.name, p.orderno, p.invno, p.reference, p.area, "
                    trnSQL &= "p.total, p.enterby, p.items, p.message, "
                    trnSQL &= "p.address1, p.address2, p.address3, p.delnme, p.delad1, p.delad2, p.delad3,p.status,p.orderstatus, "
                    trnSQL &= "s.lne, s.part, s.desc, s.ord, s.supp "
                    trnSQL &= "from (pbstrans as p inner join stktrans as s on p.id = s.id) "
                    trnSQL &= "where p.id ='" & sqlID & "' order by s.lne"
                Else
                    trnSQL = "Select p.id, p.custcode, p.billto, p.duedate, p.name, p.orderno, p.invno, p.packslip, p.reference, p.area, "
                    trnSQL &= "p.subtotal, p.freight, p.gst, p.total, p.pmtmethod, p.salesman, p.items, p.message, p.courier, "
                    trnSQL &= "p.address1, p.address2, p.address3, p.delnme, p.delad1, p.delad2, p.delad3,p.status,p.orderstatus, "
                    trnSQL &= "s.lne, s.part, s.desc, s.ord, s.supp, s.price, s.nett, "
                    trnSQL &= "c.internet, c.salesemail, c.accountsemail "
                    trnSQL &= "from ((pbstrans as p inner join stktrans as s on p.id = s.id) "
                    trnSQL &= "inner join pbs.customer as c on p.custcode = c.custcode) "
                    trnSQL &= "where p.id ='" & sqlID & "' order by s.lne"
                End If
                ' Same database choice as the split path: pbo.mdb for CO and SO, pbs.mdb for IE.
                Dim db As String = "pbs.mdb"
                If trnType = "CO" Then
                    db = "pbo.mdb"
                End If
                If trnType = "SO" Then
                    db = "pbo.mdb"
                End If

                Dim dsOrders As New DataSet
                If svrIP = "" Then
                    dsOrders = GetPBSData(trnSQL, "Pbstrans", dbLcn, db)
                Else
                    Dim dmRows As String = "0"
                    Dim MarkAsTyped As Boolean = True
                    Dim url As String = "f=getpbsdatadx&sql=" & Share.fnWeb(trnSQL) & "&lcn=" & dbLcn & "&db=" & db & "&maxrecs=" & dmRows & "&typeData=" & MarkAsTyped
                    dsOrders = GetServerData(svrIP, url)
                End If
                If Mid(dsOrders.DataSetName, 1, 1) = "!" Then
                    Throw New Exception(dsOrders.DataSetName)
                End If

                If dsOrders.Tables.Count = 0 Then
                    Throw New Exception("No Table Generated")
                End If
                ' Because the query is an inner join to stktrans, an order with no line items
                ' returns no rows and is reported as not found here.
                If dsOrders.Tables(0).Rows.Count = 0 Then
                    Throw New Exception("Transaction: " & transID & " not found")
                End If
                Dim idx As Integer

                ' Header money fields repeat on every row, so each row gets them formatted along
                ' with its own price and nett.
                For idx = 0 To dsOrders.Tables(0).Rows.Count - 1 Step 1
                    myRow = dsOrders.Tables(0).Rows(idx)
                    If trnType = "SO" Then
                        'pbstrans:
                        'total
                        myRow("Total") = Format(fnVal(Share.xVal(myRow("Total"))), "#.00")
                    Else

                        'pbstrans:
                        'total, freight, gst, subtotal
                        myRow("Total") = Format(fnVal(Share.xVal(myRow("Total"))), "#.00")
                        myRow("freight") = Format(fnVal(Share.xVal(myRow("freight"))), "#.00")
                        myRow("gst") = Format(fnVal(Share.xVal(myRow("gst"))), "#.00")
                        myRow("subtotal") = Format(fnVal(Share.xVal(myRow("subtotal"))), "#.00")
                        'stktrans:
                        'price, nett
                        myRow("price") = Format(fnVal(Share.xVal(myRow("price"))), "#.00")
                        myRow("nett") = Format(fnVal(Share.xVal(myRow("nett"))), "#.00")
                    End If

                Next idx
                ' The single table is named "Transaction" before conversion, unlike the
                ' Header/Details pair of the split path.
                dsOrders.Tables(0).TableName = "Transaction"
                JSONString = convertDatatableToJSON(dsOrders.Tables(0))
            End If

        Catch ex As Exception
            ' Any exception, including the validation messages thrown above, is returned as "!"
            ' plus its message instead of propagating.
            getTransactionDetails = "!" & ex.Message
            Exit Function
        End Try

        ' Reached only on success, with JSONString set by whichever branch ran.
        getTransactionDetails = JSONString

    End Function

End Class
