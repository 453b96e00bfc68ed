' Reads a sheet with XLSLib, prints it and writes it again:
'   Example.exe [workbook [output file]]
' Without a workbook the open dialog asks for one, without an output file the save dialog.
Imports System.Data
Imports XLSLib

Module Example

    <STAThread>
    Sub Main(args As String())
        Dim xlsLib As New clsXLSLib()
        Dim table As DataTable = xlsLib.Get_Excel(If(args.Length > 0, args(0), ""))
        If table Is Nothing Then Return
        Console.WriteLine(String.Join(vbTab, table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)))
        For Each row As DataRow In table.Rows
            Console.WriteLine(String.Join(vbTab, row.ItemArray))
        Next
        If args.Length > 1 Then
            xlsLib.Write_Excel(args(1), table)
        Else
            xlsLib.Write_Excel(table, True)
        End If
    End Sub

End Module
