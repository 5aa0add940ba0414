Option Compare Text
Imports Microsoft.VisualBasic
Imports System.Linq
Imports System.Web
Imports Microsoft.Reporting.WebForms
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.Page
Imports System.Text.RegularExpressions
Imports GemBox.Spreadsheet
Imports System.Math
Imports System.Security.Cryptography
Imports System.DirectoryServices

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Returns a new SELECT built from dtRpt's rows, joined to orgSQL's FROM and WHERE sections;
    ''' orgSQL's GROUP BY and ORDER BY are dropped from the result.
    ''' </summary>
    Public Function createMonthSQL(ByVal orgSQL As String, ByVal dtRpt As DataTable) As String
        Dim sqlTop As String = "" 'from
        Dim sqlFromTop As String = "" ' where, group by, order by
        Dim sqlOrderBy As String = "" 'order by
        Dim sqlGroupBy As String = "" 'group by
        Dim rowFld As DataRow
        Dim strMonthSQL As String
        Dim strSQLMonthName As String

        '2013-09-02
        'from Peach.Net -> Peach v12

        If InStr(LCase(orgSQL), " from ") > 0 Then
            ' Mid is 1-based, so each section keeps its leading space and runs to the end of
            ' orgSQL; later steps cut the tail sections back off.
            sqlTop = Mid(orgSQL, InStr(LCase(orgSQL), " from "), orgSQL.Length)
        End If
        If InStr(LCase(orgSQL), " where ") > 0 Then
            sqlFromTop = Mid(orgSQL, InStr(LCase(orgSQL), " where "), orgSQL.Length)
        End If
        ' GROUP BY and ORDER BY are looked for inside the FROM section, so they are found with or
        ' without a WHERE.
        If InStr(LCase(sqlTop), " group by ") > 0 Then
            sqlGroupBy = Mid(sqlTop, InStr(LCase(sqlTop), " group by "), sqlTop.Length)
        End If
        If InStr(LCase(sqlTop), " order by ") > 0 Then
            sqlOrderBy = Mid(sqlTop, InStr(LCase(sqlTop), " order by "), sqlTop.Length)
        End If
        ' ORDER BY follows GROUP BY, so it is removed from the GROUP BY text before that text is
        ' used for stripping.
        If sqlOrderBy > "" Then
            sqlGroupBy = sqlGroupBy.Replace(sqlOrderBy, "")
        End If
        If sqlOrderBy > "" Then
            sqlFromTop = sqlFromTop.Replace(sqlOrderBy, "")
        End If
        If sqlGroupBy > "" Then
            sqlFromTop = sqlFromTop.Replace(sqlGroupBy, "")
        End If
        ' Example: "Select a from T where x=1 order by a" gives sqlTop " from T" and sqlFromTop "
        ' where x=1" after these steps.
        If sqlOrderBy > "" Then
            sqlTop = sqlTop.Replace(sqlOrderBy, "")
        End If
        If sqlGroupBy > "" Then
            sqlTop = sqlTop.Replace(sqlGroupBy, "")
        End If
        If sqlFromTop > "" Then
            sqlTop = sqlTop.Replace(sqlFromTop, "")
        End If

        strMonthSQL = ""
        For i As Integer = 0 To dtRpt.Rows.Count - 1
            rowFld = dtRpt.Rows(i)
            strSQLMonthName = ""
            'this part is aware that the fields has alias
            If Mid(rowFld("field"), 1, 1) <> "!" Then
                If Mid(rowFld("field"), 1, 1) = "@" Then
                    If rowFld("Formula") & "" > "" Then
                        strSQLMonthName = rowFld("Formula")
                    End If
                Else
                    strSQLMonthName = rowFld("field")
                End If
                If strSQLMonthName > "" Then
                    ' The first chosen field adds "Select ", and later fields are preceded by
                    ' commas; if no row qualifies, the result has no SELECT.
                    If strMonthSQL > "" Then
                        strMonthSQL &= ","
                    Else
                        strMonthSQL = "Select "
                    End If
                    strMonthSQL &= strSQLMonthName
                End If
            End If
        Next

        createMonthSQL = strMonthSQL & " " & sqlTop & " " & sqlFromTop

    End Function

End Class
