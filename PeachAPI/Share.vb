Imports System.IO
Imports PeachOnlineServer
Imports System.Collections.Generic
Imports System.Text
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Module Share

    ''' <summary>
    ''' Stamped into every log line written by addToLogFile and miscLogFile, and combined into
    ''' apiVersion below.
    ''' </summary>
    Friend apiLogVer As String = "v2.18"
    Friend apiVersion As String = "PeachAPI - " & apiLogVer
    Friend myAppFld As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Builds a cache-busting version tag from the file's last write time as a 14-digit
    ''' yyyyMMddHHmmss stamp. With both options left True, a file named app.js gives "app.js?v="
    ''' followed by the stamp. It returns "" when the file does not exist.
    ''' </summary>
    Public Function getFileModDate(ByVal fullFilePath As String, Optional ByVal prefix As Boolean = True, Optional ByVal appendToFileName As Boolean = True) As String

        Dim fName As String = ""
        If IO.File.Exists(fullFilePath) Then

            Dim vFmt As String = "?v="
            If prefix = False Then
                vFmt = ""
            End If
            Dim finfo As New System.IO.FileInfo(fullFilePath)
            fName = vFmt & Format(finfo.LastWriteTime, "yyyyMMddHHmmss")
            If appendToFileName Then
                fName = IO.Path.GetFileName(fullFilePath) & fName
            End If
        End If
        Return fName

    End Function

    ''' <summary>
    ''' Trims the value and wraps it in double quotes, so " abc " becomes "abc" with quotes around
    ''' it.
    ''' </summary>
    Friend Function fnQ(ByVal v As String) As String
        Return Chr(34) & Trim(v) & Chr(34)
    End Function

    ''' <summary>
    ''' Appending "" turns Nothing into an empty string before trimming. Any exception, including
    ''' from the late-bound Replace calls on the Object, yields "".
    ''' </summary>
    Friend Function xTrim(ByVal s As Object, Optional ByVal stripCRLFyn As Boolean = False) As String

        Try

            s = Trim(s & "")
            'this neutralizes certain characters in a string that precede a closed curly brace in a json array.  cheap form of validation
            If InStr(Trim(s & ""), "[{") = 0 Then
                ' Only runs when the text has no "[{" sequence, so JSON array text keeps its
                ' backslashes and double quotes unchanged. Other text has each backslash replaced
                ' by "|" and each double quote by two single quotes.
                s = s.replace("\", "|")
                s = s.replace(Chr(34), "''")
            End If

            If stripCRLFyn Then
                s = s.replace(Chr(10), "").replace(Chr(13), "")
            End If

            Return s

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Val reads only the leading numeric part, so "12abc" gives 12, and "" or Nothing gives 0. Any
    ''' failure also returns 0.
    ''' </summary>
    Friend Function xVal(ByVal s) As Double

        Try

            s = Val(s & "")
            Return CDbl(s)

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Matches "true", "yes" and "y" case-insensitively after trimming, or any text whose leading
    ''' number is 1 or -1. -1 is included because it is the VB value of True, so "-1" and "1.0" both
    ''' return True and everything else returns False.
    ''' </summary>
    Friend Function xTrue(ByVal s) As Boolean

        Try

            s = Trim(s)

            If LCase(s) = "true" Then
                Return True
            End If

            If LCase(s) = "yes" Then
                Return True
            End If

            If LCase(s) = "y" Then
                Return True
            End If

            If Val(s) = 1 Then
                Return True
            End If

            If Val(s) = -1 Then
                Return True
            End If

            Return False 'otherwise

        Catch ex As Exception
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Encodes each character as two digits by adding 70 to its character code and keeping the last
    ''' two digits. For example, "A" (65) becomes 135 and is written as "35". alphaX reverses this,
    ''' and only codes 30 to 129 give a three-digit sum that starts with 1 and round-trips.
    ''' </summary>
    Friend Function numericX_vb(ByVal s As String) As String

        'must correspond with js function
        Try

            Dim ss As String = ""
            Dim p As Integer = 0
            While p < s.Length
                ss &= (Val(Asc(New String(s.ToCharArray(p, 1)))) + 70).ToString.Substring(1, 2)
                p += 1
            End While
            Return ss

        Catch ex As Exception
            Return ""
        End Try

    End Function
    Friend Function alphaX(ByVal s As String) As String

        'must correspond with js function
        Dim ss As String = ""
        Dim c As Integer
        Dim p As Integer = 1
        While p <= Len(s)
            ' Puts the "1" back in front of each digit pair and subtracts 70, so "35" becomes 135
            ' - 70 = 65, which is "A". The loop steps by two because every character was encoded
            ' as two digits.
            c = Val("1" & Mid(s, p, 2)) - 70
            ss &= Chr(c)
            p += 2
        End While
        Return ss

    End Function

    ''' <summary>
    ''' Appends one line to a per-day file under Logs. Line breaks in the message become spaces so
    ''' each entry stays on a single line. FileShare.Write lets other callers append to the same
    ''' file at the same time.
    ''' </summary>
    Friend Sub addToLogFile(ByVal msg As String, Optional ByVal FolderLocation As String = "")

        If msg = "" Then Exit Sub
        clearPriorLog()
        Try

            Dim fFldr As String = AppDomain.CurrentDomain.BaseDirectory & "Logs"
            If FolderLocation > "" Then
                ' Flattens the optional subfolder name into a single folder name, so "C:\My Data"
                ' becomes "C_My_Data".
                fFldr = fFldr & "\" & FolderLocation.Replace(":", "").Replace("\", "_").Replace(" ", "_")
            End If
            Dim fFile As String = "PeachAPILog_" & Format(Today, "yyyyMMdd")
            Dim fName As String = fFldr & "\" & fFile & ".txt"
            If Not IO.Directory.Exists(fFldr) Then IO.Directory.CreateDirectory(fFldr)
            Dim fs As New FileStream(fName, FileMode.Append, FileAccess.Write, FileShare.Write)
            Dim wf As New StreamWriter(fs)
            Try
                msg = msg.Replace(Chr(10), " ").Replace(Chr(13), " ")
                wf.WriteLine("# " & Now & " (" & apiLogVer & "): " & msg)
            Catch ex As Exception
            End Try
            ' Closing happens outside the inner Try, so a failed write still releases the file.
            wf.Close()
            fs.Close()

        Catch ex As Exception
            ' log file writing is not critical to ops; do not Throw; just move on without logging ...
        End Try

    End Sub

    ''' <summary>
    ''' Renames the base-folder PeachAPILog.txt to PeachAPILog_Prior.txt. If the _Prior file already
    ''' exists, File.Move throws, the error is swallowed, and the original file stays where it is.
    ''' </summary>
    Friend Sub clearPriorLog()

        Try

            Dim fName As String = AppDomain.CurrentDomain.BaseDirectory & "PeachAPILog.txt"
            If File.Exists(fName) Then
                File.Move(fName, fName.Replace(".txt", "_Prior.txt"))
            End If

        Catch ex As Exception
            'log file writing is not critical to ops; do not Throw; just move on without logging ...
        End Try

    End Sub

    ''' <summary>
    ''' Works like addToLogFile but writes to Logs\Misc and puts the session key in front of the
    ''' message.
    ''' </summary>
    Friend Sub miscLogFile(ByVal msg As String, ByVal sessionKey As String)

        If msg = "" Then Exit Sub

        Try

            Dim fFldr As String = AppDomain.CurrentDomain.BaseDirectory & "Logs\Misc"
            Dim fFile As String = "PeachAPIMiscLog_" & Format(Today, "yyyyMMdd")
            Dim fName As String = fFldr & "\" & fFile & ".txt"
            If Not IO.Directory.Exists(fFldr) Then IO.Directory.CreateDirectory(fFldr)
            Dim fs As New FileStream(fName, FileMode.Append, FileAccess.Write, FileShare.Write)
            Dim wf As New StreamWriter(fs)
            Try
                msg = msg.Replace(Chr(10), " ").Replace(Chr(13), " ")
                wf.WriteLine("# " & Now & " (" & apiLogVer & "): " & sessionKey & " #" & msg)
            Catch ex As Exception
            End Try
            wf.Close()
            fs.Close()

        Catch ex As Exception
            ' log file writing is not critical to ops; do not Throw; just move on without logging ...
        End Try

    End Sub

    ''' <summary>
    ''' Returns "Success", or a message starting with "!" if the zip file is missing or extraction
    ''' fails. Folders are created as needed and existing files are overwritten by File.Create.
    ''' </summary>
    Friend Function ExtractZipFile(ByVal archiveFilenameIn As String, ByVal outFolder As String, ByVal password As String) As String

        Dim zf As ZipFile = Nothing
        Try

            If Not File.Exists(archiveFilenameIn) Then
                Return "! Zip File not found..."
            End If

            Dim fs As FileStream = File.OpenRead(archiveFilenameIn)
            zf = New ICSharpCode.SharpZipLib.Zip.ZipFile(fs)
            If Not String.IsNullOrEmpty(password) Then
                zf.Password = password      ' AES encrypted entries are handled automatically
            End If
            For Each zipEntry As ZipEntry In zf
                If Not zipEntry.IsFile Then
                    Continue For           ' Ignore directories
                End If

                Dim entryFileName As String = zipEntry.Name
                ' Optionally match entrynames against a selection list here
                ' to skip as desired.
                ' The unpacked length is available in the zipEntry.Size property.
                Dim buffer As Byte() = New Byte(4095) {}
                ' 4K is optimum
                Dim zipStream As Stream = zf.GetInputStream(zipEntry)
                ' Manipulate the output filename here as desired.
                Dim fullZipToPath As String = Path.Combine(outFolder, entryFileName)
                ' skip entries that would be written outside the target folder
                Dim rootPath As String = Path.GetFullPath(Path.Combine(outFolder, ".")).TrimEnd("\"c, "/"c) & Path.DirectorySeparatorChar
                If Not Path.GetFullPath(fullZipToPath).StartsWith(rootPath, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If
                Dim directoryName As String = Path.GetDirectoryName(fullZipToPath)
                If directoryName.Length > 0 Then
                    Directory.CreateDirectory(directoryName)
                End If

                ' Unzip file in buffered chunks. This is just as fast as unpacking
                ' to a buffer the full size of the file.
                Using streamWriter As FileStream = File.Create(fullZipToPath)
                    StreamUtils.Copy(zipStream, streamWriter, buffer)
                End Using
            Next
        Catch ex As Exception
            Return "!Extracting - " & ex.Message
            'note: if file written after aes encoding, will attempt to ovewrite and get permission denied error
        Finally
            If zf IsNot Nothing Then
                ' Setting IsStreamOwner before Close makes the zip also close the FileStream
                ' opened above.
                zf.IsStreamOwner = True
                zf.Close()
            End If
        End Try

        Return "Success"

    End Function

    ''' <summary>
    ''' wait(1) sleeps 11 times for 100 ms, because 0 To 10 is inclusive. The busy loop then spins
    ''' until the rounded seconds value changes. CInt rounds to the nearest whole number, so the
    ''' change comes at a half-second boundary.
    ''' </summary>
    Friend Sub Delay()
        wait(1)
        Dim ts As Integer = CInt(Now.TimeOfDay.TotalSeconds)
        While ts = CInt(Now.TimeOfDay.TotalSeconds)
            'Do nothing ... kills time until Now resolves to a new second.
        End While
    End Sub
    Private Sub wait(ByVal seconds As Integer)
        'Starts a loop for designated amount of seconds.
        Dim oCtr As Integer = 0
        Dim i As Integer = seconds * 10
        For oCtr = 0 To i
            System.Threading.Thread.Sleep(100)
        Next
    End Sub

    Friend Function setProtocol(ByVal ServerIP As String) As String

        Dim strProtocol As String = "http://"
        If InStr(LCase(ServerIP), "http") = 1 Then
            strProtocol = ""
        End If

        Return strProtocol & ServerIP

    End Function

    ''' <summary>
    ''' Weights each of the first 300 character codes by the square of its position, then maps the
    ''' sum into the range 90000000 to 99999999. For example, "ab" gives 97*1 + 98*4 = 489, which
    ''' becomes 90000489.
    ''' </summary>
    Friend Function fnPOLKey(ByVal strParam As String) As String

        'No Key sent, so must calculate ...
        Dim db As Double
        For ctr As Integer = 1 To Len(strParam)
            If ctr <= 300 Then
                db += (Asc(Mid(strParam, ctr, 1)) * ctr * ctr)
            End If
        Next
        db = ((db Mod 10000000) + 90000000)

        ' A parameter string that already contains "&key" is returned unchanged, and the computed
        ' value is discarded.
        If InStr(LCase(strParam), "&key") > 0 Then 'parameter contains ...&key=xxxxxxxxxNnnnnnn
            Return strParam
        Else
            Dim t As String = Now.ToFileTime
            ' Replaces the first digit of the current file-time number with "O" before it is
            ' appended after the 8-digit sum.
            Mid(t, 1, 1) = "O"
            Return strParam & "&key=" & Trim(Str(db)) & t
        End If

    End Function

    ''' <summary>
    ''' Swaps &amp; for ^ and &lt; for ` in the text.
    ''' </summary>
    Friend Function fnWeb(ByVal str As String) As String
        Return str.Replace("&", "^").Replace("<", "`")
    End Function

    Friend Function ReplaceTxt(ByVal strSearch As String, ByVal strFind As String, ByVal strReplace As String) As String

        ' If any argument is empty the input is returned as it is, so this cannot be used to
        ' delete text. Matching ignores letter case because of CompareMethod.Text.
        If strSearch = "" Or strFind = "" Or strReplace = "" Then
            Return strSearch
        End If

        strSearch = Replace(strSearch, strFind, strReplace, , , CompareMethod.Text)
        Return strSearch

    End Function

End Module
