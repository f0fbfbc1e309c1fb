' Stand-in for Microsoft Excel, which can't run here and whose interop assembly no registry serves.
' It has only the members Form4 calls. A .csv workbook is read and saved for real, as one sheet
' named after the file; any other workbook (the .xlsm) opens with no sheets and runs no macros.
' Open prints each path it opens on standard output.
<ProgId("Excel.Application")>
Public Class Application
    Public Property DisplayAlerts As Boolean
    Private ReadOnly books As New Workbooks
    Private ended As Boolean

    ' As with Excel, whose process ends on Quit, an instance that has quit can't be used.
    Public ReadOnly Property Workbooks As Workbooks
        Get
            If ended Then Throw New COMException("The RPC server is unavailable.")
            Return books
        End Get
    End Property

    Public Sub Quit()
        ended = True
    End Sub
End Class

Public Class Workbooks
    Public Function Open(Filename As String, Optional [ReadOnly] As Boolean = False) As Workbook
        Dim book As New Workbook(Filename)
        Console.WriteLine("Excel opened " & Filename)
        Return book
    End Function

    Public Sub Close()
    End Sub
End Class

Public Class Workbook
    Private ReadOnly file As String
    Private ReadOnly sheetsByName As New Dictionary(Of String, Worksheet)

    Friend Sub New(Filename As String)
        If Not IO.File.Exists(Filename) Then Throw New FileNotFoundException("Excel cannot find " & Filename, Filename)
        file = Filename
        If Filename.EndsWith(".csv", StringComparison.OrdinalIgnoreCase) Then
            ' The paths are Windows paths, also where a backslash is no separator.
            sheetsByName(Path.GetFileNameWithoutExtension(Filename.Replace("\"c, "/"c))) = New Worksheet(IO.File.ReadAllLines(Filename))
        End If
    End Sub

    Public ReadOnly Property Sheets(name As String) As Worksheet
        Get
            Return sheetsByName(name)
        End Get
    End Property

    Public Sub Close(Optional SaveChanges As Boolean = False)
        If SaveChanges Then Save()
    End Sub

    Public Sub Save()
        For Each sheet In sheetsByName.Values
            IO.File.WriteAllLines(file, sheet.Rows.Select(Function(row) String.Join(",", row)))
        Next
    End Sub
End Class

Public Class Worksheet
    Friend ReadOnly Rows As New List(Of List(Of String))

    Friend Sub New(lines As String())
        For Each line In lines
            Rows.Add(line.Split(","c).ToList())
        Next
    End Sub

    Public ReadOnly Property Cells As Range
        Get
            Return New Range(Me, 0, 0)
        End Get
    End Property
End Class

Public Class Range
    Private ReadOnly sheet As Worksheet
    Private ReadOnly row, column As Integer

    Friend Sub New(sheet As Worksheet, row As Integer, column As Integer)
        Me.sheet = sheet
        Me.row = row
        Me.column = column
    End Sub

    ' Cells(row, column), counted from 1: reading gives that cell, assigning sets its value.
    Default Public Property Item(RowIndex As Integer, ColumnIndex As Integer) As Object
        Get
            Return New Range(sheet, RowIndex, ColumnIndex)
        End Get
        Set(value As Object)
            Dim cell As New Range(sheet, RowIndex, ColumnIndex)
            cell.Value = value
        End Set
    End Property

    Public Property Value As Object
        Get
            If row > sheet.Rows.Count OrElse column > sheet.Rows(row - 1).Count Then Return Nothing
            Return sheet.Rows(row - 1)(column - 1)
        End Get
        Set(value As Object)
            Do While sheet.Rows.Count < row
                sheet.Rows.Add(New List(Of String))
            Loop
            Dim cells = sheet.Rows(row - 1)
            Do While cells.Count < column
                cells.Add("")
            Loop
            cells(column - 1) = value
        End Set
    End Property
End Class
