Imports System.Net.Mail
Imports System.Web.Script.Serialization
Imports PeachOnlineServer

Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Core

Partial Public Class PeachAPI
    Inherits System.Web.UI.Page

    Private Function prepareBranchTransfer(connKey As String, jsonHeader As String, jsonPartsList As String, jsonEmail As String) As String
        'Validate the connection code and extract the location of the db and find the server to send the data to (if server is required)
        Dim cnp As New connectionProfile
        ' validateDBArray reports failure through a leading "!" in ErrorMsg. An empty ErrorMsg
        ' gives an empty first character, so it counts as success.
        cnp = validateDBArray(connKey, False)
        If Mid(cnp.ErrorMsg, 1, 1) = "!" Then
            prepareBranchTransfer = "!Validation failed"
            Exit Function
        End If
        ' lcn is the database location. An empty ServerIP selects the local path throughout, and
        ' any other value routes every read and write through GetServerData to that server.
        Dim lcn As String = cnp.DBLcn
        Dim ServerIP As String = cnp.ServerIP

        Dim tr As String = ""
        Try
            ' get pbs info data
            Dim dr As DataRow = getInfoFields(lcn, ServerIP)
            ' The info row is needed for the activation flag, the PbsDate used as due date, and
            ' the email step. Without it nothing further can run.
            If IsNothing(dr) Then Throw New Exception("Cannot get info settings")

            If fnTrue(dr("CsgnYN")) = False Then Throw New Exception("Branch System not activated in this system")

            ' convert json dataset to datatable
            Dim dtHeader As New DataTable
            ' The string comparison is only true for a non-empty string. An empty header leaves a
            ' new zero-row table, which the next line rejects. Only the first header row is ever
            ' used.
            If jsonHeader > "" Then dtHeader = convertJSONToDatatable(jsonHeader)
            If dtHeader.Rows.Count = 0 Then Throw New Exception("Header details incomplete")
            Dim drHeader As DataRow = dtHeader.Rows(0)

            Dim dtPartsList As New DataTable
            If jsonPartsList > "" Then dtPartsList = convertJSONToDatatable(jsonPartsList)
            If dtPartsList.Rows.Count = 0 Then Throw New Exception("Parts list incomplete")

            Dim dtEmail As New DataTable
            If jsonEmail > "" Then dtEmail = convertJSONToDatatable(jsonEmail)
            ' When the caller sends no "send" column, one is added and forced to False. If no
            ' email JSON was given, a single row is created, so the read of Rows(0) near the end
            ' has a row to read. DataTable column lookup ignores case here, so "send" and "Send"
            ' name the same column.
            If dtEmail.Columns.Contains("send") = False Then
                ' make sure the email option is off
                dtEmail.Columns.Add("send", Type.GetType("System.Boolean"))
                If dtEmail.Rows.Count = 0 Then
                    Dim drr As DataRow = dtEmail.NewRow
                    drr("Send") = False
                    dtEmail.Rows.Add(drr)
                Else
                    dtEmail.Rows(0)("Send") = False
                End If
            End If

            ' The column checks come before the blank checks because indexing a missing column
            ' would throw a less specific error.
            If dtHeader.Columns.Contains("FromArea") = False Then Throw New Exception("FromArea missing")
            If dtHeader.Columns.Contains("ToArea") = False Then Throw New Exception("ToArea missing")

            If xTrim(drHeader("FromArea"), False) = "" Then Throw New Exception("FromArea cannot be blank")
            If xTrim(drHeader("ToArea"), False) = "" Then Throw New Exception("ToArea cannot be blank")

            'ensure the columns exists
            If dtHeader.Columns.Contains("Status") = False Then dtHeader.Columns.Add("Status", Type.GetType("System.String"))
            ' Every optional header column is created as an empty column if it is missing. The
            ' reads below and in updateBTTransation index all of them by name unconditionally.
            If dtHeader.Columns.Contains("Name") = False Then dtHeader.Columns.Add("Name", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("Address1") = False Then dtHeader.Columns.Add("Address1", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("Address2") = False Then dtHeader.Columns.Add("Address2", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("Address3") = False Then dtHeader.Columns.Add("Address3", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("DelNme") = False Then dtHeader.Columns.Add("DelNme", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("DelAd1") = False Then dtHeader.Columns.Add("DelAd1", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("DelAd2") = False Then dtHeader.Columns.Add("DelAd2", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("DelAd3") = False Then dtHeader.Columns.Add("DelAd3", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("OrderNo") = False Then dtHeader.Columns.Add("OrderNo", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("Reference") = False Then dtHeader.Columns.Add("Reference", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("Salesman") = False Then dtHeader.Columns.Add("Salesman", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("Courier") = False Then dtHeader.Columns.Add("Courier", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("ConNote") = False Then dtHeader.Columns.Add("ConNote", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("Cartons") = False Then dtHeader.Columns.Add("Cartons", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("PackedBy") = False Then dtHeader.Columns.Add("PackedBy", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("CheckedBy") = False Then dtHeader.Columns.Add("CheckedBy", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("InvoicedBy") = False Then dtHeader.Columns.Add("InvoicedBy", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("Comments") = False Then dtHeader.Columns.Add("Comments", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("Note") = False Then dtHeader.Columns.Add("Note", Type.GetType("System.String"))
            If dtHeader.Columns.Contains("EmailTo") = False Then dtHeader.Columns.Add("EmailTo", Type.GetType("System.String"))

            Dim note As String = ""
            ' Note is always rebuilt from Comments, replacing any incoming Note. For example,
            ' Comments "urgent" gives Note "Comments: urgent", and an empty Comments gives an
            ' empty Note.
            If xTrim(drHeader("Comments"), False) > "" Then note = "Comments: " & xTrim(drHeader("Comments"), False)
            drHeader("Note") = xTrim(note, False)

            ' A transfer with no status is saved with status "R".
            If xTrim(drHeader("Status"), False) = "" Then drHeader("Status") = "R"

            If dtPartsList.Columns.Contains("Part") = False Then Throw New Exception("Part missing")
            If dtPartsList.Columns.Contains("Qty") = False Then Throw New Exception("Qty missing")

            Dim fromArea As String = xTrim(drHeader("FromArea"), False)
            ' Both areas are validated as sent. They are uppercased only afterwards, just before
            ' being stored.
            If validateCsgnArea(lcn, ServerIP, fromArea) = False Then Throw New Exception("FromArea not valid")

            Dim toArea As String = xTrim(drHeader("ToArea"), False)
            If validateCsgnArea(lcn, ServerIP, toArea) = False Then Throw New Exception("ToArea not valid")

            drHeader("FromArea") = UCase(xTrim(drHeader("FromArea"), False))
            drHeader("ToArea") = UCase(xTrim(drHeader("ToArea"), False))

            ' The sender block is filled from the from-area's address only when both Name and
            ' Address1 are blank. A caller who gives either one keeps their own values. EmailTo is
            ' only set when the returned row carries a BranchEmail column.
            If xTrim(drHeader("Name"), False) = "" And xTrim(drHeader("address1"), False) = "" Then
                ' if we want to default to company name, get company address
                Dim drAddr As DataRow = getBranchORCompanyAddress(lcn, ServerIP, fromArea, True)
                drHeader("Name") = xTrim(drAddr("Name"), False)
                drHeader("Address1") = xTrim(drAddr("Address1"), False)
                drHeader("Address2") = xTrim(drAddr("Address2"), False)
                drHeader("Address3") = xTrim(drAddr("Address3"), False)
                If drAddr.Table.Columns.Contains("BranchEmail") Then drHeader("EmailTo") = xTrim(drAddr("BranchEmail"), False)
            End If

            ' The delivery block is filled in the same way, but from the to-area. Only when both
            ' DelNme and DelAd1 are blank.
            If xTrim(drHeader("DelNme"), False) = "" And xTrim(drHeader("delad1"), False) = "" Then
                Dim drAddr As DataRow = getBranchORCompanyAddress(lcn, ServerIP, toArea, True)
                drHeader("DelNme") = xTrim(drAddr("Name"), False)
                drHeader("DelAd1") = xTrim(drAddr("Address1"), False)
                drHeader("DelAd2") = xTrim(drAddr("Address2"), False)
                drHeader("DelAd3") = xTrim(drAddr("Address3"), False)
            End If


            ' The Product table holds one row per requested part, in request order. UID and Descr
            ' are left empty for the lookup to fill.
            Dim ds As New DataSet
            ds.Tables.Add("Product")
            ds.Tables(0).Columns.Add("UID", Type.GetType("System.String"))
            ds.Tables(0).Columns.Add("Part", Type.GetType("System.String"))
            ds.Tables(0).Columns.Add("Descr", Type.GetType("System.String"))

            Dim rw As DataRow
            For i As Integer = 0 To dtPartsList.Rows.Count - 1
                rw = ds.Tables(0).NewRow
                rw("Part") = UCase(xTrim(dtPartsList.Rows(i)("Part"), False))
                ds.Tables(0).Rows.Add(rw)
            Next

            If ServerIP = "" Then
                ' Locally, Pbs.mdb under the database location is searched on the Part index. The
                ' remote branch sends the same table serialized in the query string for the server
                ' to do the same lookup.
                ds = GetXDS(ds, lcn & "\Pbs.mdb", "Product", "Part", "")
            Else
                Dim dxData As String = CreateDXFromDataTable(ds.Tables(0), 0, False)
                Dim tablename As String = "Product"
                Dim index1 As String = "Part"
                Dim index2 As String = ""

                Dim addr As String = "f=GetXDX&dxData=" & fnWeb(dxData) & "&lcn=" & lcn & "\\pbs.mdb"
                addr = addr & "&tablename=" & tablename & "&index1=" & index1 & "&index2=" & index2
                ds = GetServerData(ServerIP, addr)
            End If

            ' Lookup failures come back as a DataSetName starting with "!", and that name becomes
            ' the exception message.
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName)
            End If

            ' Qty is added only after the lookup, so it is not part of what is sent for matching.
            ds.Tables(0).Columns.Add("Qty", Type.GetType("System.Double"))
            Dim invalid As New List(Of String)

            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                ' An empty UID after the lookup means the part was not found. A blank part name is
                ' skipped without being reported.
                If xTrim(ds.Tables(0).Rows(i)("UID"), False) = "" Then
                    ' part did not exist in the system
                    If xTrim(ds.Tables(0).Rows(i)("Part"), False) = "" Then
                    Else
                        invalid.Add(xTrim(ds.Tables(0).Rows(i)("Part"), False))
                    End If
                ElseIf UCase(xTrim(ds.Tables(0).Rows(i)("Part"), False)) = UCase(xTrim(dtPartsList.Rows(i)("Part"), False)) Then
                    ds.Tables(0).Rows(i)("Qty") = xVal(dtPartsList.Rows(i)("Qty"))
                End If
            Next

            ' All unknown parts are reported at once, for example "Invalid Parts List: X1,X2".
            ' Nothing is saved when any part is unknown.
            If invalid.Count > 0 Then Throw New Exception("Invalid Parts List: " & String.Join(",", invalid))

            ' !!! hack - getinfo has a wrong date- dont know where it is getting the wrong info from
            Dim pbsdate As String = CStr(dr("PbsDate"))
            pbsdate = checkPBSDate(lcn, ServerIP, pbsdate)
            ' The checked date is written back into the info row, because updateBTTransation reads
            ' pbsdate from that row as the due date.
            dr("PbsDate") = pbsdate

            ' A leading "!" in the result marks a failed save. Otherwise the result is the
            ' transaction text reported to the caller and passed to the email step.
            tr = updateBTTransation(lcn, ServerIP, dr, ds, drHeader)
            If Mid(tr, 1, 1) = "!" Then
                Throw New Exception(Mid(tr, 2))
            End If

            Dim sReturn As String = "Branch Transfer: " & tr

            Dim sEmail As String = "Email: Not Requested"
            ' The email is only attempted after the transfer has been saved. An email failure
            ' therefore does not undo or fail the transfer.
            Dim send As Boolean = xTrue(dtEmail.Rows(0)("Send"))

            If send = True Then
                Dim email As New EmailServer
                Dim result As String = email.prepareEmail(lcn, ServerIP, tr, drHeader, dtEmail, dr)

                If Mid(result, 1, 1) = "!" Then
                    ' Every "!" is stripped from the email error. For example, "!SMTP down"
                    ' becomes "Email: !Failed to send: SMTP down".
                    sEmail = "Email: !Failed to send: " & result.Replace("!", "")
                Else
                    sEmail = "Email: Success"
                End If
            End If

            ' A full success looks like "Branch Transfer: <result>;Email: Success".
            sReturn = sReturn & ";" & sEmail

            prepareBranchTransfer = sReturn

        Catch ex As Exception
            ' Every failure above reaches the caller as "!" plus the message, for example
            ' "!FromArea missing".
            prepareBranchTransfer = "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Builds a one-row BT header table and a detail table with one line per product. Both are
    ''' serialized into a single "~~"-joined string and saved either through an in-process
    ''' PeachOnlineServer or a remote call. The save result is returned, with errors prefixed by
    ''' "!".
    ''' </summary>
    Private Function updateBTTransation(ByVal DBLocation As String, ByVal ServerIP As String, ByVal infoDataRow As DataRow,
                                        ByVal dsProducts As DataSet, ByVal headerDataRow As DataRow) As String
        Dim tr As String = ""
        ' NEW UPDATE TRANSACTION ROUTINE
        Try
            Dim orDT As New DataTable
            Dim odDT As New DataTable
            Dim srDT As DataRow
            Dim stDT As DataRow

            ' orDT.Rows(0) is read below, so CreatePbstransDT_BT must return a table that already
            ' holds one row.
            orDT = CreatePbstransDT_BT()
            odDT = CreateStktransDT("BT")

            For i As Integer = 0 To dsProducts.Tables(0).Rows.Count - 1
                srDT = dsProducts.Tables(0).Rows(i)
                stDT = odDT.NewRow

                ' Detail UIDs are 0 and line numbers count from 1 in product order. For example,
                ' the third product gets Lne 3.
                stDT("UID") = 0
                stDT("Lne") = i + 1
                stDT("Part") = xTrim(srDT("Part"), False)
                stDT("Desc") = xTrim(srDT("Descr"), False)
                stDT("Qty") = xVal(srDT("Qty"))
                stDT("IDLine") = ""
                odDT.Rows.Add(stDT)
            Next


            Dim duedate As String = xTrim(infoDataRow("pbsdate"), False)
            ' BatchID is the last ten digits of the current tick count. Ten digits are at most
            ' 9999999999, which fits a Long.
            Dim d As Long = CLng(Right(Now.Ticks.ToString, 10))

            Dim orDR As DataRow = orDT.Rows(0)

            orDR("UID") = 0
            orDR("FromArea") = xTrim(headerDataRow("FromArea"), False)
            orDR("ToArea") = xTrim(headerDataRow("ToArea"), False)
            orDR("Status") = xTrim(headerDataRow("Status"), False)
            orDR("Name") = xTrim(headerDataRow("Name"), False)
            orDR("Address1") = xTrim(headerDataRow("Address1"), False)
            orDR("Address2") = xTrim(headerDataRow("Address2"), False)
            orDR("Address3") = xTrim(headerDataRow("Address3"), False)

            orDR("DelNme") = xTrim(headerDataRow("DelNme"), False)
            orDR("DelAd1") = xTrim(headerDataRow("DelAd1"), False)
            orDR("DelAd2") = xTrim(headerDataRow("DelAd2"), False)
            orDR("DelAd3") = xTrim(headerDataRow("DelAd3"), False)

            orDR("Orderno") = xTrim(headerDataRow("Orderno"), False)
            orDR("Reference") = xTrim(headerDataRow("Reference"), False)
            orDR("DueDate") = duedate
            orDR("Salesman") = xTrim(headerDataRow("Salesman"), False)
            orDR("Courier") = xTrim(headerDataRow("Courier"), False)
            orDR("ConNote") = xTrim(headerDataRow("ConNote"), False)
            orDR("Cartons") = xTrim(headerDataRow("Cartons"), False)
            orDR("PackedBy") = xTrim(headerDataRow("PackedBy"), False)
            orDR("CheckedBy") = xTrim(headerDataRow("CheckedBy"), False)
            orDR("InvoicedBy") = xTrim(headerDataRow("InvoicedBy"), False)

            orDR("Message") = xTrim(headerDataRow("Note"), False)
            ' Transfers saved by this call are always recorded under the fixed user "PeachAPI".
            orDR("UserID") = "PeachAPI"
            orDR("BatchID") = d
            orDR("DeletedRows") = ""

            Dim orderDX As String = CreateDXFromDataTableWithOutRecCount(orDT)
            Dim ordetDX As String = CreateDXFromDataTableWithOutRecCount(odDT)
            ' The header DX comes first and the detail DX second, separated by "~~".
            Dim dxlink As String = orderDX & "~~" & ordetDX

            If ServerIP = "" Then
                Dim obj As New PeachOnlineServer.PeachOnlineServer
                ' The local save passes the encoded DX, the type "BT" and the database location as
                ' an object array. The remote save sends the same values as query parameters, and
                ' the result is read from the returned DataSetName.
                tr = obj.UpdateTransactionDXobj(New Object() {fnWeb(dxlink), "BT", DBLocation, Nothing})
            Else
                Dim addr As String = "f=updatetransactiondx&ds=" & fnWeb(dxlink) & "&trntype=BT" & "&lcn=" & DBLocation
                tr = GetServerData(ServerIP, addr).DataSetName
            End If

            ' A "!" result is rethrown so the catch below returns it with the error prefix.
            If Mid(tr, 1, 1) = "!" Then Throw New Exception(Mid(tr, 2))

        Catch ex As Exception
            updateBTTransation = "!" & ex.Message
            Exit Function
        End Try

        ' On success the save result is returned unchanged.
        updateBTTransation = tr

    End Function

End Class
