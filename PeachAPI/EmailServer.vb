' Builds and sends a transaction document by email: it makes sure an extra spreadsheet library is
' present, reads the email profile and report layout, works out recipients, and passes everything
' to a report web service as one tilde-joined string. Control runs from prepareEmail through
' checkAdditionalDlls, getEmailSettings, getRDLLayout and getEmailToList to sendEmail. Each data
' read goes to the local pbs.mdb through GetPBSData when ServerIP is empty, or to a remote server
' through GetServerData otherwise. Errors travel as text starting with "!", in return strings,
' DataSet names or DataTable names, and callers test that first character. The Field/Value
' settings table is the shared carrier: prepareEmail appends control rows to it and sendEmail
' reads them back by field name.
Imports System.Net
Imports System.Reflection
Imports System.Globalization
Imports System.IO
Imports System.Threading


Public Class EmailServer
    Sub New()
        ' Fixes the current thread's culture to en-AU, so number and date text produced or parsed
        ' on this thread follows that culture; GetServerData sets it again before each remote
        ' call.
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
    End Sub


    ''' <summary>
    ''' Returns sendEmail's reply on success, or a message with a single leading "!" on any failure;
    ''' headerDataRow must carry CustSupp and BillTo columns unless the ID starts with BT, and
    ''' infoDataRow may be Nothing.
    ''' </summary>
    Friend Function prepareEmail(ByVal DBLocation As String, ByVal ServerIP As String, ByVal transID As String, ByVal headerDataRow As DataRow, ByVal dtEmail As DataTable, ByVal infoDataRow As DataRow) As String
        ' Stops before any database work when the spreadsheet library is neither present nor
        ' obtainable.
        If checkAdditionalDlls() = False Then
            Return "!System files missing to generate email"
        End If

        Dim rptPath = ""

        Try
            Dim dt = New DataTable
            dt = getEmailSettings(DBLocation, ServerIP)

            ' getEmailSettings reports failure through the table name rather than an exception, so
            ' the name is tested here and rethrown into the shared Catch.
            If Mid(dt.TableName, 1, 1) = "!" Then
                Throw New Exception(dt.TableName)
            End If

            Dim displayname As String = "", replyemail As String = "", outgoingServer As String = ""
            Dim apiCanSendEmail As Boolean = False

            For i = 0 To dt.Rows.Count - 1
                ' Strips the settings prefix in place, so option_genemail-ReplyEmail becomes
                ' replyemail; sendEmail later looks up replyemail, port, password and similar keys
                ' by these shortened names, so this rewrite must happen before the table is handed
                ' on.
                dt.Rows(i).Item("Field") = LCase(xTrim(dt.Rows(i).Item("Field"), False)).Replace("option_genemail-", "")

                If LCase(xTrim(dt.Rows(i).Item("Field"), False)) = "displayname" Then
                    displayname = xTrim(dt.Rows(i).Item("Value"), False)
                End If
                If LCase(xTrim(dt.Rows(i).Item("Field"), False)) = "replyemail" Then
                    replyemail = xTrim(dt.Rows(i).Item("Value"), False)
                End If
                If LCase(xTrim(dt.Rows(i).Item("Field"), False)) = "outgoingserver" Then
                    outgoingServer = xTrim(dt.Rows(i).Item("Value"), False)
                End If
                If LCase(xTrim(dt.Rows(i).Item("Field"), False)) = "allowpeachapi" Then
                    apiCanSendEmail = xTrue(dt.Rows(i).Item("Value"))
                End If

            Next
            Dim err As String = ""
            'check for missing data 
            If displayname = "" Or replyemail = "" Or outgoingServer = "" Then
                err = "!Email profile not configured correctly"
            End If
            ' Runs after the profile check, so when both problems exist the authorisation message
            ' is the one reported.
            If apiCanSendEmail = False Then
                err = "!API is not authorised to send emails"
            End If
            If Mid(err, 1, 1) = "!" Then
                Throw New Exception(err)
            End If

            'get layout
            rptPath = getRDLLayout(DBLocation, ServerIP, transID)
            ' getRDLLayout returns "!" for every failure, so an unknown prefix, a failed query and
            ' a missing file all surface as Layout not found.
            If rptPath = "" Or Mid(rptPath, 1, 1) = "!" Then
                Throw New Exception("Layout not found")
            End If


            Dim CustSupp As String = "", BillTo As String = "", EmailTo As String = ""
            ' The first two characters, uppercased, choose the recipient source and the subject;
            ' for example so1042 gives SO.
            Dim transTypeForEmail As String = UCase(Mid(transID, 1, 2))
            ' BT takes the address straight from the header row when it has an EmailTo column;
            ' without one EmailTo stays empty and the check below fails.
            If transTypeForEmail = "BT" Then
                If headerDataRow.Table.Columns.Contains("EmailTo") = True Then
                    EmailTo = headerDataRow.Item("EmailTo")
                End If
            Else
                CustSupp = headerDataRow.Item("CustSupp")
                BillTo = headerDataRow.Item("BillTo")
                EmailTo = getEmailToList(DBLocation, ServerIP, transID, CustSupp, BillTo)
            End If
            ' A longer "!" string carries a query error from getEmailToList and is passed on as
            ' is; a lone "!" or an empty list falls to the generic message below.
            If Len(EmailTo) > 1 And Mid(EmailTo, 1, 1) = "!" Then
                Throw New Exception(EmailTo)
            End If
            If EmailTo = "" Or Mid(EmailTo, 1, 1) = "!" Then
                Throw New Exception("Email not supported for recipient")
            End If

            Dim CCEmail As String = ""
            ' getEmailToList joins the first address and the rest with a tilde, so a@x~b@y;c@z
            ' splits into To a@x and CC b@y;c@z.
            If InStr(EmailTo, "~") > 0 Then
                CCEmail = EmailTo.Split("~")(1)
                EmailTo = EmailTo.Split("~")(0)
            End If

            ' Looked up by its shortened name in the first column; {crlf} tokens and literal
            ' backslash-n pairs both become line breaks, and a missing signature gives an empty
            ' body.
            Dim bdy As String = getDatatableRowValue(dt, "signature", "").Replace("{crlf}", vbCrLf).Replace("\n", vbCrLf)
            Dim sig As String = bdy

            ' incCSV_str holds the EmailCSV flag as text, staying False when no info row is
            ' supplied.
            Dim RptName = "", eSubject = "Automated Email", incCSV_str As String = False
            If IsNothing(infoDataRow) = False Then
                incCSV_str = xTrue(infoDataRow.Item("EmailCSV"))
            End If


            ' attach report
            If rptPath > "" Then
                ' The attachment is named after the transaction, e.g. SO1042.pdf, and the
                ' signature follows a fixed opening line.
                RptName = transID & ".pdf"
                bdy = "Please find document attached. " & vbCrLf & vbCrLf & sig
            End If
            'email subject
            If transID > "" Then
                ' Only SO and BT get a specific subject; every other type keeps Automated Email.
                If transTypeForEmail = "SO" Then
                    eSubject = "Purchase Order: " & transID
                ElseIf transTypeForEmail = "BT" Then 'do we even want this?
                    eSubject = "Branch Transfer: " & transID
                End If
            End If

            ' Control rows are appended after the settings rows; since getDatatableRowValue
            ' returns the first match, a settings row with the same shortened name would win over
            ' these.
            dt = addDatatableRow(dt, "fnType", "rdltrans")
            dt = addDatatableRow(dt, "rptfile", rptPath)
            dt = addDatatableRow(dt, "TransID", transID)
            dt = addDatatableRow(dt, "CustSupp", CustSupp)
            dt = addDatatableRow(dt, "RptFormat", 1) 'Export.FileType.Pdf; export report in pdf format
            dt = addDatatableRow(dt, "eEmailTo", EmailTo)
            dt = addDatatableRow(dt, "eEmailCC", CCEmail)
            dt = addDatatableRow(dt, "eBody", bdy)
            dt = addDatatableRow(dt, "RptName", RptName)
            dt = addDatatableRow(dt, "eSubject", eSubject)
            dt = addDatatableRow(dt, "incCSV", incCSV_str)

            err = sendEmail(dt, DBLocation)

            Return err

        Catch ex As Exception
            ' Every "!" is removed before one is prefixed, so a nested message such as !Email
            ' Settings: !... comes out with exactly one leading "!".
            Return "!" & ex.Message.Replace("!", "")
        End Try

    End Function

    ''' <summary>
    ''' Returns the full path of the layout file for the transaction, or "!" for an empty ID, a
    ''' failed or empty query, an unhandled prefix or a file that does not exist.
    ''' </summary>
    Function getRDLLayout(ByVal DBLocation As String, ByVal ServerIP As String, ByVal transID As String) As String
        If transID = "" Then Return "!"
        Dim layout As String = ""
        ' The * in LIKE is the Access-style wildcard used against pbs.mdb, so every layout_
        ' setting is returned.
        Dim sql = "select field, value from userlist where username ='V12Global' and field like 'layout_*' "
        Dim dsPBS As DataSet = New DataSet
        ' An empty ServerIP reads the local database; otherwise the same SQL is posted to the
        ' remote server with location and database name as parameters.
        If ServerIP = "" Then
            dsPBS = GetPBSData(sql, "Userlist", DBLocation, "pbs.mdb")
        Else
            Dim remoteDB As String = "pbs.mdb" : Dim maxRecords As String = "0" : Dim TypedData As Boolean = True
            Dim strData As String = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & DBLocation & "&db=" & remoteDB & "&maxrecs=" & maxRecords & "&typeData=" & TypedData
            dsPBS = GetServerData(ServerIP, strData)
        End If

        If Mid(dsPBS.DataSetName, 1, 1) = "!" Then Return "!"
        If dsPBS.Tables.Count = 0 Then Return "!"

        Dim dt As New DataTable
        dt = dsPBS.Tables(0).Copy

        'for sql data use the datatable
        If Mid(transID, 1, 2) = "BT" Then
            layout = getDatatableRowValue(dt, "layout_BT")
            If layout = "" Then layout = "BTLay.rdl"
        End If
        If Mid(transID, 1, 2) = "SO" Then
            ' For SO the order is layout_@SO, then layout_SO, then the built-in SOLay.rdl, and the
            ' first non-empty value is kept.
            layout = getDatatableRowValue(dt, "layout_@SO")
            If layout = "" Then layout = getDatatableRowValue(dt, "layout_SO")
            If layout = "" Then layout = "SOLay.rdl"
        End If

        If layout = "" Then Return "!"

        Dim rptPath = DBLocation
        ' When the location contains \testsystem that segment is dropped and the path lowercased,
        ' e.g. D:\Pbs\testsystem gives d:\pbs and then d:\pbs\peachonline\reports\SOLay.rdl.
        If InStr(rptPath, "\testsystem") > 0 Then
            rptPath = LCase(rptPath).Replace("\testsystem", "")
        End If

        rptPath = rptPath & "\peachonline\reports\" & layout

        ' The layout must already exist on disk; nothing is created or fetched here.
        If Not File.Exists(rptPath) Then
            Return "!"
        End If

        Return rptPath
    End Function

    ''' <summary>
    ''' Returns "" when nothing is found, one address, To~CC for several, or a "!" message on
    ''' failure; only SO, SP, GI and RF collect addresses, so every other type returns "" once the
    ''' option query succeeds.
    ''' </summary>
    Public Function getEmailToList(ByVal DBLocation As String, ByVal ServerIP As String, ByVal transID As String, ByVal custSupp As String, ByVal billTo As String) As String
        If transID = "" Then Return "!"

        'email supplier order to SalesEmail (for SO transaction) instead of accounts payable email. Else, use custSupp
        Dim useNonApEmail As Boolean = True
        Dim transType = UCase(Mid(transID, 1, 2))
        If transType = "SO" Or transType = "SP" Or transType = "GI" Or transType = "RF" Then  'SO and SP are goods items
            useNonApEmail = False   'for dispatches and returns in Debtors, always email to supplier
        End If

        'get option_UseContactsEmailOnly
        Dim dsPBS As DataSet = New DataSet
        Dim sql = "select field, value from userlist where username ='V12Global' and field = 'option_UseContactsEmailOnly' "

        If ServerIP = "" Then
            dsPBS = GetPBSData(sql, "Userlist", DBLocation, "pbs.mdb")
        Else
            Dim remoteDB As String = "pbs.mdb" : Dim maxRecords As String = "0" : Dim TypedData As Boolean = True
            Dim strData As String = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & DBLocation & "&db=" & remoteDB & "&maxrecs=" & maxRecords & "&typeData=" & TypedData
            dsPBS = GetServerData(ServerIP, strData)
        End If

        If Mid(dsPBS.DataSetName, 1, 1) = "!" Then Return "!"
        If dsPBS.Tables.Count = 0 Then Return "!"
        Dim UseContactsEmailOnly As Boolean = False
        ' Only the first row's Value is used; with no row the option stays False.
        If dsPBS.Tables(0).Rows.Count > 0 Then
            UseContactsEmailOnly = xTrue(dsPBS.Tables(0).Rows(0).Item("Value"))
        End If

        'get EmailTo for cust/supp - if not use AP email
        Dim addresses As New List(Of String)
        Dim dt As New DataTable
        If useNonApEmail = False Then
            ' With a distinct bill-to code both supplier codes are searched; single quotes are
            ' doubled so a code containing an apostrophe stays inside its literal.
            If billTo > "" And UCase(custSupp) <> UCase(billTo) Then
                ' Only suppliers with an @ in SalesEmail and the order-email flag set contribute.
                sql = "select SalesEmail as email from supplier where (suppcode = '" & Replace(custSupp, "'", "''") & "' or suppcode = '" & Replace(billTo, "'", "''") & "') and SalesEmail like '*@*' and EmailSupplierOrderYN = true"  'email when user clicks Office or Warehouse Accept button on OrdersByCust
                dt = getQueryResults(sql, DBLocation, ServerIP)
                If Mid(dt.TableName, 1, 1) = "!" Then Return dt.TableName
                For i = 0 To dt.Rows.Count - 1
                    ' Trimmed addresses are added once each; List.Contains compares exact text, so
                    ' the same address in different case is kept twice.
                    If addresses.Contains(xTrim(dt.Rows(i).Item("email"), False)) = False Then addresses.Add(xTrim(dt.Rows(i).Item("email"), False))
                Next
            Else
                sql = "select SalesEmail as email from supplier where suppcode = '" & Replace(custSupp, "'", "''") & "' and SalesEmail like '*@*' and EmailSupplierOrderYN = true"  'email when user clicks Office or Warehouse Accept button on OrdersByCust
                dt = getQueryResults(sql, DBLocation, ServerIP)
                If Mid(dt.TableName, 1, 1) = "!" Then Return dt.TableName
                For i = 0 To dt.Rows.Count - 1
                    If addresses.Contains(xTrim(dt.Rows(i).Item("email"), False)) = False Then addresses.Add(xTrim(dt.Rows(i).Item("email"), False))
                Next
            End If
        End If

        'add APEmail addresses - if UseContactsEmailOnly is true do not include AP email
        If UseContactsEmailOnly = True Then
            If useNonApEmail = False Then
                If billTo > "" And UCase(custSupp) <> UCase(billTo) Then
                    sql = "select email from contacts where (suppcode = '" & Replace(custSupp, "'", "''") & "' or suppcode = '" & Replace(billTo, "'", "''") & "') and email like '*@*' and ordersemail = true " 'email when user clicks Office or Warehouse Accept button on OrdersByCust
                    dt = getQueryResults(sql, DBLocation, ServerIP)
                    If Mid(dt.TableName, 1, 1) = "!" Then Return dt.TableName
                    For i = 0 To dt.Rows.Count - 1
                        If addresses.Contains(xTrim(dt.Rows(i).Item("email"), False)) = False Then addresses.Add(xTrim(dt.Rows(i).Item("email"), False))
                    Next
                Else
                    sql = "select email from contacts where suppcode = '" & Replace(custSupp, "'", "''") & "' and email like '*@*' and ordersemail = true " 'email when user clicks Office or Warehouse Accept button on OrdersByCust
                    dt = getQueryResults(sql, DBLocation, ServerIP)
                    If Mid(dt.TableName, 1, 1) = "!" Then Return dt.TableName
                    For i = 0 To dt.Rows.Count - 1
                        If addresses.Contains(xTrim(dt.Rows(i).Item("email"), False)) = False Then addresses.Add(xTrim(dt.Rows(i).Item("email"), False))
                    Next
                End If
            End If
        End If

        'if 2 or more addresses build ToEmail and CCEmail strings
        If addresses.Count > 1 Then
            Dim ToEmail As String = addresses(0)
            addresses.RemoveAt(0)
            Dim CCEmail As String = String.Join(";", addresses)
            Return ToEmail & "~" & CCEmail
        End If

        If addresses.Count = 0 Then Return ""
        Return addresses(0)
    End Function

    ''' <summary>
    ''' Returns the first result table, a table named with the "!" error text when the data layer
    ''' reports one, or an empty unnamed table with no columns when no table comes back; callers
    ''' loop over Rows, so that empty table yields nothing.
    ''' </summary>
    Public Function getQueryResults(ByVal sql As String, ByVal DBLocation As String, ByVal ServerIP As String) As DataTable
        Dim dsVals As DataSet = New DataSet
        If ServerIP = "" Then
            dsVals = GetPBSData(sql, "Data", DBLocation, "pbs.mdb")
        Else
            Dim remoteDB As String = "pbs.mdb" : Dim maxRecords As String = "0" : Dim TypedData As Boolean = True
            Dim strData As String = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & DBLocation & "&db=" & remoteDB & "&maxrecs=" & maxRecords & "&typeData=" & TypedData
            dsVals = GetServerData(ServerIP, strData)
        End If

        If Mid(dsVals.DataSetName, 1, 1) = "!" Then Return New DataTable(dsVals.DataSetName)
        If dsVals.Tables.Count = 0 Then Return New DataTable

        Return dsVals.Tables(0)
    End Function

    ''' <summary>
    ''' Loads every option_genemail- row; failures come back as a column-less table whose name is
    ''' the "!" message, which prepareEmail tests and rethrows.
    ''' </summary>
    Public Function getEmailSettings(ByVal DBLocation As String, ByVal ServerIP As String) As DataTable
        Try
            'get data
            Dim sql = "select field, value from userlist where username ='V12Global' and field like 'option_genemail-*' "
            Dim dsSql As DataSet = New DataSet

            If ServerIP = "" Then
                dsSql = GetPBSData(sql, "Userlist", DBLocation, "pbs.mdb")
            Else
                Dim remoteDBx As String = "pbs.mdb" : Dim maxRecordsX As String = "0" : Dim TypedDatax As Boolean = True
                Dim strDatax As String = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & DBLocation & "&db=" & remoteDBx & "&maxrecs=" & maxRecordsX & "&typeData=" & TypedDatax
                dsSql = GetServerData(ServerIP, strDatax)
            End If

            If Mid(dsSql.DataSetName, 1, 1) = "!" Then
                ' The data layer's message already starts with "!", giving e.g. !Email Settings:
                ' !..., which prepareEmail reduces to one leading "!".
                Throw New Exception("!Email Settings: " & dsSql.DataSetName)
            End If
            If dsSql.Tables.Count = 0 Then
                Throw New Exception("!Error getting email settings")
            End If
            ' An empty result means no profile is set up and is reported as an error rather than
            ' returned.
            If dsSql.Tables(0).Rows.Count = 0 Then
                Throw New Exception("!Configure email settings first")
            End If

            Return dsSql.Tables(0)
        Catch ex As Exception
            Dim localTable As New DataTable(ex.Message)
            Return localTable
        End Try
    End Function

    ''' <summary>
    ''' Requires Field and Value columns, which the settings table has; the row goes into the table
    ''' passed in, and the value is stored as text, so RptFormat 1 becomes "1".
    ''' </summary>
    Function addDatatableRow(ByVal dt As DataTable, ByVal fld As String, ByVal dataValue As String) As DataTable
        Dim localRow As DataRow = dt.NewRow
        localRow("Field") = fld
        localRow("Value") = dataValue
        dt.Rows.Add(localRow)
        Return dt
    End Function

    ''' <summary>
    ''' Returns the trimmed Value of the first row whose key column, trimmed and lowercased, equals
    ''' fld lowercased; with no colName the first column is the key, and a missing key and an empty
    ''' value both give "".
    ''' </summary>
    Function getDatatableRowValue(ByVal dt As DataTable, ByVal fld As String, Optional ByVal colName As String = "") As String
        If colName = "" Then colName = dt.Columns(0).ColumnName
        For i = 0 To dt.Rows.Count - 1
            If LCase(xTrim(dt.Rows(i).Item(colName), False)) = LCase(fld) Then
                Return xTrim(dt.Rows(i).Item("Value"), False)
            End If
        Next
        Return ""
    End Function


    ''' <summary>
    ''' Reads each setting and control value by name, missing ones becoming empty, and joins 24
    ''' values with tildes in a fixed order; position alone identifies each value, so the order must
    ''' not change and no value may contain a tilde. The service's reply is returned unchanged.
    ''' </summary>
    Public Function sendEmail(ByVal dt As DataTable, ByVal DBLocation As String) As String
        Dim localWebService As New FentaZa.PeachReportService
        Dim FnType As String = getDatatableRowValue(dt, "fnType", "")
        ' Pipe characters in the stored path are turned back into backslashes.
        Dim rptPath As String = getDatatableRowValue(dt, "rptfile", "").Replace("|", "\")
        Dim TransID As String = getDatatableRowValue(dt, "transid", "")
        Dim CustSupp As String = getDatatableRowValue(dt, "custsupp", "")
        Dim RptFormat As String = getDatatableRowValue(dt, "RptFormat", "")
        Dim Email As String = getDatatableRowValue(dt, "eEmailTo", "")
        Dim CCEmail As String = getDatatableRowValue(dt, "eEmailCC", "")
        Dim outBCC As String = getDatatableRowValue(dt, "bccemail", "")
        Dim replyTo As String = getDatatableRowValue(dt, "replyemail", "")
        Dim displayName As String = getDatatableRowValue(dt, "displayname", "")
        Dim outgoingServer As String = getDatatableRowValue(dt, "outgoingserver", "")
        Dim userID As String = getDatatableRowValue(dt, "userid", "")
        Dim password As String = getDatatableRowValue(dt, "password", "")
        Dim readReceipt As String = xTrue(getDatatableRowValue(dt, "readreceipt", ""))
        Dim Body As String = getDatatableRowValue(dt, "eBody", "")
        Dim rptName As String = getDatatableRowValue(dt, "RptName", "")
        Dim emailSubject As String = getDatatableRowValue(dt, "eSubject", "")
        Dim incCSV As String = xTrue(getDatatableRowValue(dt, "incCSV", ""))
        Dim port As String = getDatatableRowValue(dt, "port", "")
        Dim tlsauth As String = xTrue(getDatatableRowValue(dt, "tlsauth", ""))
        ' No extra attachments or file path are sent from this class; both positions stay empty.
        Dim attachments As String = ""
        Dim filePath As String = ""
        Dim tlsMode As String = xTrue(getDatatableRowValue(dt, "tlsMode", ""))
        Dim stuff As List(Of String) = New List(Of String)
        stuff.Add(FnType)
        stuff.Add(rptPath)
        stuff.Add(TransID)
        stuff.Add(CustSupp)
        stuff.Add(RptFormat)
        stuff.Add(DBLocation)
        stuff.Add(Email)
        stuff.Add(CCEmail)
        stuff.Add(outBCC)
        stuff.Add(replyTo)
        stuff.Add(displayName)
        stuff.Add(outgoingServer)
        stuff.Add(userID)
        stuff.Add(password)
        stuff.Add(readReceipt)
        stuff.Add(Body)
        stuff.Add(rptName)
        stuff.Add(emailSubject)
        stuff.Add(incCSV)
        stuff.Add(port)
        stuff.Add(tlsauth)
        stuff.Add(attachments)
        stuff.Add(filePath)
        stuff.Add(tlsMode)

        Dim completeString As String = String.Join("~", stuff)

        Dim sRet As String = ""
        sRet = localWebService.prs_sendEmail(completeString)
        Return sRet

    End Function


    ''' <summary>
    ''' Returns True at once when the library is already in bin; otherwise downloads an archive,
    ''' unpacks it into bin and applies the files in bin\Update, logging and returning False on any
    ''' error.
    ''' </summary>
    Function checkAdditionalDlls() As Boolean
        Dim filePath = myAppFld & "\bin\GemBox.Spreadsheet.dll"

        If File.Exists(filePath) Then Return True

        Dim zipFile As String = "http://www.vendor-files.example/api/Extra/AdditionalAPIFiles.zip"
        Dim dwnFile As String = myAppFld & "AdditionalAPIFiles.zip"
        Dim fileFld As String = myAppFld & "\bin"

        Try
            Using client As New WebClient
                client.DownloadFile(zipFile, dwnFile)
            End Using

            ' ExtractZipFile signals failure with a "!" result, which is turned into an exception
            ' to reach the logging Catch.
            Dim res = ExtractZipFile(dwnFile, fileFld, "")
            If Mid(res, 1, 1) = "!" Then Throw New Exception(res)

            'do any file replacements/upgrades if necessary
            Dim fDets As String() = IO.Directory.GetFiles(fileFld & "\Update")
            Dim newFile As String = ""
            Dim fExt As String = "" : Dim fNam() As String
            For i = 0 To fDets.Length - 1
                fNam = fDets(i).Split("\")
                newFile = fileFld & "\" & fNam(fNam.Count - 1)
                fExt = Path.GetExtension(newFile)
                If File.Exists(newFile) Then
                    ' An existing file is overwritten by the update and its old copy kept with the
                    ' extension swapped for .bak, e.g. bin\Foo.dll backed up as bin\Foo.bak; a new
                    ' file is moved in, and either way it leaves the Update folder.
                    File.Replace(fDets(i), newFile, newFile.Replace(fExt, ".bak"))
                Else
                    File.Move(fDets(i), newFile)
                End If
            Next

        Catch ex As Exception
            addToLogFile("!Error downloading Additional Files: " & ex.Message, "")
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Puts the server address and post data in the first two slots of an object array and returns
    ''' the remote data object's DataSet; the culture is reset first so it holds on whichever thread
    ''' calls.
    ''' </summary>
    Public Function GetServerData(ByVal ServerURL As String, ByVal postdata As String) As DataSet
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Dim vFunctionArray(2) As Object, response As String
        vFunctionArray(0) = ServerURL : vFunctionArray(1) = postdata
        Dim remDat As New PeachOnlineServer.PeachOnlineServer
        response = ""
        Return remDat.GetServerDataObj(vFunctionArray)
    End Function

    ''' <summary>
    ''' Packs query, table name, location and the optional paging and locking arguments into fixed
    ''' array positions for the data object; callers here pass only the first four.
    ''' </summary>
    Private Function GetPBSData(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, Optional ByVal db As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal TypedData As Boolean = False, Optional ByVal RemoteServerIP As String = "", Optional ByVal pageField As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As DataSet
        Dim vFunctionArray(10) As Object, response As String
        vFunctionArray(0) = SrchSQL : vFunctionArray(1) = SrchTbl : vFunctionArray(2) = DBLocation : vFunctionArray(3) = db : vFunctionArray(4) = maxRecords : vFunctionArray(5) = TypedData
        vFunctionArray(6) = RemoteServerIP : vFunctionArray(7) = pageField : vFunctionArray(8) = ownerLock : vFunctionArray(9) = key


        Dim remDat As New PeachOnlineServer.PeachOnlineServer
        response = ""
        Return remDat.GetPBSDataObj(vFunctionArray)
    End Function


End Class
