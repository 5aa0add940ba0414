Option Compare Text

Imports System.IO
Imports System.Text
Imports FentaZa.PeachReportService
Imports System.Collections.Generic
Imports System.IO.Compression

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' params(1) decodes to option~database~report code~sales SQL~caption. The flow is: read the
    ''' file name and date from info, run the sales SQL, build a Product table of part numbers in
    ''' sales-row order, enrich it through NetObj.GetXDS, set quantities, then export and write a
    ''' PDF to the response. Returns "Success" after streaming, or "!" plus a message. pcSource is
    ''' left empty, so the local GetPBSData branches run.
    ''' </summary>
    Private Function prs_CustGenerateOrderPDF(ByVal params() As String) As String

        ' Generate ReOrder Report PDF for Customer

        Try

            Dim dsProduct, dsSales As DataSet
            Dim nRows As Integer
            Dim Demand As Integer
            Dim pcDBName, pcSorder, pcReOrderOption, pcReportName, pcCriteria, pcReportCaption As String
            Dim pbTitleIncludesSup As Boolean
            Dim aSelectQuery As String
            Dim pcReportHeader, pcPBSDate, pcReportTitle As String
            Dim pcFilename, pcExcelWorkBook As String
            Dim dtSales As DataTable
            Dim dtFile As DataTable

            Dim pcParams() As String

            Dim pcSource As String
            pcSource = ""


            pcParams = GenXLRpt.alphaX(CStr(params.GetValue(1))).Split("~"c)

            pcReOrderOption = CStr(pcParams.GetValue(0))
            pcDBName = CStr(pcParams.GetValue(1))
            pcReportName = CStr(pcParams.GetValue(2))
            pcCriteria = CStr(pcParams.GetValue(3))
            pcReportCaption = CStr(pcParams.GetValue(4))

            aSelectQuery = ("select name, pbsdate from info")
            ' FOR THE EXPORT TO EXCEL
            If pcSource = "" Then
                dtFile = NetObj.GetPBSData(aSelectQuery, "info", pcDBName, "", 0, False, "", "", False, "").Tables(0)
            Else
                dtFile = NetObj.GetServerData(pcSource, "f=getpbsdatadx" + "&sql=" + aSelectQuery + "&lcn=" + pcDBName + "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false").Tables(0)
            End If

            dsSales = New DataSet

            If pcSource = "" Then
                dsSales = NetObj.GetPBSData(pcCriteria, "Sales", pcDBName, "", 0, False, "", "", False, "")
            Else
                dsSales = NetObj.GetServerData(pcSource, "f=getpbsdatadx" + "&sql=" + pcCriteria + "&lcn=" + pcDBName + "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false")
            End If

            ' Data errors come back through a "!"-prefixed DataSetName rather than an exception.
            If Mid(dsSales.DataSetName, 1, 1) = "!" Then
                Return dsSales.DataSetName
            End If

            dtSales = New DataTable
            dtSales = dsSales.Tables(0)

            dsProduct = New DataSet
            dsProduct.Tables.Add("Product")
            dsProduct.Tables(0).Columns.Add("UID", System.Type.GetType("System.String"))
            dsProduct.Tables(0).Columns.Add("Part", System.Type.GetType("System.String"))
            dsProduct.Tables(0).Columns.Add("Descr", System.Type.GetType("System.String"))
            dsProduct.Tables(0).Columns.Add("Barcode", System.Type.GetType("System.String"))
            dsProduct.Tables(0).Columns.Add("UnitQty", System.Type.GetType("System.String"))
            dsProduct.Tables(0).Columns.Add("UnitSale", System.Type.GetType("System.String"))

            ' cashFlow in Demand Months needs to default to 1 month in case of error
            Demand = 1

            If InStr(pcReOrderOption, "Month", CompareMethod.Text) > 0 Then
                ' A "Month" option takes the text before the first space through xVal. For
                ' example, "3 Months" gives a demand divisor of 3; otherwise the divisor stays 1.
                Demand = xVal(pcReOrderOption.Split(" "c)(0))
            End If

            ' Product rows are added in the same order as the sales rows, because the loop below
            ' pairs product row n with sales row n by index.
            For nRows = 0 To dtSales.Rows.Count - 1
                Dim newRow As DataRow = dsProduct.Tables(0).NewRow()
                newRow("Part") = UCase(xTrim(dtSales.Rows(nRows)("Part")))
                dsProduct.Tables(0).Rows.Add(newRow)
            Next

            ' GetXDS must keep the row count and order, because of the index pairing below. Rows
            ' it leaves with a blank UID are treated as unmatched and get no quantity.
            dsProduct = NetObj.GetXDS(dsProduct, pcDBName & "\Pbs.mdb", "Product", "Part", "")
            If Mid(dsProduct.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsProduct.DataSetName)
            End If

            dsProduct.Tables(0).Columns.Add("PackSize", System.Type.GetType("System.String"))
            dsProduct.Tables(0).Columns.Add("Qty", System.Type.GetType("System.Double"))
            dsProduct.Tables(0).Columns.Add("Order Qty", System.Type.GetType("System.String"))
            dsProduct.Tables(0).Columns("Qty").ExtendedProperties("ExcelAlignment") = "Center"

            Dim bHasPackSize As Boolean = False
            Dim nReOrderQty As Double
            Dim pcPackSize, pcUnitSale, pcUnitQty As String

            For nRows = 0 To dsProduct.Tables(0).Rows.Count - 1

                ' A row with no UID is skipped. Otherwise its part is compared case-insensitively
                ' with the sales row at the same index before a quantity is assigned.
                If xTrim(dsProduct.Tables(0).Rows(nRows)("UID")) = "" Then
                    If xTrim(dsProduct.Tables(0).Rows(nRows)("Part")) = "" Then
                        ' BLANK ROW 
                    End If
                Else
                    ' TRIMMED COMPARISON IGNORING CASE OF COMPARISON
                    If UCase(xTrim(dsProduct.Tables(0).Rows(nRows)("Part"))) = UCase(xTrim(dtSales.Rows(nRows)("Part"))) Then
                        ' REORDER CONDITION MET
                        nReOrderQty = xVal(dtSales.Rows(nRows)("Qty"))

                        If pcReportName = "A" Then
                            ' Average Demand - caised Qty for rounding util was applied
                            nReOrderQty = xVal(Format(xVal(nReOrderQty / Demand), "#####"))
                            If nReOrderQty <= 0 Then
                                nReOrderQty = 1
                            End If
                        End If

                        ' INSERT REORDER QTY TO THE REPORT DATATABLE
                        dsProduct.Tables(0).Rows(nRows)("Qty") = nReOrderQty
                        ' A printed blank line where the customer writes the order quantity.
                        dsProduct.Tables(0).Rows(nRows)("Order Qty") = "_________"

                        pcUnitSale = xTrim(dsProduct.Tables(0).Rows(nRows)("UnitSale"))
                        pcUnitQty = xTrim(dsProduct.Tables(0).Rows(nRows)("UnitQty"))
                        pcPackSize = "" ' UNDEFINED PACK SIZE DESCRIPTION

                        ' SPECIFICATION INCLUDES DETAILS OF UNIT SALE TYPE AND QUANTITIES
                        If pcUnitSale > "" Then
                            pcPackSize = pcUnitSale
                        End If
                        If pcUnitQty > "" Then
                            ' Builds the pack text from the sale unit and unit quantity. For
                            ' example, "Box" and "12" give "Box (12)", and only "12" gives "
                            ' (12)".
                            pcPackSize = pcPackSize + " (" & pcUnitQty & ")"
                        End If
                        dsProduct.Tables(0).Rows(nRows)("PackSize") = pcPackSize

                        ' TURN ON PACK SIZE DETAILS IF EXIST
                        If pcPackSize > "" Then
                            bHasPackSize = True
                        End If

                    End If
                End If
            Next

            ' RE-ORGANISE COLUMNS OF REPORT DATA TABLE
            dsProduct.Tables(0).Columns.Remove("UID")
            ' These helper columns are removed only after the loop, because it reads them.
            dsProduct.Tables(0).Columns.Remove("UnitSale")
            dsProduct.Tables(0).Columns.Remove("UnitQty")
            dsProduct.Tables(0).Columns("Descr").ColumnName = "Description"

            ' The pack size column is kept only if at least one row had pack details.
            If Not bHasPackSize Then
                dsProduct.Tables(0).Columns.Remove("PackSize")
            End If

            ' Report codes are Z for zero quantity, where the Qty column is dropped, A for average
            ' and S for summed. Each code is then replaced by its label for the title.
            If pcReportName = "Z" Then
                dsProduct.Tables(0).Columns.Remove("Qty")
            End If

            If UCase(pcReportName) = "Z" Then
                pcReportName = "Zero Qty"
            End If

            If UCase(pcReportName) = "A" Then
                pcReportName = "Ave Qty"
                dsProduct.Tables(0).Columns("Qty").ColumnName = pcReportName
            End If

            If UCase(pcReportName) = "S" Then
                pcReportName = "Summed Qty"
                dsProduct.Tables(0).Columns("Qty").ColumnName = "Sum Qty"
            End If

            ' BUILD
            '       - pcReportTitle: Criteria Heading literal for Report Header
            '       - pcPBSDate: Date Stamp for PBS file

            pcReportHeader = "Generate Stock Re-Order"
            ' Header text comes from the first info row, so an empty info table raises into the
            ' Catch.
            pcSorder = xTrim(dtFile.Rows(0)("name"))
            pcPBSDate = xTrim(dtFile.Rows(0)("pbsDate"))
            pcReportTitle = pcReportCaption & " (" & pcReOrderOption & " - " & pcReportName & ")"

            pbTitleIncludesSup = False

            Dim fleResult As Xitem = New Xitem
            ' xResult holds the file name or a "!" error, and xEF is the workbook saved below.
            fleResult = GenXLRpt.exportDStoXLS(dsProduct.Tables(0), pcReportHeader, pcSorder, pcPBSDate, pcReportTitle, 2)
            pcFilename = ""

            pcFilename = fleResult.xResult

            If Mid(pcFilename, 1, 1) = "!" Then
                Return pcFilename
            End If

            ' pbTitleIncludesSup is set to False above, so the PDF branch is the one that runs.
            If pbTitleIncludesSup = True Then

            Else
                pcExcelWorkBook = Nothing
                Dim pdfTemp As Byte() = Nothing

                Using ms As New MemoryStream
                    ' The PDF is rendered into memory first so its byte length is known for the
                    ' Content-Length header.
                    fleResult.xEF.Save(ms, GemBox.Spreadsheet.SaveOptions.PdfDefault)
                    pdfTemp = ms.ToArray()
                    ms.Flush()
                    ms.Close()
                End Using

                pcExcelWorkBook = Nothing

                ' Clearing content and headers discards anything already buffered, so the response
                ' body is only the PDF. Close then ends the response.
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/pdf"
                Response.AddHeader("Content-Disposition", "inline; filename=Document.pdf")
                Response.AddHeader("Content-Length", pdfTemp.Length)
                Response.BinaryWrite(pdfTemp)
                Response.Flush()
                Response.Close()
            End If

        Catch ex As Exception
            Return "!" + ex.Message.ToString
        End Try

        Return "Success"

    End Function

#Region "SMS Logs"

    ''' <summary>
    ''' Reads thirteen lines in fixed order from bin\emailSettings.ini: host, user, password, from
    ''' address, from name, sender name, signature, query, to address, options, port, SSL flag and
    ''' reply address. The port and SSL lines are converted implicitly, so a bad value raises and
    ''' returns "!" plus the message. The message is then sent through emailReportBytes with an
    ''' empty attachment list.
    ''' </summary>
    Private Function prs_EmailSupportDesk(emailMessage As String) As String
        Dim AttachBytes As New List(Of Byte())
        Dim AttachmentObj As Byte() = Nothing
        Dim ResultMsg As String = ""

        Dim smtpHost, smtpUser, smtpPswd, toAddress, selectQuery, replyAddress As String
        Dim strFrmAddress, strFrmName, senderName, OptionString, signature As String
        Dim nSMTPPort As Integer
        Dim isSSL As Boolean
        signature = ""

        Dim strBody As String = ""

        Try
            strBody = emailMessage

            'GET EMAIL SETTINGS

            Dim filepath As String = AppDomain.CurrentDomain.BaseDirectory & "\bin\emailSettings.ini"

            If Not File.Exists(filepath) Then
                Return "!Email Settings file not found"
            End If
            ' Opened with shared read/write so the file can be read while another process holds it
            ' open.
            Dim fs As New FileStream(filepath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim sR As New StreamReader(fs)
            Try

                smtpHost = sR.ReadLine
                smtpUser = sR.ReadLine
                smtpPswd = sR.ReadLine
                strFrmAddress = sR.ReadLine
                strFrmName = sR.ReadLine
                senderName = sR.ReadLine
                signature = sR.ReadLine
                selectQuery = sR.ReadLine
                toAddress = sR.ReadLine
                OptionString = sR.ReadLine
                nSMTPPort = sR.ReadLine
                isSSL = sR.ReadLine
                replyAddress = sR.ReadLine


                sR.Close()
                fs.Close()

            Catch ex As Exception

                sR.Close()
                fs.Close()
                Return "!" + ex.Message
            End Try
            ResultMsg = emailReportBytes(AttachBytes, smtpHost, smtpUser, smtpPswd, strFrmAddress, strFrmName, senderName, signature, selectQuery, toAddress, strBody, "", OptionString, "0", nSMTPPort, isSSL, replyAddress, False, "", "")

            Return ResultMsg
        Catch ex As Exception
            Return "!" + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' add Email log to file
    ''' </summary>
    ''' <param name="msg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function addToEmailLogFile(msg As String) As String

        ' Returns an empty string on success or for an empty message, otherwise the exception text
        ' without "!", which prs_addToEmailLogFile adds. Entries are appended to a daily file
        ' named ddMMMyyyy.txt in the EmailLogs folder.
        If msg = "" Then
            Return ""
        End If

        Try
            Dim fleName As String = "Initialise.txt"
            Dim filepath As String = AppDomain.CurrentDomain.BaseDirectory + "EmailLogs"
            If Not Directory.Exists(filepath) Then
                Directory.CreateDirectory(filepath)
            End If
            Dim rptFile As String = filepath + "\" + fleName

            ' If the Initialise.txt marker is missing, the whole EmailLogs folder is deleted with
            ' its contents and recreated with a fresh marker. This clears existing daily logs, and
            ' errors in this block are ignored.
            If Not File.Exists(rptFile) Then
                Directory.Delete(filepath, True)

                If Not Directory.Exists(filepath) Then
                    Directory.CreateDirectory(filepath)
                End If

                Dim Fs As New FileStream(rptFile, FileMode.Append, FileAccess.Write, FileShare.Write)
                Dim sW As New StreamWriter(Fs)

                Try
                    sW.WriteLine("Initialised: " & Now())
                Catch ex As Exception
                End Try

                sW.Close()
                Fs.Close()

            End If

        Catch ex As Exception

        End Try


        Try
            Dim fleName As String = Format(Today, "ddMMMyyyy")
            Dim filepath As String = AppDomain.CurrentDomain.BaseDirectory + "EmailLogs"
            If Not Directory.Exists(filepath) Then
                Directory.CreateDirectory(filepath)
            End If
            Dim rptFile As String = filepath + "\" + fleName + ".txt"

            Dim Fs As New FileStream(rptFile, FileMode.Append, FileAccess.Write, FileShare.Write)
            Dim sW As New StreamWriter(Fs)

            Try
                ' Line breaks become spaces so each entry stays on one line.
                msg = msg.Replace(vbLf, " ").Replace(vbCr, " ")
                sW.WriteLine("# " & Now() & " *** " & msg)
            Catch ex As Exception
            End Try
            sW.Close()
            Fs.Close()
        Catch ex As Exception
            Return ex.Message
        End Try


        Return ""
    End Function

    ''' <summary>
    ''' add SMS log to file
    ''' </summary>
    ''' <param name="strHeader"></param>
    ''' <param name="strDetails"></param>
    ''' <param name="fleName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function addToSMSLogFile(strHeader As String, strDetails As String, Optional fleName As String = "") As String
        ' Appends one detail line to Logs\SMS, by default to the monthly file SMS_yyyyMM.log, or
        ' to the name the caller gives. The header line is written only when the file is first
        ' created. Write errors inside the inner Try are swallowed, so "Success" can be returned
        ' without a line written; other errors return "!" plus the message.
        Try
            ' LOG FILE NAME - SMS_yyyyMM.log
            Dim rptFile As String
            Dim filepath As String
            Dim isNewFile As Boolean = False

            rptFile = "SMS_" & Format(Now, "yyyyMM") & ".log"

            ' ADDED FILE PARAMETER
            If fleName <> "" Then
                rptFile = fleName
            End If

            filepath = AppDomain.CurrentDomain.BaseDirectory + "Logs\SMS"
            If Not Directory.Exists(filepath) Then
                Directory.CreateDirectory(filepath)
            End If

            ' NEW SETUP FOR LOG FILES - format of filename
            If Left(rptFile, 1) <> "\" Then rptFile = "\" & rptFile
            rptFile = filepath + rptFile

            If Not File.Exists(rptFile) Then
                ' INITITIALISE NEW LOG FILE - CREATE HEADER FIRST RECORD
                isNewFile = True
            End If

            Dim fs As New FileStream(rptFile, FileMode.Append, FileAccess.Write, FileShare.Write)
            Dim sW As New StreamWriter(fs)

            Try
                If isNewFile Then
                    sW.WriteLine(strHeader)
                End If
                sW.WriteLine(strDetails)
            Catch ex As Exception
                ' LOG ERROR
            End Try

            sW.Close()
            fs.Close()

        Catch ex As Exception
            Return "!" & ex.Message
        End Try

        Return "Success"
    End Function

    ''' <summary>
    ''' addto Log file
    ''' </summary>
    ''' <param name="msg"></param>
    ''' <remarks></remarks>
    Public Sub addToLogFile(msg As String)
        ' Appends a timestamped single-line entry to PbsV12Log.txt in the application folder, and
        ' ignores all errors.
        If msg = "" Then
            Exit Sub
        End If
        Dim rptFile As String

        Try
            rptFile = AppDomain.CurrentDomain.BaseDirectory + "PbsV12Log.txt"
            Dim fs As New FileStream(rptFile, FileMode.Append, FileAccess.Write, FileShare.Write)
            Dim sW As New StreamWriter(fs)

            Try
                msg = msg.Replace(vbLf, " ").Replace(vbCr, " ")
                sW.WriteLine("# " & Now() & " : " & msg)
            Catch ex As Exception
                ' LOG ERROR
            End Try
            sW.Close()
            fs.Close()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The decoded parameters are folder^recipient^message. The line is comma-separated, so commas
    ''' in the message become "-" and line breaks are removed. After each write the file is renamed
    ''' once it passes about ten million bytes. For example, 10,300,000 bytes divided by 1024 and
    ''' then by 1000 gives 10.06, which is over 10, so it is rotated.
    ''' </summary>
    Public Function prs_addMessageToLogFile(params As String) As String
        'WhatsApp Log
        Try


            Dim filename As String = "PBSv12Message.log"
            Dim FilePath As String
            Dim toAddress, smsMessage, delimter As String

            Dim paramsArr() As String = GenRpt.alphaX(params).Split("^"c)
            FilePath = paramsArr(0)
            toAddress = paramsArr(1)

            smsMessage = paramsArr(2).Replace(vbCr, "").Replace(vbLf, "").Replace(",", "-")
            delimter = ","

            Dim oLogfile As FileInfo
            Dim rptFile As String = FilePath & "\" & filename
            Dim fs As New FileStream(rptFile, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
            Using (fs)
                Dim sW As New StreamWriter(fs)
                sW.WriteLine(Now().ToString("dd/MM/yyyy hh:mm") & delimter & toAddress & delimter & smsMessage)
                sW.Flush()
                sW.Close()
            End Using

            oLogfile = New FileInfo(rptFile)

            Dim fileLen = CDbl(oLogfile.Length) / 1024

            fileLen = fileLen / 1000

            If fileLen > 10 Then
                ' The rotated name is PBSv12Message_ddMMMyyyy.log. The "/" in the format string is
                ' the culture's date separator, which the Replace removes only when that separator
                ' is "/".
                Dim newName As String = "PBSv12Message_" & Now.ToString("dd/MMM/yyyy").Replace("/", "") & ".log"

                If File.Exists(FilePath & "\" & newName) Then
                    ' If today's rotated name is taken, the current tick count is added to keep it
                    ' unique.
                    newName = newName.Replace(".log", "_" & Now.Ticks & ".log")
                End If
                System.IO.File.Move(FilePath & "\" & filename, FilePath & "\" & newName)
            End If

            Return ""
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Renames the current message log to today's dated name. If that name already exists,
    ''' File.Move throws and "!" plus the message is returned. If no log exists, it does nothing and
    ''' returns an empty string.
    ''' </summary>
    Public Function prs_deleteLogFile(params As String) As String
        'WhatsApp Log
        Try


            Dim filename As String = "PBSv12Message.log"
            Dim newName As String = "PBSv12Message_" & Now.ToString("dd/MMM/yyyy").Replace("/", "") & ".log"
            Dim FilePath As String
            Dim toAddress, smsMessage As String

            Dim paramsArr() As String = GenRpt.alphaX(params).Split("^"c)
            FilePath = paramsArr(0)
            toAddress = paramsArr(1)

            smsMessage = paramsArr(2).Replace(vbCr, "").Replace(vbLf, "")

            If File.Exists(FilePath & "\" & filename) Then
                System.IO.File.Move(FilePath & "\" & filename, FilePath & "\" & newName)
            End If

            Return ""
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Joins the decoded header^details with "--" and logs them as one entry. Returns "Success", or
    ''' "!" plus the text returned by addToEmailLogFile.
    ''' </summary>
    Public Function prs_addToEmailLogFile(params As String) As String
        Try

            Dim paramsArr() As String = GenRpt.alphaX(params).Split("^"c)
            Dim strHeader As String = paramsArr(0)
            Dim strDetails As String = paramsArr(1)
            Dim logResult As String = addToEmailLogFile(strHeader & "--" & strDetails)
            If logResult <> "" Then
                Return "!" & logResult
            End If
            Return "Success"
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

#End Region

#Region "NetoWebApi"

    ''' <summary>
    ''' Run the requested Neto web store action
    ''' </summary>
    ''' <param name="params"></param>
    ''' <returns></returns>
    ''' <remarks>params: action~param</remarks>
    Public Function prs_NetoWebService(params As String) As String

        ' Dispatches on the lowercased first "~" field. Each handler receives the original encoded
        ' string, and an unrecognised action returns an empty string.
        Try
            Dim action = LCase(GenRpt.alphaX(params).Split("~"c)(0))
            Dim resultMsg As String = ""
            If action = "checkconnection" Then
                resultMsg = netoCheckConnectivity(params)
            ElseIf action = "getorders" Then
                resultMsg = getNetoOrders(params)
            ElseIf action = "updateorders" Then
                resultMsg = updateNetoOrders(params)
            ElseIf action = "updateproducts" Then
                resultMsg = updateNetoProducts(params)
            ElseIf action = "getwarehouses" Then
                resultMsg = getNetoWareHouses(params)
            ElseIf action = "getcustomer" Then
                resultMsg = getNetoCustomerData(params)
            End If
            Return resultMsg
        Catch ex As Exception
            Return "!" + ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Requests GetItem for SKU "TESTPART" and inspects the reply text in order: any occurrence of
    ''' "Success" means connected, then an invalid key, then an unresolvable host. Anything else,
    ''' including a "!" transport error from postNetoWebClientCall, is returned as it is.
    ''' </summary>
    Private Function netoCheckConnectivity(params As String) As String

        Dim JsonTxt As String = ""

        Dim params1() As String = GenRpt.alphaX(params).Split("~"c)
        Dim netoUsername As String = params1(0)
        Dim netoWebStoreUrl As String = params1(1)
        Dim netoAPIkey As String = params1(2)
        Dim action = "GetItem"
        Dim filter As String
        Dim sbParams As New StringBuilder("")
        sbParams = New StringBuilder("")
        sbParams.Append("{")
        sbParams.Append("'Filter': {")
        sbParams.Append("'SKU': '" & "TESTPART" & "'")
        sbParams.Append("}")
        sbParams.Append("}")
        filter = sbParams.ToString.Replace("'", Chr(34))


        JsonTxt = postNetoWebClientCall(netoWebStoreUrl, action, netoAPIkey, filter)
        If InStr(JsonTxt, "Success", CompareMethod.Text) > 0 Then
            Return "Connection Successful ...."
        End If

        If InStr(JsonTxt, "Invalid API Key", CompareMethod.Text) > 0 Then
            Return "Invalid API Key"
        End If

        If InStr(JsonTxt, "The remote name could not be resolved", CompareMethod.Text) > 0 Then
            Return "Web Store Address not valid. Requires a valid domain. <br/>eg: my-store.neto.com.au"
        End If

        Return JsonTxt
    End Function

#End Region

End Class
