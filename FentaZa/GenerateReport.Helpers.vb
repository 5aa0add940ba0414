Option Compare Text

Partial Public Class GenerateReport

    ''' <summary>
    ''' Adds a join to a " from ..." clause, bracketing the tables already there as Access needs for a chain of joins.
    ''' </summary>
    Private Function addJoin(ByVal fromClause As String, ByVal joinText As String) As String
        Return Replace(fromClause, " from ", " from (", 1, 1, CompareMethod.Text) & " " & joinText & ")"
    End Function

    ''' <summary>
    ''' The report's rows with prices for a customer: the rows as GetPBSData reads them, priced by
    ''' GetCustomerPricingDT when a customer code is given.
    ''' </summary>
    Private Function GetProductPriceDS(ByVal sql As String, ByVal tableName As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal maxRecords As Integer) As DataSet
        Dim ds As DataSet = GetPBSData(sql, tableName, DBLocation, "", maxRecords, True)
        If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)
        If Trim(CustCode) = "" Then Return ds
        Dim dt As DataTable = NetObj.GetCustomerPricingDT(ds.Tables(0), DBLocation, CustCode, False, False)
        If Mid(dt.TableName, 1, 1) = "!" Then Throw New Exception(dt.TableName)
        dt.TableName = tableName
        ds.Tables.Clear()
        ds.Tables.Add(dt)
        Return ds
    End Function

    ''' <summary>
    ''' The source b() compiles at run time for a report's Code block: its functions as members of
    ''' ReportFunctions.EvalRunTime, each taking and returning the DataRow it works on.
    ''' </summary>
    Private Function buildFunctionWrapper(ByVal code As String) As String
        Return "Imports System" & vbCrLf & "Imports System.Data" & vbCrLf & "Imports Microsoft.VisualBasic" & vbCrLf &
            "Namespace ReportFunctions" & vbCrLf & "Public Class EvalRunTime" & vbCrLf & code & vbCrLf &
            "End Class" & vbCrLf & "End Namespace" & vbCrLf
    End Function

End Class
