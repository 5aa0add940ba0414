Option Compare Text
Imports System.Data.SqlClient
Imports System.Configuration.ConfigurationManager
Imports Microsoft.VisualBasic
Imports System.Data
Imports PeachOnlineServer.SQL
Imports PeachOnlineServer.Functions
Imports PeachOnlineServer.IO
Imports GemBox.Spreadsheet
Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Declared with the standard EventHandler delegate, so a handler receives a sender and an
    ''' EventArgs, and any progress detail must travel inside that EventArgs.
    ''' </summary>
    Public Event Report_Progress As EventHandler
    ''' <summary>
    ''' One PBSEventArgs per instance, built with two empty strings and zero, and shared by every
    ''' use of Args in this object.
    ''' </summary>
    Dim Args As New PBSEventArgs("", "", 0)

    Dim summaryOnly As Boolean
    ''' <summary>
    ''' Created with the object, so this list starts empty rather than Nothing, unlike the unsized
    ''' arrays around it.
    ''' </summary>
    Dim colArray As New ArrayList
    ''' <summary>
    ''' Declared without bounds, so each array stays Nothing until ReDim or an assignment sizes it;
    ''' reading an element before then raises NullReferenceException.
    ''' </summary>
    Dim colText() As String
    Dim colField() As String
    Dim colTotal() As Boolean
    Dim colFormat() As String
    Dim colFormula() As String
    Dim colRowNumber() As Integer
    Dim colWidth() As Integer
    Dim colBorder() As Boolean
    Dim colCount As Integer
    Dim colOrgFormula() As String
    Dim dtInfoCols As DataTable
    ''' <summary>
    ''' These total arrays are also unsized; a ReDim without Preserve resets every element to zero.
    ''' </summary>
    Dim SubTotalValue() As Double
    Dim TotalValue() As Double
    Dim SubGroupTotalValue() As Double
    Dim groupHeadingCaption As Boolean = False
    Dim subGroupHeadingCaption As Boolean = False
    Dim fieldsArray As New ArrayList()
    Dim columnFieldsArray As New ArrayList()
    Dim isCustomerSpecialPriceList As Boolean = False
    Dim isSpecial12MthReport As Boolean = False
    Dim isProdGrphReport As Boolean = False
    Dim isCustGrphReport As Boolean = False
    Dim isDetailedGLRpt As Boolean = False
    Dim isBankRecReport As Boolean = False
    Dim errorCatchMsg As String = ""
    Dim dtFilter As String = ""
    Dim rptTextOptions As String = ""
    Dim dailyDocReport As Boolean = False
    Dim reportType As String = ""
    Dim isTrialBalance As Boolean = False
    Dim is12MonthGLRpt As Boolean = False
    Dim isProfitLoss As Boolean = False
    Dim isBalanceSheet As Boolean = False
    Dim captionColumn As Integer = 0
    ''' <summary>
    ''' The same rule holds for all of these total arrays: each one is Nothing until it is sized.
    ''' </summary>
    Dim GPTotal() As Double
    Dim NPTotal() As Double
    Dim WCTotal() As Double
    Dim NATotal() As Double
    Dim NBTotal() As Double
    Dim GLINTotal() As Double
    Dim GLDETotal() As Double
    Dim GLOETotal() As Double
    Dim GLCRTotal() As Double
    Dim GLCATotal() As Double
    Dim GLCLTotal() As Double
    Dim GLNCATotal() As Double
    Dim GLNCLTotal() As Double
    Dim ColTotalsName() As String
    Dim ColTotalsValue1() As Double
    Dim ColTotalsValue2() As Double
    Dim subTotalNote As String = ""
    Dim TotalCalcVolume As Double = 0
    Dim reportName As String = ""
    Dim matchBillTo As Boolean = False
    Dim matchKitParent As Boolean = False
    Dim validationKey As String = ""
    Dim validationPinCode As String = ""
    Dim footerNote As String = ""
    Dim devMode As Boolean = False
    Dim bypassKeyValidation As Boolean = False
    Dim productCurrCost As Double = 0
    Dim productVolume As Double = 0
    Dim TotalConsolidatedVolume As Double = 0
    Dim orderByPerformance As Boolean = False
    ' Set boolean flag to use 3 month column names from chosen financial year start month
    Dim useMonthNamesFromFinYear As Boolean = False
    Dim isWorkShopReport As Boolean = False

    Public Sub New()
        ' Sets en-AU on the whole current thread, not just this object, so later conversions on
        ' that thread (ToString, CDate, CDbl) read a short date day before month; the setting
        ' stays until something changes it.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
    End Sub
End Class
