' Stand-in for Excel's automation object, for the sales-report import of Form3 under Mono, where
' there is no COM: CreateObject("Excel.Application") finds this class by its ProgId among the
' assemblies beside the program. Only the members that the import calls are here; the workbook is
' read with the ExcelDataReader package.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ExcelDataReader

<ComVisible(True), ProgId("Excel.Application")>
Public Class Application
    Public Property ScreenUpdating As Boolean
    Public Property EnableEvents As Boolean
    Public Property DisplayStatusBar As Boolean
    Public Property DisplayAlerts As Boolean
    Public Property Visible As Boolean
    Public ReadOnly Property Workbooks As New Workbooks

    Public Sub Quit()
        Workbooks.Close()
    End Sub
End Class

Public Class Workbooks
    Private ReadOnly opened As New List(Of Workbook)

    ''' <summary>Workbooks(1) is the first one opened.</summary>
    Default Public ReadOnly Property Item(index As Object) As Workbook
        Get
            Return opened(CInt(index) - 1)
        End Get
    End Property

    Public Function Open(fileName As String) As Workbook
        Dim book As New Workbook(fileName)
        opened.Add(book)
        Return book
    End Function

    Public Sub Close()
        opened.Clear()
    End Sub
End Class

Public Class Workbook
    Private ReadOnly sheets As New Dictionary(Of String, Worksheet)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly order As New List(Of Worksheet)

    Public Sub New(fileName As String)
        Using stream = File.Open(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using reader = ExcelReaderFactory.CreateReader(stream)
                Do
                    Dim rows As New List(Of Object())
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        For i As Integer = 0 To reader.FieldCount - 1
                            row(i) = reader.GetValue(i)
                        Next
                        rows.Add(row)
                    End While
                    Dim sheet As New Worksheet(rows)
                    sheets(reader.Name) = sheet
                    order.Add(sheet)
                Loop While reader.NextResult()
            End Using
        End Using
    End Sub

    Public Sub Activate()
    End Sub

    ''' <summary>Worksheets("TDSheet") by name, or by its 1-based number.</summary>
    Public ReadOnly Property Worksheets(index As Object) As Worksheet
        Get
            If TypeOf index Is String Then Return sheets(CStr(index))
            Return order(CInt(index) - 1)
        End Get
    End Property
End Class

Public Class Worksheet
    Private ReadOnly rows As List(Of Object())

    Public Sub New(rows As List(Of Object()))
        Me.rows = rows
    End Sub

    ''' <summary>Cells(row, column), both 1-based; outside the data a cell is empty.</summary>
    Public ReadOnly Property Cells(row As Integer, column As Integer) As Range
        Get
            Dim value As Object = Nothing
            If row >= 1 AndAlso row <= rows.Count AndAlso column >= 1 AndAlso column <= rows(row - 1).Length Then value = rows(row - 1)(column - 1)
            Return New Range With {.Value = value}
        End Get
    End Property
End Class

Public Class Range
    Public Property Value As Object
End Class
