Option Compare Text
Option Explicit On
Imports System.Web
Imports System.Web.HttpContext

Imports System.Math
Imports GemBox.Spreadsheet
Imports System.Drawing.Color
Imports Microsoft.Reporting.WebForms '09Jun14 to be used to create reports
Imports System.Reflection.Assembly
Imports System.Data.SqlClient


Partial Public Class GenerateReport
  Public Function infoMonthHeaders(ByVal dsRpt As DataSet) As DataSet
    ' Row 0 must exist, or these assignments and the pbsdate read below throw.
    dsRpt.Tables("info").Rows(0)("m(1)") = ""
    dsRpt.Tables("info").Rows(0)("m(2)") = ""
    dsRpt.Tables("info").Rows(0)("m(3)") = ""
    dsRpt.Tables("info").Rows(0)("m(4)") = ""
    dsRpt.Tables("info").Rows(0)("m(5)") = ""
    dsRpt.Tables("info").Rows(0)("m(6)") = ""
    dsRpt.Tables("info").Rows(0)("m(7)") = ""
    dsRpt.Tables("info").Rows(0)("m(8)") = ""
    dsRpt.Tables("info").Rows(0)("m(9)") = ""
    dsRpt.Tables("info").Rows(0)("m(10)") = ""
    dsRpt.Tables("info").Rows(0)("m(11)") = ""
    dsRpt.Tables("info").Rows(0)("m(12)") = ""
    ' The date is formatted to text and converted back to Date, so the cell must hold a date.
    Dim d01 As Date = Format(dsRpt.Tables("info").Rows(0)("pbsdate"), "dd/MMM/yyyy")
    Dim R As DataRow
    ' Every row gets the same twelve names, all from row 0's pbsdate.
    For N = 0 To dsRpt.Tables("info").Rows.Count - 1
      R = dsRpt.Tables("info").Rows(N)
      ' m(12) is the report month and m(1) is eleven months earlier, so a March report date gives
      ' m(12) = Mar and m(1) = Apr.
      R("m(12)") = MonthName(Month(d01), True)
      R("m(11)") = MonthName(Month(DateAdd(DateInterval.Month, -1, d01)), True)
      R("m(10)") = MonthName(Month(DateAdd(DateInterval.Month, -2, d01)), True)
      R("m(9)") = MonthName(Month(DateAdd(DateInterval.Month, -3, d01)), True)
      R("m(8)") = MonthName(Month(DateAdd(DateInterval.Month, -4, d01)), True)
      R("m(7)") = MonthName(Month(DateAdd(DateInterval.Month, -5, d01)), True)
      R("m(6)") = MonthName(Month(DateAdd(DateInterval.Month, -6, d01)), True)
      R("m(5)") = MonthName(Month(DateAdd(DateInterval.Month, -7, d01)), True)
      R("m(4)") = MonthName(Month(DateAdd(DateInterval.Month, -8, d01)), True)
      R("m(3)") = MonthName(Month(DateAdd(DateInterval.Month, -9, d01)), True)
      R("m(2)") = MonthName(Month(DateAdd(DateInterval.Month, -10, d01)), True)
      R("m(1)") = MonthName(Month(DateAdd(DateInterval.Month, -11, d01)), True)
    Next
    Return dsRpt
  End Function
  ''' <summary>
  ''' Fills every column named calc_&lt;source&gt;_&lt;field&gt;_&lt;ty|ly&gt; by adding that row's
  ''' source value when its duedate falls in the period. Field is today, wtd, mtd or ytd.
  ''' </summary>
  Public Function calcSpecificDateRange(ByVal dt As DataTable, ByVal DBLocation As String) As DataTable
    Dim vals As String()
    Dim field As String
    Dim startDate, endDate, dFrom, dTo, yFrom, yTo, rptdate As Date
    Dim lyToday, lyStartDate, lyEndDate, lyFrom, lyTo, lyYFrom, lyYTo As Date
    Dim dcol As DataColumn
    Dim i, j, yearendmth, yearstartmth As Integer, s, sDataSource As String
    Dim dtrptdate As DataTable
    Try
      dtrptdate = NetObj.GetPBSData("select pbsdate, YearEndMth" _
                                                      & " from info", "info", DBLocation, "", 0, False, "", "", False, "").Tables(0)
      ' Only the first row of info is used.
      rptdate = Trim(dtrptdate.Rows(0)("Pbsdate") & "")
      yearendmth = Val(dtrptdate.Rows(0)("YearEndMth") & "")
      ' A YearEndMth of 12 wraps to a start month of 1.
      yearstartmth = yearendmth + 1
      If yearstartmth = 13 Then yearstartmth = 1
      ' DayOfWeek counts Sunday as 0, so a Wednesday (3) moves back (3 + 6) Mod 7 = 2 days to Monday, and
      ' the week runs Monday to Sunday.
      startDate = DateAdd(DateInterval.Day, -((Val(rptdate.DayOfWeek) + 6) Mod 7), rptdate) '---------------------------------------------------------------------------
      endDate = DateAdd(DateInterval.Day, 6, startDate) '---------------------------------------------------------- start and end date of current week
      dFrom = DateSerial(Year(rptdate), Month(rptdate), 1) '------------------------------------------------------------------------------------
      dTo = DateAdd(DateInterval.Month, 1, dFrom) '-------------------------------------------------------------Start and end of current month date
      dTo = DateAdd(DateInterval.Day, -1, dTo)
      ' The year starts in the report date's calendar year when its month is on or after the start
      ' month, else the year before. With YearEndMth 6 and a report date in March Y, it runs from
      ' 1 July Y-1 to 30 June Y.
      yFrom = DateSerial(If(Month(rptdate) >= yearstartmth, Year(rptdate), Year(rptdate) - 1), yearstartmth, 1) '---------------------------------------------------Start and end date of current year
      yTo = DateAdd(DateInterval.Day, -1, yFrom)
      yTo = DateAdd(DateInterval.Year, 1, yTo)
      lyToday = DateAdd(DateInterval.Year, -1, rptdate) '------------------------------------------------------------------------------Same day last year
      lyStartDate = DateAdd(DateInterval.Year, -1, startDate) '-------------------------------------------- Start and end of same period last year current week
      lyEndDate = DateAdd(DateInterval.Year, -1, endDate)
      lyFrom = DateAdd(DateInterval.Year, -1, dFrom) '------------------------------------------ Start and end of same period last year current month
      lyTo = DateAdd(DateInterval.Year, -1, dTo)
      lyYFrom = DateAdd(DateInterval.Year, -1, yFrom) '-------------------------------Start and end of complete previous year corresponding to current year 
      lyYTo = DateAdd(DateInterval.Year, -1, yTo)
      For i = 0 To dt.Rows.Count - 1
        For j = 0 To dt.Columns.Count - 1
          dcol = dt.Columns(j)
          If Mid(LCase(dcol.ColumnName), 1, 5) = "calc_" Then
            ' The name is split on every underscore, so a source name that contains one shifts the
            ' parts. A name with fewer than four parts throws, and the Catch passes the error on.
            vals = dcol.ColumnName.Split("_")
            sDataSource = vals(1)
            field = vals(2)
            s = vals(3)
            ' Comparisons here are case-insensitive under Option Compare Text.
            If dt.Columns.Contains(sDataSource) And dt.Columns.Contains("duedate") Then
              If s = "ty" Then
                If field = "today" Then
                  ' The calc cell adds to its own current value, so it must start empty or zero.
                  ' Running the method twice counts each value twice.
                  If dt.Rows(i)("duedate") = rptdate Then dt.Rows(i)(dcol) = Val(dt.Rows(i)(dcol)) + Val(dt.Rows(i)(sDataSource)) ' today
                End If
                If field = "wtd" Then
                  If dt.Rows(i)("duedate") >= startDate And dt.Rows(i)("duedate") <= endDate Then dt.Rows(i)(dcol) = Val(dt.Rows(i)(dcol)) + Val(dt.Rows(i)(sDataSource))
                End If
                If field = "mtd" Then
                  If dt.Rows(i)("duedate") >= dFrom And dt.Rows(i)("duedate") <= dTo Then dt.Rows(i)(dcol) = Val(dt.Rows(i)(dcol)) + Val(dt.Rows(i)(sDataSource))
                End If
                If field = "ytd" Then
                  If dt.Rows(i)("duedate") >= yFrom And dt.Rows(i)("duedate") <= yTo Then dt.Rows(i)(dcol) = Val(dt.Rows(i)(dcol)) + Val(dt.Rows(i)(sDataSource))
                End If
              ElseIf s = "ly" Then
                If field = "today" Then
                  If dt.Rows(i)("duedate") = lyToday Then dt.Rows(i)(dcol) = Val(dt.Rows(i)(dcol)) + Val(dt.Rows(i)(sDataSource)) ' today one year ago
                End If
                If field = "wtd" Then
                  If dt.Rows(i)("duedate") >= lyStartDate And dt.Rows(i)("duedate") <= lyEndDate Then dt.Rows(i)(dcol) = Val(dt.Rows(i)(dcol)) + Val(dt.Rows(i)(sDataSource))
                End If
                If field = "mtd" Then
                  If dt.Rows(i)("duedate") >= lyFrom And dt.Rows(i)("duedate") <= lyTo Then dt.Rows(i)(dcol) = Val(dt.Rows(i)(dcol)) + Val(dt.Rows(i)(sDataSource))
                End If
                If field = "ytd" Then
                  If dt.Rows(i)("duedate") >= lyYFrom And dt.Rows(i)("duedate") <= lyYTo Then dt.Rows(i)(dcol) = Val(dt.Rows(i)(dcol)) + Val(dt.Rows(i)(sDataSource))
                End If
              End If
            End If
          End If
        Next
      Next i
      Return dt
    Catch e As Exception
      Throw
    End Try
  End Function
  ''' <summary>
  ''' CM is the current month and TM the tested month, with a year fixed to start in July. CM = 9
  ''' accepts TM 7 to 9. CM = 3 accepts TM 7 to 12 and 1 to 3.
  ''' </summary>
  Public Function isFYMth(ByVal CM As Integer, ByVal TM As Integer) As Boolean
    If CM > 6 Then
      If TM > 6 And TM <= CM Then Return True
    Else
      If (TM > 6 And TM <= 12) Or (TM >= 1 And TM <= CM) Then Return True
    End If
    Return False
  End Function
  ''' <summary>
  ''' Converts months to a serial of year * 12 + month. It returns True when mth/yr lies from the
  ''' start of the financial year containing rptdate up to rptdate's month.
  ''' </summary>
  Public Function isFinYear(ByVal mth As Integer, ByVal yr As Integer, ByVal rptdate As Date) As Boolean
    Dim startDue As Integer, LastDue As Integer
    Dim yearEndMth As Integer
    Dim yearStartMth As Integer = 7, CurMth As Integer, curYr As Integer
    Dim DueYear As Integer
    Dim CurDate As Integer

    '26Jun2019 Adjuste yearEnth when using BYW
    If dsRpt.Tables.Contains("info") Then yearStartMth = Val(dsRpt.Tables("info").Rows(0)("YearEndMth") & "") + 1
    If yearStartMth = 1 Then yearStartMth = 7
    yearEndMth = yearStartMth - 1
    ' When YearEndMth is 12, the start month is 13. (Y-1) * 12 + 13 then equals Y * 12 + 1, which
    ' is January of year Y.
    If yearEndMth = 0 Then yearEndMth = 12
    CurMth = Month(rptdate)
    curYr = Year(rptdate)
    ' With YearEndMth 6 and rptdate in March Y, March is not after June, so DueYear is Y-1. The
    ' window then runs from July Y-1 to March Y.
    If CurMth > yearEndMth Then
      DueYear = curYr
    Else
      DueYear = curYr - 1
    End If
    CurDate = curYr * 12 + CurMth
    startDue = DueYear * 12 + yearStartMth
    LastDue = yr * 12 + mth
    If LastDue >= startDue And LastDue <= CurDate Then Return True
    Return False
  End Function
  ''' <summary>
  ''' Uses the same serial as isFinYear, shifted back a year. It covers the start of the prior
  ''' financial year up to the same month last year.
  ''' </summary>
  Public Function isPriorFinYear(ByVal mth As Integer, ByVal yr As Integer, ByVal rptdate As Date) As Boolean
    Dim startDue As Integer, LastDue As Integer
    Dim yearEndMth As Integer
    Dim yearStartMth As Integer = 7, CurMth As Integer, curYr As Integer
    Dim DueYear As Integer
    Dim CurDate As Integer

    '26Jun2019 Adjuste yearEnth when using BYW
    If dsRpt.Tables.Contains("info") Then yearStartMth = Val(dsRpt.Tables("info").Rows(0)("YearEndMth") & "") + 1
    If yearStartMth = 1 Then yearStartMth = 7
    yearEndMth = yearStartMth - 1
    If yearEndMth = 0 Then yearEndMth = 12
    CurMth = Month(rptdate)
    curYr = Year(rptdate)
    If CurMth > yearEndMth Then
      DueYear = curYr - 1
    Else
      DueYear = curYr - 2
    End If
    CurDate = curYr * 12 + CurMth
    startDue = DueYear * 12 + yearStartMth
    LastDue = yr * 12 + mth
    ' For rptdate in March Y with YearEndMth 6, the window runs from July Y-2 to March Y-1.
    If LastDue >= startDue And LastDue <= CurDate - 12 Then Return True
    Return False
  End Function

  ''' <summary>
  ''' Reads s two characters at a time. Each pair gets a leading "1", goes through Val, has 70 taken
  ''' off and becomes one character through Chr. A pair such as "65" gives 165 - 70 = 95. If s has
  ''' an odd length, the last pair has one digit.
  ''' </summary>
  Public Function alphaX(ByVal s As String) As String
    Dim Ch As Integer
    alphaX = ""
    For i = 1 To Len(s) Step 2
      Ch = Val("1" & Mid(s, i, 2)) - 70
      alphaX = alphaX & Chr(Ch)
    Next
  End Function
End Class
