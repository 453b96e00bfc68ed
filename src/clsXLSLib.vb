Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports FlexCel.Render


''' <summary>
''' Reads one sheet into a DataTable and writes a DataTable to a new workbook. Reading uses the xls
''' field, and every writer builds its own workbook.
''' </summary>
Public Class clsXLSLib


    ''' <summary>
    ''' The table of the last Get_Excel call. Every import starts a new one, so a table returned
    ''' earlier stays as it was.
    ''' </summary>
    Dim dt As DataTable = New DataTable
    Dim xls As New XlsFile(False)

    Public Function Get_Excel(ByVal Filename As String, Optional Select_Sheets As Boolean = True) As DataTable
        'Daten aus Excel in 
        Try
            ' If the dialog is cancelled, FileName stays empty and Open fails. The catch below
            ' then shows the message and the function returns Nothing.
            If Filename = "" Then

                Dim dlg As OpenFileDialog = New OpenFileDialog
                dlg.DefaultExt = "xlsx" ' Set a default extension for the file
                dlg.Filter = "Excel-Dateien (*.xlsx;*.xlsm;*.xls)|*.xlsx;*.xlsm;*.xls|Text-Dateien (*.txt)|*.txt|Alle Dateien (*.*)|*.*"
                dlg.ShowDialog() ' show the "Open file" dialog
                Filename = dlg.FileName()  ' get the selected filename from the dialog

            End If

            xls.Open(Filename)

            If Select_Sheets = True Then

                Dim x As New frmExcelSheets
                x.lstSheets.Items.Clear()
                x.chkformatiert.Checked = True
                x.chkheader.Checked = True

                For i As Integer = 1 To xls.SheetCount
                    ' if you want to get the sheets in a listbox:
                    x.lstSheets.Items.Add(xls.GetSheetName(i))
                Next
                ' if you want to open the first sheet by default, so the listbox
                ' will not only display the sheets but it will also select the first one:
                Try
                    ' Index 0 throws on an empty list. The empty catch lets the dialog open
                    ' anyway.
                    x.lstSheets.SelectedIndex = 0
                Catch ex As Exception

                End Try

                ' instruction to display the window of the selection form
                x.ShowDialog()

                ' if you want to get the selected sheet:
                If x.DialogResult = DialogResult.OK Then
                    ' repeat the loop through the sheets and when it finds the selected one, import it
                    For i As Integer = 1 To xls.SheetCount

                        ' Sheet names in a workbook are unique, so at most one sheet is imported.
                        If xls.GetSheetName(i) = x.lstSheets.SelectedItem Then
                            ImportFile(x.chkheader.Checked, x.chkformatiert.Checked, dt, i)
                        End If
                    Next
                    x.Dispose()

                    Return dt


                Else
                    x.Dispose()
                    Return Nothing
                End If
            Else
                ImportFile(True, True, dt, 1)
                Return dt
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally

        End Try

    End Function

    Private Sub ImportFile(ByVal FirstRow_Headers As Boolean, ByVal Formatted As Boolean, ByRef data As DataTable, Optional sheetindex As Integer = 0)
        Try

            ' Sheet indexes start at 1, matching the loop in Get_Excel.
            xls.ActiveSheet = sheetindex

            Dim columncount As Integer = xls.ColCount
            Dim rowcount As Integer = xls.RowCount

            Dim startrow As Integer = 1

            ' A new table, so that the columns of an earlier import do not clash with these.
            data = New DataTable
            ' Load mode turns off notifications and constraint checks while rows are added. The
            ' Finally always turns them back on, even when a column add fails.
            data.BeginLoadData()
            Try

                If FirstRow_Headers = False Then
                    For icol As Integer = 1 To columncount
                        data.Columns.Add("COL_" + icol.ToString)
                    Next
                    startrow = 1
                Else
                    ' Header cells become column names. Two equal headers make Columns.Add throw,
                    ' and an empty header gets a generated name.
                    For icol As Integer = 1 To columncount
                        data.Columns.Add(xls.GetStringFromCell(1, icol))
                    Next
                    ' This skips the header row. With 10 used rows, rows 2 to 10 give 9 data rows.
                    startrow = 2
                End If

                ' There is one slot per column, reused for every row. ColCount is the widest used
                ' column, so col - 1 stays in range.
                Dim rowData(0 To columncount - 1) As String

                For i As Integer = startrow To rowcount

                    ' Only used cells are visited, so without this an empty cell would keep the
                    ' value from the row above. Rows.Add copies the values, so reusing the array
                    ' is fine.
                    Array.Clear(rowData, 0, rowData.Length)

                    ' j counts the used cells of the row, not the columns. With cells only in A
                    ' and D, j = 2 maps to column 4.
                    For j As Integer = xls.ColCountInRow(i) To 1 Step -1

                        Dim col As Integer = xls.ColFromIndex(i, j)


                        If Formatted = True Then
                            ' Daten formatiert
                            Dim strVal As TRichString = xls.GetStringFromCell(i, col)

                            rowData(col - 1) = strVal.Value
                        Else
                            ' Daten Rohdaten
                            Dim XF As Integer = 0
                            Dim o As Object = xls.GetCellValueIndexed(i, j, XF)
                            ' A formula cell comes back as TFormula, and its computed Result is
                            ' stored rather than the formula text.
                            Dim formula As TFormula = TryCast(o, TFormula)
                            If formula Is Nothing Then
                                rowData(col - 1) = Convert.ToString(o)
                                Continue For
                            End If
                            rowData(col - 1) = Convert.ToString(formula.Result)
                        End If


                    Next

                    data.Rows.Add(rowData)


                Next
            Finally
                data.EndLoadData()
            End Try

        Catch ex As Exception
            MsgBox(ex.Message)
            ' The error is rethrown after the message, so Get_Excel shows it a second time and
            ' returns Nothing.
            Throw
        End Try

    End Sub

    Public Function Write_Excel(ByVal Filename As String, ByVal format As TFileFormats, ByVal WithHeaders As Boolean, ByRef daten As DataTable)
        'Daten nach Excel schreiben
        Try

            Try

                ' True lets Save overwrite an existing file. This local hides the xls field, so a
                ' loaded sheet stays untouched.
                Dim xls As ExcelFile = New XlsFile(True)

                adddata(xls, WithHeaders, daten)

                xls.Save(Filename, format)

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally

            End Try

        Catch ex As Exception
        Finally

        End Try
    End Function
    Public Function Write_Excel(ByVal Filename As String, ByRef daten As DataTable)
        'Daten nach Excel schreiben

        Try
            Dim xls As ExcelFile = New XlsFile(True)

            adddata(xls, True, daten)

            Dim upperName As String
            Dim fileFormat As TFileFormats
            upperName = UCase(Filename)
            ' Order matters. ".XLSX" and ".XLSM" also contain ".XLS", so a later match overrides
            ' it: "BOOK.XLSM" ends as Xlsm.
            If upperName.IndexOf(".XLS") > 0 Then
                fileFormat = TFileFormats.Xls
            End If


            If upperName.IndexOf(".XLSX") > 0 Then
                fileFormat = TFileFormats.Xlsx
            End If

            If upperName.IndexOf(".XLSM") > 0 Then
                fileFormat = TFileFormats.Xlsm
            End If

            If upperName.IndexOf(".CSV") > 0 Then
                fileFormat = TFileFormats.Text
            End If

            If fileFormat = TFileFormats.Text Then
                ' bei CSV muss das Trennzeichen definiert werden.
                xls.Save(Filename, fileFormat, ";"c)
            Else
                xls.Save(Filename, fileFormat)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally

        End Try
    End Function
    Public Function Write_Excel(ByRef daten As DataTable, Optional OpenFile As Boolean = False)
        'Daten übergeben
        Save_To_Excel(daten, OpenFile)

    End Function

    Private Sub Save_To_Excel(ByRef daten As DataTable, ByVal OpenFile As Boolean)

        Try
            Dim dlg = New SaveFileDialog()
            dlg.DefaultExt = "xlsx"
            dlg.Filter = "Excel-Arbeitsmappe (*xlsx)|*.xlsx|Excel 97-2003|*.xls|CSV-Datei (*.csv)|*.csv|Text-Datei (*.txt)|*.txt"

            dlg.ShowDialog()

            ' A cancelled dialog leaves FileName empty, and nothing is written.
            If dlg.FileName = "" Then Exit Sub

            Dim xls As ExcelFile = New XlsFile(True)

            adddata(xls, True, daten)
            Dim extension As String
            extension = UCase(GetExtension(dlg.FileName))
            If extension = "XLSX" Then
                xls.Save(dlg.FileName, TFileFormats.Xlsx)
                If OpenFile = True Then OpenWithProgram(dlg.FileName)
            ElseIf extension = "XLSM" Then
                xls.Save(dlg.FileName, TFileFormats.Xlsm)
                If OpenFile = True Then OpenWithProgram(dlg.FileName)
            ElseIf extension = "XLS" Then
                xls.Save(dlg.FileName, TFileFormats.Xls)
                If OpenFile = True Then OpenWithProgram(dlg.FileName)
            ElseIf extension = "CSV" Then
                xls.Save(dlg.FileName, TFileFormats.Text, ";"c)
                If OpenFile = True Then OpenWithProgram(dlg.FileName)
            ElseIf extension = "TXT" Then
                ' .txt is written the same way as .csv, separated by semicolons.
                xls.Save(dlg.FileName, TFileFormats.Text, ";"c)
                If OpenFile = True Then OpenWithProgram(dlg.FileName)
            Else
                MsgBox("Dateityp wird nicht unterstützt.", MsgBoxStyle.Critical)
                Exit Sub

            End If


        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Hands a written file to the desktop's program for it. Mono's Process.Start fails for a
    ''' document ("Access denied") before it reaches xdg-open, so on Unix xdg-open is started here.
    ''' </summary>
    Private Sub OpenWithProgram(ByVal path As String)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            System.Diagnostics.Process.Start("xdg-open", """" & path & """")
        Else
            System.Diagnostics.Process.Start(path)
        End If
    End Sub

    Private Sub adddata(ByVal xls As ExcelFile, ByVal WithHeaders As Boolean, ByRef d As DataTable)

        ' This starts a fresh one-sheet workbook, so nothing from an earlier write remains.
        xls.NewFile(1)
        Dim icol As Integer
        Dim irow As Integer

        Dim headersadded As Integer = 0

        If WithHeaders = True Then
            For icol = 0 To d.Columns.Count - 1
                xls.SetCellValue(1, icol + 1, d.Columns(icol).ColumnName)

            Next
            ' With headers, table row 0 goes to sheet row 2; without them, it goes to row 1.
            headersadded = 1
        End If

        For irow = 0 To d.Rows.Count - 1
            For icol = 0 To d.Columns.Count - 1
                xls.SetCellValue(irow + headersadded + 1, icol + 1, d.Rows(irow).Item(icol))

            Next
        Next

    End Sub

    ''' <summary>
    ''' This takes the text after the last dot, so "a.b.xlsx" gives "xlsx". A dot only in a folder
    ''' gives the rest of the path, e.g. "C:\v1.2\data" gives "2\data".
    ''' </summary>
    Private Function GetExtension(ByVal path As String) As String
        ' Gets the extention of the specified path string. 
        ' The file extension of the specified path string, or the original path parameter if it contains no extension
        Return Split(path, ".")(UBound(Split(path, ".")))
    End Function

End Class
