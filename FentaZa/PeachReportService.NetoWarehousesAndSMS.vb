' Connects the report page to a Neto web store and to an SMS gateway, and returns every result as
' text in which a leading "!" marks an error. A Neto warehouse request builds a JSON filter, posts
' it through postNetoWebClientCall and checks the reply for error markers. It then flattens the
' JSON into a DataTable with createDataTableFromJSON, which NetObj converts to the returned
' string. SMS requests go through prs_SMSWebService to the send, price, statistics or balance
' handler. Each handler calls postSMSWebClientCall, turns the reply into an smsResult table and
' converts it the same way. Sending splits recipients into batches of 1000, logs each batch and
' merges the per-batch result tables.
Option Compare Text

Imports System.Web.Script.Serialization
Imports System.Text

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page


#Region "NETO"

    ''' <summary>
    ''' Returns the store's warehouses (ID, reference, name, primary flag) as NetObj output, or "!"
    ''' plus a message. The parameters are action~store~key. Numeric input is first passed through
    ''' GenRpt.alphaX, and other input is split as it stands. The split and the index reads sit
    ''' before the Try, so a string with fewer than three parts raises to the caller instead of
    ''' returning "!".
    ''' </summary>
    Private Function getNetoWareHouses(ByVal params As String) As String
        Dim rtnStr As String = ""
        Dim errMsg As String
        Dim strParams() As String
        Dim prmStr As String = ""
        Dim netoWebStore As String, netoAPIKey As String, netoAction As String
        Dim actionStr As String
        Dim jsonPostData As String
        Dim stt As StringBuilder
        Dim wareHouseDX As String
        Dim errMessage As String
        Dim dt As New DataTable

        If IsNumeric(params) Then
            prmStr = GenRpt.alphaX(params)
        Else
            prmStr = params
        End If

        strParams = prmStr.Split("~")
        netoAction = strParams(0)
        netoWebStore = strParams(1)
        netoAPIKey = strParams(2)

        Try

            actionStr = "GetWarehouse"
            stt = New StringBuilder("")

            stt = New StringBuilder("")
            stt.Append("{")
            stt.Append("'Filter': {")
            stt.Append("'OutputSelector':['WarehouseID','WarehouseReference', 'WarehouseName', 'IsPrimary']")
            stt.Append("}")
            stt.Append("}")

            ' The JSON is written with single quotes inside the VB string and turned into real
            ' double quotes here before posting.
            jsonPostData = stt.ToString.Replace("'", """")

            rtnStr = postNetoWebClientCall(netoWebStore, actionStr, netoAPIKey, jsonPostData)

            ' Neto reports a failed call in the body as "Ack":"Error". The quotes are swapped so
            ' the search text matches the raw JSON. translateNetoErrorMessage tries to pull out
            ' the warning description and falls back to the given text.
            If InStr(rtnStr, "'Ack':'Error'".Replace("'", """"), CompareMethod.Text) > 0 Then
                errMessage = translateNetoErrorMessage(rtnStr, "Error Getting Summary Data from NETO")
                Throw New Exception(errMessage)
            End If

            If InStr(rtnStr, "Invalid API Key", CompareMethod.Text) > 0 Then
                Throw New Exception("Invalid API Key")
            End If

            If InStr(rtnStr, "The remote name could not be resolved", CompareMethod.Text) > 0 Then
                Throw New Exception("The remote name could not be resolved")
            End If

            ' postNetoWebClientCall returns "!" plus the exception message when the HTTP call
            ' itself fails, so this catches transport errors not matched above.
            If Mid(rtnStr, 1, 1) = "!" Then
                Throw New Exception(rtnStr)
            End If

            dt = createDataTableFromJSON(rtnStr)

            ' createDataTableFromJSON reports parse failures through the table name rather than by
            ' throwing, so the name must be checked here.
            If Mid(dt.TableName, 1, 1) = "!" Then
                Throw New Exception(dt.TableName)
            End If

            wareHouseDX = NetObj.CreateDXFromDataTable(dt, 0)

            rtnStr = wareHouseDX

        Catch ex As Exception
            ' Every "!" is stripped from the message before one is prefixed, so callers testing
            ' the first character see a single marker. For example, a thrown "!Timeout" comes back
            ' as "!Timeout", not "!!Timeout".
            rtnStr = "!" & ex.Message.Replace("!", "")
        End Try

        Return rtnStr
    End Function

    ''' <summary>
    ''' Turns backslashes, CR and LF into spaces, and single and double quotes into Chr(160), so the
    ''' value cannot break quoted text it is embedded in. It then replaces each entry of exLst with
    ''' a space. Empty entries are skipped because String.Replace throws ArgumentException for an
    ''' empty search value.
    ''' </summary>
    Private Function cleanNetoValue(ByVal str As String, ByVal exLst As List(Of String)) As String
        Dim iex As Integer
        str = str.Replace("\", " ").Replace(""""c, Chr(160)).Replace("'", Chr(160)).Replace(vbLf, " ").Replace(vbCr, " ")
        For iex = 0 To exLst.Count - 1
            If exLst(iex) > "" Then
                str = str.Replace(exLst(iex), " ")
            Else
            End If
        Next
        Return str
    End Function

    ''' <summary>
    ''' Reads Messages → Warning → Description from a Neto JSON reply. The parameters are untyped,
    ''' so this lookup is late-bound. Any missing level, unexpected shape or parse error falls back
    ''' to defaultErrorMessage.
    ''' </summary>
    Private Function translateNetoErrorMessage(ByVal strJSON, ByVal defaultErrorMessage) As String
        Dim errorMessage As String = defaultErrorMessage
        Dim jsonDictionary As Dictionary(Of String, Object)
        Dim jsonSerializer As JavaScriptSerializer
        Dim ex As Exception

        Try

            jsonSerializer = New JavaScriptSerializer()
            jsonDictionary = jsonSerializer.Deserialize(Of Dictionary(Of String, Object))(strJSON)


            errorMessage = jsonDictionary.Item(("Messages"))("Warning")("Description")

        Catch ex
            errorMessage = defaultErrorMessage

        End Try

        Return errorMessage

    End Function

    ''' <summary>
    ''' Uses the first top-level key as the table name and expects its value to be a list of
    ''' objects, one row each. String properties become lowercase-named columns. An array-of-objects
    ''' property is flattened: each inner key becomes a column, and repeated values are joined with
    ''' "^". Example: {"W":[{"ID":"1","S":[{"Qty":"5"},{"Qty":"3"}]}]} gives table "W", columns id
    ''' and qty, and one row with id "1" and qty "5^3". Other value types are ignored. On failure
    ''' the table name becomes "!" plus the message.
    ''' </summary>
    Private Function createDataTableFromJSON(ByVal dxresult As String)
        Dim ds As New DataTable
        Dim dr As DataRow

        Dim rowcount As Integer
        Dim jsonSerializer As JavaScriptSerializer
        Dim jsonDictionary As Dictionary(Of String, Object)

        Dim count As Integer
        Dim keys As String, key As String
        Dim value As Object
        Dim strValue As String
        Dim count2 As Integer
        Dim arrayValList As List(Of String)
        Dim iarray As Integer
        Dim k3 As String
        Dim v3 As Object
        Dim strValue2 As String
        Dim ex As Exception

        Try

            jsonSerializer = New JavaScriptSerializer()
            ' Raises the serializer's default length limit so large store responses still
            ' deserialise.
            jsonSerializer.MaxJsonLength = 999999999

            jsonDictionary = jsonSerializer.Deserialize(Of Dictionary(Of String, Object))(dxresult)

            keys = jsonDictionary.Keys(0)
            ' Late-bound Count works for both the list case and the single-object case checked
            ' next.
            count = jsonDictionary(keys).count

            rowcount = 0

            ' A single object instead of a list yields one blank row with no columns, and the
            ' table name is left unset.
            If InStr(jsonDictionary(keys).GetType().name, "Dictionary", CompareMethod.Text) > 0 Then
                dr = ds.NewRow
                ds.Rows.Add(dr)
                Return ds
            End If

            For rowcount = 0 To count - 1

                dr = ds.NewRow
                For Each value In jsonDictionary(keys)(rowcount)

                    key = value.Key
                    strValue = ""
                    If value.Value.GetType.Name = "String" Then
                        strValue = value.Value
                        ' Keys containing "date" whose text parses as a date, under the current
                        ' culture, are rewritten as dd/MM/yyyy.
                        If InStr(LCase(key), "date", CompareMethod.Text) > 0 Then
                            If IsDate(strValue) Then
                                strValue = Format(CDate(strValue), "dd/MM/yyyy")
                            End If

                        End If

                        ' Columns are created with lowercase names but filled with the original
                        ' key. DataTable column lookup falls back to a case-insensitive match, so
                        ' "WarehouseID" still finds "warehouseid".
                        If ds.Columns.Contains(LCase(key)) = False Then
                            ds.Columns.Add(LCase(key))
                        End If

                        dr.Item(key) = strValue

                    ElseIf value.Value.GetType.Name = "ArrayList" Then
                        ' Re-reads the same array that value.Value holds, to get its element
                        ' count.
                        count2 = jsonDictionary(keys)(rowcount)(key).count
                        arrayValList = New List(Of String)
                        For iarray = 0 To count2 - 1
                            For Each v3 In jsonDictionary(keys)(rowcount)(key)(iarray)
                                k3 = v3.Key
                                ' A "^" inside a value becomes "-" so that "^" stays unambiguous
                                ' as the joiner. The late-bound Replace requires each inner value
                                ' to be a string.
                                strValue2 = v3.Value.replace("^", "-")
                                If ds.Columns.Contains(LCase(k3)) = False Then
                                    ds.Columns.Add(LCase(k3))
                                End If

                                ' The separator is added only when the cell already holds text.
                                ' The first value goes in bare, and later ones are appended after
                                ' "^".
                                If Trim(dr.Item(k3) & "") > "" Then
                                    dr.Item(k3) &= "^"
                                End If

                                dr.Item(k3) = Trim((dr.Item(k3) & "")) & strValue2

                            Next
                        Next
                    End If

                Next
                ' The row is added even when the object had no string or array properties, keeping
                ' row count equal to the list length.
                ds.Rows.Add(dr)
            Next

            ds.TableName = keys

        Catch ex
            ds.TableName = "!" & ex.Message
        End Try

        Return ds
    End Function

    Private Function postNetoWebClientCall(ByVal netoWebStore As String, ByVal netoAction As String, ByVal netoAPIKey As String, ByVal params As String) As String
        Dim rtnStr As String
        Try

            Dim uri As String = "http://" & netoWebStore & "/do/WS/NetoAPI"
            Dim responseData As String = ""

            Dim bytes As Byte()

            Using wClient As System.Net.WebClient = New System.Net.WebClient
                wClient.Proxy = Nothing

                wClient.Headers.Add("Content-Type", "application/json")
                wClient.Headers.Add("NETOAPI_ACTION", netoAction)
                wClient.Headers.Add("NETOAPI_KEY", netoAPIKey)
                wClient.Headers.Add("Accept", "application/json")

                bytes = System.Text.Encoding.ASCII.GetBytes(params)

                Dim Result As Byte() = wClient.UploadData(New Uri(uri), "POST", bytes)
                responseData = System.Text.Encoding.UTF8.GetString(Result)

                rtnStr = responseData

            End Using

        Catch ex As Exception
            rtnStr = "!" & ex.Message
        End Try

        Return rtnStr
    End Function

#End Region
#Region "SMS"

    ''' <summary>
    ''' Dispatches on the lowercased first "~" field of the decoded parameters. Each handler
    ''' receives the original encoded string and decodes it again. "getprice" reuses the send path
    ''' with the price flag, and an unrecognised action returns an empty string. Exceptions thrown
    ''' by the statistics and balance handlers are caught here and returned with "!".
    ''' </summary>
    Public Function prs_SMSWebService(ByVal params As String) As String
        Dim rtnStr As String
        Dim prmsKey() As String
        Dim actionStr As String
        Dim smsResultStr As String

        Try

            prmsKey = GenRpt.alphaX(params).Split("~")
            actionStr = LCase(prmsKey(0))

            smsResultStr = ""
            If actionStr = "getstats" Then
                smsResultStr = smsGetStats(params)
            ElseIf actionStr = "sendsms" Then
                smsResultStr = smsSendMessage(params)
            ElseIf actionStr = "getprice" Then
                smsResultStr = smsSendMessage(params, True)
            ElseIf actionStr = "getbalance" Then
                smsResultStr = smsGetAccountInfo(params)
            Else
            End If

            rtnStr = smsResultStr

        Catch ex As Exception
            rtnStr = "!" & ex.Message

        End Try

        Return rtnStr

    End Function

    ''' <summary>
    ''' Sends one message to many recipients, or only prices it when getPriceOnlyYN is True. Decoded
    ''' fields are: 1 credentials, 2 id, 3 key, 4 recipients, 5 log name (replaced before use), 6
    ''' reply number, 7 message, 9 remote storage code, 10 custom string. Recipients may be
    ''' separated by commas or semicolons. The result is a NetObj-converted DataSet holding the
    ''' merged per-batch results, or "!" plus a message.
    ''' </summary>
    Private Function smsSendMessage(ByVal params As String, Optional ByVal getPriceOnlyYN As Boolean = False) As String
        Dim rtnStr As String
        Dim rtnString1 As String = ""
        Dim strResults As String
        Dim prmStr As String = GenRpt.alphaX(params)
        Dim prmString2() As String = prmStr.Split("~")
        Dim apiId As String
        Dim apiKey As String
        Dim apiCredentials As String
        Dim recNumsCSV As String
        Dim msgRplyNum As String
        Dim msgt As String
        Dim smsLogFile As String
        Dim remoteStorageCode As String
        Dim custString As String
        Dim jsonPostStr As String

        Dim dx As String
        Dim ds As DataSet
        Dim dt As DataTable
        Dim smsResultTable As DataTable
        Dim smsResultObj As smsResult
        Dim count As Integer
        Dim startIDX As Integer
        Dim maxRecordLoop As Integer
        Dim tloop As Integer
        Dim tloopcount As Integer
        Dim recipientsCsvTXT As String
        Dim recNumList As List(Of String)
        Dim recNumListEntry As List(Of String)
        Dim reqHdr As String
        Dim reqTime As String
        Dim reqLog As List(Of String)
        Dim reqLogList As List(Of String)

        ' These index reads are outside the Try, so fewer than eleven fields raises to
        ' prs_SMSWebService, which returns "!" plus the message.
        apiCredentials = prmString2(1)
        apiId = prmString2(2)
        apiKey = prmString2(3)

        recNumsCSV = prmString2(4)
        smsLogFile = prmString2(5)
        msgRplyNum = prmString2(6)
        msgt = prmString2(7)
        remoteStorageCode = prmString2(9)
        custString = prmString2(10)

        ds = New DataSet

        Try

            recNumList = New List(Of String)

            recNumList.AddRange(cleanSMSSpecChars(recNumsCSV).Replace(",", ";").Split(";"))

            maxRecordLoop = 1000

            ' Counts the batches needed. For example, 2,500 recipients give 2.5, rounded up to 3
            ' batches covering indexes 0–999, 1000–1999 and 2000–2499.
            tloopcount = Math.Ceiling(recNumList.Count / maxRecordLoop)

            tloop = 0

            startIDX = 0
            For tloop = 0 To tloopcount - 1
                recNumListEntry = New List(Of String)
                ' startIDX carries over between batches. Each pass stops when it reaches the next
                ' multiple of 1000 or the end of the list.
                For idx = startIDX To recNumList.Count - 1
                    recNumListEntry.Add(recNumList(idx))
                    startIDX = startIDX + 1
                    If startIDX >= (tloop + 1) * maxRecordLoop Then
                        Exit For
                    End If
                Next

                recipientsCsvTXT = String.Join(";", recNumListEntry)

                reqLogList = New List(Of String)
                reqLogList.AddRange(("ReqTime|User|SendTo|From|Message|RespTime|Response result").Split("|"))

                reqLog = New List(Of String)
                ' Log fields are collected in the same order as the header in reqLogList. The
                ' reply number is logged before the placeholder check below.
                reqLog.Add("# Request >> " & Format(Now, "dd/MM/yyyy hh:mm:ss tt"))
                reqLog.Add(custString & ":" & apiId)
                reqLog.Add(recipientsCsvTXT)
                reqLog.Add(msgRplyNum)

                ' "REPLY-NUM" is a placeholder meaning no sender number. Clearing it here also
                ' changes what later batches log.
                If UCase(msgRplyNum) = "REPLY-NUM" Then
                    msgRplyNum = ""
                End If

                If InStr(msgt, "{SxH}:", CompareMethod.Text) > 0 Then
                    msgt = msgt.Replace("{SxH}:", "")

                    Dim b64 As String = msgt
                    Dim txtstring As String = ""

                    Dim utf8DecodedString() As Byte = Convert.FromBase64String(b64)
                    txtstring = System.Text.Encoding.ASCII.GetString(utf8DecodedString)
                    txtstring = txtstring.Replace("%u", "\u")
                    txtstring = System.Web.HttpUtility.UrlDecode(txtstring)
                    msgt = txtstring

                Else

                End If

                reqLog.Add(msgt.Replace(vbNewLine, " ").Replace(vbLf, " ").Replace(vbCr, " "))

                Dim actionStr As String = "/sms/send"
                If getPriceOnlyYN Then
                    actionStr = "/sms/price"
                End If

                Dim actionVerb As String = "POST"
                recNumListEntry = New List(Of String)
                ' Re-splits the joined batch. Blank entries, such as those left by a trailing
                ' separator, are skipped in the loop below.
                recNumListEntry.AddRange(cleanSMSSpecChars(recipientsCsvTXT).Replace(",", ";").Split(";"))

                Dim stt As New StringBuilder("")
                stt = New StringBuilder("")
                stt.Append("{")
                stt.Append("`messages`:[")
                For idx = 0 To recNumListEntry.Count - 1
                    If recNumListEntry(idx).Trim > "" Then
                        ' A comma is added before each message object except the first one after
                        ' "[".
                        If stt.Chars(stt.Length - 1) <> "["c Then
                            stt.Append(",")
                        End If
                        stt.Append("{")
                        ' Backticks stand in for JSON quotes while building. Real backticks in the
                        ' content were already moved to Chr(186) by cleanSMSSpecChars. The body
                        ' and custom string are also JSON-escaped, but the recipient is inserted
                        ' as it is.
                        stt.Append("`body`: `" & escapeSMSJsonText(cleanSMSSpecChars(msgt)) & "`,")
                        stt.Append("`to`: `" & recNumListEntry(idx) & "`,")
                        stt.Append("`from`: `" & cleanSMSSpecChars(msgRplyNum) & "`,")
                        stt.Append("`custom_string`: `" & escapeSMSJsonText(cleanSMSSpecChars(custString)) & "`")
                        stt.Append("}")
                    End If
                Next
                stt.Append("]")
                stt.Append("}")
                ' The order matters here. Backtick quotes become double quotes first, and only
                ' then are the Chr(186) placeholders restored to real backticks, so content
                ' backticks are not turned into quotes.
                jsonPostStr = replaceSMSSpecChars(stt.ToString.Replace("`", """"))
                ' Raw line breaks are written into the JSON as literal "\n\r" escape sequences.
                jsonPostStr = jsonPostStr.Replace(vbNewLine, "\n\r").Replace(vbLf, "\n\r").Replace(vbCr, "\n\r")

                rtnString1 = postSMSWebClientCall(apiCredentials, apiId, apiKey, actionStr, actionVerb, jsonPostStr)
                reqLog.Add("# Response >> " & Format(Now, "dd/MM/yyyy hh:mm:ss tt"))
                reqLog.Add(rtnString1.Replace(vbNewLine, " ").Replace(vbLf, " ").Replace(vbCr, " "))

                ' Price checks are not logged. Sends are logged before the reply is checked, so
                ' failed batches are recorded too. The log file is named monthly as
                ' SMS_yyyyMMM.log, using the month abbreviation.
                If Not getPriceOnlyYN Then

                    reqHdr = String.Join("|", reqLogList)
                    reqTime = String.Join("|", reqLog)

                    smsLogFile = "SMS_" & Format(Now, "yyyyMMM") & ".log"

                    strResults = ""
                    ' With no remote storage code, the entry goes to the local Logs\SMS folder.
                    ' Otherwise it goes to updateRemoteLogFile under ./Logs/SMS.
                    If remoteStorageCode = "" Then
                        strResults = addToSMSLogFile(reqHdr, reqTime, smsLogFile)
                    Else
                        strResults = updateRemoteLogFile(remoteStorageCode, "./Logs/SMS", smsLogFile, reqHdr, reqTime)
                    End If
                End If

                If Mid(rtnString1, 1, 1) = "!" Then
                    ' Any "!" reply containing "401" is reported as a credentials failure.
                    If InStr(rtnString1, "401", CompareMethod.Text) <> 0 Then
                        Throw New Exception("Invalid API Credentials...")
                    End If

                    If InStr(rtnString1, "The remote name could not be resolved", CompareMethod.Text) > 0 Then
                        Throw New Exception("The remote name could not be resolved")
                    End If

                    ' Throwing here abandons the remaining batches, but earlier batches have
                    ' already been sent.
                    Throw New Exception(rtnString1)
                End If

                smsResultObj = New smsResult
                smsResultObj = translateSMSMessage(rtnString1)
                smsResultTable = New DataTable
                smsResultTable = smsResultObj.createDataTablefromSmsResult()

                ' Batch result tables with the same name are merged, so the returned DataSet holds
                ' one table per result type across all batches.
                If Not ds.Tables.Contains(smsResultTable.TableName) Then
                    ds.Tables.Add(smsResultTable)
                Else
                    ds.Tables(smsResultTable.TableName).Merge(smsResultTable)
                End If

            Next

            dx = NetObj.CreateDXFromDataSet(ds)

            rtnStr = dx

        Catch ex As Exception
            rtnStr = "!" & ex.Message.Replace("!", "")
        End Try

        Return rtnStr

    End Function

    ''' <summary>
    ''' Issues a GET to /statistics/sms with no body and returns the converted smsResult table.
    ''' Failures are thrown rather than returned, and prs_SMSWebService catches them. DefaultMsg
    ''' carries the raw reply into the result object.
    ''' </summary>
    Private Function smsGetStats(ByVal params As String) As String
        Dim rtnString1 As String = ""
        Dim strParams() As String
        Dim prmStr As String = GenRpt.alphaX(params)

        Dim apiCredentials As String
        Dim apiId As String
        Dim apiKey As String
        Dim actionStr As String
        Dim actionVerb As String
        Dim blankData As String

        Dim smsResultObj As smsResult

        Dim smsResultTable As DataTable
        Dim rtnString2 As String

        strParams = prmStr.Split("~")
        apiCredentials = strParams(1)
        apiId = strParams(2)
        apiKey = strParams(3)

        actionStr = "/statistics/sms"
        actionVerb = "GET"

        blankData = ""

        rtnString1 = postSMSWebClientCall(apiCredentials, apiId, apiKey, actionStr, actionVerb, blankData)

        If Mid(rtnString1, 1, 1) = "!" Then
            If InStr(rtnString1, "401", CompareMethod.Text) <> 0 Then
                Throw New Exception("Invalid API Credentials...")
            End If

            If InStr(rtnString1, "The remote name could not be resolved", CompareMethod.Text) > 0 Then
                Throw New Exception("The remote name could not be resolved")
            End If

            Throw New Exception(rtnString1)
        End If

        smsResultObj = New smsResult
        smsResultObj = translateSMSMessage(rtnString1)
        smsResultObj.DefaultMsg = rtnString1
        smsResultTable = New DataTable
        smsResultTable = smsResultObj.createDataTablefromSmsResult()

        rtnString2 = NetObj.CreateDXFromDataTable(smsResultTable, 0)

        Return rtnString2
    End Function

    ''' <summary>
    ''' Same flow as smsGetStats, but for a GET to /account, which returns the balance or account
    ''' details as a converted smsResult table.
    ''' </summary>
    Private Function smsGetAccountInfo(ByVal params As String) As String
        Dim rtnString1 As String = ""
        Dim strParams() As String
        Dim prmStr As String = GenRpt.alphaX(params)

        Dim apiCredentials As String
        Dim apiId As String
        Dim apiKey As String
        Dim actionStr As String
        Dim actionVerb As String
        Dim blankData As String

        Dim smsResultObj As smsResult

        Dim smsResultTable As DataTable
        Dim rtnString2 As String

        strParams = prmStr.Split("~")
        apiCredentials = strParams(1)
        apiId = strParams(2)
        apiKey = strParams(3)

        actionStr = "/account"
        actionVerb = "GET"

        blankData = ""

        rtnString1 = postSMSWebClientCall(apiCredentials, apiId, apiKey, actionStr, actionVerb, blankData)

        If Mid(rtnString1, 1, 1) = "!" Then
            If InStr(rtnString1, "401", CompareMethod.Text) <> 0 Then
                Throw New Exception("Invalid API Credentials...")
            End If

            If InStr(rtnString1, "The remote name could not be resolved", CompareMethod.Text) > 0 Then
                Throw New Exception("The remote name could not be resolved")
            End If

            Throw New Exception(rtnString1)
        End If

        smsResultObj = New smsResult
        smsResultObj = translateSMSMessage(rtnString1)
        smsResultObj.DefaultMsg = rtnString1
        smsResultTable = New DataTable
        smsResultTable = smsResultObj.createDataTablefromSmsResult()

        rtnString2 = NetObj.CreateDXFromDataTable(smsResultTable, 0)

        Return rtnString2

    End Function

    ''' <summary>
    ''' Moves backticks to Chr(186) so they are not mistaken for the backtick quoting used while
    ''' building JSON. replaceSMSSpecChars reverses this, and would also turn any original Chr(186)
    ''' into a backtick.
    ''' </summary>
    Private Function cleanSMSSpecChars(ByVal str As String) As String
        Return str.Replace("`", Chr(186))
    End Function

    Private Function replaceSMSSpecChars(ByVal str As String) As String
        Return str.Replace(Chr(186), "`")
    End Function

    Private Function escapeSMSJsonText(ByVal str As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(str, "\\(?!u[0-9a-fA-F]{4})", "\\").Replace("""", "\""")
    End Function

#End Region

End Class
