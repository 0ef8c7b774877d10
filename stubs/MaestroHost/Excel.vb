' Stand-in for Excel's automation server, which is not to be had here: CreateObject("Excel.Application")
' finds ExcelApplication by its ProgId. It reads .xlsx and .xls files with ExcelDataReader and has
' only the members that the macros call late-bound.
Imports System.Runtime.InteropServices
Imports ExcelDataReader

Namespace Excel
    <ProgId("Excel.Application")>
    Public Class ExcelApplication
        Public ReadOnly Property Workbooks As New ExcelWorkbooks

        Public Sub Quit()
        End Sub
    End Class

    Public Class ExcelWorkbooks
        ''' <summary>Reads every sheet of fileName; the workbook is always read only.</summary>
        Public Function Open(fileName As String, Optional updateLinks As Object = Nothing, Optional [readOnly] As Object = Nothing) As ExcelWorkbook
            Dim book As New ExcelWorkbook
            Using stream As FileStream = File.Open(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
                  reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                Do
                    Dim sheet As New ExcelWorksheet With {.Name = reader.Name}
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        For i As Integer = 0 To row.Length - 1
                            row(i) = reader.GetValue(i)
                            If TypeOf row(i) Is Integer OrElse TypeOf row(i) Is Long OrElse TypeOf row(i) Is Decimal Then row(i) = Convert.ToDouble(row(i))
                        Next
                        sheet.Rows.Add(row)
                    End While
                    book.Sheets.List.Add(sheet)
                Loop While reader.NextResult()
            End Using
            Return book
        End Function
    End Class

    Public Class ExcelWorkbook
        Public ReadOnly Property Sheets As New ExcelSheets

        Public Sub Activate()
        End Sub
    End Class

    Public Class ExcelSheets
        Friend ReadOnly List As New List(Of ExcelWorksheet)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>1-based, as in Excel.</summary>
        Default Public ReadOnly Property Item(index As Integer) As ExcelWorksheet
            Get
                Return List(index - 1)
            End Get
        End Property
    End Class

    Public Class ExcelWorksheet
        Public Property Name As String
        ''' <summary>Cell values by row, from row 1 and column A.</summary>
        Friend ReadOnly Rows As New List(Of Object())

        ''' <summary>Row and column are 1-based; a cell past the used range is empty.</summary>
        Public ReadOnly Property Cells(row As Integer, column As Integer) As ExcelRange
            Get
                Dim value As Object = Nothing
                If row <= Rows.Count AndAlso column <= Rows(row - 1).Length Then value = Rows(row - 1)(column - 1)
                Return New ExcelRange With {.Value = value}
            End Get
        End Property
    End Class

    Public Class ExcelRange
        ''' <summary>Double for a number, String for text, Boolean, DateTime for a date, Nothing when empty.</summary>
        Public Property Value As Object
    End Class
End Namespace
