' Stand-in for DevExpress.XtraSpreadsheet.SpreadsheetControl and the DevExpress.Spreadsheet document
' model: loads a .csv file (comma or semicolon separated) or an Excel file (through ExcelDataReader)
' and gives the text of the cells of its sheets.
Namespace DevExpress.Spreadsheet

    Public Class Cell
        Public ReadOnly Property DisplayText As String
        Friend Sub New(text As String)
            DisplayText = text
        End Sub
    End Class

    Public Class CellRange
        Public ReadOnly Property RowCount As Integer
        Public ReadOnly Property ColumnCount As Integer
        Friend Sub New(rows As Integer, columns As Integer)
            RowCount = rows
            ColumnCount = columns
        End Sub
    End Class

    ''' <summary>A sheet: rows of cell texts; row 0 is the first row of the sheet.</summary>
    Public Class Worksheet
        Private ReadOnly mRows As List(Of String())

        Friend Sub New(rows As List(Of String()))
            mRows = rows
        End Sub

        ''' <summary>The range from the first cell to the last row and column holding data.</summary>
        Public Function GetUsedRange() As CellRange
            Dim lastRow As Integer = -1
            Dim lastCol As Integer = -1
            For r As Integer = 0 To mRows.Count - 1
                For c As Integer = 0 To mRows(r).Length - 1
                    If mRows(r)(c) <> "" Then
                        lastRow = r
                        lastCol = Math.Max(lastCol, c)
                    End If
                Next
            Next
            Return New CellRange(lastRow + 1, lastCol + 1)
        End Function

        Public ReadOnly Property Cells(row As Integer, column As Integer) As Cell
            Get
                If row < mRows.Count AndAlso column < mRows(row).Length Then Return New Cell(mRows(row)(column))
                Return New Cell("")
            End Get
        End Property
    End Class

    Public Interface IWorkbook
        ReadOnly Property Worksheets As IList(Of Worksheet)
    End Interface

    Friend Class Workbook
        Implements IWorkbook
        Public ReadOnly Property Worksheets As IList(Of Worksheet) = New List(Of Worksheet) Implements IWorkbook.Worksheets
    End Class

End Namespace

Namespace DevExpress.XtraSpreadsheet

    Public Class SpreadsheetControl
        Inherits Control

        Public Property MenuManager As Object
        Public Property Document As DevExpress.Spreadsheet.IWorkbook = New DevExpress.Spreadsheet.Workbook

        ''' <summary>Loads a .csv or Excel (.xlsx, .xls) file as the document.</summary>
        Public Sub LoadDocument(fileName As String)
            Dim wb As New DevExpress.Spreadsheet.Workbook
            ' DevExpress also opens .txt files as text, but here only the .csv extension picks the
            ' text reader, and every other file, .txt included, goes to ExcelDataReader.
            If IO.Path.GetExtension(fileName).ToLowerInvariant() = ".csv" Then
                wb.Worksheets.Add(New DevExpress.Spreadsheet.Worksheet(ReadCsv(IO.File.ReadAllText(fileName))))
            Else
                Using fs As IO.Stream = IO.File.Open(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                    Using rd As ExcelDataReader.IExcelDataReader = ExcelDataReader.ExcelReaderFactory.CreateReader(fs)
                        Do
                            Dim rows As New List(Of String())
                            While rd.Read()
                                Dim cells(rd.FieldCount - 1) As String
                                For c As Integer = 0 To rd.FieldCount - 1
                                    cells(c) = CellText(rd.GetValue(c))
                                Next
                                rows.Add(cells)
                            End While
                            wb.Worksheets.Add(New DevExpress.Spreadsheet.Worksheet(rows))
                        Loop While rd.NextResult()
                    End Using
                End Using
            End If
            Document = wb
        End Sub

        Private Shared Function CellText(v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            ' Numbers come out in the current culture's general form and other values through
            ' ToString, so the number format stored with each cell is not applied; DevExpress's
            ' DisplayText shows the value with that format.
            If TypeOf v Is Double Then Return DirectCast(v, Double).ToString(Globalization.CultureInfo.CurrentCulture)
            Return v.ToString()
        End Function

        ''' <summary>Splits CSV text into rows; the separator (comma or semicolon) is the one found
        ''' first outside quotes; quoted fields may hold separators, doubled quotes and line breaks.</summary>
        Private Shared Function ReadCsv(text As String) As List(Of String())
            Dim sep As Char = ","c
            Dim inQ As Boolean = False
            For Each ch As Char In text
                If ch = """"c Then inQ = Not inQ
                If Not inQ AndAlso (ch = ","c OrElse ch = ";"c) Then sep = ch : Exit For
                If Not inQ AndAlso ch = vbLf Then Exit For
            Next
            Dim rows As New List(Of String())
            Dim fields As New List(Of String)
            Dim sb As New Text.StringBuilder
            inQ = False
            Dim i As Integer = 0
            While i < text.Length
                Dim ch As Char = text(i)
                If inQ Then
                    If ch = """"c Then
                        If i + 1 < text.Length AndAlso text(i + 1) = """"c Then
                            sb.Append(""""c)
                            i += 1
                        Else
                            inQ = False
                        End If
                    Else
                        sb.Append(ch)
                    End If
                ElseIf ch = """"c Then
                    inQ = True
                ElseIf ch = sep Then
                    fields.Add(sb.ToString()) : sb.Clear()
                ElseIf ch = vbCr Then
                    ' ends with the following line feed
                ElseIf ch = vbLf Then
                    fields.Add(sb.ToString()) : sb.Clear()
                    rows.Add(fields.ToArray()) : fields.Clear()
                Else
                    sb.Append(ch)
                End If
                i += 1
            End While
            If sb.Length > 0 OrElse fields.Count > 0 Then
                fields.Add(sb.ToString())
                rows.Add(fields.ToArray())
            End If
            Return rows
        End Function
    End Class

End Namespace
