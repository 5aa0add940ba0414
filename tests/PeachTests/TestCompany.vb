' Shared fixture: the sites' address, and a test company folder made from PeachOnlineServer/*.sql with sqlite3
' (each .sql gives one .mdb; peachrpt goes to reports/), named in PeachAPI's PeachAPIConn.txt as `key|folder`.
Public Class TestCompany
    Implements IDisposable

    Public Const Key As String = "TESTCO"
    Public ReadOnly Url As String = If(Environment.GetEnvironmentVariable("PEACH_URL"), "http://127.0.0.1:8080")
    Public ReadOnly Root As String = If(Environment.GetEnvironmentVariable("PEACH_ROOT"),
        Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../..")))
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "peach-co-" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Public ReadOnly ConnFile As String = Path.Combine(Root, "PeachAPI", "PeachAPIConn.txt")

    Public Sub New()
        MakeCompany(Folder)
        ' The report site's own store, ./reports/peachrpt.mdb under the site.
        Dim rpt = Path.Combine(Root, "FentaZa", "reports", "peachrpt.mdb")
        If Not File.Exists(rpt) Then
            Directory.CreateDirectory(Path.GetDirectoryName(rpt))
            Sql(rpt, File.ReadAllText(Path.Combine(Root, "PeachOnlineServer", "peachrpt.sql")))
        End If
        File.WriteAllText(ConnFile, Key & "|" & Folder & vbLf)
    End Sub

    Private Sub MakeCompany(dir As String)
        Directory.CreateDirectory(Path.Combine(dir, "reports"))
        For Each script In Directory.GetFiles(Path.Combine(Root, "PeachOnlineServer"), "*.sql")
            Dim name = Path.GetFileNameWithoutExtension(script).ToLower()
            Sql(Path.Combine(dir, If(name = "peachrpt", "reports/", "") & name & ".mdb"), File.ReadAllText(script))
        Next
        ' The code names the main file in several cases (Pbs.mdb, PBS.mdb) on a case-sensitive file system.
        For Each link In {"Pbs.mdb", "PBS.mdb"}
            Run("ln", "-s pbs.mdb """ & Path.Combine(dir, link) & """")
        Next
    End Sub

    ' One more company, in a folder of its own under Folder, named in PeachAPIConn.txt as `key|folder[|serverIP]`.
    Public Function AddCompany(companyKey As String, Optional serverIP As String = "") As String
        Dim dir = Path.Combine(Folder, companyKey.ToLower())
        MakeCompany(dir)
        File.AppendAllText(ConnFile, companyKey & "|" & dir & If(serverIP = "", "", "|" & serverIP) & vbLf)
        Return dir
    End Function

    ' Runs SQL on a company's database file with sqlite3; returns what it prints.
    Public Shared Function Sql(dbFile As String, text As String) As String
        Return Run("sqlite3", """" & dbFile & """", text)
    End Function

    Public Shared Function Run(cmd As String, args As String, Optional input As String = "") As String
        Dim psi As New ProcessStartInfo(cmd, args) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardError = True, .RedirectStandardOutput = True}
        Using p = Process.Start(psi)
            Dim out = p.StandardOutput.ReadToEndAsync()
            p.StandardInput.Write(input)
            p.StandardInput.Close()
            Dim err = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(cmd & " " & args & ": " & err)
            Return out.Result
        End Using
    End Function

    ' GET (body Nothing) or form POST to a path under the sites' address; returns the status code and the reply text.
    Public Function Fetch(path As String, Optional body As String = Nothing) As Tuple(Of Integer, String)
        Dim r = FetchBytes(path, body)
        Return Tuple.Create(r.Item1, Encoding.UTF8.GetString(r.Item3))
    End Function

    ' The same, returning the status code, the content type and the reply's bytes.
    Public Function FetchBytes(path As String, Optional body As String = Nothing) As Tuple(Of Integer, String, Byte())
        Dim req = CType(WebRequest.Create(Url & path), HttpWebRequest)
        req.Timeout = 300000
        If body IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            Dim bytes = Encoding.UTF8.GetBytes(body)
            Using s = req.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim resp As HttpWebResponse
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Dim ms As New MemoryStream
        Using resp
            resp.GetResponseStream().CopyTo(ms)
            Return Tuple.Create(CInt(resp.StatusCode), resp.ContentType, ms.ToArray())
        End Using
    End Function

    ' The clients' numericX transport encoding: each character as two digits, its code less 30.
    Public Shared Function NumericX(s As String) As String
        Return String.Concat(s.Select(Function(c) (AscW(c) + 70).ToString().Substring(1, 2)))
    End Function

    ' The text of every part of an XLSX package.
    Public Shared Function XlsxText(b As Byte()) As String
        If b.Length < 2 OrElse b(0) <> 80 OrElse b(1) <> 75 Then Throw New Exception("not a workbook: " & Encoding.UTF8.GetString(b))
        Dim text As New StringBuilder
        Dim zip As Object = Activator.CreateInstance(Type.GetType("System.IO.Compression.ZipArchive, System.IO.Compression, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"), New MemoryStream(b))
        For Each entry In zip.Entries
            Using r As New StreamReader(CType(entry.Open(), Stream))
                text.Append(r.ReadToEnd())
            End Using
        Next
        Return text.ToString()
    End Function

    ' The one message in the SMTP stand-in's mailbox holding every marker.
    Public Shared Function Mail(ParamArray markers() As String) As String
        Dim runDir = If(Environment.GetEnvironmentVariable("PEACH_RUN"), "/tmp/peach-run")
        Return Directory.GetFiles(Path.Combine(runDir, "mail", "new")).Select(Function(f) File.ReadAllText(f)).Single(Function(m) markers.All(Function(k) m.Contains(k)))
    End Function

    ' The text of the message's attachment named name (base64 in the kept message).
    Public Shared Function Attachment(m As String, name As String) As String
        Dim part = m.Substring(m.IndexOf("filename=" & name))
        part = part.Substring(part.IndexOf(vbLf & vbLf) + 2)
        Return Encoding.ASCII.GetString(Convert.FromBase64String(part.Substring(0, part.IndexOf("--"))))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            File.Delete(ConnFile)
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class

<CollectionDefinition("sites")>
Public Class SitesCollection
    Implements ICollectionFixture(Of TestCompany)
End Class
