' Private helpers of the PeachAPI page that answer company, branch, system-date and version
' requests against a company database chosen by a connection key. Most data helpers follow the
' same path. validateDBArray turns a key into a database folder and an optional server address.
' Each query then runs either locally through GetPBSData when no server address is set, or as a
' getpbsdatadx request to that server through GetServerData. Failures travel as text starting with
' "!", either in a returned string or in the DataSetName of a returned DataSet, and callers test
' that first character before reading any rows. The version routines read the file version of the
' API assembly and can download and install replacement files into the bin folder.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports PeachOnlineServer
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.IO

Partial Public Class PeachAPI
    Inherits System.Web.UI.Page

#Region "begin Company Info definitions"
    ''' <summary>
    ''' Returns a one-row JSON table named Company, or text starting with "!" when the key fails
    ''' validation or any lookup throws. A key that validateDBArray cannot match gives "!Validation
    ''' failed" before any database read.
    ''' </summary>
    Private Function getCompanyInfoAsJSON(ByVal connKey As String) As String
        Dim retArray As New connectionProfile

        retArray = validateDBArray(connKey)
        If Mid(retArray.ErrorMsg, 1, 1) = "!" Then
            Return "!Validation failed"
        End If
        Dim DBLocation As String = retArray.DBLcn
        Dim ServerIP As String = retArray.ServerIP
        Dim jString As String = ""
        Try
            Dim infoDR As DataRow = getInfoFields(DBLocation, ServerIP)
            If IsNothing(infoDR) Then
                Throw New System.Exception("Cannot get info settings")
            End If
            Dim dt As New DataTable("Company")
            dt.Columns.Add("Name")
            dt.Columns.Add("SysDate")
            ' PrimaryWH exists only when the info row's CsgnYN flag is true, so clients cannot
            ' rely on the column. The same test guards the assignment below, and the two tests
            ' must stay in step or the row would write to a column that was never added.
            If xTrue(infoDR("CsgnYN")) Then
                dt.Columns.Add("PrimaryWH")
            End If
            dt.Columns.Add("APIVersion")
            Dim dr As DataRow = dt.NewRow
            dr("Name") = xTrim(infoDR("Name"))
            dr("SysDate") = xTrim(infoDR("PbsDate"))
            If xTrue(infoDR("CsgnYN")) Then
                dr("PrimaryWH") = xTrim(infoDR("CsgnWH"))
            End If
            ' getAPIVersion may return "!Not Found" text when the assembly is absent; that text is
            ' passed through inside the JSON rather than failing the call.
            dr("APIVersion") = getAPIVersion()
            dt.Rows.Add(dr)
            jString = convertDatatableToJSON(dt)
        Catch ex As Exception
            Return "!" & ex.Message
        End Try

        Return jString
    End Function

#End Region

#Region "Private general support routines"


#Region "Venue function - get global key"
    ''' <summary>
    ''' Looks up a setting named fieldName stored in userlist under the global or v12global user. It
    ''' returns the trimmed Value of the first row returned, or an empty string when nothing
    ''' matches. Single quotes in fieldName are doubled so the name stays inside the SQL literal,
    ''' e.g. O'Brien becomes O''Brien.
    ''' </summary>
    Private Function getGlobalKeyValue(ByVal fieldName As String, ByVal DBLocation As String, ByVal ServerIP As String) As String
        Dim sql As String
        sql = "select uid,username,field,value from userlist where (username ='global' or username ='v12global') and field = '" & Replace(fieldName, "'", "''") & "'"
        Dim datSet As New DataSet
        If ServerIP = "" Then
            datSet = GetPBSData(sql, "UserList", DBLocation)
        Else
            ' The remote request names pbs.mdb as the database and a maxrecs of 0, passes the SQL
            ' through fnWeb, and the Boolean is concatenated into the query string as the text
            ' True.
            Dim port, maxRecs, serverReqStr As String
            port = "pbs.mdb"
            maxRecs = "0"
            Const retAsDataSet As Boolean = True
            'get the form
            serverReqStr = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & DBLocation & "&db=" & port & "&maxrecs=" & maxRecs & "&typeData=" & retAsDataSet
            datSet = GetServerData(ServerIP, serverReqStr)
        End If
        ' A DataSetName starting with "!" carries the error from either source. It is raised as an
        ' exception so callers see the message rather than an empty result.
        If Mid(datSet.DataSetName, 1, 1) = "!" Then
            Throw New System.Exception(datSet.DataSetName)
        End If
        If datSet.Tables(0).Rows.Count = 0 Then
            Return ""
        End If
        Return xTrim(datSet.Tables(0).Rows(0).Item("Value"))
    End Function

#End Region

#Region "General helper functions"

    ''' <summary>
    ''' Returns True when WHArea is blank, treated as no area to check, or when it names an existing
    ''' csgnarea row. Returns False for a missing row, a second failed fetch or any exception.
    ''' </summary>
    Private Function validateCsgnArea(ByVal DBLocation As String, ByVal ServerIP As String, ByVal WHArea As String) As Boolean
        Try
            If Trim(WHArea) = "" Then Return True
            Dim sql As String
            sql = "select area from csgnarea where area = '" & Replace(WHArea, "'", "''") & "'"
            'get the form
            Dim datS As New DataSet
            Dim port, maxRecs As String
            port = "pbs.mdb"
            maxRecs = "0"
            Dim typeData As Boolean = True
            ' repeat allows exactly one retry. The first "!" result sets it and waits in Delay,
            ' the loop fetches again, and the second result ends the loop whatever it holds.
            Dim repeat As Boolean = False
            While True
                If ServerIP = "" Then
                    datS = GetPBSData(sql, "CsgnArea", DBLocation, port)
                Else
                    Dim serverReqStr As String
                    'get the form
                    serverReqStr = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & DBLocation & "&db=" & port & "&maxrecs=" & maxRecs & "&typeData=" & typeData
                    datS = GetServerData(ServerIP, serverReqStr)
                End If
                If Mid(datS.DataSetName, 1, 1) = "!" And repeat = False Then
                    repeat = True
                    Delay()
                Else
                    Exit While
                End If

            End While
            If Mid(datS.DataSetName, 1, 1) = "!" Then Return False
            If datS.Tables(0).Rows.Count = 0 Then Return False
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds one row with name and address1 to address3. The row is filled from the csgnarea
    ''' branch when WHArea is given and that branch has a name or a first address line, and
    ''' otherwise from the company info table. With onlyWH set the company fallback is skipped, so a
    ''' warehouse without a branch address yields a row of empty fields.
    ''' </summary>
    Private Function getBranchORCompanyAddress(ByVal DBLocation As String, ByVal ServerIP As String, Optional ByVal WHArea As String = "",
                                               Optional ByVal onlyWH As Boolean = False) As DataRow
        Dim dt As New DataTable
        dt.Columns.Add("name")
        dt.Columns.Add("address1")
        dt.Columns.Add("address2")
        dt.Columns.Add("address3")
        Dim dr As DataRow = dt.NewRow
        Try
            Dim needCompAddr As Boolean = True
            If onlyWH Then needCompAddr = False
            If Trim(WHArea) > "" Then
                Dim sql As String
                sql = "select area,branchname as name,branchaddress1 as address1,"
                sql &= "branchaddress2 as address2,branchaddress3 as address3, BranchEmail from csgnarea where area = '" & Replace(WHArea, "'", "''") & "'"
                'get the form
                Dim datS As New DataSet
                If ServerIP = "" Then
                    datS = GetPBSData(sql, "CsgnArea", DBLocation)
                Else
                    Dim port, maxRecs, serverReqStr As String
                    port = "pbs.mdb"
                    maxRecs = "0"
                    Const typeData As Boolean = True
                    serverReqStr = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & DBLocation & "&db=" & port & "&maxrecs=" & maxRecs & "&typeData=" & typeData
                    datS = GetServerData(ServerIP, serverReqStr)
                End If
                If Mid(datS.DataSetName, 1, 1) = "!" Then Throw New System.Exception(datS.DataSetName)
                ' A branch row counts only if Name or Address1 is non-empty; otherwise
                ' needCompAddr keeps its earlier value and the company address is used.
                ' BranchEmail is added as a column only on this path, so callers must check for it
                ' before reading it.
                If datS.Tables(0).Rows.Count > 0 AndAlso (xTrim(datS.Tables(0).Rows(0).Item("Name")) > "" Or xTrim(datS.Tables(0).Rows(0).Item("Address1")) > "") Then
                    needCompAddr = False
                    dr("name") = xTrim(datS.Tables(0).Rows(0).Item("Name"))
                    dr("address1") = xTrim(datS.Tables(0).Rows(0).Item("address1"))
                    dr("address2") = xTrim(datS.Tables(0).Rows(0).Item("address2"))
                    dr("address3") = xTrim(datS.Tables(0).Rows(0).Item("address3"))
                    dt.Columns.Add("BranchEmail")
                    dr("BranchEmail") = xTrim(datS.Tables(0).Rows(0).Item("BranchEmail"))
                End If
            End If
            If needCompAddr Then
                Dim sql As String
                sql = "select name, address1, address2, address3 from info"
                'get the form
                Dim datS As New DataSet
                If ServerIP = "" Then
                    datS = GetPBSData(sql, "Info", DBLocation)
                Else
                    Dim port, maxRecs, serverReqStr As String
                    port = "pbs.mdb"
                    maxRecs = "0"
                    Const typeData As Boolean = True
                    serverReqStr = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & DBLocation & "&db=" & port & "&maxrecs=" & maxRecs & "&typeData=" & typeData
                    datS = GetServerData(ServerIP, serverReqStr)
                End If
                If Mid(datS.DataSetName, 1, 1) = "!" Then Throw New System.Exception(datS.DataSetName)
                If datS.Tables(0).Rows.Count = 0 Then Throw New System.Exception("No Company info found")
                dr("name") = xTrim(datS.Tables(0).Rows(0).Item("Name"))
                dr("address1") = xTrim(datS.Tables(0).Rows(0).Item("address1"))
                dr("address2") = xTrim(datS.Tables(0).Rows(0).Item("address2"))
                dr("address3") = xTrim(datS.Tables(0).Rows(0).Item("address3"))
            End If
        Catch ex As Exception
            ' Errors are not rethrown. The exception message, without a "!" prefix, is stored in
            ' the name field and the row is still returned.
            dr("name") = ex.Message
        End Try
        dt.Rows.Add(dr)
        Return dt.Rows(0)
    End Function

    ''' <summary>
    ''' Tests a connection key by reading PbsDate from the info table. Returns "Connection: Success"
    ''' when at least one row comes back; otherwise it returns "!" text naming the failing step, 1
    ''' for an error result and 2 for an empty table. Every path returns a string despite the Object
    ''' return type.
    ''' </summary>
    Private Function checkDBConnection(ByVal connKey As String) As Object 'return connection text or error
        Dim retArray As New connectionProfile
        retArray = validateDBArray(connKey)
        If Mid(retArray.ErrorMsg, 1, 1) = "!" Then
            Return "!Validation failed"
        End If
        Dim DBLocation As String = retArray.DBLcn
        Dim ServerIP As String = retArray.ServerIP
        Try
            Dim sql As String
            sql = "select PbsDate from info"
            Dim dS As New DataSet
            If ServerIP = "" Then
                dS = GetPBSData(sql, "Info", DBLocation)
            Else
                Dim port, maxRecs, serverReqStr As String
                port = "pbs.mdb"
                maxRecs = "0"
                Const typeData As Boolean = True
                serverReqStr = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & DBLocation & "&db=" & port & "&maxrecs=" & maxRecs & "&typeData=" & typeData
                dS = GetServerData(ServerIP, serverReqStr)
            End If
            If Mid(dS.DataSetName, 1, 1) = "!" Then
                Throw New System.Exception("Connection: failed 1")
            End If
            If dS.Tables(0).Rows.Count = 0 Then
                Throw New System.Exception("Connection: failed 2")
            End If
            Return "Connection: Success"
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns the database's system date, refreshing it first when the stored date is earlier than
    ''' today. If pbsDate is supplied the info table is not read. A missing info row throws out of
    ''' this method, because that read sits before the Try.
    ''' </summary>
    Private Function checkPBSDate(ByVal DBLocation As String, ByVal ServerIP As String, Optional ByVal pbsDate As String = "") As String
        Dim infoDR As DataRow = Nothing
        If pbsDate = "" Then
            infoDR = getInfoFields(DBLocation, ServerIP)
            If IsNothing(infoDR) Then
                Throw New System.Exception("Cannot get info settings")
            End If
            pbsDate = xTrim(infoDR("PbsDate"))
        End If
        Try
            ' Both dates are formatted as dd/MMM/yyyy to drop any time part, so DateDiff counts
            ' whole days. A stored date of yesterday gives 1 and triggers a refresh; today gives 0
            ' and a later date gives a negative number, and both skip it. Parsing follows the
            ' en-AU culture set in the page constructor.
            If DateDiff(DateInterval.Day, CDate(Format(CDate(pbsDate), "dd/MMM/yyyy")), CDate(Format(Today, "dd/MMM/yyyy"))) > 0 Then
                'wrong date - try reseting
                Dim retV As String = ""
                Dim repeat As Boolean = False
                While True
                    If ServerIP = "" Then
                        retV = RefreshPbsDate(DBLocation)
                    Else
                        Dim serverReqStr As String
                        serverReqStr = "f=refreshpbsdate&lcn=" & DBLocation
                        retV = GetServerData(ServerIP, serverReqStr).DataSetName
                    End If
                    ' This is the same single retry after Delay as in validateCsgnArea; the second
                    ' result is kept whether or not it failed.
                    If Mid(retV, 1, 1) = "!" And repeat = False Then
                        repeat = True
                        Delay()
                    Else
                        Exit While
                    End If
                End While
                If Mid(retV, 1, 1) = "!" Then Return "!Error refreshing system date"
                If IsDate(retV) Then
                    ' infoDR is set only when this method loaded it, so a caller-supplied pbsDate
                    ' leaves no row to update. The refreshed value is written only into that
                    ' in-memory row.
                    If Not IsNothing(infoDR) Then
                        infoDR("PbsDate") = retV
                    End If
                End If
                Return retV
            End If
        Catch ex As Exception
            Return "!Error(2) refreshing system date"
        End Try
        ' Reached when no refresh was needed. A value that IsDate rejects is replaced by today's
        ' date in dd/MMM/yyyy form.
        If Not IsDate(pbsDate) Then pbsDate = Format(Now, "dd/MMM/yyyy")
        Return pbsDate
    End Function

#End Region

#Region "API version and update"

    ''' <summary>
    ''' Forces a download and install of the update package, then reports "Success - Current
    ''' Version: " plus the file version read afterwards, or "!" text from whichever step failed.
    ''' </summary>
    Private Function updateAPIVersion() As String
        Dim verStr As String = ""
        Try
            Dim updRes As String = checkWebServerForNewVersion()
            If Mid(updRes, 1, 1) = "!" Then Throw New System.Exception(updRes)
            verStr = getAPIVersion()
            If Mid(verStr, 1, 1) = "!" Then Throw New System.Exception("Update may have failed: " & verStr)
            verStr = "Success - Current Version: " & verStr
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
        Return verStr
    End Function

    ''' <summary>
    ''' Reads the FileVersion resource of PeachAPI.dll in the bin folder under myAppFld; returns
    ''' "!Not Found" when the file is absent.
    ''' </summary>
    Private Function getAPIVersion() As String
        Dim verStr As String = ""
        Try
            Dim dllPath As String = myAppFld & "bin\PeachAPI.dll"
            If File.Exists(dllPath) Then
                Dim verInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(dllPath)
                verStr = verInfo.FileVersion
            Else
                Throw New System.Exception("Not Found")
            End If
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
        Return verStr
    End Function

    ''' <summary>
    ''' Downloads the update zip into the application folder, extracts it into the bin folder via
    ''' ExtractZipFile, then moves every file from bin\Update up into bin. Returns an empty string
    ''' on success. Any failure, including a missing Update folder, returns "!Error downloading New
    ''' Version: " plus the message.
    ''' </summary>
    Private Function checkWebServerForNewVersion() As String
        Dim updateURL As String = "http://updates.example/api/apiupdate.zip"
        Dim zipFile As String = myAppFld & "peachAPIUpdate.zip"
        Dim binFld As String = myAppFld & "\bin"
        Try
            Using wc As New System.Net.WebClient
                wc.DownloadFile(updateURL, zipFile)
            End Using
            Dim extractRes As String = ExtractZipFile(zipFile, binFld, "")
            If Mid(extractRes, 1, 1) = "!" Then Throw New System.Exception(extractRes)
            Dim updFiles() As String = Directory.GetFiles(binFld & "\Update")
            Dim destFile As String = ""
            Dim fileExt As String = ""
            For i As Integer = 0 To updFiles.Length - 1
                ' The file name is the last segment after either kind of slash, so
                ' bin\Update\PeachAPI.dll lands at bin\PeachAPI.dll.
                Dim nameParts() As String = updFiles(i).Split("\"c, "/"c)
                destFile = binFld & "\" & nameParts(nameParts.Count - 1)
                fileExt = Path.GetExtension(destFile)
                ' An existing file is swapped in with File.Replace, which keeps the old copy under
                ' the same name with its extension changed to .bak, e.g. PeachAPI.bak; a new file
                ' is simply moved. Changing files in bin makes ASP.NET restart the application.
                If File.Exists(destFile) Then
                    File.Replace(updFiles(i), destFile, destFile.Replace(fileExt, ".bak"))
                Else
                    File.Move(updFiles(i), destFile)
                End If
            Next
        Catch ex As Exception
            Return "!Error downloading New Version: " & ex.Message
        End Try
        Return ""
    End Function

    Private Function checkMinVersionAndUpdateIfReq(ByVal minVersion As String) As String
        Dim curVersion As String = ""
        Try
            If Trim(minVersion) = "" Then Throw New System.Exception("Require minimum version number")
            Dim oldVersion As String = getAPIVersion()
            If Mid(oldVersion, 1, 1) = "!" Then Throw New System.Exception(oldVersion)
            Dim updated As Boolean = False
            If New Version(Trim(minVersion)) > New Version(Trim(oldVersion)) Then
                updated = True
                Dim updRes As String = checkWebServerForNewVersion()
                If Mid(updRes, 1, 1) = "!" Then Throw New System.Exception(updRes)
            End If
            curVersion = getAPIVersion()
            If Mid(curVersion, 1, 1) = "!" Then Throw New System.Exception("Update may have failed: " & curVersion)
            If updated Then curVersion &= "*"
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
        Return curVersion
    End Function

#End Region

#End Region



End Class
