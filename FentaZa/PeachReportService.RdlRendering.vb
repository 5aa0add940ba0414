Option Compare Text

Imports System.Xml
Imports Microsoft.Reporting.WebForms
Imports System.IO
Imports GemBox


Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set on each GenerateTransaction call: the output of createCSVBytes when incCSVAttachment is
    ''' True, otherwise Nothing.
    ''' </summary>
    Dim CSVAttachmentBytes As Byte()

    ''' <summary>
    ''' RptFormat 1 renders PDF and 2 renders Excel. Any other value still edits the XML but loads
    ''' no definition, so bytes stays Nothing and Nothing is returned.
    ''' </summary>
    Private Function GenerateReport(ByVal rptFile As String, ByVal WhereSQL As String, ByVal DBLocation As String, ByVal RptFormat As Integer, ByVal grp1 As String, ByVal grp2 As String, ByVal summ1 As Boolean, ByVal summ2 As Boolean, ByVal rptExtraOptions As String, ByVal wizardSQL As String) As Byte()
        Try
            Dim warnings As Warning() = Nothing
            Dim streams As String() = Nothing
            Dim mimeType As String = Nothing
            Dim encoding As String = Nothing
            Dim fileName As String = Nothing
            Dim extension As String = Nothing
            Dim bytes As Byte() = Nothing

            Dim DataFolder As String = AppDomain.CurrentDomain.BaseDirectory
            Dim lr As New Microsoft.Reporting.WebForms.LocalReport
            Dim PrintDS As New DataSet

            PrintDS = GenRpt.GenerateReportData(False, rptFile, WhereSQL, DBLocation, RptFormat, grp1, grp2, summ1, summ2, rptExtraOptions, wizardSQL)
            ' Turns the error marker from the data layer into an exception, which the outer Catch
            ' hands back as "!" plus the same text.
            If Mid(PrintDS.DataSetName, 1, 1) = "!" Then Throw New System.Exception(PrintDS.DataSetName)

            Dim doc As New XmlDocument
            ' A name that contains ".rdl" anywhere is used as given. Otherwise the extension is
            ' added, so "sales" loads Reports\sales.rdl under the application base folder.
            If InStr(LCase(rptFile), ".rdl") > 0 Then
                doc.Load(DataFolder & "Reports\" & rptFile)
            Else
                doc.Load(DataFolder & "Reports\" & rptFile & ".rdl")
            End If

            ' GetElementsByTagName returns nodes in document order, so index 0 is the first column
            ' of the first tablix in the file.
            Dim DocNodesWidth As XmlNodeList = doc.GetElementsByTagName("TablixColumn")
            Dim DocNodesHeight As XmlNodeList = doc.GetElementsByTagName("InteractiveHeight")
            Dim DocNodes As XmlNodeList = doc.GetElementsByTagName("CellContents")

            If wizardSQL <> "" Then
                ' Column x of the wizard table is widened when header x is not empty, so head1
                ' sets TablixColumn index 1. Here ChildNodes(0).ChildNodes(0) is the text of the
                ' column's first child. A missing wizardds row, a missing head column, or fewer
                ' than 31 TablixColumn nodes throws, and the error goes to the outer Catch.
                For x As Integer = 1 To 30
                    If PrintDS.Tables("wizardds").Rows(0)("head" & x) <> "" Then
                        DocNodesWidth(x).ChildNodes(0).ChildNodes(0).Value = "3.2cm"
                    End If
                Next
            End If
            If DocNodesHeight.Count > 0 Then DocNodesHeight(0).ChildNodes(0).Value = "16.5cm"


            Dim PODLI As Boolean = False
            If InStr(WhereSQL, "prodcsgn.area", CompareMethod.Text) > 0 Then
                PODLI = True
            Else
                PODLI = False
            End If
            If PODLI = False And LCase(Mid(rptFile, 1, 2)) = "p_" Then
            End If


            ' Adding ".rdl" lets both "splist" and "splist.rdl" match. Under Option Compare Text,
            ' InStr ignores case.
            If InStr(rptFile & ".rdl", "splist.rdl") > 0 Then
                ' rptExtraOptions is split on "@": field 1 is strHSRP and field 2 is strBOrI. With
                ' fewer than three fields this throws.
                Dim strHSRP As String = rptExtraOptions.Split("@")(1)
                Dim strBOrI As String = rptExtraOptions.Split("@")(2)
                If Not CBool(strBOrI) Then
                    ' Column 2's width is moved into column 1 and column 2 is set to 0cm. Val
                    ' reads the leading number and stops at "cm", so "4cm" and "2.5cm" give
                    ' "6.5cm".
                    DocNodesWidth(1).ChildNodes(0).ChildNodes(0).Value = Val(DocNodesWidth(1).ChildNodes(0).ChildNodes(0).Value) + Val(DocNodesWidth(2).ChildNodes(0).ChildNodes(0).Value) & "cm"
                    DocNodesWidth(2).ChildNodes(0).ChildNodes(0).Value = "0cm"
                End If
                ' This works the same way for column 3 and can run after the step above, so column
                ' 1 may take in both widths.
                If LCase(strHSRP) = "n" Then
                    DocNodesWidth(1).ChildNodes(0).ChildNodes(0).Value = Val(DocNodesWidth(1).ChildNodes(0).ChildNodes(0).Value) + Val(DocNodesWidth(3).ChildNodes(0).ChildNodes(0).Value) & "cm"
                    DocNodesWidth(3).ChildNodes(0).ChildNodes(0).Value = "0cm"
                End If

            End If


            lr.ReportPath = String.Empty
            lr.DisplayName = "Peach Report"
            ' The edited XML, not the file on disk, is what reaches the report. The stream is read
            ' once by whichever branch calls LoadReportDefinition.
            Dim docBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(doc.OuterXml)
            Dim stream As New MemoryStream(docBytes)

            If RptFormat = 1 Then
                lr.ReportPath = String.Empty
                lr.DisplayName = "Peach Report"
                lr.LoadReportDefinition(stream)
                lr.Refresh()
                ' Each table is added under its own TableName, which has to match a dataset name
                ' in the definition for the report to find its data.
                For i As Integer = 0 To PrintDS.Tables.Count - 1
                    lr.DataSources.Add(New ReportDataSource(PrintDS.Tables(i).TableName, PrintDS.Tables(i))) ' Add the DataSet tables to the report datasources
                Next
                extension = Nothing

                ' In this call the second argument is the device info (Nothing). Render fills
                ' fileName with the file extension.
                bytes = lr.Render("PDF", extension, mimeType, encoding, fileName, streams, warnings)
                ' Errors while writing to the response are swallowed, so the rendered bytes are
                ' still returned.
                Try
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/pdf"

                    Response.BinaryWrite(bytes)

                Catch ex As Exception
                End Try

            ElseIf RptFormat = 2 Then
                lr.ReportPath = String.Empty
                lr.DisplayName = "Peach Report"
                lr.LoadReportDefinition(stream)
                lr.Refresh()
                For i As Integer = 0 To PrintDS.Tables.Count - 1
                    lr.DataSources.Add(New ReportDataSource(PrintDS.Tables(i).TableName, PrintDS.Tables(i))) ' Add the DataSet tables to the report datasources
                Next
                Dim extension2 As String = ".xls"
                ' Render fills extension2 with its own file extension, replacing ".xls".
                bytes = lr.Render("EXCEL", Nothing, mimeType, encoding, extension2, streams, warnings)

                Try
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/vnd.ms-excel"
                    Response.BinaryWrite(bytes)

                Catch ex As Exception
                End Try
            End If

            Return bytes
        Catch ex As Exception
            ' A non-empty message becomes "!" plus the message. An empty message returns Nothing,
            ' the same result as an unsupported format.
            If ex.Message.ToString() > "" Then
                Return System.Text.Encoding.UTF8.GetBytes("!" & ex.Message.ToString())
            Else
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' The definition is loaded and the tables are bound before the format is checked. So the CSV
    ''' attachment is built for any RptFormat, even one that renders nothing and returns Nothing.
    ''' </summary>
    Public Function GenerateTransaction(ByVal rptFile As String, ByVal TransID As String, ByVal CustSupp As String, ByVal RptFormat As Integer, ByVal DBLocation As String, Optional ByVal incCSVAttachment As Boolean = False, Optional ByVal serverIP As String = "") As Byte()
        Try

            Dim warnings As Warning() = Nothing
            Dim streams As String() = Nothing
            Dim mimeType As String = Nothing
            Dim encoding As String = Nothing
            Dim fileName As String = Nothing
            Dim extension As String = Nothing
            Dim bytes As Byte() = Nothing

            Dim DataFolder As String = AppDomain.CurrentDomain.BaseDirectory
            Dim lr As New Microsoft.Reporting.WebForms.LocalReport
            Dim PrintDS As New DataSet

            PrintDS = GenRpt.GenerateTransaction(rptFile, TransID, CustSupp, DBLocation, serverIP)
            If Mid(PrintDS.DataSetName, 1, 1) = "!" Then Throw New System.Exception(PrintDS.DataSetName)

            Dim doc As New XmlDocument

            ' A name that contains a backslash is loaded as a full path. Otherwise the same
            ' Reports folder lookup as GenerateReport is used.
            If InStr(rptFile, "\", CompareMethod.Text) > 0 Then
                doc.Load(rptFile)
            Else
                If InStr(LCase(rptFile), ".rdl") > 0 Then
                    doc.Load(DataFolder & "Reports\" & rptFile)
                Else
                    doc.Load(DataFolder & "Reports\" & rptFile & ".rdl")
                End If
            End If
            Dim DocNodesHeight As XmlNodeList = doc.GetElementsByTagName("InteractiveHeight")

            If DocNodesHeight.Count > 0 Then DocNodesHeight(0).ChildNodes(0).Value = "16.5cm"

            lr.ReportPath = String.Empty
            lr.DisplayName = "View Transaction"
            Dim docBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(doc.OuterXml)
            Dim stream As New MemoryStream(docBytes)
            Dim strFilname As String = ""

            lr.ReportPath = String.Empty
            ' This replaces the "View Transaction" name set above, so the report carries "Peach
            ' Report".
            lr.DisplayName = "Peach Report"
            lr.LoadReportDefinition(stream)
            lr.Refresh()
            For i As Integer = 0 To PrintDS.Tables.Count - 1
                lr.DataSources.Add(New ReportDataSource(PrintDS.Tables(i).TableName, PrintDS.Tables(i))) ' Add the DataSet tables to the report datasources
            Next

            If incCSVAttachment Then
                ' The CSV is built from the same DataSet the report is bound to. The Else branch
                ' clears it so that an earlier call's attachment does not stay on the instance.
                CSVAttachmentBytes = createCSVBytes(PrintDS, TransID, CustSupp, DBLocation, serverIP)
            Else
                CSVAttachmentBytes = Nothing
            End If


            If RptFormat = 1 Then
                extension = Nothing
                bytes = lr.Render("PDF", extension, mimeType, encoding, fileName, streams, warnings)
                Try

                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/pdf"
                    ' Asks the browser to show the PDF inline under the fixed name test.pdf, with
                    ' the length taken from the rendered byte count.
                    Response.AddHeader("Content-Disposition", "inline; filename=test.pdf")
                    Response.AddHeader("Content-Length", bytes.Length)

                    Response.BinaryWrite(bytes)

                Catch ex As Exception
                End Try
            ElseIf RptFormat = 2 Then
                Dim extension2 As String = ".xls"
                bytes = lr.Render("EXCEL", Nothing, mimeType, encoding, extension2, streams, warnings)
                Try
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/vnd.ms-excel"
                    Response.BinaryWrite(bytes)

                Catch ex As Exception
                End Try
            End If

            Return bytes
        Catch ex As Exception
            If ex.Message.ToString() > "" Then
                Dim ErrMsg As String = ex.Message.ToString()
                ' When two levels of inner exception exist, the innermost one's full ToString text
                ' (type, message and stack) is added after " : ".
                If Not IsNothing(ex.InnerException) AndAlso Not IsNothing(ex.InnerException.InnerException) Then ErrMsg = ErrMsg & " : " & ex.InnerException.InnerException.ToString()

                Return System.Text.Encoding.UTF8.GetBytes("!" & ErrMsg)

            Else
                Return Nothing
            End If
        End Try
    End Function

End Class
