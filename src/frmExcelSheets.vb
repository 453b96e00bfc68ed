''' <summary>
''' Lets the user pick one sheet from a list that Get_Excel fills with the workbook's sheet names,
''' preselecting the first. OK, Cancel or a double-click sets DialogResult and closes the form. The
''' caller then reads that result and the selected item to choose which sheet to import.
''' </summary>
Public Class frmExcelSheets

    ' Deklariere diese Zeile und erzeuge Getter- und setter Funktionen

    Private m_excelsheet As String

    Private m_excelfile As String

    Public Property ExcelSheet() As String

        Get

            Return m_excelsheet

        End Get

        Set(ByVal value As String)

            m_excelsheet = value

        End Set

    End Property

    Public Property ExcelFile() As String

        Get

            Return m_excelfile

        End Get

        Set(ByVal value As String)

            m_excelfile = value

        End Set

    End Property

    Private Sub BtnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOK.Click
        ' Get_Excel imports the selected sheet only when it sees OK here.
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub BtnAbbruch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAbbruch.Click
        ' With Cancel, Get_Excel disposes the form and returns Nothing instead of a table.
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' A double-click picks the item and confirms like OK.
    ''' </summary>
    Private Sub lstSheets_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstSheets.DoubleClick
        BtnOK_Click(sender, e)
    End Sub

    Private Sub frmExcelSheets_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
