' Turns one encoded query-string value into a rendered report, either in the page's ReportViewer1
' or streamed back as a PDF or Excel file. Page_Load decides when to run, and PrepareReport
' decodes the value through GenRpt.alphaX and splits it on "~". A five-field value goes through
' TransactionalDoc to GenerateTransaction; every other value goes to GenerateReport. Both render
' paths fetch a DataSet from GenRpt, load an .rdl file from the Reports folder and edit its XML
' before rendering. The shared field rqs keeps the raw query value so that error output can echo
' it. Option Compare Text makes "=" and InStr comparisons on strings case-insensitive throughout.
Option Compare Text
Imports Microsoft.Reporting.WebForms
Imports System.Xml
Imports GemBox.Spreadsheet
Partial Public Class PeachReportServer
    Inherits System.Web.UI.Page
    Dim dsEmail As New DataSet
    ''' <summary>
    ''' Holds the raw, still-encoded query value. PrepareReport and TransactionalDoc set it, and the
    ''' error handlers write it back to the client.
    ''' </summary>
    Dim rqs As String = ""
    Dim isTest As Boolean = False
    ''' <summary>
    ''' One GenerateReport instance serves every path in the page, both for decoding the query
    ''' (alphaX) and for building the report DataSets.
    ''' </summary>
    Dim GenRpt As New GenerateReport
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim engineOnly As Integer = 0
        If Request.QueryString.Count > 0 Then
            ' Request.QueryString(0) is the first value whatever its key is. The decoded text must
            ' have at least four "~"-separated fields, with an integer in the fourth, because this
            ' call sits outside any Try.
            Dim queryFromAlpha() As String = GenRpt.alphaX(Request.QueryString(0)).Split("~")
            ' Field 3 is the same field that PrepareReport reads as rptFormat. For example,
            ' decoded "rpt~x~db~1~..." gives engineOnly = 1, which is a PDF request.
            engineOnly = CInt(queryFromAlpha.GetValue(3))

        End If

        ' With format 0 (the on-page viewer) or no query string, the report is built only on the
        ' first request, so viewer postbacks such as paging do not rebuild it.
        If engineOnly = 0 Then
            If Not IsPostBack Then
                PrepareReport()
            End If
        End If

        ' With a non-zero format, the report is built only on postback.
        If engineOnly > 0 Then
            If IsPostBack Then
                PrepareReport()
            End If
        End If
    End Sub
    Public Sub WriteLogFile(ByVal str As String)
        Try
            ' FileMode.Create truncates the file, so each call leaves the log holding only the
            ' latest line. Any IO failure is swallowed by the empty Catch.
            Dim fs As New System.IO.FileStream(AppDomain.CurrentDomain.BaseDirectory & "webLog.txt", IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
            Dim sw As System.IO.StreamWriter
            sw = New System.IO.StreamWriter(fs)
            sw.WriteLine(str)
            sw.Close()
            fs.Close()
        Catch ex As Exception

        End Try
    End Sub
    Public Sub testRoutine()
        Dim rptName As String = ""

        Dim DBLocation As String = ""
        Dim WhereSQL As String = ""
        Dim grp1 As String = ""
        Dim grp2 As String = ""
        Dim summ1 As Boolean = False
        Dim summ2 As Boolean = False
        Dim otherExtras As String = ""

        Dim CustSupp As String = ""

        Dim subject As String = ""
        Dim body1 As String = ""
        Dim body2 As String = ""
        Dim filename As String = ""

        Dim web As String = ""
        Dim rptFormat As Boolean = True
        rqs = "8265827184721684707896897471847102108284817087698616738482698170713109192409119669286267678280858996868487719696967267788571967267788571969696858234827167697485817286896784711669817916678796826734827167697485817286896784711669817916678796747178788119936984787295798573027875807102209369847872957875807102219650848170876986025071847281847967806971"

        ' Uses the same field layout as PrepareReport, with the report name in field 0, the extras
        ' in 1 and so on. It also takes CustSupp from field 9.
        Dim qStrBreak() As String = GenRpt.alphaX(rqs).Split("~")
        rptName = qStrBreak.GetValue(0)
        otherExtras = qStrBreak.GetValue(1)
        ' The extras travel with "`" standing for "<" and "^" standing for "&". For example,
        ' "a`b^c" becomes "a<b&c".
        otherExtras = otherExtras.Replace("`", "<").Replace("^", "&")
        DBLocation = qStrBreak.GetValue(2)
        rptFormat = qStrBreak.GetValue(3)
        grp1 = qStrBreak.GetValue(4)
        grp2 = qStrBreak.GetValue(5)
        summ1 = qStrBreak.GetValue(6)
        summ2 = qStrBreak.GetValue(7)
        WhereSQL = qStrBreak.GetValue(8)
        CustSupp = qStrBreak.GetValue(9)
        ' When there are 11 or more fields, fields 10 to 13 are read, so the decoded value then
        ' needs at least 14 fields. Both branches end in the same GenerateReport call.
        If qStrBreak.Count() < 11 Then
            GenerateReport(rptName, otherExtras, DBLocation, CInt(rptFormat), grp1, grp2, summ1, summ2, WhereSQL, CustSupp)
        Else
            subject = qStrBreak.GetValue(10)
            body1 = qStrBreak.GetValue(11)
            body2 = qStrBreak.GetValue(12)
            ' The body text carries line breaks as the "{crlf}" token.
            body2 = body2.Replace("{crlf}", Microsoft.VisualBasic.vbCrLf)
            filename = qStrBreak.GetValue(13)
            filename = filename & ".pdf"
            GenerateReport(rptName, otherExtras, DBLocation, CInt(rptFormat), grp1, grp2, summ1, summ2, WhereSQL, CustSupp)
        End If
    End Sub
    ''' <summary>
    ''' Decodes the query value and sends it to the right renderer. Any exception raised here or in
    ''' the callees it reaches is swallowed by the empty Catch. GenerateReport and
    ''' GenerateTransaction catch their own errors and write them to the response.
    ''' </summary>
    Public Sub PrepareReport()
        Dim rptName As String
        Dim otherExtras As String
        Dim openApp As Boolean
        Dim CustSupp As String
        Dim rw As DataRow
        Dim graphSQL As String
        Try
            rptName = ""
            otherExtras = ""
            graphSQL = ""
            Dim rptFormat As Integer = 0
            Dim DBLocation As String = ""
            Dim WhereSQL As String = ""
            Dim Msg As String = ""
            Dim grp1 As String = ""
            Dim grp2 As String = ""
            Dim summ1 As Boolean = False
            Dim summ2 As Boolean = False
            Dim rptExtraOptions As String = ""
            Dim wizardSQL As String = ""
            If Request.QueryString.Count > 0 Then
                rqs = Request.QueryString(0)
                Dim qStrBreak() As String = GenRpt.alphaX(Request.QueryString(0)).Split("~")
                rptName = qStrBreak.GetValue(0)
                ' A decoded value with exactly five fields takes the transaction-document layout.
                ' TransactionalDoc re-reads and re-decodes the query string itself.
                If qStrBreak.Count() = 5 Then 'POS receipt
                    TransactionalDoc()
                    Exit Sub
                End If
                otherExtras = qStrBreak.GetValue(1)
                otherExtras = otherExtras.Replace("`", "<").Replace("^", "&")
                DBLocation = qStrBreak.GetValue(2)
                ' Strings are converted implicitly here. rptFormat needs an integer string, and
                ' fields 6 and 7 need strings that convert to Boolean, such as "True" or "False".
                ' Otherwise the conversion throws into the Catch.
                rptFormat = qStrBreak.GetValue(3)
                grp1 = qStrBreak.GetValue(4)
                grp2 = qStrBreak.GetValue(5)
                summ1 = qStrBreak.GetValue(6)
                summ2 = qStrBreak.GetValue(7)
                WhereSQL = qStrBreak.GetValue(8)
                CustSupp = ""
                ' Both branches make the same call. By position, otherExtras arrives as
                ' GenerateReport's WhereSQL, field 8 arrives as rptExtraOptions, and CustSupp
                ' (always empty here) arrives as wizardSQL.
                If qStrBreak.Count() < 11 Then
                    GenerateReport(rptName, otherExtras, DBLocation, CInt(rptFormat), grp1, grp2, summ1, summ2, WhereSQL, CustSupp)
                    Exit Sub
                Else
                    GenerateReport(rptName, otherExtras, DBLocation, CInt(rptFormat), grp1, grp2, summ1, summ2, WhereSQL, CustSupp)
                End If
            Else
                ' With no query string, the fixed PBSDefault report is shown in the viewer (format
                ' 0) with no filters.
                rptName = "PBSDefault"
                otherExtras = ""
                otherExtras = ""
                DBLocation = "C:\Pbsvb"
                rptFormat = 0
                grp1 = ""
                grp2 = ""
                summ1 = False
                summ2 = False
                rptExtraOptions = ""
                wizardSQL = ""
                GenerateReport(rptName, otherExtras, DBLocation, CInt(rptFormat), grp1, grp2, summ1, summ2, rptExtraOptions, wizardSQL)
                Exit Sub
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds a report in four steps: fetch data, load the named RDL, edit it as XML, then render
    ''' according to RptFormat. Format 0 fills ReportViewer1, 1 streams a PDF, 2 streams Excel, and
    ''' any other value renders nothing. Edits are made on the XmlDocument and then serialized, so
    ''' they must all be done before the bytes are taken. Any exception, including a data error
    ''' reported by GenRpt, ends in the HTML error output below.
    ''' </summary>
    Public Sub GenerateReport(ByVal rptFile As String, ByVal WhereSQL As String, ByVal DBLocation As String, ByVal RptFormat As Integer,
                            ByVal grp1 As String, ByVal grp2 As String, ByVal summ1 As Boolean, ByVal summ2 As Boolean,
                            ByVal rptExtraOptions As String, wizardSQL As String)
        Dim Bytes As Byte()
        Dim strOutputFilename As String
        Dim strDeviceInfo As String
        Dim w As New LocalReport
        Dim ds1 As New DataSet
        Dim serverRoot As String
        Dim mimeType As String
        Dim encoding As String
        Dim extension As String
        Dim streams As String()
        Dim warnings As Warning() = Nothing
        Dim aNodeList As XmlNodeList
        Dim renderType As String
        Dim coldefVal As String
        Dim cnt As Integer
        Dim inCol As Integer
        Dim txt As String
        Dim colMap As String
        Dim nList As XmlNodeList
        Dim tablixList As XmlNodeList
        Dim textList As XmlNodeList
        Dim xList As XmlNodeList
        Dim accumColWidth As Integer
        Dim pHeight As XmlNodeList
        Dim sformat As Integer
        Dim cc As String
        Dim dRow As DataRow
        Dim coNm As Integer
        Dim crNm As String
        Dim cConv As String
        Dim tch As String
        Dim ColN As Integer
        Dim ColD As Integer
        Dim CNs As String
        Dim cd As String
        Dim cDef() As String
        Dim cName As String
        Dim conv As Integer
        Dim fileIn As String
        Dim I As Integer
        Dim J As Integer
        Dim K As Integer
        Dim sMemStream As IO.MemoryStream
        Dim picList As Boolean
        Dim picPath As String
        Try
            warnings = Nothing
            streams = Nothing
            mimeType = Nothing
            encoding = Nothing
            extension = Nothing
            strDeviceInfo = Nothing
            Bytes = Nothing
            strOutputFilename = Nothing
            serverRoot = AppDomain.CurrentDomain.BaseDirectory

            ' GenRpt marks a failure by giving the DataSet a name that starts with "!". That name
            ' is rethrown as the message shown to the client.
            ds1 = GenRpt.GenerateReportData(False, rptFile, WhereSQL, DBLocation, RptFormat, grp1, grp2, summ1, summ2, rptExtraOptions, wizardSQL)
            If Mid(ds1.DataSetName, 1, 1) = "!" Then
                Throw New ArgumentException(ds1.DataSetName)
            End If
            Dim xmlDoc As New XmlDocument
            ' The file name may arrive with or without the ".rdl" extension. LCase plus Option
            ' Compare Text makes the check case-insensitive.
            If InStr(LCase(rptFile), ".rdl") > 0 Then
                xmlDoc.Load(serverRoot & "Reports\" & rptFile)
            Else
                xmlDoc.Load(serverRoot & "Reports\" & rptFile & ".rdl")
            End If
            Dim tablixHead As XmlNodeList
            ' In RDL, a TablixColumn's first child is its Width, so ChildNodes(0).ChildNodes(0)
            ' below is the width text, such as "2.5cm". Item(n) is the n-th column in document
            ' order.
            tablixHead = xmlDoc.GetElementsByTagName("TablixColumn")
            Dim tHead As XmlNodeList
            tHead = xmlDoc.GetElementsByTagName("Textbox Name")
            Dim tbx As XmlNodeList
            tbx = xmlDoc.GetElementsByTagName("TablixCell")
            Dim ta As XmlNodeList
            ta = xmlDoc.GetElementsByTagName("TextAlign")
            Dim tRow As XmlNodeList
            tRow = xmlDoc.GetElementsByTagName("TablixRow")
            Dim intHght As XmlNodeList
            intHght = xmlDoc.GetElementsByTagName("InteractiveHeight")
            Dim cNodes As XmlNodeList
            cNodes = xmlDoc.GetElementsByTagName("CellContents")
            Dim colwidth As String = 0
            accumColWidth = 0
            ' The wizardds table describes a user-built report. Columns named exp1, exp2 and so on
            ' hold the values, and row 0's headN field holds each column's heading. The loop stops
            ' at the first column whose name breaks the exp sequence.
            If ds1.Tables.Contains("wizardds") Then
                For coNm = 0 To 30
                    If ds1.Tables("wizardds").Columns(coNm).ColumnName = "exp" & (coNm + 1) Then

                        If Not Trim(CStr(ds1.Tables("wizardds").Rows(0)("head" & (coNm + 1)) & "")) = "" Then
                            cc = LCase(Trim(CStr(ds1.Tables("wizardds").Rows(0)("head" & (coNm + 1)) & "")))
                            ' Column width is chosen from the heading. Headings containing ".name"
                            ' or ".desc" get 5cm; ".part", ".custcode" and ".suppcode" get 3cm;
                            ' anything else gets 2cm. For example, "Product.Descr" contains
                            ' ".desc" and gets 5cm. InStr returns a position, and "Or" on those
                            ' integers is non-zero when either one matches.
                            If InStr(cc, ".name") Or InStr(cc, ".desc") Then
                                colwidth = "5cm"
                            Else
                                If InStr(cc, ".part") Or InStr(cc, ".custcode") Or InStr(cc, ".suppcode") Then
                                    colwidth = "3cm"
                                Else
                                    colwidth = "2cm"
                                End If
                            End If
                            ' Val reads the leading number, so "5cm" adds 5.
                            accumColWidth = accumColWidth + Val(colwidth)
                            tablixHead.Item(coNm).ChildNodes(0).ChildNodes(0).Value = colwidth
                            dRow = ds1.Tables("wizardds").Rows(0)
                            ' cc is already lower-cased, so these exact matches are renamed to
                            ' fuller headings. Only the heading text in the data row changes; the
                            ' XML is not touched.
                            If cc = "product.descr" Then
                                dRow("head" & (coNm + 1)) = "Product.Description"
                            End If
                            If cc = "stktrans.desc" Then
                                dRow("head" & (coNm + 1)) = "Stktrans.Description"
                            End If
                            ' String.Replace is case-sensitive despite Option Compare Text, so
                            ' only lowercase tokens are recased. For example, "stock.valmtd"
                            ' becomes "stock.ValMtd".
                            dRow("head" & (coNm + 1)) = dRow("head" & (coNm + 1)).replace("valmtd", "ValMtd")
                            dRow("head" & (coNm + 1)) = dRow("head" & (coNm + 1)).replace("valytd", "ValYtd")
                            dRow("head" & (coNm + 1)) = dRow("head" & (coNm + 1)).replace("qtymtd", "QtyMtd")
                            dRow("head" & (coNm + 1)) = dRow("head" & (coNm + 1)).replace("qtyytd", "QtyYtd")
                            dRow("head" & (coNm + 1)) = dRow("head" & (coNm + 1)).replace("qtyly", "QtyLY")
                            dRow("head" & (coNm + 1)) = dRow("head" & (coNm + 1)).replace("vally", "ValLY")
                            dRow("head" & (coNm + 1)) = dRow("head" & (coNm + 1)).replace("stkqty", "StkQty")
                            dRow("head" & (coNm + 1)) = dRow("head" & (coNm + 1)).replace("stkval", "StkVal")
                            dRow("head" & (coNm + 1)) = dRow("head" & (coNm + 1)).replace("lvlqty", "LvlQty")
                            dRow("head" & (coNm + 1)) = dRow("head" & (coNm + 1)).replace("lvlval", "LvlVal")
                        End If
                    Else
                        Exit For
                    End If
                Next
                ' serverRoot is reused to hold the whole report XML as text. The width edits above
                ' are already in it, because OuterXml is read after them.
                serverRoot = xmlDoc.OuterXml
                For coNm = 0 To 30
                    If ds1.Tables("wizardds").Columns(coNm).ColumnName = "exp" & (coNm + 1) Then
                        If Not Trim(CStr(ds1.Tables("wizardds").Rows(0)("head" & (coNm + 1)) & "")) = "" Then
                            cc = LCase(Trim(CStr(ds1.Tables("wizardds").Rows(0)("head" & (coNm + 1)) & "")))
                            ' "&" binds looser than "+", so "exp" & coNm + 1 gives "exp3" when
                            ' coNm is 2.
                            If (ds1.Tables("wizardds").Columns("exp" & coNm + 1).DataType.Name = "Double") Or (ds1.Tables("wizardds").Columns("exp" & coNm + 1).DataType.Name = "Single") Then
                                ' A column keeps its "=Sum(Fields!expN.Value)" total only if it is
                                ' Double or Single and its heading mentions none of cost, price or
                                ' promo. Removing the expression text blanks the total cell. For
                                ' example, a Double exp3 headed "product.costprice" loses its sum.
                                If InStr(cc, "cost") > 0 Or InStr(cc, "price") > 0 Or InStr(cc, "promo") > 0 Then
                                    ' Str puts a leading space before positive numbers, which is
                                    ' why Trim is needed to match "exp3" rather than "exp 3".
                                    serverRoot = serverRoot.Replace("=Sum(Fields!exp" & Trim(Str(coNm + 1)) & ".Value)", "")
                                End If
                            Else
                                serverRoot = serverRoot.Replace("=Sum(Fields!exp" & Trim(Str(coNm + 1)) & ".Value)", "")
                            End If
                        Else
                            ' A column with a blank heading always loses its total.
                            serverRoot = serverRoot.Replace("=Sum(Fields!exp" & Trim(Str(coNm + 1)) & ".Value)", "")
                        End If
                    Else
                        Exit For
                    End If
                Next
                ' The edited text is parsed back into xmlDoc so that all later steps work on the
                ' trimmed version.
                xmlDoc.LoadXml(serverRoot)
            End If
            ' Only the first InteractiveHeight element is set.
            If intHght.Count > 0 Then
                intHght.Item(0).ChildNodes(0).Value = "16.5cm"
            End If
            Dim isArea As Boolean = False
            ' Spaces are removed before matching, so "prodcsgn.area > '.'" also counts as an area
            ' filter. The test runs on the WhereSQL parameter, which PrepareReport fills from the
            ' decoded extras field.
            If InStr(WhereSQL.Replace(" ", ""), "prodcsgn.area>'.'") > 0 Then
                isArea = True
            Else
                isArea = False
            End If

            ' For "p_" reports that have a txtArea field but no area filter, the third column's
            ' width is added to the second column, and the third column collapses to zero. For
            ' example, widths 4cm and 2cm become 6cm and 0cm.
            If isArea = False And LCase(Mid(rptFile, 1, 2)) = "p_" Then
                If InStr(xmlDoc.InnerXml, "txtArea") > 0 Then
                    tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value = Val(tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value) + Val(tablixHead.Item(2).ChildNodes(0).ChildNodes(0).Value) & "cm"
                    tablixHead.Item(2).ChildNodes(0).ChildNodes(0).Value = "0cm"
                End If
            End If
            ' InStr matches case-insensitively here, but String.Replace matches only the exact
            ' casing. Assigning InnerXml re-parses the whole document.
            If InStr(xmlDoc.InnerXml, "Report by Peach Software") > 0 Then
                Dim mName As String = ""

                xmlDoc.InnerXml = xmlDoc.InnerXml.Replace("Report by Peach Software", "**BETA " & mName & " - Peach Business Software")
            End If
            Dim picColumns As Boolean = False
            ' For reports with pictures, rptExtraOptions carries the host name used in the picture
            ' URLs.
            Dim txtParams As String = Trim(rptExtraOptions & "")
            Dim picFile As String = ""
            If ds1.Tables.Contains("product") Then
                If ds1.Tables("product").Columns.Contains("picfilename") Then
                    picColumns = True
                    For nx = 0 To ds1.Tables("product").Rows.Count - 1
                        ' Each product row's picfilename is set to an absolute URL under that
                        ' host. It points to the part's .jpg when that file exists in the pics
                        ' folder, and to nopic.jpg otherwise. picColumns later turns on external
                        ' images, which LocalReport refuses by default.
                        picFile = AppDomain.CurrentDomain.BaseDirectory & "pics\" & ds1.Tables("product").Rows(nx)("part") & ".jpg"
                        If IO.File.Exists(picFile) Then
                            ds1.Tables("product").Rows(nx)("picfilename") = "http://" & txtParams & "/peachonline/pics/" & ds1.Tables("product").Rows(nx)("part") & ".jpg"
                        Else
                            ds1.Tables("product").Rows(nx)("picfilename") = "http://" & txtParams & "/peachonline/pics/nopic.jpg"
                        End If
                    Next
                End If
            End If
            ' Appending ".rdl" first makes the test match whether or not rptFile already carries
            ' the extension.
            If InStr(rptFile & ".rdl", "p_splist.rdl") > 0 Then
                ' rptExtraOptions here is "@"-separated. Field 1 is a track flag and field 2 a
                ' Boolean text. With fewer than three fields the indexing throws, and a
                ' non-Boolean field 2 makes CBool throw; both reach the error output.
                Dim trackLabel As String = rptExtraOptions.Split("@")(1)
                Dim labelName As String = rptExtraOptions.Split("@")(2)
                ' Either flag hides a column by adding its width to the second column and setting
                ' its own width to "0cm". For example, "x@n@False" hides both the third and the
                ' fourth columns.
                If Not CBool(labelName) Then
                    tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value = Val(tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value) + Val(tablixHead.Item(2).ChildNodes(0).ChildNodes(0).Value) & "cm"
                    tablixHead.Item(2).ChildNodes(0).ChildNodes(0).Value = "0cm"
                End If
                If LCase(trackLabel) = "n" Then
                    tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value = Val(tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value) + Val(tablixHead.Item(3).ChildNodes(0).ChildNodes(0).Value) & "cm"
                    tablixHead.Item(3).ChildNodes(0).ChildNodes(0).Value = "0cm"
                End If
            End If
            ' This test is not given ".rdl", so it matches only when rptFile is passed with the
            ' extension.
            If InStr(rptFile, "p_pricep.rdl") > 0 Then
                Dim pplist() As String = rptExtraOptions.Split("@")
                ' Six "@"-separated Boolean flags control the columns from the fourth to the ninth
                ' in order. Each False flag folds that column's width into the second column. Any
                ' other flag count leaves the layout unchanged.
                If pplist.Length = 6 Then
                    If Not CBool(pplist(0)) Then
                        tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value = Val(tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value) + Val(tablixHead.Item(3).ChildNodes(0).ChildNodes(0).Value) & "cm"
                        tablixHead.Item(3).ChildNodes(0).ChildNodes(0).Value = "0cm"
                    End If
                    If Not CBool(pplist(1)) Then
                        tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value = Val(tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value) + Val(tablixHead.Item(4).ChildNodes(0).ChildNodes(0).Value) & "cm"
                        tablixHead.Item(4).ChildNodes(0).ChildNodes(0).Value = "0cm"
                    End If
                    If Not CBool(pplist(2)) Then
                        tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value = Val(tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value) + Val(tablixHead.Item(5).ChildNodes(0).ChildNodes(0).Value) & "cm"
                        tablixHead.Item(5).ChildNodes(0).ChildNodes(0).Value = "0cm"
                    End If
                    If Not CBool(pplist(3)) Then
                        tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value = Val(tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value) + Val(tablixHead.Item(6).ChildNodes(0).ChildNodes(0).Value) & "cm"
                        tablixHead.Item(6).ChildNodes(0).ChildNodes(0).Value = "0cm"
                    End If
                    If Not CBool(pplist(4)) Then
                        tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value = Val(tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value) + Val(tablixHead.Item(7).ChildNodes(0).ChildNodes(0).Value) & "cm"
                        tablixHead.Item(7).ChildNodes(0).ChildNodes(0).Value = "0cm"
                    End If
                    If Not CBool(pplist(5)) Then
                        tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value = Val(tablixHead.Item(1).ChildNodes(0).ChildNodes(0).Value) + Val(tablixHead.Item(8).ChildNodes(0).ChildNodes(0).Value) & "cm"
                        tablixHead.Item(8).ChildNodes(0).ChildNodes(0).Value = "0cm"
                    End If
                End If

            End If
            w.ReportPath = String.Empty
            w.DisplayName = "Peach Report"

            ' The edited RDL is handed to the report engine as a UTF-8 stream instead of through
            ' ReportPath.
            Bytes = Text.Encoding.UTF8.GetBytes(xmlDoc.OuterXml)

            sMemStream = New IO.MemoryStream(Bytes)
            If RptFormat = 0 Then
                ReportViewer1.Visible = True
                Dim tableN As String = ""
                ' Each DataTable is registered under its TableName, so the names of the RDL's
                ' datasets must match the table names in ds1.
                ReportViewer1.LocalReport.DataSources.Clear()
                ReportViewer1.LocalReport.LoadReportDefinition(sMemStream)
                ReportViewer1.ProcessingMode = ProcessingMode.Local
                ReportViewer1.LocalReport.EnableHyperlinks = True
                If picColumns Then ReportViewer1.LocalReport.EnableExternalImages = True
                For cnt = 0 To ds1.Tables.Count - 1
                    tableN = ds1.Tables(cnt).TableName
                    ReportViewer1.LocalReport.DataSources.Add(New ReportDataSource(tableN, ds1.Tables(cnt)))
                Next
                ReportViewer1.LocalReport.Refresh()
            ElseIf RptFormat = 1 Then

                ' A separate LocalReport is used for file output. EnableExternalImages must be set
                ' before the definition is loaded for the picture URLs to display.
                w.ReportPath = String.Empty
                w.DisplayName = "Peach Report"
                If picColumns Then w.EnableExternalImages = True

                w.LoadReportDefinition(sMemStream)
                w.Refresh()

                For cnt = 0 To ds1.Tables.Count - 1
                    w.DataSources.Add(New ReportDataSource(ds1.Tables(cnt).TableName, ds1.Tables(cnt)))
                Next
                strOutputFilename = Nothing
                ' Renders to PDF bytes. The ByRef arguments receive the MIME type, encoding,
                ' extension, stream ids and warnings.
                Bytes = w.Render("PDF",
          strOutputFilename,
          mimeType,
          encoding,
          extension,
          streams,
          warnings)
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/pdf"
                ' "inline" asks the browser to show the PDF rather than save it. The file name is
                ' fixed.
                Response.AddHeader("Content-Disposition", "inline; filename=test.pdf")
                Response.AddHeader("Content-Length", Bytes.Length.ToString)
                Response.BinaryWrite(Bytes)

                Response.Flush()
                ' The response is closed right after the bytes are written, so no page markup
                ' follows the file.
                Response.Close()

            ElseIf RptFormat = 2 Then

                w.ReportPath = String.Empty
                w.DisplayName = "Peach Report"
                If picColumns Then w.EnableExternalImages = True

                w.LoadReportDefinition(sMemStream)
                w.Refresh()

                For cnt = 0 To ds1.Tables.Count - 1
                    w.DataSources.Add(New ReportDataSource(ds1.Tables(cnt).TableName, ds1.Tables(cnt)))
                Next
                ' Renders to Excel with no device info and no Content-Disposition header.
                renderType = "EXCEL"
                extension = ".xls"
                Bytes = w.Render(renderType, Nothing, mimeType, encoding, extension, streams, warnings)

                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/vnd.ms-excel"
                Response.BinaryWrite(Bytes)
                Response.Flush()
                Response.Close()

            End If
        Catch strError As Exception
            ''  Report Error , show error Details
            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "text/HTML"
            ' The message and the raw query are HTML-encoded before they are written.
            Response.Write(HttpUtility.HtmlEncode("!Error in Report: " & strError.Message & vbNewLine & "Params: " & vbNewLine))
            Response.Write(HttpUtility.HtmlEncode(rqs))
            Response.Flush()
            Response.Close()
            ' Loads the fixed PBSError.rdl definition into the viewer after the response has been
            ' closed.
            Dim d1 As New XmlDocument
            d1.Load(AppDomain.CurrentDomain.BaseDirectory & "Reports\PBSError.rdl")
            ReportViewer1.Visible = True
            ReportViewer1.LocalReport.DataSources.Clear()
            Dim dsnAsBytes As Byte() = Text.Encoding.UTF8.GetBytes(d1.OuterXml)
            sMemStream = New IO.MemoryStream(dsnAsBytes)
            ReportViewer1.LocalReport.LoadReportDefinition(sMemStream)
            ReportViewer1.ProcessingMode = ProcessingMode.Local
            ReportViewer1.LocalReport.Refresh()

        End Try
    End Sub
    ''' <summary>
    ''' Handles the five-field layout. Field 0 is the report file with "$" removed, then transaction
    ''' id, customer/supplier, format and data location. Exceptions are swallowed, while errors
    ''' raised inside GenerateTransaction are written out by its own handler.
    ''' </summary>
    Public Sub TransactionalDoc()
        Dim reportFileName As String = ""
        Dim TransID As String = ""
        Dim CustSupp As String = ""
        Dim queryFromAlpha() As String
        Dim RptFormat As Integer = 1
        Dim DBLocation As String = ""
        Try
            If Request.QueryString.Count > 0 Then
                rqs = Request.QueryString(0)
                queryFromAlpha = GenRpt.alphaX(Request.QueryString(0)).Split("~")
                reportFileName = queryFromAlpha.GetValue(0).replace("$", "")
                TransID = queryFromAlpha.GetValue(1)
                CustSupp = queryFromAlpha.GetValue(2)
                ' The preset RptFormat of 1 is always overwritten by field 3.
                RptFormat = CInt(queryFromAlpha.GetValue(3))
                DBLocation = queryFromAlpha.GetValue(4)
                GenerateTransaction(reportFileName, TransID, CustSupp, RptFormat, DBLocation, "")
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Renders one transaction document from its RDL with no layout edits other than the
    ''' interactive height. Only formats 1 (PDF) and 2 (Excel) produce output; other values write
    ''' nothing.
    ''' </summary>
    Public Sub GenerateTransaction(ByVal rptFile As String, ByVal TransID As String, ByVal CustSupp As String, ByVal RptFormat As Integer, ByVal DBLocation As String, Optional ByVal serverIP As String = "")
        ''  Just a straight report with no group totals etc....
        Dim Bytes As Byte()
        Dim strOutputFilename As String
        Dim strDeviceInfo As String
        Dim w As New LocalReport
        Dim ds1 As New DataSet
        Dim serverRoot As String
        Dim mimeType As String
        Dim encoding As String
        Dim extension As String
        Dim streams As String()
        Dim warnings As Warning() = Nothing
        Dim aNodeList As XmlNodeList
        Dim cnt As Integer
        Dim fileIn As String
        Dim I As Integer
        Dim J As Integer
        Dim K As Integer
        Dim picPath As String
        Dim renderType As String
        Try
            warnings = Nothing
            streams = Nothing
            mimeType = Nothing
            encoding = Nothing
            extension = Nothing
            strDeviceInfo = Nothing
            Bytes = Nothing
            strOutputFilename = Nothing
            serverRoot = AppDomain.CurrentDomain.BaseDirectory
            ' Rejects any file name that resolves outside the Reports folder, checked before any
            ' data is fetched. For example, "..\web.config" resolves to the site root and throws.
            ' The comparison ignores case.
            If Not IO.Path.GetFullPath(serverRoot & "Reports\" & rptFile).StartsWith(IO.Path.GetFullPath(serverRoot & "Reports\"), StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Invalid report file name.")

            ' As in GenerateReport, a DataSet name starting with "!" carries a data-layer error
            ' that is rethrown to the HTML error output.
            ds1 = GenRpt.GenerateTransaction(rptFile, TransID, CustSupp, DBLocation, serverIP)
            If Mid(ds1.DataSetName, 1, 1) = "!" Then
                Throw New ArgumentException(ds1.DataSetName)
            End If
            Dim xmlDoc As New XmlDocument
            If InStr(LCase(rptFile), ".rdl") > 0 Then
                xmlDoc.Load(serverRoot & "Reports\" & rptFile)
            Else
                xmlDoc.Load(serverRoot & "Reports\" & rptFile & ".rdl")
            End If

            aNodeList = xmlDoc.GetElementsByTagName("InteractiveHeight")
            If aNodeList.Count > 0 Then
                aNodeList.Item(0).ChildNodes(0).Value = "16.5cm"
            End If
            w.ReportPath = String.Empty
            w.DisplayName = "View Transaction"
            ' new xmldocument with amended layout
            Bytes = Text.Encoding.UTF8.GetBytes(xmlDoc.OuterXml)
            Dim sMemStream As New IO.MemoryStream(Bytes)
            Dim renderdl As String = ""
            ' Starts with external images off. The loop turns them on only when a picture column
            ' is present.
            w.EnableExternalImages = False
            w.ReportPath = String.Empty
            w.DisplayName = "Peach Report"
            w.LoadReportDefinition(sMemStream)
            w.Refresh()
            Dim picFile As String = ""
            ' Picture URLs use this server's machine name as the host. In GenerateReport the host
            ' comes from rptExtraOptions instead.
            Dim comLoc As String = Page.Server.MachineName
            For cnt = 0 To ds1.Tables.Count - 1
                ' The DataTable object itself is registered, so the picfilename edits made just
                ' after Add are still seen when Render runs.
                w.DataSources.Add(New ReportDataSource(ds1.Tables(cnt).TableName, ds1.Tables(cnt)))
                ' Only the stktrans and product tables are checked, and each needs a part column
                ' when picfilename is present.
                If LCase(ds1.Tables(cnt).TableName) = "stktrans" Or LCase(ds1.Tables(cnt).TableName) = "product" Then
                    If ds1.Tables(cnt).Columns.Contains("picfilename") Then
                        w.EnableExternalImages = True
                        For nx = 0 To ds1.Tables(cnt).Rows.Count - 1
                            picFile = AppDomain.CurrentDomain.BaseDirectory & "pics\" & ds1.Tables(cnt).Rows(nx)("part") & ".jpg"
                            If IO.File.Exists(picFile) Then
                                ds1.Tables(cnt).Rows(nx)("picfilename") = "http://" & comLoc & "/peachonline/pics/" & ds1.Tables(cnt).Rows(nx)("part") & ".jpg"
                            Else
                                ds1.Tables(cnt).Rows(nx)("picfilename") = "http://" & comLoc & "/peachonline/pics/nopic.jpg"
                            End If
                        Next
                    End If
                End If
            Next
            If RptFormat = 1 Then
                strOutputFilename = Nothing
                Bytes = w.Render("PDF",
          strOutputFilename,
          mimeType,
          encoding,
          extension,
          streams,
          warnings)
                Response.ClearContent()
                Response.ClearHeaders()
                ' The trailing ";" is part of the content type that is sent.
                Response.ContentType = "application/pdf;"
                Response.AddHeader("Content-Disposition", "inline; filename=Document.pdf")
                Response.AddHeader("Content-Length", Bytes.Length.ToString)

                Response.BinaryWrite(Bytes)
                Response.Flush()
                Response.Close()
            ElseIf RptFormat = 2 Then
                renderType = "EXCEL"
                extension = ".xls"
                Bytes = w.Render(renderType, Nothing, mimeType, encoding, extension, streams, warnings)

                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/vnd.ms-excel"
                Response.BinaryWrite(Bytes)
                Response.Flush()
                Response.Close()

            End If

        Catch ex As Exception
            ' HTML output
            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "text/HTML"
            Response.Write(HttpUtility.HtmlEncode("!..Error in Report: " & ex.Message & vbNewLine & "Params: " & vbNewLine))
            Response.Write(HttpUtility.HtmlEncode(rqs))
            Response.Flush()
            Response.Close()

        End Try
    End Sub

    ''' <summary>
    ''' Runs on every viewer refresh. It reads the local report's default page settings and compares
    ''' the paper width with ptwentyeight. The event is never cancelled, so the refresh always goes
    ''' ahead.
    ''' </summary>
    Private Sub ReportViewer1_ReportRefresh(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ReportViewer1.ReportRefresh
        Dim sts As ReportPageSettings
        Const ptwentyeight As Integer = 1200
        sts = ReportViewer1.LocalReport.GetDefaultPageSettings
        If sts.PaperSize.Width > ptwentyeight Then

        End If
    End Sub


End Class
