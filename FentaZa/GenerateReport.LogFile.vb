Option Compare Text

Imports System.IO

Partial Public Class GenerateReport

    Public Sub addToLogFile(ByVal msg As String)

        ' Nothing also equals an empty string here, so both skip logging.
        If msg = "" Then
            Exit Sub
        End If

        Try

            Dim accessLogFile As String = AppDomain.CurrentDomain.BaseDirectory & "PbsV12Log.txt"

            ' Append creates the file if it is missing and writes at its end.
            Dim fs As FileStream = New FileStream(accessLogFile, FileMode.Append, FileAccess.Write, FileShare.Write)
            Dim sw As StreamWriter = New StreamWriter(fs)

            Try
                ' Line breaks become spaces, which keeps each entry on one line.
                msg = msg.Replace(vbLf, " ").Replace(vbCr, " ")

                sw.WriteLine("# " & Now() & " : " & msg)
            Catch : End Try

            ' This still runs when the write fails, because the inner Catch swallows that error.
            sw.Close()
            fs.Close()

        Catch ex As Exception

        End Try

    End Sub

End Class
