' Builds and sends an email for one request string. It splits the request into positional fields
' on "~", after passing it through GenRpt.alphaX when it starts with digits, or after
' Base64-decoding it when it has no "~" at all. Field 0 picks one of four layouts: rdltrans,
' rdlreport, xlsreport or msgonly. That layout decides where each mail field sits and how
' attachment bytes are made: through GenerateTransaction, GenerateReport, or
' GenXLRpt.GenerateXLData saved with GemBox. The bytes and mail fields then go to
' emailReportBytes, whose text is returned; failures come back as text starting with "!".
Option Compare Text
Imports System.IO
Imports System.Text
Imports GemBox.Spreadsheet

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns either a "!"-prefixed error message or the text returned by emailReportBytes. Every
    ''' debug log line below depends on the bfw flag set here.
    ''' </summary>
    Public Function prs_sendEmail(ByVal rqs As String) As String
        Dim bfw As Boolean = False
        ' Debug logging is switched on only by the presence of this marker file in the application
        ' base directory; without it, no addToLogFile call in this method runs.
        Dim tmpFile As String = System.AppDomain.CurrentDomain.BaseDirectory & "\_createLogForDebug.txt"
        If File.Exists(tmpFile) Then
            bfw = True
            addToLogFile("Send Email - Step 1: Log Detected")
        End If

        If bfw = True Then addToLogFile("Send Email - Step 2: Request received (" & Len(rqs) & " chars)")

        Dim byteArrayList As New List(Of Byte())
        Dim SQLStreamBytes As Byte() = Nothing
        ' This is a class-level field, not a local, and is cleared at the start of every call.
        CSVAttachmentBytes = Nothing

        'Attributes
        Dim bCSVAttachment As Boolean = False
        Dim attachName As String = ""
        Dim rptTitle As String = ""
        Dim tID As Integer = 0
        Dim m As String = ""
        Dim xlPath As String = "", FN As String = ""
        Dim rptLog As Boolean = False, pathB As Boolean = False
        Dim rptOut As String = "", pgm As String = ""
        Dim tmpExcl As String = "", Func As String = ""
        Dim frq As String = "" : Dim tmpWHID As String = ""
        Dim path As String = "", pgmN As String = "", PEmail As String = "", comID As String = "", xIn As String = ""
        Dim ReportClose As Boolean = False, YesNo0 As Boolean = False, YesNo1 As Boolean = False, YesNo2 As Boolean = False, YesNo3 As Boolean = False
        Dim xPages As String = ""
        Dim SW As String = "" : Dim AG As String = "" : Dim TR As String = "" : Dim CT As String = "" : Dim PR As String = "" : Dim SC As String = "" : Dim CY As String = ""
        Dim SD As String = "" : Dim DD As String = "" : Dim colTotals As String = ""
        Dim blLandscape As Boolean = False : Dim ExRpt As Boolean = False
        Dim subj As String = ""
        Dim transLog As Boolean = False
        Dim ExportType As Integer = 0
        Dim CSVbfw As Boolean = False
        Dim constr As String = "", scz As String = "", DateFormat As String = "", ProcessIndicator As String = ""
        Dim xRslt As String

        Dim rs0 As String()
        ' Only requests whose first 300 characters are numeric go through alphaX. A plain request
        ' such as "msgonly~..." is split as it is.
        If IsNumeric(Mid(rqs, 1, 300)) Then
            rs0 = GenRpt.alphaX(rqs).Split("~")
        Else
            rs0 = rqs.Split("~")
        End If

        ' With no "~" in the request, it is read as Base64 and decoded as ASCII before splitting.
        ' Input that is not valid Base64 throws here, outside any Try, so Page_Load's catch turns
        ' it into "!" plus the message.
        If rs0.Length = 1 Then
            Dim xStr As String = rqs
            Dim xEncodedBytes As Byte() = Convert.FromBase64String(xStr)
            Dim xDecodedz As String = Encoding.ASCII.GetString(xEncodedBytes)
            rs0 = xDecodedz.Split("~")
        End If


        ' Option Compare Text already makes these comparisons case-insensitive; LCase also
        ' normalises the stored value.
        rptOut = LCase(rs0.GetValue(0))
        If rptOut = "rdltrans" Then
            Try
                Dim xLog As String = ""
                ' The joined request is built only when logging is on, for the Step 3 log line.
                If bfw = True Then xLog = String.Join("~", rs0)

                pgm = rs0.GetValue(1)
                PEmail = rs0.GetValue(2)
                comID = rs0.GetValue(3)
                ' The Integer conversion from the field text throws on non-numeric input; the
                ' Catch below returns that as "!" plus the message.
                tID = rs0.GetValue(4)
                m = rs0.GetValue(5)
                SW = rs0.GetValue(6)
                AG = rs0.GetValue(7)
                TR = rs0.GetValue(8)
                CT = rs0.GetValue(9)
                PR = rs0.GetValue(10)
                SC = rs0.GetValue(11)
                CY = rs0.GetValue(12)
                SD = rs0.GetValue(13)
                DD = rs0.GetValue(14)
                colTotals = rs0.GetValue(15).Replace("{crlf}", vbCrLf)
                attachName = rs0.GetValue(16)
                ' An .xlsx attachment name is always rewritten to .xls in this layout.
                attachName = attachName.Replace(".xlsx", ".xls")
                subj = rs0.GetValue(17)
                ' transLog and CSVbfw convert implicitly from text such as "True" or "False";
                ' other text throws into the Catch.
                transLog = rs0.GetValue(18)
                ExportType = CInt(Val(rs0.GetValue(19)))
                CSVbfw = rs0.GetValue(20)
                constr = rs0.GetValue(21)
                DateFormat = rs0.GetValue(22)
                ProcessIndicator = rs0.GetValue(23)

                ' When SD is non-empty, each occurrence of its value is replaced with asterisks in
                ' the logged request.
                If bfw = True Then addToLogFile("Send Email - Step 3: " & If(String.IsNullOrEmpty(SD), xLog, xLog.Replace(SD, "******")))

                ' Example: "a@x, b@y" becomes "a@x,b@y", so GenerateTransaction runs twice and
                ' byteArrayList gets two entries. SQLStreamBytes is left holding only the last
                ' result, so the error check after the branches sees only that one.
                If InStr(PEmail, ",") > 0 Then
                    PEmail = PEmail.Replace(" ", "")
                    Dim pIt As Integer = 0
                    Dim PEa() As String = PEmail.Split(",")
                    For pIt = 0 To PEa.Count - 1
                        SQLStreamBytes = GenerateTransaction(pgm, PEa(pIt), comID, tID, m, transLog, constr)
                        byteArrayList.Add(SQLStreamBytes)
                    Next
                Else
                    ' A single address leaves byteArrayList empty; its bytes are added to the list
                    ' further down.
                    SQLStreamBytes = GenerateTransaction(pgm, PEmail, comID, tID, m, transLog, constr)
                End If

                If bfw = True Then addToLogFile("Send Email - Step 4: Returned to Email")
            Catch ex As Exception
                If bfw = True Then addToLogFile("Send Email - Catch Error: !" & ex.Message)
                Return "!" & ex.Message
            End Try

        ElseIf rptOut = "rdlreport" Then
            ' This layout starts its fields at index 0, so pgm receives the layout word itself.
            ' Index 21 is not read.
            pgm = rs0.GetValue(0)
            rptTitle = rs0.GetValue(1)
            ' Backtick and caret in the title are turned back into "<" and "&".
            rptTitle = rptTitle.Replace("`", "<").Replace("^", "&")
            m = rs0.GetValue(2)
            ' CInt(Val(...)) yields 0 for non-numeric text instead of throwing.
            tID = CInt(Val(rs0.GetValue(3)))
            path = rs0.GetValue(4)
            pgmN = rs0.GetValue(5)
            rptLog = rs0.GetValue(6)
            pathB = rs0.GetValue(7)
            xIn = rs0.GetValue(8)
            Dim rptPages As String = ""

            SW = rs0.GetValue(9)
            AG = rs0.GetValue(10)
            TR = rs0.GetValue(11)
            CT = rs0.GetValue(12)
            PR = rs0.GetValue(13)
            SC = rs0.GetValue(14)
            CY = rs0.GetValue(15)
            SD = rs0.GetValue(16)
            DD = rs0.GetValue(17)
            colTotals = rs0.GetValue(18).Replace("{crlf}", vbCrLf)
            attachName = rs0.GetValue(19)
            subj = rs0.GetValue(20)
            ExportType = CInt(Val(rs0.GetValue(22)))
            CSVbfw = rs0.GetValue(23)
            constr = rs0.GetValue(24)
            DateFormat = rs0.GetValue(25)
            ProcessIndicator = rs0.GetValue(26)

            SQLStreamBytes = GenerateReport(pgm, rptTitle, m, tID, path, pgmN, rptLog, pathB, xIn, rptPages)
        ElseIf rptOut = "xlsreport" Then
            ' Here indices 16, 31 and 34 are not read, and the connection string sits at 17, ahead
            ' of the mail fields.
            bCSVAttachment = rs0.GetValue(1)
            Dim xlsPgm As String = rs0.GetValue(2)
            rptTitle = rs0.GetValue(3)
            m = rs0.GetValue(4)
            tID = rs0.GetValue(5)
            xlPath = rs0.GetValue(6)
            FN = rs0.GetValue(7)
            rptLog = rs0.GetValue(8)
            pathB = rs0.GetValue(9)
            xIn = rs0.GetValue(10)
            ReportClose = rs0.GetValue(11)
            YesNo0 = rs0.GetValue(12)
            YesNo1 = rs0.GetValue(13)
            YesNo2 = rs0.GetValue(14)
            YesNo3 = rs0.GetValue(15)
            constr = rs0.GetValue(17)
            xPages = rs0.GetValue(18)

            SW = rs0.GetValue(19)
            AG = rs0.GetValue(20)
            TR = rs0.GetValue(21)
            CT = rs0.GetValue(22)
            PR = rs0.GetValue(23)
            SC = rs0.GetValue(24)
            CY = rs0.GetValue(25)
            SD = rs0.GetValue(26)
            DD = rs0.GetValue(27)
            ' Unlike the other layouts, "{crlf}" is not expanded to a line break here.
            colTotals = rs0.GetValue(28)
            attachName = rs0.GetValue(29)
            subj = rs0.GetValue(30)
            ExportType = CInt(Val(rs0.GetValue(32)))
            CSVbfw = rs0.GetValue(33)
            DateFormat = rs0.GetValue(35)
            ProcessIndicator = rs0.GetValue(36)

            Dim xResult As New Xitem
            xResult = GenXLRpt.GenerateXLData(bCSVAttachment, xlsPgm, rptTitle, m, tID, xlPath, FN, rptLog, pathB, xIn, ReportClose, YesNo0, YesNo1, YesNo2, YesNo3, scz, constr, xPages)

            xRslt = xResult.xResult
            ' An error or empty result from the Excel generator is returned at once, and no email
            ' is sent.
            If Mid(xRslt, 1, 1) = "!" Or xRslt = "" Then Return xRslt
            Using pdfStream As New MemoryStream
                ' tID 1 saves the workbook as PDF and tID 2 as XLSX. Any other value leaves
                ' SQLStreamBytes as Nothing, so the list passed to emailReportBytes is empty.
                If tID = 1 Then
                    xResult.xEF.Save(pdfStream, SaveOptions.PdfDefault)
                    SQLStreamBytes = pdfStream.ToArray()
                ElseIf tID = 2 Then
                    xResult.xEF.Save(pdfStream, SaveOptions.XlsxDefault)
                    SQLStreamBytes = pdfStream.ToArray()
                End If
            End Using
        ElseIf rptOut = "msgonly" Then
            ' No attachment is generated for msgonly; its fields start at index 2 and the
            ' attachment name is forced blank.
            SW = rs0.GetValue(2)
            AG = rs0.GetValue(3)
            TR = rs0.GetValue(4)
            CT = rs0.GetValue(5)
            PR = rs0.GetValue(6)
            SC = rs0.GetValue(7)
            CY = rs0.GetValue(8)
            SD = rs0.GetValue(9)
            DD = rs0.GetValue(10)
            colTotals = rs0.GetValue(11).Replace("{crlf}", vbCrLf)
            attachName = ""
            subj = rs0.GetValue(13)
            ExportType = CInt(Val(rs0.GetValue(15)))
            CSVbfw = rs0.GetValue(16)
            DateFormat = rs0.GetValue(18)
            ProcessIndicator = rs0.GetValue(19)
        Else
            Return "!No Function detected"
        End If

        ' The generators report failure as UTF-8 text beginning with "!" in place of file bytes.
        ' That text is returned instead of being mailed.
        If Not IsNothing(SQLStreamBytes) Then
            xRslt = System.Text.Encoding.UTF8.GetString(SQLStreamBytes)
            If Mid(xRslt, 1, 1) = "!" Then
                Return xRslt
            End If
        End If

        ' This covers the single-result layouts; when nothing was generated, the list stays empty.
        If byteArrayList.Count = 0 Then
            If Not IsNothing(SQLStreamBytes) Then byteArrayList.Add(SQLStreamBytes)
        End If

        If bfw = True Then addToLogFile("Send Email - Stream ready for sending")

        ' tID is passed as text. The same fields feed emailReportBytes whichever layout filled
        ' them, and fields a layout did not set keep their empty defaults.
        xRslt = emailReportBytes(byteArrayList, SW, AG, TR, CT, PR, SC, CY,
                                      SD, DD, colTotals, attachName, subj, CStr(tID), ExportType, CSVbfw, ProcessIndicator, False, DateFormat, constr)

        If bfw = True Then addToLogFile("Send Email - " & xRslt)

        Return xRslt
    End Function

End Class
