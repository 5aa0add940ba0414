' Page entry point that reads a posted request body, turns it into positional parameters and
' dispatches on the first one to a handler function. It writes the handler's text result as the
' response and logs the request and the result. A body starting with #@! is decoded by encData
' first, and handler replies for that request are then encoded the same way by respClean. The
' encoding flag is therefore per-request state, set before dispatch and read after it. Connection
' keys are resolved to a database folder and an optional server address by validateDBArray, which
' reads a pipe-delimited file in the application's base directory.
Imports System.Web.UI.WebControls
Imports System.Web
Imports PeachOnlineServer.PBSControl
Imports System.Web.UI
Imports System
Imports PeachOnlineServer

Partial Public Class PeachAPI
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set to the current tick count for each request that has parameters. It groups that request's
    ''' misc log entries, including the one written inside validateDBArray.
    ''' </summary>
    Dim sessionKey As String = ""
    ''' <summary>
    ''' True when the request body arrived encoded, which makes respClean encode the reply. It is
    ''' declared without a type, so it holds an Object.
    ''' </summary>
    Dim encryptData = False

    ''' <summary>
    ''' Fixing the culture before any handler runs makes CDate, Format and the dd/MMM/yyyy
    ''' comparisons in checkPBSDate use day-month order. Under another culture the same text could
    ''' parse as a different date.
    ''' </summary>
    Public Sub New()
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim respMsg As String = ""
        ' ScriptTimeout is in seconds, so long handlers such as version updates get ten minutes
        ' before ASP.NET aborts the request.
        Page.Server.ScriptTimeout = 600   '10 min time out

        ' Records whether any Case matched. It selects the not-found reply and, in the Catch,
        ' decides whether an index error is reported as missing parameters.
        Dim validFunction = False

        Try
            ' Replies are sent as plain text even when they hold JSON, and no-cache stops a stored
            ' reply being reused for a later call.
            Response.ContentType = "text/plain"
            ' following allows cross domain requests (normally ajax cross domain would not be allowed)
            Response.AddHeader("Access-Control-Allow-Origin", "*")
            Response.Cache.SetCacheability(HttpCacheability.NoCache)

            If Request.Params.Count > 0 Then
                sessionKey = Now.Ticks
                ' Only the first 15 characters of the client address are kept for logging, which
                ' is enough for a dotted IPv4 address.
                Dim clientIP As String = Mid(Context.Request.UserHostAddress, 1, 15)
                Dim xmlParams(12) As String
                Dim reqArray As String = ""
                Dim res As String = ""

                ' Dispatch uses the raw body rather than Request.Form, so the decoding and
                ' splitting below define the wire format.
                If Request.InputStream.Length > 0 Then
                    Dim hReader As New System.IO.StreamReader(Request.InputStream)
                    Dim IS_stream As String = hReader.ReadToEnd
                    '+ character was being interpreted as space and -
                    '%2B is the code to prevent this.

                    IS_stream = IS_stream.Replace("+", "%2B")


                    ' The whole body is URL-decoded once before it is split on &. An encoded %26
                    ' inside a value would therefore still split it, which is why clients send ^
                    ' for &.
                    Dim decodedReqStream As String = HttpUtility.UrlDecode(IS_stream)

                    ' The #@! marker is checked after URL decoding. encData strips it and reverses
                    ' the encoding, and encryptData then stays True for the reply.
                    If Mid(decodedReqStream, 1, 3) = "#@!" Then
                        decodedReqStream = encData(decodedReqStream, True)
                        encryptData = True
                    End If
                    Dim firstParam As String = decodedReqStream.Split("&")(0)
                    ' For getmobileuser only the first pair is logged, so the login ID and PIN in
                    ' later pairs never reach the misc log; every other call logs the whole
                    ' decoded body.
                    If LCase(Mid(firstParam, InStr(firstParam, "=") + 1)) = "getmobileuser" Then
                        miscLogFile(firstParam, sessionKey)
                    Else
                        miscLogFile(decodedReqStream, sessionKey)
                    End If

                    ' Each pair is reduced to the text after its first =, so names are ignored and
                    ' only order matters. A pair with no = is kept whole because InStr returns 0.
                    ' ^ then becomes & and ` becomes <. Example: fn=getbusinfo&key=AB^C yields
                    ' getbusinfo and AB&C.
                    xmlParams = decodedReqStream.Split("&")
                    For i As Integer = 0 To xmlParams.Length - 1

                        Dim commapos As Integer
                        commapos = InStr(xmlParams(i), "=")
                        xmlParams(i) = Mid(xmlParams(i), commapos + 1, Len(xmlParams(i)) - commapos)
                        xmlParams(i) = xmlParams(i).Replace("^", "&").Replace("`", "<")
                    Next

                    ' reqArray is the cleaned parameter list rejoined with & and is used only for
                    ' logging.
                    reqArray = String.Join("&", xmlParams)
                    ' The function name is matched case-insensitively. Reading a position beyond
                    ' the supplied parameters throws an index error, which the Catch turns into a
                    ' not-enough-parameters reply.
                    Dim reqFunction As String = LCase(xmlParams(0))
                    Select Case reqFunction
                            '=================================================================================================
                        Case "getbusinfo"
                            validFunction = True
                            ' Each Case reads its arguments by fixed position. Here the second
                            ' parameter is the connection key passed to getCompanyInfoAsJSON.
                            Dim coCode As String = xTrim((xmlParams(1)), True)
                            respMsg = getCompanyInfoAsJSON(coCode)
                            Response.Write(respClean(respMsg, encryptData))
                            ' res is the text written to the logs. This and the update calls log
                            ' the whole reply, while larger lookups keep only the first 1000
                            ' characters.
                            res = respMsg
                            '=================================================================================================
                        Case "getproductdetails"
                            validFunction = True
                            Dim ProdAlt As String = (xmlParams(1))
                            Dim compCode As String = xmlParams(2)
                            Dim loc As String = xmlParams(3)
                            Dim currency As String = xmlParams(4)
                            Dim fltData As String = xTrim(xmlParams(5), True)
                            respMsg = getProductDetails(ProdAlt, compCode, loc, currency, fltData)
                            Response.Write(respClean(respMsg, encryptData))
                            ' The cut to 1000 characters applies to the log only; the client still
                            ' receives the full respMsg.
                            res = Mid$(respMsg, 1, 1000)
                            '======================================================================
                        Case "getproductmultisearch"
                            validFunction = True
                            Dim prodCode As String = (xmlParams(1))
                            Dim prodDesc As String = (xmlParams(2))
                            Dim prodGRP1 As String = (xmlParams(3))
                            ' These Boolean locals rely on implicit conversion from text. True or
                            ' False in any case, or a number, is accepted; other text throws and
                            ' ends in the Catch reply.
                            Dim b_ShowDuplicates As Boolean = (xmlParams(4))
                            Dim b_SOHsrc As Boolean = (xmlParams(5))
                            Dim b_DescSrc As Boolean = (xmlParams(6))
                            Dim p_Location As String = xmlParams(7)
                            Dim forDesktop As String = xmlParams(8)
                            Dim suppFilt As String = xmlParams(9)
                            ' This endpoint passes False as the last argument of
                            ' GetProductMultiSearch.
                            respMsg = GetProductMultiSearch(prodCode, prodDesc, prodGRP1, b_ShowDuplicates, b_SOHsrc, b_DescSrc, p_Location, forDesktop, suppFilt, False)
                            Response.Write(respClean(respMsg, encryptData))
                            res = Mid$(respMsg, 1, 1000)
                            '=================================================================================================
                        Case "getproductdetailslist" ' prodObj, mode + cust data -- by Requested Product List...
                            validFunction = True
                            Dim prodList As String = (xmlParams(1))
                            Dim compCode As String = (xmlParams(2))
                            Dim locations As String = (xmlParams(3))
                            Dim ccy As String = (xmlParams(4))
                            Dim supps As String = xmlParams(5)
                            Dim cust As String = xmlParams(6)
                            Dim pAreas As String = xmlParams(7)
                            ' pReadOnly is converted implicitly, like the Booleans in
                            ' getproductmultisearch, while later Cases use xTrue for their flags
                            ' instead.
                            Dim pReadOnly As Boolean = xmlParams(8)
                            Dim subQDetail As String = xmlParams(9)
                            respMsg = GetProductDetailsList(prodList, compCode, locations, ccy, supps, cust, pAreas, pReadOnly, subQDetail)
                            Response.Write(respClean(respMsg, encryptData))
                            res = Mid$(respMsg, 1, 1000)
                            '=================================================================================================
                        Case "getproductcontroldata"    ' Get control lists for product edit mode
                            validFunction = True
                            Dim prodCode As String = (xmlParams(1))
                            Dim cntType As String = (xmlParams(2))
                            Dim cntCode As String = (xmlParams(3))
                            Dim fingerPrint As String = (xmlParams(4))
                            respMsg = GetProductControlData(prodCode, cntType, cntCode, fingerPrint)
                            Response.Write(respClean(respMsg, encryptData))
                            res = Mid$(respMsg, 1, 1000)
                            '=================================================================================================
                        Case "getstktransproddata"
                            validFunction = True
                            Dim locCode As String = (xmlParams(1))
                            Dim prodCode As String = (xmlParams(2))
                            Dim coCode As String = (xmlParams(3))
                            respMsg = GetStktransProdData(locCode, prodCode, coCode)
                            Response.Write(respClean(respMsg, encryptData))
                            res = Mid$(respMsg, 1, 1000)
                            '=================================================================================================
                        Case "getcustomersearch"
                            validFunction = True
                            Dim searchVal As String = (xmlParams(1))
                            Dim searchTyp As String = (xmlParams(2))
                            Dim coCode As String = xTrim((xmlParams(3)), True)
                            respMsg = GetCustomerSearch(searchVal, searchTyp, coCode)
                            Response.Write(respClean(respMsg, encryptData))
                            res = Mid$(respMsg, 1, 1000)
                            '=================================================================================================
                        Case "getsuppliersearch"
                            validFunction = True
                            Dim searchVal As String = (xmlParams(1))
                            Dim searchTyp As String = (xmlParams(2))
                            Dim coCode As String = xTrim((xmlParams(3)), True)
                            respMsg = GetSupplierSearch(searchVal, searchTyp, coCode)
                            Response.Write(respClean(respMsg, encryptData))
                            res = Mid$(respMsg, 1, 1000)
                            '=================================================================================================
                        Case "getproductpriceavail"
                            validFunction = True
                            Dim prodList As String = (xmlParams(1))
                            Dim compCode As String = (xmlParams(2))
                            Dim loc As String = (xmlParams(3))
                            Dim ccy As String = (xmlParams(4))
                            Dim cust As String = (xmlParams(5))
                            Dim flags As String = xTrim((xmlParams(6)), True)
                            respMsg = getProductPriceAvail(prodList, compCode, loc, ccy, cust, flags)
                            Response.Write(respClean(respMsg, encryptData))
                            res = Mid$(respMsg, 1, 1000)
                            '=================================================================================================
                        Case "getcustomerdetails"
                            validFunction = True
                            Dim cust As String = (xmlParams(1))
                            Dim coCode As String = (xmlParams(2))
                            Dim locCode As String = (xmlParams(3))
                            respMsg = getCustomerDetails(cust, coCode, locCode)
                            Response.Write(respClean(respMsg, encryptData))
                            res = respMsg
                            '=================================================================================================
                        Case "getcustomercreditstatus"
                            validFunction = True
                            Dim cust As String = (xmlParams(1))
                            Dim locCode As String = (xmlParams(2))
                            respMsg = getCustomerCreditStatus(cust, locCode)
                            Response.Write(respClean(respMsg, encryptData))
                            res = respMsg
                            '=================================================================================================
                        Case "gettransactiondetails"
                            validFunction = True
                            Dim transTyp As String = (xmlParams(1))
                            Dim transRef As String = (xmlParams(2))
                            Dim locCode As String = xTrim((xmlParams(3)), True)
                            Dim justHdr As Boolean = False
                            ' The fifth parameter is read only when present, so four-parameter
                            ' calls still work with justHdr False.
                            If xmlParams.Length > 4 Then
                                justHdr = (xTrue(xmlParams(4)))
                            End If
                            respMsg = getTransactionDetails(transTyp, transRef, locCode, justHdr)
                            Response.Write(respClean(respMsg, encryptData))
                            res = Mid(respMsg, 1, 1000)
                            '=================================================================================================
                        Case "filtertransactionrange"
                            validFunction = True
                            Dim transTyp As String = xTrim((xmlParams(1)), True)
                            Dim locCode As String = xTrim((xmlParams(2)), True)
                            Dim custCode As String = xTrim((xmlParams(3)), True)
                            Dim suppCode As String = xTrim((xmlParams(4)), True)
                            Dim startDte As String = xTrim((xmlParams(5)), True)
                            Dim endDte As String = xTrim((xmlParams(6)), True)
                            Dim groupDetl As Boolean = xTrue(xmlParams(7))
                            respMsg = filterTransactionRange(transTyp, locCode, custCode, suppCode, startDte, endDte, groupDetl)
                            Response.Write(respClean(respMsg, encryptData))
                            res = Mid$(respMsg, 1, 1000)
                            '=================================================================================================
                        Case "updatecustomerdetails"
                            validFunction = True
                            Dim custCode As String = xmlParams(1)
                            Dim custData As String = xmlParams(2)
                            Dim jsonDTCD_string As String = xmlParams(3)
                            Dim retNewCust As String = fnTrue((xmlParams(4)))
                            respMsg = updateCustomerDetails(custCode, custData, jsonDTCD_string, retNewCust)
                            Response.Write(respClean(respMsg, encryptData))
                            res = respMsg
                            '=================================================================================================
                        Case "updateinvoice"
                            validFunction = True
                            Dim headerData As String = xmlParams(1)
                            Dim jsonDTArh_string As String = xmlParams(2)
                            Dim jsonDTArl_string As String = xmlParams(3)
                            Dim newDocNos As String = xmlParams(4)
                            Dim updateFlags As String = xTrim((xmlParams(5)), True)
                            respMsg = updateCustInvoice(headerData, jsonDTArh_string, jsonDTArl_string, newDocNos, updateFlags)
                            Response.Write(respClean(respMsg, encryptData))
                            res = respMsg
                            '=================================================================================================
                        Case "updateorder"
                            validFunction = True
                            Dim headerData As String = xmlParams(1)
                            Dim jsonDTDOH_string As String = xmlParams(2)
                            Dim jsonDTDOL_string As String = xmlParams(3)
                            Dim newOrdNos As String = xmlParams(4)
                            Dim updateFlags As String = xTrim((xmlParams(5)), True)
                            respMsg = updateCustOrder(headerData, jsonDTDOH_string, jsonDTDOL_string, newOrdNos, updateFlags)
                            Response.Write(respClean(respMsg, encryptData))
                            res = respMsg
                            '=================================================================================================
                        Case "updatepurchaseorder"
                            validFunction = True
                            Dim headerData As String = xmlParams(1)
                            Dim jsonDTPOH_string As String = xmlParams(2)
                            Dim jsonDTPOL_string As String = xmlParams(3)
                            Dim newOrdNo As String = xmlParams(4)
                            Dim updateFlags As String = xTrim((xmlParams(5)), True)
                            respMsg = prepareSupplierOrder(headerData, jsonDTPOH_string, jsonDTPOL_string, newOrdNo, updateFlags)
                            Response.Write(respClean(respMsg, encryptData))
                            res = respMsg
                            '=================================================================================================
                        Case "createdeldktfromsuppord"
                            validFunction = True
                            Dim suppOrdNo As String = xmlParams(1)
                            Dim delDktNo As String = xTrim(xmlParams(2), True)
                            Dim newSOH As String = ""
                            ' newSOH is optional in the same way and stays empty when only three
                            ' parameters arrive.
                            If xmlParams.Length > 3 Then
                                newSOH = xTrim(xmlParams(3), True)
                            End If
                            respMsg = createDelDktFromSuppOrd(suppOrdNo, delDktNo, newSOH)
                            Response.Write(respClean(respMsg, encryptData))
                            res = respMsg
                            '=================================================================================================
                        Case "updatebranchtransfer"
                            validFunction = True
                            Dim headerData As String = xmlParams(1)
                            Dim DTTRH_string As String = xmlParams(2)
                            Dim DTTRL_string As String = xmlParams(3)
                            Dim updateFlags As String = xTrim((xmlParams(4)), True)
                            respMsg = prepareBranchTransfer(headerData, DTTRH_string, DTTRL_string, updateFlags)
                            Response.Write(respClean(respMsg, encryptData))
                            res = respMsg
                            '=================================================================================================
                        Case "updatestocktake"
                            validFunction = True
                            Dim userID As String = xmlParams(1)
                            Dim coCode As String = xmlParams(2)
                            Dim locCode As String = xmlParams(3)
                            Dim DTSTTH_string As String = xmlParams(4)
                            Dim DTSTTL_string As String = xmlParams(5)
                            Dim updateFlags As String = xTrim((xmlParams(6)), True)
                            respMsg = prepareStocktake(userID, coCode, locCode, DTSTTH_string, DTSTTL_string, updateFlags)
                            Response.Write(respClean(respMsg, encryptData))
                            res = respMsg
                            '=================================================================================================
                        Case "getwarehouselist"
                            validFunction = True
                            Dim coCode As String = xmlParams(1)
                            respMsg = getWarehouseList(coCode)
                            Response.Write(respClean(respMsg, encryptData))
                            res = respMsg
                            '=================================================================================================
                        Case "getpbsdatajson"   ' PBS Setup data. GenKey 1-255 + Field name ie. "1 ~ certId"
                            validFunction = True
                            Dim coCode As String = xmlParams(1)
                            Dim pbsSetupCode As String = xmlParams(2)
                            respMsg = getPBSDataJSON(coCode, pbsSetupCode)
                            Response.Write(respClean(respMsg, encryptData))
                            res = Mid$(respMsg, 1, 1000)
                            '=================================================================================================
                        Case "getpbsdatajsonmulti"
                            validFunction = True
                            Dim coCode As String = xmlParams(1)
                            Dim pbsSetupCode As String = xmlParams(2)
                            respMsg = getPBSDataJSONMulti(coCode, pbsSetupCode)
                            Response.Write(respClean(respMsg, encryptData))
                            res = Mid$(respMsg, 1, 1000)
                            '=================================================================================================
                        Case "updatepbsdatajson"   ' PBS Setup data table update. pbsSetupCode is a string map of values "11~" + ..or..+ "1~11";
                            validFunction = True
                            Dim coCode As String = xmlParams(1)
                            Dim pbsSetupCode As String = xmlParams(2)
                            respMsg = updatePBSDataJSON(coCode, pbsSetupCode)
                            Response.Write(respClean(respMsg, encryptData))
                            res = Mid$(respMsg, 1, 1000)
                            '=================================================================================================
                        Case "updatelocationcoqty"  ' Update ProdLoc onHand-CO Qty.
                            validFunction = True
                            Dim coCodeSKU As String = xmlParams(1)
                            Dim newCOQty As String = xmlParams(2)
                            respMsg = updateLocationCOQty(coCodeSKU, newCOQty)
                            Response.Write(respClean(respMsg, encryptData))
                            res = Mid$(respMsg, 1, 1000)
                            '=================================================================================================
                        Case "updateremotefiledata"  ' General purpose write file to DB table with filename
                            validFunction = True
                            Dim coCode As String = xmlParams(1)
                            Dim username As String = xmlParams(2)
                            Dim fileName As String = xmlParams(3)
                            Dim dataValue As String = xmlParams(4)
                            Dim fileType As String = xmlParams(5)
                            Dim fileNotes As String = ""
                            ' fileNotes is optional and stays empty when the seventh parameter is
                            ' absent.
                            If xmlParams.Length > 6 Then
                                fileNotes = xTrim(xmlParams(6), True)
                            End If
                            respMsg = updateRemoteFileData(coCode, username, fileName, dataValue, fileType, fileNotes)
                            Response.Write(respClean(respMsg, encryptData))
                            res = Mid$(respMsg, 1, 1000)
                            '=================================================================================================
                        Case "getmobileuser"  ' Login check for mobile app
                            validFunction = True
                            Dim coCode As String = xmlParams(1)
                            Dim loginID As String = xmlParams(2)
                            Dim pinNo As String = xmlParams(3)
                            ' reqArray is rebuilt from the function name, company code and login
                            ' ID only, so the PIN is left out of both log files.
                            reqArray = xmlParams(0) & "&" & coCode & "&" & loginID
                            respMsg = getMobileUser(coCode, loginID, pinNo)
                            Response.Write(respClean(respMsg, encryptData))
                            res = respMsg
                            '=================================================================================================
                        Case "updateapiversion"
                            validFunction = True
                            ' Takes no parameters and no connection key; the download and install
                            ' run on every call.
                            respMsg = updateAPIVersion()
                            Response.Write(respClean(respMsg, encryptData))
                            res = respMsg
                            '=================================================================================================
                        Case "checkminversion"
                            validFunction = True
                            Dim appVer As String = xmlParams(1)
                            ' The client's required version goes to checkMinVersionAndUpdateIfReq,
                            ' which installs an update only when the installed version is lower.
                            respMsg = checkMinVersionAndUpdateIfReq(appVer)
                            Response.Write(respClean(respMsg, encryptData))
                            res = respMsg
                            '=================================================================================================
                        Case "getreporturl"
                            validFunction = True
                            Dim reportCd As String = xmlParams(1)
                            Dim coCode As String = xmlParams(2)
                            Dim locCode As String = xmlParams(3)
                            Dim usrName As String = xmlParams(4)
                            Dim addrFilter As String = xTrim((xmlParams(5)), True)
                            Dim isHTML As Boolean = xTrue(xmlParams(6))
                            respMsg = getReportUrl(reportCd, coCode, locCode, usrName, addrFilter, isHTML)
                            Response.Write(respClean(respMsg, encryptData))
                            res = respMsg
                            '=================================================================================================
                        Case "validatetransaction"
                            validFunction = True
                            Dim transNo As String = xmlParams(1)
                            Dim coCode As String = xTrim((xmlParams(2)), True)
                            respMsg = validateTransactionList(transNo, coCode)
                            Response.Write(respClean(respMsg, encryptData))
                            res = respMsg
                            '=================================================================================================
                    End Select

                    ' Unmatched names are answered with the version text and logged with the
                    ' client address and up to 2000 characters of the request.
                    If validFunction = False Then
                        Response.Write("!Function Not Found... " + apiVersion)

                        addToLogFile("#IP:" & clientIP & " :: !Function Not Found :: #Req:" & Mid$(reqArray, 1, 2000), "")
                    Else
                        Dim locCode As String = ""
                        ' For log routing the second parameter is tried as a connection key, so
                        ' the entry goes to that database's log when it matches.
                        ' justReturnDBLocation skips the extra misc log line.
                        If xmlParams.Length > 1 Then
                            locCode = justReturnDBLocation(xTrim((xmlParams(1)), True))
                        End If
                        ' dont want pathing stuff going into log files...
                        If Mid$(locCode, 1, 1) = "!" Then
                            locCode = ""
                        End If
                        ' Each matched call writes two log entries. addToLogFile gets the IP,
                        ' request and result, and miscLogFile gets only the function name and
                        ' result under sessionKey.
                        addToLogFile("#IP:" & clientIP & " #Req:" & Mid$(reqArray, 1, 1000) & " #Res:" & res, locCode)
                        miscLogFile(reqFunction & " #Res:" & res, sessionKey)
                    End If

                Else    ' used to catch ajax or other url params that are sent in url and have function as first parameter
                    ' Requests without a body can only reach checkconnection, found anywhere in
                    ' the raw URL. The key is the second &-separated segment of the whole URL,
                    ' used as is. So /PeachAPI.aspx?f=checkconnection&ABC passes ABC, and a URL
                    ' without & passes the whole query string. encryptData is still False here, so
                    ' the reply is never encoded.
                    If InStr(LCase(Request.RawUrl), "checkconnection") > 0 Then
                        Dim urlParams As String = Request.RawUrl
                        If InStr(urlParams, "?") > 0 Then
                            urlParams = Request.RawUrl.Split("?")(1)
                        End If
                        If InStr(urlParams, "&") > 0 Then
                            urlParams = Request.RawUrl.Split("&")(1)
                        End If
                        validFunction = True
                        respMsg = checkDBConnection(urlParams)
                        Response.Write(respClean(respMsg, encryptData))
                    End If

                    If Not validFunction Then
                        Response.Write("!Function Not Found... " + apiVersion)
                    End If
                End If
            Else    ' There are no request params detected...
                ' Reached only when Request.Params is empty.
                Response.Write("!Function Not Detected... " + apiVersion)
            End If

        Catch ex As Exception
            ' Any handler exception lands here. When a function was matched, an index error,
            ' usually from reading xmlParams, is reported as too few parameters. This reply
            ' bypasses respClean, so it is not encoded even for an encoded request.
            respMsg = "!" & ex.Message
            If validFunction Then
                If InStr(ex.Message.ToString, "Index was outside the bounds of the array.") > 0 Then
                    respMsg = "!Not enough parameters detected for this function"
                End If
            End If
            Response.Write(respMsg)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the text unchanged unless the request was encoded, in which case it returns the
    ''' encData form carrying the #@! marker.
    ''' </summary>
    Private Function respClean(ByVal strParam As String, ByVal useEncoding As Boolean) As String
        ' when Response.Write, presence of char 34 can break the receiving app
        If useEncoding Then
            strParam = encData(strParam, False)
        End If
        Return strParam
    End Function

    ''' <summary>
    ''' Reversible transform used in both directions of the encoded protocol. The text is reversed,
    ''' then each character at an odd index with a code of 127 or below is shifted up one when
    ''' encoding or down one when decoding. Encoding adds the #@! marker, and decoding first strips
    ''' three characters. Example: abc reverses to cba, index 1 moves from b to c, giving #@!cca;
    ''' decoding strips the marker, reverses to acc and shifts index 1 back, giving abc.
    ''' </summary>
    Private Function encData(ByVal strParam As String, ByVal decodeYN As Boolean) As String
        Dim W As New System.Diagnostics.Stopwatch
        W.Start()

        Dim chartocals0 As Integer = 0
        Dim strCalc As String

        Try
            strCalc = ""
            ' Decoding assumes the caller has already checked for the three-character marker,
            ' since the first three characters are removed unconditionally.
            If decodeYN Then strParam = strParam.Remove(0, 3)
            Dim strOrig As Char() = (Reverse(New String(strParam.ToCharArray())))
            For i As Integer = 0 To strOrig.Length - 1
                chartocals0 = (Asc(strOrig(i)))
                If i Mod 2 = 0 Or chartocals0 > 127 Then
                    If (decodeYN) Then
                        chartocals0 = (Asc(strOrig(i)) - 0)
                    Else
                        chartocals0 = (Asc(strOrig(i)) + 0)
                    End If
                Else
                    If (decodeYN) Then
                        chartocals0 = (Asc(strOrig(i)) - 1)
                    Else
                        chartocals0 = (Asc(strOrig(i)) + 1)
                    End If
                End If
                strOrig(i) = Chr(chartocals0)
            Next
            strCalc = String.Join("", New String() {New String(strOrig)})
            If Not decodeYN Then
                strCalc = "#@!" + strCalc
            End If
            W.Stop()

            Return strCalc
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    Private Function Reverse(ByVal value As String) As String
        Dim charArray As Char() = value.ToCharArray()
        Array.Reverse(charArray)
        Return New String(charArray)
    End Function


    ''' <summary>
    ''' Resolves a key to its database folder for log routing only. It returns DBLcn without
    ''' checking ErrorMsg and without writing the misc log line.
    ''' </summary>
    Private Function justReturnDBLocation(ByVal reqKey As String) As String
        '  simple call to get first parameter of this function... for logging purposes.
        Dim cp As New connectionProfile
        cp = validateDBArray(reqKey, True)
        Return cp.DBLcn
    End Function

    ''' <summary>
    ''' Maps a client key to a database location using PeachAPIConn.txt in the application base
    ''' directory, where each line reads key|folder or key|folder|serverIP. ErrorMsg stays "!"
    ''' unless the key matches a line whose folder contains Pbs.mdb. In that case ErrorMsg is empty
    ''' and DBLcn and ServerIP are filled, so callers test ErrorMsg's first character before using
    ''' the other fields.
    ''' </summary>
    Private Function validateDBArray(ByVal reqKey As String, Optional justReturnDB As Boolean = False) As connectionProfile
        Dim archFile As String = System.AppDomain.CurrentDomain.BaseDirectory() + "PeachAPIConn.txt"
        Dim lsLines As New List(Of String)
        Dim cp As New connectionProfile
        ' Starting as "!" makes every early Return a failure result.
        cp.ErrorMsg = "!"

        Dim dbFolder As String = ""
        Dim serverIP As String = ""

        If reqKey = "" Then
            Return cp
        End If
        If Not System.IO.File.Exists(archFile) Then
            Return cp
        End If

        ' The file is opened with ReadWrite sharing so it can be read while other requests or an
        ' editor have it open.
        Dim fs As System.IO.FileStream = New System.IO.FileStream(archFile, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite)
        Dim sr As System.IO.StreamReader = New System.IO.StreamReader(fs)
        Try
            ' Reading stops once Peek no longer returns a positive character code, which includes
            ' end of file.
            Do While sr.Peek() > 0
                lsLines.Add(sr.ReadLine)
            Loop
        Catch ex As Exception
            Return cp
        End Try
        sr.Close()
        fs.Close()

        Dim sLine As String = ""
        For p As Integer = 0 To lsLines.Count - 1
            ' Lines without | are skipped, so a matched line has at least a folder part at index
            ' 1. Keys compare without case and the first matching line wins. Example: a line
            ' abc|folder|server matches key ABC and yields that folder and server.
            If InStr(lsLines(p), "|") > 0 Then
                Dim lsSplit As String()
                lsSplit = lsLines(p).Split("|")
                If lsSplit.Count > 0 Then     'check on delim found and char position
                    If UCase(lsSplit(0)) = UCase(reqKey) Then
                        ' reqKey takes the file's spelling of the key, so the misc log line
                        ' records it as written there.
                        reqKey = lsSplit(0)
                        dbFolder = lsSplit(1)
                        If lsSplit.Count > 2 Then
                            serverIP = lsSplit(2)   ' an internal ip to direct api calls to a group of db
                        End If
                        Exit For
                    End If
                End If
            End If
        Next

        If dbFolder = "" Then
            Return cp
        End If

        ' The Pbs.mdb check runs against the folder on this machine even when a server address is
        ' set, so keys served remotely still need that folder to be visible here.
        If System.IO.File.Exists(dbFolder & "\Pbs.mdb") Then
            If Not justReturnDB Then
                ' The key and folder are logged under this request's sessionKey, except during the
                ' logging-only lookup.
                miscLogFile(reqKey & "_" & dbFolder, sessionKey)    ' position 0 should be comp code...
            End If
            cp.ErrorMsg = ""
            cp.DBLcn = dbFolder
            cp.ServerIP = serverIP
            Return cp
        End If

        Return cp
    End Function

End Class
