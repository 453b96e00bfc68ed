Imports System.Data
Imports System.IO
Imports System.Windows.Forms
Imports FlexCel.Core
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports Xunit

''' <summary>
''' All tests stay in this class, so that xunit never shows two dialogs at once. A timer answers
''' the dialogs that the library opens: a message box is kept in messages and closed with OK, a file
''' dialog gets fileName (Cancel when it is Nothing), and the sheet picker goes to pick.
''' </summary>
Public Class LibraryTests

    ''' <summary>
    ''' A fresh folder under the temp path for each test, since xunit builds a new instance of the
    ''' class for every Fact, so file names such as "liste.txt" never clash between tests.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    ''' <summary>
    ''' Each message box that Answer closes adds its text here, so the tests can count the messages
    ''' the library showed.
    ''' </summary>
    Private ReadOnly messages As New List(Of String)
    Private fileName As String
    Private pick As Action(Of Form)
    ''' <summary>
    ''' Timer ticks since WithDialogs started, reset on every call, so each call gets its own time
    ''' limit before Answer starts closing forms.
    ''' </summary>
    Private ticks As Integer

    ''' <summary>
    ''' The Windows Forms timer raises Tick on the thread's message loop, so it only fires while a
    ''' modal dialog inside work() pumps messages, and that is when Answer runs. Disposing it in
    ''' Finally stops it, so a later call or test gets no stray answers even when work throws.
    ''' </summary>
    Private Function WithDialogs(Of T)(work As Func(Of T)) As T
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub() Answer()
        ticks = 0
        timer.Start()
        Try
            Return work()
        Finally
            timer.Dispose()
        End Try
    End Function

    Private Sub Answer()
        ticks += 1
        ' The visible forms are copied to a list first, because clicking or closing a form changes
        ' Application.OpenForms while the loop still walks it.
        For Each form As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToList()
            Dim buttons = form.Controls.OfType(Of Button)()
            ' At 100 ms a tick, 50 ticks are about five seconds since WithDialogs began.
            If ticks > 50 Then
                form.Close() ' a dialog that its answer leaves open fails the test instead of hanging it
            ElseIf form.Name = "frmExcelSheets" Then
                pick(form)
            ElseIf form.GetType().Name = "MessageBoxForm" Then
                ' The box's text is read by reflection from its non-public msgbox_text field, and
                ' OK closes it.
                messages.Add(CStr(form.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form)))
                buttons.First(Function(b) b.Text = "OK").PerformClick()
            ElseIf fileName Is Nothing Then
                buttons.First(Function(b) b.Text = "Cancel").PerformClick()
            Else
                ' The editable combo box is the dialog's file name box. Its text is set, then Open
                ' or Save is pressed, whichever the dialog shows.
                form.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                buttons.First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Searches child controls at any depth and takes the first match, so a name that is missing
    ''' throws instead of giving Nothing.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Builds a pick action that only presses the named button on the sheet picker.
    ''' </summary>
    Private Shared Function Click(button As String) As Action(Of Form)
        Return Sub(form) Find(Of Button)(form, button).PerformClick()
    End Function

    Private Function NewPath(name As String) As String
        Return Path.Combine(folder, name)
    End Function

    ''' <summary>
    ''' Each column takes the type of its value in the first row, and a Nothing there gives String.
    ''' For example, {"a", 1} gives Name as String and Zahl as Int32. At least one row is needed,
    ''' since rows(0) is read.
    ''' </summary>
    Private Shared Function Table(columns As String(), ParamArray rows As Object()()) As DataTable
        Dim result As New DataTable()
        For Each column As String In columns
            result.Columns.Add(column, If(rows(0)(result.Columns.Count)?.GetType(), GetType(String)))
        Next
        For Each row As Object() In rows
            result.Rows.Add(row)
        Next
        Return result
    End Function

    Private Shared Function Names(table As DataTable) As String()
        Return table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray()
    End Function

    ''' <summary>
    ''' Convert.ToString turns DBNull into "", so an empty cell read back compares equal to "".
    ''' </summary>
    Private Shared Function Texts(table As DataTable) As String()()
        Return table.Rows.Cast(Of DataRow)().Select(Function(r) r.ItemArray.Select(Function(v) Convert.ToString(v)).ToArray()).ToArray()
    End Function

    ''' <summary>Sheet "Erstes" holds one row under its header; "Zweites" holds under K1 to K4 a
    ''' row with 7 shown as "000" in A and "d" in D, and a row with the formula A2*2 and "x".</summary>
    Private Function TwoSheets() As String
        Dim book As New XSSFWorkbook()
        Dim first As ISheet = book.CreateSheet("Erstes")
        Dim row As IRow = first.CreateRow(0)
        row.CreateCell(0).SetCellValue("Name")
        row.CreateCell(1).SetCellValue("Wert")
        row = first.CreateRow(1)
        row.CreateCell(0).SetCellValue("a")
        row.CreateCell(1).SetCellValue(1)
        Dim second As ISheet = book.CreateSheet("Zweites")
        row = second.CreateRow(0)
        For col As Integer = 0 To 3
            row.CreateCell(col).SetCellValue("K" & col + 1)
        Next
        row = second.CreateRow(1)
        ' The number 7 with the format "000" is shown as "007", which tells a formatted import
        ' from an unformatted one.
        row.CreateCell(0).SetCellValue(7)
        row.GetCell(0).CellStyle = book.CreateCellStyle()
        row.GetCell(0).CellStyle.DataFormat = book.CreateDataFormat().GetFormat("000")
        row.CreateCell(3).SetCellValue("d")
        row = second.CreateRow(2)
        ' The formula is A2*2, so it computes 14 from the 7 above it.
        row.CreateCell(0).SetCellFormula("A2*2")
        row.CreateCell(1).SetCellValue("x")
        Dim path As String = NewPath("two.xlsx")
        Using stream As FileStream = File.Create(path)
            book.Write(stream)
        End Using
        Return path
    End Function

    <Fact>
    Public Sub WrittenWorkbookReadsBack()
        Dim path As String = NewPath("table.xlsx")
        ' The Nothing in the second row is expected to come back as an empty text.
        WithDialogs(Function() New clsXLSLib().Write_Excel(path, Table({"Name", "Ort", "Nummer"}, {"a", "b", "c"}, {"d", Nothing, "f"})))
        Dim library As New clsXLSLib()
        WithDialogs(Function() library.Get_Excel(path, False))
        ' Only this second result is checked. It must still hold the full header and both rows
        ' after the first read on the same library object.
        Dim read As DataTable = WithDialogs(Function() library.Get_Excel(path, False)) ' a second read on one instance
        Assert.Equal({"Name", "Ort", "Nummer"}, Names(read))
        Assert.Equal({({"a", "b", "c"}), ({"d", "", "f"})}, Texts(read))
    End Sub

    <Fact>
    Public Sub SheetPickerImportsTheChosenSheet()
        Dim path As String = TwoSheets()
        Dim listed As String() = Nothing
        Dim state As String = Nothing
        pick = Sub(form)
                   Dim list As ListBox = Find(Of ListBox)(form, "lstSheets")
                   listed = list.Items.Cast(Of String)().ToArray()
                   ' The picker is expected to open with the first sheet selected and both the
                   ' header and the formatting boxes checked, hence "0 True True".
                   state = list.SelectedIndex & " " & Find(Of CheckBox)(form, "chkheader").Checked & " " & Find(Of CheckBox)(form, "chkformatiert").Checked
                   list.SelectedIndex = 1
                   Find(Of Button)(form, "BtnOK").PerformClick()
               End Sub
        Dim read As DataTable = WithDialogs(Function() New clsXLSLib().Get_Excel(path))
        Assert.Equal({"Erstes", "Zweites"}, listed)
        Assert.Equal("0 True True", state)
        Assert.Equal({"K1", "K2", "K3", "K4"}, Names(read))
        ' With the header row taken as names, the two rows under K1 to K4 are the whole table.
        Assert.Equal(2, read.Rows.Count)

        ' The picker's cancel button is expected to make Get_Excel give Nothing.
        pick = Click("BtnAbbruch")
        Assert.Null(WithDialogs(Function() New clsXLSLib().Get_Excel(path)))

        ' OnDoubleClick is protected, so it is called by reflection. The list keeps its first
        ' entry selected, so the double-click imports "Erstes" with its header.
        pick = Sub(form) GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Find(Of ListBox)(form, "lstSheets"), {EventArgs.Empty})
        Assert.Equal({"Name", "Wert"}, Names(WithDialogs(Function() New clsXLSLib().Get_Excel(path))))
    End Sub

    <Fact>
    Public Sub PickerOptionsChooseHeadersAndFormatting()
        Dim path As String = TwoSheets()
        pick = Sub(form)
                   Find(Of ListBox)(form, "lstSheets").SelectedIndex = 1
                   Find(Of Button)(form, "BtnOK").PerformClick()
               End Sub
        Dim read As DataTable = WithDialogs(Function() New clsXLSLib().Get_Excel(path))
        ' Formatting is on by default, so A shows "007" and the formula's value 14. The columns a
        ' row leaves empty come back as "".
        Assert.Equal({({"007", "", "", "d"}), ({"14", "x", "", ""})}, Texts(read))

        pick = Sub(form)
                   Find(Of CheckBox)(form, "chkheader").Checked = False
                   Find(Of CheckBox)(form, "chkformatiert").Checked = False
                   Find(Of ListBox)(form, "lstSheets").SelectedIndex = 1
                   Find(Of Button)(form, "BtnOK").PerformClick()
               End Sub
        read = WithDialogs(Function() New clsXLSLib().Get_Excel(path))
        ' Without the header option the columns are expected to be named COL_1 to COL_4, the
        ' header row becomes data, and the unformatted 7 loses its leading zeros.
        Assert.Equal({"COL_1", "COL_2", "COL_3", "COL_4"}, Names(read))
        Assert.Equal({({"K1", "K2", "K3", "K4"}), ({"7", "", "", "d"}), ({"14", "x", "", ""})}, Texts(read))
    End Sub

    <Fact>
    Public Sub OpenDialogImportsTheFileNamedThere()
        fileName = NewPath("liste.txt")
        ' The second line quotes "b;c", so the expected table keeps it as one field even though it
        ' holds the delimiter.
        File.WriteAllLines(fileName, {"Name;Ort", "a;""b;c"""})
        pick = Click("BtnOK")
        ' The empty name makes the library show the open dialog, and Answer types fileName into
        ' it. The picker that follows is then confirmed with OK.
        Dim read As DataTable = WithDialogs(Function() New clsXLSLib().Get_Excel(""))
        Assert.Equal({"Name", "Ort"}, Names(read))
        Assert.Equal({({"a", "b;c"})}, Texts(read))

        fileName = Nothing
        ' A cancelled open dialog is expected to give Nothing and show exactly one message. The
        ' import above showed none, so the list holds only that message.
        Assert.Null(WithDialogs(Function() New clsXLSLib().Get_Excel("")))
        Assert.Single(messages)
    End Sub

    <Fact>
    Public Sub ReadErrorsShowTheirMessageAndGiveNothing()
        ' A file that does not exist is expected to give Nothing after one message.
        Assert.Null(WithDialogs(Function() New clsXLSLib().Get_Excel(NewPath("fehlt.xlsx"), False)))
        Assert.Single(messages)

        Dim path As String = NewPath("doppelt.xlsx")
        ' Written without a header, the row "A", "A" becomes the first row of the file, so reading
        ' it with headers yields two columns with the same name.
        WithDialogs(Function() New clsXLSLib().Write_Excel(path, TFileFormats.Xlsx, False, Table({"1", "2"}, {"A", "A"})))
        ' Drops the message of the missing file, so the count below belongs to the read of the
        ' duplicate names alone.
        messages.Clear()
        Assert.Null(WithDialogs(Function() New clsXLSLib().Get_Excel(path, False)))
        ' The read that hits the duplicate names is expected to show two messages before giving
        ' Nothing.
        Assert.Equal(2, messages.Count)
    End Sub

    <Fact>
    Public Sub WriteWithFormatAndHeaderChoice()
        Dim path As String = NewPath("werte.xls")
        WithDialogs(Function() New clsXLSLib().Write_Excel(path, TFileFormats.Xls, True, Table({"Name", "Zahl"}, {"a", 1}, {"b", 2}, {"x", 9})))
        Dim sheet As ISheet = New HSSFWorkbook(File.OpenRead(path)).GetSheetAt(0)
        ' With True the column names fill row 0, so the first value, 1, lands in row 1 as a
        ' number.
        Assert.Equal("Zahl", sheet.GetRow(0).GetCell(1).StringCellValue)
        Assert.Equal(1.0, sheet.GetRow(1).GetCell(1).NumericCellValue)

        ' The same path is written again, so the write must overwrite an existing file. With False
        ' the rows start at row 0, and the DBNull leaves its cell out.
        WithDialogs(Function() New clsXLSLib().Write_Excel(path, TFileFormats.Xls, False, Table({"Name", "Zahl"}, {"c", 3}, {"d", DBNull.Value})))
        sheet = New HSSFWorkbook(File.OpenRead(path)).GetSheetAt(0)
        ' Two data rows and no header give a last row index of 1.
        Assert.Equal(1, sheet.LastRowNum)
        Assert.Equal("c", sheet.GetRow(0).GetCell(0).StringCellValue)
        Assert.Null(sheet.GetRow(1).GetCell(1))
    End Sub

    <Fact>
    Public Sub WriteTakesTheFormatFromTheName()
        Dim data As DataTable = Table({"Name", "Zahl"}, {"a;b", 1})
        ' The format is expected to follow the extension regardless of case, as "BOOK.XLSM" shows.
        For Each name As String In {"alt.xls", "BOOK.XLSM", "liste.csv"}
            WithDialogs(Function() New clsXLSLib().Write_Excel(NewPath(name), data))
        Next
        Assert.IsType(Of HSSFWorkbook)(WorkbookFactory.Create(NewPath("alt.xls")))
        Assert.Equal(XSSFWorkbookType.XLSM, CType(WorkbookFactory.Create(NewPath("BOOK.XLSM")), XSSFWorkbook).WorkbookType)
        ' The .csv file is written as text with ";" between the cells, so "a;b" is quoted because
        ' it holds the delimiter.
        Assert.Equal({"Name;Zahl", """a;b"";1"}, File.ReadAllLines(NewPath("liste.csv")))
    End Sub

    <Fact>
    Public Sub SaveDialogNamesFileAndFormat()
        ' A stand-in for xdg-open notes which file it was handed.
        Dim bin As String = Directory.CreateDirectory(NewPath("bin")).FullName
        ' The script writes its first argument to a file named handed in the same folder.
        File.WriteAllText(IO.Path.Combine(bin, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > """ & bin & "/handed""" & vbLf)
        Process.Start("chmod", "+x " & bin & "/xdg-open").WaitForExit()
        ' The folder comes first in PATH, so this script is found before any other program named
        ' xdg-open.
        Environment.SetEnvironmentVariable("PATH", bin & ":" & Environment.GetEnvironmentVariable("PATH"))
        Dim data As DataTable = Table({"Name", "Zahl"}, {"a", 1})
        fileName = NewPath("liste.txt")
        WithDialogs(Function() New clsXLSLib().Write_Excel(data, True))
        ' Through the save dialog a .txt name is expected to give the same ";" separated text.
        Assert.Equal({"Name;Zahl", "a;1"}, File.ReadAllLines(fileName))
        Dim waited As Integer = 0
        ' The script runs in its own process, so the test polls for up to 50 times 100 ms before
        ' it reads what was handed over.
        While Not File.Exists(bin & "/handed") AndAlso waited < 50
            Threading.Thread.Sleep(100)
            waited += 1
        End While
        Assert.Equal(fileName, File.ReadAllText(bin & "/handed").Trim())

        fileName = NewPath("liste.pdf")
        WithDialogs(Function() New clsXLSLib().Write_Excel(data))
        ' An unknown extension is expected to show this one message and write no file.
        Assert.Equal({"Dateityp wird nicht unterstützt."}, messages)
        Assert.False(File.Exists(fileName))

        fileName = Nothing
        WithDialogs(Function() New clsXLSLib().Write_Excel(data))
        ' A cancelled save dialog is expected to write nothing. GetFiles lists only the files
        ' directly in the folder, not the bin folder, so liste.txt stays the only file.
        Assert.Single(Directory.GetFiles(folder))
    End Sub

End Class
