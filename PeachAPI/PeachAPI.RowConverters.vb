Option Strict Off
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports PeachOnlineServer
Imports FentaZa
Imports PeachAPI.Share

Imports System.Security.Cryptography
Imports System.Web.Script.Serialization

Imports System.Web.Script.Services
Imports System.Web.UI
Imports FentaZa.Share.Tool
Imports System.Web.UI.WebControls

Partial Public Class PeachAPI
    Inherits System.Web.UI.Page
    Partial Friend Class f
        ''' <summary>
        ''' Each DataTable field here supplies the column list for one converter below. A field left
        ''' as Nothing makes its converter throw when called.
        ''' </summary>
        Public bk As DataTable
        Public bl As DataTable
        Public bm As DataTable
        Public bn As DataTable

        Public bo As DataTable
        Public bp As DataTable
        Public bq As DataTable


        Public br As DataTable

        ''' <summary>
        ''' Keys and column order come from br, not from dr's own table. Each cell is read through
        ''' the DataColumn indexer, so dr must belong to br itself or the lookup throws. Keys are
        ''' col.ToString(), which is the column name for columns without an expression. Example: a
        ''' br row with columns Code and Name gives two entries, Code and Name, each holding
        ''' xTrim(cell, False).
        ''' </summary>
        Function toArrayData(ByVal dr As DataRow) As Dictionary(Of String, String)
            Return br.Columns.Cast(Of DataColumn).ToDictionary(Function(col) col.ToString(), Function(col) xTrim(dr(col), False))
        End Function

        ''' <summary>
        ''' This works like toArrayData but is bound to bk. Each variant's body fixes the table it
        ''' reads, so rows passed in must come from that table.
        ''' </summary>
        Function toArrayDataST00(ByVal dr As DataRow) As Dictionary(Of String, String)
            Return bk.Columns.Cast(Of DataColumn).ToDictionary(Function(col) col.ToString(), Function(col) xTrim(dr(col), False))
        End Function


        Function toArrayDataST02(ByVal dr As DataRow) As Dictionary(Of String, String)
            Return bl.Columns.Cast(Of DataColumn).ToDictionary(Function(col) col.ToString(), Function(col) xTrim(dr(col), False))
        End Function

        Function toArrayDataST04(ByVal dr As DataRow) As Dictionary(Of String, String)
            Return bm.Columns.Cast(Of DataColumn).ToDictionary(Function(col) col.ToString(), Function(col) xTrim(dr(col), False))
        End Function

        Function toArrayDataST06(ByVal dr As DataRow) As Dictionary(Of String, String)
            ' ST06 reads bq, while ST07 reads bp and ST08 reads bo. The suffix order does not
            ' follow the field order.
            Return bq.Columns.Cast(Of DataColumn).ToDictionary(Function(col) col.ToString(), Function(col) xTrim(dr(col), False))
        End Function


        Function toArrayDataST07(ByVal dr As DataRow) As Dictionary(Of String, String)
            Return bp.Columns.Cast(Of DataColumn).ToDictionary(Function(col) col.ToString(), Function(col) xTrim(dr(col), False))
        End Function


        Function toArrayDataST08(ByVal dr As DataRow) As Dictionary(Of String, String)
            Return bo.Columns.Cast(Of DataColumn).ToDictionary(Function(col) col.ToString(), Function(col) xTrim(dr(col), False))
        End Function


        Function toArrayDataCU20(ByVal dr As DataRow) As Dictionary(Of String, String)
            ' CU20 reads bn.
            Return bn.Columns.Cast(Of DataColumn).ToDictionary(Function(col) col.ToString(), Function(col) xTrim(dr(col), False))
        End Function
    End Class

    Friend Class o
        Public cr As DataSet


        ''' <summary>
        ''' Columns come from cr.Tables(0), so cr must hold at least one table and dr must come from
        ''' that first table. Rows from any later table in the set throw.
        ''' </summary>
        Function toArrayDataSFenDist(ByVal dr As DataRow) As Dictionary(Of String, String)
            Return cr.Tables(0).Columns.Cast(Of DataColumn).ToDictionary(Function(col) col.ToString(), Function(col) xTrim(dr(col), False))
        End Function
    End Class
    Friend Class q
        Public cv As DataSet

        Function toArrayDataSB37(ByVal dr As DataRow) As Dictionary(Of String, String)
            ' This uses the same first-table rule as o, applied to cv.
            Return cv.Tables(0).Columns.Cast(Of DataColumn).ToDictionary(Function(col) col.ToString(), Function(col) xTrim(dr(col), False))
        End Function

    End Class

    Friend Class t
        Public cz As DataTable


        Function toArrayDataSF00(ByVal dr As DataRow) As Dictionary(Of String, String)
            ' This works like f's converters, bound to the single table cz.
            Return cz.Columns.Cast(Of DataColumn).ToDictionary(Function(col) col.ToString(), Function(col) xTrim(dr(col), False))
        End Function

    End Class

End Class
''' <summary>
''' Every property stays Nothing until a caller sets it. Nothing in the class fills or checks them.
''' </summary>
Public Class connectionProfile
    Public Property ErrorMsg As String
    Public Property DBLcn As String
    Public Property ServerIP As String
End Class
