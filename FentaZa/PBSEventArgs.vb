''' <summary>
''' The progress detail GenerateXLReport raises through Report_Progress.
''' </summary>
Public Class PBSEventArgs
    Inherits EventArgs

    Public Data As String
    Public DataFunction As String
    Public DataDuration As Integer
    Public DataSuccess As Boolean
    Public FormName As String = ""

    ''' <summary>
    ''' The constructor sets only Data, DataFunction and DataDuration, so DataSuccess stays False
    ''' and FormName stays empty until a caller assigns them.
    ''' </summary>
    Public Sub New(ByVal Data As String, ByVal DataFunction As String, ByVal DataDuration As Integer)
        Me.Data = Data
        Me.DataFunction = DataFunction
        Me.DataDuration = DataDuration
    End Sub
End Class
