' Shows the excise marks listed in an archived FormB XML document and exports that list to a
' spreadsheet. On load the form builds the file path, sets up LV as a two-column grid and fills it
' from the first rst:MarkInfo element, one row per child. The Excel export drives Excel through
' late-bound COM, and the OpenDocument export is handed to FreeOffice; both menu handlers log
' failures and report them in a message box. Other buttons open a context menu, a mark details
' dialog, or the write-off form.
Imports System.Xml

Public Class FormMarks
    ''' <summary>
    ''' Set by FormMarks_Load and read by LoadMarks, so LoadMarks must run only after Load has set
    ''' the path.
    ''' </summary>
    Public FormBPath As String = ""
    Private Sub FormMarks_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The folder depends on RSA and the file name on FormBForAdvancedView, so both must be set
        ' before the form is shown.
        FormBPath = PathCon("db\Archived FormB\" & RSA & "\") & FormBForAdvancedView & ".xml"
        LV.Clear()
        With Me.LV
            .View = View.Details
            .GridLines = True
            .Columns.Add("Номер")
            .Columns.Add("Марка", 1100)
            .FullRowSelect = True
            .MultiSelect = False
        End With
        LoadMarks()
    End Sub

    ''' <summary>
    ''' Rows are appended without clearing LV first, so calling this again after Load adds a second
    ''' copy of the list.
    ''' </summary>
    Public Sub LoadMarks()

        Dim xDoc As New XmlDocument
        Dim XmlNodes As XmlNode
        Dim XmlElement As XmlNodeList

        xDoc.Load(FormBPath)

        ' Only the first rst:MarkInfo element is read. A file without one lists no marks.
        XmlNodes = xDoc.GetElementsByTagName("rst:MarkInfo").Item(0)
        If XmlNodes Is Nothing Then Exit Sub

        XmlElement = XmlNodes.ChildNodes
        Dim Counter As Integer = XmlElement.Count

        Dim CurrentUnitName As String = ""

        For i As Integer = 0 To Counter - 1
            ' The number column counts from 1, so the fourth child gives the row "4".
            Dim lvItem As ListViewItem = LV.Items.Add(i + 1)
            ' The mark text is read as the Value of each child's first child node, which holds the
            ' element's text when that node is a text node.
            CurrentUnitName = XmlNodes.ChildNodes.Item(i).ChildNodes.Item(0).Value
            lvItem.SubItems.Add(CurrentUnitName)
        Next
    End Sub

    ''' <summary>
    ''' Errors raised while clearing or disposing are only written to the log, so closing goes ahead
    ''' regardless.
    ''' </summary>
    Private Sub FormMarks_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            LV.Clear()
            LV.Dispose()
            MyBase.Dispose()
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    Public Sub SaveExcelFile(ByVal FileName As String)
        Dim objApp

        ' Excel is created through CreateObject and all later calls are late-bound, so no Office
        ' reference is needed at build time.
        objApp = CreateObject("Excel.Application")
        objApp.screenupdating = True
        objApp.Visible = False
        '--------------------------------------------------------------------------
        Dim objBook = objApp.workbooks.add
        '--------------------------------------------------------------------------
        'Заголовки
        '--------------------------------------------------------------------------
        For j = 0 To LV.Columns.Count - 1
            ' Row 1 holds the LV column headers in bold, so data rows start at row 2.
            objApp.workbooks(1).worksheets(1).cells(1, j + 1).value = LV.Columns(j).Text
            objApp.workbooks(1).worksheets(1).cells(1, j + 1).Font.Bold = True
        Next
        objApp.workbooks(1).worksheets(1).Columns("A:I").EntireColumn.AutoFit()

        '---------------------------------------------------------------------------
        For i = 1 To LV.Items.Count
            ' DoEvents lets the form repaint, so the progress text set by SetStatus shows up
            ' during a long export.
            Application.DoEvents()
            SetStatus("Выгрузка в " & FileName & " - " & i & " из " & LV.Items.Count)
            ' The "@" format turns cells into text before the values are written, so Excel stores
            ' a mark string as text rather than converting it to a number.
            objApp.workbooks(1).worksheets(1).Columns().range("B" & i + 1 & ":" & "P" & i).NumberFormatLocal = "@"
            objApp.workbooks(1).worksheets(1).cells(i + 1, 1).value = LV.Items(i - 1).SubItems(0).Text
            objApp.workbooks(1).worksheets(1).cells(i + 1, 2).value = LV.Items(i - 1).SubItems(1).Text
        Next
        '---------------------------------------------------------------------------
        Try
            ' Alerts are turned off so SaveAs overwrites an existing file without an Excel prompt.
            ' A failed save is logged and passed on to the caller once Excel is closed.
            objApp.DisplayAlerts = 0
            objBook.SaveAs(FileName, If(LCase(FileName).EndsWith(".xls"), 56, 51)) ' 56: .xls, 51: .xlsx
        Catch ex As Exception
            ErrorLogWrite(ex)
            Throw
        Finally
            '---------------------------------------------------------------------------
            objApp.Workbooks.Close
            objApp.quit
            objApp.DisplayAlerts = 1
            objApp = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Button1_Click relies on this title format when it builds the write-off form's title.
    ''' </summary>
    Public Sub SetStatus(Optional ByVal msg As String = "")
        If msg <> "" Then
            Me.Text = "Акцизные марки (Третий регистр ЕГАИС) - " & msg
        Else
            Me.Text = "Акцизные марки (Третий регистр ЕГАИС)"
        End If
    End Sub
    Private Sub MicrosoftOfficeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MicrosoftOfficeToolStripMenuItem.Click
        Try
            ' An empty string from GetExcelVersion is treated as no Excel installed.
            If GetExcelVersion() <> "" Then
                Dim SFD As New SaveFileDialog
                With SFD
                    .Filter = "Файл Excel (*.xlsx)|*.xlsx|Файл Excel (*.xls)|*.xls"
                    .Title = "Сохранить как файл Microsoft Excel "
                    .FileName = "Marks-" & FormBForAdvancedView
                End With
                If SFD.ShowDialog = DialogResult.OK Then
                    If SFD.FileName <> "" Then
                        ' An exception rethrown by SaveExcelFile skips the success message and the
                        ' title reset, and reaches the Catch below.
                        SaveExcelFile(SFD.FileName)
                        MsgBox("Выгрузка завершена")
                        SetStatus()
                    End If
                End If
            Else
                MsgBox("Не установлен пакет Microsoft Office, выгрузка невозможна", MsgBoxStyle.Critical, "Внимание!")
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
            MsgBox("Выгрузка выполнена с ошибками: " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Внимание!")
        End Try
    End Sub

    Private Sub OpenOfficeLibreOfficeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenOfficeLibreOfficeToolStripMenuItem.Click
        Try
            ' Or evaluates both sides, so both version checks always run, and either one being
            ' non-empty permits the export.
            If (GetLibreOfficeVersion() <> "" Or GetOpenOfficeVersion() <> "") Then
                Dim SFD As New SaveFileDialog
                With SFD
                    .Filter = "Файл OpenDocument Spreadsheet|*.ods"
                    .Title = "Сохранить как файл OpenOffice/LibreOffice "
                    .FileName = "Marks-" & FormBForAdvancedView
                End With
                If SFD.ShowDialog = DialogResult.OK Then
                    If SFD.FileName <> "" Then
                        SaveFreeOffice(SFD.FileName)
                        MsgBox("Выгрузка завершена")
                        SetStatus()
                    End If
                End If
            Else
                MsgBox("Не установлен пакет OpenOffice или LibreOffice, выгрузка невозможна", MsgBoxStyle.Critical, "Внимание!")
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
            MsgBox("Выгрузка выполнена с ошибками: " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Внимание!")
        End Try
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' The menu opens just below Button2, with its top-left corner at the button's bottom-left.
        ContextMenuStrip1.Show(Button2, New Point(0, Button2.Height))
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If OfflineMode = False Then
            ' Mid is 1-based and starts at position 15, the space after "марки", so the title
            ' "Акцизные марки (Третий регистр ЕГАИС)" becomes "Списание с Третьего регистра
            ' (Третий регистр ЕГАИС)".
            FormWriteOff.Text = "Списание с Третьего регистра" & Mid(Me.Text, "Акцизные марки ".Length, Me.Text.Length)
            ' The write-off form is owned by FormRegister3, which is hidden while this form
            ' closes.
            FormWriteOff.Show(FormRegister3)
            FormRegister3.Hide()
            Me.Close()
        Else
            MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны. Перезапустите программу и подключитесь к УТМ в режиме ""Онлайн""", "Внимание!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        ' Without a selected row the button does nothing.
        If LV.SelectedIndices.Count <> 0 Then

            FormMarksInfo.Text = Button5.Text

            FormMarksInfo.ShowDialog()
        End If
    End Sub
    ''' <summary>
    ''' Выгружает содержимое списка в файл OpenOffice/LibreOffice Calc (.ods)
    ''' </summary>
    Public Sub SaveFreeOffice(ByVal FileName As String)
        ' With no Catch here, an export error goes to the menu handler, which logs it and shows it
        ' to the user.
        FreeOffice.SaveListViewToOds(LV, FileName)
    End Sub

End Class
