Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data
Imports System.Web.HttpUtility
Imports System.Security.Cryptography
Imports System.Drawing.Image
Imports System.Web.UI.Page
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Script.Serialization
Imports System.Net.Mail

Partial Public Class PeachAPI
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns the update result, or a message starting with "!" on any failure. The whole batch is
    ''' checked before anything is written, so one bad row means no row is saved.
    ''' </summary>
    Private Function updateLocationCOQty(ByVal connKey As String, ByVal jsonData As String) As String

        Dim p As New connectionProfile
        p = validateDBArray(connKey, False)

        ' A profile whose ErrorMsg starts with "!" stops the call before any JSON is read.
        If Mid(p.ErrorMsg, 1, 1) = "!" Then
            Return "!Validation failed"
        End If

        Dim dbLcn As String = p.DBLcn
        Dim svrIP As String = p.ServerIP
        Dim errStr As String = ""


        Try

            If jsonData = "" Then Throw New Exception("Parameter not provided")
            Dim jds As New DataSet
            jds = createDataSetFromJSONString(jsonData)
            ' A parse failure in createDataSetFromJSONString leaves no tables, so it is reported
            ' here as "No Tables found".
            If jds.Tables.Count = 0 Then Throw New Exception("No Tables found")
            If Not jds.Tables(0).Columns.Contains("UID") Then Throw New Exception("Requires UID")
            If Not jds.Tables(0).Columns.Contains("Qty") Then Throw New Exception("Requires Qty")

            'Step 1 -> Read UIDs from JSON and create a dataset of UIDs (and Parts)
            'Step 2 -> Update from the json (qty), validate part or not.

            Dim uds As New DataSet
            Dim udt As New DataTable
            udt.Columns.Add("UID")
            udt.Columns.Add("Part")
            udt.Columns.Add("CustOrdQty")


            ' Builds one row per JSON row, in the same order and with only UID filled in. Qty is
            ' left out because it is matched by position later.
            For i = 0 To jds.Tables(0).Rows.Count - 1
                Dim dr1 As DataRow = jds.Tables(0).Rows(i)
                Dim drw As DataRow = udt.NewRow

                ' A UID for which xVal gives zero aborts the whole request before any lookup.
                If xVal(dr1("UID")) = 0 Then Throw New Exception("UID not valid")
                drw("UID") = dr1("UID")

                udt.Rows.Add(drw)
            Next

            uds.Tables.Add(udt)

            Dim tbl1 As String = "ProdLcn"
            Dim i1 As String = "UID"
            Dim i2 As String = ""

            ' An empty ServerIP means Pbs.mdb is read from the dbLcn folder. Otherwise the same
            ' lookup is sent to the server as a query string.
            If svrIP = "" Then
                uds = GetXDS(uds, dbLcn & "\Pbs.mdb", tbl1, i1, i2)
            Else
                Dim dx As String = CreateDXFromDataTable(uds.Tables(0), 0, False)
                Dim cm As String = "f=GetXDX&dxData=" & fnWeb(dx) & "&lcn=" & dbLcn & "\\pbs.mdb" & "&tablename=" & tbl1 & "&index1=" & i1 & "&index2=" & i2
                uds = GetServerData(svrIP, cm)
            End If
            ' Errors from both lookup paths come back as a "!" prefix on DataSetName.
            If Mid(uds.DataSetName, 1, 1) = "!" Then Throw New Exception(uds.DataSetName)

            Dim uds2 As New DataSet
            uds2 = uds.Copy

            ' Row i of the lookup result is paired with row i of the first JSON table. The
            ' positions must line up for each Qty to reach its UID.
            For i = 0 To uds2.Tables(0).Rows.Count - 1
                Dim dr As DataRow = uds2.Tables(0).Rows(i)
                ' A blank Part after the lookup marks a UID that was not found in ProdLcn. The
                ' error is raised before any write.
                If xTrim(dr("Part"), False) = "" Then Throw New Exception("UID: " & xTrim(dr("UID"), False) & " is not valid")

                Dim dr1 As DataRow = jds.Tables(0).Rows(i)

                ' Adds the quantity to the stored value. For example, a stored CustOrdQty of 5
                ' plus a JSON Qty of 3 gives 8.
                dr("CustOrdQty") = xVal(dr("CustOrdQty")) + xVal(dr1("Qty"))
                ' Rows that share this UID carry the running total, so repeated UIDs add up.
                For Each dr3 As DataRow In uds2.Tables(0).Rows
                    If xTrim(dr3("UID"), False) = xTrim(dr("UID"), False) Then dr3("CustOrdQty") = dr("CustOrdQty")
                Next
            Next

            ' Part was needed only for the check above, so it is dropped before the update data is
            ' built.
            uds2.Tables(0).Columns.Remove("Part")

            Dim tbl As String = "ProdLcn"
            Dim dxData As String = CreateDXFromDataSet(uds2)
            Dim db As String = "pbs.mdb"
            Dim Errs As String = ""
            If svrIP = "" Then
                Errs = UpdatePbsDataDX(dxData, tbl, dbLcn, db, "", False, "")
            Else
                Dim cm As String = "f=updatepbsdatadx&dx=" & fnWeb(dxData) & "&tbl=" & tbl & "&lcn=" & dbLcn & "&db=" & db
                Errs = GetServerData(svrIP, cm).DataSetName
            End If
            ' Success and failure arrive in the same string, and only a leading "!" tells them
            ' apart.
            If Mid(Errs, 1, 1) = "!" Then Throw New Exception(Errs)

            Return Errs

        Catch ex As Exception
            Return "!" & ex.Message

        End Try
    End Function

    Private Function createDataSetFromJSONString(ByVal jsonData As String) As DataSet
        Dim jds As New DataSet
        Try

            Dim JsonString = jsonData
            Dim serializer = New JavaScriptSerializer()
            ' Raises the serializer's length limit so large payloads can still be deserialized.
            serializer.MaxJsonLength = 999999999


            Dim obj = serializer.Deserialize(Of Dictionary(Of String, Object))(JsonString)

            Dim ParentRef As String = ""
            Dim DTList As New List(Of String)

            Dim objCount As Integer = obj.Count

            For Each kvp As KeyValuePair(Of String, Object) In obj
                Dim tableName = kvp.Key
                ' For a key such as "Order.Lines", the text after the first dot becomes the table
                ' name, here "Lines".
                If InStr(tableName, ".") > 0 Then
                    ParentRef = tableName.Split("."c)(0)
                    tableName = tableName.Split("."c)(1)
                End If
                DTList.Add(tableName)
                Dim dt As New DataTable
                dt.TableName = tableName
                Dim rowCount As Integer = kvp.Value.count
                Dim kvpValueType As String = kvp.Value.GetType.Name
                ' JavaScriptSerializer turns a JSON array into an ArrayList of dictionaries, so
                ' each element becomes a row. A single object becomes one row.
                If kvpValueType = "ArrayList" Then

                    'this is an array of rows
                    For i = 0 To rowCount - 1
                        Dim dr As DataRow = dt.NewRow

                        For Each line As Object In kvp.Value(CInt(i))
                            Dim fieldName As String = line.Key
                            ' Every value is converted to a string, and columns added by name
                            ' default to String. Numbers therefore arrive as text.
                            Dim fieldValue As String = line.Value

                            ' Columns form the union of the fields across all rows. A row that
                            ' lacks a field keeps DBNull there.
                            If Not dt.Columns.Contains(fieldName) Then
                                dt.Columns.Add(fieldName)
                            End If
                            dr(fieldName) = fieldValue
                        Next
                        dt.Rows.Add(dr)
                    Next
                Else
                    'This is a single row
                    Dim dr As DataRow = dt.NewRow

                    For Each line As Object In kvp.Value
                        Dim fieldName As String = line.Key
                        Dim fieldValue As String = line.Value

                        If Not dt.Columns.Contains(fieldName) Then
                            dt.Columns.Add(fieldName)
                        End If
                        dr(fieldName) = fieldValue
                    Next
                    dt.Rows.Add(dr)

                End If
                jds.Tables.Add(dt)

            Next

        Catch ex As Exception
            ' Reset drops any tables already built, so callers see no tables and a "!" name
            ' instead of partial data.
            jds.Reset()
            jds.DataSetName = "!" & ex.Message

        End Try

        Return jds

    End Function


End Class
