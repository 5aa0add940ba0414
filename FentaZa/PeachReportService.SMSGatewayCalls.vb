Option Compare Text

Imports System
Imports System.Collections
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel.DataAnnotations
Imports System.IO
Imports System.Text
Imports System.Web.UI
Imports System.Net
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Turns a gateway JSON reply into an smsResult that holds the raw codes, price and balance,
    ''' plus readable texts for the HTTP and response codes. If the JSON fails to parse or a key is
    ''' missing, the first Try stops there, and every field it has not filled yet stays an empty
    ''' string. The result is still built and returned.
    ''' </summary>
    Private Function translateSMSMessage(ByVal smsMsgCode As String) As smsResult
        Dim CarrierCode As String = ""
        Dim HttpCode As String = ""
        Dim RespCode As String = ""
        Dim totalPrice As String = ""
        Dim accBalanceTotal As String = ""
        Try
            Dim CarrierStatusList As New List(Of String)
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()
            Dim obj As Dictionary(Of String, Object) = js.Deserialize(Of Dictionary(Of String, Object))(smsMsgCode)
            ' The substring checks only test the raw text, so a word such as "data" found anywhere
            ' in the reply counts. If the key is really absent, the dictionary lookup throws and
            ' the Catch ends the parsing.
            If InStr(smsMsgCode, "http_code") > 0 Then
                ' A numeric JSON value is turned into its string form on assignment, so a reply of
                ' {"http_code":200} gives HttpCode "200", which later matches the first entry of
                ' array_code.
                HttpCode = obj("http_code")
            End If
            If InStr(smsMsgCode, "response_code") > 0 Then
                RespCode = obj("response_code")
            End If
            If InStr(smsMsgCode, "data") > 0 And InStr(smsMsgCode, "messages") > 0 And InStr(smsMsgCode, "status") > 0 Then
                ' Each message entry becomes "to:status". With two messages this gives a
                ' CarrierCode such as "to1:SUCCESS|to2:INVALID_RECIPIENT", and with no messages it
                ' gives an empty string.
                For Each msg As Object In (obj("data")("messages"))
                    CarrierStatusList.Add(msg("to") & ":" & msg("status"))
                Next
                CarrierCode = String.Join("|", CarrierStatusList)
            End If

            If InStr(smsMsgCode, "data") > 0 And InStr(smsMsgCode, "total_price") > 0 Then
                totalPrice = obj("data")("total_price")
            End If

            If InStr(smsMsgCode, "data") > 0 And InStr(smsMsgCode, "balance") > 0 Then
                accBalanceTotal = obj("data")("balance")
            End If
        Catch ex As Exception

        End Try

        ' array_code and array_msg_code are parallel lists: the code at index i is explained by
        ' the text at the same index in array_msg_code. Any code added or removed here must be
        ' added or removed at the same position in both lists.
        Dim array_code As New List(Of String)
        array_code.Add("200")
        array_code.Add("400")
        array_code.Add("401")
        array_code.Add("403")
        array_code.Add("404")
        array_code.Add("405")
        array_code.Add("429")
        array_code.Add("500")
        array_code.Add("SUCCESS")
        array_code.Add("MISSING_CREDENTIALS")
        array_code.Add("ACCOUNT_NOT_ACTIVATED")
        array_code.Add("INVALID_RECIPIENT")
        array_code.Add("THROTTLED")
        array_code.Add("INVALID_SENDER_ID")
        array_code.Add("INSUFFICIENT_CREDIT")
        array_code.Add("INVALID_CREDENTIALS")
        array_code.Add("ALREADY_EXISTS")
        array_code.Add("EMPTY_MESSAGE")
        array_code.Add("TOO_MANY_RECIPIENTS")
        array_code.Add("MISSING_REQUIRED_FIELDS")
        array_code.Add("INVALID_SCHEDULE")
        array_code.Add("NOT_ENOUGH_PERMISSION_TO_LIST_ID")
        array_code.Add("INTERNAL_ERROR")
        array_code.Add("INVALID_LANG")
        array_code.Add("INVALID_VOICE")
        array_code.Add("SUBJECT_REQUIRED")
        array_code.Add("INVALID_MEDIA_FILE")
        array_code.Add("SOMETHING_IS_WRONG")
        ' Texts that start with "!" mark failures. Only the entries for "200" and "SUCCESS" have
        ' no "!". The web client helpers below use the same "!" prefix for exceptions, so callers
        ' can test the first character.
        Dim array_msg_code As New List(Of String)
        array_msg_code.Add("Completed Successfully.")
        array_msg_code.Add("!The request was invalid or cannot be otherwise served. An accompanying error message will explain further.")
        array_msg_code.Add("!Authentication credentials were missing or incorrect.")
        array_msg_code.Add("!The request is understood, but it has been refused or access is not allowed. An accompanying error message will explain why.")
        array_msg_code.Add("!The URI requested is invalid or the resource requested does not exists.")
        array_msg_code.Add("!Method doesn't exist or is not allowed.")
        array_msg_code.Add("!Rate Limit Exceeded. Returned when a request cannot be served due to the application’s rate limit having been exhausted for the resource. See Rate Limiting.")
        array_msg_code.Add("!Something is broken")
        array_msg_code.Add("Message added to queue OK. Use delivery reports to get an update on the delivery status.")
        array_msg_code.Add("!Not enough information has been supplied for authentication. Please ensure that your Username and Unique Key are supplied in your request.")
        array_msg_code.Add("!Your account has not been activated.")
        array_msg_code.Add("!The destination mobile number is invalid.")
        array_msg_code.Add("!Identical message body recently sent to the same recipient. Please try again in a few seconds.")
        array_msg_code.Add("!Invalid Sender ID. Please ensure Sender ID is no longer than 11 characters (if alphanumeric), and contains no spaces.")
        array_msg_code.Add("!You have reached the end of your message credits. You will need to purchase more message credits.")
        array_msg_code.Add("!Your Username or Unique Key is incorrect.")
        array_msg_code.Add("!The resource you're trying to add already exists.")
        array_msg_code.Add("!Message is empty.")
        array_msg_code.Add("!Too many recipients.")
        array_msg_code.Add("!Some required fields are missing.")
        array_msg_code.Add("!The schedule specified is invalid. Use a unix timestamp e.g. 1429170372.")
        array_msg_code.Add("!Don't have enough privilege to access or send to a list_id.")
        array_msg_code.Add("!Internal error.")
        array_msg_code.Add("!An invalid language option has been provided.")
        array_msg_code.Add("!An invalid voice (gender) option has been provided.")
        array_msg_code.Add("!Usually happens when MMS Subject is empty.")
        array_msg_code.Add("!Usually MMS media file is invalid file.")
        array_msg_code.Add("!Generic Error happened.")
        Dim result As New smsResult
        result.DefaultMsg = ""
        Try

            Dim lgaNo As String = ""
            Dim lgaDisplay As String = ""
            ' The raw values are copied over even when no readable text is found, so an unknown
            ' code still reaches the caller unchanged.
            result.CarrierCodeRaw = CarrierCode
            result.HttpCodeRaw = HttpCode
            result.RespCodeRaw = RespCode
            result.TotalPrice = totalPrice
            result.AccBalance = accBalanceTotal

            ' IndexOf uses exact, case-sensitive matching. For example, RespCode
            ' "INVALID_RECIPIENT" is at index 11, which gives "!The destination mobile number is
            ' invalid." An empty or unknown code leaves HttpCodeClean or RespCodeClean unset.
            If array_code.IndexOf(HttpCode) > -1 Then
                result.HttpCodeClean = array_msg_code(array_code.IndexOf(HttpCode))
            End If

            If array_code.IndexOf(RespCode) > -1 Then
                result.RespCodeClean = array_msg_code(array_code.IndexOf(RespCode))
            End If


        Catch ex As Exception
            Dim msg As String = ex.Message
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Sends one request to the gateway and returns the response body as a string. On any failure
    ''' it returns "!" followed by the exception message instead of throwing. Its output is the kind
    ''' of JSON text that translateSMSMessage reads.
    ''' </summary>
    Private Function postSMSWebClientCall(ByVal smsAPIUrl As String, ByVal user As String, ByVal pwd As String, ByVal smsAction As String, ByVal webMethod As String, ByVal params As String) As String
        Try
            ' A failed check jumps to the Catch below. For example, an empty user returns
            ' "!Username Empty".
            If smsAPIUrl = "" Then Throw New Exception("URL Empty")
            If user = "" Then Throw New Exception("Username Empty")
            If pwd = "" Then Throw New Exception("Password Empty")
            If webMethod = "" Then Throw New Exception("Method Empty")
            ' Builds the standard HTTP basic authentication value by Base64-encoding "user:pwd" as
            ' UTF-8 bytes.
            Dim headerBasic As String = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(user & ":" & pwd))
            ' The base URL and the action are joined with no separator, so one of them must supply
            ' the slash between them.
            Dim strURL As String = smsAPIUrl & smsAction
            Dim resultString As String = ""

            Using client As WebClient = New WebClient
                client.Proxy = Nothing
                client.Headers.Add("Accept-Encoding", "identity")
                client.Headers.Add("Host", "rest.clicksend.com")
                client.Headers.Add("Cache-Control", "no-cache")
                client.Headers.Add("Accept", "*/*")
                client.Headers.Add("Authorization", headerBasic)
                client.Headers.Add("Content-Type", "application/json")
                ' Only "GET" is sent with DownloadString and no body. Every other webMethod value
                ' is sent as a POST with params as the JSON body.
                If UCase(webMethod) = "GET" Then
                    resultString = client.DownloadString(strURL)
                Else
                    ' The JSON body is sent as UTF-8, and the reply is read as UTF-8.
                    Dim requestHTML As Byte() = Encoding.UTF8.GetBytes(params)
                    Dim responseHTML As Byte() = client.UploadData(New Uri(strURL), "POST", requestHTML)
                    resultString = Encoding.UTF8.GetString(responseHTML)
                End If

                Return resultString
            End Using


        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Asks a remote server to append one delimited record to a log file, sending the request as a
    ''' form-encoded POST. It returns the server's reply, or "!" followed by the exception message
    ''' on failure.
    ''' </summary>
    Public Function updateRemoteLogFile(ByVal serverIP As String, ByVal RemoteLogFolder As String, ByVal RemoteFileName As String, ByVal strHeader As String, ByVal strDetails As String) As String
        ' Only strDetails gets these substitutions. Replacing "&" keeps the details from splitting
        ' into extra form fields, and "<" is replaced with a backtick. The folder, file name and
        ' header are inserted as they are.
        strDetails = strDetails.Replace("&", "^").Replace("<", "`")
        ' Concatenating the Boolean writes it as "True", so the form always carries appendyn=True.
        Dim params As Object = "f=updateFileDataDelimited&lcn=" & RemoteLogFolder & "&fle=" & RemoteFileName & "&header=" & strHeader & "&details=" & strDetails & "&appendyn=" & True
        ' The target is whatever setProtocol returns for serverIP, followed by this fixed page
        ' path.
        Dim remoteServerURL As String = setProtocol(serverIP) & "/peachonline/peachonlineserver.aspx"
        Dim resultString As String = ""
        Try
            Using client As WebClient = New WebClient
                client.Proxy = Nothing
                client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                ' The form string is sent as ASCII bytes, matching the Content-Type set just
                ' above. The reply is decoded as UTF-8.
                Dim requestHTML As Byte() = Encoding.ASCII.GetBytes(params)
                Dim responseHTML As Byte() = client.UploadData(New Uri(remoteServerURL), "POST", requestHTML)
                resultString = Encoding.UTF8.GetString(responseHTML)
                Return resultString
            End Using
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

End Class
