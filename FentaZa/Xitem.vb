Imports GemBox.Spreadsheet

''' <summary>
''' What a report routine hands back: the workbook it built and "Success", or "!" and the reason.
''' </summary>
Public Class Xitem
    Public xEF As ExcelFile
    Public xResult As String = ""
End Class
