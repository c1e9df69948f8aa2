' Shows the organisation's list of trading points from a saved XML reply and fetches a fresh reply
' from the local service. LoadCPP reads db\<INN>-cpp.xml into the list view and copies the address
' of the entry matching RSA into frmMenu.Label7. Button2 sends the request through CurrentCPP,
' keeps the returned reply ID in ReplyID_CPP and in the WaitCPP file, and starts TmrCPP. Each tick
' reads LocalHost/opt/out; when a url entry carries that replyId, the document is saved and
' LoadCPP runs again, or a ticket ends the wait. Because the ID is kept on disk, Form4_Load
' resumes the wait when the form is reopened, and the list can be exported to Excel through
' late-bound COM or to .ods through FreeOffice.
Imports System.Xml
Public Class Form4

    ' Организации - загрузка справочных данных
    Public WaitCPP = "db\WaitCPP-" & INN & ".txt" ' Файл, содержащий ID запроса последнего обновления запрос КПП
    ''' <summary>
    ''' TmrCPP_Tick compares every replyId attribute in the outbox listing against this value. It is
    ''' set from CurrentCPP's result in Button2_Click, or read back from the WaitCPP file in
    ''' Form4_Load.
    ''' </summary>
    Public ReplyID_CPP As String = "" ' Ответ - GUID на запрос КПП
    ''' <summary>
    ''' TmrAnswer_Tick looks for url entries whose replyId equals this value and clears it back to
    ''' "" once one is found.
    ''' </summary>
    Private WaitAnswerGUID As String = "" ' Ожидание тикетов с квитанцией о прочтении файла

    ''' <summary>
    ''' Closing this form brings the menu form back.
    ''' </summary>
    Private Sub Form4_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        frmMenu.Show()
    End Sub


    ''' <summary>
    ''' Order matters here: the list is built from the saved file first, and only then is a pending
    ''' request picked up from the WaitCPP file. That way the saved list stays visible until the
    ''' first timer tick.
    ''' </summary>
    Private Sub Form4_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            Call SetStatus()

            With LV
                .View = View.Details
                .GridLines = True
                .Columns.Add("№", 30)
                .Columns.Add("Название организации", 200)
                .Columns.Add("ИНН", 80)
                .Columns.Add("КПП", 80)
                .Columns.Add("FSRAR_ID", 120)
                .Columns.Add("Адрес", 600)
                .Columns.Add("Состояние", 90)
                .Columns.Add("Состояние на акцизный алкоголь", 90)
                .Columns.Add("Версия документооборота", 160)
                .Columns.Add("Страна", 70)
                .Columns.Add("Регион", 70)
                .FullRowSelect = True
            End With

            ' LoadCPP clears the list, columns included, and adds its own eleven columns before it
            ' fills rows from the saved file.
            Call LoadCPP()

            ' The wait file outlives the form, so a request sent earlier is still awaited after
            ' the form is reopened. Button2 stays disabled so that a second request is not sent
            ' while the first is pending.
            If FileIO.FileSystem.FileExists(WaitCPP) Then
                ReplyID_CPP = FileIO.FileSystem.ReadAllText(WaitCPP)
                SetStatus("Ожидание текущих торговых точек...")
                TmrCPP.Enabled = True
                Button2.Enabled = False
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The list keeps a fixed margin of 40 pixels across and 100 pixels down to the window edges.
    ''' </summary>
    Private Sub Form4_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        LV.Height = Me.Height - 100
        LV.Width = Me.Width - 40
    End Sub
    ''' <summary>
    ''' The caption doubles as the status line. SetStatus("x") gives the fixed title, " - ", then x.
    ''' Calling it with no argument, or with "", restores the bare title.
    ''' </summary>
    Sub SetStatus(Optional ByVal msg As String = "")
        Dim cap As String = "Список торговых точек организации"
        If msg <> "" Then
            Me.Text = cap & " - " & msg
        Else
            Me.Text = cap
        End If
    End Sub
    ''' <summary>
    ''' Each child of the first rc:Clients element becomes one row. Its fields are read from the
    ''' entry's own children, then from grandchildren two levels down, and address parts from inside
    ''' an oref:address element. A second walk over the same document finds the entry whose first
    ''' child's text equals RSA and shows its address in frmMenu.Label7. Any exception is logged,
    ''' and the rows added before it remain.
    ''' </summary>
    Private Sub LoadCPP()
        Try

            ' ListView.Clear removes columns as well as items, which is why the columns are added
            ' again right after.
            LV.Clear()

            With LV
                .View = View.Details
                .GridLines = True
                .Columns.Add("№", 30)
                .Columns.Add("Название организации", 220)
                .Columns.Add("ИНН", 80)
                .Columns.Add("КПП", 80)
                .Columns.Add("FSRAR_ID", 90)
                .Columns.Add("Адрес", 600)
                .Columns.Add("Состояние", 75)
                .Columns.Add("Лицензия на акцизный алкоголь", 140)
                .Columns.Add("Версия документооборота", 160)
                .Columns.Add("Страна", 70)
                .Columns.Add("Регион", 70)
                .FullRowSelect = True
            End With

            ' The path is relative to the working directory and keyed by Module1.INN. TmrCPP_Tick
            ' writes this file when a reply arrives.
            Dim myDoc As String = "db\" & INN & "-cpp.xml"

            ' With no saved file, the list shows headers only and Label7 is left unchanged.
            If FileIO.FileSystem.FileExists(myDoc) = True Then

                Dim docCPP As New XmlDocument

                docCPP.Load(myDoc)

                ' Проходим по узлам XML - централизованный вариант
                Dim NODE1 As XmlNode = docCPP.GetElementsByTagName("rc:Clients").Item(0)
                ' If the file has no rc:Clients element, Item(0) is Nothing and this line throws.
                ' The catch logs it and the list stays empty. Row numbers are i + 1, so the first
                ' client is row 1.
                For i As Integer = 0 To NODE1.ChildNodes.Count - 1
                    ' Declared in the loop, so a field a client lacks is empty rather than the
                    ' previous client's.
                    Dim ClientRegId As String = ""
                    Dim INN As String = ""
                    Dim KPP As String = ""
                    Dim Country As String = ""
                    Dim RegionCode As String = ""
                    Dim State As String = ""
                    Dim isLicense As Boolean = False
                    Dim VersionWB As String = ""
                    Dim Description As String = ""
                    Dim FullName As String = ""
                    ' All values for one row come from this entry's subtree. When a field appears
                    ' more than once, the last one visited wins.
                    Dim ClientNodes As XmlNodeList = NODE1.ChildNodes.Item(i).ChildNodes

                    ' Deep
                    For Each c As XmlNode In ClientNodes

                        If c.Name = "oref:State" Then
                            State = c.InnerText
                        End If

                        If c.Name = "oref:isLicense" Then
                            ' CBool accepts "true"/"false" in any case and numeric text such as
                            ' "1". Any other text throws, and loading stops at this client.
                            isLicense = CBool(c.InnerText)
                        End If

                        If c.Name = "oref:VersionWB" Then
                            VersionWB = c.InnerText
                        End If

                        If c.Name = "oref:ClientRegId" Then
                            ClientRegId = c.InnerText
                        End If

                        If c.Name = "oref:INN" Then
                            INN = c.InnerText
                        End If

                        If c.Name = "oref:KPP" Then
                            KPP = c.InnerText
                        End If

                        If c.Name = "oref:FullName" Then
                            FullName = c.InnerText
                        End If

                        ' Country, region and description sit one level inside the address
                        ' element, not directly under the client.
                        If c.Name = "oref:address" Then
                            For Each d As XmlElement In c
                                If d.Name = "oref:Country" Then Country = d.InnerText
                                If d.Name = "oref:RegionCode" Then RegionCode = d.InnerText
                                If d.Name = "oref:description" Then Description = d.InnerText
                            Next
                        End If

                        ' This covers entries whose fields sit inside a wrapper child.
                        ' Grandchildren with the same names are read here and overwrite anything
                        ' found directly under the client for the same c.
                        For Each node As XmlNode In c
                            For Each c_ As XmlNode In node
                                If c_.Name = "oref:ClientRegId" Then
                                    ClientRegId = c_.InnerText
                                End If

                                If c_.Name = "oref:INN" Then
                                    INN = c_.InnerText
                                End If

                                If c_.Name = "oref:KPP" Then
                                    KPP = c_.InnerText
                                End If

                                If c_.Name = "oref:FullName" Then
                                    FullName = c_.InnerText
                                End If

                                If c_.Name = "oref:address" Then
                                    For Each d As XmlElement In c_
                                        If d.Name = "oref:Country" Then Country = d.InnerText
                                        If d.Name = "oref:RegionCode" Then RegionCode = d.InnerText
                                        If d.Name = "oref:description" Then Description = d.InnerText
                                    Next
                                End If
                            Next
                        Next
                    Next
                    ' Subitems are added in the same order as LoadCPP's columns, so changing a
                    ' column means changing this order too. The Boolean isLicense is shown as
                    ' "True" or "False".
                    Dim lvl As ListViewItem = LV.Items.Add(i + 1)
                    lvl.SubItems.Add(FullName)
                    lvl.SubItems.Add(INN)
                    lvl.SubItems.Add(KPP)
                    lvl.SubItems.Add(ClientRegId)
                    lvl.SubItems.Add(Description)
                    lvl.SubItems.Add(State)
                    lvl.SubItems.Add(isLicense)
                    lvl.SubItems.Add(VersionWB)
                    lvl.SubItems.Add(Country)
                    lvl.SubItems.Add(RegionCode)
                Next


                ' Проходим по узлам XML - встраиваемый вариант
                If FileIO.FileSystem.FileExists("db\" & Module1.INN & "-cpp.xml") Then
                    Dim xmlDoc As New XmlDocument
                    xmlDoc.Load("db\" & Module1.INN & "-cpp.xml")
                    ' The walk runs over docCPP, the document already loaded above, going from
                    ' rc:Clients to each client entry, to its children, to their children.
                    Dim Clients As XmlNodeList = docCPP.GetElementsByTagName("rc:Clients")
                    Dim isAddressSet As Boolean = False

                    For Each NodeCli As XmlNode In Clients
                        For Each NodeClientItem As XmlElement In NodeCli
                            For Each NodeClient As XmlElement In NodeClientItem
                                For Each NodeValidRSA As XmlElement In NodeClient
                                    ' An element qualifies when its first child's text equals RSA;
                                    ' the address description is then taken from among its
                                    ' children. Both oref and oref2 prefixes are accepted, so
                                    ' either schema variant is matched.
                                    If NodeValidRSA.ChildNodes.Count <> 0 Then
                                        If NodeValidRSA.FirstChild.InnerText = RSA Then
                                            For Each oref_address As XmlElement In NodeValidRSA
                                                If oref_address.Name = "oref:address" Or oref_address.Name = "oref2:address" Then
                                                    For Each oref_description As XmlElement In oref_address
                                                        If oref_description.Name = "oref:description" Or oref_description.Name = "oref2:description" Then

                                                            ' The description of the matching entry becomes the
                                                            ' menu label's text, and the tooltip repeats it so
                                                            ' the text can be read on hover.
                                                            frmMenu.Label7.Text = oref_description.InnerText

                                                            Dim toolTip1 As New ToolTip()
                                                            toolTip1.SetToolTip(frmMenu.Label7, frmMenu.Label7.Text)

                                                            isAddressSet = True
                                                            ' This leaves only the description loop. isAddressSet
                                                            ' stays True, which turns off the deeper search
                                                            ' below for every later entry.
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    End If
                                    ' If no match was found at this level, the search goes one
                                    ' level deeper and tests each child's first child against RSA.
                                    If isAddressSet = False Then
                                        For Each NodeOref As XmlElement In NodeValidRSA
                                            If NodeOref.FirstChild.InnerText = RSA Then
                                                For Each oref_address As XmlElement In NodeOref
                                                    If oref_address.Name = "oref:address" Or oref_address.Name = "oref2:address" Then
                                                        For Each oref_description As XmlElement In oref_address
                                                            If oref_description.Name = "oref:description" Or oref_description.Name = "oref2:description" Then
                                                                frmMenu.Label7.Text = oref_description.InnerText

                                                                Dim toolTip1 As New ToolTip()
                                                                toolTip1.SetToolTip(frmMenu.Label7, frmMenu.Label7.Text)
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                                Next
                                            End If
                                        Next
                                    End If
                                Next
                                ' Only the first child of each client entry is searched before
                                ' moving on to the next client.
                                Exit For
                            Next
                        Next
                    Next
                End If
                ' This runs whenever the file exists, even without a match. In that case the label
                ' keeps whatever text it had before.
                Dim toolTip2 As New ToolTip()
                toolTip2.SetToolTip(frmMenu.Label7, frmMenu.Label7.Text)
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub
    ' Запросить ТТ
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Try
            ' The list is cleared to headers only while the request is sent. TmrCPP_Tick later
            ' rebuilds it with its own columns.
            Call SetStatus("Обработка запроса...")
            LV.Clear()
            With LV
                .View = View.Details
                .GridLines = True
                .Columns.Add("№")
                .Columns.Add("Название организации", 200)
                .Columns.Add("ИНН", 80)
                .Columns.Add("КПП", 80)
                .Columns.Add("FSRAR_ID", 120)
                .Columns.Add("Адрес", 600)
                .Columns.Add("Состояние", 90)
                .Columns.Add("Версия документооборота", 160)
                .Columns.Add("Страна", 70)
                .Columns.Add("Регион", 70)
                .FullRowSelect = True
            End With
            ' CurrentCPP returns the reply ID on success. An empty string or text starting with
            ' "error" is treated as failure.
            Dim res As String = CurrentCPP(Module1.LocalHost)
            ' Mid(res, 1, 5) takes the first five characters. For res = "" it yields "", so the
            ' empty case needs no separate guard.
            If res = "" Or Mid(res, 1, 5) = "error" Then
                ' On failure the message is shown as returned, polling is stopped, and the list is
                ' left with headers only.
                MsgBox(res)
                Button2.Enabled = True

                TmrCPP.Enabled = False
                Call SetStatus()
            Else
                ' The ID is written to both the field and the wait file. The file is overwritten,
                ' not appended, so only the latest request is ever awaited.
                ReplyID_CPP = res
                FileIO.FileSystem.WriteAllText(WaitCPP, ReplyID_CPP, False)
                Button2.Enabled = False
                TmrCPP.Enabled = True
                Call SetStatus("Ожидание текущих торговых точек...")
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try

    End Sub
    ' Excel
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Point(0, Button3.Height) is relative to the button, so the menu opens just below its
        ' lower-left corner.
        ContextMenuStrip1.Show(Button3, New Point(0, Button3.Height))
    End Sub
    ''' <summary>
    ''' Excel is driven through late binding with CreateObject, so Excel must be installed but no
    ''' interop reference is needed. Row 1 holds the column captions, and each list row i goes to
    ''' sheet row i + 1.
    ''' </summary>
    Public Sub saveExcelFile(ByVal FileName As String)
        Dim excel As Object = CreateObject("Excel.Application")
        excel.screenupdating = True
        ' Excel stays hidden for the whole export; progress is shown in this form's caption
        ' instead.
        excel.visible = False
        ' The list request's timer would clear the list during the export, so it is held until
        ' the export ends.
        Dim Polling As Boolean = TmrCPP.Enabled
        TmrCPP.Enabled = False
        '-----------------------------------------------------------
        Dim workbook As Object = excel.workbooks.add                             'Открывается новая книга Excel
        '-----------------------------------------------------------
        For i As Integer = 0 To LV.Columns.Count - 1
            ' Excel cells are 1-based, so list column i goes to sheet column i + 1; for example,
            ' column 0 "№" lands in A1.
            excel.workbooks(1).worksheets(1).cells(1, i + 1).value = LV.Columns.Item(i).Text
            excel.workbooks(1).worksheets(1).cells(1, i + 1).Font.Bold = True
        Next
        '-----------------------------------------------------------
        excel.workbooks(1).worksheets(1).Columns("A:I").EntireColumn.AutoFit
        ' DoEvents lets the caption repaint and the form respond between rows. The caption reads,
        ' for example, "... - 3 из 10" on the third of ten rows.
        For i As Integer = 1 To LV.Items.Count
            System.Windows.Forms.Application.DoEvents()
            Call Me.SetStatus("Выгрузка в " & FileName & " - " & i & " из " & LV.Items.Count)

            ' "@" is Excel's text format, applied before the values are written, so digit strings
            ' are stored as text. For i = 3 the range is "B4:P3", which Excel takes as B3:P4, so
            ' it covers sheet row 4 that is written next.
            excel.workbooks(1).worksheets(1).Columns.range("B" & i + 1 & ":" & "P" & i).NumberFormatLocal = "@"
            ' Eleven subitems are read per row, indexes 0 to 10. Every row must therefore have at
            ' least eleven subitems, as rows from LoadCPP do; a shorter row throws
            ' ArgumentOutOfRangeException.
            excel.workbooks(1).worksheets(1).cells(i + 1, 1).value = LV.Items.Item(i - 1).SubItems(0).Text
            excel.workbooks(1).worksheets(1).cells(i + 1, 2).value = LV.Items.Item(i - 1).SubItems(1).Text
            excel.workbooks(1).worksheets(1).cells(i + 1, 3).value = LV.Items.Item(i - 1).SubItems(2).Text
            excel.workbooks(1).worksheets(1).cells(i + 1, 4).value = LV.Items.Item(i - 1).SubItems(3).Text
            excel.workbooks(1).worksheets(1).cells(i + 1, 5).value = LV.Items.Item(i - 1).SubItems(4).Text
            excel.workbooks(1).worksheets(1).cells(i + 1, 6).value = LV.Items.Item(i - 1).SubItems(5).Text
            excel.workbooks(1).worksheets(1).cells(i + 1, 7).value = LV.Items.Item(i - 1).SubItems(6).Text
            excel.workbooks(1).worksheets(1).cells(i + 1, 8).value = LV.Items.Item(i - 1).SubItems(7).Text
            excel.workbooks(1).worksheets(1).cells(i + 1, 9).value = LV.Items.Item(i - 1).SubItems(8).Text
            excel.workbooks(1).worksheets(1).cells(i + 1, 10).value = LV.Items.Item(i - 1).SubItems(9).Text
            excel.workbooks(1).worksheets(1).cells(i + 1, 11).value = LV.Items.Item(i - 1).SubItems(10).Text
        Next
        '-----------------------------------------------------------
        Try
            ' With alerts off, SaveAs replaces an existing file without asking. A failed save is
            ' logged and passed on to the caller once Excel is closed.
            excel.DisplayAlerts = 0
            ' LCase makes the check case-insensitive, so "LIST.XLS" also gets format 56. Any other
            ' name, including ones with no extension, is saved with 51.
            workbook.SaveAs(FileName, If(LCase(FileName).EndsWith(".xls"), 56, 51))    'Сохраняется книга (56: .xls, 51: .xlsx)
        Catch ex As Exception
            ErrorLogWrite(ex)
            Throw
        Finally
            '-----------------------------------------------------------
            excel.Workbooks.Close()                                               'Книга закрывается
            excel.quit()                                                          'Приложение закрывается
            excel.DisplayAlerts = 1
            excel = Nothing
            ' The timer goes back to its state from before the export, so a wait in progress
            ' carries on.
            TmrCPP.Enabled = Polling
        End Try
    End Sub
    ''' <summary>
    ''' Fills the TransferFromShop template: FSRAR_ID placeholder, next transfer number, new GUID
    ''' and date. It then replaces the content with one cloned tfs:Position per checked list item
    ''' and saves the result to request_files. The String function returns "1" on success and "0"
    ''' after logging an error.
    ''' </summary>
    Function From2(ByVal url) As String
        Try
            Dim res As String = ""
            Dim xmlDoc1 As New XmlDocument
            Dim File1 As String = "templates\TransferFromShop.xml"
            Dim File2 As String = "request_files\TransferFromShop.xml"
            xmlDoc1.Load(File1)
            Dim currentNode As XmlNode = Nothing
            Dim currentNode1 As XmlNode = Nothing
            For Each el As XmlElement In xmlDoc1.GetElementsByTagName("ns:FSRAR_ID")
                ' Only an element whose text is exactly the placeholder is replaced, so a template
                ' already holding a value keeps it.
                If el.FirstChild.Value = "#FSRAR_ID#" Then
                    el.FirstChild.Value = Module1.RSA
                End If
            Next
            ' Номер документа
            For Each el As XmlElement In xmlDoc1.GetElementsByTagName("tfs:TransferNumber") ' Find in XML
                ' The counter in db\TransferFrom.xml is read, incremented and saved at once, so
                ' every call uses up a number even if a later step fails. With Option Strict off,
                ' "41" + 1 is numeric addition and gives "42". With no TransferCount element, the
                ' number stays "".
                Dim xmlDoc2 As New XmlDocument
                xmlDoc2.Load("db\TransferFrom.xml")
                For Each el1 As XmlElement In xmlDoc2.GetElementsByTagName("TransferCount")
                    res = el1.FirstChild.Value + 1
                    el1.FirstChild.Value = res
                Next
                xmlDoc2.Save("db\TransferFrom.xml")
                el.FirstChild.Value = res
            Next
            ' Индетификатор
            For Each el As XmlElement In xmlDoc1.GetElementsByTagName("ns:TransferFromShop")
                ' Each call writes a fresh GUID into the first child of ns:TransferFromShop.
                Dim elGuid As Guid = Guid.NewGuid
                el.FirstChild.InnerText = elGuid.ToString
            Next
            ' Дата накладной
            For Each el As XmlElement In xmlDoc1.GetElementsByTagName("tfs:TransferDate")
                If el.FirstChild.Value = "#DATE_TIRE#" Then
                    el.FirstChild.Value = Module2.GetDateTire()
                End If
            Next

            ' Перекладка тегов

            Dim root As XmlElement = xmlDoc1.DocumentElement
            ' Inside each child of ns:TransferFromShop, any tfs:Position grandchild is captured
            ' before RemoveAll empties tfs:Content. The captured node survives as a detached copy
            ' source; if several exist, the last one is used.
            For Each node As XmlNode In root
                If node.Name = "ns:Document" Then
                    For Each node1 As XmlNode In node
                        If node1.Name = "ns:TransferFromShop" Then
                            For Each node2 As XmlNode In node1
                                For Each node3 As XmlNode In node2
                                    If node3.Name = "tfs:Position" Then
                                        currentNode1 = node3
                                    End If
                                Next
                                If node2.Name = "tfs:Content" Then
                                    currentNode = node2
                                    node2.RemoveAll()
                                End If
                            Next
                        End If
                    Next
                End If
            Next
            ' Each checked item gets a deep clone with Identity numbered from 1. ProductCode,
            ' Quantity and InformF2 are taken from subitems 5, 4 and 7. With nothing checked,
            ' tfs:Content is left empty. A template with no Position leaves currentNode1 Nothing,
            ' and the call returns "0".
            For i As Integer = 0 To LV.CheckedItems.Count - 1
                Dim clone1 As XmlNode = currentNode1.CloneNode(True)
                For Each el As XmlElement In clone1
                    If el.Name = "tfs:Identity" Then
                        el.InnerText = i + 1
                    End If
                    If el.Name = "tfs:ProductCode" Then
                        el.InnerText = LV.CheckedItems.Item(i).SubItems(5).Text
                    End If
                    If el.Name = "tfs:Quantity" Then
                        el.InnerText = LV.CheckedItems.Item(i).SubItems(4).Text
                    End If
                    If el.Name = "tfs:InformF2" Then
                        el.FirstChild.InnerText = LV.CheckedItems.Item(i).SubItems(7).Text
                    End If
                Next
                currentNode.AppendChild(clone1)
            Next

            ' Any earlier request file at this path is replaced by the new document.
            If FileIO.FileSystem.FileExists(File2) Then
                FileIO.FileSystem.DeleteFile(File2)
                xmlDoc1.Save(File2)
            Else
                xmlDoc1.Save(File2)
            End If

            MsgBox("Завершено", MsgBoxStyle.Information, "Тест")

            Return 1
        Catch ex As Exception
            ErrorLogWrite(ex)
            Return 0
        End Try
    End Function
    ' Таймер ожидания подтвержения приема подтверждения
    Private Sub TmrAnswer_Tick(sender As Object, e As EventArgs) Handles TmrAnswer.Tick
        Dim xmlDoc As New XmlDocument()
        Dim isFind As Boolean = False
        Dim res As String = ""
        Dim Comments As String = ""
        Dim OperationComment As String = ""

        Try
            xmlDoc.Load(LocalHost & "/opt/out")
            Dim nodelist As XmlNodeList = xmlDoc.GetElementsByTagName("url")
            For i As Integer = 0 To nodelist.Count - 1
                ' Only url elements carrying exactly one attribute, named replyId, are considered.
                If nodelist.Item(i).Attributes.Count = 1 Then
                    If nodelist.Item(i).Attributes.Item(0).Name = "replyId" Then
                        If nodelist.Item(i).Attributes.Item(0).Value = WaitAnswerGUID Then
                            isFind = True
                            Dim xmlDoc_ As New XmlDocument
                            If Get_XMLType(nodelist.Item(i).InnerText) = "ns:Ticket" Then
                                Comments = GetAtrib_Single(nodelist.Item(i).InnerText, "tc:Comments")
                                OperationComment = GetAtrib_Single(nodelist.Item(i).InnerText, "tc:OperationComment")
                                If Comments <> "" Then
                                    res = res & Comments & vbNewLine & vbNewLine
                                End If
                                If OperationComment <> "" Then
                                    res = res & OperationComment & vbNewLine & vbNewLine
                                End If
                                If Comments = "" And OperationComment = "" Then
                                    ' A ticket with neither field is still reported, together with
                                    ' its link, so every matched ticket adds text to the message.
                                    res = res & "Незвестный результат по ссылке " & nodelist.Item(i).InnerText & vbNewLine & vbNewLine
                                End If
                                SetStatus()
                            End If
                        End If
                    End If
                End If
            Next
            If isFind = True Then
                TmrAnswer.Stop()
                TmrAnswer.Enabled = False
                MsgBox(res)
                WaitAnswerGUID = ""
            End If
        Catch ex As System.SystemException
            ErrorLogWrite(ex)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Ошибка!")
        End Try
    End Sub
    ' Таймер ожидания подтвержения запроса списка торговых точек - при его срабатывании спиок ТД загрузится
    Private Sub TmrCPP_Tick(sender As Object, e As EventArgs) Handles TmrCPP.Tick

        LV.Clear()

        With LV
            .View = View.Details
            .GridLines = True
            .Columns.Add("№")
            .Columns.Add("Название организации", 200)
            .Columns.Add("ИНН", 80)
            .Columns.Add("КПП", 80)
            .Columns.Add("FSRAR_ID", 120)
            .Columns.Add("Адрес", 600)
            .Columns.Add("Состояние", 90)
            .Columns.Add("Лицензия", 60)
            .Columns.Add("Версия документооборота", 160)
            .Columns.Add("Страна", 70)
            .Columns.Add("Регион", 70)
            .FullRowSelect = True
        End With

        Dim xmlDoc As New XmlDocument()
        Try
            xmlDoc.Load(LocalHost & "/opt/out")
            Dim nodelist As XmlNodeList = xmlDoc.GetElementsByTagName("url")
            For i As Integer = 0 To nodelist.Count - 1
                If nodelist.Item(i).Attributes.Count = 1 Then
                    If nodelist.Item(i).Attributes.Item(0).Name = "replyId" Then
                        If nodelist.Item(i).Attributes.Item(0).Value = ReplyID_CPP Then

                            ' Сюда попадает ссылка на файл со списком торговых точек

                            If Get_XMLType(nodelist.Item(i).InnerText) <> "ns:Ticket" Then
                                Dim xmlDoc_ As New XmlDocument
                                ' The reply is loaded from the link in the listing and saved over
                                ' the per-INN file. LoadCPP then rebuilds both the list and the
                                ' menu's address label from it.
                                xmlDoc_.Load(nodelist.Item(i).InnerText)
                                xmlDoc_.Save("db\" & INN & "-cpp.xml")
                                Call LoadCPP()
                                TmrCPP.Enabled = False
                                Call SetStatus()
                                Button2.Enabled = True
                                Dim toolTip1 As New ToolTip()
                                toolTip1.SetToolTip(frmMenu.Label7, frmMenu.Label7.Text)
                                ' Deleting the wait file stops Form4_Load from resuming the wait
                                ' next time. The message is shown only while that file still
                                ' exists.
                                If FileIO.FileSystem.FileExists(WaitCPP) Then
                                    MsgBox("Список торговых точек загружен")
                                    FileIO.FileSystem.DeleteFile(WaitCPP)
                                End If
                            Else
                                ' A ticket under this ID refuses the request: the wait ends and the
                                ' saved list is shown again.
                                TmrCPP.Enabled = False
                                Call SetStatus()
                                Button2.Enabled = True
                                If FileIO.FileSystem.FileExists(WaitCPP) Then FileIO.FileSystem.DeleteFile(WaitCPP)
                                Call LoadCPP()
                                ' The ticket's tc:Comments text is shown as the reason for the
                                ' refusal.
                                MsgBox(GetAtrib_Single(nodelist.Item(i).InnerText, "tc:Comments"))
                            End If

                        End If
                    End If
                End If
            Next
        Catch ex As System.Exception
            ErrorLogWrite(ex)
        End Try
    End Sub
    ''' <summary>
    ''' GetExcelVersion returning non-empty is taken to mean that Excel is available. Errors
    ''' rethrown by saveExcelFile reach the catch below and are shown to the user.
    ''' </summary>
    Private Sub MicrosoftOfficeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MicrosoftOfficeToolStripMenuItem.Click
        Try
            If Module1.GetExcelVersion <> "" Then
                Dim objSaveAs As New SaveFileDialog()
                Dim isSave As DialogResult
                objSaveAs.Filter = "Файл Excel (*.xlsx)|*.xlsx|Файл Excel (*.xls)|*.xls" ' Формат файлов
                objSaveAs.Title = "Сохранить как файл Microsoft Excel " ' Заголовок диалога
                objSaveAs.ValidateNames = True
                ' The suggested name comes from the current caption, including any status suffix
                ' SetStatus has added, passed through ToAcceptedFileName.
                objSaveAs.FileName = ToAcceptedFileName(Me.Text)
                isSave = objSaveAs.ShowDialog
                If isSave = DialogResult.OK Then
                    If objSaveAs.FileName <> "" Then
                        Call saveExcelFile(objSaveAs.FileName)
                        MsgBox("Выгрузка завершена")
                        ' This resets the caption, which saveExcelFile left showing row-by-row
                        ' progress.
                        Call SetStatus()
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
            ' Either suite is enough; the .ods file is written by FreeOffice.SaveListViewToOds.
            If FreeOffice.GetLibreOfficeVersion <> "" Or FreeOffice.GetOpenOfficeVersion <> "" Then
                Dim objSaveAs As New SaveFileDialog()
                Dim isSave As DialogResult
                objSaveAs.Filter = "Файл OpenDocument Spreadsheet|*.ods" ' Формат файлов
                objSaveAs.Title = "Сохранить как файл OpenOffice/LibreOffice " ' Заголовок диалога
                objSaveAs.FileName = ToAcceptedFileName(Me.Text)
                isSave = objSaveAs.ShowDialog
                If isSave = DialogResult.OK Then
                    If objSaveAs.FileName <> "" Then
                        Call saveFreeOffice(objSaveAs.FileName)
                        MsgBox("Выгрузка завершена")
                        Call SetStatus()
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

    ''' <summary>
    ''' The value -1 means no column has been clicked yet, so the first click on any column sorts
    ''' ascending.
    ''' </summary>
    Private sortColumn As Integer = -1
    ''' <summary>
    ''' Clicking a new column sorts it ascending, and clicking the same column again flips the
    ''' order. A new ListViewItemComparer is built with the column and the order, and assigning it
    ''' makes the list sort again.
    ''' </summary>
    Private Sub LV_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles LV.ColumnClick
        ' Определение щелчка по столбцу
        If e.Column <> sortColumn Then
            ' Установка нового столбца для сортировки
            sortColumn = e.Column
            ' Сортировка по возрастанию
            LV.Sorting = System.Windows.Forms.SortOrder.Ascending
        Else
            ' Определение направления сортировки
            If LV.Sorting = System.Windows.Forms.SortOrder.Ascending Then
                LV.Sorting = System.Windows.Forms.SortOrder.Descending
            Else
                LV.Sorting = System.Windows.Forms.SortOrder.Ascending
            End If
        End If
        ' Вызов функции сортировки
        LV.ListViewItemSorter = New ListViewItemComparer(e.Column, LV.Sorting)
    End Sub

    ''' <summary>
    ''' Выгружает содержимое списка в файл OpenOffice/LibreOffice Calc (.ods)
    ''' </summary>
    Public Sub SaveFreeOffice(ByVal FileName As String)
        ' The whole export is one call into FreeOffice. No progress caption is set here, and
        ' TmrCPP keeps its state during the export.
        FreeOffice.SaveListViewToOds(LV, FileName)
    End Sub

End Class
