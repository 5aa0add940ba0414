' Builds transaction documents and account statements, then emails them, saves them to an export
' folder, or streams them to the browser. prs_processEmailDX splits its work into three steps: it
' reads the request array, loads the sender profile from the option_genemail rows of userlist, and
' picks a report definition from the transaction id. It then renders that definition through
' GenerateTransaction and hands the bytes to emailReportBytes. createTransactionPDFFile renders
' one transaction and writes it to disk, and prs_emailStatement renders a statement through
' genStmt before previewing or emailing it. Failures travel back as strings that start with "!",
' and Option Compare Text makes every = comparison case-insensitive.
Option Compare Text
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Collections.Generic
Imports Microsoft.Reporting.WebForms
Imports System.Data
Imports System.IO
Imports System.IO.StringReader
Imports System.Text
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web.Script.Serialization

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Reads rqs(1) as the transaction id, rqs(2) as the report name and rqs(3) as the value passed
    ''' to every data call. It also reads rqs(4) into replyto, rqs(5) as the CC address, rqs(6) as
    ''' the body and rqs(7) as the subject; rqs(0) is never read. The result is the string from
    ''' emailReportBytes, or a "!" message carrying an errorcode.
    ''' </summary>
    Public Function prs_processEmailDX(ByVal rqs() As String) As String

        Dim logprocess As Boolean = False
        ' Logging turns on only when this file exists in the application base directory; its
        ' contents are never read.
        Dim fn As String = System.AppDomain.CurrentDomain.BaseDirectory & "\_createLogForDebug.txt"
        If System.IO.File.Exists(fn) Then
            logprocess = True
            addToLogFile("POL: Send Email - Step 1: Log Detected")
        End If

        If logprocess Then addToLogFile("POL: Send Email - Step 2: " & Join(rqs, "~"))

        ' Array assignment copies the reference, so rqsx and rqs are the same array.
        Dim rqsx As String() = rqs
        Dim cnt As Integer = 1

        Dim rpt As String = ""
        Dim id As Object
        Dim ds As Object
        Dim acctType As String = ""
        Dim filepath As String = ""

        Dim SenderDisplayName As String = ""
        Dim outgoingserver As String = ""
        Dim Senderpassword As String = ""
        Dim userid As String = ""
        Dim bccemail As String = ""
        Dim mailbody As String = ""
        Dim replyto As String = ""
        Dim reply_email As String = ""
        Dim port As Integer = 0
        Dim tlsmode As String = ""
        Dim readreceipt As String = ""
        Dim tlsauth As Boolean = False
        Dim Allowpol As Boolean = False
        Dim sslmode As Boolean = False
        Dim allowoverride As Boolean = False
        Dim preview As Boolean = False

        Dim subjecttitle As String = ""
        Dim signature As String = ""
        Dim doctype As String = ""
        Dim CCemail As String = ""
        Dim attdoc As String = ""

        Dim ErrorMsg As String

        Try
            If logprocess Then addToLogFile("POL: Send Email - Step 3: " & Join(rqsx, "~"))

            ' An array with fewer than eight elements makes GetValue throw, and the Catch turns
            ' that into an errorcode(721) message.
            id = rqsx.GetValue(1)
            rpt = rqsx.GetValue(2)
            ds = rqsx.GetValue(3)
            replyto = rqsx.GetValue(4)
            CCemail = rqsx.GetValue(5)

            ' Email Info
            mailbody = rqsx.GetValue(6).Replace("{crlf}", vbCrLf).Replace("\n", vbCrLf)
            subjecttitle = rqsx.GetValue(7)
        Catch ex As Exception
            If logprocess Then addToLogFile("Send Email - Catch Error: !" & ex.Message)
            ErrorMsg = "!" & ex.Message & " errorcode(721)"
            Return ErrorMsg
        End Try

        ' '*' is the LIKE wildcard here, so every field whose name begins with option_genemail is
        ' fetched in one query.
        Dim sql As String = "select field, value from userlist where username= 'V12Global' and field like 'option_genemail*'"
        Dim ds_email As New DataSet
        ds_email = NetObj.GetPBSData(sql, "UserList", ds, "", 0, False, "", "", False, "")
        ' A DataSetName that begins with "!" marks a failed query. This throw sits outside the
        ' Try, so it reaches the caller as an exception and not as a "!" string.
        If Mid(ds_email.DataSetName, 1, 1) = "!" Then
            Throw New Exception(ds_email.DataSetName & " errorcode(721.1)")
        End If
        ' Each row is matched against the fixed field names, and fields that match none of them
        ' are ignored. When a field appears twice, the later row overwrites the earlier value.
        For i As Integer = 0 To ds_email.Tables(0).Rows.Count - 1
            Dim row As DataRow = ds_email.Tables(0).Rows(i)

            ' Person Info
            If xTrim(row.Item("Field")) = "option_genemail-displayname" Then SenderDisplayName = xTrim(row.Item("Value")) 'displayname
            If xTrim(row.Item("Field")) = "option_genemail-replyemail" Then reply_email = xTrim(row.Item("Value")) 'reply_email
            If xTrim(row.Item("Field")) = "option_genemail-bccemail" Then bccemail = xTrim(row.Item("Value")) 'bccemail
            If xTrim(row.Item("Field")) = "option_genemail-outgoingserver" Then outgoingserver = xTrim(row.Item("Value")) 'outgoingserver
            If xTrim(row.Item("Field")) = "option_genemail-userid" Then userid = xTrim(row.Item("Value")) 'userid
            If xTrim(row.Item("Field")) = "option_genemail-password" Then Senderpassword = xTrim(row.Item("Value")) 'Senderpassword
            If xTrim(row.Item("Field")) = "option_genemail-tlsmode" Then tlsmode = xTrim(row.Item("Value")) 'tlsmode
            ' port is an Integer, so the text converts implicitly. A non-numeric value throws
            ' here, and no handler in this method catches it.
            If xTrim(row.Item("Field")) = "option_genemail-port" Then port = xTrim(row.Item("Value")) ' port
            If xTrim(row.Item("Field")) = "option_genemail-signature" Then signature = xTrim(row.Item("Value")) 'signatures
            If xTrim(row.Item("Field")) = "option_genemail-readreceipt" Then readreceipt = xTrue(row.Item("Value")) 'readreceipt
            If xTrim(row.Item("Field")) = "option_genemail-tlsauth" Then tlsauth = xTrue(row.Item("Value")) 'tlsauth
            If xTrim(row.Item("Field")) = "option_genemail-allowpeachonline" Then Allowpol = xTrue(row.Item("Value")) 'Allowpeachonline


        Next
        ' A stored password carrying this prefix has the prefix removed and is passed through
        ' GenRpt.alphaX. A password without the prefix is used as stored.
        Dim pwd As String = "{VxH}:"
        If InStr(Senderpassword, pwd, CompareMethod.Text) > 0 Then
            Senderpassword = Senderpassword.Replace(pwd, "")
            Senderpassword = GenRpt.alphaX(Senderpassword)
        End If

        ' The display name, reply address and outgoing server must all be present (errorcode 722),
        ' and allowpeachonline must be true (errorcode 723), before anything is rendered.
        If SenderDisplayName = "" Or reply_email = "" Or outgoingserver = "" Then
            ErrorMsg = "!Email Profile not Setup... errorcode(722)"
            Return ErrorMsg
        Else
            If Allowpol = False Then
                ErrorMsg = "!Email Profile not Setup... errorcode(723)"
                Return ErrorMsg
            Else

                ' In a single-line If, the statement after the colon belongs to the Then.
                ' "HQ_HOST" therefore both swaps in the profile's reply address and drops the
                ' signature.
                If UCase(replyto) = "HQ_HOST" Then replyto = reply_email : signature = "" 'Sign with Host Company email
                If signature > "" Then mailbody = mailbody & vbCrLf & vbCrLf & signature 'Sign with User Email


                Dim form1 As String


                ' Without a report name, the report is chosen by searching anywhere in the id, and
                ' the last match wins. "CO1001" gives CustomerOrders.rdl, while "QTIE5" matches QT
                ' and then IE and ends as POLInvoice.rdl.
                If rpt = "" Then
                    If id > "" Then
                        If InStr(UCase(id), "CO", CompareMethod.Text) > 0 Then rpt = "CustomerOrders.rdl"
                        If InStr(UCase(id), "QT", CompareMethod.Text) > 0 Then rpt = "CustomerOrders.rdl"
                        If InStr(UCase(id), "IE", CompareMethod.Text) > 0 Then rpt = "POLInvoice.rdl"
                    End If
                Else
                    ' Adds the extension when it is missing, so "MyForm" becomes "MyForm.rdl".
                    If InStr(LCase(rpt), ".rdl", CompareMethod.Text) = 0 Then rpt = rpt & ".rdl"
                End If

                Dim filename As String = ""
                If id > "" Then
                    Dim rptfolder As String = System.AppDomain.CurrentDomain.BaseDirectory & "PeachReports\"
                    ' Only the two built-in layouts are looked up under PeachReports\ and must
                    ' exist there. Any other name is passed on unchanged.
                    If InStr(LCase(rpt), "customerorders", CompareMethod.Text) > 0 Or InStr(LCase(rpt), "polinvoice", CompareMethod.Text) > 0 Then
                        filename = rptfolder & rpt
                        If Not System.IO.File.Exists(filename) Then Throw New Exception("Failed to generate PDF  errorcode(723.1)")
                    Else
                        filename = rpt
                    End If

                    If subjecttitle = "" Then
                        If InStr(UCase(id), "CO", CompareMethod.Text) > 0 Then subjecttitle = "Order: " & id & " attached..."
                        If InStr(UCase(id), "QT", CompareMethod.Text) > 0 Then subjecttitle = "Quote: " & id & " attached..."
                        If InStr(UCase(id), "IE", CompareMethod.Text) > 0 Then subjecttitle = "Invoice: " & id & " attached..."
                    End If

                    ' The attachment takes the id as its name, so "CO1001" becomes "CO1001.PDF".
                    attdoc = id & ".PDF"
                Else
                    ' With no id, nothing is rendered or attached, and only the message is sent.
                    If subjecttitle = "" Then subjecttitle = "Peach Online Message"
                End If

                Dim rcode1 As String = ""
                Dim fform1 As Byte() = Nothing
                Dim attachFormsPDF As New List(Of Byte())

                If id > "" Then
                    ds_email.Reset()
                    Dim dbname As String = ""
                    ' Ids containing CO read from pbo.mdb; every other id passes an empty database
                    ' name.
                    If InStr(UCase(id), "CO", CompareMethod.Text) > 0 Then dbname = "pbo.mdb"
                    ' Single quotes in the id are doubled so it can sit inside the SQL string
                    ' literal.
                    ds_email = NetObj.GetPBSData("select custcode from pbstrans where id = '" & Replace(CStr(id), "'", "''") & "'", "Pbstrans", ds, dbname, 0, False, "", "", False, "")
                    If Mid(ds_email.DataSetName, 1, 1) = "!" Then
                        Throw New Exception(ds_email.DataSetName & " errorcode(724.0)")
                    End If
                    ' Only the first row's customer code is used. No row or a blank code stops the
                    ' send with errorcode 724.
                    If ds_email.Tables(0).Rows.Count > 0 Then rcode1 = xTrim(ds_email.Tables(0).Rows(0).Item("CustCode"))
                    If rcode1 = "" Then
                        ErrorMsg = "!Customer Code not found... errorcode(724)"
                        Return ErrorMsg
                    End If

                    fform1 = GenerateTransaction(filename, id, rcode1, cnt, ds, preview, acctType)
                End If

                If Not IsNothing(fform1) Then
                    ' GenerateTransaction reports failure as the bytes of a "!" string, so the
                    ' bytes are decoded and the first character is tested. A PDF starts with
                    ' "%PDF" and passes this test.
                    form1 = System.Text.Encoding.UTF8.GetString(fform1)
                    If Mid(form1, 1, 1) = "!" Then
                        ErrorMsg = form1 & " errorcode(725)"
                        Return ErrorMsg
                    End If

                    ' The attachment list holds at most one document in this method.
                    attachFormsPDF.Add(fform1)
                End If

                If logprocess Then addToLogFile("POL: Send Email - Stream ready for sending")

                ' form1 is reused to hold the send result. doctype is still empty here, and False
                ' sits where prs_emailStatement passes True.
                form1 = emailReportBytes(attachFormsPDF, replyto, CCemail, bccemail, reply_email, SenderDisplayName, outgoingserver, userid, Senderpassword, readreceipt, mailbody, attdoc, subjecttitle, cnt, port, tlsauth, tlsmode, False, doctype, acctType)

                If logprocess Then addToLogFile("POL: Send Email - " & form1)
                Return form1
            End If
        End If

        Return ErrorMsg
    End Function
    ''' <summary>
    ''' rqs is "~"-separated: computer name, report file, transaction value, account type, user
    ''' name, directory, export path. The method returns the path of the written file, or a "!"
    ''' message when fewer fields arrive or any step throws.
    ''' </summary>
    Public Function createTransactionPDFFile(ByVal rqs As String) As String

        Try
            Dim fform1 As Byte() = Nothing
            Dim dsValue As String = ""
            Dim acctType As String = ""
            Dim BSdirectory As String = ""
            Dim BScomputername As String = ""
            Dim filename As String = ""
            Dim BSExportPath As String = ""
            Dim username As String = ""
            Dim cnt As Integer = 1
            Dim vrslt As String
            Dim params As String() = rqs.Split("~")
            BScomputername = params.GetValue(0)
            filename = params.GetValue(1)
            dsValue = params.GetValue(2)
            acctType = params.GetValue(3)
            username = params.GetValue(4)
            BSdirectory = params.GetValue(5)
            BSExportPath = params.GetValue(6)

            ' "server" matches in any case because of Option Compare Text, and it replaces the
            ' given export path with Export under the application base directory.
            If BScomputername = "server" Then BSExportPath = System.AppDomain.CurrentDomain.BaseDirectory & "Export"
            fform1 = GenerateTransaction(filename, dsValue, acctType, cnt, username, False, BSdirectory)

            ' Check if exportpath a fullpath then create the path if path does not exist.
            If InStr(BSExportPath, "\", CompareMethod.Text) > 0 Then
                ' Only a value containing a backslash is treated as a folder to create, so a bare
                ' name such as "out" is never created here.
                If Not System.IO.Directory.Exists(BSExportPath) Then
                    System.IO.Directory.CreateDirectory(BSExportPath)
                End If
            End If

            If Not IsNothing(fform1) Then
                vrslt = System.Text.Encoding.UTF8.GetString(fform1)
                If Mid(vrslt, 1, 1) = "!" Then
                    Return vrslt
                End If
            End If

            ' An export path of C:\Exp and the value IE100 give C:\Exp\IE100.pdf. Nothing returned
            ' from rendering makes WriteAllBytes throw, and that becomes a "!" message.
            Dim file As String = BSExportPath & "\" & dsValue & ".pdf"
            System.IO.File.WriteAllBytes(file, fform1)
            Return file
        Catch ex As Exception

            Return "!" & ex.Message

        End Try

    End Function

    ''' <summary>
    ''' The request fields run from 0 to 25 and field 8 is never read. Rendering failures return a
    ''' "!" message, while bad Boolean or index input throws, because this method has no Try around
    ''' the parsing.
    ''' </summary>
    Public Function prs_emailStatement(ByVal rqs As String) As String
        Dim permalink As String = ""
        Dim acctType As String = ""
        Dim acctCode As String = ""
        Dim printingType As String = ""
        Dim isShowZeros As Boolean = False
        Dim isShowBalance As Boolean = False
        Dim isIncludeCreditTrans As Boolean = False
        Dim selectedOnly As Boolean = False

        Dim bytes As Byte() = Nothing
        Dim bytesExcelstmt As Byte() = Nothing

        Dim output As String
        Dim email As String = ""
        Dim subject As String = ""
        Dim bccemail As String = ""
        Dim MailSenderEmail As String = ""
        Dim SenderDisplayName As String = ""
        Dim MailServer As String = ""
        Dim mailuserid As String = ""
        Dim mailpassword As String = ""
        Dim readreceipt As String = ""
        Dim mailbody As String = ""
        Dim attdoc As String = ""
        Dim subjecttitle As String = ""
        Dim port As Integer = 0
        Dim tlsauth As Boolean = False
        Dim AttachSettings As String = ""
        Dim preview As Boolean = False
        Dim doctype As String = ""
        Dim tlsmode As String = ""
        Dim AttachExcelSettings As Boolean = False

        Dim acctTypeEx() As String
        ' When the first 300 characters are numeric, the whole request goes through GenRpt.alphaX
        ' before it is split; otherwise it is split as it stands.
        Dim checkNumeric = IsNumeric(Mid(rqs, 1, 300))
        If checkNumeric Then
            Dim rqsalphaX As String = GenRpt.alphaX(rqs)
            acctTypeEx = rqsalphaX.Split("~")
        Else
            acctTypeEx = rqs.Split("~")
        End If

        permalink = acctTypeEx.GetValue(0)
        acctType = acctTypeEx.GetValue(1)
        acctCode = acctTypeEx.GetValue(2)
        printingType = acctTypeEx.GetValue(3)
        ' These Boolean fields convert implicitly from text such as True or False; other text
        ' throws here.
        isShowZeros = acctTypeEx.GetValue(4)
        isShowBalance = acctTypeEx.GetValue(5)
        isIncludeCreditTrans = acctTypeEx.GetValue(6)
        selectedOnly = acctTypeEx.GetValue(7)

        ' The account code field doubles as the recipient address.
        email = acctCode
        subject = ""
        bccemail = acctTypeEx.GetValue(9)
        MailSenderEmail = acctTypeEx.GetValue(10)
        SenderDisplayName = acctTypeEx.GetValue(11)
        MailServer = acctTypeEx.GetValue(12)
        mailuserid = acctTypeEx.GetValue(13)
        mailpassword = acctTypeEx.GetValue(14)
        readreceipt = acctTypeEx.GetValue(15)
        mailbody = acctTypeEx.GetValue(16).Replace("{crlf}", vbCrLf)
        attdoc = acctTypeEx.GetValue(17)
        subjecttitle = acctTypeEx.GetValue(18)
        ' Val yields 0 for a missing or non-numeric port.
        port = Val(acctTypeEx.GetValue(19))
        tlsauth = acctTypeEx.GetValue(20)
        tlsmode = acctTypeEx.GetValue(21)
        doctype = acctTypeEx.GetValue(22)
        AttachExcelSettings = acctTypeEx.GetValue(23)
        AttachSettings = acctTypeEx.GetValue(24)
        preview = acctTypeEx.GetValue(25)

        ' The arguments bind by position to genStmt's stmtFile, CustCode, DBLocation, incPaidMtd,
        ' incAllUnpaid, incOrderNo, openItem, serverIP and xlsFormatYN. AttachSettings therefore
        ' arrives as serverIP.
        bytes = genStmt(permalink, acctType, printingType, isShowZeros, isShowBalance, isIncludeCreditTrans, selectedOnly, AttachSettings, False)
        ' The Excel copy is rendered only when the PDF succeeded and field 23 is true.
        If Not IsNothing(bytes) And AttachExcelSettings Then
            bytesExcelstmt = genStmt(permalink, acctType, printingType, isShowZeros, isShowBalance, isIncludeCreditTrans, selectedOnly, AttachSettings, True)
            If Not IsNothing(bytesExcelstmt) Then
                ' "stmt.pdf" becomes "stmt.pdf,stmt.xls". String.Replace is case-sensitive
                ' whatever Option Compare Text says, so "stmt.PDF" would be listed twice
                ' unchanged.
                attdoc = attdoc & "," & attdoc.Replace("pdf", "xls")
            End If
        End If
        ' Preview writes only the PDF to the response, ignores any write error and sends no email.
        If preview AndAlso Not IsNothing(bytes) Then 'preview Statement Only
            Try
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/pdf"
                Response.AddHeader("Content-Disposition", "inline; filename=Statement.pdf")
                Response.AddHeader("Content-Length", bytes.Length)
                Response.BinaryWrite(bytes)
            Catch ex As Exception
            End Try

            Return "Preview"
        ElseIf IsNothing(bytes) Then
            ' genStmt leaves its failure text in the shared ErrorMsgFromGenStmt member, and this
            ' branch reads it back.
            If ErrorMsgFromGenStmt = "" Then
                Return "!Error in GenStmt"
            Else
                Return ErrorMsgFromGenStmt
            End If
        Else

            ' The value "1" goes in the position where prs_processEmailDX passes cnt.
            Dim var_orientation As String = "1"
            Dim streams As New List(Of Byte())
            ' The PDF comes first and the Excel copy second, the same order as the names in
            ' attdoc.
            streams.Add(bytes)
            If Not IsNothing(bytesExcelstmt) Then
                streams.Add(bytesExcelstmt)
            End If

            output = emailReportBytes(streams, email, subject, bccemail, MailSenderEmail, SenderDisplayName, MailServer, mailuserid, mailpassword, readreceipt, mailbody, attdoc, subjecttitle, var_orientation, port, tlsauth, tlsmode, True, doctype, AttachSettings)

            Return output
        End If
    End Function


End Class
