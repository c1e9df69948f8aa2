' Shows the marks from an archived FormB XML file in a checkbox list and, while a write-off
' request is still awaiting its reply, polls the local service for that reply. Load builds the
' file path, sets up the two-column list and, if WaitOff.txt holds a reply id, stores it in
' WaitAnswerGUID_Off, turns Button1 into a cancel button and starts TmrAnswer. LoadMarks reads the
' path that Load sets, so it needs Load to have run first. Each timer tick looks for a reply with
' the stored id. When one arrives, the tick shows the collected comments, restores Button1 and the
' title, and deletes WaitOff.txt.
Imports System.Xml
Imports Microsoft.VisualBasic.FileIO.FileSystem

Public Class FormFixMark

    ''' <summary>
    ''' Reply id being waited for; it is read from WaitOff.txt at load, compared with each url
    ''' element's replyId, and emptied once the reply is handled.
    ''' </summary>
    Public WaitAnswerGUID_Off As String = ""
    Private IsPressedChecked As Boolean = False '// Служебная переменная. Нажата ли кнопка Отметить всё
    Private DefTextButton1 As String '// Первоначальный текст кнопки ОК
    ''' <summary>
    ''' Form title as set before any status is added, captured at load so SetStatus can rebuild the
    ''' title from it.
    ''' </summary>
    Public msg_norm As String = ""

    ''' <summary>
    ''' Column last sorted; -1 means none yet, so the first header click on any column sorts
    ''' ascending.
    ''' </summary>
    Private sortColumn As Integer = -1

    Dim FormBPath As String

    Private Sub FormFixmark_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        msg_norm = Me.Text

        ' The archive file is named by FormBForAdvancedView inside a subfolder named by RSA;
        ' LoadMarks reads only this path.
        FormBPath = PathCon("db\Archived FormB\" & RSA & "\") & FormBForAdvancedView & ".xml"

        LV.Clear()
        With LV
            .View = View.Details
            .CheckBoxes = True
            .GridLines = True
            .Columns.Add("Номер")
            .Columns.Add("Марка", 1100)
            .FullRowSelect = True
        End With

        ' A reply id left in WaitOff.txt means a request is still unanswered, so polling resumes
        ' from it.
        If FileExists(GlobalRSAFolder & "\" & "WaitOff.txt") Then
            WaitAnswerGUID_Off = ReadAllText(GlobalRSAFolder & "\" & "WaitOff.txt")
            TmrAnswer.Enabled = True
            ' The original caption is saved only here; otherwise DefTextButton1 stays Nothing,
            ' which VB compares equal to an empty string, so the tick handler leaves the caption
            ' alone.
            DefTextButton1 = Button1.Text
            Button1.Text = strCancelAndNewRequest
            Button1.ForeColor = Color.Red
            SetStatus("Ожидание списания...")
            ' Called directly so the first check happens at once instead of after the first timer
            ' interval.
            TmrAnswer_Tick(Me, e)
        End If

    End Sub

    Private Sub FormFixmark_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            LV.Clear()
            LV.Dispose()
            Me.Dispose()
            ' After disposal the register form is shown again, so closing this form returns the
            ' user to it.
            FormRegister3.Show()
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    Private Sub FormFixmark_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize

    End Sub

    '// Загрузка марок
    Public Sub LoadMarks()

        Try
            If Not FileExists(FormBPath) Then
                Exit Sub
            End If
            Dim XDoc = New XmlDocument
            ' The resolver is cleared so DTDs and external entities in the file are not fetched.
            XDoc.XmlResolver = Nothing
            XDoc.Load(FormBPath)

            Dim z1 As XmlNodeList
            z1 = XDoc.GetElementsByTagName("rst:MarkInfo")
            If z1.Count = 0 Then
                Exit Sub
            End If

            Dim n0 As XmlNode
            ' Only the first rst:MarkInfo element is read; each of its children becomes one row.
            n0 = z1.Item(0)

            Dim n As Integer = n0.ChildNodes.Count

            Dim i As Integer
            Dim Tmp_str As String = ""

            For i = 0 To n - 1
                ' The row is added before its text is read. If a child has no inner node, the row
                ' keeps only its number, the catch logs the error and later children are skipped.
                ' Numbers start at 1, so the third child gets row "3".
                Dim _ListViewItem As ListViewItem = LV.Items.Add(CStr(i + 1))

                ' The mark is the value of the child's first node, that is, its leading text.
                Tmp_str = n0.ChildNodes.Item(i).ChildNodes.Item(0).Value
                _ListViewItem.SubItems.Add(Tmp_str)
            Next

        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try

    End Sub
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        MsgBox("Отключена пока что")
        Exit Sub
    End Sub

    Private Sub LV_KeyDown(sender As Object, e As KeyEventArgs) Handles LV.KeyDown
        If e.KeyCode = Keys.Return Then
            ' The marks list has no quantity column, so there is nothing to edit in it.
            If LV.SelectedIndices.Count = 0 OrElse LV.Columns.Count < 5 Then Exit Sub
            Dim _ListSelectIndex As Integer

            _ListSelectIndex = LV.SelectedIndices.Item(LV.SelectedIndices.Count - 1)

            Form1.Text = LV.Items(_ListSelectIndex).SubItems(1).Text
            Form1.TextBox1.Text = LV.Items(_ListSelectIndex).SubItems(4).Text
            Form1.ShowDialog()

            Dim i As Integer
            ' Keeps the entered text if ".0000" appears anywhere in it and appends ".0000"
            ' otherwise: "12" becomes "12.0000" and "5.0000" stays "5.0000". An empty entry leaves
            ' the cell unchanged because the loop does not run.
            For i = 1 To Form1.TextBox1.Text.Length
                If Mid(Form1.TextBox1.Text, i, 5) = ".0000" Then
                    LV.Items(_ListSelectIndex).SubItems(4).Text = Form1.TextBox1.Text
                    Exit For
                Else
                    LV.Items(_ListSelectIndex).SubItems(4).Text = Form1.TextBox1.Text & ".0000"
                End If
            Next

            Exit Sub

        End If

    End Sub

    Private Sub LV_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles LV.MouseDoubleClick
    End Sub

    '// Установка статуса
    Public Sub SetStatus(Optional msg As String = "")
        ' With msg_norm "A", SetStatus("B") sets the title to "A - B", and calling it with no
        ' argument restores "A".
        If msg <> "" Then
            Me.Text = msg_norm & " - " & msg
        Else
            Me.Text = msg_norm
        End If
    End Sub

    Private Sub TmrAnswer_Tick(sender As Object, e As EventArgs) Handles TmrAnswer.Tick
        ' In offline mode the timer keeps running but each tick does nothing.
        If OfflineMode Then Exit Sub

        Dim XDoc = New XmlDocument
        Dim Exit_ As Boolean = False
        Dim str_of_results As String = ""
        Dim tmp_str1 As String = "", tmp_str2 As String = ""
        Try
            XDoc.XmlResolver = Nothing
            ' The reply list is reloaded in full from the local service's /opt/out address on
            ' every tick.
            XDoc.Load(LocalHost & "/opt/out")

            Dim n As XmlNodeList
            Dim i As Integer = 0
            n = XDoc.GetElementsByTagName("url")
            While (i <= n.Count - 1)
                ' A match needs exactly one attribute, named replyId and equal to the awaited id;
                ' an element with any extra attribute is skipped.
                If ((n.Item(i).Attributes.Count = 1) AndAlso (n.Item(i).Attributes.Item(0).Name = "replyId") AndAlso (n.Item(i).Attributes.Item(0).Value = WaitAnswerGUID_Off)) Then
                    ' Any match ends the wait, even one whose linked document is not a ns:Ticket,
                    ' in which case it adds nothing to the message.
                    Exit_ = True
                    Dim XDoc2 As New XmlDocument
                    If (Get_XMLType(n.Item(i).InnerText) = "ns:Ticket") Then
                        tmp_str1 = GetAtrib_Single(n.Item(i).InnerText, "tc:Comments")
                        tmp_str2 = GetAtrib_Single(n.Item(i).InnerText, "tc:OperationComment")
                        If tmp_str1 <> "" Then
                            str_of_results &= tmp_str1 & vbCrLf & vbCrLf
                        End If
                        If tmp_str2 <> "" Then
                            str_of_results &= tmp_str2 & vbCrLf & vbCrLf
                        End If
                        ' A ticket with neither comment still reports its link, so every matching
                        ' ticket appears in the message.
                        If tmp_str1 = "" And tmp_str2 = "" Then
                            str_of_results &= "Незвестный результат по ссылке " & n.Item(i).InnerText & vbCrLf & vbCrLf
                        End If
                        SetStatus()

                    End If
                End If
                i += 1
            End While
            If Exit_ Then
                ' All matching elements are collected before this point, so their texts appear
                ' together in one box.
                TmrAnswer.Stop()
                TmrAnswer.Enabled = False
                MsgBox(str_of_results)
                WaitAnswerGUID_Off = ""
                Button1.Enabled = True
                ' A wait restored at load had turned the button into the cancel button.
                If DefTextButton1 <> "" Then Button1.Text = DefTextButton1
                Button1.ForeColor = Color.Black
                SetStatus()
                ' Removing the file keeps the wait from resuming at the next load.
                If FileExists(GlobalRSAFolder & "\" & "WaitOff.txt") Then
                    DeleteFile(GlobalRSAFolder & "\" & "WaitOff.txt")
                End If
            End If
        Catch ex As SystemException
            ErrorLogWrite(ex)
            ' The timer is held while the box is open, so boxes do not pile up.
            Dim Polling As Boolean = TmrAnswer.Enabled
            TmrAnswer.Stop()
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Ошибка!")
            TmrAnswer.Enabled = Polling
        End Try
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' IsPressedChecked flips only after the loop, so each click alternates between checking
        ' and unchecking every row, and the caption names the next action.
        If Not IsPressedChecked Then
            Try
                Dim ii As Integer
                For ii = 0 To LV.Items.Count - 1
                    LV.Items(ii).Checked = True
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            Button2.Text = "Снять отметку со всех"
        Else
            Try
                Dim ii As Integer
                For ii = 0 To LV.Items.Count - 1
                    LV.Items(ii).Checked = False
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            Button2.Text = "Отметить Всё"
        End If

        IsPressedChecked = Not IsPressedChecked

    End Sub

    Private Sub FormFixmark_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            LV.Clear()
            LV.Dispose()
            Me.Dispose()
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    '// Сортировка при нажатии на заголовок колонки
    Private Sub LV_ColumnClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles LV.ColumnClick
        ' Clicking the sorted column again toggles the direction; a different column always starts
        ' ascending.
        If e.Column <> sortColumn Then
            '// Выбирается новая колонка. Сортирует по возрастанию
            sortColumn = e.Column
            LV.Sorting = Windows.Forms.SortOrder.Ascending
        Else
            '// Выбрана старая колонка. Переключает сортировку.
            If LV.Sorting = Windows.Forms.SortOrder.Ascending Then
                LV.Sorting = System.Windows.Forms.SortOrder.Descending
            Else
                LV.Sorting = System.Windows.Forms.SortOrder.Ascending
            End If
        End If

        '// Изменение параметра ListViewItemSorter вызывает обновление ListView.
        LV.ListViewItemSorter = New ListViewItemComparer(e.Column, _
            LV.Sorting)

    End Sub
End Class
