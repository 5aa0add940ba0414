' XLReport.aspx default request: a column report defined in the site's reports/peachrpt.mdb (RptCols), grouped, as XLSX.
<Collection("sites")>
Public Class XLReportTests
    Private ReadOnly co As TestCompany

    Public Sub New(co As TestCompany)
        Me.co = co
    End Sub

    Private Shared Function Sqlite(db As String, sql As String) As String
        Dim psi As New ProcessStartInfo("sqlite3", """" & db & """") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using p = Process.Start(psi)
            p.StandardInput.Write(sql)
            p.StandardInput.Close()
            Dim out = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return out.Trim()
        End Using
    End Function

    <Fact>
    Public Sub ColumnReportWithGroupTotalsAsXlsx()
        Dim pbs = Path.Combine(co.Folder, "pbs.mdb")
        Dim rpt = Path.Combine(co.Root, "001_FentaZa", "src", "reports", "peachrpt.mdb")
        If Not File.Exists(rpt) Then
            Directory.CreateDirectory(Path.GetDirectoryName(rpt))
            Sqlite(rpt, File.ReadAllText(Path.Combine(co.Root, "PeachOnlineServer", "peachrpt.sql")))
        End If
        Sqlite(rpt, "delete from RptCols where RptName = 'XL Test Balances'; insert into RptCols (RptName, ColOrder, Field, Text, Format, Total) values " &
               "('XL Test Balances', 1, 'customer.custcode', 'Code', '', 0), ('XL Test Balances', 2, 'customer.name', 'Name', '', 0), ('XL Test Balances', 3, 'customer.total', 'Balance', '0.00', 1);")
        Sqlite(pbs, "insert into Info (Name, PbsDate) select 'Test Company', '2024-03-15 00:00:00' where not exists (select * from Info); " &
               "insert into UserList (Field, Value) select 'option_reportpincode', '1234' where not exists (select * from UserList where Field = 'option_reportpincode'); " &
               "insert into Customer (CustCode, Name, Area, Total) values ('XLT1', 'Alpha', 'XN', 100.5), ('XLT2', 'Beta', 'XN', 200), ('XLT3', 'Gamma', 'XS', 75.25);")
        Dim key = "@" & Left(Sqlite(pbs, "select Name from Info limit 1"), 20) & "@" & Sqlite(pbs, "select Value from UserList where Field = 'option_reportpincode' limit 1")

        Dim q = String.Join("~", {"False", "C|XL Test Balances|", "where customer.custcode like 'XLT*'", co.Folder, "2", "customer.area", "", "false", "false", "",
                                  "false", "false", "false", "false", "false", "", key, "CustCode_|Ascending"})
        Dim xlsx = New WebClient().DownloadData(co.Url & "/peachonline/XLReport.aspx?x=" & String.Concat(q.Select(Function(c) (AscW(c) + 70).ToString().Substring(1, 2))))
        Dim text As New StringBuilder
        Dim zip As Object = Activator.CreateInstance(Type.GetType("System.IO.Compression.ZipArchive, System.IO.Compression, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"), New MemoryStream(xlsx))
        For Each entry In zip.Entries
            Using r As New StreamReader(CType(entry.Open(), Stream))
                text.Append(r.ReadToEnd())
            End Using
        Next
        For Each s In {"Area: XN", "Total XN", "Total XS", "Report Total", ">300.5<", ">375.75<"}
            Assert.Contains(s, text.ToString())
        Next
    End Sub
End Class
