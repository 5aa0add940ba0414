' Builds bank payment export files and supplies small helpers for passwords, web downloads, value
' coercion and DataTable column retyping. prs_generateABAExport reads header settings from the
' GLInfo table through NetObj.GetServerData. It turns caller-supplied pay schedule text into rows
' and writes one fixed-width 120-character line per record: a type 0 header, type 1 detail lines
' and a type 7 total. A failure is reported as a string that starts with "!", and prs_getWebData
' follows the same convention, so callers test the first character rather than catching
' exceptions.
Option Compare Text
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System
Imports System.Security
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Collections.Generic
Imports PeachOnlineServer
Imports System.Drawing.Printing
Imports System.Data.OleDb
Imports System.IO.Compression
Imports System.Xml.Serialization
Imports System.Web.Script.Serialization

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    Public Function prs_generateABAExport(ByVal params() As String, Optional ByVal exportFolder As String = "") As String
        Dim result As String
        Dim DateCreated, ReMitter, UserName As String
        Dim ABA1User, TotalAmount As String

        Dim oDS As DataSet
        Dim Record0, Record1 As DataRow
        Dim UserNo As String
        Dim Directcredit As Boolean
        Dim AccNumber, DestBSB, DestAmount, DestPayee, DestChequeNo As String
        Dim ABABankName18 As String
        Dim FileName, FullFileName As String
        Dim g_SearchPhrase, SQL As String
        Dim i_Int As Integer
        Dim ABA1Count As String

        ' params(1) through params(7) are read by position; params(4) must convert to Boolean, for
        ' example "True" or "False", or the conversion throws before the Try block.
        g_SearchPhrase = params(1)
        DateCreated = params(2)
        TotalAmount = params(3)
        Directcredit = params(4)
        FileName = params(5)
        UserNo = params(6)
        ABA1User = params(7)

        If params.Length > 8 Then exportFolder = params(8)
        If exportFolder = "" Then exportFolder = AppDomain.CurrentDomain.BaseDirectory
        If Right(exportFolder, 1) <> "\" Then exportFolder &= "\"

        ' Caret-escaped sequences in the schedule text are rewritten into their tilde forms before
        ' NetObj.CreateDataTableFromDX parses it into the pay schedule table.
        g_SearchPhrase = g_SearchPhrase.Replace("^~", "~~")
        g_SearchPhrase = g_SearchPhrase.Replace("^_", "~_")
        g_SearchPhrase = g_SearchPhrase.Replace("^|", "~|")
        Dim payScheduleDT As DataTable = New DataTable()
        payScheduleDT = NetObj.CreateDataTableFromDX(g_SearchPhrase)

        Try
            oDS = New DataSet
            SQL = "Select ABADescription, ABABankcode, ABABank, ABABranch,ABAUserID, ABAUserName, ABARemitter from GLInfo"
            Dim script As String = "f=getpbsdatadx&sql=" & SQL & "&lcn=" & ABA1User & "&db=pbs.mdb&maxrec=&typData=true&serverIP="
            oDS = NetObj.GetServerData(UserNo, script)

            ' A server reply whose DataSetName starts with "!" carries an error message, which is
            ' returned unchanged as the result.
            If Mid(oDS.DataSetName, 1, 1) = "!" Then
                result = oDS.DataSetName
                Exit Try
            End If

            ' Only the first GLInfo row is used, for all header and remitter fields; an empty
            ' table throws here and comes back as "!" plus the message.
            Record0 = oDS.Tables(0).Rows(0)

            ' A name without ".aba" or shorter than 5 characters is rebuilt from the date:
            ' dd/mm/yyyy loses its slashes to become ddmmyyyy, then characters 1-4 and 7-8 give
            ' ddmmyy.aba.
            If InStr(LCase(FileName), ".aba") = 0 Or Len(FileName) < 5 Then
                FileName = DateCreated.Replace("/", "")
                FileName = Mid(FileName, 1, 4) & Mid(FileName, 7, 2)
                FileName &= ".aba"
            End If

            'Path of ABA File:
            FullFileName = exportFolder & "\" & FileName
            ' Both paths are resolved to absolute form so that ".." segments in the file name
            ' cannot place the output outside the export folder; the trailing separator stops a
            ' sibling folder whose name merely starts the same way from matching.
            Dim exportFolderFull As String = Path.GetFullPath(exportFolder)
            If Not exportFolderFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then exportFolderFull &= Path.DirectorySeparatorChar
            If Not Path.GetFullPath(FullFileName).StartsWith(exportFolderFull, StringComparison.OrdinalIgnoreCase) Then
                Throw New UnauthorizedAccessException("The file name must refer to a file inside the export folder.")
            End If

            'create aba file:
            'record 0: header
            'record 1: transaction per creditor
            Dim RECORD_LIST As New List(Of String)
            Dim recRECORD0, recRECORD1, recRECORD7 As String

            ' Each record starts as 120 spaces; a Mid assignment overwrites at most the given
            ' width and never lengthens the string, so longer values are cut at the field end and
            ' shorter ones leave spaces.
            recRECORD0 = Space(120)
            recRECORD1 = Space(120)
            recRECORD7 = Space(120)
            'Record 0
            ReMitter = ""
            Mid(recRECORD0, 1, 1) = "0"
            Mid(recRECORD0, 19, 2) = "01"
            Mid(recRECORD0, 21, 3) = "888"
            Mid(recRECORD0, 21, 3) = Trim(Record0("ABABankCode") & "")
            Mid(recRECORD0, 31, 26) = Trim(Record0("ABAUserName") & "")
            Mid(recRECORD0, 57, 6) = Trim(Record0("ABAUserID") & "")
            Mid(recRECORD0, 63, 12) = Trim(Record0("ABADescription") & "")

            ' Takes characters 1-2, 4-5 and 9-10 of a dd/mm/yyyy date, giving ddmmyy for positions
            ' 75-80.
            ReMitter = Mid(DateCreated, 1, 2) & Mid(DateCreated, 4, 2) & Mid(DateCreated, 9, 2)
            Mid(recRECORD0, 75, 6) = ReMitter
            RECORD_LIST.Add(recRECORD0)

            '-------------------------------------------------------------------------------------
            Dim CreditorsCount As Integer = 0
            For i_Int = 0 To payScheduleDT.Rows.Count - 1
                Record1 = payScheduleDT.Rows(i_Int)
                ' A schedule row is written only when SuppBSB, SuppBranch and SuppAmount all parse
                ' to positive numbers; other rows are skipped and not counted.
                If Val(Record1("SuppBSB") & "") > 0 And Val(Record1("SuppBranch") & "") > 0 And Val(Record1("SuppAmount") & "") > 0 Then
                    CreditorsCount += 1
                    recRECORD1 = Space(120)
                    Mid(recRECORD1, 1, 1) = "1"
                    Mid(recRECORD1, 2, 7) = Record1("SuppBSB") & ""
                    ' Spaces and dashes are removed and the value is cut to 9 characters, then
                    ' right-aligned, for example "123-456" becomes "   123456"; for one bank code
                    ' the padding is zeros instead of spaces.
                    DestBSB = Mid(Trim(Record1("SuppBranch") & "").Replace(" ", "").Replace("-", ""), 1, 9)
                    If UCase(Trim(Record0("ABABankCode") & "")) = "NAB" Then
                        DestBSB = Space(9 - Len(DestBSB)).Replace(" ", "0") & DestBSB
                    Else
                        DestBSB = Space(9 - Len(DestBSB)) & DestBSB
                    End If
                    Mid(recRECORD1, 9, 9) = DestBSB
                    Mid(recRECORD1, 19, 2) = "50"
                    ' The amount becomes whole cents: "12.5" formats as "12.50", times 100 is
                    ' 1250, and it is zero-padded to "0000001250".
                    DestAmount = Mid(Trim(Str(Val(Format(Val(Record1("SuppAmount") & ""), "########.#0")) * 100)), 1, 10)
                    DestAmount = Space(10 - Len(DestAmount)).Replace(" ", "0") & DestAmount
                    Mid(recRECORD1, 21, 10) = DestAmount
                    DestPayee = Mid(Trim(Record1("SuppPayee") & ""), 1, 32)
                    DestPayee += Space(32 - Len(DestPayee))
                    Mid(recRECORD1, 31, 32) = DestPayee
                    DestChequeNo = Mid(Trim(Record1("ChequeNo") & ""), 1, 18)
                    ' An empty ChequeNo falls back to the header's ABARemitter value for the
                    ' 18-character reference field.
                    If DestChequeNo = "" Then DestChequeNo = Mid(Trim(Record0("ABARemitter") & ""), 1, 18)
                    DestChequeNo += Space(18 - Len(DestChequeNo))
                    Mid(recRECORD1, 63, 18) = DestChequeNo
                    Mid(recRECORD1, 81, 7) = Trim(Record0("ABABank") & "")
                    Mid(recRECORD1, 88, 9) = Trim(Record0("ABABranch") & "")
                    Mid(recRECORD1, 97, 16) = Trim(Record0("ABARemitter") & "")
                    Mid(recRECORD1, 113, 8) = Space(8).Replace(" ", "0")
                    RECORD_LIST.Add(recRECORD1)
                End If
            Next
            '-------------------------------------------------------------------------------------

            If Directcredit Then
                ' With direct credit on, one extra type 1 line for TotalAmount is written against
                ' the header's own ABABank and ABABranch with code "13", and it is included in the
                ' count.
                recRECORD1 = Space(120)

                CreditorsCount += 1
                Mid(recRECORD1, 1, 1) = "1"
                Mid(recRECORD1, 2, 7) = Trim(Record0("ABABank") & "")
                AccNumber = Mid(Trim(Record0("ABABranch") & "").Replace(" ", "").Replace("-", ""), 1, 9)

                If UCase(Trim(Record0("ABABankCode") & "")) = "NAB" Then
                    AccNumber = Space(9 - Len(AccNumber)).Replace(" ", "0") & AccNumber
                Else
                    AccNumber = Space(9 - Len(AccNumber)) & AccNumber
                End If

                Mid(recRECORD1, 9, 9) = AccNumber
                Mid(recRECORD1, 19, 2) = "13"

                DestAmount = Mid(Trim(Str(Val(Format(Val(TotalAmount & ""), "########.#0")) * 100)), 1, 10)
                DestAmount = Space(10 - Len(DestAmount)).Replace(" ", "0") & DestAmount
                Mid(recRECORD1, 21, 10) = DestAmount
                UserName = Mid(Trim(Record0("ABAUsername") & ""), 1, 32)
                UserName += Space(32 - Len(UserName))
                Mid(recRECORD1, 31, 32) = UserName
                ABABankName18 = Mid("DIRECT CREDIT", 1, 18)
                ABABankName18 += Space(18 - Len(ABABankName18))
                Mid(recRECORD1, 63, 18) = ABABankName18
                Mid(recRECORD1, 81, 7) = Trim(Record0("ABABank") & "")
                Mid(recRECORD1, 88, 9) = Trim(Record0("ABABranch") & "")
                Mid(recRECORD1, 97, 16) = Trim(Record0("ABAUsername") & "")
                Mid(recRECORD1, 113, 8) = Space(8).Replace(" ", "0")
                RECORD_LIST.Add(recRECORD1)

            End If

            '-------------------------------------------------------------------------------------

            'Record 7: Total
            Mid(recRECORD7, 1, 1) = "7"
            Mid(recRECORD7, 2, 7) = "999-999"
            ' The total record uses the caller's TotalAmount, not a sum of the detail rows, and
            ' writes it to both positions 31-40 and 41-50, with zeros in 21-30.
            DestAmount = Mid(Trim(Str(Val(TotalAmount) * 100)), 1, 10)
            DestAmount = Space(10 - Len(DestAmount)).Replace(" ", "0") & DestAmount
            Mid(recRECORD7, 31, 10) = DestAmount
            Mid(recRECORD7, 41, 10) = DestAmount
            Mid(recRECORD7, 21, 10) = Space(10).Replace(" ", "0")
            ' The line count is zero-padded to 6 digits, for example 3 becomes "000003".
            ABA1Count = Trim(Str(CreditorsCount))
            ABA1Count = Space(6 - Len(ABA1Count)).Replace(" ", "0") & ABA1Count
            Mid(recRECORD7, 75, 6) = ABA1Count
            RECORD_LIST.Add(recRECORD7)

            '-------------------------------------------------------------------------------------

            Using aba_fileStream As New FileStream(FullFileName, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                ' FileMode.Create replaces any existing file of that name; the writer is flushed
                ' and closed before the Using block disposes the stream.
                Dim aba_streamWriter As New StreamWriter(aba_fileStream)
                For i_Int = 0 To RECORD_LIST.Count - 1
                    aba_streamWriter.WriteLine(RECORD_LIST(i_Int))
                Next
                aba_streamWriter.Flush()
                aba_streamWriter.Close()
            End Using
            ' On success the caller gets "Success~" followed by the full path written.
            result = "Success~" & FullFileName

        Catch i_excError As Exception
            result = "!" & i_excError.Message

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Empty input returns an empty string in both modes.
    ''' </summary>
    Public Function prs_generatePassword(ByVal genFrom As String, ByVal randomYN As Boolean) As String
        Dim passwd As String
        Dim i As Integer
        Dim PWvalue As String
        Dim DtNowTime As DateTime

        If genFrom = "" Then Return ""
        'genFrom: the value for password generation
        'randomYN:
        '	true to create random password
        '	false to create password based on genFrom
        passwd = ""
        If randomYN = True Then
            Dim rndBytes(3) As Byte
            Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                rng.GetBytes(rndBytes)
            End Using
            ' The top 24 bits of a random 32-bit value divided by 2^24 give a fraction in [0,1),
            ' kept as text, for example "0.25".
            PWvalue = CStr(CSng((BitConverter.ToUInt32(rndBytes, 0) >> 8) / 16777216.0))

            DtNowTime = Now
            passwd = DtNowTime.Ticks
            passwd = Right(passwd, 6)
            ' The last 6 digits of the current tick count are multiplied by the fraction's digits
            ' with the dot removed, using implicit string-to-number conversion: ticks ending
            ' "123456" and "0.25" give 123456 * 25 = 3086400.
            passwd = passwd * PWvalue.Replace(".", "")
        Else
            ' All but the last three characters are read in reverse, then the last three in order,
            ' and each contributes its character code mod 10: "abcd" gives d(0), then b(8) c(9)
            ' d(0), so the result is "0890".
            For i = 1 To Len(genFrom) - 3
                passwd &= (Asc(Mid(genFrom, Len(genFrom) + 1 - i, 1)) Mod 10)
            Next
            For i = Len(genFrom) - 2 To Len(genFrom)
                passwd &= (Asc(Mid(genFrom, i, 1)) Mod 10)
            Next
        End If

        Return passwd

    End Function

    ''' <summary>
    ''' Returns True when the column already has the requested type, False when it is absent or the
    ''' swap fails.
    ''' </summary>
    Public Function ChangeDataTableColumnDataType(ByVal i_dtTable As DataTable, ByVal i_sColumnName As String, ByVal i_oNewType As Type) As Boolean
        Dim i_oOldColumn, i_oNewColumn As DataColumn
        Dim oDataRow As DataRow

        If Not i_dtTable.Columns.Contains(i_sColumnName) Then Return False
        i_oOldColumn = i_dtTable.Columns(i_sColumnName)
        If i_oOldColumn.DataType Is i_oNewType Then Return True

        Try
            i_oNewColumn = New DataColumn("$temporary^", i_oNewType)
            i_dtTable.Columns.Add(i_oNewColumn)
            ' The new column is moved to the old column's index, which pushes the old one right;
            ' once the old column is removed, the new column keeps the original position and takes
            ' the original name.
            i_oNewColumn.SetOrdinal(i_dtTable.Columns.IndexOf(i_oOldColumn))

            For Each oDataRow In i_dtTable.Rows

                Try
                    ' Values that cannot be converted are silently left as DBNull in the new
                    ' column.
                    oDataRow("$temporary^") = Convert.ChangeType(oDataRow(i_sColumnName), i_oNewType)
                Catch
                End Try
            Next

            i_dtTable.Columns.Remove(i_sColumnName)
            i_oNewColumn.ColumnName = i_sColumnName

        Catch i_excError As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns "" for an empty address and the downloaded body as text otherwise; on failure it
    ''' returns "!" plus the message with any "!" removed, so the marker appears only at the start.
    ''' </summary>
    Public Function prs_getWebData(ByVal webAddress As String)
        Dim i_sResult As String
        If webAddress = "" Then Return ""
        i_sResult = ""

        Try
            Dim url As String = webAddress
            Using client As New WebClient()
                i_sResult = client.DownloadString(url)
            End Using

        Catch ex As Exception
            Return "!" & ex.Message.Replace("!", "")
        End Try

        Return i_sResult
    End Function

    Private Sub Delay()
        Dim i_iCurrentTime As Integer

        ' Assigning TotalSeconds to an Integer rounds it, so the loop spins on the CPU until that
        ' rounded second value changes, up to about one second.
        i_iCurrentTime = Now.TimeOfDay.TotalSeconds
        Do While i_iCurrentTime = Now.TimeOfDay.TotalSeconds
        Loop
    End Sub
    Private Function fnPad(ByVal fld As String) As String
        ' Returns the trimmed text, or a single space when the input is empty.
        If IsDBNull(fld) Then fld = ""
        fnPad = Trim(fld)
        If fld = "" Then fnPad = " "
    End Function
    ''' <summary>
    ''' After trimming, "", "0", "no" and "false" in any letter case are False; anything else, such
    ''' as "yes" or "2", is True, and a null value concatenated with "" becomes "" and so is False.
    ''' </summary>
    Function xTrue(ByVal s) As Boolean
        s = Trim(s & "")
        Select Case LCase(s)
            Case "", "0", "no", "false"
                Return False
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Concatenating with "" turns a null value into an empty string before trimming; any error
    ''' gives "".
    ''' </summary>
    Public Function xTrim(ByVal s) As String
        Dim n As String

        Try
            s = Trim(s & "")
            n = s
        Catch ex As Exception
            n = ""
        End Try
        Return n
    End Function

    ''' <summary>
    ''' Val reads the leading number only, so "12abc" gives 12 and "" gives 0.
    ''' </summary>
    Function xVal(ByVal s) As Double
        Dim n As Double

        Try
            s = Val(s & "")
            n = s
        Catch ex As Exception
            n = 0
        End Try
        Return n

    End Function

    Friend Function setProtocol(ByVal ServerIP As String) As String
        Dim IPhttp As String = "http://"
        If InStr(LCase(ServerIP), "http", CompareMethod.Text) = 1 Then IPhttp = ""
        Return IPhttp & ServerIP

    End Function

    ''' <summary>
    ''' Holds the parsed parts of an SMS send reply so that they can be returned as a one-row table.
    ''' </summary>
    Private Class smsResult

        Public Property HttpCodeRaw As String

        Public Property HttpCodeClean As String

        Public Property CarrierCodeRaw As String

        Public Property CarrierCodeClean As String

        Public Property RespCodeRaw As String

        Public Property RespCodeClean As String

        Public Property DefaultMsg As String

        Public Property TotalPrice As String

        Public Property AccBalance As String

        ''' <summary>
        ''' Builds a single-row table named "smsresult"; the carrierstatus column is filled from
        ''' CarrierCodeRaw, and CarrierCodeClean has no column.
        ''' </summary>
        Public Function createDataTablefromSmsResult() As DataTable
            Dim p_rowAccounts As DataRow
            Dim p_dtFinal As New DataTable
            p_dtFinal.Columns.Add("httpcoderaw")
            p_dtFinal.Columns.Add("httpcodeclean")
            p_dtFinal.Columns.Add("respcoderaw")
            p_dtFinal.Columns.Add("respcodeclean")
            p_dtFinal.Columns.Add("defaultmsg")
            p_dtFinal.Columns.Add("carrierstatus")
            p_dtFinal.Columns.Add("totalprice")
            p_dtFinal.Columns.Add("accbalance")
            p_rowAccounts = p_dtFinal.NewRow()
            p_rowAccounts.Item("httpcoderaw") = Me.HttpCodeRaw
            p_rowAccounts.Item("httpcodeclean") = Me.HttpCodeClean
            p_rowAccounts.Item("respcoderaw") = Me.RespCodeRaw
            p_rowAccounts.Item("respcodeclean") = Me.RespCodeClean
            p_rowAccounts.Item("defaultmsg") = Me.DefaultMsg
            p_rowAccounts.Item("carrierstatus") = Me.CarrierCodeRaw
            p_rowAccounts.Item("totalprice") = Me.TotalPrice
            p_rowAccounts.Item("accbalance") = Me.AccBalance
            p_dtFinal.Rows.Add(p_rowAccounts)
            p_dtFinal.TableName = "smsresult"
            Return p_dtFinal
        End Function

    End Class

End Class
