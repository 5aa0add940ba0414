' Stands in for GemBox.Spreadsheet, a commercial spreadsheet library that no package registry serves.
' Holds only the members the report code uses: an in-memory workbook (sheets, cells, rows, columns, styles,
' panes, print/view options, headers/footers, print area and titles). XLSX (save and load) and XLS (load)
' go through the NuGet package NPOI (Output.vb); PDF is a plain text rendering, XPS a blank page per PDF page.
Imports System.Drawing

Namespace GemBox.Spreadsheet

    Public Class SpreadsheetInfo
        Friend Shared LicenseKey As String
        Public Shared Sub SetLicense(key As String)
            LicenseKey = key
        End Sub
    End Class

    Public Class LoadOptions
        Friend ReadOnly Xls As Boolean
        Private Sub New(xls As Boolean)
            Me.Xls = xls
        End Sub
        Public Shared ReadOnly Property XlsxDefault As New LoadOptions(False)
        Public Shared ReadOnly Property XlsDefault As New LoadOptions(True)
    End Class

    Public Class SaveOptions
        Friend ReadOnly Kind As String
        Private Sub New(kind As String)
            Me.Kind = kind
        End Sub
        Public Shared ReadOnly Property XlsxDefault As New SaveOptions("xlsx")
        Public Shared ReadOnly Property PdfDefault As New SaveOptions("pdf")
        Friend Shared ReadOnly XpsDefault As New SaveOptions("xps")
    End Class

    Public Class ExcelFile
        Public ReadOnly Property Styles As New CellStyleCollection
        Public ReadOnly Property Worksheets As ExcelWorksheetCollection

        Public Sub New()
            Worksheets = New ExcelWorksheetCollection(Me)
        End Sub

        Public Shared Function Load(path As String, options As LoadOptions) As ExcelFile
            Using fs = File.OpenRead(path)
                Return Output.Load(fs, options.Xls)
            End Using
        End Function

        Public Sub Save(stream As Stream, options As SaveOptions)
            Select Case options.Kind
                Case "pdf" : Output.SavePdf(Me, stream)
                Case "xps" : Output.SaveXps(Me, stream)
                Case Else : Output.SaveXlsx(Me, stream)
            End Select
        End Sub

        Public Sub Save(response As System.Web.HttpResponse, fileName As String, Optional options As SaveOptions = Nothing)
            If options Is Nothing Then
                ' Only .xlsx, .pdf and .xps extensions pick a format in this stub, and anything
                ' else throws; GemBox also saves formats such as XLS, CSV and ODS by file
                ' extension.
                Select Case LCase(IO.Path.GetExtension(fileName))
                    Case ".xlsx" : options = SaveOptions.XlsxDefault
                    Case ".pdf" : options = SaveOptions.PdfDefault
                    Case ".xps" : options = SaveOptions.XpsDefault
                    Case Else : Throw New NotSupportedException("Cannot save as " & fileName)
                End Select
            End If
            Dim ms As New MemoryStream
            Save(ms, options)
            response.ContentType = If(options.Kind = "pdf", "application/pdf", If(options.Kind = "xps", "application/vnd.ms-xpsdocument",
                "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"))
            response.AddHeader("Content-Disposition", "attachment; filename=" & fileName)
            response.BinaryWrite(ms.ToArray())
        End Sub
    End Class

    Public Class CellStyleCollection
        Public ReadOnly Property Normal As New CellStyle
    End Class

    Public Class ExcelWorksheetCollection
        Inherits List(Of ExcelWorksheet)
        Private ReadOnly Book As ExcelFile
        Friend Sub New(book As ExcelFile)
            Me.Book = book
        End Sub
        Public Overloads Function Add(name As String) As ExcelWorksheet
            Dim ws As New ExcelWorksheet(Book, name)
            Add(ws)
            Return ws
        End Function
        ''' <summary>
        ''' This stub always gives the first sheet, or Nothing when there are none, and has no
        ''' setter; in GemBox the active sheet can be set and is saved with the workbook.
        ''' </summary>
        Public ReadOnly Property ActiveWorksheet As ExcelWorksheet
            Get
                Return If(Count > 0, Me(0), Nothing)
            End Get
        End Property
    End Class

    ' Rows and columns are allocated on first access, from 0 up to the index asked for.
    Public Class ExcelItems(Of T)
        Implements IEnumerable(Of T)
        Friend ReadOnly L As New List(Of T)
        Private ReadOnly Make As Func(Of Integer, T)
        Friend Sub New(make As Func(Of Integer, T))
            Me.Make = make
        End Sub
        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                While L.Count <= index
                    L.Add(Make(L.Count))
                End While
                Return L(index)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return L.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.GetEnumerator()
        End Function
    End Class

    Public Class ExcelWorksheet
        Friend ReadOnly Book As ExcelFile
        Public Property Name As String
        Public ReadOnly Property Rows As ExcelItems(Of ExcelRow)
        Public ReadOnly Property Columns As ExcelItems(Of ExcelColumn)
        Public ReadOnly Property Cells As CellRange
        Public Property Panes As WorksheetPanes
        Public ReadOnly Property NamedRanges As New NamedRangeCollection
        Public ReadOnly Property PrintOptions As New PrintOptions
        Public ReadOnly Property ViewOptions As New ViewOptions
        Public ReadOnly Property HeadersFooters As New SheetHeaderFooter
        Public Property [Protected] As Boolean
        Public ReadOnly Property ProtectionSettings As New WorksheetProtection

        Friend Sub New(book As ExcelFile, name As String)
            Me.Book = book : Me.Name = name
            Rows = New ExcelItems(Of ExcelRow)(Function(i) New ExcelRow(Me, i))
            Columns = New ExcelItems(Of ExcelColumn)(Function(i) New ExcelColumn(Me, i))
            Cells = New CellRange(Me, 0, 0, 1048575, 16383)
        End Sub

        Public Function CalculateMaxUsedColumns() As Integer
            Return If(Rows.Count = 0, 0, Rows.Max(Function(r) r.AllocatedCells.Count))
        End Function
    End Class

    Public Class WorksheetProtection
        Public Property AllowEditingObjects As Boolean
    End Class

    Public Class ExcelRow
        Friend ReadOnly Sheet As ExcelWorksheet
        Friend ReadOnly Index As Integer
        Friend Height As Double
        Public ReadOnly Property AllocatedCells As New List(Of ExcelCell)
        Friend Sub New(ws As ExcelWorksheet, index As Integer)
            Sheet = ws : Me.Index = index
        End Sub
        Public Sub SetHeight(value As Double, unit As LengthUnit)
            Height = value * If(unit = LengthUnit.Centimeter, 72 / 2.54, 72 / 25.4)
        End Sub
        Friend Function Cell(col As Integer) As ExcelCell
            While AllocatedCells.Count <= col
                AllocatedCells.Add(New ExcelCell(Me, AllocatedCells.Count))
            End While
            Return AllocatedCells(col)
        End Function
    End Class

    Public Class ExcelColumn
        Friend ReadOnly Sheet As ExcelWorksheet
        Friend ReadOnly Index As Integer
        Private _style As CellStyle
        Public Property Width As Integer = 2340
        Friend Sub New(ws As ExcelWorksheet, index As Integer)
            Sheet = ws : Me.Index = index
        End Sub
        Friend ReadOnly Property HasStyle As Boolean
            Get
                Return _style IsNot Nothing
            End Get
        End Property
        ' Setting a property of a column's style sets it on the column's existing cells too.
        Public ReadOnly Property Style As CellStyle
            Get
                If _style Is Nothing Then _style = Sheet.Book.Styles.Normal.Clone() : _style.Column = Me
                Return _style
            End Get
        End Property
        Public ReadOnly Property Cells As CellRange
            Get
                Return New CellRange(Sheet, 0, Index, 1048575, Index)
            End Get
        End Property
        Friend Iterator Function AllocatedCells() As IEnumerable(Of ExcelCell)
            For Each r In Sheet.Rows
                If r.AllocatedCells.Count > Index Then Yield r.AllocatedCells(Index)
            Next
        End Function
        ' Width from the longest text line between the two rows, in 1/256 of a character.
        Public Sub AutoFit(scaling As Double, firstRow As ExcelRow, lastRow As ExcelRow)
            Dim w = 0.0
            For Each c In AllocatedCells().Where(Function(x) x.Row.Index >= firstRow.Index AndAlso x.Row.Index <= lastRow.Index)
                ' This stub estimates width from character count and font size; GemBox measures
                ' the text with the cell's font instead.
                Dim n = c.Text.Split(ChrW(10)).Max(Function(s) s.Length)
                If n > 0 Then w = Math.Max(w, (n * c.Style.Font.Size / 220 + 1) * 256 * scaling)
            Next
            If w > 0 Then Width = CInt(Math.Min(w, 255 * 256))
        End Sub
    End Class

    Public Class ExcelCell
        Public ReadOnly Property Row As ExcelRow
        Friend ReadOnly Column As Integer
        Private _style As CellStyle
        Public Property Value As Object
        Friend Sub New(row As ExcelRow, col As Integer)
            Me.Row = row : Column = col
        End Sub
        Public Property Style As CellStyle
            Get
                If _style Is Nothing Then
                    Dim cols = Row.Sheet.Columns
                    _style = If(cols.Count > Column AndAlso cols(Column).HasStyle, cols(Column).Style, Row.Sheet.Book.Styles.Normal).Clone()
                End If
                Return _style
            End Get
            Set(value As CellStyle)
                _style = value.Clone()
            End Set
        End Property
        Friend ReadOnly Property HasStyle As Boolean
            Get
                Return _style IsNot Nothing
            End Get
        End Property
        ' The value as shown: numbers through the style's number format.
        Friend ReadOnly Property Text As String
            Get
                If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
                If TypeOf Value IsNot String AndAlso IsNumeric(Value) AndAlso Style.NumberFormat > "" Then Return Format(Value, Style.NumberFormat)
                Return CStr(Value)
            End Get
        End Property
    End Class

    Public Class CellRange
        Friend ReadOnly Sheet As ExcelWorksheet
        Friend ReadOnly R1, C1, R2, C2 As Integer
        Friend Sub New(ws As ExcelWorksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Sheet = ws : Me.R1 = r1 : Me.C1 = c1 : Me.R2 = r2 : Me.C2 = c2
        End Sub
        Default Public ReadOnly Property Item(row As Integer, column As Integer) As ExcelCell
            Get
                Return Sheet.Rows(R1 + row).Cell(C1 + column)
            End Get
        End Property
        Public ReadOnly Property StartPosition As String
            Get
                Return ColumnName(C1) & (R1 + 1)
            End Get
        End Property
        Public Function GetSubrange(firstCell As String, lastCell As String) As CellRange
            Dim a = Parse(firstCell), b = Parse(lastCell)
            Return New CellRange(Sheet, a.Item1, a.Item2, b.Item1, b.Item2)
        End Function
        Friend Shared Function ColumnName(c As Integer) As String
            Return If(c >= 26, ColumnName(c \ 26 - 1), "") & ChrW(65 + c Mod 26)
        End Function
        ' "AB12" -> (row 11, column 27)
        Friend Shared Function Parse(pos As String) As Tuple(Of Integer, Integer)
            Dim c = 0, i = 0
            pos = UCase(Trim(pos))
            While i < pos.Length AndAlso Char.IsLetter(pos(i))
                c = c * 26 + AscW(pos(i)) - 64 : i += 1
            End While
            Return Tuple.Create(CInt(Val(pos.Substring(i))) - 1, c - 1)
        End Function
    End Class

    Public Class CellStyle
        Friend Column As ExcelColumn
        Private _h As HorizontalAlignmentStyle, _v As VerticalAlignmentStyle = VerticalAlignmentStyle.Bottom
        Private _wrap As Boolean, _fmt As String = "", _font As ExcelFont, _fill As ExcelFill
        Public ReadOnly Property Borders As CellBorders

        Public Sub New()
            _font = New ExcelFont With {.Parent = Me}
            _fill = New ExcelFill With {.Parent = Me}
            Borders = New CellBorders With {.Parent = Me}
        End Sub

        Friend Sub Spread(action As Action(Of CellStyle))
            If Column IsNot Nothing Then
                For Each c In Column.AllocatedCells().Where(Function(x) x.HasStyle)
                    action(c.Style)
                Next
            End If
        End Sub

        Friend Function Clone() As CellStyle
            Dim s = DirectCast(MemberwiseClone(), CellStyle)
            s.Column = Nothing
            s._font = _font.Copy(s) : s._fill = _fill.Copy(s)
            s._Borders = New CellBorders With {.Parent = s, .Sides = New Dictionary(Of MultipleBorders, Tuple(Of Color, LineStyle))(Borders.Sides)}
            Return s
        End Function

        Public Property HorizontalAlignment As HorizontalAlignmentStyle
            Get
                Return _h
            End Get
            Set(value As HorizontalAlignmentStyle)
                _h = value : Spread(Sub(s) s.HorizontalAlignment = value)
            End Set
        End Property
        Public Property VerticalAlignment As VerticalAlignmentStyle
            Get
                Return _v
            End Get
            Set(value As VerticalAlignmentStyle)
                _v = value : Spread(Sub(s) s.VerticalAlignment = value)
            End Set
        End Property
        Public Property WrapText As Boolean
            Get
                Return _wrap
            End Get
            Set(value As Boolean)
                _wrap = value : Spread(Sub(s) s.WrapText = value)
            End Set
        End Property
        Public Property NumberFormat As String
            Get
                Return _fmt
            End Get
            Set(value As String)
                _fmt = value : Spread(Sub(s) s.NumberFormat = value)
            End Set
        End Property
        Public Property Font As ExcelFont
            Get
                Return _font
            End Get
            Set(value As ExcelFont)
                _font = value.Copy(Me) : Spread(Sub(s) s.Font = value)
            End Set
        End Property
        Public Property FillPattern As ExcelFill
            Get
                Return _fill
            End Get
            Set(value As ExcelFill)
                _fill = value.Copy(Me) : Spread(Sub(s) s.FillPattern = value)
            End Set
        End Property
    End Class

    Public Class ExcelFont
        Friend Parent As CellStyle
        Private _name As String = "Calibri", _size As Integer = 220, _weight As Integer = 400, _color As Color = Color.Black
        Friend Function Copy(p As CellStyle) As ExcelFont
            Dim f = DirectCast(MemberwiseClone(), ExcelFont)
            f.Parent = p
            Return f
        End Function
        Private Sub Spread(action As Action(Of ExcelFont))
            If Parent IsNot Nothing Then Parent.Spread(Sub(s) action(s.Font))
        End Sub
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value : Spread(Sub(f) f.Name = value)
            End Set
        End Property
        ' In twentieths of a point.
        Public Property Size As Integer
            Get
                Return _size
            End Get
            Set(value As Integer)
                _size = value : Spread(Sub(f) f.Size = value)
            End Set
        End Property
        Public Property Weight As Integer
            Get
                Return _weight
            End Get
            Set(value As Integer)
                _weight = value : Spread(Sub(f) f.Weight = value)
            End Set
        End Property
        Public Property Color As Color
            Get
                Return _color
            End Get
            Set(value As Color)
                _color = value : Spread(Sub(f) f.Color = value)
            End Set
        End Property
    End Class

    Public Class ExcelFill
        Friend Parent As CellStyle
        Friend Solid As Color?
        Friend Function Copy(p As CellStyle) As ExcelFill
            Return New ExcelFill With {.Parent = p, .Solid = Solid}
        End Function
        Public Sub SetSolid(color As Color)
            Solid = color
            If Parent IsNot Nothing Then Parent.Spread(Sub(s) s.FillPattern.SetSolid(color))
        End Sub
    End Class

    Public Class CellBorders
        Friend Parent As CellStyle
        Friend Sides As New Dictionary(Of MultipleBorders, Tuple(Of Color, LineStyle))
        Public Sub SetBorders(borders As MultipleBorders, color As SpreadsheetColor, style As LineStyle)
            For Each b In {MultipleBorders.Bottom, MultipleBorders.Right}
                If (borders And b) <> 0 Then Sides(b) = Tuple.Create(color.Color, style)
            Next
            If Parent IsNot Nothing Then Parent.Spread(Sub(s) s.Borders.SetBorders(borders, color, style))
        End Sub
    End Class

    Public Structure SpreadsheetColor
        Friend Color As Color
        Public Shared Function FromName(name As ColorName) As SpreadsheetColor
            Return New SpreadsheetColor With {.Color = Drawing.Color.FromName(name.ToString())}
        End Function
    End Structure

    Public Class WorksheetPanes
        Friend ReadOnly State As PanesState, XSplit, YSplit As Double, TopLeftCell As String, ActivePane As PanePosition
        Public Sub New(state As PanesState, xSplit As Double, ySplit As Double, topLeftCell As String, activePane As PanePosition)
            Me.State = state : Me.XSplit = xSplit : Me.YSplit = ySplit : Me.TopLeftCell = topLeftCell : Me.ActivePane = activePane
        End Sub
    End Class

    Public Class NamedRangeCollection
        Friend PrintArea As CellRange, TitleRow As ExcelRow, TitleRows As Integer
        Public Sub SetPrintArea(range As CellRange)
            PrintArea = range
        End Sub
        Public Sub SetPrintTitles(row As ExcelRow, numberOfRows As Integer)
            TitleRow = row : TitleRows = numberOfRows
        End Sub
    End Class

    Public Class PrintOptions
        Public Property FitWorksheetWidthToPages As Integer
        Public Property PrintGridlines As Boolean
        Public Property Portrait As Boolean = True
        Public Property HorizontalCentered As Boolean
        Public Property LeftMargin As Double = 0.7
        Public Property RightMargin As Double = 0.7
    End Class

    Public Class ViewOptions
        Public Property ShowGridLines As Boolean = True
        Public Property ShowZeroValues As Boolean = True
        Public Property ViewType As ViewType
    End Class

    Public Class SheetHeaderFooter
        Public ReadOnly Property FirstPage As New HeaderFooterPage
        Public ReadOnly Property DefaultPage As New HeaderFooterPage
        Public Property AlignWithMargins As Boolean = True
        Public Property ScaleWithDoc As Boolean = True
    End Class

    Public Class HeaderFooterPage
        Public ReadOnly Property Header As New HeaderFooterPageContent
        Public ReadOnly Property Footer As New HeaderFooterPageContent
    End Class

    Public Class HeaderFooterPageContent
        Public ReadOnly Property LeftSection As New HeaderFooterSection
        Public ReadOnly Property CenterSection As New HeaderFooterSection
        Public ReadOnly Property RightSection As New HeaderFooterSection
    End Class

    ' Content is in the spreadsheet header/footer code syntax (&P, &D, &"Font,Style"&size).
    Public Class HeaderFooterSection
        Public Property Content As String = ""
        Public Function Append(text As String) As HeaderFooterSection
            Content &= text.Replace("&", "&&")
            Return Me
        End Function
        Public Function Append(text As String, font As ExcelFont) As HeaderFooterSection
            Content &= "&""" & font.Name & "," & If(font.Weight > 400, "Bold", "Regular") & """&" & font.Size \ 20 & " "
            Return Append(text)
        End Function
        Public Function Append(field As HeaderFooterFieldType) As HeaderFooterSection
            Content &= If(field = HeaderFooterFieldType.Date, "&D", If(field = HeaderFooterFieldType.PageNumber, "&P", "&N"))
            Return Me
        End Function
    End Class

    Public Class ExcelHeaderFooterCharacterFormatting
    End Class

    Public Enum ColorName : Black : DarkGray : End Enum
    Public Enum LineStyle : None : Thin : End Enum
    <Flags> Public Enum MultipleBorders : Bottom = 2 : Right = 8 : End Enum
    Public Enum HorizontalAlignmentStyle : General : Left : Center : Right : End Enum
    Public Enum VerticalAlignmentStyle : Center : Bottom : End Enum
    Public Enum LengthUnit : Centimeter : Millimeter : End Enum
    Public Enum PanesState : Frozen : End Enum
    Public Enum PanePosition : BottomLeft : End Enum
    Public Enum ViewType : Normal : PageLayout : End Enum
    Public Enum HeaderFooterFieldType : [Date] : PageNumber : NumberOfPages : PageCount : End Enum

End Namespace
