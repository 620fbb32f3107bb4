' Stand-in for Excel, a host program that is not on this machine. CreateObject("Excel.Application")
' finds Application by its ProgId. Only the members that osgenerator.vb calls, reading and writing
' the real .xlsx file through ClosedXML.

Namespace Global.Microsoft.Office.Interop.Excel

    <ProgId("Excel.Application")>
    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks

        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        Public Function Open(ByVal Filename As String) As Workbook
            Return New Workbook(New XLWorkbook(Filename))
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly book As XLWorkbook

        Friend Sub New(ByVal book As XLWorkbook)
            Me.book = book
        End Sub

        ' Fails for a sheet name the file does not have.
        Public Function Sheets(ByVal name As String) As Worksheet
            Return New Worksheet(book.Worksheet(name))
        End Function

        Public Sub Save()
            book.Save()
        End Sub

        Public Sub Close()
            book.Dispose()
        End Sub
    End Class

    Public Class Worksheet
        Private ReadOnly sheet As IXLWorksheet

        Friend Sub New(ByVal sheet As IXLWorksheet)
            Me.sheet = sheet
        End Sub

        Public Function Cells(ByVal row As Integer, ByVal column As Integer) As Range
            Return New Range(sheet, row, column)
        End Function
    End Class

    Public Class Range
        Private ReadOnly sheet As IXLWorksheet
        Private ReadOnly row As Integer
        Private ReadOnly column As Integer

        Friend Sub New(ByVal sheet As IXLWorksheet, ByVal row As Integer, ByVal column As Integer)
            Me.sheet = sheet
            Me.row = row
            Me.column = column
        End Sub

        ' As Excel gives them: Nothing for an empty cell, Double for a number, String for text.
        Public Property Value As Object
            Get
                Dim v As XLCellValue = sheet.Cell(row, column).Value
                If v.IsBlank Then Return Nothing
                If v.IsNumber Then Return v.GetNumber()
                Return v.ToString()
            End Get
            Set(ByVal value As Object)
                sheet.Cell(row, column).Value = XLCellValue.FromObject(value)
            End Set
        End Property

        Public Function EntireColumn() As Range
            Return New Range(sheet, 1, column)
        End Function

        Public Function Offset(ByVal rows As Integer, ByVal columns As Integer) As Range
            Return New Range(sheet, row + rows, column + columns)
        End Function

        ' Main inserts whole columns only: this column and those right of it move one to the right.
        Public Sub Insert()
            sheet.Column(column).InsertColumnsBefore(1)
        End Sub
    End Class

End Namespace
