' Builds and sends one HTML email with report attachments, returning "Success" or a message that
' starts with "!". emailReportBytes parses the To, CC and Bcc strings into address lists and wraps
' a plain body in an HTML template. It then configures an SmtpClient from the host, port, TLS and
' credential parameters, and attaches each byte array, the class's CSVAttachmentBytes if set, and
' an optional file from the Upload folder. A pipe-joined log entry goes to addToEmailLogFile only
' after Send returns. The message and client are disposed in Finally on every path, including the
' early "!" returns.
Option Compare Text

Imports System.Web.Script.Services
Imports System.Web
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Mail
Imports System.IO

Imports GemBox.Spreadsheet
Imports GemBox.Spreadsheet.Charts

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns "Success", "!Invalid Email Address" when eEmailTo has no "@", or another
    ''' "!"-prefixed message. Any exception while building or sending is caught as "!Error in
    ''' Email:" plus the exception text, so callers only need to test the first character.
    ''' </summary>
    Public Function emailReportBytes(byteList As List(Of Byte()), _
                                eEmailTo As String, eEmailCC As String, eEmailBcc As String, _
                                eReplyEmail As String, eDisplayName As String, eOutgoingMail As String, _
                                eUsername As String, ePassword As String, eReadReceipt As String, _
                                eBody As String, RptName As String, eSubject As String, _
                                RptFormat As String, portNo As Integer, tlsAuth As Boolean, tlsMode As String, _
                                stmtYN As Boolean, extraAttachment As String, serverIP As String) As String

        Dim rtnString As String
        Dim rptCredentials As NetworkCredential
        Dim smtp1 As SmtpClient
        Dim msg1 As MailMessage

        Dim pwdPrefix As String

        Dim i, j As Integer

        Dim attach As System.Net.Mail.Attachment
        Dim dataStream As System.IO.MemoryStream

        Dim attachCSV As System.Net.Mail.Attachment
        Dim csvStream As System.IO.MemoryStream

        Dim logFile As String
        ' Holds the parameter values, which are joined with "|" into the log line after sending;
        ' ePassword is not among them.
        Dim logFileList As New List(Of String)
        logFileList.Add(eEmailTo) : logFileList.Add(eEmailCC)
        logFileList.Add(eEmailBcc) : logFileList.Add(eReplyEmail)
        logFileList.Add(eDisplayName) : logFileList.Add(eOutgoingMail)
        logFileList.Add(eUsername) : logFileList.Add(eReadReceipt)
        logFileList.Add(eBody) : logFileList.Add(RptName)
        logFileList.Add(eSubject) : logFileList.Add(RptFormat)
        logFileList.Add(portNo) : logFileList.Add(tlsAuth)
        logFileList.Add(tlsMode) : logFileList.Add(stmtYN)
        logFileList.Add(extraAttachment) : logFileList.Add(byteList.Count)


        With Me
            ' The whole send is skipped unless eEmailTo contains at least one "@".
            If InStr(eEmailTo, "@") > 0 Then
                Try
                    msg1 = New MailMessage

                    'ONLY if there is more than one email then it will treat it as a list.

                    eEmailTo = eEmailTo.Replace(",", ";")

                    If InStr(eEmailTo, ";") > 0 Then
                        If eEmailTo.Split(";").Count > 1 Then
                            For j = 0 To eEmailTo.Split(";").Count - 1
                                If InStr(eEmailTo.Split(";")(j), "@") > 0 Then
                                    msg1.To.Add( eEmailTo.Split(";")(j) )
                                End If
                            Next
                        End If
                    End If

                    If msg1.To.Count = 0 Then
                        msg1.To.Add(eEmailTo.Replace(";", ""))
                    End If

                    ' CC follows the same rules as To but is skipped entirely when it has no "@".
                    ' Bcc below works the same way.
                    If InStr(eEmailCC, "@") > 0 Then
                        eEmailCC = eEmailCC.Replace(",", ";")

                        If InStr(eEmailCC, ";") > 0 Then
                            If eEmailCC.Split(";").Count > 1 Then
                                For j = 0 To eEmailCC.Split(";").Count - 1
                                    If InStr(eEmailCC.Split(";")(j), "@") > 0 Then
                                        msg1.CC.Add(eEmailCC.Split(";")(j))
                                    End If
                                Next
                            End If
                        End If

                        If msg1.CC.Count = 0 Then
                            msg1.CC.Add(eEmailCC.Replace(";", ""))
                        End If
                    End If

                    If InStr(eEmailBcc, "@") > 0 Then
                        eEmailBcc = eEmailBcc.Replace(",", ";")

                        If InStr(eEmailBcc, ";") > 0 Then
                            If eEmailBcc.Split(";").Count > 1 Then
                                For j = 0 To eEmailBcc.Split(";").Count - 1
                                    If InStr(eEmailBcc.Split(";")(j), "@") > 0 Then
                                        msg1.Bcc.Add(eEmailBcc.Split(";")(j))
                                    End If
                                Next
                            End If
                        End If

                        If msg1.Bcc.Count = 0 Then
                            msg1.Bcc.Add(eEmailBcc.Replace(";", ""))
                        End If
                    End If

                    ' eReplyEmail is both the From address and the read-receipt target below; a
                    ' malformed value throws here and is reported through the Catch.
                    msg1.From = New MailAddress(eReplyEmail, eDisplayName)
                    msg1.IsBodyHtml = True

                    ' {crlf} tokens become CRLF first, so the next replacement turns both them and
                    ' real line breaks into <br> tags.
                    eBody = eBody.Replace("{crlf}", vbCrLf)

                    If Val(RptFormat) = 1 Or LCase(RptFormat) = "pdf" Then

                    End If

                    eBody = eBody.Replace(vbCrLf, "<br>")

                    ' A body that already contains "<html>", in any case, is sent as it stands.
                    ' Any other body is placed inside one MsoNormal paragraph between the
                    ' Word-style header and footer built here.
                    If InStr(LCase(eBody), "<html>") = 0 Then
                        Dim eMlHd, eMlBd, eMlFt As String

                        eMlHd = "<html>" & _
                                "    <head> " & _
                                " <meta http-equiv=Content-Type content='text/html; charset=windows-1252'> " & _
                                " <meta name=Generator content='Microsoft Word 14 (filtered)'> " & _
                                " <style> " & _
                                " <!-- " & _
                                "  /* Font Definitions */ " & _
                                "  @font-face " & _
                                " 	{font-family:'Cambria Math'; " & _
                                " 	panose-1:2 4 5 3 5 4 6 3 2 4;} " & _
                                " @font-face " & _
                                " 	{font-family:Calibri; " & _
                                " 	panose-1:2 15 5 2 2 2 4 3 2 4;} " & _
                                "  /* Style Definitions */ " & _
                                "  p.MsoNormal, li.MsoNormal, div.MsoNormal " & _
                                " 	{margin-top:0cm; " & _
                                " 	margin-right:0cm; " & _
                                " 	margin-bottom:0cm; " & _
                                " 	margin-left:0cm; " & _
                                " 	line-height:normal; " & _
                                " 	font-size:11.0pt; " & _
                                " 	font-family:'Calibri','sans-serif';} " & _
                                " .MsoChpDefault " & _
                                " 	{font-family:'Calibri','sans-serif';} " & _
                                " .MsoPapDefault " & _
                                " 	{margin-bottom:10.0pt; " & _
                                " 	line-height:115%;}  " & _
                                " .tableTD {background-color: navy;color: white;width: 115.5pt;border: solid windowtext 1.0pt;padding: 0cm 5.4pt 0cm 5.4pt;}" & _
                                " @page WordSection1 " & _
                                " 	{size:595.3pt 841.9pt; " & _
                                " 	margin:72.0pt 72.0pt 72.0pt 72.0pt;} " & _
                                " div.WordSection1 " & _
                                " 	{page:WordSection1;} " & _
                                " --> " & _
                                " </style>  " & _
                                "  </head>  " & _
                                "  <body lang=EN-AU>  " & _
                                "  <div class=WordSection1>"

                        eMlBd = "<p class=MsoNormal>" & eBody & "</p>"

                        eMlFt = "</div>  " & _
                                "  </body>  " & _
                                "  </html>"

                        eBody = eMlHd & eMlBd & eMlFt
                    End If

                    msg1.Body = eBody

                    ' A read receipt is requested only when xTrue accepts eReadReceipt, and it is
                    ' sent to the reply address.
                    If xTrue(eReadReceipt) Then
                        msg1.Headers.Add("Disposition-Notification-To", eReplyEmail)
                    End If

                    msg1.DeliveryNotificationOptions = (DeliveryNotificationOptions.OnFailure Or DeliveryNotificationOptions.Delay)

                    smtp1 = New SmtpClient

                    ' TLS settings apply only when tlsAuth is set.
                    ' ServicePointManager.SecurityProtocol is process-wide, so the value chosen
                    ' here also holds for later connections in the same process.
                    If tlsAuth Then
                        smtp1.EnableSsl = True
                        smtp1.DeliveryMethod = SmtpDeliveryMethod.Network

                        ' A tlsMode of "1.1" or "1.2" (surrounding spaces ignored) forces exactly
                        ' that protocol. Any other value adds TLS 1.0, 1.1 and 1.2 to whatever is
                        ' already enabled.
                        If Trim(tlsMode) = "1.1" Then
                            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11
                        ElseIf Trim(tlsMode) = "1.2" Then
                            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                        Else
                            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
                        End If

                    End If

                    ' A port of zero or less leaves the SmtpClient default in place.
                    If Val(portNo) > 0 Then
                        smtp1.Port = portNo
                    End If

                    pwdPrefix = "{VxH}:"

                    ' A password containing the "{VxH}:" marker has the marker removed and the
                    ' rest passed through GenRpt.alphaX; other passwords are used as given.
                    If InStr(ePassword, pwdPrefix, CompareMethod.Text) > 0 Then

                        ePassword = ePassword.Replace(pwdPrefix, "")
                        ePassword = GenRpt.alphaX(ePassword)

                    End If

                    rptCredentials = New NetworkCredential(eUsername, ePassword)

                    smtp1.Host = eOutgoingMail
                    smtp1.UseDefaultCredentials = False
                    smtp1.Credentials = rptCredentials

                    ' Each byte array becomes an attachment named from the matching
                    ' comma-separated entry of RptName, or else "attach" plus its index. With
                    ' RptName "Sales.pdf,Stock.xlsx" and three arrays, the names are Sales.pdf,
                    ' Stock.xlsx and attach2.
                    If byteList.Count > 0 Then
                        For i = 0 To byteList.Count - 1
                            If Not IsNothing(byteList(i)) Then
                                Dim fileExt As String

                                fileExt = "attach" & CStr(i)
                                If RptName.Split(",").Count > i Then fileExt = RptName.Split(",")(i)
                                dataStream = New System.IO.MemoryStream(byteList(i))
                                dataStream.Seek(0, System.IO.SeekOrigin.Begin)
                                attach = New System.Net.Mail.Attachment(dataStream, fileExt)
                                msg1.Attachments.Add(attach)
                                msg1.Subject = eSubject
                            Else
                                ' A Nothing entry stops the send and returns this message, even if
                                ' earlier arrays were already attached; Finally still disposes the
                                ' message and client.
                                rtnString = "!Atttachment failed to generate..."
                                Return rtnString
                            End If
                        Next
                    Else
                        RptName = "Message"
                        msg1.Subject = eSubject
                    End If

                    ' The CSV bytes and name are read from class members. With no name given, the
                    ' first attachment's name with ".pdf" swapped for ".csv" is used, or
                    ' "File.csv" when there are no attachments. The chosen name is written back to
                    ' the member, so a later call on the same instance keeps it.
                    If Not IsNothing(CSVAttachmentBytes) Then
                        csvStream = New System.IO.MemoryStream(CSVAttachmentBytes)
                        csvStream.Seek(0, System.IO.SeekOrigin.Begin)

                        If CSVAttachmentFileName = "" Then
                            If msg1.Attachments.Count > 0 Then
                                CSVAttachmentFileName = msg1.Attachments.Item(0).Name.ToString()
                                CSVAttachmentFileName = CSVAttachmentFileName.Replace(".pdf", ".csv")
                            Else
                                CSVAttachmentFileName = "File.csv"
                            End If
                        End If

                        attachCSV = New System.Net.Mail.Attachment(csvStream, CSVAttachmentFileName)
                        msg1.Attachments.Add(attachCSV)
                    End If

                    ' Under Option Compare Text this test is true for any non-empty name.
                    ' GetFullPath resolves ".." segments, so the StartsWith test passes only for
                    ' files that end up inside the application's Upload folder, and the file must
                    ' also exist.
                    If extraAttachment > "" Then
                        Dim uploadDir As String = Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory + "Upload\")
                        Dim filePath As String = Path.GetFullPath(uploadDir + extraAttachment)

                        If filePath.StartsWith(uploadDir, StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(filePath) Then
                            Dim attachUpload As System.Net.Mail.Attachment

                            attachUpload = New System.Net.Mail.Attachment(filePath)
                            msg1.Attachments.Add(attachUpload)
                        Else
                            rtnString = "!Error in Email: Attachment not found (File: " & filePath & ")"
                            Return rtnString
                        End If
                    End If

                    ' The "--Assigned--" marker separates the raw parameters from the recipients
                    ' and attachment count as actually assigned to the message.
                    logFileList.Add("--Assigned--")
                    logFileList.Add(msg1.To.ToString)
                    logFileList.Add(msg1.CC.ToString)
                    logFileList.Add(msg1.Bcc.ToString)
                    logFileList.Add(msg1.Attachments.Count)
                    logFile = String.Join("|", logFileList)

                    ' Send is synchronous; if it throws, the log entry below is not written and
                    ' the Catch returns the error text instead.
                    smtp1.Send(msg1)

                    addToEmailLogFile(logFile)

                    rtnString = "Success"

                Catch ex As Exception
                    rtnString = "!Error in Email:" & ex.Message
                Finally
                    ' Disposing the message also disposes its attachments and their memory
                    ' streams.
                    If msg1 IsNot Nothing Then msg1.Dispose()
                    If smtp1 IsNot Nothing Then smtp1.Dispose()
                End Try
            Else
                rtnString = "!Invalid Email Address"
            End If

            Return rtnString

        End With

    End Function

End Class
