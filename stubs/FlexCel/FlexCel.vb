' Stand-in for FlexCel, which no registry here serves. It has only the members that XLSLib calls:
' the cells stay in an NPOI workbook, and NPOI reads and writes the .xls, .xlsx and .xlsm files.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel
Imports FlexCel.Core

Namespace FlexCel.Core

    ''' <summary>Xls is the zero value.</summary>
    Public Enum TFileFormats
        Xls
        Xlsx
        Xlsm
        Text
    End Enum

    ''' <summary>The text of a cell as it is shown.</summary>
    Public Class TRichString
        Public Sub New(value As String)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As String

        Public Shared Widening Operator CType(text As TRichString) As String
            Return text.Value
        End Operator
    End Class

    ''' <summary>A formula cell, with the value that the formula computes.</summary>
    Public Class TFormula
        Public Sub New(result As Object)
            Me.Result = result
        End Sub

        Public ReadOnly Property Result As Object
    End Class

    Public MustInherit Class ExcelFile
        Public MustOverride ReadOnly Property SheetCount As Integer
        Public MustOverride Function GetSheetName(sheet As Integer) As String
        Public MustOverride Sub NewFile(sheetCount As Integer)
        Public MustOverride Sub SetCellValue(row As Integer, col As Integer, value As Object)
        Public MustOverride Sub Save(fileName As String, format As TFileFormats)
        Public MustOverride Sub Save(fileName As String, format As TFileFormats, delimiter As Char)
    End Class

End Namespace

Namespace FlexCel.XlsAdapter

    ''' <summary>Sheets, rows and columns are counted from 1.</summary>
    Public Class XlsFile
        Inherits ExcelFile

        Private ReadOnly allowOverwriting As Boolean
        Private ReadOnly formatter As New DataFormatter()
        Private book As IWorkbook
        Private evaluator As IFormulaEvaluator
        Private dateStyle As ICellStyle

        ''' <summary>When allowOverwritingFiles is False, Save refuses to overwrite a file.</summary>
        Public Sub New(allowOverwritingFiles As Boolean)
            allowOverwriting = allowOverwritingFiles
        End Sub

        Public Property ActiveSheet As Integer

        ''' <summary>Reads an .xls, .xlsx or .xlsm workbook; any other file is read as text, a row
        ''' a line, its cells separated by ";".</summary>
        Public Sub Open(fileName As String)
            Using stream As New FileStream(fileName, FileMode.Open, FileAccess.Read)
                Dim head(3) As Byte
                stream.Read(head, 0, head.Length)
                stream.Position = 0
                ' Workbooks start as an OLE2 file (D0 CF 11 E0) or as a zip package ("PK").
                If head(0) = &HD0 AndAlso head(1) = &HCF OrElse head(0) = &H50 AndAlso head(1) = &H4B Then
                    Start(WorkbookFactory.Create(stream, True))
                    Return
                End If
            End Using
            Start(New XSSFWorkbook())
            Dim sheet As ISheet = book.CreateSheet(WorkbookUtil.CreateSafeSheetName(Path.GetFileNameWithoutExtension(fileName)))
            Using parser As New TextFieldParser(fileName)
                parser.SetDelimiters(";")
                Do Until parser.EndOfData
                    Dim row As IRow = sheet.CreateRow(sheet.PhysicalNumberOfRows)
                    Dim fields As String() = parser.ReadFields()
                    For col As Integer = 0 To fields.Length - 1
                        If fields(col) <> "" Then row.CreateCell(col).SetCellValue(fields(col))
                    Next
                Loop
            End Using
        End Sub

        Public Overrides Sub NewFile(sheetCount As Integer)
            Start(New XSSFWorkbook())
            For i As Integer = 1 To sheetCount
                book.CreateSheet("Sheet" & i)
            Next
        End Sub

        Private Sub Start(workbook As IWorkbook)
            book = workbook
            evaluator = book.GetCreationHelper().CreateFormulaEvaluator()
            dateStyle = Nothing
            ActiveSheet = 1
        End Sub

        Private ReadOnly Property Sheet As ISheet
            Get
                Return book.GetSheetAt(ActiveSheet - 1)
            End Get
        End Property

        Public Overrides ReadOnly Property SheetCount As Integer
            Get
                Return book.NumberOfSheets
            End Get
        End Property

        Public Overrides Function GetSheetName(sheet As Integer) As String
            Return book.GetSheetName(sheet - 1)
        End Function

        ''' <summary>The cells of a row that hold a value or a formula, from left to right.</summary>
        Private Function UsedCells(row As Integer) As List(Of ICell)
            Dim cells As IRow = Sheet.GetRow(row - 1)
            If cells Is Nothing Then Return New List(Of ICell)
            Return cells.Cells.Where(Function(c) c.CellType <> CellType.Blank).ToList()
        End Function

        ''' <summary>The last used row of the active sheet.</summary>
        Public ReadOnly Property RowCount As Integer
            Get
                For row As Integer = Sheet.LastRowNum + 1 To 1 Step -1
                    If UsedCells(row).Count > 0 Then Return row
                Next
                Return 0
            End Get
        End Property

        ''' <summary>The widest used column of the active sheet.</summary>
        Public ReadOnly Property ColCount As Integer
            Get
                Dim count As Integer = 0
                For row As Integer = 1 To RowCount
                    Dim cells As List(Of ICell) = UsedCells(row)
                    If cells.Count > 0 Then count = Math.Max(count, cells.Last().ColumnIndex + 1)
                Next
                Return count
            End Get
        End Property

        Public Function ColCountInRow(row As Integer) As Integer
            Return UsedCells(row).Count
        End Function

        Public Function ColFromIndex(row As Integer, index As Integer) As Integer
            Return UsedCells(row)(index - 1).ColumnIndex + 1
        End Function

        ''' <summary>The text of the cell as shown: its number format applied, a formula's value.</summary>
        Public Function GetStringFromCell(row As Integer, col As Integer) As TRichString
            Dim cells As IRow = Sheet.GetRow(row - 1)
            Return New TRichString(formatter.FormatCellValue(cells?.GetCell(col - 1), evaluator))
        End Function

        ''' <summary>The raw value of the index-th used cell of the row; a formula comes as a
        ''' TFormula with its computed result. XF is the cell's format index.</summary>
        Public Function GetCellValueIndexed(row As Integer, index As Integer, ByRef XF As Integer) As Object
            Dim cell As ICell = UsedCells(row)(index - 1)
            XF = cell.CellStyle.Index
            Dim value As CellValue = evaluator.Evaluate(cell)
            Dim result As Object
            Select Case value.CellType
                Case CellType.Numeric : result = value.NumberValue
                Case CellType.Boolean : result = value.BooleanValue
                ' An error result comes back here as its text, such as "#DIV/0!", which NPOI's
                ' FormulaError gives, while FlexCel hands back a TFlxFormulaErrorValue for an
                ' error cell.
                Case CellType.Error : result = FormulaError.ForInt(value.ErrorValue).String
                Case Else : result = value.StringValue
            End Select
            If cell.CellType = CellType.Formula Then Return New TFormula(result)
            Return result
        End Function

        ''' <summary>Nothing or DBNull leaves the cell empty.</summary>
        Public Overrides Sub SetCellValue(row As Integer, col As Integer, value As Object)
            Dim cells As IRow = If(Sheet.GetRow(row - 1), Sheet.CreateRow(row - 1))
            Dim cell As ICell = cells.GetCell(col - 1)
            If cell IsNot Nothing Then cells.RemoveCell(cell)
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return
            cell = cells.CreateCell(col - 1)
            Select Case Type.GetTypeCode(value.GetType())
                Case TypeCode.Boolean : cell.SetCellValue(CBool(value))
                Case TypeCode.SByte To TypeCode.Decimal : cell.SetCellValue(CDbl(value))
                Case TypeCode.DateTime
                    If dateStyle Is Nothing Then
                        dateStyle = book.CreateCellStyle()
                        dateStyle.DataFormat = 14 ' the built-in short date
                    End If
                    cell.SetCellValue(CDate(value))
                    cell.CellStyle = dateStyle
                Case Else : cell.SetCellValue(Convert.ToString(value))
            End Select
        End Sub

        Public Overrides Sub Save(fileName As String, format As TFileFormats)
            Save(fileName, format, ControlChars.Tab)
        End Sub

        ''' <summary>Text writes the active sheet, a line a row, the cells' texts joined by the
        ''' delimiter.</summary>
        Public Overrides Sub Save(fileName As String, format As TFileFormats, delimiter As Char)
            If Not allowOverwriting AndAlso File.Exists(fileName) Then
                Throw New IOException("Die Datei """ & fileName & """ existiert bereits.")
            End If
            If format = TFileFormats.Text Then
                Dim lines As New List(Of String)
                Dim columns As Integer = ColCount
                For row As Integer = 1 To RowCount
                    Dim texts As New List(Of String)
                    For col As Integer = 1 To columns
                        Dim text As String = GetStringFromCell(row, col).Value
                        If text.IndexOfAny({delimiter, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
                            text = """" & text.Replace("""", """""") & """"
                        End If
                        texts.Add(text)
                    Next
                    lines.Add(String.Join(delimiter, texts))
                Next
                File.WriteAllLines(fileName, lines)
                Return
            End If
            Dim target As IWorkbook
            If format = TFileFormats.Xls Then
                target = New HSSFWorkbook()
            Else
                target = New XSSFWorkbook(If(format = TFileFormats.Xlsm, XSSFWorkbookType.XLSM, XSSFWorkbookType.XLSX))
            End If
            ' Only cell values, formulas and number formats reach the written file, and a style is
            ' shared among all cells with the same format string. Fonts, fills, borders, column
            ' widths and merged cells are dropped here, while FlexCel saves the workbook with all
            ' the formatting it holds.
            Dim styles As New Dictionary(Of String, ICellStyle)
            For i As Integer = 0 To book.NumberOfSheets - 1
                Dim copy As ISheet = target.CreateSheet(book.GetSheetName(i))
                For Each cells As IRow In book.GetSheetAt(i)
                    Dim newRow As IRow = copy.CreateRow(cells.RowNum)
                    For Each cell As ICell In cells.Cells
                        Dim newCell As ICell = newRow.CreateCell(cell.ColumnIndex)
                        Select Case cell.CellType
                            Case CellType.Numeric : newCell.SetCellValue(cell.NumericCellValue)
                            Case CellType.String : newCell.SetCellValue(cell.StringCellValue)
                            Case CellType.Boolean : newCell.SetCellValue(cell.BooleanCellValue)
                            Case CellType.Formula : newCell.SetCellFormula(cell.CellFormula)
                        End Select
                        If cell.CellStyle.DataFormat = 0 Then Continue For
                        Dim numberFormat As String = cell.CellStyle.GetDataFormatString()
                        If Not styles.ContainsKey(numberFormat) Then
                            styles(numberFormat) = target.CreateCellStyle()
                            styles(numberFormat).DataFormat = target.CreateDataFormat().GetFormat(numberFormat)
                        End If
                        newCell.CellStyle = styles(numberFormat)
                    Next
                Next
            Next
            Using stream As FileStream = File.Create(fileName)
                target.Write(stream)
            End Using
        End Sub

    End Class

End Namespace
