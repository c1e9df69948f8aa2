' Shows the mark codes stored in an archived XML document, lets the user tick some of them, pick a
' write-off reason and a date, and sends a write-off act built from an XML template to a local
' server through RequestUTM. ActWriteOff fills the template, saves a request file and a numbered
' archive copy, posts it, and returns either the reply identifier or an "error: " string.
' Button1_Click stores that identifier in WaitAnswerGUID_Off and in WaitOff.txt under
' GlobalRSAFolder. TmrAnswer then polls the server's outgoing list until a reply with that
' identifier appears, and shows its ticket comments. Because the identifier is kept in a file,
' reopening the form resumes the wait, and Button1 becomes a cancel button that drops it.
Imports System.IO
Imports System.Xml

Public Class FormWriteOff
    ''' <summary>
    ''' Reply identifier of the pending write-off, where empty means nothing is awaited.
    ''' TmrAnswer_Tick compares it with replyId attributes, and it always matches the content of
    ''' WaitOff.txt.
    ''' </summary>
    Public WaitAnswerGUID_Off As String = "" 'Ждем инфу

    ''' <summary>
    ''' Toggle for Button2: False means the next click checks every row, and True means it clears
    ''' them.
    ''' </summary>
    Dim IsPressedChecked As Boolean = False
    ''' <summary>
    ''' Set only when a pending wait is restored at load; otherwise it stays unset, and
    ''' TmrAnswer_Tick then leaves the caption alone.
    ''' </summary>
    Dim DefTextButton1 As String

    ''' <summary>
    ''' The form caption as designed, captured once at load so SetStatus can append a status and
    ''' later remove it.
    ''' </summary>
    Public msg_norm As String = "" 'Заголовок
    ''' <summary>
    ''' Index of the column last used for sorting. The value -1 means no column yet, so the first
    ''' click on any column sorts ascending.
    ''' </summary>
    Private sortColumn As Integer = -1
    Dim FormBPath As String 'Путь до чека

    Private Sub FormWriteOff_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' This must run before any SetStatus call, or a status suffix would become part of the
        ' base caption.
        msg_norm = Me.Text 'Заголовок -------------------------------------------------------------------------------------
        ' The source document is named by FormBForAdvancedView inside a folder for RSA. LoadMarks
        ' reads this path, so it must be set before that call.
        FormBPath = PathCon("db\Archived FormB\" & RSA & "\") & FormBForAdvancedView & ".xml" 'Путь до чека

        ' Clear removes the columns as well as the items, so both columns are rebuilt below.
        LV.Clear()
        With LV
            .View = View.Details
            .CheckBoxes = True
            .GridLines = True

            ' Column 0 holds the row number counted from 1. Column 1, the wide one, holds the mark
            ' code that ActWriteOff reads through SubItems(1).
            .Columns.Add("Номер")

            .Columns.Add("Марка", 1100)
            .FullRowSelect = True
        End With

        LoadMarks() 'Загрузим Марки

        ' ActWriteOff writes the chosen text as it stands into awr:TypeWriteOff. The first reason
        ' is preselected.
        ComboBox1.Items.Add("Пересортица")
        ComboBox1.Items.Add("Недостача")
        ComboBox1.Items.Add("Уценка")
        ComboBox1.Items.Add("Порча")
        ComboBox1.Items.Add("Потери")
        ComboBox1.Items.Add("Проверки")
        ComboBox1.Items.Add("Арест")
        ComboBox1.Text = "Пересортица"

        ' A leftover WaitOff.txt means an act was sent earlier and its answer was never handled.
        ' The wait is resumed: the identifier is reloaded, polling starts, and Button1 is turned
        ' into the cancel button.
        If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitOff.txt") Then
            WaitAnswerGUID_Off = FileIO.FileSystem.ReadAllText(GlobalRSAFolder & "\WaitOff.txt")
            TmrAnswer.Enabled = True

            DefTextButton1 = Button1.Text
            Button1.Text = strCancelAndNewRequest
            Button1.ForeColor = Color.Red

            SetStatus("Ожидание списания...")
            ' Checks once right away instead of waiting for the first timer interval.
            TmrAnswer_Tick(Me, e) 'Проверим ответ
        End If

    End Sub

    'Закрываем форму
    Private Sub FormWriteOff_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Releases the list and the form, then shows FormRegister3 again. Failures are logged
        ' rather than shown.
        Try

            LV.Clear()
            LV.Dispose()
            Me.Dispose()

            FormRegister3.Show()

        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub

    Private Sub FormWriteOff_Resize(sender As Object, e As EventArgs) Handles Me.Resize

    End Sub

    'Грузим список моей карточки
    Public Sub LoadMarks()
        Try
            ' If the document is missing or has no rst:MarkInfo element, the list stays empty.
            If FileIO.FileSystem.FileExists(FormBPath) Then
                Dim xmlDoc As XmlDocument = New XmlDocument()
                xmlDoc.Load(FormBPath)

                'Ноды
                Dim xmlNodeList As XmlNodeList = xmlDoc.GetElementsByTagName("rst:MarkInfo")
                If xmlNodeList.Count <> 0 Then
                    ' Only the first rst:MarkInfo element is read. Each of its children becomes
                    ' one row, numbered from 1 in document order.
                    Dim mainNode As XmlNode = xmlNodeList.Item(0)
                    Dim numChilds As Integer = mainNode.ChildNodes.Count

                    Dim itm_name As String = ""
                    For i As Integer = 0 To numChilds - 1
                        Dim itm As ListViewItem
                        itm = LV.Items.Add(i + 1)

                        ' The mark code is the Value of the child's first node, which is its text
                        ' node. With three children, the rows are numbered 1, 2 and 3, and each
                        ' carries its child's text.
                        itm_name = mainNode.ChildNodes.Item(i).ChildNodes.Item(0).Value
                        itm.SubItems.Add(itm_name)
                    Next i

                End If
            End If
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub


    'Списание со склада
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The cancel branch below is reached only when the wait was restored at load, because
        ' after a fresh submission Button1 stays disabled until the answer arrives.
        If Not FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitOff.txt") Then 'Далаем списание, если оно вдруг уже не подано

            ' The count is used as a Boolean, so zero checked rows leads to the hint message.
            If LV.CheckedItems.Count Then
                Dim strInfo As String = ""
                If MsgBox("Списать данные позиции (" & LV.CheckedItems.Count & ") с Первого и Третьего Регистра?" & vbNewLine & vbNewLine & strInfo, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    SetStatus("Обработка запроса...")

                    Dim msg_res As String = ActWriteOff(LocalHost) 'списали

                    ' ActWriteOff returns Nothing in offline mode or after an exception it has
                    ' already shown. Nothing compares equal to vbNullString, so both cases land
                    ' here, together with server replies prefixed "error".
                    If Mid(msg_res, 1, 5) = "error" Or msg_res = vbNullString Then
                        MsgBox(msg_res)
                        Button1.Enabled = True
                        TmrAnswer.Stop()
                        SetStatus("")
                        Exit Sub
                    Else
                        'Ждем инфу (ответы, получим позже)
                        WaitAnswerGUID_Off = msg_res 'записываем
                        ' Saving the identifier lets FormWriteOff_Load resume the wait if the form
                        ' is closed before the answer comes. False overwrites any earlier content.
                        FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\WaitOff.txt", WaitAnswerGUID_Off, False)

                        ' The button stays disabled until TmrAnswer_Tick sees the answer, so no
                        ' second act can be sent during the wait.
                        Button1.Enabled = False
                        TmrAnswer.Start()
                        SetStatus("Ожидание списания...")
                    End If
                Else
                    Exit Sub
                End If
            Else
                MsgBox("Отметьте необходимую продукцию", MsgBoxStyle.Information)
                Exit Sub
            End If

        Else
            ' Cancelling only forgets the wait locally: polling stops, the identifier and
            ' WaitOff.txt are removed, and Button1 gets its saved caption back. Nothing is sent to
            ' the server.
            If MsgBox(strCancelAndNewRequestWarning, MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Внимание!") = MsgBoxResult.Yes Then
                TmrAnswer.Stop()
                TmrAnswer.Enabled = False
                Me.WaitAnswerGUID_Off = ""
                Button1.Enabled = True
                If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitOff.txt") Then FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\WaitOff.txt")
                Button1.Text = DefTextButton1
                Button1.ForeColor = Color.Black
                SetStatus("")
            End If

        End If


    End Sub

    Private Sub LV_KeyDown(sender As Object, e As KeyEventArgs) Handles LV.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' The marks list has no quantity column, so there is nothing to edit in it.
            If LV.SelectedIndices.Count <> 0 AndAlso LV.Columns.Count > 4 Then
                ' The last selected row is edited. Form1 is shown modally, and its TextBox1
                ' carries the column 4 value in and out.
                Dim ind = LV.SelectedIndices(LV.SelectedIndices.Count - 1)

                Form1.Text = LV.Items(ind).SubItems(1).Text
                Form1.TextBox1.Text = LV.Items(ind).SubItems(4).Text
                Form1.ShowDialog()

                Dim txtNakznt = Form1.TextBox1.Text
                ' Looks for ".0000" at any position. For example, "3" becomes "3.0000", and
                ' "3.0000" ends as typed. An empty entry runs no iteration and leaves the cell
                ' unchanged.
                For i As Integer = 1 To txtNakznt.Length
                    If Mid(txtNakznt, i, 5) = ".0000" Then
                        LV.Items(ind).SubItems(4).Text = txtNakznt
                        Exit Sub
                    Else
                        LV.Items(ind).SubItems(4).Text = Form1.TextBox1.Text & ".0000"
                    End If
                Next i

            End If
        End If
    End Sub

    Private Sub LV_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles LV.MouseDoubleClick
    End Sub

    'Списание с остатков ---------------------------------------------------------------------------------------------
    Public Function ActWriteOff(ByVal url) As String

        Try

            ' Receives the new act number from the counter file.
            Dim Offc As String = ""

            Dim xmlDoc As XmlDocument = New XmlDocument() 'Основной документ

            ' These are relative paths, so they resolve against the process's current directory.
            Dim Temp1 As String = "templates\ActWriteOff_v3.xml"
            Dim Request1 As String = "request_files\ActWriteOff_v3.xml"

            xmlDoc.Load(Temp1)

            'Все нодс FSRARID
            For Each itm As XmlElement In xmlDoc.GetElementsByTagName("ns:FSRAR_ID") 'Тег
                ' Only nodes still holding the placeholder get RSA.
                If itm.FirstChild.Value = "#FSRAR_ID#" Then itm.FirstChild.Value = RSA
            Next itm

            'НомерАктаСписания
            For Each itm As XmlElement In xmlDoc.GetElementsByTagName("awr:ActNumber") 'Тег
                'Запоминаем OffCount - шаблон: <?xml version="1.0" encoding="UTF-8" standalone="no"?><OffCount>1</OffCount>
                Dim xmlDoc_OffCount As New XmlDocument 'Основной документ 
                ' The counter file holds the last act number used. Each call increments and saves
                ' it before sending, so a failed send still uses up a number. For example, a
                ' stored 4 gives act number 5 and the file then holds 5. The first call creates
                ' the file with 0, so the first act is numbered 1.
                If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\ActWriteOff_From.xml") Then
                    xmlDoc_OffCount.Load(GlobalRSAFolder & "\ActWriteOff_From.xml")
                    For Each itmOff As XmlElement In xmlDoc_OffCount.GetElementsByTagName("OffCount") 'Основной файл
                        ' Late-bound addition converts the text, so "4" + 1 gives 5, which is
                        ' stored back as text.
                        Offc = itmOff.FirstChild.Value + 1
                        itmOff.FirstChild.Value = Offc
                    Next itmOff
                    xmlDoc_OffCount.Save(GlobalRSAFolder & "\ActWriteOff_From.xml")
                    itm.FirstChild.Value = Offc
                Else
                    FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\ActWriteOff_From.xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?><OffCount>0</OffCount>", False)
                    xmlDoc_OffCount.Load(GlobalRSAFolder & "\ActWriteOff_From.xml")
                    For Each itmOff As XmlElement In xmlDoc_OffCount.GetElementsByTagName("OffCount") 'Основной файл
                        Offc = itmOff.FirstChild.Value + 1
                        itmOff.FirstChild.Value = Offc
                    Next itmOff
                    xmlDoc_OffCount.Save(GlobalRSAFolder & "\ActWriteOff_From.xml")
                    itm.FirstChild.Value = Offc
                End If
            Next itm

            Dim ch As XmlNode
            ' The first child of the act root gets a fresh GUID on every call. Only
            ' awr:TypeWriteOff inside awr:Header is then set to the reason, and it keeps its
            ' template text when ComboBox1 is empty.
            For Each itm As XmlElement In xmlDoc.GetElementsByTagName("ns:ActWriteOff_v3") 'Тег
                ch = itm.FirstChild
                ch.InnerText = Guid.NewGuid.ToString
                For Each a As XmlElement In itm 'Узлы
                    If ComboBox1.Text <> "" Then
                        If a.Name = "awr:Header" Then
                            For Each b As XmlElement In a 'Узлы
                                If b.Name = "awr:TypeWriteOff" Then
                                    b.InnerText = ComboBox1.Text
                                End If
                            Next b
                        End If
                    End If
                Next a
            Next itm

            ' Only the date part is used. For example, month 3 and day 7 become "03" and "07",
            ' giving year-03-07.
            Dim dt_sender As Date = DateTimePicker1.Value

            'Дата
            Dim strYear_sender As String = dt_sender.Date.Year.ToString : Dim strMonth_sender As String = dt_sender.Month.ToString : Dim strDay_sender = dt_sender.Date.Day.ToString

            If strMonth_sender.Length < 2 Then strMonth_sender = "0" & strMonth_sender
            If strDay_sender.Length < 2 Then strDay_sender = "0" & strDay_sender

            Dim strDateActWriteOff = strYear_sender & "-" & strMonth_sender & "-" & strDay_sender

            'ДатаАктаСписания
            For Each itm As XmlElement In xmlDoc.GetElementsByTagName("awr:ActDate") 'Тег
                If itm.FirstChild.Value = "#DATE_TIRE#" Then itm.FirstChild.Value = strDateActWriteOff
            Next itm

            'Все нодс -3 RegID 
            For Each itm As XmlElement In xmlDoc.GetElementsByTagName("pref:F2RegId") 'Тег
                ' Every pref:F2RegId gets FormBForAdvancedView, the name of the document the marks
                ' were read from.
                itm.FirstChild.Value = FormBForAdvancedView
            Next itm

            For Each itm As XmlElement In xmlDoc.GetElementsByTagName("awr:Quantity") 'Тег
                ' Every awr:Quantity gets the number of checked rows, one per mark written off.
                itm.FirstChild.Value = LV.CheckedItems.Count
            Next itm

            'Коды марок
            Dim xmlNL As XmlNodeList = xmlDoc.GetElementsByTagName("awr:MarkCodeInfo")
            ' Only the first awr:MarkCodeInfo is rebuilt. Its first child serves as a name
            ' template. RemoveAll drops the children and attributes, then one element is appended
            ' per checked row, in checked order. Each has the same local name, the CommonV3
            ' namespace and the prefix ce, and holds the text of column 1.
            For Each without_key As XmlElement In xmlNL 'Тег
                Dim source As XmlElement = without_key.FirstChild
                without_key.RemoveAll()

                Dim qty = LV.CheckedItems.Count
                For j As Integer = 0 To qty - 1
                    Dim clone As XmlElement = xmlDoc.CreateElement("ce", source.LocalName, "http://fsrar.ru/WEGAIS/CommonV3")
                    clone.InnerText = LV.CheckedItems(j).SubItems(1).Text
                    without_key.AppendChild(clone)
                Next j
                Exit For
            Next without_key

            ' The request file is replaced on each call, and it is the file RequestUTM sends.
            If FileIO.FileSystem.FileExists(Request1) Then
                FileIO.FileSystem.DeleteFile(Request1)
                xmlDoc.Save(Request1)
            Else
                xmlDoc.Save(Request1)
            End If

            Dim ArchivePath As String = ""

            If Not FileIO.FileSystem.DirectoryExists("db\Archived Write-off") Then
                FileIO.FileSystem.CreateDirectory("db\Archived Write-off")
            End If
            'Сохраняем в Базе
            For i As Integer = 1 To 10000
                ArchivePath = "db\Archived Write-off\ActWriteOff_v3-" & i.ToString & ".xml"
                If Not FileIO.FileSystem.FileExists(ArchivePath) Then
                    xmlDoc.Save(ArchivePath) 'сохраняем шаблон в базу
                    Exit For
                End If
            Next

            'отправляем на сервер----------------------------------------------------------------------------
            Dim WorkSt As String = ""

            Dim out_doc As XmlDocument = New XmlDocument()

            SetStatus("") 'Сброс статуса
            ' In offline mode the function reaches its end without a Return and yields Nothing,
            ' which Button1_Click treats as a failure.
            If OfflineMode = False Then 'Если рабочий режим (0-РИ; 1 - демо)
                'Запрос к серверу
                Dim strQuery As String = RequestUTM(url & "/opt/in/ActWriteOff_v3", Request1)

                out_doc.LoadXml(strQuery) 'Из полученной строки в XML

                ' The url text of the reply becomes the identifier awaited in replyId, and with
                ' several url elements the last one wins. With no url, the last error element is
                ' returned prefixed "error: ", and with neither the result is empty.
                For Each itm As XmlElement In out_doc.GetElementsByTagName("url") 'URL
                    WorkSt = itm.FirstChild.Value 'Запрос УТМ
                Next itm

                If WorkSt = "" Then
                    For Each itm As XmlElement In out_doc.GetElementsByTagName("error") 'Ошибка
                        WorkSt = "error: " & itm.FirstChild.Value
                    Next itm
                End If

                Return WorkSt
            End If

        Catch ex As Exception
            ' The exception is logged and shown, and the function then returns Nothing.
            ErrorLog.ErrorLogWrite(ex)
            MsgBox("Во время выполнения запроса возникла ошибка: " & vbNewLine & vbNewLine & ex.Message)
        End Try
    End Function

    'Устанавливаем текст в заголовок
    Sub SetStatus(Optional ByVal msg As String = "")
        ' An empty msg restores the plain caption. Otherwise the result reads "caption - status".
        If msg <> "" Then
            Me.Text = msg_norm & " - " & msg
        Else
            Me.Text = msg_norm
        End If
    End Sub


    'Проверяем ответ на запрос
    Private Sub TmrAnswer_Tick(sender As Object, e As EventArgs) Handles TmrAnswer.Tick
        If OfflineMode = False Then 'Если рабочий режим (0-РИ; 1 - демо)
            Dim xmlDoc As New XmlDocument
            Dim is_close As Boolean = False 'закрываем

            Dim strResults As String = ""
            Dim Get_Ticket_Comments, Get_Ticket_OperationComment As String
            Get_Ticket_Comments = "" : Get_Ticket_OperationComment = ""

            Try
                ' Reads the server's list of outgoing documents. A url element counts as the
                ' answer when its only attribute is replyId and that attribute equals the awaited
                ' identifier.
                xmlDoc.Load(LocalHost & "/opt/out") 'Загружаем документ с запросами

                Dim xnl As XmlNodeList = xmlDoc.GetElementsByTagName("url") 'Шаблон ссылки
                For i As Integer = 0 To xnl.Count - 1
                    'Ищем ссылку со статусом
                    If xnl.Item(i).Attributes.Count = 1 Then
                        If xnl.Item(i).Attributes.Item(0).Name = "replyId" Then
                            If xnl.Item(i).Attributes.Item(0).Value = WaitAnswerGUID_Off Then
                                ' The wait ends on any matching reply, even one that is not a
                                ' ticket, in which case strResults stays empty.
                                is_close = True 'закрываем

                                Dim rep_doc As New XmlDocument() 'Основной документ

                                ' Get_XMLType and GetAtrib_Single receive the URL text of the
                                ' reply. For a ticket, both comment fields are appended, and when
                                ' both are empty a line naming the URL is appended instead.
                                Select Case Get_XMLType(xnl.Item(i).InnerText)
                                    Case "ns:Ticket" 'Тикет файл ---------------------------------------------------------------------
                                        Get_Ticket_Comments = GetAtrib_Single(xnl.Item(i).InnerText, "tc:Comments")
                                        Get_Ticket_OperationComment = GetAtrib_Single(xnl.Item(i).InnerText, "tc:OperationComment")
                                        'Ответ по Тикету ------------------------------------------------------------------------
                                        If Get_Ticket_Comments <> "" Then strResults &= Get_Ticket_Comments & vbNewLine & vbNewLine
                                        If Get_Ticket_OperationComment <> "" Then strResults &= Get_Ticket_OperationComment & vbNewLine & vbNewLine
                                        If Get_Ticket_Comments = "" And Get_Ticket_OperationComment = "" Then strResults &= "Незвестный результат по ссылке " & xnl.Item(i).InnerText & vbNewLine & vbNewLine
                                        SetStatus("") 'Сброс статуса

                                End Select

                            End If
                        End If
                    End If
                Next

                ' Runs only after the answer arrives: polling stops, the collected text is shown,
                ' the identifier and WaitOff.txt are cleared, and Button1 is restored, so the next
                ' click starts a new act.
                If is_close Then
                    TmrAnswer.Stop()
                    TmrAnswer.Enabled = False
                    MsgBox(strResults) '--- Выводим ответ-------------------------------------------------------------------------------------------------------------------------------------------------
                    Me.WaitAnswerGUID_Off = ""
                    Button1.Enabled = True
                    ' A wait restored at load had turned the button into the cancel button.
                    If DefTextButton1 <> "" Then Button1.Text = DefTextButton1
                    Button1.ForeColor = Color.Black
                    If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitOff.txt") Then FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\WaitOff.txt")
                End If

            Catch ex As SystemException
                ' Only errors derived from SystemException are caught here, such as an unreachable
                ' server or malformed XML. The timer gets its earlier state back afterwards, so
                ' the next tick retries.
                ErrorLog.ErrorLogWrite(ex)
                ' The timer is held while the box is open, so boxes do not pile up.
                Dim Polling As Boolean = TmrAnswer.Enabled
                TmrAnswer.Stop()
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Ошибка!")
                TmrAnswer.Enabled = Polling
            End Try

        End If
    End Sub
    'Отметить все
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' The caption switches between check-all and uncheck-all. The flag flips after either
        ' branch, even if checking a row threw.
        If IsPressedChecked = False Then
            Try
                For i As Integer = 0 To LV.Items.Count - 1
                    LV.Items(i).Checked = True
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            Button2.Text = "Снять отметку со всех"
        Else
            Try
                For i As Integer = 0 To LV.Items.Count - 1
                    LV.Items(i).Checked = False
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            Button2.Text = "Отметить Всё"
        End If

        IsPressedChecked = Not IsPressedChecked
    End Sub
    ''' <summary>
    ''' Runs before FormClosed. Both handlers release the list and the form, and errors here are
    ''' only logged.
    ''' </summary>
    Private Sub FormWriteOff_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        Try

            LV.Clear()
            LV.Dispose()
            Me.Dispose()


        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub

    Private Sub LV_ColumnClick(ByVal sender As Object, ByVal e As ColumnClickEventArgs) Handles LV.ColumnClick
        ' Get the new sorting column. 
        Dim new_sort_column As Integer = e.Column

        ' Figure out the new sorting order. 
        Dim sort_order As System.Windows.Forms.SortOrder
        ' Clicking the same column twice sorts ascending, then descending. Clicking another column
        ' afterwards starts ascending again.
        If sortColumn = new_sort_column Then
            ' Same column. Switch the sort order. 
            If LV.Sorting = SortOrder.Ascending Then
                sort_order = SortOrder.Descending
            Else
                sort_order = SortOrder.Ascending
            End If
        Else
            ' New column. Sort ascending. 
            sort_order = SortOrder.Ascending
        End If

        ' Display the new sort order. 
        sortColumn = new_sort_column
        ' Sorting is set first so that the comparer gets the new order. Assigning
        ' ListViewItemSorter then sorts the items by this column.
        LV.Sorting = sort_order

        ' Create a comparer. 
        LV.ListViewItemSorter = New ListViewItemComparer(e.Column, LV.Sorting)
    End Sub

End Class
