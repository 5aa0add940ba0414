' Implements three customer operations for the page: updating or adding one customer from JSON,
' working out a customer's credit status, and searching customers. Each operation resolves the
' connection key into a location and an optional server address. It then runs Access-style SQL
' against pbs.mdb, either directly through GetPBSData when no server address is set, or as a
' request string sent to GetServerData. Failures travel as strings that start with "!": the data
' helpers put them in DataSetName or ErrorMsg, and each function returns caught exceptions
' prefixed with "!". The three functions share no fields and work only from their arguments and
' the connection profile.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Sql
Imports System.Collections.Generic
Imports System.Dynamic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports FentaZa

Partial Class PeachAPI
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Returns "Customer Updated" or a "!" message. jsonFields may describe at most one row. When
    ''' no customer matches custCode and updateIfNotFound is False, the result is "!Customer Not
    ''' Found". When updateIfNotFound is True, the row is sent with UID 0 and a CreateDate column.
    ''' </summary>
    Private Function updateCustomerDetails(ByVal connKey As String, ByVal custCode As String, ByVal jsonFields As String, ByVal updateIfNotFound As Boolean) As String
        '// here we try to update customer profile
        '// if customfield isn't present, we add it
        '// if customer not found, we add base on chart inserted
        Dim cP As New connectionProfile
        ' Validation runs outside the Try, so any profile error comes back as the fixed text
        ' "!Validation failed" rather than the profile's own message.
        cP = validateDBArray(connKey, False)
        If Mid(cP.ErrorMsg, 1, 1) = "!" Then Return ("!Validation failed")
        Dim dbLcn As String = cP.DBLcn
        Dim serverIP As String = cP.ServerIP

        Dim strReturn As String = ""

        Try
            ' Trimming first means an all-blank code counts as empty, and surrounding spaces don't
            ' count toward the 10-character limit.
            custCode = Trim(custCode)

            If custCode = "" Then Throw New Exception("CustCode not provided")
            If custCode.Length > 10 Then Throw New Exception("CustCode limit is 10 characters")

            ' The code is pasted unescaped into the UID lookup below, so quotes are refused here
            ' rather than doubled.
            If InStr(custCode, "'") > 0 Or InStr(custCode, Chr(34)) > 0 Then Throw New Exception("CustCode cannot have single or double quotes")

            '// let's convert json string to datatable
            Dim updateFields As New DataTable
            Dim whereCriteria As String = ""

            ' Comparing a string with "" using > is true only for non-empty text. Empty input
            ' leaves a table with no columns, so only the key and tracking columns get written.
            If jsonFields > "" Then
                updateFields = convertJSONToDatatable(jsonFields)
            End If

            If updateFields.Rows.Count > 1 Then Throw New Exception("Update only 1 customer at a time")
            ' A blank row is added so that the later assignments to Rows(0) have a target even
            ' when no fields were sent.
            If updateFields.Rows.Count = 0 Then updateFields.Rows.Add(updateFields.NewRow)

            Dim ds As New DataSet
            Dim s As String = "Select UID from customer where custcode = '" & custCode & "'"
            If serverIP = "" Then
                ds = GetPBSData(s, "Customer", dbLcn, "Pbs.mdb", 0, False, "", "", False, "")
            Else
                Dim db As String = "pbs.mdb"
                Dim maxRecs As String = "0"
                Dim typeData As Boolean = True
                Dim URL As String = "f=getpbsdatadx&sql=" & fnWeb(s) & "&lcn=" & dbLcn & "&db=" & db & "&maxrecs=" & maxRecs & "&typeData=" & typeData
                ds = GetServerData(serverIP, URL)
            End If

            ' The data helpers report failure by putting a "!"-prefixed message in DataSetName.
            ' That message is rethrown as is, so the caller sees it after the "!" added in the
            ' Catch.
            If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)
            If ds.Tables.Count = 0 Then Throw New Exception("Cannot get data")

            Dim uid As Integer = 0

            ' Only the first matching row is read. With no row, uid stays 0, and the update-or-add
            ' choice below depends on that.
            If ds.Tables(0).Rows.Count > 0 Then uid = CInt(xVal(ds.Tables(0).Rows(0).Item("UID")))
            If uid = 0 Then
                If updateIfNotFound = False Then Throw New Exception("Customer Not Found")
            End If

            '// prevent updating certain columns.
            '// we will not check column names, as if we do update, it will generate error
            '// will not update the uid, as that is programatically set
            Dim preventColumn As New List(Of String)
            ' Rejected names are collected first and removed in a second loop, because removing
            ' from Columns while indexing it would shift positions and skip columns.
            For iU As Integer = 0 To updateFields.Columns.Count - 1
                If validField("CustomerUpd", updateFields.Columns(iU).ColumnName) = False Then preventColumn.Add(updateFields.Columns(iU).ColumnName)
            Next
            For iR As Integer = 0 To preventColumn.Count - 1
                updateFields.Columns.Remove(preventColumn(iR))
            Next

            '// uid cannot appear in an update and custcode;dz has special format, so readjust below
            '// let's always put hooks so that we can track them in PBS; use lastmodified and subscribe
            '// uid must appear
            updateFields.Columns.Add("UID", Type.GetType("System.Double")).SetOrdinal(0)
            updateFields.Columns.Add("CustCode", Type.GetType("System.String")).SetOrdinal(1)
            updateFields.Columns.Add("LastModified", Type.GetType("System.DateTime"))
            updateFields.Columns.Add("Subscribe", Type.GetType("System.String"))
            updateFields.Rows(0).Item("UID") = xVal(uid)
            ' The code is stored upper-cased, so "abc1" is written as "ABC1".
            updateFields.Rows(0).Item("CustCode") = UCase(xTrim(custCode, False))
            ' The formatted text is assigned to a DateTime column, so the DataTable converts it
            ' back to a date with no time part.
            updateFields.Rows(0).Item("LastModified") = Format(Now(), "dd/MMM/yyyy")
            updateFields.Rows(0).Item("Subscribe") = "PeachAPI Edit: " & Now.ToShortDateString
            If uid = 0 Then
                ' CreateDate is only added for the new-customer path, so existing customers keep
                ' their creation date.
                updateFields.Columns.Add("CreateDate", Type.GetType("System.DateTime"))
                updateFields.Rows(0).Item("CreateDate") = Format(Now(), "dd/MMM/yyyy")
            End If

            '// do we have these fields in our PBS profile?
            Dim dx As String = ""
            ' The DX string is built from row 0 of the adjusted table. That row holds UID,
            ' CustCode, the surviving JSON fields, LastModified, Subscribe and, for new customers,
            ' CreateDate.
            dx = CreateDXFromDataTable(updateFields, 0, False)

            Dim xDR As String = ""
            If serverIP = "" Then
                xDR = UpdatePbsDataDX(dx, "Customer", dbLcn, "Pbs.mdb", "", False, "")
            Else
                Dim db As String = "pbs.mdb"
                Dim tbl As String = "Customer"
                Dim URLUpd As String = "f=updatepbsdatadx&dx=" & fnWeb(dx) & "&tbl=" & tbl & "&lcn=" & dbLcn & "&db=" & db
                ' The remote update reports its result through DataSetName, the same way the local
                ' call returns xDR.
                xDR = GetServerData(serverIP, URLUpd).DataSetName
            End If
            If Mid(xDR, 1, 1) = "!" Then Throw New Exception(xDR)

            strReturn = "Customer Updated"

        Catch ex As Exception
            Return ("!" & ex.Message)
        End Try
        Return (strReturn)
    End Function
    ''' <summary>
    ''' Returns "" when nothing applies, otherwise "CREDITSTOP=" or "CREDITWARN=" followed by a
    ''' reason, or a "!" message. The terms and balances come from the BillTo account (drB). The
    ''' stop-credit flag is checked on both the BillTo account and the customer itself (drC).
    ''' </summary>
    Private Function getCustomerCreditStatus(ByVal connKey As String, ByVal custCode As String) As String
        Dim cP As New connectionProfile
        cP = validateDBArray(connKey, False)
        If Mid(cP.ErrorMsg, 1, 1) = "!" Then Return ("!Validation failed")
        Dim dbLcn As String = cP.DBLcn
        Dim serverIP As String = cP.ServerIP

        Dim strReturn As String = ""

        Try
            custCode = Trim(custCode)
            If custCode = "" Then Throw New Exception("CustCode not provided")

            Dim ds As New DataSet
            Dim s As String = "Select CustCode, days, chkcredit, crdlmt, total, sixtydays, ninetydays, billTo from customer "
            ' Quotes are doubled here, so codes containing apostrophes can still be looked up.
            s += "where custcode = '" & Replace(custCode, "'", "''") & "'"
            If serverIP = "" Then
                ds = GetPBSData(s, "Customer", dbLcn, "Pbs.mdb", 0, True, "", "", False, "")
            Else
                Dim db As String = "pbs.mdb"
                Dim maxRecs As String = "0"
                Dim typeData As Boolean = True
                Dim URL As String = "f=getpbsdatadx&sql=" & fnWeb(s) & "&lcn=" & dbLcn & "&db=" & db & "&maxrecs=" & maxRecs & "&typeData=" & typeData
                ds = GetServerData(serverIP, URL)
            End If
            If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception("Cannot load CustCode profile")
            If ds.Tables(0).Rows.Count = 0 Then Throw New Exception("CustCode not found")

            Dim drC As DataRow = ds.Tables(0).Rows(0)
            Dim drB As DataRow
            ' With no BillTo, the customer is its own billing account, so drB and drC point to the
            ' same row.
            If xTrim(drC.Item("BillTo"), False) = "" Then
                drB = ds.Tables(0).Rows(0)
            Else
                Dim ds1 As New DataSet
                Dim s1 As String = "Select CustCode, days, chkcredit, crdlmt, total, sixtydays, ninetydays from customer "
                s1 += "where custcode = '" & xTrim(drC.Item("BillTo"), False) & "'"

                If serverIP = "" Then
                    ds1 = GetPBSData(s1, "Customer", dbLcn, "Pbs.mdb", 0, True, "", "", False, "")
                Else
                    Dim db As String = "pbs.mdb"
                    Dim maxRecs As String = "0"
                    Dim typeData As Boolean = True
                    Dim URL1 As String = "f=getpbsdatadx&sql=" & fnWeb(s1) & "&lcn=" & dbLcn & "&db=" & db & "&maxrecs=" & maxRecs & "&typeData=" & typeData
                    ds1 = GetServerData(serverIP, URL1)
                End If
                If Mid(ds1.DataSetName, 1, 1) = "!" Then Throw New Exception("Cannot load BillTo profile")
                If ds1.Tables(0).Rows.Count = 0 Then Throw New Exception("BillTo not found")

                drB = ds1.Tables(0).Rows(0)
            End If

            '// get info
            Dim ds2 As New DataSet
            Dim s2 As String = "Select pbsdate, WarnCustomerDays, WarnCustomerDaysEOM, CheckPayDate, Warn60Days, Warn90Days, StopCredit,"
            ' Three tables are listed without a join, and only the first row is used as the system
            ' settings.
            s2 += "ObserveCreditLimit from info, pbsinfo, businfo"
            If serverIP = "" Then
                ds2 = GetPBSData(s2, "Info", dbLcn, "Pbs.mdb", 0, True, "", "", False, "")
            Else
                Dim db As String = "pbs.mdb"
                Dim maxRecs As String = "0"
                Dim typeData As Boolean = True
                Dim URL As String = "f=getpbsdatadx&sql=" & fnWeb(s2) & "&lcn=" & dbLcn & "&db=" & db & "&maxrecs=" & maxRecs & "&typeData=" & typeData
                ds2 = GetServerData(serverIP, URL)
            End If

            If Mid(ds2.DataSetName, 1, 1) = "!" Then Throw New Exception("Cannot load system info")
            If ds2.Tables(0).Rows.Count = 0 Then Throw New Exception("No system info rows")

            Dim drI As DataRow = ds2.Tables(0).Rows(0)
            Dim pbsDate As String = Format(CDate(drI.Item("Pbsdate")), "dd/MMM/yyyy")

            Dim ds3 As New DataSet
            Dim crdWarning As String = ""

            ' The overdue-invoice checks only run when both days and total on the BillTo account
            ' are positive. For example, days 0 or total 0 skips them and leaves only the flag
            ' checks below.
            If xVal(drB.Item("days")) > 0 And xVal(drB.Item("total")) > 0 Then
                '// check days
                If xTrue(drI.Item("WarnCustomerDays")) Then
                    Dim days As Double = xVal(drB.Item("days"))
                    ' The cutoff is the system date minus the term. With days 30, any IE, TI or JN
                    ' transaction due more than 30 days before Pbsdate with over 0.05 unpaid
                    ' triggers the warning.
                    Dim cutoffDate As String = Format(DateAdd(DateInterval.Day, days * -1, CDate(drI.Item("Pbsdate"))), "dd/MMM/yyyy")
                    Dim s3 As String = "select top 1 id, unpaid, duedate from pbstrans "
                    s3 += "where (Trntype =  'IE' or  Trntype =  'TI' or  Trntype =  'JN' ) "
                    s3 += "and billto = '" & xTrim(drB.Item("CustCode"), False) & "' "
                    s3 += "and DueDate < #" & cutoffDate & "# "
                    ' TOP 1 with ascending DueDate returns the oldest qualifying invoice. Here
                    ' only whether a row exists matters.
                    s3 += "and Unpaid > .05 Order By DueDate Asc"

                    If serverIP = "" Then
                        ds3 = GetPBSData(s3, "Trn", dbLcn, "Pbs.mdb", 0, True, "", "", False, "")
                    Else
                        Dim db As String = "pbs.mdb"
                        Dim maxRecs As String = "0"
                        Dim typeData As Boolean = True
                        Dim URL3 As String = "f=getpbsdatadx&sql=" & fnWeb(s3) & "&lcn=" & dbLcn & "&db=" & db & "&maxrecs=" & maxRecs & "&typeData=" & typeData
                        ds3 = GetServerData(serverIP, URL3)
                    End If
                    If Mid(ds3.DataSetName, 1, 1) = "!" Then Throw New Exception("Cannot get prior sales")

                    If ds3.Tables(0).Rows.Count > 0 Then
                        crdWarning = "Unpaid Invoice(s) over " & days & " days..."
                    End If
                Else
                    '// check EOM
                    If xTrue(drI.Item("WarnCustomerDaysEOM")) Then
                        Dim days As Double = xVal(drB.Item("days"))
                        ' The SQL filter is the same as in the days mode. The month-end test below
                        ' is applied to the oldest invoice it finds.
                        Dim cutoffDate As String = Format(DateAdd(DateInterval.Day, days * -1, CDate(drI.Item("Pbsdate"))), "dd/MMM/yyyy")
                        Dim s3 As String = "select top 1 id, unpaid, duedate from pbstrans "
                        s3 += "where (Trntype =  'IE' or  Trntype =  'TI' or  Trntype =  'JN' ) "
                        s3 += "and billto = '" & xTrim(drB.Item("CustCode"), False) & "' "
                        s3 += "and DueDate < #" & cutoffDate & "# "
                        s3 += "and Unpaid > .05 Order By DueDate Asc"

                        If serverIP = "" Then
                            ds3 = GetPBSData(s3, "Trn", dbLcn, "Pbs.mdb", 0, True, "", "", False, "")
                        Else
                            Dim db As String = "pbs.mdb"
                            Dim maxRecs As String = "0"
                            Dim typeData As Boolean = True
                            Dim URL3 As String = "f=getpbsdatadx&sql=" & fnWeb(s3) & "&lcn=" & dbLcn & "&db=" & db & "&maxrecs=" & maxRecs & "&typeData=" & typeData
                            ds3 = GetServerData(serverIP, URL3)
                        End If
                        If Mid(ds3.DataSetName, 1, 1) = "!" Then Throw New Exception("Cannot get prior sales")

                        If ds3.Tables(0).Rows.Count > 0 Then
                            Dim olDate As String = CStr(ds3.Tables(0).Rows(0).Item("Duedate"))
                            ' DateSerial with day 0 gives the last day of the month before. The
                            ' split takes the year from the third part and the month from the
                            ' second part of the DueDate text. So an invoice due in month M gives
                            ' the last day of month M-1. Text in another layout makes CInt fail,
                            ' and a "!" message is returned.
                            Dim pcutoffDate As Date = DateSerial(CInt(olDate.Split("/"c)(2)), CInt(olDate.Split("/"c)(1)), 0)
                            ' A positive DateDiff means the system date is strictly after that
                            ' month end.
                            If DateDiff(DateInterval.Day, pcutoffDate, CDate(pbsDate)) > 0 Then
                                crdWarning = "Unpaid Invoice(s) over " & days & " days..."
                            End If
                        End If
                    Else
                        ' This mode ignores the day term and looks for unpaid invoices whose
                        ' PayDate is before the system date.
                        If xTrue(drI.Item("CheckPayDate")) Then
                            Dim lastPbsDate As String = Format(CDate(drI.Item("Pbsdate")), "dd/MMM/yyyy")

                            Dim s3 As String = "select top 1 id, unpaid, duedate from pbstrans "
                            s3 += "where (Trntype =  'IE' or  Trntype =  'TI' or  Trntype =  'JN' ) "
                            s3 += "and billto = '" & xTrim(drB.Item("CustCode"), False) & "' "
                            s3 += "and PayDate < #" & lastPbsDate & "# "
                            s3 += "and Unpaid > .05 Order By DueDate Asc"

                            If serverIP = "" Then
                                ds3 = GetPBSData(s3, "Trn", dbLcn, "Pbs.mdb", 0, True, "", "", False, "")
                            Else
                                Dim db As String = "pbs.mdb"
                                Dim maxRecs As String = "0"
                                Dim typeData As Boolean = True
                                Dim URL3 As String = "f=getpbsdatadx&sql=" & fnWeb(s3) & "&lcn=" & dbLcn & "&db=" & db & "&maxrecs=" & maxRecs & "&typeData=" & typeData
                                ds3 = GetServerData(serverIP, URL3)
                            End If
                            If Mid(ds3.DataSetName, 1, 1) = "!" Then Throw New Exception("Cannot get prior sales")

                            If ds3.Tables(0).Rows.Count > 0 Then
                                crdWarning = "Unpaid Invoice(s) due past PayDate..."
                            End If
                        End If
                    End If

                End If
            End If

            '// check over 60 or 90 days
            Dim warnText As String = ""
            Dim stopCredit As Boolean = False
            Dim warnCredit As Boolean = False

            ' Each later check overwrites warnText, so the message shown follows this priority,
            ' lowest first: 60 days, 90 days, over limit, BillTo stop, customer stop. For example,
            ' a 90-day balance together with an over-limit total reports "BillTo over credit
            ' limit...".
            If xTrue(drI.Item("Warn60Days")) And xVal(drB.Item("SixtyDays")) > 0 Then
                warnCredit = True
                warnText = "Over 60 Days..."
            End If
            If xTrue(drI.Item("Warn90Days")) And xVal(drB.Item("NinetyDays")) > 0 Then
                warnCredit = True
                warnText = "Over 90 Days..."
            End If
            ' A credit limit of 0 or less means no limit is enforced.
            If xVal(drB.Item("crdlmt")) > 0 And xVal(drB.Item("total")) > xVal(drB.Item("crdlmt")) Then
                warnCredit = True
                warnText = "BillTo over credit limit..."
            End If
            If xTrue(drB.Item("chkcredit")) Then
                stopCredit = True
                warnText = "BillTo on Stop Credit..."
            End If
            If xTrue(drC.Item("chkcredit")) Then
                stopCredit = True
                warnText = "Customer on Stop Credit..."
            End If

            Dim finalText As String = ""

            ' An unpaid-invoice finding takes precedence over every flag-based message, even stop
            ' credit. ObserveCreditLimit decides whether it stops or only warns.
            If crdWarning > "" Then
                '// unpaid invoice found
                '// check observeCL
                If xTrue(drI.Item("ObserveCreditLimit")) Then
                    '// stop credit
                    finalText = "CREDITSTOP=" & crdWarning
                Else
                    '// just warn
                    finalText = "CREDITWARN=" & crdWarning
                End If
            ElseIf stopCredit Or (xTrue(drI.Item("ObserveCreditLimit")) And warnCredit) Then
                finalText = "CREDITSTOP=" & warnText
            ElseIf warnCredit Then
                finalText = "CREDITWARN=" & warnText
            End If

            ' An empty string means no warning applies.
            Return finalText

        Catch ex As Exception
            Return ("!" & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Returns a JSON array of matching customers or a "!" message. sqlWhere is inserted verbatim
    ''' as an extra AND condition in both queries. Remote requests send maxrecs 100, while local
    ''' calls pass 0 to GetPBSData.
    ''' </summary>
    Private Function GetCustomerSearch(ByVal connKey As String, ByVal searchCust As String, ByVal sqlWhere As String) As String
        '// here we handle search
        Dim cP As New connectionProfile
        cP = validateDBArray(connKey, False)
        If Mid(cP.ErrorMsg, 1, 1) = "!" Then Return ("!Validation failed")
        Dim dbLcn As String = cP.DBLcn
        Dim serverIP As String = cP.ServerIP

        Dim strReturn As String = ""
        Try
            '// OK, validation and basic checking is done. Now proceed to whatever the this function is supposed to do.
            If searchCust = "" Then Throw New Exception("Need Search String")

            Dim db As String = "pbs.mdb"
            Dim tbl As String = ""
            Dim upsql As String = ""
            Dim maxRecs As Integer = 100
            Dim maxRecsS As String = CStr(100)
            Dim typeData As Boolean = True
            Dim s As String = "Select uid, custcode, name, phone, address1, address2, address3, pcode, salesman, id, billto, area, mktcode, "
            s += " fax, mobile, drawer, contact1, contact2, internet, hidden "
            Dim ds As New DataSet
            Dim sql As String = s
            ' Search text of three or more characters also matches an exact id. Shorter text
            ' matches only the start of custcode. For example, "AB" builds custcode like 'AB*',
            ' with * as the Access wildcard.
            If searchCust.Length >= 3 Then
                sql += " from customer where (custcode like '" & Replace(searchCust, "'", "''") & "*' or id = '" & Replace(searchCust, "'", "''") & "') "
            Else
                sql += " from customer where custcode like '" & Replace(searchCust, "'", "''") & "*' "
            End If
            If Trim(sqlWhere) > "" Then sql += " AND " & sqlWhere
            sql += " ORDER BY CUSTCODE"

            If serverIP = "" Then
                ds = GetPBSData(sql, "Customer", dbLcn, "PBS.mdb", 0, False, "", "", False, "")
            Else
                Dim URL As String = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & dbLcn & "&db=" & db & "&maxrecs=" & maxRecsS & "&typeData=" & typeData
                ds = GetServerData(serverIP, URL)
            End If
            If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)

            '// OK, We will do second query here, so that there's a graceful degradation
            Dim ds2 As New DataSet
            sql = s
            ' The second query finds names containing the text anywhere. It excludes codes that
            ' start with it, so customers already found by code prefix aren't listed again.
            sql += " from customer where  (name like '*" & Replace(searchCust, "'", "''") & "*' and CustCode Not like '" & Replace(searchCust, "'", "''") & "*') "
            If Trim(sqlWhere) > "" Then sql += " AND " & sqlWhere
            sql += " ORDER BY CUSTCODE"

            If serverIP = "" Then
                ds2 = GetPBSData(sql, "Customer", dbLcn, "PBS.mdb", 0, False, "", "", False, "")
            Else
                Dim URL As String = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & dbLcn & "&db=" & db & "&maxrecs=" & maxRecsS & "&typeData=" & typeData
                ds2 = GetServerData(serverIP, URL)
            End If
            If Mid(ds2.DataSetName, 1, 1) = "!" Then Throw New Exception(ds2.DataSetName)

            ' Merge appends the name matches after the code and id matches, so code matches come
            ' first, and each group is in custcode order.
            ds.Tables(0).Merge(ds2.Tables(0))
            Return convertDatatableToJSON(ds.Tables(0))

        Catch ex As Exception
            Return ("!" & ex.Message)
        End Try
        Return strReturn
    End Function
End Class
