Option Compare Text

Imports GemBox.Spreadsheet
Imports PeachOnlineServer

Partial Public Class GenerateXLReport

    Function AddGrouping(ByVal grp1 As String) As String
        Dim grpSQL As String

        ' Parentheses are dropped before matching, so "Month(pbstrans.duedate)" reaches the
        ' "monthpbstrans.duedate" case; with Option Compare Text the comparisons below ignore
        ' case anyway.
        grp1 = LCase(grp1)
        grp1 = grp1.Replace("(", "")
        grp1 = grp1.Replace(")", "")


        grpSQL = ""
        If grp1 = "product.part" Then
            ' Code-plus-name cases join the code and a name with ' - ' so one group label
            ' shows both, which means the caller's query must include the joined table named
            ' here (group, subgroup, supplier, salesman and so on).
            grpSQL = " Product.part & ' - ' & product.descr "
        ElseIf grp1 = "product.grpcode" Then
            grpSQL = " Product.grpcode & ' - ' & [group].name "
        ElseIf grp1 = "product.subgroup" Then
            grpSQL = " Product.subgroup & ' - ' & subgroup.name "
        ElseIf grp1 = "product.prefsupp" Then
            grpSQL = " Product.prefsupp & ' - ' & supplier.name "
        ElseIf grp1 = "product.prefsupp2" Then
            grpSQL = " Product.prefsupp2 & ' - ' & supplier.name "
        ElseIf grp1 = "product.location" Then
            grpSQL = " Product.location "
        ElseIf grp1 = "product.codefield" Then
            grpSQL = " Product.codefield "
        ElseIf grp1 = "product.category" Then
            grpSQL = " Product.category "

        ElseIf grp1 = "customer.custcode" Then
            grpSQL = " customer.custcode & ' - ' & customer.name "
        ElseIf grp1 = "customer.salesman" Then
            grpSQL = " customer.salesman & ' - ' & salesman.name "
        ElseIf grp1 = "customer.area" Then
            grpSQL = " customer.area & ' - ' & areas.name "
        ElseIf grp1 = "customer.courier" Then
            grpSQL = " customer.courier "
        ElseIf grp1 = "customer.rptcode" Then
            grpSQL = " customer.rptcode "
        ElseIf grp1 = "customer.mktcode" Then
            grpSQL = " customer.mktcode "
        ElseIf grp1 = "customer.cycle" Then
            grpSQL = " customer.cycle "
        ElseIf grp1 = "customer.pcode" Then
            grpSQL = " customer.pcode "
        ElseIf grp1 = "customer.delpcode" Then
            grpSQL = " customer.delpcode "
        ElseIf grp1 = "customer.priceas" Then
            grpSQL = " customer.priceas "
        ElseIf grp1 = "customer.pricelvl" Then
            grpSQL = " customer.pricelvl "

        ElseIf grp1 = "supplier.rptcode" Then
            grpSQL = " supplier.rptcode "
        ElseIf grp1 = "supplier.cycle" Then
            grpSQL = " supplier.cycle "
        ElseIf grp1 = "supplier.method" Then
            grpSQL = " supplier.method "
        ElseIf grp1 = "supplier.pcode" Then
            grpSQL = " supplier.pcode "
        ElseIf grp1 = "supplier.delpcode" Then
            grpSQL = " supplier.delpcode "
        ElseIf grp1 = "supplier.glcode" Then
            grpSQL = " supplier.glcode & ' - ' & gledger.name "
        ElseIf grp1 = "supplier.suppcode" Then
            grpSQL = " supplier.suppcode & ' - ' & supplier.name"

        ElseIf grp1 = "pbstrans.custcode" Then
            grpSQL = " pbstrans.custcode & ' - ' & customer.name "
        ElseIf grp1 = "pbstrans.billto" Then
            grpSQL = " pbstrans.billto "
        ElseIf grp1 = "pbstrans.salesman" Then
            grpSQL = " pbstrans.salesman & ' - ' & salesman.name "
        ElseIf grp1 = "pbstrans.courier" Then
            grpSQL = " pbstrans.courier "
        ElseIf grp1 = "pbstrans.duedate" Or grp1 = "daily" Then
            grpSQL = " pbstrans.duedate "
        ElseIf grp1 = "monthpbstrans.duedate" Then
            grpSQL = " month(pbstrans.duedate) "
        End If

        ' Any grouping not listed returns an empty string, so callers get no grouping
        ' expression rather than an error.
        Return grpSQL
    End Function



    Function getSubTotalPercentage(fValue As String, subTotalVal() As Double, rowNo As Integer) As Double
        Try
            Dim formula As String = colOrgFormula(rowNo)
            Dim n1 As Double = 0
            Dim n2 As Double = 0
            Dim f1 As Double = 0

            Dim cnt As Integer = 0
            Dim val(2) As String
            ' Wraps each "@" field in braces so the split below can find it, e.g. "@Profit /
            ' @Sales" becomes "{@Profit} / {@Sales}".
            For c As Integer = 0 To colField.Count - 1
                If Mid(colField(c), 1, 1) = "@" Then

                    formula = formula.Replace(colField(c), "{" & colField(c) & "}")
                End If
            Next

            ' After splitting on "{", every piece but the first begins with a field name that
            ' ends at "}"; the first piece is the text before any field.
            Dim fml() As String = xTrim(formula).Replace(",", " ").Split("{")
            Dim fld As String = ""

            If fml.Length > 1 Then
                For k As Integer = 1 To fml.Length - 1
                    fld = fml(k).Split("}")(0)
                    For c As Integer = 0 To colField.Count - 1
                        If fld = colField(c) Then
                            ' Takes the subtotal at the same index as the matched field,
                            ' storing it in a three-slot text array; a fourth matched field
                            ' overflows it and the catch returns 0.
                            val(cnt) = subTotalVal(c)
                            cnt += 1
                            Exit For
                        End If
                    Next
                Next
                ' Two fields yield the first over the second as a fraction, not times 100:
                ' with subtotals 25 and 100 the result is 0.25. If either value is zero the
                ' result stays 0.
                If cnt = 2 Then
                    If val(0) <> 0 And val(1) <> 0 Then
                        f1 = val(0) / val(1)
                    End If
                End If

                ' With three fields the second is divided by the third.
                If cnt = 3 Then
                    If val(0) <> 0 And val(1) <> 0 And val(2) <> 0 Then
                        f1 = val(1) / val(2)
                    End If

                End If
            End If
            Return f1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Function getTotalPercentage(fvalue As String, totalVal() As Double, rowNo As Integer) As Double
        Dim pc As Double = 0
        ' Same formula lookup and division, applied to grand totals instead of group
        ' subtotals.
        pc = getSubTotalPercentage(fvalue, totalVal, rowNo)
        Return pc
    End Function

    Function alphaX(ByVal s As String) As String
        Dim c As Integer
        Dim i As Integer
        Dim s1 As String = ""

        For i = 1 To Len(s) Step 2
            ' Each two-character pair is read as a number with "1" in front, less 70, then
            ' turned into a character; pair "35" gives 135 - 70 = 65.
            c = Val("1" & Mid(s, i, 2)) - 70
            s1 = s1 & Chr(c)
        Next
        Return (s1)
    End Function
    Function xTrue(ByVal s) As Boolean
        ' Appending "" turns Nothing into an empty string before trimming.
        s = Trim(s & "")
        s = LCase(s)
        ' Only blank, "0", "no" and "false" (trimmed, any case) count as false; anything else,
        ' such as "n" or "off", is true.
        If s = "" Then Return False
        If s = "0" Then Return False
        If s = "no" Then Return False
        If s = "false" Then Return False

        Return True
    End Function
    Function xTrim(ByVal s) As String
        Try
            ' DBNull is checked first and returns an empty string.
            If IsDBNull(s) Then Return ""
            s = Trim(s & "")
            Return s
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Function xVal(ByVal s) As Double
        Try
            ' Val reads the leading number and stops at the first character it can't use, so
            ' "12abc" gives 12 and "abc" gives 0; it always takes a period as the decimal
            ' point, whatever the culture.
            s = Val(s & "")
            Return s
        Catch ex As Exception
            Return 0
        End Try

    End Function
    Function fnWeb(ByVal s As String) As String
        ' Swaps "<" for a backtick and "&" for a caret so the text can't open a tag or an
        ' entity; nothing here reverses it, and a Nothing argument throws.
        s = s.Replace("<", "`").Replace("&", "^")
        Return s
    End Function

End Class
