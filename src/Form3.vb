' Shows the saved second-register stock file db\<RSA>-ost_reg2.xml in LV and drives three requests
' to the service at LocalHost: a new stock list, a write-off and a delivery, the last two prepared
' on form3_1 and form3_2 from the checked rows. A pending request is kept as a replyId inside its
' own wait file, so Form3_Load can mark the button red and restart the matching timer when the
' form opens again. The timers poll LocalHost/opt/out for a url carrying that replyId, report the
' answer and delete the wait file. Button6 fills form3_1 from an Excel report, and LV can be
' searched, sorted, copied and exported.
Imports System.Xml
Imports Microsoft.VisualBasic.FileIO

Public Class Form3
    ''' <summary>
    ''' replyId of the pending stock request, or empty when none is pending. Button2_Click sets it
    ''' from the reply of Ostatki_reg2 and Form3_Load sets it from the wait file; tmrost_Tick
    ''' compares every url's replyId with it and clears it once a stock list or a Ticket arrives, as
    ''' does a cancel.
    ''' </summary>
    Public ReplyID_OSTATKI_Reg2 As String = ""
    ''' <summary>
    ''' Set by LoadOst to the number of child nodes under the first rst:Products, and used by
    ''' Button6_Click as the bound when it rescans the same file. It is 0 until LoadOst has read a
    ''' file; at 0 the lookup loop makes no pass, so report rows are neither listed nor flagged.
    ''' </summary>
    Public OSTATKI_Count_reg2 As Integer = 0 'Кол-во строк в остатках

    ''' <summary>
    ''' Path of the stock wait file: while it exists a stock request counts as pending, and its
    ''' whole text is the replyId. Button2_Click writes it, and tmrost_Tick or a cancel deletes it.
    ''' </summary>
    Public WaitOst_reg2_txt = PathCon(GlobalRSAFolder & "\WaitOstatki_reg2.txt")

    ''' <summary>
    ''' Path of the write-off wait file as used in Button1_Click. Form3_Load and TmrAnswer_Tick
    ''' build the path from GlobalRSAFolder directly, without PathCon.
    ''' </summary>
    Public WaitOffShop_txt = PathCon(GlobalRSAFolder & "\WaitOffShop.txt")
    ''' <summary>
    ''' Path of the delivery wait file; Form3_Load, Button7_Click and TmrAnswer2_Tick all go through
    ''' this field, and its text is the replyId held in WaitAnswerGUID2.
    ''' </summary>
    Public WaitOnShop_txt = PathCon(GlobalRSAFolder & "\WaitOnShop.txt")
    ''' <summary>
    ''' Only Form3_Load fills it, from the write-off wait file; TmrAnswer_Tick matches url replyIds
    ''' against it and empties it after showing the answer.
    ''' </summary>
    Dim WaitAnswerGUID As String = ""   'Переменная для GUID. Если определён, то ожидаем ответа с таким GUID
    ''' <summary>
    ''' Filled by Form3_Load from WaitOnShop_txt and matched by TmrAnswer2_Tick, which empties it
    ''' once the delivery answer has been shown.
    ''' </summary>
    Dim WaitAnswerGUID2 As String = ""   'Переменная для GUID. Если определён, то ожидаем ответа с таким GUID
    'Кнопка нажата?
    Dim IsPressedChecked As Boolean = False

    'Сортировка по столбцам в ЛистВью
    Dim sortColumn As Integer = -1
    ''' <summary>
    ''' Button2's caption from before the cancel hint was appended, so the answer in tmrost_Tick or
    ''' a cancel in Button2_Click can put the plain text back.
    ''' </summary>
    Dim DefTextButton2 As String
    ''' <summary>
    ''' Button1's plain caption, saved only by Form3_Load; Button1_Click restores it on cancel just
    ''' when it holds text.
    ''' </summary>
    Dim DefTextButton1 As String

    'Костыль для определения номера столбца в ListView
    Dim FocusedColumn As Integer = -1

    'Перемнная сохранения текста на кнопке (задвоение сообщения причины блокировки)
    Dim DefTextButton7 As String

    ''' <summary>
    ''' Closing the form brings frmMenu back. Button1, Button6 and Button7 only hide this form
    ''' before showing form3_1 or form3_2, so those paths do not pass through here and the form
    ''' keeps its state.
    ''' </summary>
    Private Sub Form3_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        frmMenu.Show()
    End Sub

    ''' <summary>
    ''' Sets up LV, loads the saved stock, then checks the three wait files in a fixed order: stock,
    ''' write-off, delivery. Each file found changes the title, so the last pending one wins; with
    ''' stock and write-off both pending, the title ends in the write-off text. Polling starts only
    ''' online.
    ''' </summary>
    Private Sub Form3_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' RadioButton2 means search by the end of the alc code, see searchButton_Click; its
            ' CheckedChanged handler also right-aligns TextBox1.
            RadioButton2.Checked = True 'Устанавливаем поиск с конца

            ' The title is reset first because LoadOst appends the data date to whatever Text
            ' already holds.
            SetStatus() ' Установка титульной строки Формы на значение по-умолчанию
            ' LoadOst starts with LV.Clear, which removes columns as well as items, so these 16
            ' columns are replaced at once by its 20; FullRowSelect is the one setting here that
            ' LoadOst does not set again, so it survives from this block.
            With LV
                .View = View.Details
                .CheckBoxes = True 'Проверять самостоятельно!
                .GridLines = True
                .Columns.Add("Выбрать")
                .Columns.Add("Название", 400)
                .Columns.Add("Объём", 60)
                .Columns.Add("Крепость", 60)
                .Columns.Add("Количество", 90)
                .Columns.Add("АлкоКод", 150)
                .Columns.Add("Код продукта", 90)
                .Columns.Add("Тип упаковки?", 100)
                .Columns.Add("Производитель", 100)
                .Columns.Add("Производитель (полностью)", 200)
                .Columns.Add("ИНН")
                .Columns.Add("КПП")
                .Columns.Add("FSRAR_ID")
                .Columns.Add("Код страны")
                .Columns.Add("Код региона")
                .Columns.Add("Полный адрес")
                .FullRowSelect = True
            End With

            ' Fills LV from db\<RSA>-ost_reg2.xml if it exists and sets OSTATKI_Count_reg2, which
            ' Button6_Click relies on later.
            LoadOst()

            'Проверка наличия файла ожидания ответа
            If FileSystem.FileExists(WaitOst_reg2_txt) Then
                SetStatus("Ожидание текущих остатков...")
                ' Offline the title still shows the pending request, but the replyId is not read,
                ' tmrOst stays off and Button2 keeps its normal caption.
                If OfflineMode = False Then
                    ' The file holds nothing but the replyId, so its full text is what tmrost_Tick
                    ' compares with the url attributes.
                    ReplyID_OSTATKI_Reg2 = FileSystem.ReadAllText(WaitOst_reg2_txt)
                    tmrOst.Enabled = True
                    DefTextButton2 = Button2.Text
                    ' Button2 is left enabled with the cancel hint; because the wait file exists,
                    ' its next click goes to the cancel branch of Button2_Click.
                    Button2.Text = Button2.Text + " (" + strCancelAndNewRequest + ")"
                    Dim ToolTip1 As New ToolTip()
                    ToolTip1.SetToolTip(Button2, Button2.Text)
                    Button2.ForeColor = Color.Red
                    ' Called directly so the first poll happens now instead of after one timer
                    ' interval; if the answer is already there, the wait ends while the form
                    ' loads.
                    tmrost_Tick(Me, e) ' принудительно запускаем таймер
                End If
            End If

            'Проверка наличия файла ожидания ответа о списании
            If FileSystem.FileExists(GlobalRSAFolder & "\WaitOffShop.txt") Then
                SetStatus("Ожидание списания...")
                ' Unlike the stock branch, the replyId is read even offline, though TmrAnswer only
                ' starts online.
                WaitAnswerGUID = FileSystem.ReadAllText(GlobalRSAFolder & "\WaitOffShop.txt")
                If OfflineMode = False Then
                    TmrAnswer.Enabled = True
                    DefTextButton1 = Button1.Text
                    Button1.Text = Button1.Text + " (" + strCancelAndNewRequest + ")"
                    Dim ToolTip1 As New ToolTip()
                    ToolTip1.SetToolTip(Button1, Button1.Text)
                    Button1.ForeColor = Color.Red
                    ' Forced first check, as for the stock request; if the write-off answer is
                    ' already waiting, its message appears while the form loads.
                    TmrAnswer_Tick(Me, e) ' принудительно запускаем таймер
                End If
            End If

            ' Delivery branch, same steps as the write-off one, using WaitOnShop_txt, TmrAnswer2
            ' and Button7.
            If FileSystem.FileExists(WaitOnShop_txt) Then
                SetStatus("Ожидание поставки...")
                WaitAnswerGUID2 = FileSystem.ReadAllText(WaitOnShop_txt)
                If OfflineMode = False Then
                    TmrAnswer2.Enabled = True
                    ' DefTextButton7 is set only here; Button7_Click and TmrAnswer2_Tick restore
                    ' Button7's caption from it.
                    DefTextButton7 = Button7.Text
                    Button7.Text = Button7.Text + " (" + strCancelAndNewRequest + ")"
                    Dim ToolTip1 As New ToolTip()
                    ToolTip1.SetToolTip(Button7, Button7.Text)
                    Button7.ForeColor = Color.Red
                    TmrAnswer2_Tick(Me, e) ' принудительно запускаем таймер
                End If
            End If

        Catch ex As Exception
            ' Any failure while loading is passed to ErrorLogWrite and the form still opens, with
            ' whatever LV and the buttons held at that point.
            ErrorLogWrite(ex)
        End Try
    End Sub

    ' Установка титульной строки Формы
    Sub SetStatus(Optional ByVal msg As String = "")
        Dim strMyTitile As String = "Остатки в Торговом зале (Второй регистр ЕГАИС)"
        ' An empty msg, the default, gives the plain title; otherwise msg follows after a dash,
        ' e.g. SetStatus("Загрузка отчёта...") gives the fixed title, " - " and that text. Any
        ' earlier suffix, such as the data date from LoadOst, is replaced.
        If Not msg = "" Then
            Me.Text = strMyTitile + " - " + msg
        Else
            Me.Text = strMyTitile
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds LV from db\&lt;RSA&gt;-ost_reg2.xml: one row per child of the first rst:Products
    ''' element, with product, producer and importer fields picked out by element name. With no
    ''' file, LV is left with empty columns and OSTATKI_Count_reg2 keeps its old value.
    ''' </summary>
    Private Sub LoadOst()
        Try
            ' Clear drops the columns too, so the full 20-column layout is added again below on
            ' every call.
            LV.Clear()
            With LV
                .View = View.Details
                .CheckBoxes = True 'Проверять самостоятельно!
                .GridLines = True
                .Columns.Add("Выбрать")
                .Columns.Add("Название", 400)
                .Columns.Add("Объём", 60)
                .Columns.Add("Крепость", 60)
                .Columns.Add("Количество", 70)
                .Columns.Add("АлкоКод", 150)
                .Columns.Add("Тип упаковки", 70)
                .Columns.Add("Код продукта")
                .Columns.Add("Производитель", 200)
                .Columns.Add("Производитель (полностью)", 200)
                .Columns.Add("ИНН", 90)
                .Columns.Add("КПП", 90)
                .Columns.Add("FSRAR_ID", 100)
                .Columns.Add("Код страны")
                .Columns.Add("Код региона")
                .Columns.Add("Полный адрес")
                .Columns.Add("FSRAR_ID импортёра", 100)
                .Columns.Add("ИНН импортёра")
                .Columns.Add("Импортёр", 150)
                ' Column order must match the SubItems order below, because other code reads cells
                ' by index: 4 for quantity, 5 for alc code and 7 for the InformF2 value in From2,
                ' 5 in searchButton_Click, and 0 to 19 in saveExcelFile. The second Полный адрес
                ' column holds the importer address.
                .Columns.Add("Полный адрес", 500)
            End With

            ' Relative path, resolved against the current working directory; tmrost_Tick saves
            ' each new answer under the same name.
            Dim ostf = "db\" + RSA + "-ost_reg2.xml"

            If FileSystem.FileExists(ostf) Then
                ' Appends to the title rather than calling SetStatus, so any later SetStatus call
                ' drops this date again.
                Text += " - Данные от " & GetRestDate(PathCon(ostf))

                Dim ost = New XmlDocument
                Dim xRoot As XmlNode
                ost.Load(ostf)
                ' Only the first rst:Products is used. If the file has none, xRoot is Nothing, the
                ' next line throws, and the Catch leaves LV with columns but no rows.
                xRoot = ost.GetElementsByTagName("rst:Products").Item(0)
                OSTATKI_Count_reg2 = xRoot.ChildNodes.Count
                For I As Integer = 0 To OSTATKI_Count_reg2 - 1
                    Dim childNodes As XmlNodeList
                    ' Each child of rst:Products is one stock position; its direct children
                    ' include rst:Quantity and rst:Product.
                    childNodes = xRoot.ChildNodes.Item(I).ChildNodes

                    ' All fields are reset for each position, so an element missing from one
                    ' position shows as an empty cell rather than the previous position's value.
                    Dim Quantity As String = ""
                    Dim FullName As String = ""
                    Dim AlkoCode As String = ""
                    Dim Capacity As String = ""
                    Dim AlcVolume As String = ""
                    Dim ProductVCode As String = ""
                    Dim UnitType As String = ""

                    Dim ClientRegId As String = ""
                    Dim INN As String = ""
                    Dim KPP As String = ""
                    Dim Country As String = ""
                    Dim RegionCode As String = ""
                    Dim ShortName_Producer As String = ""
                    Dim FullName_Producer As String = ""
                    Dim FullAdr As String = ""

                    Dim ClientRegId_Imp As String = ""
                    Dim INN_Imp As String = ""
                    Dim ShortName_Imp As String = ""
                    Dim FullAdr_Imp As String = ""

                    ' Names are compared with their prefix as written in the file, so a file that
                    ' binds the same namespaces to other prefixes yields empty cells.
                    For Each childnode As XmlNode In childNodes
                        If childnode.Name = "rst:Quantity" Then
                            Quantity = childnode.InnerText
                        End If

                        If childnode.Name = "rst:Product" Then
                            For Each subnode As XmlNode In childnode
                                If subnode.Name = "pref:AlcCode" Then
                                    AlkoCode = subnode.InnerText
                                End If
                                If subnode.Name = "pref:FullName" Then
                                    FullName = subnode.InnerText
                                End If
                                If subnode.Name = "pref:Capacity" Then
                                    Capacity = subnode.InnerText
                                End If
                                If subnode.Name = "pref:AlcVolume" Then
                                    AlcVolume = subnode.InnerText
                                End If
                                If subnode.Name = "pref:ProductVCode" Then
                                    ProductVCode = subnode.InnerText
                                End If
                                If subnode.Name = "pref:UnitType" Then
                                    UnitType = subnode.InnerText
                                End If

                                ' Producer data sits two levels down: each child of pref:Producer
                                ' is a wrapper element and the fields are its children. Both loops
                                ' cast to XmlElement, so a comment or text node at those levels
                                ' throws and the Catch ends the whole load.
                                If subnode.Name = "pref:Producer" Then
                                    For Each producerNode As XmlElement In subnode
                                        For Each elem As XmlElement In producerNode
                                            If elem.Name = "oref:ClientRegId" Then
                                                ClientRegId = elem.InnerText
                                            End If
                                            If elem.Name = "oref:INN" Then
                                                INN = elem.InnerText
                                            End If
                                            If elem.Name = "oref:KPP" Then
                                                KPP = elem.InnerText
                                            End If
                                            If elem.Name = "oref:FullName" Then
                                                FullName_Producer = elem.InnerText
                                            End If
                                            If elem.Name = "oref:ShortName" Then
                                                ShortName_Producer = elem.InnerText
                                            End If
                                            ' The address is one level deeper again; Country,
                                            ' RegionCode and description are its children.
                                            If elem.Name = "oref:address" Then
                                                For Each elem1 As XmlElement In elem
                                                    If elem1.Name = "oref:Country" Then
                                                        Country = elem1.InnerText
                                                    End If
                                                    If elem1.Name = "oref:RegionCode" Then
                                                        RegionCode = elem1.InnerText
                                                    End If
                                                    If elem1.Name = "oref:description" Then
                                                        FullAdr = elem1.InnerText
                                                    End If
                                                Next
                                            End If
                                        Next
                                    Next
                                End If

                                ' Importer fields are direct children of pref:Importer, one level
                                ' less deep than the producer fields, and only ClientRegId, INN,
                                ' ShortName and the address description are kept.
                                If subnode.Name = "pref:Importer" Then
                                    For Each elem As XmlElement In subnode
                                        If elem.Name = "oref:ClientRegId" Then
                                            ClientRegId_Imp = elem.InnerText
                                        End If
                                        If elem.Name = "oref:INN" Then
                                            INN_Imp = elem.InnerText
                                        End If
                                        If elem.Name = "oref:ShortName" Then
                                            ShortName_Imp = elem.InnerText
                                        End If
                                        If elem.Name = "oref:address" Then
                                            For Each elem1 As XmlElement In elem
                                                If elem1.Name = "oref:description" Then
                                                    FullAdr_Imp = elem1.InnerText
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If

                    Next

                    ' Rows are added only while TextBox1 is empty; if the search box holds text
                    ' when LoadOst runs, LV ends up with columns and no rows, while
                    ' OSTATKI_Count_reg2 is still set.
                    If TextBox1.Text = "" Then
                        ' The item text is I + 1, the 1-based position in the file, shown under
                        ' Выбрать; it stays with the row after sorting.
                        With LV.Items.Add(CStr(I + 1))
                            .SubItems.Add(FullName)
                            .SubItems.Add(Capacity)
                            .SubItems.Add(AlcVolume)
                            .SubItems.Add(Quantity)
                            .SubItems.Add(AlkoCode)
                            .SubItems.Add(UnitType)
                            .SubItems.Add(ProductVCode)
                            .SubItems.Add(ShortName_Producer)
                            .SubItems.Add(FullName_Producer)
                            .SubItems.Add(INN)
                            .SubItems.Add(KPP)
                            .SubItems.Add(ClientRegId)
                            .SubItems.Add(Country)
                            .SubItems.Add(RegionCode)
                            .SubItems.Add(FullAdr)
                            .SubItems.Add(ClientRegId_Imp)
                            .SubItems.Add(INN_Imp)
                            .SubItems.Add(ShortName_Imp)
                            .SubItems.Add(FullAdr_Imp)
                        End With
                    End If 'Конец условия по фильтру значений

                Next
            End If
        Catch ex As Exception
            ' Errors from reading or parsing the file end the load here, keeping the rows already
            ' added.
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Online only. Without a stock wait file it asks for a new stock list and starts polling; with
    ''' one, it offers to cancel the pending request. The new replyId is written to the wait file
    ''' before tmrOst starts, so a reopened form resumes the wait.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        'Проверка наличия файла ожидания ответа
        If OfflineMode = False Then 'Если программа в онлайн-режиме, то можно запрашивать остатки
            If FileSystem.FileExists(WaitOst_reg2_txt) = False Then
                Try
                    SetStatus("Обработка запроса...")
                    ' LV is emptied and given a short 8-column layout while the answer is pending;
                    ' LoadOst puts the full layout back when tmrost_Tick gets the answer.
                    LV.Clear()
                    With LV
                        .View = View.Details
                        .CheckBoxes = True 'Проверять самостоятельно!
                        .GridLines = True
                        .Columns.Add("Выбрать")
                        .Columns.Add("Название", 400)
                        .Columns.Add("Объём", 60)
                        .Columns.Add("Крепость", 60)
                        .Columns.Add("Количество", 90)
                        .Columns.Add("АлкоКод", 150)
                        .Columns.Add("Код продукта", 90)
                        .Columns.Add("Тип упаковки?", 100)
                        .FullRowSelect = True
                    End With

                    ' Ostatki_reg2 returns either a replyId to wait for, text starting with error,
                    ' or an empty string; the check below treats the last two as failure.
                    Dim ost As String = Ostatki_reg2(LocalHost)
                    ' Mid$(ost, 1, 5) is the first five characters, so a reply such as error:
                    ' timeout counts as failure; an empty reply fails as well and shows an empty
                    ' message box.
                    If ost = "" Or Mid$(ost, 1, 5) = "error" Then
                        MsgBox(ost)
                        Button2.Enabled = True
                        tmrOst.Stop()

                        SetStatus()
                    Else
                        ' The replyId is kept both in memory for tmrost_Tick and in
                        ' WaitOst_reg2_txt, so Form3_Load can resume the wait when the form is
                        ' loaded again.
                        ReplyID_OSTATKI_Reg2 = ost
                        FileSystem.WriteAllText(WaitOst_reg2_txt, ReplyID_OSTATKI_Reg2, False)
                        ' Button2 stays disabled until the answer arrives, so the cancel branch
                        ' can only be reached after the form is loaded again, when Form3_Load
                        ' leaves the button enabled with the cancel hint.
                        Button2.Enabled = False
                        ' Saved without a hint here, since none is appended on this path.
                        DefTextButton2 = Button2.Text
                        tmrOst.Start()
                        SetStatus("Ожидание текущих остатков...")
                    End If
                Catch ex As Exception
                    ErrorLogWrite(ex)
                End Try
            Else
                ' DefaultButton2 makes No the default answer, so pressing Enter keeps the pending
                ' request.
                If MsgBox(strCancelAndNewRequestWarning, MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.Critical, "Внимание!") = MsgBoxResult.Yes Then
                    ' Cancelling stops polling and forgets the replyId; an answer that still
                    ' arrives for it is no longer picked up, and LV keeps what it showed.
                    tmrOst.Stop()
                    tmrOst.Enabled = False
                    ReplyID_OSTATKI_Reg2 = ""
                    Button2.Enabled = True
                    ' Deleting the wait file is what lets the next click send a new request.
                    If FileSystem.FileExists(WaitOst_reg2_txt) Then FileSystem.DeleteFile(WaitOst_reg2_txt)

                    ' Restores the caption saved in Form3_Load before the hint was appended.
                    Button2.Text = DefTextButton2
                    Button2.ForeColor = Color.Black

                    SetStatus()
                End If
            End If
        Else
            MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны. Перезапустите программу и подключитесь к УТМ в режиме ""Онлайн""", "Внимание!", MessageBoxButtons.OK, MessageBoxIcon.Warning)

        End If 'End Offline
    End Sub

    ' Таймер проверки ответов сервера при запросах остатков
    Private Sub tmrost_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrOst.Tick
        'GLOBAL ReplyID_OSTATKI_Reg2
        Dim OutXML As New XmlDocument
        ' Loads the answer list from LocalHost/opt/out and looks for a url element whose only
        ' attribute is a replyId equal to ReplyID_OSTATKI_Reg2. A Ticket there ends the wait with
        ' its tc:Comments shown; any other document is taken as the stock list, which is saved,
        ' archived and loaded into LV. Either way the wait file is deleted.
        Try
            OutXML.Load(LocalHost + "/opt/out")
            Dim xRoot2 As XmlNodeList
            xRoot2 = OutXML.GetElementsByTagName("url")
            For I As Integer = 0 To xRoot2.Count - 1
                ' url elements with more than one attribute, or none, are skipped even if one of
                ' them is replyId.
                If xRoot2.Item(I).Attributes.Count = 1 Then
                    If xRoot2.Item(I).Attributes.Item(0).Name = "replyId" Then
                        If xRoot2.Item(I).Attributes.Item(0).Value = ReplyID_OSTATKI_Reg2 Then
                            Dim XMLAnswer As New XmlDocument
                            ' Get_XMLType is given the answer's address; anything other than
                            ' ns:Ticket is taken to be the stock document.
                            If Get_XMLType(xRoot2.Item(I).InnerText) <> "ns:Ticket" Then
                                ' XmlDocument.Load fetches the answer straight from that address.
                                XMLAnswer.Load(xRoot2.Item(I).InnerText)
                                ' Overwrites the file LoadOst reads, so the new stock replaces the
                                ' old one before the archive copy is made.
                                XMLAnswer.Save("db\" + RSA + "-ost_reg2.xml")

                                ' The archive copy is optional: any failure creating the folder or
                                ' saving is swallowed so the new stock is still shown.
                                Try
                                    If FileSystem.DirectoryExists("db\Archived Balances\" & RSA) = False Then
                                        FileSystem.CreateDirectory("db\Archived Balances\" & RSA)
                                    End If
                                    ' The archive name adds GetDateTire and the unpadded hour,
                                    ' minute and second, e.g. a save at 14:03:09 ends in
                                    ' _14_3_9.xml; two saves within the same second share one
                                    ' name.
                                    XMLAnswer.Save("db\Archived Balances\" + RSA + "\" + RSA + "-ost_reg2-" + GetDateTire + "_" + Now.Hour.ToString + "_" + Now.Minute.ToString + "_" + Now.Second.ToString + ".xml")
                                Catch wx As Exception
                                End Try
                                ' Reload from the file just written; this also restores the full
                                ' column layout.
                                LoadOst()
                                Button2.Enabled = True
                                tmrOst.Stop()
                                tmrOst.Enabled = False
                                ReplyID_OSTATKI_Reg2 = ""
                                ' SetStatus runs after LoadOst and replaces the title it just
                                ' extended, so the data date is not shown again until the form
                                ' loads anew.
                                SetStatus()
                                Button2.Text = DefTextButton2
                                Button2.ForeColor = Control.DefaultForeColor

                                ' The success message is shown only when the wait file is still
                                ' present; the file is deleted right after.
                                If FileSystem.FileExists(WaitOst_reg2_txt) Then
                                    MsgBox("Остатки последнего запроса успешно загружены")
                                    FileSystem.DeleteFile(WaitOst_reg2_txt)
                                End If
                            Else
                                ' Ticket answer: the wait ends without loading anything, so LV
                                ' keeps what it showed, and the ticket's comment is shown to the
                                ' user.
                                Button2.Enabled = True
                                tmrOst.Stop()
                                tmrOst.Enabled = False
                                ReplyID_OSTATKI_Reg2 = ""
                                SetStatus()

                                ' GetAtrib_Single is given the ticket's address and the
                                ' tc:Comments element name.
                                MsgBox(GetAtrib_Single(xRoot2.Item(I).InnerText, "tc:Comments"))
                                If FileSystem.FileExists(WaitOst_reg2_txt) Then
                                    FileSystem.DeleteFile(WaitOst_reg2_txt)
                                End If

                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As SystemException
            ' Load failures, for example when the service cannot be reached, are passed to
            ' ErrorLogWrite; the timer keeps running and the next tick tries again.
            ErrorLogWrite(ex)
        End Try
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' The menu opens just below Button3's bottom-left corner.
        ContextMenuStrip1.Show(Button3, New Point(0, Button3.Height)) ' Отображаем меню
    End Sub

    ''' <summary>
    ''' Writes LV to a workbook through Excel automation: a bold header row from the column titles,
    ''' one sheet row per LV item with 20 cells, then SaveAs in the format matching the extension.
    ''' Excel is quit in the Finally around SaveAs, and a save error is passed back to the caller.
    ''' </summary>
    Sub saveExcelFile(ByVal FileName As String)

        Dim oExcel As Object ' Приложение Excel\LibreOffice
        Dim oBook As Object ' Файл
        ' Late-bound: every call on oExcel and oBook is resolved at run time, and CreateObject
        ' throws if Excel is not installed.
        oExcel = CreateObject("Excel.Application")

        'Excel Start
        oExcel.screenupdating = True
        ' Excel runs hidden; nothing of it is shown to the user during the export.
        oExcel.Visible = False

        'Excel Зполнение

        oBook = oExcel.workbooks.add

        ' Row 1 gets one bold title per LV column, so the header width follows LV's current
        ' layout.
        For I As Integer = 0 To LV.Columns.Count - 1
            oExcel.workbooks(1).worksheets(1).cells(1, I + 1).value = LV.Columns(I).Text
            oExcel.workbooks(1).worksheets(1).cells(1, I + 1).Font.Bold = True
        Next

        'ЗАгаловки  установка формата текста для колонок
        oExcel.workbooks(1).worksheets(1).Columns("A:I").EntireColumn.AutoFit()

        ' Item i - 1 goes to sheet row i + 1, one below the header; e.g. the first item lands on
        ' row 2.
        For i As Integer = 1 To LV.Items.Count
            ' DoEvents lets the form repaint the progress title; it also lets other clicks be
            ' handled while the export runs.
            Application.DoEvents() ' Освобождение приложения от зацикливания
            SetStatus("Выгрузка в " & FileName & " - " & i & " из " & CStr(LV.Items.Count))
            oExcel.workbooks(1).worksheets(1).Columns.range("B" + CStr(i + 1) + ":I" + CStr(i)).NumberFormatLocal = "@"
            ' SubItems(0) is the item text, the row number from LoadOst.
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 1).value = LV.Items(i - 1).SubItems(0).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 2).value = LV.Items(i - 1).SubItems(1).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 3).value = LV.Items(i - 1).SubItems(2).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 4).value = LV.Items(i - 1).SubItems(3).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 5).value = LV.Items(i - 1).SubItems(4).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 6).value = LV.Items(i - 1).SubItems(5).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 7).value = LV.Items(i - 1).SubItems(6).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 8).value = LV.Items(i - 1).SubItems(7).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 9).value = LV.Items(i - 1).SubItems(8).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 10).value = LV.Items(i - 1).SubItems(9).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 11).value = LV.Items(i - 1).SubItems(10).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 12).value = LV.Items(i - 1).SubItems(11).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 13).value = LV.Items(i - 1).SubItems(12).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 14).value = LV.Items(i - 1).SubItems(13).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 15).value = LV.Items(i - 1).SubItems(14).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 16).value = LV.Items(i - 1).SubItems(15).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 17).value = LV.Items(i - 1).SubItems(16).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 18).value = LV.Items(i - 1).SubItems(17).Text
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 19).value = LV.Items(i - 1).SubItems(18).Text
            ' SubItems(19) needs the 20-cell rows that LoadOst adds; a row with fewer cells throws
            ' ArgumentOutOfRangeException and the export stops before SaveAs.
            oExcel.workbooks(1).worksheets(1).cells(i + 1, 20).value = LV.Items(i - 1).SubItems(19).Text

        Next

        Try
            ' DisplayAlerts off lets SaveAs overwrite an existing file without a second prompt. A
            ' save failure is logged and passed on to the caller once Excel is closed.
            oExcel.DisplayAlerts = 0
            ' LCase makes .XLS match too; every other name, including .xlsx, is saved in format
            ' 51.
            oBook.SaveAs(FileName, If(LCase(FileName).EndsWith(".xls"), 56, 51)) ' 56: .xls, 51: .xlsx
        Catch ex As Exception
            ErrorLogWrite(ex)
            Throw
        Finally
            ' Runs on success and failure alike, so once SaveAs has been reached the hidden Excel
            ' instance does not outlive the call.
            oExcel.Workbooks.Close() 'end excel file
            oExcel.quit()
            oExcel.DisplayAlerts = 1
            oExcel = Nothing
        End Try
    End Sub



    ''' <summary>
    ''' Builds request_files\TransferFromShop.xml from templates\TransferFromShop.xml: fills the
    ''' FSRAR_ID and date placeholders, takes the next number from db\TransferFrom.xml, sets a new
    ''' GUID, then replaces the content with one position per checked LV row, cloned from the
    ''' template's own position element.
    ''' </summary>
    Function From2(ByVal url) As String
        Dim NumberTTN = ""
        Dim doc As New XmlDocument()
        Dim doc_name As String = "templates\TransferFromShop.xml" '(Шаблон)
        Dim doc_request As String = "request_files\TransferFromShop.xml" '(Готовый файл заготовки для подписи)
        doc.Load(doc_name)

        Dim Content As XmlNode 'Определяем переменные сохранения ссылок на элементы
        Dim Position As XmlNode

        ' Меняем в шаблоне FSRAR_ID
        For Each elem As XmlElement In doc.GetElementsByTagName("ns:FSRAR_ID")
            ' Only the literal placeholder text is replaced, so an element already holding a value
            ' is left as it is.
            If elem.FirstChild.Value = "#FSRAR_ID#" Then
                elem.FirstChild.Value = RSA
            End If
        Next

        ' Заполняем порядковый номер ТТН
        For Each elem1 As XmlElement In doc.GetElementsByTagName("tfs:TransferNumber")
            ' The counter file is loaded, raised by one and saved for every tfs:TransferNumber in
            ' the template, e.g. TransferCount 41 becomes 42 and 42 is used. It is saved before
            ' the request file, so a later failure still uses up the number; non-numeric text
            ' makes CDbl throw.
            Dim doc3 As New XmlDocument
            doc3.Load("db\TransferFrom.xml")
            For Each elem3 As XmlElement In doc3.GetElementsByTagName("TransferCount")
                NumberTTN = CStr(CDbl(elem3.FirstChild.Value) + 1)
                elem3.FirstChild.Value = NumberTTN
            Next
            doc3.Save("db\TransferFrom.xml")
            elem1.FirstChild.Value = NumberTTN
        Next

        ' Меняем UUID
        For Each elem4 As XmlElement In doc.GetElementsByTagName("ns:TransferFromShop")
            ' The first child of each ns:TransferFromShop gets a fresh GUID, so every call yields
            ' a new identifier.
            elem4.FirstChild.InnerText = Guid.NewGuid.ToString()
        Next

        'Меняем дату ТТН
        For Each elem5 As XmlElement In doc.GetElementsByTagName("tfs:TransferDate")
            ' GetDateTire replaces the #DATE_TIRE# placeholder; a template without it keeps its
            ' own date.
            If elem5.FirstChild.Value = "#DATE_TIRE#" Then
                elem5.FirstChild.Value = GetDateTire()
            End If
        Next


        ' Walks Document, TransferFromShop and its children. For each child, any tfs:Position
        ' among its children is remembered, the last found winning, and the child named
        ' tfs:Content is remembered and emptied; the position is captured in the same pass before
        ' RemoveAll, so the detached node can still be cloned below.
        For Each elements1 As XmlNode In doc.DocumentElement
            If elements1.Name = "ns:Document" Then
                For Each elements2 As XmlNode In elements1
                    If elements2.Name = "ns:TransferFromShop" Then
                        'Для заполнения принятых запросов в Регистр 2
                        For Each elements3 As XmlNode In elements2
                            For Each elements4 As XmlNode In elements3
                                If elements4.Name = "tfs:Position" Then
                                    Position = elements4
                                End If
                            Next
                            If elements3.Name = "tfs:Content" Then
                                Content = elements3
                                ' RemoveAll drops the template's positions and any attributes of
                                ' tfs:Content, so only the clones added below remain.
                                elements3.RemoveAll()
                            End If
                        Next
                    End If
                Next
            End If
        Next


        ' One position per checked row, numbered from 1 in checked order; e.g. three checked rows
        ' give identities 1, 2 and 3.
        For I = 0 To LV.CheckedItems.Count - 1
            ' CloneNode(True) copies the whole subtree, so each clone starts from the template
            ' values.
            Dim PClone As XmlNode = Position.CloneNode(True)
            For Each Element As XmlElement In PClone

                If Element.Name = "tfs:Identity" Then
                    Element.InnerText = I + 1

                End If
                If Element.Name = "tfs:ProductCode" Then
                    ' Indexes follow LoadOst's layout: 5 is the alc code, 4 the quantity and 7 the
                    ' product code, which goes into the first child of tfs:InformF2.
                    Element.InnerText = LV.CheckedItems.Item(I).SubItems(5).Text
                End If
                If Element.Name = "tfs:Quantity" Then
                    Element.InnerText = LV.CheckedItems.Item(I).SubItems(4).Text
                End If
                If Element.Name = "tfs:InformF2" Then
                    Element.FirstChild.InnerText = LV.CheckedItems.Item(I).SubItems(7).Text
                End If

            Next
            ' Clones are appended in checked-row order, so identities ascend through the file.
            Content.AppendChild(PClone)

        Next


        ' The request file is replaced on every call; only the latest transfer is kept there.
        If FileSystem.FileExists(doc_request) = True Then ' Если уже существует в папке - удаляем.
            FileSystem.DeleteFile(doc_request)
            doc.Save(doc_request) 'Сохраняем результат в виде файла
        Else
            doc.Save(doc_request) 'Сохраняем результат в виде файла
        End If


        MsgBox("Завершено", MsgBoxStyle.Information, "Тест")

        Return 0
    End Function
    ''' <summary>
    ''' Online only and only with checked rows: lists each checked row as its name with the quantity
    ''' in brackets, and on Yes builds the transfer file with From2. The not-implemented note is
    ''' shown first every time.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click

        If OfflineMode = False Then 'Если программа в онлайн-режиме, то можно запрашивать остатки
            ' CheckedItems.Count converts to Boolean, so any nonzero count is True and 0 is False.
            If LV.CheckedItems.Count Then
                MsgBox("Пока не реализованно", MsgBoxStyle.Information, "Дебаг")

                Dim checkline = ""
                For i As Integer = 0 To LV.CheckedItems.Count - 1
                    ' e.g. a row named X with quantity 12 adds the line X (12).
                    checkline = checkline + LV.CheckedItems.Item(i).SubItems(1).Text + " (" + LV.CheckedItems.Item(i).SubItems(4).Text + ")" + vbNewLine
                Next

                If MsgBox("Переместить данные позиции в Первый регистр (склад)?" + vbNewLine + vbNewLine + checkline, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    From2(LocalHost)
                End If

            Else
                MsgBox("Отметьте необходимую продукцию", MsgBoxStyle.Information)
            End If


        Else
            MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны. Перезапустите программу и подключитесь к УТМ в режиме ""Онлайн""", "Внимание!", MessageBoxButtons.OK, MessageBoxIcon.Warning)

        End If

    End Sub

    ''' <summary>
    ''' Polls LocalHost/opt/out for a url whose replyId equals WaitAnswerGUID. A match of any type
    ''' ends the wait: the timer stops, the collected text is shown, the GUID is cleared, Button1 is
    ''' enabled and the write-off wait file deleted. Only Ticket answers add text, so a match of
    ''' another type shows an empty box.
    ''' </summary>
    Private Sub TmrAnswer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrAnswer.Tick
        If OfflineMode = False Then 'Если программа в онлайн-режиме, то можно запрашивать остатки
            Dim OutXML As New XmlDocument
            Dim IsFindeAnser As Boolean = False
            Dim ShowText As String = ""
            Dim comments As String = ""
            Dim OperationComment As String = ""

            Try
                OutXML.Load(LocalHost + "/opt/out")
                Dim xRoot2 As XmlNodeList

                xRoot2 = OutXML.GetElementsByTagName("url")
                For I As Integer = 0 To xRoot2.Count - 1
                    If xRoot2.Item(I).Attributes.Count = 1 Then
                        If xRoot2.Item(I).Attributes.Item(0).Name = "replyId" Then
                            If xRoot2.Item(I).Attributes.Item(0).Value = WaitAnswerGUID Then
                                IsFindeAnser = True
                                Dim XMLAnswer As New XmlDocument 'Для последующей обработки ответов
                                If Get_XMLType(xRoot2.Item(I).InnerText) = "ns:Ticket" Then
                                    ' Both texts are read from the ticket at that address; either
                                    ' may be empty.
                                    comments = GetAtrib_Single(xRoot2.Item(I).InnerText, "tc:Comments")
                                    OperationComment = GetAtrib_Single(xRoot2.Item(I).InnerText, "tc:OperationComment")

                                    ' Texts are collected with a blank line after each, e.g.
                                    ' comments A and an empty operation comment give A followed by
                                    ' two line breaks.
                                    If comments <> "" Then
                                        ShowText += comments + vbNewLine + vbNewLine
                                    End If

                                    If OperationComment <> "" Then
                                        ShowText += OperationComment + vbNewLine + vbNewLine
                                    End If

                                    ' With neither text present, the answer address is shown so
                                    ' the result can still be looked up.
                                    If comments = "" And OperationComment = "" Then
                                        ShowText += "Незвестный результат по ссылке " + xRoot2.Item(I).InnerText + vbNewLine + vbNewLine
                                    End If
                                    SetStatus()
                                End If
                            End If
                        End If
                    End If
                Next

                If IsFindeAnser Then
                    TmrAnswer.Stop()
                    TmrAnswer.Enabled = False
                    MsgBox(ShowText)
                    WaitAnswerGUID = ""
                    Button1.Enabled = True
                    SetStatus()
                    ' Deleted without an existence check; if the file is gone, the exception lands
                    ' in the Catch below, where the timer, already stopped here, stays stopped.
                    FileSystem.DeleteFile(GlobalRSAFolder & "\WaitOffShop.txt")
                End If
            Catch ex As SystemException
                ' While the module is unreachable, this message appears again on the next tick
                ' after it is closed: the timer is held while the box is open.
                Dim Polling As Boolean = TmrAnswer.Enabled
                TmrAnswer.Stop()
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Ошибка!")
                ' The saved state is put back instead of True, so a timer stopped earlier in this
                ' tick, as after a failed delete, is not restarted.
                TmrAnswer.Enabled = Polling
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Online only. With no write-off wait file it copies the checked rows into form3_1's list,
    ''' hides this form and shows form3_1; with one, it offers to cancel the pending write-off.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If OfflineMode = False Then 'Если программа в онлайн-режиме, то можно запрашивать остатки

            If FileSystem.FileExists(WaitOffShop_txt) = False Then
                If LV.CheckedItems.Count Then
                    ' form3_1's list gets the same 20 columns as LV, with the quantity column
                    ' headed as count or decalitres.
                    form3_1.LV.Clear()
                    With form3_1.LV
                        .View = View.Details
                        .CheckBoxes = True 'Проверять самостоятельно!
                        .GridLines = True
                        .Columns.Add("Выбрать")
                        .Columns.Add("Название", 400)
                        .Columns.Add("Объём", 60)
                        .Columns.Add("Крепость", 60)
                        .Columns.Add("Количество/Декалитры", 140)
                        .Columns.Add("АлкоКод", 150)
                        .Columns.Add("Тип упаковки", 90)
                        .Columns.Add("Код продукта", 80)
                        .Columns.Add("Производитель", 200)
                        .Columns.Add("Производитель (полностью)", 200)
                        .Columns.Add("ИНН", 90)
                        .Columns.Add("КПП", 90)
                        .Columns.Add("FSRAR_ID", 100)
                        .Columns.Add("Код страны")
                        .Columns.Add("Код региона")
                        .Columns.Add("Полный адрес")
                        .Columns.Add("FSRAR_ID импортёра", 100)
                        .Columns.Add("ИНН импортёра")
                        .Columns.Add("Импортёр", 150)
                        .Columns.Add("Полный адрес", 500)
                        .FullRowSelect = True
                    End With

                    ' Rows are renumbered from 1 in checked order, not kept at their LV positions.
                    For i As Integer = 0 To LV.CheckedItems.Count - 1
                        Dim Lvi As ListViewItem = form3_1.LV.Items.Add(CStr(i + 1))

                        ' From here to the end of the method any runtime error, such as a row with
                        ' fewer than 20 cells, is skipped and execution goes on with the next
                        ' statement.
                        On Error Resume Next
                        For H As Integer = 1 To 19
                            ' Cells 1 to 19 are copied as text one to one, so form3_1 sees the
                            ' same indexes as LV.
                            Lvi.SubItems.Add(LV.CheckedItems.Item(i).SubItems(H).Text)
                        Next

                    Next
                    ' Hide keeps this form and its state alive; FormClosed does not fire.
                    Me.Hide()
                    form3_1.Show()
                Else
                    MsgBox("Отметьте необходимую продукцию", MsgBoxStyle.Information)
                End If
            Else
                If MsgBox(strCancelAndNewRequestWarning, MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.Critical, "Внимание!") = MsgBoxResult.Yes Then
                    ' Only the timer is turned off; WaitAnswerGUID keeps its value, but with the
                    ' file deleted Form3_Load will not resume the wait.
                    TmrAnswer.Enabled = False
                    Button1.Enabled = True
                    If FileSystem.FileExists(WaitOffShop_txt) Then FileSystem.DeleteFile(WaitOffShop_txt)

                    ' For strings Nothing equals "", so the test is true for any non-empty text
                    ' and false for an empty one; the caption is restored only if Form3_Load saved
                    ' it.
                    If DefTextButton1 <> "" Or DefTextButton1 <> Nothing Then
                        Button1.Text = DefTextButton1
                    End If
                    Button1.ForeColor = Color.Black

                    SetStatus()
                End If

            End If

        Else
            MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны. Перезапустите программу и подключитесь к УТМ в режиме ""Онлайн""", "Внимание!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Toggles between checking and unchecking every row; IsPressedChecked flips after each click
    ''' and the caption names the next action.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        If IsPressedChecked = False Then
            Try
                For I As Integer = 0 To LV.Items.Count - 1
                    LV.Items(I).Checked = True
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            Button4.Text = "Снять отметку со всех"
        Else
            Try
                For I As Integer = 0 To LV.Items.Count - 1
                    LV.Items(I).Checked = False
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            Button4.Text = "Отметить Всё"
        End If
        IsPressedChecked = Not IsPressedChecked
    End Sub

    ''' <summary>
    ''' Builds form3_1's list from an Excel report: finds header cells on sheet TDSheet, then for
    ''' each report row looks the code up in the saved stock file and adds the matching position
    ''' with the report's quantity. Offline it first asks whether to continue and lists no price;
    ''' online it also reads a Цена column into an extra cell at index 5, shifting later cells by
    ''' one.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click

        If OfflineMode = True Then
            ' Only Yes continues; No leaves both forms unchanged.
            If MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны, продолжить загрузку отчёта?", "Внимание!", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then

                Dim DataOk As Boolean = False

                Try
                    Dim DateTransfer As Date

                    '2. Справка тип О
                    Dim ost2 = "db\" & RSA & "-ost_reg2.xml"
                    Dim doc2 As New XmlDocument
                    ' The lookup needs the saved stock file; without it only the message at the
                    ' end of this branch is shown.
                    If FileSystem.FileExists(ost2) = True Then

                        'Change Form to "Work Mode"
                        SetStatus("Загрузка отчёта...")

                        OpenFileDialog1.Title = "Отчёт о продажах пива Calrorix"
                        OpenFileDialog1.Filter = "Файл Excel|*.xls"
                        OpenFileDialog1.AutoUpgradeEnabled = True
                        OpenFileDialog1.CheckFileExists = True
                        OpenFileDialog1.CheckPathExists = True
                        OpenFileDialog1.DefaultExt = "*.xls"
                        OpenFileDialog1.DereferenceLinks = True
                        OpenFileDialog1.Multiselect = False
                        ' FileName is cleared before the dialog, so a cancelled dialog leaves it
                        ' empty and the check below skips the import; the ShowDialog result itself
                        ' is not used.
                        OpenFileDialog1.FileName = ""

                        OpenFileDialog1.ShowDialog()

                        If OpenFileDialog1.FileName <> "" Then
                            If FileSystem.FileExists(OpenFileDialog1.FileName) = True Then
                                Dim dString As Date = Now()
                                Dim oExcelStrings As Object ' Приложение Excel\LibreOffice

                                Try 'Глобальный - так как время старта макроса не должно превышать 10 минут

                                    ' Index 0 holds the row and 1 the column in CellStartRows and
                                    ' CellStartCols, but CellStartColsEnd stores the column in 0
                                    ' and the row in 1.
                                    Dim CellStartCols(1) As Integer 'Ячейка, где начинается Объём тары Calrorix
                                    Dim CellStartRows(1) As Integer 'Ячейка, где начинается Кол-во тары Calrorix
                                    Dim CellStartColsEnd(1) As Integer 'Ячейка, где заканчиваются данные Calrorix

                                    Dim I As Integer
                                    Dim J As Integer

                                    ' If Excel cannot be started, CreateObject throws into the
                                    ' Catch below, whose cleanup then fails on the unset object
                                    ' and reaches the outer Catch.
                                    oExcelStrings = CreateObject("Excel.Application")
                                    'Excel Start
                                    oExcelStrings.screenupdating = False
                                    oExcelStrings.EnableEvents = False
                                    oExcelStrings.DisplayStatusBar = False
                                    oExcelStrings.DisplayAlerts = False
                                    oExcelStrings.Visible = False

                                    ' Opens the chosen workbook; the sheet is always addressed by
                                    ' the name TDSheet, so a file without that sheet fails into
                                    ' the Catch below.
                                    oExcelStrings.Workbooks.Open(OpenFileDialog1.FileName).Activate() 'Открываем необходимый файл и задействуем его

                                    'https://www.microsoft.com/ru-ru/download/details.aspx?id=13287
                                    'Если Лист не в первой книге, то вводим вместо 1... через worksheets необходимое наименование

                                    SetStatus("Поиск данных: алкокоды для списания...")
                                    'Поиск строки заголовка
                                    Dim IsFinded As Boolean = False
                                    ' Scans rows 1 to 1000 and columns 1 to 20 for a cell whose
                                    ' text is exactly КОД ЕГАИС; Exit For leaves only the column
                                    ' loop, so the flag stops the row loop. If no such cell exists
                                    ' both values stay 0, and reading column 0 later fails inside
                                    ' the list Try, which ends with the warning.
                                    For I = 1 To 1000 '' Для оптимизации кодов поиска буду применять циклы в заданных байнизах
                                        For J = 1 To 20
                                            If CStr(oExcelStrings.workbooks(1).worksheets("TDSheet").cells(I, J).value) = "КОД ЕГАИС" Then
                                                CellStartRows(0) = I ' и на всякий случай присваиваем переменной величину (можно потом использовать)
                                                CellStartRows(1) = J
                                                IsFinded = True
                                                Exit For
                                            End If
                                        Next
                                        If IsFinded Then
                                            Exit For
                                        End If
                                    Next

                                    SetStatus("Поиск данных: дата списания...")
                                    ' Находим дату, чтобы в названии формы указать дату выгрузки
                                    Try
                                        ' The date comes from column A of the row just below the
                                        ' header, e.g. a header on row 8 gives A9; a value that is
                                        ' not a date leaves form3_1's picker and title untouched.
                                        Dim VarDate = oExcelStrings.workbooks(1).worksheets("TDSheet").cells(CellStartRows(0) + 1, 1).value

                                        If IsDate(VarDate) Then
                                            DateTransfer = VarDate
                                            form3_1.DateTimePicker1.Value = DateTransfer
                                            form3_1.DateTimePicker1.Format = DateTimePickerFormat.Short
                                            form3_1.Text = "Списание с Торгового зала от   " & DateTransfer.ToString
                                        Else
                                            DateTransfer = Now()
                                        End If
                                    Catch ex As Exception
                                        'Если не будет найдена дата - оставляем текущую
                                    End Try


                                    SetStatus("Поиск данных: количество для списания...")
                                    'Поиск строки
                                    IsFinded = False
                                    ' Same scan for the Кол-во header; only its column is used, as
                                    ' the quantity column of every data row.
                                    For I = 1 To 1000 '' Для оптимизации кодов поиска буду применять циклы в заданных байнизах
                                        For J = 1 To 20
                                            If CStr(oExcelStrings.workbooks(1).worksheets("TDSheet").cells(I, J).value) = "Кол-во" Then
                                                CellStartCols(0) = I ' и на всякий случай присваиваем переменной величину (можно потом использовать)
                                                CellStartCols(1) = J
                                                IsFinded = True
                                                Exit For
                                            End If
                                        Next
                                        If IsFinded Then
                                            Exit For
                                        End If
                                    Next

                                    SetStatus("Поиск данных: конец данных...")
                                    'Данные в файле могут заканчиваться "Итого"
                                    IsFinded = False
                                    ' Finds the Итого cell that closes the data, storing its
                                    ' column first; the list loop checks that column for Итого on
                                    ' every row. If none is found the column stays 0 and the very
                                    ' first check fails into the list Catch.
                                    For I = 1 To 1000 '' Для оптимизации кодов поиска буду применять циклы в заданных байнизах
                                        For J = 1 To 20
                                            If CStr(oExcelStrings.workbooks(1).worksheets("TDSheet").cells(I, J).value) = "Итого" Then
                                                CellStartColsEnd(0) = J ' и на всякий случай присваиваем переменной величину (можно потом использовать)
                                                CellStartColsEnd(1) = I
                                                IsFinded = True
                                                Exit For
                                            End If
                                        Next
                                        If IsFinded Then
                                            Exit For
                                        End If
                                    Next

                                    SetStatus()
                                    ' In this branch form3_1's list gets LoadOst's 20 columns, so
                                    ' its cell indexes match LV's.
                                    form3_1.LV.Clear()
                                    With form3_1.LV
                                        .View = View.Details
                                        .CheckBoxes = True 'Проверять самостоятельно!
                                        .GridLines = True
                                        .Columns.Add("Выбрать")
                                        .Columns.Add("Название", 400)
                                        .Columns.Add("Объём", 60)
                                        .Columns.Add("Крепость", 60)
                                        .Columns.Add("Количество/Декалитры", 140)
                                        .Columns.Add("АлкоКод", 150)
                                        .Columns.Add("Тип упаковки", 90)
                                        .Columns.Add("Код продукта", 80)
                                        .Columns.Add("Производитель", 200)
                                        .Columns.Add("Производитель (полностью)", 200)
                                        .Columns.Add("ИНН", 90)
                                        .Columns.Add("КПП", 90)
                                        .Columns.Add("FSRAR_ID", 100)
                                        .Columns.Add("Код страны")
                                        .Columns.Add("Код региона")
                                        .Columns.Add("Полный адрес")
                                        .Columns.Add("FSRAR_ID импортёра", 100)
                                        .Columns.Add("ИНН импортёра")
                                        .Columns.Add("Импортёр", 150)
                                        .Columns.Add("Полный адрес", 500)
                                        .FullRowSelect = True
                                    End With

                                    Try
                                        Dim doc1 As New XmlDocument
                                        Dim CounterProducts = 0
                                        Dim code As Object
                                        Dim Count As Object
                                        ' Runs from the row after the header to row 1000 at most,
                                        ' stopping at the first row whose cell in the Итого column
                                        ' reads Итого. The comparison is late-bound, so a number
                                        ' in that column compared with the text raises an
                                        ' exception and ends the list there.
                                        For I = CellStartRows(0) + 1 To 1000 '' Для оптимизации кодов поиска буду применять циклы в заданных байнизах - От первой строки после подстановочной и до конца списка
                                            code = ""
                                            If oExcelStrings.workbooks(1).worksheets("TDSheet").cells(I, CellStartColsEnd(0)).value = "Итого" Then
                                                Exit For
                                            End If
                                            code = oExcelStrings.workbooks(1).worksheets("TDSheet").cells(I, CellStartRows(1)).value
                                            Count = oExcelStrings.workbooks(1).worksheets("TDSheet").cells(I, CellStartCols(1)).value

                                            ' An empty code cell compares equal to Nothing, so
                                            ' blank rows inside the data are skipped without a row
                                            ' or a warning.
                                            If code <> Nothing Then
                                                SetStatus(" Обработка: " & CounterProducts)
                                                ' The stock file is loaded again for each report
                                                ' row; the bound below is OSTATKI_Count_reg2 from
                                                ' the last LoadOst, which matches only while the
                                                ' file has not changed since.
                                                doc1.Load(ost2)

                                                Dim xRoot = doc1.GetElementsByTagName("rst:Products").Item(0)

                                                ' Positions are tried in file order and the first
                                                ' one whose alc code equals the report code is used.
                                                For Int_ost4 As Integer = 0 To OSTATKI_Count_reg2 - 1
                                                    Dim childNode2 As XmlNodeList
                                                    childNode2 = xRoot.ChildNodes.Item(Int_ost4).ChildNodes

                                                    Dim Quantity As String = ""
                                                    Dim FullName As String = ""
                                                    Dim AlkoCode As String = ""
                                                    Dim Capacity As String = ""
                                                    Dim AlcVolume As String = ""
                                                    Dim ProductVCode As String = ""
                                                    Dim UnitType As String = ""

                                                    Dim ClientRegId As String = ""
                                                    Dim INN As String = ""
                                                    Dim KPP As String = ""
                                                    Dim Country As String = ""
                                                    Dim RegionCode As String = ""
                                                    Dim ShortName_Producer As String = ""
                                                    Dim FullName_Producer As String = ""
                                                    Dim FullAdr As String = ""

                                                    Dim ClientRegId_Imp As String = ""
                                                    Dim INN_Imp As String = ""
                                                    Dim ShortName_Imp As String = ""
                                                    Dim FullAdr_Imp As String = ""

                                                    For Each childnode As XmlNode In childNode2
                                                        If childnode.Name = "rst:Quantity" Then
                                                            Quantity = childnode.InnerText
                                                        End If

                                                        If childnode.Name = "rst:Product" Then
                                                            For Each subnode As XmlNode In childnode
                                                                If subnode.Name = "pref:AlcCode" Then
                                                                    AlkoCode = subnode.InnerText
                                                                End If
                                                                If subnode.Name = "pref:FullName" Then
                                                                    FullName = subnode.InnerText
                                                                End If
                                                                If subnode.Name = "pref:Capacity" Then
                                                                    Capacity = subnode.InnerText
                                                                End If
                                                                If subnode.Name = "pref:AlcVolume" Then
                                                                    AlcVolume = subnode.InnerText
                                                                End If
                                                                If subnode.Name = "pref:ProductVCode" Then
                                                                    ProductVCode = subnode.InnerText
                                                                End If
                                                                If subnode.Name = "pref:UnitType" Then
                                                                    UnitType = subnode.InnerText
                                                                End If

                                                                If subnode.Name = "pref:Producer" Then
                                                                    For Each producerNode As XmlElement In subnode
                                                                        For Each elem As XmlElement In producerNode
                                                                            If elem.Name = "oref:ClientRegId" Then
                                                                                ClientRegId = elem.InnerText
                                                                            End If
                                                                            If elem.Name = "oref:INN" Then
                                                                                INN = elem.InnerText
                                                                            End If
                                                                            If elem.Name = "oref:KPP" Then
                                                                                KPP = elem.InnerText
                                                                            End If
                                                                            If elem.Name = "oref:FullName" Then
                                                                                FullName_Producer = elem.InnerText
                                                                            End If
                                                                            If elem.Name = "oref:ShortName" Then
                                                                                ShortName_Producer = elem.InnerText
                                                                            End If
                                                                            If elem.Name = "oref:address" Then
                                                                                For Each elem1 As XmlElement In elem
                                                                                    If elem1.Name = "oref:Country" Then
                                                                                        Country = elem1.InnerText
                                                                                    End If
                                                                                    If elem1.Name = "oref:RegionCode" Then
                                                                                        RegionCode = elem1.InnerText
                                                                                    End If
                                                                                    If elem1.Name = "oref:description" Then
                                                                                        FullAdr = elem1.InnerText
                                                                                    End If
                                                                                Next
                                                                            End If
                                                                        Next
                                                                    Next
                                                                End If

                                                                If subnode.Name = "pref:Importer" Then
                                                                    For Each elem As XmlElement In subnode
                                                                        If elem.Name = "oref:ClientRegId" Then
                                                                            ClientRegId_Imp = elem.InnerText
                                                                        End If
                                                                        If elem.Name = "oref:INN" Then
                                                                            INN_Imp = elem.InnerText
                                                                        End If
                                                                        If elem.Name = "oref:ShortName" Then
                                                                            ShortName_Imp = elem.InnerText
                                                                        End If
                                                                        If elem.Name = "oref:address" Then
                                                                            For Each elem1 As XmlElement In elem
                                                                                If elem1.Name = "oref:description" Then
                                                                                    FullAdr_Imp = elem1.InnerText
                                                                                End If
                                                                            Next
                                                                        End If
                                                                    Next
                                                                End If
                                                            Next
                                                        End If

                                                    Next

                                                    'RST mode
                                                    If code = AlkoCode Then 'AlcCode AlcVolume ProductVCode

                                                        ' The listed quantity is Count from the report, not
                                                        ' the stock quantity, and CounterProducts numbers
                                                        ' form3_1's rows from 1; Exit For stops the scan at
                                                        ' the first match.
                                                        CounterProducts += 1
                                                        With form3_1.LV.Items.Add(CStr(CounterProducts))
                                                            .SubItems.Add(FullName)
                                                            .SubItems.Add(Capacity)
                                                            .SubItems.Add(AlcVolume)
                                                            .SubItems.Add(Count)
                                                            .SubItems.Add(AlkoCode)
                                                            .SubItems.Add(UnitType)
                                                            .SubItems.Add(ProductVCode)
                                                            .SubItems.Add(ShortName_Producer)
                                                            .SubItems.Add(FullName_Producer)
                                                            .SubItems.Add(INN)
                                                            .SubItems.Add(KPP)
                                                            .SubItems.Add(ClientRegId)
                                                            .SubItems.Add(Country)
                                                            .SubItems.Add(RegionCode)
                                                            .SubItems.Add(FullAdr)
                                                            .SubItems.Add(ClientRegId_Imp)
                                                            .SubItems.Add(INN_Imp)
                                                            .SubItems.Add(ShortName_Imp)
                                                            .SubItems.Add(FullAdr_Imp)
                                                        End With
                                                        Exit For
                                                    End If

                                                    ' Reached only when the last position did not match,
                                                    ' since a match exits first: the code gets a
                                                    ' placeholder row named <пусто> and DataOk is set.
                                                    ' E.g. with three report rows and the second
                                                    ' unmatched, form3_1 shows rows 1, 2 <пусто> and 3,
                                                    ' and the warning follows.
                                                    If Int_ost4 = OSTATKI_Count_reg2 - 1 Then
                                                        CounterProducts += 1
                                                        form3_1.LV.Items.Add(CStr(CounterProducts)).SubItems.Add("<пусто>")
                                                        DataOk = True
                                                    End If

                                                Next 'For I = 0 To Ost.FORMS_COUNT - 1
                                            End If

                                        Next 'For I = CellStartRows(0) + 1 To 1000 - От первой строки после подстановочной и до конца списка
                                    Catch ex As Exception
                                        ' Ошибка перебора списка - может случиться, например если Количество тары будет не числом или Объём тары не будет стоять
                                        ' The list is incomplete: the warning below is shown and the write-off stays disabled.
                                        ErrorLogWrite(ex)
                                        DataOk = True
                                    End Try

                                    ' form3_1 is shown before Excel is closed, so the result is
                                    ' visible while the workbook is released.
                                    SetStatus()
                                    Me.Hide()
                                    form3_1.Show()

                                    ' The switched-off settings are restored before Quit because
                                    ' they belong to the Excel application, not to the workbook.
                                    oExcelStrings.screenupdating = True
                                    oExcelStrings.EnableEvents = True
                                    oExcelStrings.DisplayStatusBar = True
                                    oExcelStrings.DisplayAlerts = True
                                    oExcelStrings.Workbooks.Close() 'end excel file
                                    oExcelStrings.Quit()
                                    oExcelStrings = Nothing

                                    ' DataOk is True when at least one code had no match or the
                                    ' list loop failed; form3_1's Button1 is then disabled for
                                    ' this list.
                                    If DataOk = True Then
                                        MsgBox(" При загрузке не найдены один или несколько товарных позиций!" + vbNewLine + "Убедитесь что запрошенные остатки актуальны и повторите попытку")
                                        form3_1.Button1.Enabled = False
                                    End If
                                Catch ex As Exception
                                    ' Reached when opening the file or reading the sheet fails
                                    ' outside the list loop, e.g. no sheet named TDSheet; Excel is
                                    ' shut down the same way and the message shows the error with
                                    ' its stack trace.
                                    oExcelStrings.screenupdating = True
                                    oExcelStrings.EnableEvents = True
                                    oExcelStrings.DisplayStatusBar = True
                                    oExcelStrings.DisplayAlerts = True
                                    oExcelStrings.Workbooks.Close() 'end excel file
                                    oExcelStrings.Quit()
                                    oExcelStrings = Nothing
                                    MsgBox("Не вышло! :(" + vbNewLine + vbNewLine + vbNewLine + ex.Message + vbNewLine + vbNewLine + ex.StackTrace.ToString)
                                    SetStatus()
                                End Try
                            End If

                            ' Resets the title whether or not a file was chosen.
                            SetStatus()
                        End If
                    Else
                        MsgBox("Данные второго регистра остатков ЕГАИС не найдены!" + vbNewLine + vbNewLine + "Проверьте актуальность запрошенных остатков и повторите попытку")
                    End If

                Catch ex As Exception
                    ' Also catches a failed cleanup from the inner Catch, as when Excel could not
                    ' be started.
                    MsgBox("Возникла непредвиденная ошибка:" + vbNewLine + vbNewLine + ex.Message)
                End Try
            End If
        Else
            ' Online path: the same import without the confirmation, plus a price search; the
            ' differences are noted where they occur.
            Try
                Dim DataOk As Boolean = False

                Dim DateTransfer As Date

                '2. Справка тип О
                Dim ost2 = "db\" & RSA & "-ost_reg2.xml"
                Dim doc2 As New XmlDocument
                ' As offline, the saved stock file must exist first.
                If FileSystem.FileExists(ost2) = True Then

                    'Change Form to "Work Mode"
                    SetStatus("Загрузка отчёта...")

                    OpenFileDialog1.Title = "Отчёт о продажах пива Calrorix"
                    OpenFileDialog1.Filter = "Файл Excel|*.xls"
                    OpenFileDialog1.AutoUpgradeEnabled = True
                    OpenFileDialog1.CheckFileExists = True
                    OpenFileDialog1.CheckPathExists = True
                    OpenFileDialog1.DefaultExt = "*.xls"
                    OpenFileDialog1.DereferenceLinks = True
                    OpenFileDialog1.Multiselect = False
                    OpenFileDialog1.FileName = ""

                    OpenFileDialog1.ShowDialog()

                    If OpenFileDialog1.FileName <> "" Then
                        If FileSystem.FileExists(OpenFileDialog1.FileName) = True Then
                            Dim dString As Date = Now()
                            Dim oExcelStrings As Object ' Приложение Excel\LibreOffice

                            Try 'Глобальный - так как время старта макроса не должно превышать 10 минут

                                Dim CellStartCols(1) As Integer 'Ячейка, где начинается Объём тары Calrorix
                                Dim CellStartRows(1) As Integer 'Ячейка, где начинается Кол-во тары Calrorix
                                Dim CellStartColsEnd(1) As Integer 'Ячейка, где заканчиваются данные Calrorix

                                Dim I As Integer
                                Dim J As Integer

                                oExcelStrings = CreateObject("Excel.Application")
                                'Excel Start
                                oExcelStrings.screenupdating = False
                                oExcelStrings.EnableEvents = False
                                oExcelStrings.DisplayStatusBar = False
                                oExcelStrings.DisplayAlerts = False
                                oExcelStrings.Visible = False

                                oExcelStrings.Workbooks.Open(OpenFileDialog1.FileName).Activate() 'Открываем необходимый файл и задействуем его

                                'https://www.microsoft.com/ru-ru/download/details.aspx?id=13287
                                'Если Лист не в первой книге, то вводим вместо 1... через worksheets необходимое наименование

                                SetStatus("Поиск данных: алкокоды для списания...")
                                'Поиск строки заголовка
                                Dim IsFinded As Boolean = False
                                ' Header search as in the offline branch; a missing КОД ЕГАИС cell
                                ' leaves row and column at 0.
                                For I = 1 To 1000 '' Для оптимизации кодов поиска буду применять циклы в заданных байнизах
                                    For J = 1 To 20
                                        If CStr(oExcelStrings.workbooks(1).worksheets("TDSheet").cells(I, J).value) = "КОД ЕГАИС" Then
                                            CellStartRows(0) = I ' и на всякий случай присваиваем переменной величину (можно потом использовать)
                                            CellStartRows(1) = J
                                            IsFinded = True
                                            Exit For
                                        End If
                                    Next
                                    If IsFinded Then
                                        Exit For
                                    End If
                                Next

                                SetStatus("Поиск данных: дата списания...")
                                ' Находим дату, чтобы в названии формы указать дату выгрузки
                                Try
                                    Dim VarDate = oExcelStrings.workbooks(1).worksheets("TDSheet").cells(CellStartRows(0) + 1, 1).value

                                    If IsDate(VarDate) Then
                                        DateTransfer = VarDate
                                        form3_1.DateTimePicker1.Value = DateTransfer
                                        form3_1.DateTimePicker1.Format = DateTimePickerFormat.Short
                                        form3_1.Text = "Списание с Торгового зала от   " & DateTransfer.ToString
                                    Else
                                        DateTransfer = Now()
                                    End If
                                Catch ex As Exception
                                    'Если не будет найдена дата - оставляем текущую
                                End Try


                                SetStatus("Поиск данных: количество для списания...")
                                'Поиск строки
                                IsFinded = False
                                For I = 1 To 1000 '' Для оптимизации кодов поиска буду применять циклы в заданных байнизах
                                    For J = 1 To 20
                                        If CStr(oExcelStrings.workbooks(1).worksheets("TDSheet").cells(I, J).value) = "Кол-во" Then
                                            CellStartCols(0) = I ' и на всякий случай присваиваем переменной величину (можно потом использовать)
                                            CellStartCols(1) = J
                                            IsFinded = True
                                            Exit For
                                        End If
                                    Next
                                    If IsFinded Then
                                        Exit For
                                    End If
                                Next

                                SetStatus("Поиск данных: цены для списания...")
                                'Поиск строки
                                IsFinded = False
                                Dim CellStartCols_Price(1) As Integer  'Переопределение ячейки для Цены
                                ' The price header is searched only in rows 1 to 50, unlike the
                                ' other headers; if it is not there, CellStartCols_Price stays 0
                                ' and every price is written as 0.
                                For I = 1 To 50 '' Для оптимизации кодов поиска буду применять циклы в заданных байнизах
                                    For J = 1 To 20
                                        If CStr(oExcelStrings.workbooks(1).worksheets("TDSheet").cells(I, J).value) = "Цена" Then
                                            CellStartCols_Price(0) = I ' и на всякий случай присваиваем переменной величину (можно потом использовать)
                                            CellStartCols_Price(1) = J
                                            IsFinded = True
                                            Exit For
                                        End If
                                    Next
                                    If IsFinded Then
                                        Exit For
                                    End If
                                Next

                                SetStatus("Поиск данных: конец данных...")
                                'Данные в файле могут заканчиваться "Итого"
                                IsFinded = False
                                For I = 1 To 1000 '' Для оптимизации кодов поиска буду применять циклы в заданных байнизах
                                    For J = 1 To 20
                                        If CStr(oExcelStrings.workbooks(1).worksheets("TDSheet").cells(I, J).value) = "Итого" Then
                                            CellStartColsEnd(0) = J ' и на всякий случай присваиваем переменной величину (можно потом использовать)
                                            CellStartColsEnd(1) = I
                                            IsFinded = True
                                            Exit For
                                        End If
                                    Next
                                    If IsFinded Then
                                        Exit For
                                    End If
                                Next

                                SetStatus()
                                form3_1.LV.Clear()
                                With form3_1.LV
                                    .View = View.Details
                                    .CheckBoxes = True 'Проверять самостоятельно!
                                    .GridLines = True
                                    .Columns.Add("Выбрать")
                                    .Columns.Add("Название", 400)
                                    .Columns.Add("Объём", 60)
                                    .Columns.Add("Крепость", 60)
                                    .Columns.Add("Количество/Декалитры", 140)
                                    ' Extra price column at index 5: in this layout the alc code
                                    ' is at 6, the product code at 8 and the last cell at 20, one
                                    ' more than in the offline layout.
                                    .Columns.Add("Цена за единицу", 60)
                                    .Columns.Add("АлкоКод", 150)
                                    .Columns.Add("Тип упаковки", 90)
                                    .Columns.Add("Код продукта", 80)
                                    .Columns.Add("Производитель", 200)
                                    .Columns.Add("Производитель (полностью)", 200)
                                    .Columns.Add("ИНН", 90)
                                    .Columns.Add("КПП", 90)
                                    .Columns.Add("FSRAR_ID", 100)
                                    .Columns.Add("Код страны")
                                    .Columns.Add("Код региона")
                                    .Columns.Add("Полный адрес")
                                    .Columns.Add("FSRAR_ID импортёра", 100)
                                    .Columns.Add("ИНН импортёра")
                                    .Columns.Add("Импортёр", 150)
                                    .Columns.Add("Полный адрес", 500)
                                    .FullRowSelect = True
                                End With

                                Try
                                    Dim doc1 As New XmlDocument
                                    Dim CounterProducts = 0
                                    Dim code As Object
                                    Dim Count As Object
                                    Dim Price2 As Double
                                    ' Same row loop as offline, with the price read for each row
                                    ' as well.
                                    For I = CellStartRows(0) + 1 To 1000 '' Для оптимизации кодов поиска буду применять циклы в заданных байнизах - От первой строки после подстановочной и до конца списка
                                        code = ""
                                        If oExcelStrings.workbooks(1).worksheets("TDSheet").cells(I, CellStartColsEnd(0)).value = "Итого" Then
                                            Exit For
                                        End If
                                        code = oExcelStrings.workbooks(1).worksheets("TDSheet").cells(I, CellStartRows(1)).value
                                        Count = oExcelStrings.workbooks(1).worksheets("TDSheet").cells(I, CellStartCols(1)).value 'Количество тары для списания

                                        'Вот эти проверки - изумительны!
                                        If Not CellStartCols_Price(1) = Nothing Then
                                            ' CellStartCols_Price(1) = Nothing compares an Integer
                                            ' with 0, so the price is read only when the Цена
                                            ' header was found. The cell goes into a Double: an
                                            ' empty cell gives 0, and text that is not a number
                                            ' throws into the list Catch.
                                            Price2 = oExcelStrings.workbooks(1).worksheets("TDSheet").cells(I, CellStartCols_Price(1)).value 'Цена со вторым пересчётом с двумя копейками в конце
                                        Else
                                            Price2 = 0
                                        End If

                                        If code <> Nothing Then
                                            SetStatus(" Обработка: " & CounterProducts)
                                            ' Reloaded per report row, as offline.
                                            doc1.Load(ost2)

                                            Dim xRoot = doc1.GetElementsByTagName("rst:Products").Item(0)

                                            For Int_ost4 As Integer = 0 To OSTATKI_Count_reg2 - 1
                                                Dim childNode2 As XmlNodeList
                                                childNode2 = xRoot.ChildNodes.Item(Int_ost4).ChildNodes

                                                Dim Quantity As String = ""
                                                Dim FullName As String = ""
                                                Dim AlkoCode As String = ""
                                                Dim Capacity As String = ""
                                                Dim AlcVolume As String = ""
                                                Dim ProductVCode As String = ""
                                                Dim UnitType As String = ""

                                                Dim ClientRegId As String = ""
                                                Dim INN As String = ""
                                                Dim KPP As String = ""
                                                Dim Country As String = ""
                                                Dim RegionCode As String = ""
                                                Dim ShortName_Producer As String = ""
                                                Dim FullName_Producer As String = ""
                                                Dim FullAdr As String = ""

                                                Dim ClientRegId_Imp As String = ""
                                                Dim INN_Imp As String = ""
                                                Dim ShortName_Imp As String = ""
                                                Dim FullAdr_Imp As String = ""

                                                For Each childnode As XmlNode In childNode2
                                                    If childnode.Name = "rst:Quantity" Then
                                                        Quantity = childnode.InnerText
                                                    End If

                                                    If childnode.Name = "rst:Product" Then
                                                        For Each subnode As XmlNode In childnode
                                                            If subnode.Name = "pref:AlcCode" Then
                                                                AlkoCode = subnode.InnerText
                                                            End If
                                                            If subnode.Name = "pref:FullName" Then
                                                                FullName = subnode.InnerText
                                                            End If
                                                            If subnode.Name = "pref:Capacity" Then
                                                                Capacity = subnode.InnerText
                                                            End If
                                                            If subnode.Name = "pref:AlcVolume" Then
                                                                AlcVolume = subnode.InnerText
                                                            End If
                                                            If subnode.Name = "pref:ProductVCode" Then
                                                                ProductVCode = subnode.InnerText
                                                            End If
                                                            If subnode.Name = "pref:UnitType" Then
                                                                UnitType = subnode.InnerText
                                                            End If

                                                            If subnode.Name = "pref:Producer" Then
                                                                For Each producerNode As XmlElement In subnode
                                                                    For Each elem As XmlElement In producerNode
                                                                        If elem.Name = "oref:ClientRegId" Then
                                                                            ClientRegId = elem.InnerText
                                                                        End If
                                                                        If elem.Name = "oref:INN" Then
                                                                            INN = elem.InnerText
                                                                        End If
                                                                        If elem.Name = "oref:KPP" Then
                                                                            KPP = elem.InnerText
                                                                        End If
                                                                        If elem.Name = "oref:FullName" Then
                                                                            FullName_Producer = elem.InnerText
                                                                        End If
                                                                        If elem.Name = "oref:ShortName" Then
                                                                            ShortName_Producer = elem.InnerText
                                                                        End If
                                                                        If elem.Name = "oref:address" Then
                                                                            For Each elem1 As XmlElement In elem
                                                                                If elem1.Name = "oref:Country" Then
                                                                                    Country = elem1.InnerText
                                                                                End If
                                                                                If elem1.Name = "oref:RegionCode" Then
                                                                                    RegionCode = elem1.InnerText
                                                                                End If
                                                                                If elem1.Name = "oref:description" Then
                                                                                    FullAdr = elem1.InnerText
                                                                                End If
                                                                            Next
                                                                        End If
                                                                    Next
                                                                Next
                                                            End If

                                                            If subnode.Name = "pref:Importer" Then
                                                                For Each elem As XmlElement In subnode
                                                                    If elem.Name = "oref:ClientRegId" Then
                                                                        ClientRegId_Imp = elem.InnerText
                                                                    End If
                                                                    If elem.Name = "oref:INN" Then
                                                                        INN_Imp = elem.InnerText
                                                                    End If
                                                                    If elem.Name = "oref:ShortName" Then
                                                                        ShortName_Imp = elem.InnerText
                                                                    End If
                                                                    If elem.Name = "oref:address" Then
                                                                        For Each elem1 As XmlElement In elem
                                                                            If elem1.Name = "oref:description" Then
                                                                                FullAdr_Imp = elem1.InnerText
                                                                            End If
                                                                        Next
                                                                    End If
                                                                Next
                                                            End If
                                                        Next
                                                    End If

                                                Next

                                                'RST mode
                                                If code = AlkoCode Then 'AlcCode AlcVolume ProductVCode

                                                    ' Same match rule as offline; Price2 is inserted
                                                    ' right after the quantity.
                                                    CounterProducts += 1
                                                    With form3_1.LV.Items.Add(CStr(CounterProducts))
                                                        .SubItems.Add(FullName)
                                                        .SubItems.Add(Capacity)
                                                        .SubItems.Add(AlcVolume)
                                                        .SubItems.Add(Count)
                                                        ' The Double is turned into text with the current
                                                        ' culture, so 12.5 may show as 12,5.
                                                        .SubItems.Add(Price2)
                                                        .SubItems.Add(AlkoCode)
                                                        .SubItems.Add(UnitType)
                                                        .SubItems.Add(ProductVCode)
                                                        .SubItems.Add(ShortName_Producer)
                                                        .SubItems.Add(FullName_Producer)
                                                        .SubItems.Add(INN)
                                                        .SubItems.Add(KPP)
                                                        .SubItems.Add(ClientRegId)
                                                        .SubItems.Add(Country)
                                                        .SubItems.Add(RegionCode)
                                                        .SubItems.Add(FullAdr)
                                                        .SubItems.Add(ClientRegId_Imp)
                                                        .SubItems.Add(INN_Imp)
                                                        .SubItems.Add(ShortName_Imp)
                                                        .SubItems.Add(FullAdr_Imp)
                                                    End With
                                                    Exit For
                                                End If

                                                ' Unmatched code: placeholder row and DataOk,
                                                ' exactly as offline.
                                                If Int_ost4 = OSTATKI_Count_reg2 - 1 Then
                                                    CounterProducts += 1
                                                    form3_1.LV.Items.Add(CStr(CounterProducts)).SubItems.Add("<пусто>")
                                                    DataOk = True
                                                End If

                                            Next 'For I = 0 To Ost.FORMS_COUNT - 1
                                        End If

                                    Next 'For I = CellStartRows(0) + 1 To 1000 - От первой строки после подстановочной и до конца списка
                                Catch ex As Exception
                                    ' Ошибка перебора списка - может случиться, например если Количество тары будет не числом или Объём тары не будет стоять
                                    ' The list is incomplete: the warning below is shown and the write-off stays disabled.
                                    ErrorLogWrite(ex)
                                    DataOk = True
                                End Try


                                SetStatus()
                                Me.Hide()
                                form3_1.Show()

                                oExcelStrings.screenupdating = True
                                oExcelStrings.EnableEvents = True
                                oExcelStrings.DisplayStatusBar = True
                                oExcelStrings.DisplayAlerts = True
                                oExcelStrings.Workbooks.Close() 'end excel file
                                oExcelStrings.Quit()
                                oExcelStrings = Nothing

                                ' Disables form3_1's Button1 after any unmatched code or list
                                ' failure, as offline.
                                If DataOk = True Then
                                    MsgBox(" При загрузке не найдены один или несколько товарных позиций!" + vbNewLine + "Убедитесь что запрошенные остатки актуальны и повторите попытку")
                                    form3_1.Button1.Enabled = False
                                End If
                            Catch ex As Exception
                                oExcelStrings.screenupdating = True
                                oExcelStrings.EnableEvents = True
                                oExcelStrings.DisplayStatusBar = True
                                oExcelStrings.DisplayAlerts = True
                                oExcelStrings.Workbooks.Close() 'end excel file
                                oExcelStrings.Quit()
                                oExcelStrings = Nothing
                                MsgBox("Не вышло! :(" + vbNewLine + vbNewLine + vbNewLine + ex.Message + vbNewLine + vbNewLine + ex.StackTrace.ToString)
                                SetStatus()
                            End Try
                        End If

                        SetStatus()
                    End If
                Else
                    MsgBox("Данные второго регистра остатков ЕГАИС не найдены!" + vbNewLine + vbNewLine + "Проверьте актуальность запрошенных остатков и повторите попытку")
                End If

            Catch ex As Exception
                MsgBox("Возникла непредвиденная ошибка:" + vbNewLine + vbNewLine + ex.Message)
            End Try
        End If
    End Sub


    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Enter in the search box runs the same search as the button.
            searchButton_Click(Me, EventArgs.Empty) '"Эмулируем" клик по кнопке из кода
        End If
    End Sub


    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
    End Sub

    Private Sub TextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged
    End Sub

    Private Sub RadioButton2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton2.CheckedChanged
        If RadioButton2.Checked Then
            ' Right alignment goes with searching by the end of the code.
            TextBox1.TextAlign = HorizontalAlignment.Right
            TextBox1_TextChanged(Me, e) 'и генерируем текст - эмулируем ввод текста из кода
        End If
    End Sub

    Private Sub RadioButton1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton1.CheckedChanged
        If RadioButton1.Checked Then
            ' Left alignment goes with searching by the start of the code.
            TextBox1.TextAlign = HorizontalAlignment.Left
            TextBox1_TextChanged(Me, e) 'и генерируем текст - эмулируем ввод текста из кода
        End If
    End Sub


    Private Sub LV_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles LV.KeyPress

    End Sub

    ''' <summary>
    ''' Selects every row whose alc code, cell 5, starts with (RadioButton1) or ends with
    ''' (RadioButton2) the text in TextBox1; the previous selection is cleared first, several rows
    ''' may be selected, and the last match gets the focus. Empty text does nothing.
    ''' </summary>
    Private Sub searchButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles searchButton.Click
        Try
            ' Если ничего не ввели, то прерываем
            If TextBox1.Text = "" Then Exit Sub
            Dim MysratText As String = "" 'Текст начала строки (Будет сравниваться, имеет ли доскональное сходство от начала полного алкокода ввод)
            LV.SelectedIndices.Clear()
            For i% = 0 To LV.Items.Count - 1 '' Циклы продолжаются, пока не будет достигнуто количество строк.
                MysratText = LV.Items(i%).SubItems(5).Text 'Берём полный алкокод из списка
                If RadioButton1.Checked Then
                    ' Mid(s, 1, n) is the first n characters; a code shorter than the input is
                    ' returned whole and cannot match.
                    If Mid(MysratText, 1, TextBox1.Text.Length) = TextBox1.Text Then
                        LV.Items(i%).Focused = True
                        LV.Items(i%).Selected = True
                    End If
                End If

                If RadioButton2.Checked Then
                    ' e.g. input 123 selects every code ending in 123, whatever its length.
                    If Microsoft.VisualBasic.Right(MysratText, TextBox1.Text.Length) = TextBox1.Text Then
                        LV.Items(i%).Focused = True
                        LV.Items(i%).Selected = True
                    End If
                End If
            Next
            ' Focus moves to LV so the selected rows show as selected and the arrow keys work from
            ' the focused match.
            LV.Focus() 'Ставим фокус на ListView для возможности навигации
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Exports LV to .xlsx or .xls through saveExcelFile; an empty GetExcelVersion result stops the
    ''' export. Errors, including the one saveExcelFile passes back from SaveAs, are logged and
    ''' shown here.
    ''' </summary>
    Private Sub MicrosoftOfficeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MicrosoftOfficeToolStripMenuItem.Click
        Try
            If GetExcelVersion() = "" Then
                MsgBox("Не установлен пакет Microsoft Office, выгрузка невозможна", MsgBoxStyle.Critical, "Внимание!")
            Else
                Dim fDialog As New SaveFileDialog
                fDialog.Filter = "Файл Excel (*.xlsx)|*.xlsx|Файл Excel (*.xls)|*.xls"
                fDialog.Title = "Сохранить как файл Microsoft Excel "
                ' The suggested name is built from the title, which includes the data date when
                ' LoadOst added it.
                fDialog.FileName = ToAcceptedFileName(Text)
                If fDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then

                    If fDialog.FileName <> "" Then
                        saveExcelFile(fDialog.FileName)
                        MsgBox("Выгрузка завершена", MsgBoxStyle.OkOnly)
                        ' Clears the progress text saveExcelFile left in the title.
                        SetStatus()
                    End If

                End If
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
            MsgBox("Выгрузка выполнена с ошибками: " + vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Внимание!")
        End Try
    End Sub

    Private Sub OpenOfficeLibreOfficeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenOfficeLibreOfficeToolStripMenuItem.Click
        Try
            ' Either LibreOffice or OpenOffice reporting a version is enough to offer the .ods
            ' export.
            If GetLibreOfficeVersion() <> "" Or GetOpenOfficeVersion() <> "" Then
                Dim fDialog As New SaveFileDialog
                fDialog.Filter = "Файл OpenDocument Spreadsheet|*.ods"
                fDialog.Title = "Сохранить как файл OpenOffice/LibreOffice "
                fDialog.FileName = ToAcceptedFileName(Text)
                If fDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then

                    If fDialog.FileName <> "" Then
                        saveFreeOffice(fDialog.FileName)
                        MsgBox("Выгрузка завершена", MsgBoxStyle.OkOnly)
                        SetStatus()
                    End If

                End If
            Else
                MsgBox("Не установлен пакет OpenOffice или LibreOffice, выгрузка невозможна", MsgBoxStyle.Critical, "Внимание!")
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
            MsgBox("Выгрузка выполнена с ошибками: " + vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Внимание!")
        End Try
    End Sub

    ''' <summary>
    ''' A click on a new column sorts it ascending and a repeated click on the same column flips the
    ''' order; sortColumn starts at -1, so the first click is always ascending. Assigning a new
    ''' ListViewItemComparer with the column and order makes LV sort again at once.
    ''' </summary>
    Private Sub LV_ColumnClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles LV.ColumnClick
        ' Determine whether the column is the same as the last column clicked.
        If e.Column <> sortColumn Then
            ' Set the sort column to the new column.
            sortColumn = e.Column
            ' Set the sort order to ascending by default.
            LV.Sorting = System.Windows.Forms.SortOrder.Ascending
        Else
            ' Determine what the last sort order was and change it.
            If LV.Sorting = System.Windows.Forms.SortOrder.Ascending Then
                LV.Sorting = System.Windows.Forms.SortOrder.Descending
            Else
                LV.Sorting = System.Windows.Forms.SortOrder.Ascending
            End If
        End If
        ' Call the sort method to manually sort.
        LV.ListViewItemSorter = New ListViewItemComparer(e.Column, LV.Sorting)
    End Sub

    Private Sub Form3_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Dim childControl As Control
        childControl = GetChildAtPoint(e.Location)
        If Not childControl Is Nothing Then
            If childControl.Name = Button5.Name Then
                Dim toolTip1 As New ToolTip()
                ' A new ToolTip is made on each mouse move over Button5 and shows the note at the
                ' button's centre for 2000 ms.
                toolTip1.Show("Не реализовано", childControl, CInt(childControl.Width / 2), CInt(childControl.Height / 2), 2000)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works out which column was clicked by adding column widths from the left and stores it in
    ''' FocusedColumn for the cell-copy item; a right click then opens ContextMenuStrip2 at the
    ''' pointer. E.g. with widths 60, 400 and 60, a click at X = 500 passes 0-60 and 60-460 and
    ''' stops in 460-520, giving column 2.
    ''' </summary>
    Private Sub LV_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LV.MouseClick
        Dim iTest As Integer = 0
        Dim iTest2 As Integer = 0
        ' The loop bound is the cell count of the focused row. A click exactly on a boundary
        ' matches no column, so the loop ends with FocusedColumn equal to that count, one past the
        ' last cell.
        Dim I As Integer = LV.Items(LV.FocusedItem.Index).SubItems.Count

        For iTest2 = 0 To I - 1
            If e.X > iTest And e.X < LV.Columns(iTest2).Width + iTest Then
                Exit For
            Else
                iTest = iTest + LV.Columns(iTest2).Width
            End If
        Next
        FocusedColumn = iTest2
        If e.Button = Windows.Forms.MouseButtons.Right Then
            ContextMenuStrip2.Show(LV, New Point(e.X, e.Y))
        End If
    End Sub

    ''' <summary>
    ''' Copies the FocusedColumn cell of every selected row, one per line. The clipboard is set
    ''' after each row, so it ends holding all of them; with no selection it is left untouched, and
    ''' an out-of-range column shows the error box.
    ''' </summary>
    Private Sub КопироватьТекстЯчейкиToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles КопироватьТекстЯчейкиToolStripMenuItem.Click
        Dim ClipboardText As String = ""
        Try
            For i = 0 To LV.SelectedItems.Count - 1
                ClipboardText = ClipboardText & LV.Items(LV.SelectedIndices(i)).SubItems(FocusedColumn).Text & vbNewLine
                Clipboard.SetText(ClipboardText)
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибка копирования ячейки!")
        End Try
    End Sub

    ''' <summary>
    ''' Copies every selected row as title: value lines for cells 1 onwards, with a blank line
    ''' between rows; cell 0, the row number, is left out. With no selection the text is empty and
    ''' Clipboard.SetText raises ArgumentNullException.
    ''' </summary>
    Private Sub КопироватьТекстСтрокиToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles КопироватьТекстСтрокиToolStripMenuItem.Click
        Dim ClipboardText As String = ""
        For i = 0 To LV.SelectedItems.Count - 1
            For H = 1 To LV.SelectedItems.Item(i).SubItems.Count - 1
                ClipboardText = ClipboardText & LV.Columns(H).Text & ": " & LV.Items(LV.SelectedIndices(i)).SubItems(H).Text & vbNewLine
            Next
            ClipboardText = ClipboardText & vbNewLine
        Next
        Clipboard.SetText(ClipboardText)
    End Sub

    ''' <summary>
    ''' Online only. With no delivery wait file it copies the checked rows into form3_2's
    ''' single-select list, notes whether any quantity is negative, then hides this form and shows
    ''' form3_2; with one, it offers to cancel. With nothing checked, form3_2 opens with an empty
    ''' list.
    ''' </summary>
    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        If OfflineMode = False Then 'Если программа в онлайн-режиме, то можно запрашивать остатки
            If FileSystem.FileExists(WaitOnShop_txt) = False Then
                form3_2.LV.Clear()
                With form3_2.LV
                    .View = View.Details
                    .GridLines = True
                    .Columns.Add("Выбрать")
                    .Columns.Add("Название", 400)
                    .Columns.Add("Объём", 60)
                    .Columns.Add("Крепость", 60)
                    .Columns.Add("Количество/Декалитры", 140)
                    .Columns.Add("АлкоКод", 150)
                    .Columns.Add("Тип упаковки", 90)
                    .Columns.Add("Код продукта", 80)
                    .Columns.Add("Производитель", 200)
                    .Columns.Add("Производитель (полностью)", 200)
                    .Columns.Add("ИНН", 90)
                    .Columns.Add("КПП", 90)
                    .Columns.Add("FSRAR_ID", 100)
                    .Columns.Add("Код страны")
                    .Columns.Add("Код региона")
                    .Columns.Add("Полный адрес")
                    .Columns.Add("FSRAR_ID импортёра", 100)
                    .Columns.Add("ИНН импортёра")
                    .Columns.Add("Импортёр", 150)
                    .Columns.Add("Полный адрес", 500)
                    .FullRowSelect = True
                    .MultiSelect = False
                End With

                For i As Integer = 0 To LV.CheckedItems.Count - 1
                    Dim Lvi As ListViewItem = form3_2.LV.Items.Add(CStr(i + 1))
                    ' From here on any error in the copy, such as a missing cell, is skipped and
                    ' the next statement runs.
                    On Error Resume Next
                    ' A quantity starting with a minus sign, e.g. -3, sets
                    ' form3_2.isFindedNegativeOst; this form only ever sets it to True.
                    If Microsoft.VisualBasic.Left(LV.CheckedItems.Item(i).SubItems(4).Text, 1) = "-" Then
                        form3_2.isFindedNegativeOst = True
                    End If
                    ' Copies cells 1 to LV.Columns.Count - 1, i.e. 19 cells with LoadOst's layout,
                    ' so form3_2 sees LV's indexes.
                    For H As Integer = 1 To LV.Columns.Count - 1
                        Lvi.SubItems.Add(LV.CheckedItems.Item(i).SubItems(H).Text)
                    Next
                Next

                Me.Hide()
                form3_2.Show()
            Else
                If MsgBox(strCancelAndNewRequestWarning, MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.Critical, "Внимание!") = MsgBoxResult.Yes Then
                    TmrAnswer2.Enabled = False
                    Button1.Enabled = True
                    ' Deleting the file lets the next click open form3_2 again instead of this
                    ' prompt.
                    If FileSystem.FileExists(WaitOnShop_txt) Then FileSystem.DeleteFile(WaitOnShop_txt)
                    ' DefTextButton7 is only set in Form3_Load, when the file existed at load
                    ' time.
                    Button7.Text = DefTextButton7
                    Button7.ForeColor = Color.Black

                    SetStatus()
                End If
            End If
        Else
            MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны. Перезапустите программу и подключитесь к УТМ в режиме ""Онлайн""", "Внимание!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Same polling as TmrAnswer_Tick, for WaitAnswerGUID2. When the answer is found it also
    ''' restores Button7's caption and colour, and the wait file is deleted only if it exists.
    ''' </summary>
    Private Sub TmrAnswer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrAnswer2.Tick
        If OfflineMode = False Then 'Если программа в онлайн-режиме, то можно запрашивать остатки
            Dim OutXML As New XmlDocument
            Dim IsFindeAnser As Boolean = False
            Dim ShowText As String = ""
            Dim comments As String = ""
            Dim OperationComment As String = ""

            Try
                OutXML.Load(LocalHost + "/opt/out")
                Dim xRoot2 As XmlNodeList

                xRoot2 = OutXML.GetElementsByTagName("url")
                For I As Integer = 0 To xRoot2.Count - 1
                    If xRoot2.Item(I).Attributes.Count = 1 Then
                        If xRoot2.Item(I).Attributes.Item(0).Name = "replyId" Then
                            If xRoot2.Item(I).Attributes.Item(0).Value = WaitAnswerGUID2 Then
                                IsFindeAnser = True
                                Dim XMLAnswer As New XmlDocument 'Для последующей обработки ответов
                                If Get_XMLType(xRoot2.Item(I).InnerText) = "ns:Ticket" Then
                                    comments = GetAtrib_Single(xRoot2.Item(I).InnerText, "tc:Comments")
                                    OperationComment = GetAtrib_Single(xRoot2.Item(I).InnerText, "tc:OperationComment")

                                    If comments <> "" Then
                                        ShowText += comments + vbNewLine + vbNewLine
                                    End If

                                    If OperationComment <> "" Then
                                        ShowText += OperationComment + vbNewLine + vbNewLine
                                    End If

                                    If comments = "" And OperationComment = "" Then
                                        ShowText += "Незвестный результат по ссылке " + xRoot2.Item(I).InnerText + vbNewLine + vbNewLine
                                    End If
                                    SetStatus()
                                End If
                            End If
                        End If
                    End If
                Next

                If IsFindeAnser Then
                    TmrAnswer2.Stop()
                    TmrAnswer2.Enabled = False
                    MsgBox(ShowText)
                    WaitAnswerGUID2 = ""
                    Button7.Enabled = True
                    Button7.Text = DefTextButton7
                    Button7.ForeColor = Color.Black

                    SetStatus()
                    If FileSystem.FileExists(WaitOnShop_txt) Then FileSystem.DeleteFile(WaitOnShop_txt)
                End If
            Catch ex As SystemException
                ' The timer is held while the box is open, so boxes do not pile up.
                Dim Polling As Boolean = TmrAnswer2.Enabled
                TmrAnswer2.Stop()
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Ошибка!")
                ' Puts back the state saved before the message, so polling goes on after the box
                ' is closed if it was running.
                TmrAnswer2.Enabled = Polling
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Выгружает содержимое списка в файл OpenOffice/LibreOffice Calc (.ods)
    ''' </summary>
    Public Sub SaveFreeOffice(ByVal FileName As String)
        ' Called from the OpenOffice/LibreOffice menu item with the name from its save dialog; LV
        ' is passed as it stands, in its current sort order.
        FreeOffice.SaveListViewToOds(LV, FileName)
    End Sub

End Class
