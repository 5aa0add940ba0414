' Turns a delimited request string into an Excel report. The string is split into positional
' fields, and field 6 gives a server value that may carry a key and pin. The heading in field 1
' picks one of two routines. Both routines read the Info row and the stored report pin, from the
' local database when no server is given or through a parameter string sent to the server. They
' check the key and pin before building a DataTable for exportDStoXLS. Option Compare Text makes
' the = and InStr heading tests ignore case, and failures come back in xResult prefixed with "!"
' rather than as exceptions.
Option Compare Text

Imports System.Text.RegularExpressions


Partial Public Class GenerateXLReport

#Region "Generate XL Reports"

    ''' <summary>
    ''' Callers must test xResult for a leading "!" instead of catching exceptions, since every
    ''' failure inside is caught and converted.
    ''' </summary>
    Public Function buildStringDataIntoDS(ByVal stringData As String) As Xitem
        Dim x As New Xitem
        Dim xx As String
        Dim xSD As DataSet
        Dim xGD As DataSet
        Dim xDT As DataTable
        Dim xPBSName As String
        Dim xPBSDate As String
        Dim xSQL As String
        Dim xReportHeading As String
        Dim xReportFooter As String
        Dim xServerIP As String

        Try
            'XL lcn
            'XL data
            'xl footer

            stringData = stringData.Replace("~|", Chr(13))
            ' Fields are read by position after the split. Index 1 is both the heading and the
            ' report type, 2 and 3 are routine-specific (query or report name, then database
            ' location), and 6 holds the server value.
            Dim xStringDataArray() As String = stringData.Split(vbCrLf)

            ' This stays as the result when the heading matches neither routine below.
            x.xResult = "!No Routine detected"

            'array locations
            xReportHeading = xStringDataArray(1)

            'GET PARAMETERS
            'get required info
            xGD = New DataSet
            xSD = New DataSet
            xDT = New DataTable
            xPBSName = "" 'setup.data
            xPBSDate = "" 'setup.data
            xReportFooter = ""
            ' A string with fewer than seven fields throws here and returns as "!" plus the index
            ' error message.
            xServerIP = xStringDataArray(6)
            validationKey = ""
            validationPinCode = ""

            'parse versionNo
            Dim xVersion As String = xServerIP

            ' Field 6 has the form server@key@pin, e.g. "srv@abc@12" gives server "srv", key "abc"
            ' and pin "12". Without an @ the whole value is the server and key and pin stay empty.
            ' An empty value means local database access.
            If xVersion > vbNullString Then
                If InStr(xVersion, "@") > 0 Then
                    xServerIP = xVersion.Split("@")(0)
                    Me.validationKey = xVersion.Split("@")(1)
                    If xVersion.Split("@").Length > 2 Then Me.validationPinCode = xVersion.Split("@")(2)
                End If
            End If

            ' And binds tighter than Or, so an empty key throws whatever bypassKeyValidation
            ' holds, while an empty pin throws only when bypass is False. The key and pin fields
            ' were reset above, so each call starts from empty.
            If validationKey = "" Or validationPinCode = "" And bypassKeyValidation = False Then Throw New ArgumentException("Validation not provided")

            ''REPORTS
            If xReportHeading = "Min / Max Profiles" Then
                ' xType repeats field 1, the same text as the heading, and is what exportDStoXLS
                ' receives as the report type.
                Dim xType As String = xStringDataArray(1)
                Dim xSQLUsers As String = xStringDataArray(2)
                Dim xLCN1 As String = xStringDataArray(3)

                'generate rows into grid
                Args.Data = ""
                Args.DataFunction = "Creating Report Rows..."
                Args.DataDuration = 0
                Args.DataSuccess = True
                Args.FormName = ""

                RaiseEvent Report_Progress("FentaZa", Args)

                'get Pbs Name and client data
                xSQL = "select Name, pbsdate from info"
                If xServerIP = "" Then
                    xSD = NetObj.GetPBSData(xSQL, "info", xLCN1, "pbs.mdb", 0, False, "", "", False, "")
                Else
                    ' & separates the parameters of the server string, so it and < are swapped for
                    ' other characters before the SQL is embedded.
                    xSQL = xSQL.Replace("<", "`").Replace("&", "^")
                    Dim str As String = "f=getpbsdatadx&sql=" & xSQL & "&lcn=" & xLCN1 & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                    xSD = NetObj.GetServerData(xServerIP, str)
                End If
                ' The data layer reports errors through a DataSetName starting with "!". That name
                ' is rethrown here so the catch returns it.
                If Mid(xSD.DataSetName, 1, 1) = "!" Then Throw New Exception(xSD.DataSetName)

                If Me.validationKey > vbNullString And bypassKeyValidation = False Then
                    ' Both sides keep only letters, digits, hyphen, slash and dot, and only the
                    ' first 20 characters of the Info name take part. The comparison ignores case,
                    ' so a key "Main Store #2" matches the name "MAIN STORE (2)".
                    Dim xKey As String = Regex.Replace(Me.validationKey, "[^A-Za-z0-9\-/.]", "")
                    Dim xDBKey As String = Regex.Replace(Mid(xSD.Tables(0).Rows(0)("Name"), 1, 20), "[^A-Za-z0-9\-/.]", "")
                    If LCase(xKey) <> LCase(xDBKey) Then Throw New ArgumentException("Validation failed")
                End If


                xSQL = "Select value from userlist where field = 'option_reportpincode'"

                Dim clientDetails As DataTable = Nothing

                If xServerIP = "" Then
                    clientDetails = NetObj.GetPBSData(xSQL, "userlist", xLCN1, "pbs.mdb", 0, False, "", "", False, "").Tables(0)
                Else
                    Dim xstr As String = "f=getpbsdatadx&sql=" & xSQL & "&lcn=" & xLCN1 & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                    clientDetails = NetObj.GetServerData(xServerIP, xstr).Tables(0)
                End If

                ' A missing option_reportpincode row fails the report even when validation is
                ' bypassed. Only the first row's Value is compared with the pin.
                If clientDetails.Rows.Count = 0 Then Throw New ArgumentException("Report Key not setup...")

                If Me.validationPinCode > vbNullString And bypassKeyValidation = False Then
                    If LCase(Me.validationPinCode) <> LCase(clientDetails.Rows(0)("Value")) Then Throw New ArgumentException("Validation Pin failed")
                End If

                'get users
                If xServerIP = "" Then
                    ' The user query comes from field 2 of the input and must return Field and
                    ' Value columns, which the loop below reads.
                    xGD = NetObj.GetPBSData(xSQLUsers, "userlist", xLCN1, "pbs.mdb", 0, False, "", "", False, "")
                Else
                    xSQLUsers = xSQLUsers.Replace("<", "`").Replace("&", "^")
                    Dim str As String = "f=getpbsdatadx&sql=" & xSQLUsers & "&lcn=" & xLCN1 & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                    xGD = NetObj.GetServerData(xServerIP, str)
                End If
                If Mid(xGD.DataSetName, 1, 1) = "!" Then Throw New Exception(xGD.DataSetName)

                Dim xField As String = ""
                Dim xValue As String = ""

                ' Profile is the only fixed column. Others are added when a heading is first met,
                ' so the grid holds the union of settings across all rows, and a row lacking a
                ' setting leaves that cell null.
                xDT.Columns.Add("Profile", GetType(System.String))

                Dim i As Integer = 0
                Dim xHeading As String = ""

                For i = 0 To xGD.Tables(0).Rows.Count - 1

                    xField = xTrim(xGD.Tables(0).Rows(i)("Field")) 'min
                    xValue = xTrim(xGD.Tables(0).Rows(i)("Value")) 'min details
                    'get min details - split @@ array into _ array type:min details
                    Dim xValueArray() As String = xValue.Split("_") 'split value into separate column

                    Dim row As DataRow = xDT.NewRow()
                    row("Profile") = xField

                    'now get data into main grid
                    Dim j As Integer = 0
                    Dim xText() As String

                    For j = 0 To xValueArray.Length - 1

                        ' Each part is name:value, e.g. "txtMinStk:4_chkCalcDays:true" yields "Min
                        ' Weeks" = 4 and "Use Days for Calc" = Yes. A part with a kept name but no
                        ' colon makes xText(1) throw, which fails the whole report.
                        xText = xValueArray(j).Split(":")

                        'set heading and text
                        xHeading = xText(0)
                        ' Specific names are mapped first, so the generic prefix strip further
                        ' down only changes names left unmapped, e.g. "cboBranch" becomes
                        ' "Branch".
                        xHeading = xHeading.Replace("LastRun", "Last Run   ")
                        xHeading = xHeading.Replace("txtCycle", "Cycle   ")
                        xHeading = xHeading.Replace("txtProfileKey", "Profile Key")
                        xHeading = xHeading.Replace("txtAvgPeriod", "Average Period")
                        xHeading = xHeading.Replace("txtMinStk", "Min Weeks")
                        xHeading = xHeading.Replace("txtMaxStk", "Max Weeks")
                        xHeading = xHeading.Replace("txtLowMin", "Lowest Min")
                        xHeading = xHeading.Replace("txtLowMax", "Lowest Max")
                        xHeading = xHeading.Replace("chkUsePrefSuppSettings", "Use PrefSupp " & vbCr & "Settings")
                        xHeading = xHeading.Replace("chkDefaultMin", "Enable Default Min")
                        xHeading = xHeading.Replace("txtDefaultMin", "Default Min Stk")
                        ' chkIncCO maps to an empty heading, which the non-empty test skips, so
                        ' that setting never gets a column.
                        xHeading = xHeading.Replace("chkIncCO", "") 'chkIncCO-include CO-0 Lowest min-0 Lowest max-0 
                        xHeading = xHeading.Replace("radSalesOnly", "Sales Only")
                        xHeading = xHeading.Replace("radSalesUsage", "Sales & Usage")
                        xHeading = xHeading.Replace("radUsageOnly", "Usage Only")
                        xHeading = xHeading.Replace("chkCalcDays", "Use Days for Calc")

                        xHeading = xHeading.Replace("cbo", "").Replace("txt", "").Replace("chk", "").Replace("rad", "")

                        If xHeading > vbNullString Then
                            If Not xDT.Columns.Contains(xHeading) Then xDT.Columns.Add(xHeading, GetType(System.String))
                            ' String.Replace compares exactly regardless of Option Compare Text,
                            ' so only lowercase true and false become Yes and No. A later pair
                            ' with the same heading in one row overwrites the earlier value.
                            row(xHeading) = xText(1).Replace("true", "Yes").Replace("false", "No")
                        End If

                    Next

                    xDT.Rows.Add(row)

                Next

                'get pbsName and pbsDate
                xPBSName = xTrim(xSD.Tables(0).Rows(0)("Name")) 'setup.data
                xPBSDate = xTrim(xSD.Tables(0).Rows(0)("pbsdate")) 'setup.data
                xReportFooter = "as at: "
                x = exportDStoXLS(xDT, xType, xPBSName, xPBSDate, xReportFooter, 2)

            End If


            ' InStr follows Option Compare Text, so these phrases match anywhere in the heading
            ' and ignore case.
            If InStr(xReportHeading, "Bulk Email") > 0 Or InStr(xReportHeading, "SMS Delivery") > 0 Then
                Dim xType As String = xStringDataArray(1)
                Dim xReportName As String = xStringDataArray(2)
                Dim xLCN As String = xStringDataArray(3)

                'get report definition
                Dim rptSQL As String = "Select top 1 * from PeachRpt.Store "
                ' The highest uid is taken as the most recently stored report.
                rptSQL = rptSQL & " order by uid desc"

                Dim rptTable As DataTable = Nothing

                If xServerIP = "" Then
                    rptTable = NetObj.GetPBSData(rptSQL, "RptDetail", "./reports/peachrpt.mdb", "", 0, False, "", "", False, "").Tables(0)
                Else
                    Dim xstr As String = "f=getpbsdatadx&sql=" & rptSQL & "&lcn=./reports&db=peachrpt.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                    rptTable = NetObj.GetServerData(xServerIP, xstr).Tables(0)
                End If

                If rptTable.Rows.Count = 0 Then Throw New Exception("Cannot find all information to generate report...")

                'generate rows into grid
                Args.Data = ""
                Args.DataFunction = "Creating Report Rows..."
                Args.DataDuration = 0
                Args.DataSuccess = True
                Args.FormName = ""

                RaiseEvent Report_Progress("FentaZa", Args)

                'get Pbs Name and client data
                xSQL = "select Name, pbsdate from info"
                If xServerIP = "" Then
                    xSD = NetObj.GetPBSData(xSQL, "info", xLCN, "pbs.mdb", 0, False, "", "", False, "")
                Else
                    xSQL = xSQL.Replace("<", "`").Replace("&", "^")
                    Dim str As String = "f=getpbsdatadx&sql=" & xSQL & "&lcn=" & xLCN & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                    xSD = NetObj.GetServerData(xServerIP, str)
                End If
                If Mid(xSD.DataSetName, 1, 1) = "!" Then Throw New Exception(xSD.DataSetName)

                If Me.validationKey > vbNullString And bypassKeyValidation = False Then
                    Dim xKey As String = Regex.Replace(Me.validationKey, "[^A-Za-z0-9\-/.]", "")
                    Dim xDBKey As String = Regex.Replace(Mid(xSD.Tables(0).Rows(0)("Name"), 1, 20), "[^A-Za-z0-9\-/.]", "")
                    If LCase(xKey) <> LCase(xDBKey) Then Throw New ArgumentException("Validation failed")
                End If

                xSQL = "Select value from userlist where field = 'option_reportpincode'"

                Dim clientDetails As DataTable = Nothing

                If xServerIP = "" Then
                    clientDetails = NetObj.GetPBSData(xSQL, "userlist", xLCN, "pbs.mdb", 0, False, "", "", False, "").Tables(0)
                Else
                    Dim xstr As String = "f=getpbsdatadx&sql=" & xSQL & "&lcn=" & xLCN & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                    clientDetails = NetObj.GetServerData(xServerIP, xstr).Tables(0)
                End If

                If clientDetails.Rows.Count = 0 Then Throw New ArgumentException("Report Key not setup...")

                If Me.validationPinCode > vbNullString And bypassKeyValidation = False Then
                    If LCase(Me.validationPinCode) <> LCase(clientDetails.Rows(0)("Value")) Then Throw New ArgumentException("Validation Pin failed")
                End If
                'CHECK VALIDATION...

                'read stored report data
                xx = rptTable.Rows(0)("ReportText")

                Dim base64EncodedBytes As Byte()
                ' ReportText holds base64 text. Its bytes are decoded as ASCII, where any byte
                ' above 127 becomes "?", before CreateDataSetFromDX parses them, and only the
                ' first table is exported.
                base64EncodedBytes = System.Convert.FromBase64String(xx)
                Dim outstring As String = System.Text.Encoding.ASCII.GetString(base64EncodedBytes)

                Dim xReportDS As New DataSet
                xReportDS = NetObj.CreateDataSetFromDX(outstring)

                'get pbsName and pbsDate
                xPBSName = xTrim(xSD.Tables(0).Rows(0)("Name")) 'setup.data
                xPBSDate = xTrim(xSD.Tables(0).Rows(0)("pbsdate")) 'setup.data
                xReportFooter = "" 'as at
                x = exportDStoXLS(xReportDS.Tables(0), xType, xPBSName, xPBSDate, xReportFooter, 2)

                ' The store is cleared only after a successful export, so a failed run leaves the
                ' report for another attempt. The delete removes every stored row, not just the
                ' one read.
                If Mid(x.xResult, 1, 1) <> "!" Then
                    If xServerIP = "" Then
                        NetObj.UpdateSQL("Delete * from PeachRpt.Store", "./reports", "peachrpt.mdb", "", False, "")
                    Else
                        Dim xstr As String = "f=updatesql&sql=Delete * from PeachRpt.Store&lcn=./reports&db=peachrpt.mdb"
                        Dim dummy As String = NetObj.GetServerDataDX(xServerIP, xstr)
                    End If
                End If

            End If

        Catch ex As Exception
            ' Any failure overwrites xResult with "!" and the message, including a failure in the
            ' delete after the export has already filled x.
            x.xResult = "!" & ex.Message
        End Try

        Return x
    End Function

#End Region


End Class
