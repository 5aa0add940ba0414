' Shared fixture: the sites' address, and a test company folder made from PeachOnlineServer/*.sql with sqlite3
' (each .sql gives one .mdb; peachrpt goes to reports/), named in PeachAPI's PeachAPIConn.txt as `key|folder`.
Public Class TestCompany
    Implements IDisposable

    Public Const Key As String = "TESTCO"
    Public ReadOnly Url As String = If(Environment.GetEnvironmentVariable("PEACH_URL"), "http://127.0.0.1:8080")
    Public ReadOnly Root As String = If(Environment.GetEnvironmentVariable("PEACH_ROOT"),
        Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../..")))
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "peach-co-" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Public ReadOnly ConnFile As String = Path.Combine(Root, "002_PeachAPI", "src", "PeachAPIConn.txt")

    Public Sub New()
        MakeCompany(Folder)
        ' The report site's own store, ./reports/peachrpt.mdb under the site.
        Dim rpt = Path.Combine(Root, "001_FentaZa", "src", "reports", "peachrpt.mdb")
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
        Using resp
            Using r As New StreamReader(resp.GetResponseStream())
                Return Tuple.Create(CInt(resp.StatusCode), r.ReadToEnd())
            End Using
        End Using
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
