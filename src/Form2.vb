' Shows the warehouse balance from the first EGAIS register in a checkable list, asks the UTM for
' a fresh balance, and moves checked positions to the second register. Both requests run
' asynchronously. A button handler sends the request and keeps the returned reply id in a field
' and in a wait file under GlobalRSAFolder. A timer then polls the UTM /opt/out listing until a
' url element carries that replyId. Form2_Load reads the wait files back, so a wait begun before a
' restart resumes. The sixteen list columns are filled in one fixed order, and To2, the
' forbidden-position check and the exports read them by index.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports ЕГАИС.Module1
Imports ЕГАИС.Module2
Imports ЕГАИС.FreeOffice
Imports ЕГАИС.ErrorLog

''' <summary>
''' Two timers carry the waiting state: tmrOst polls for the balance reply and TmrAnswer for the
''' transfer reply. Each wait ends either in its tick handler, when the reply is found, or in the
''' cancel branch of its button.
''' </summary>
Public Class Form2
    ''' <summary>
    ''' Mirrors the content of WaitOstatki.txt. tmrost_Tick compares it with the replyId attribute
    ''' of each url in the UTM output listing. It is set back to an empty string when the reply is
    ''' handled or the wait is cancelled.
    ''' </summary>
    Public ReplyID_OSTATKI As String = "" 'ID запроса остатков

    ''' <summary>
    ''' Set to the child-node count of rst:Products each time a balance document is loaded, and used
    ''' as the loop bound when the rows are rebuilt.
    ''' </summary>
    Public OSTATKI_Count As Integer = 0 'Количество позиций в остатках 
    ''' <summary>
    ''' Mirrors the content of WaitTo.txt. TmrAnswer_Tick compares it with each replyId to find the
    ''' answer to the transfer request.
    ''' </summary>
    Dim WaitAnswerGUID As String = "" 'Переменная принудительного ожидания ответа от УТМ при передаче в торговый зал продукции
    ''' <summary>
    ''' Flips after every Button1 click, so the next click does the opposite. Checking rows by hand
    ''' does not change it.
    ''' </summary>
    Dim IsPressedChecked As Boolean = False 'Переменная отметки всех
    ''' <summary>
    ''' The value -1 means no column has been sorted yet, so the first header click always sorts
    ''' ascending.
    ''' </summary>
    Private sortColumn As Integer = -1 'Переменная сортировки
    ''' <summary>
    ''' Assigned only when Form2_Load restores a pending balance wait; otherwise it stays Nothing.
    ''' That is why tmrost_Tick restores the caption only when it differs from "": in a VB string
    ''' comparison Nothing equals "".
    ''' </summary>
    Private DefTextButton2 As String 'Изначальный текст кнопки запроса текущих остатков
    ''' <summary>
    ''' Assigned both when Form2_Load restores a transfer wait and when Button4_Click starts a new
    ''' one. The cancel branch and TmrAnswer_Tick use it to put back the plain caption.
    ''' </summary>
    Private DefTextButton4 As String 'Изначальный текст кнопки передачи в торговый зал
    ''' <summary>
    ''' LV_MouseClick sets it on every click before the context menu opens. The cell-copy handler
    ''' then reads it as a sub-item index.
    ''' </summary>
    Dim FocusedColumn As Integer = -1 'Номер столбца на котором сфокусирован ListView. Определяется по координатам при нажатии правой кнопки мыши на форме

    ''' <summary>
    ''' Процедура, которая выполняется при закрытии формы
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Form2_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Brings the menu form back into view when this form closes.
        My.Forms.frmMenu.Show()

    End Sub


    ''' <summary>
    ''' Процедура, которая выполняется при открытии формы
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try

            ' Sets the base title first. LoadOst then appends the data date, and a restored wait
            ' below replaces the whole title with a waiting status.
            SetStatus()
            'Проверяем заведена ли папка entis\RSA\db
            If Not FileIO.FileSystem.DirectoryExists(GlobalRSAFolder) Then
                ' The wait files and the TransferTo.xml counter all live in this folder, so it has
                ' to exist before any of them is read or written.
                FileIO.FileSystem.CreateDirectory(GlobalRSAFolder)
            End If

            'Настраиваем внешний вид остатков
            With LV
                ' These columns are replaced at once, because LoadOst starts with LV.Clear. That
                ' call removes columns as well as items, and LoadOst then adds the same set again.
                ' Settings of the control itself, such as FullRowSelect here, survive the clear.
                .View = View.Details
                .CheckBoxes = True
                .GridLines = True
                .Columns.Add("Выбрать")
                .Columns.Add("Название", 400)
                .Columns.Add("Объём", 60)
                .Columns.Add("Крепость", 60)
                .Columns.Add("Количество", 70)
                .Columns.Add("АлкоКод", 150)
                .Columns.Add("Справка А", 150)
                .Columns.Add("Справка Б", 150)
                .Columns.Add("Код продукта")
                .Columns.Add("Производитель", 100)
                .Columns.Add("ИНН")
                .Columns.Add("КПП")
                .Columns.Add("FSRAR_ID")
                .Columns.Add("Код страны")
                .Columns.Add("Код региона")
                .Columns.Add("Полный адрес")


                .FullRowSelect = True
            End With

            ' Fills the list from the last saved balance file before any pending wait is checked,
            ' so the user sees the previous data while a new reply is awaited.
            LoadOst()


            'Проверяем наличие ответа по Остаткам
            If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitOstatki.txt") Then
                ' The file holds only the reply id that Button2_Click wrote. Reading it back
                ' resumes polling as if the request had just been sent.
                ReplyID_OSTATKI = FileIO.FileSystem.ReadAllText(GlobalRSAFolder & "\WaitOstatki.txt")
                SetStatus("Ожидание текущих остатков...")
                tmrOst.Enabled = True
                DefTextButton2 = Button2.Text
                ' The button stays enabled here, with a red caption offering to cancel. Because
                ' the wait file exists, the next click goes to the cancel branch of Button2_Click.
                Button2.Text = Button2.Text & " (" + strCancelAndNewRequest & ")"
                Dim Balloon2 As New ToolTip()
                Balloon2.SetToolTip(Button2, Button2.Text)
                Button2.ForeColor = Color.Red
                ' Checks once straight away instead of waiting for the first timer interval. If
                ' the reply is already in the UTM output, it is loaded and the wait ends during
                ' load.
                tmrost_Tick(Me, e)


            End If

            'Проверяем наличие ответа по Перемещению
            If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitTo.txt") Then
                ' Same resume logic for a transfer request sent in an earlier session. Here only
                ' the timer is started, with no immediate check.
                WaitAnswerGUID = FileIO.FileSystem.ReadAllText(GlobalRSAFolder & "\WaitTo.txt")
                DefTextButton4 = Button4.Text
                Button4.Text = Button4.Text & " (" + strCancelAndNewRequest + ")"
                Dim Balloon4 As New ToolTip()
                Balloon4.SetToolTip(Button4, Button4.Text)
                Button4.ForeColor = Color.Red
                TmrAnswer.Start()
                SetStatus("Ожидание перемещения...")

            End If
        Catch ex As Exception
            'ОБРАБАТЫВАЕМ ОШИБКУ.

            ErrorLogWrite(ex)
        End Try
    End Sub

    Private Sub Form2_Resize(sender As Object, e As EventArgs) Handles Me.Resize

    End Sub


    ''' <summary>
    ''' Процедура, которая выводит текст в заголовок программы
    ''' </summary>
    ''' <param name="msg">Текст статуса</param>
    ''' <remarks></remarks>
    Public Sub SetStatus(Optional ByVal msg As String = "")
        ' Example: SetStatus("Ожидание...") gives "Остатки на складе (Первый регистр ЕГАИС) -
        ' Ожидание...". With no argument the title becomes the base text alone, which also drops
        ' any date LoadOst appended.
        If msg <> "" Then
            Me.Text = "Остатки на складе (Первый регистр ЕГАИС) - " & msg
        Else
            Me.Text = "Остатки на складе (Первый регистр ЕГАИС)"
        End If
    End Sub

    ''' <summary>
    ''' Процедура, которая загружает в ListView данные по остаткам
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadOst()
        Try
            ' Clears columns together with items, which is why the whole column set is added again
            ' on every reload.
            LV.Clear()
            With LV
                .View = View.Details
                .CheckBoxes = True
                .GridLines = True
                .Columns.Add("Выбрать")
                .Columns.Add("Название", 400)
                .Columns.Add("Объём", 60)
                .Columns.Add("Крепость", 60)
                .Columns.Add("Количество", 70)
                .Columns.Add("АлкоКод", 150)
                .Columns.Add("Справка А", 150)
                .Columns.Add("Справка Б", 150)
                .Columns.Add("Код продукта")
                .Columns.Add("Производитель", 100)
                .Columns.Add("ИНН")
                .Columns.Add("КПП")
                .Columns.Add("FSRAR_ID")
                .Columns.Add("Код страны")
                .Columns.Add("Код региона")
                .Columns.Add("Полный адрес")

            End With

            Dim pathicofile As String
            ' The path is relative to the working directory and keyed by RSA, so each FSRAR id
            ' keeps its own last balance. tmrost_Tick overwrites this same file when a new balance
            ' arrives.
            pathicofile = "db\" & RSA & "-ost.xml"

            If FileIO.FileSystem.FileExists(pathicofile) Then
                ' Appends to whatever title SetStatus set just before, so the date follows that
                ' text.
                Me.Text = Me.Text & " - Данные от " & GetRestDate(PathCon(pathicofile))
                Dim xmlDocRes As New XmlDocument
                xmlDocRes.Load(pathicofile)

                ' Only the first rst:Products element is used. If the document has none, Item(0)
                ' gives Nothing and the next line throws. The Catch below logs that, leaving the
                ' list with its columns but no rows.
                Dim GetProductsNode As XmlNode = xmlDocRes.GetElementsByTagName("rst:Products").Item(0)
                OSTATKI_Count = GetProductsNode.ChildNodes.Count
                For i As Integer = 0 To OSTATKI_Count - 1
                    ' Each child of rst:Products is one stock position. Its children are matched
                    ' by name, so their order inside a position does not matter. A missing element
                    ' leaves its field as an empty string.
                    Dim NodeList = GetProductsNode.ChildNodes().Item(i).ChildNodes
                    Dim Kolvo As String = ""
                    Dim KodeA As String = ""
                    Dim KodeB As String = ""
                    Dim ExportName As String = ""
                    Dim AlkoKode As String = ""
                    Dim Capacti As String = ""
                    Dim Obem As String = ""
                    Dim Product_Vcode As String = ""
                    Dim RegID As String = ""
                    Dim INN As String = ""
                    Dim KPP As String = ""
                    Dim RegionCode As String = ""
                    Dim Country As String = ""
                    Dim ShortName As String = ""
                    Dim Adres As String = ""
                    For Each ChildNode As XmlNode In NodeList
                        If ChildNode.Name = "rst:Quantity" Then
                            Kolvo = ChildNode.InnerText
                        End If
                        ' The form A reference may come under either of two element names, and the
                        ' form B reference likewise. Whichever one is present fills the same
                        ' column.
                        If ChildNode.Name = "rst:InformARegId" Or ChildNode.Name = "rst:InformF1RegId" Then
                            KodeA = ChildNode.InnerText
                        End If

                        If ChildNode.Name = "rst:InformBRegId" Or ChildNode.Name = "rst:InformF2RegId" Then
                            KodeB = ChildNode.InnerText
                        End If

                        If ChildNode.Name = "rst:Product" Then
                            ' Product fields are read from the direct children of rst:Product.
                            ' Producer data sits one or two levels deeper and gets its own descent
                            ' below.
                            For Each ProductField As XmlNode In ChildNode
                                If ProductField.Name = "pref:AlcCode" Then
                                    AlkoKode = ProductField.InnerText
                                End If
                                If ProductField.Name = "pref:FullName" Then
                                    ExportName = ProductField.InnerText
                                End If
                                If ProductField.Name = "pref:Capacity" Then
                                    Capacti = ProductField.InnerText
                                End If
                                If ProductField.Name = "pref:AlcVolume" Then
                                    Obem = ProductField.InnerText
                                End If
                                If ProductField.Name = "pref:ProductVCode" Then
                                    Product_Vcode = ProductField.InnerText
                                End If
                                If ProductField.Name = "pref:Producer" Then
                                    ' First pass over the producer: fields nested inside an
                                    ' oref:UL child element.
                                    For Each ProducerNode As XmlElement In ProductField
                                        If ProducerNode.Name = "oref:UL" Then
                                            For Each ULNode As XmlElement In ProducerNode
                                                If ULNode.Name = "oref:ClientRegId" Then
                                                    RegID = ULNode.InnerText
                                                End If
                                                If ULNode.Name = "oref:INN" Then
                                                    INN = ULNode.InnerText
                                                End If
                                                If ULNode.Name = "oref:KPP" Then
                                                    KPP = ULNode.InnerText
                                                End If
                                                If ULNode.Name = "oref:ShortName" Then
                                                    ShortName = ULNode.InnerText
                                                End If
                                                If ULNode.Name = "oref:address" Then
                                                    ' The address sits one level deeper. Only country,
                                                    ' region code and the free-text description are
                                                    ' taken from it.
                                                    For Each AdressNode As XmlElement In ULNode
                                                        If AdressNode.Name = "oref:Country" Then
                                                            Country = AdressNode.InnerText
                                                        End If
                                                        If AdressNode.Name = "oref:RegionCode" Then
                                                            RegionCode = AdressNode.InnerText
                                                        End If
                                                        If AdressNode.Name = "oref:description" Then
                                                            Adres = AdressNode.InnerText
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next
                                    ' Second pass over the same children, for producers whose
                                    ' fields stand directly under pref:Producer. An oref:UL child
                                    ' matches none of these names, so this pass leaves the first
                                    ' pass's values alone. Where both layouts occur, the direct
                                    ' children, read last, win.
                                    For Each ProducerNode As XmlElement In ProductField
                                        If ProducerNode.Name = "oref:ClientRegId" Then
                                            RegID = ProducerNode.InnerText
                                        End If
                                        If ProducerNode.Name = "oref:INN" Then
                                            INN = ProducerNode.InnerText
                                        End If
                                        If ProducerNode.Name = "oref:KPP" Then
                                            KPP = ProducerNode.InnerText
                                        End If
                                        If ProducerNode.Name = "oref:ShortName" Then
                                            ShortName = ProducerNode.InnerText
                                        End If
                                        If ProducerNode.Name = "oref:address" Then
                                            For Each AdressNode As XmlElement In ProducerNode
                                                If AdressNode.Name = "oref:Country" Then
                                                    Country = AdressNode.InnerText
                                                End If
                                                If AdressNode.Name = "oref:RegionCode" Then
                                                    RegionCode = AdressNode.InnerText
                                                End If
                                                If AdressNode.Name = "oref:description" Then
                                                    Adres = AdressNode.InnerText
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next
                    ' The row text is the position's 1-based number in the file. Sub-item k sits
                    ' under column k: 5 is the alc code, 7 the form B reference and 4 the
                    ' quantity. To2, TmrAnswer_Tick and the exports read the cells by these
                    ' indexes.
                    With LV.Items.Add(i + 1)
                        .SubItems.Add(ExportName)
                        ' The pref:Capacity value goes under the Объём column, and pref:AlcVolume
                        ' under Крепость on the next line.
                        .SubItems.Add(Capacti)
                        .SubItems.Add(Obem)
                        .SubItems.Add(Kolvo)
                        .SubItems.Add(AlkoKode)
                        .SubItems.Add(KodeA)
                        .SubItems.Add(KodeB)
                        .SubItems.Add(Product_Vcode)
                        .SubItems.Add(ShortName)
                        .SubItems.Add(INN)
                        .SubItems.Add(KPP)
                        .SubItems.Add(RegID)
                        .SubItems.Add(Country)
                        .SubItems.Add(RegionCode)
                        .SubItems.Add(Adres)
                    End With

                Next
            End If

        Catch ex As Exception
            'ОБРАБАТЫВАЕМ ОШИБКУ.

            ErrorLogWrite(ex)

        End Try
    End Sub


    ''' <summary>
    ''' Процедура, которая запрашивает и выводит текущие остатки из УТМ.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' In offline mode no request is built at all; only the warning below is shown.
        If Not Module1.OfflineMode Then

            ' The wait file, not the field, decides between sending a new request and cancelling
            ' the pending one. That way the choice survives a restart.
            If Not FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitOstatki.txt") Then
                Try

                    SetStatus("Обработка запроса...")
                    ' The list is emptied before the request goes out. On failure, LoadOst below
                    ' restores the saved data; on success, rows reappear only when tmrost_Tick
                    ' finds the reply.
                    LV.Clear()
                    'Настраиваем внешний вид остатков
                    With LV
                        .View = View.Details
                        .CheckBoxes = True
                        .GridLines = True
                        .Columns.Add("Выбрать")
                        .Columns.Add("Название", 400)
                        .Columns.Add("Объём", 60)
                        .Columns.Add("Крепость", 60)
                        .Columns.Add("Количество", 70)
                        .Columns.Add("АлкоКод", 150)
                        .Columns.Add("Справка А", 150)
                        .Columns.Add("Справка Б", 150)
                        .Columns.Add("Код продукта")
                        .Columns.Add("Производитель", 100)
                        .Columns.Add("ИНН")
                        .Columns.Add("КПП")
                        .Columns.Add("FSRAR_ID")
                        .Columns.Add("Код страны")
                        .Columns.Add("Код региона")
                        .Columns.Add("Полный адрес")

                        .FullRowSelect = True
                    End With

                    'Получаем ответ от запроса остатков
                    Dim ResultOst As String = Ostatki(LocalHost)

                    ' Ostatki returns either a reply id, an empty string, or text starting with
                    ' "error". Mid(..., 1, 5) tests the first five characters, so "error: ..."
                    ' takes this branch, and the raw text is shown to the user.
                    If ResultOst = "" Or Mid(ResultOst, 1, 5) = "error" Then
                        MsgBox(ResultOst)
                        Button2.Enabled = True
                        tmrOst.Stop()
                        SetStatus()
                        LoadOst()
                    Else
                        ReplyID_OSTATKI = ResultOst
                        ' Persisting the id lets Form2_Load resume the wait after a restart.
                        ' Passing False overwrites any earlier content of the file.
                        FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\WaitOstatki.txt", ReplyID_OSTATKI, False)
                        ' Stays disabled until tmrost_Tick handles the reply, so this session
                        ' cannot send a second balance request meanwhile.
                        Button2.Enabled = False
                        tmrOst.Start()
                        SetStatus("Ожидание текущих остатков...")
                    End If

                Catch ex As Exception
                    'ОБРАБАТЫВАЕМ ОШИБКУ.

                    ErrorLogWrite(ex)


                End Try
            Else
                'Спрашиваем подверждение для сброса ожидания текущих остатков
                If MsgBox(strCancelAndNewRequestWarning, MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Question + MsgBoxStyle.Critical, "Внимание!") = MsgBoxResult.No Then
                    Exit Sub
                End If
                ' Cancelling stops polling, forgets the id and deletes the wait file. The tick
                ' handler then no longer looks for that reply, and the next click sends a fresh
                ' request.
                tmrOst.Stop()
                tmrOst.Enabled = False
                ReplyID_OSTATKI = ""
                Button2.Enabled = True
                If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitOstatki.txt") Then
                    FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\WaitOstatki.txt")
                End If
                Button2.Text = DefTextButton2
                Button2.ForeColor = Color.Black


                SetStatus()
            End If
        Else
            'Запросы в оффлайн-режиме невозможны
            MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны. Перезапустите программу и подключитесь к УТМ в режиме ""Онлайн""", "Внимание!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Что делать при приходе ответа от остатков.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub tmrost_Tick(sender As Object, e As EventArgs) Handles tmrOst.Tick
        Dim xmlOut As New Xml.XmlDocument
        Try
            ' Reads the UTM output listing. Each url element there names one incoming document,
            ' and its replyId attribute ties it to the request that produced it.
            xmlOut.Load(LocalHost & "/opt/out")
            Dim strLinks1 = xmlOut.GetElementsByTagName("url")

            For i As Integer = 0 To strLinks1.Count - 1
                ' Only url elements with exactly one attribute, named replyId, are considered; url
                ' elements of any other shape are skipped.
                If strLinks1.Item(i).Attributes.Count = 1 Then
                    If strLinks1.Item(i).Attributes.Item(0).Name = "replyId" Then
                        If strLinks1.Item(i).Attributes.Item(0).Value = ReplyID_OSTATKI Then

                            Dim xmlDocRes As New XmlDocument

                            ' Get_XMLType reports the root type of the document at the url. A
                            ' ticket means the UTM answered with a receipt instead of a balance,
                            ' which the Else branch reports.
                            If Not Get_XMLType(strLinks1.Item(i).InnerText) = "ns:Ticket" Then
                                xmlDocRes.Load(strLinks1.Item(i).InnerText)
                                ' Overwrites the balance file that LoadOst reads, so the new data
                                ' is also what the form shows the next time it opens.
                                xmlDocRes.Save("db\" & RSA & "-ost.xml")
                                Try
                                    ' A failure while archiving is swallowed, so it cannot stop
                                    ' the list from being refreshed.
                                    If Not FileIO.FileSystem.DirectoryExists("db\Archived Balances\" & RSA) Then
                                        FileIO.FileSystem.CreateDirectory("db\Archived Balances\" & RSA)
                                    End If
                                    ' The archive name is the date from GetDateTire plus the hour,
                                    ' minute and second, without zero padding. For example, a time
                                    ' of 9:05:07 gives the suffix _9_5_7.
                                    xmlDocRes.Save("db\Archived Balances\" & RSA & "\" & RSA & "-ost-" & GetDateTire() & "_" + Date.Now.Hour.ToString + "_" + Date.Now.Minute.ToString + "_" + Date.Now.Second.ToString + ".xml")
                                Catch ex As Exception
                                End Try
                                Dim GetProductsNode As XmlNode = xmlDocRes.GetElementsByTagName("rst:Products").Item(0)

                                OSTATKI_Count = GetProductsNode.ChildNodes.Count
                                ' Only the items are cleared, so the columns built earlier stay in
                                ' place.
                                LV.Items.Clear()
                                For j As Integer = 0 To OSTATKI_Count - 1
                                    Dim NodeList = GetProductsNode.ChildNodes().Item(j).ChildNodes
                                    Dim Kolvo As String = ""
                                    Dim KodeA As String = ""
                                    Dim KodeB As String = ""
                                    Dim ExportName As String = ""
                                    Dim AlkoKode As String = ""
                                    Dim Capacti As String = ""
                                    Dim Obem As String = ""
                                    Dim Product_Vcode As String = ""
                                    Dim RegID As String = ""
                                    Dim INN As String = ""
                                    Dim KPP As String = ""
                                    Dim RegionCode As String = ""
                                    Dim Country As String = ""
                                    Dim ShortName As String = ""
                                    Dim Adres As String = ""

                                    For Each ChildNode As XmlNode In NodeList
                                        If ChildNode.Name = "rst:Quantity" Then
                                            Kolvo = ChildNode.InnerText
                                        End If
                                        If ChildNode.Name = "rst:InformARegId" Or ChildNode.Name = "rst:InformF1RegId" Then
                                            KodeA = ChildNode.InnerText
                                        End If

                                        If ChildNode.Name = "rst:InformBRegId" Or ChildNode.Name = "rst:InformF2RegId" Then
                                            KodeB = ChildNode.InnerText
                                        End If
                                        If ChildNode.Name = "rst:Product" Then
                                            For Each ProductField As XmlNode In ChildNode
                                                If ProductField.Name = "pref:AlcCode" Then
                                                    AlkoKode = ProductField.InnerText
                                                End If
                                                If ProductField.Name = "pref:FullName" Then
                                                    ExportName = ProductField.InnerText
                                                End If
                                                If ProductField.Name = "pref:Capacity" Then
                                                    Capacti = ProductField.InnerText
                                                End If
                                                If ProductField.Name = "pref:AlcVolume" Then
                                                    Obem = ProductField.InnerText
                                                End If
                                                If ProductField.Name = "pref:ProductVCode" Then
                                                    Product_Vcode = ProductField.InnerText
                                                End If
                                                If ProductField.Name = "pref:Producer" Then
                                                    ' The producer's fields stand under oref:UL in the newer format.
                                                    For Each ProducerNode As XmlElement In If(ProductField("oref:UL"), ProductField)
                                                        If ProducerNode.Name = "oref:ClientRegId" Then
                                                            RegID = ProducerNode.InnerText
                                                        End If
                                                        If ProducerNode.Name = "oref:INN" Then
                                                            INN = ProducerNode.InnerText
                                                        End If
                                                        If ProducerNode.Name = "oref:KPP" Then
                                                            KPP = ProducerNode.InnerText
                                                        End If
                                                        If ProducerNode.Name = "oref:ShortName" Then
                                                            ShortName = ProducerNode.InnerText
                                                        End If
                                                        If ProducerNode.Name = "oref:address" Then
                                                            For Each AdressNode As XmlElement In ProducerNode
                                                                If AdressNode.Name = "oref:Country" Then
                                                                    Country = AdressNode.InnerText
                                                                End If
                                                                If AdressNode.Name = "oref:RegionCode" Then
                                                                    RegionCode = AdressNode.InnerText
                                                                End If
                                                                If AdressNode.Name = "oref:description" Then
                                                                    Adres = AdressNode.InnerText
                                                                End If
                                                            Next
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next
                                    With LV.Items.Add(j + 1)
                                        .SubItems.Add(ExportName)
                                        .SubItems.Add(Capacti)
                                        .SubItems.Add(Obem)
                                        .SubItems.Add(Kolvo)
                                        .SubItems.Add(AlkoKode)
                                        .SubItems.Add(KodeA)
                                        .SubItems.Add(KodeB)
                                        .SubItems.Add(Product_Vcode)
                                        .SubItems.Add(ShortName)
                                        .SubItems.Add(INN)
                                        .SubItems.Add(KPP)
                                        .SubItems.Add(RegID)
                                        .SubItems.Add(Country)
                                        .SubItems.Add(RegionCode)
                                        .SubItems.Add(Adres)
                                    End With

                                Next


                                ' Ends the wait: stops the timer, re-enables the button, clears
                                ' the id and resets the title. The ticket branch below performs
                                ' the same reset.
                                tmrOst.Stop()
                                Button2.Enabled = True
                                ' A wait restored at load had the cancel hint added to the caption.
                                If DefTextButton2 <> "" Then Button2.Text = DefTextButton2
                                Button2.ForeColor = Color.Black
                                tmrOst.Enabled = False
                                ReplyID_OSTATKI = ""

                                SetStatus()
                                ' Deleting the wait file ends the persisted wait, so the next
                                ' Button2 click sends a new request instead of offering to cancel.
                                If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitOstatki.txt") Then
                                    MsgBox("Остатки последнего запроса успешно загружены")
                                    FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\WaitOstatki.txt")
                                End If
                            Else
                                ' A ticket reply carries its explanation in tc:Comments and/or
                                ' tc:OperationComment. Each one present is added, followed by a
                                ' blank line. If both are empty, the url itself is reported.
                                Dim tc_comment As String = GetAtrib_Single(strLinks1.Item(i).InnerText, "tc:Comments")
                                Dim tc_OperationComment As String = GetAtrib_Single(strLinks1.Item(i).InnerText, "tc:OperationComment")
                                Dim strerrtmp As String = ""
                                If Not tc_comment = "" Then strerrtmp = strerrtmp & tc_comment & vbNewLine & vbNewLine
                                If Not tc_OperationComment = "" Then strerrtmp = strerrtmp & tc_OperationComment & vbNewLine & vbNewLine
                                If tc_comment = "" And tc_OperationComment = "" Then strerrtmp = strerrtmp & "Незвестный результат по ссылке " & strLinks1.Item(i).InnerText & vbNewLine & vbNewLine

                                Button2.Enabled = True
                                If DefTextButton2 <> "" Then Button2.Text = DefTextButton2
                                Button2.ForeColor = Color.Black
                                tmrOst.Enabled = False
                                ReplyID_OSTATKI = ""
                                SetStatus()
                                tmrOst.Stop()
                                ' The buttons, timer and title are already reset before this
                                ' message box appears, so the form is back in its idle state while
                                ' the user reads it.
                                MsgBox(strerrtmp)
                                If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitOstatki.txt") Then
                                    FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\WaitOstatki.txt")
                                End If
                            End If

                        End If
                    End If
                End If


            Next
        Catch ex As SystemException
            'ОБРАБАТЫВАЕМ ОШИБКУ.

            ErrorLogWrite(ex)
        End Try
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Opens the export menu just below the button.
        ContextMenuStrip1.Show(Button3, 0, Button3.Height)
    End Sub


    ''' <summary>
    ''' Процедура, которая сохраняет содержимое ListView в файл Excel
    ''' </summary>
    ''' <param name="FileName">Полный путь к выходному файлу Excel, включая имяфайла.xls(x) (например: C:\MyFiles\File.xlsx)</param>
    ''' <remarks></remarks>
    Public Sub SaveExcelFile(ByVal FileName As String)
        ' Excel is driven through late-bound COM, so every member call below is resolved at run
        ' time. If Excel cannot be created, the first of these calls throws.
        Dim x As Object
        x = CreateObject("Excel.Application")
        x.screenupdating = True
        x.Visible = False
        Dim ab = x.workbooks.add
        ' Row 1 receives the column headers in bold; data starts at row 2.
        For i As Integer = 0 To LV.Columns.Count - 1
            x.workbooks(1).worksheets(1).cells(1, i + 1).value = LV.Columns(i).Text 'значение x строка y столбец
            x.workbooks(1).worksheets(1).cells(1, i + 1).Font.Bold = True
        Next
        ' Autofits only columns A to I, the first nine.
        x.workbooks(1).worksheets(1).Columns("A:I").EntireColumn.AutoFit()
        ' List item j-1 goes to sheet row j+1, which skips the header row. For example, the first
        ' item fills row 2.
        For j As Integer = 1 To LV.Items.Count
            ' Lets the form repaint, so the title can show export progress during a long run.
            Application.DoEvents()
            SetStatus("Выгрузка в " & FileName & " - " & j & " из " & LV.Items.Count)
            x.workbooks(1).worksheets(1).Columns.range("B" + (j + 1).ToString + ":P" + j.ToString).NumberFormatLocal = "@"
            ' Every row built in this form has sixteen sub-items, the row text plus fifteen added
            ' values, so indexes 0 to 15 always exist. Each one fills the sheet column numbered
            ' one higher.
            x.workbooks(1).worksheets(1).cells(j + 1, 1).value = LV.Items(j - 1).SubItems(0).Text
            x.workbooks(1).worksheets(1).cells(j + 1, 2).value = LV.Items(j - 1).SubItems(1).Text
            x.workbooks(1).worksheets(1).cells(j + 1, 3).value = LV.Items(j - 1).SubItems(2).Text
            x.workbooks(1).worksheets(1).cells(j + 1, 4).value = LV.Items(j - 1).SubItems(3).Text
            x.workbooks(1).worksheets(1).cells(j + 1, 5).value = LV.Items(j - 1).SubItems(4).Text
            x.workbooks(1).worksheets(1).cells(j + 1, 6).value = LV.Items(j - 1).SubItems(5).Text
            x.workbooks(1).worksheets(1).cells(j + 1, 7).value = LV.Items(j - 1).SubItems(6).Text
            x.workbooks(1).worksheets(1).cells(j + 1, 8).value = LV.Items(j - 1).SubItems(7).Text
            x.workbooks(1).worksheets(1).cells(j + 1, 9).value = LV.Items(j - 1).SubItems(8).Text
            x.workbooks(1).worksheets(1).cells(j + 1, 10).value = LV.Items(j - 1).SubItems(9).Text
            x.workbooks(1).worksheets(1).cells(j + 1, 11).value = LV.Items(j - 1).SubItems(10).Text
            x.workbooks(1).worksheets(1).cells(j + 1, 12).value = LV.Items(j - 1).SubItems(11).Text
            x.workbooks(1).worksheets(1).cells(j + 1, 13).value = LV.Items(j - 1).SubItems(12).Text
            x.workbooks(1).worksheets(1).cells(j + 1, 14).value = LV.Items(j - 1).SubItems(13).Text
            x.workbooks(1).worksheets(1).cells(j + 1, 15).value = LV.Items(j - 1).SubItems(14).Text
            x.workbooks(1).worksheets(1).cells(j + 1, 16).value = LV.Items(j - 1).SubItems(15).Text

        Next
        Try
            ' With alerts off, Excel does not ask whether to replace an existing file, so SaveAs
            ' overwrites it without a prompt.
            x.DisplayAlerts = 0
            ab.SaveAs(FileName, If(LCase(FileName).EndsWith(".xls"), 56, 51)) ' 56: .xls, 51: .xlsx
        Catch ex As Exception
            'ОБРАБАТЫВАЕМ ОШИБКУ.

            ErrorLogWrite(ex)
            ' Rethrown after logging so the menu handler can show the error. The Finally block
            ' still runs first and closes Excel.
            Throw
        Finally
            ' Runs on success and failure alike, so the hidden Excel instance is told to close its
            ' workbooks and quit either way.
            x.Workbooks.Close
            x.quit
            x.DisplayAlerts = 1
            x = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Процедура, которая выполняется при нажатии кнопки перемещения во второй регистр
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        ' In offline mode no transfer request is built; only the warning below is shown.
        If Not Module1.OfflineMode Then

            'Проверяем, не ожидает ли программа выполнения этого же запроса
            If Not FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitTo.txt") Then
                'Если в ListView выбраны галочками позиции для перемещения
                If LV.CheckedItems.Count <> 0 Then
                    Dim ostn As String = ""
                    'Спрашиваем подверждения для перемещения
                    If (MsgBox("Переместить данные позиции (" & LV.CheckedItems.Count & ") на Второй Регистр (в Торговый зал)?" & vbNewLine & vbNewLine & ostn, MsgBoxStyle.YesNo)) = MsgBoxResult.Yes Then
                        SetStatus("Обработка запроса...")
                        'Запрашиваем у программы перемещение во второй регистр (На склад, в Торговый зал)
                        Dim ResultTo2 As String = To2(LocalHost)

                        ' Same "error" prefix convention as the balance request. On error, or with
                        ' no reply id at all, no wait file is written.
                        If ResultTo2 = "" Or Mid(ResultTo2, 1, 5) = "error" Then
                            ' The shown text is the raw reply. When To2 failed and returned
                            ' Nothing, the box is empty, because Nothing equals "" in a VB string
                            ' comparison.
                            MsgBox(ResultTo2)
                            Button4.Enabled = True
                            TmrAnswer.Stop()
                            SetStatus()
                        Else
                            WaitAnswerGUID = ResultTo2
                            ' Persisted so that Form2_Load restores this wait after a restart.
                            FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\WaitTo.txt", WaitAnswerGUID, False)
                            ' Stays disabled until TmrAnswer_Tick handles the reply.
                            Button4.Enabled = False
                            ' The caption has no cancel hint at this point, so the stored text is
                            ' the plain caption that TmrAnswer_Tick later puts back.
                            DefTextButton4 = Button4.Text
                            TmrAnswer.Start()
                            SetStatus("Ожидание перемещения...")
                        End If
                    End If
                Else
                    ' No request is built unless at least one row is checked.
                    MsgBox("Отметьте необходимую продукцию", MsgBoxStyle.Information)
                    Exit Sub
                End If
            Else
                'Спрашиваем подверждение для сброса ожидания перемещения
                If MsgBox(strCancelAndNewRequestWarning, MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Question + MsgBoxStyle.Critical, "Внимание!") = MsgBoxResult.Yes Then
                    ' Cancelling deletes the wait file, forgets the id and stops polling, so a
                    ' later reply to that request is ignored.
                    If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitTo.txt") Then
                        FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\WaitTo.txt")
                    End If
                    Button4.Text = DefTextButton4
                    Button4.ForeColor = Color.Black
                    WaitAnswerGUID = ""
                    TmrAnswer.Stop()
                    TmrAnswer.Enabled = False
                    SetStatus()
                Else
                    Exit Sub
                End If
            End If
        Else
            'Запросы в оффлайн-режиме невозможны
            MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны. Перезапустите программу и подключитесь к УТМ в режиме ""Онлайн""", "Внимание!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Функция, которая возвращает ID передачи в Торговый зал (на второй регистр)
    ''' </summary>
    ''' <param name="url">Сетевой адрес УТМ</param>
    ''' <returns>Возвращает ID запроса передачи следующим образом: error: Текст ошибки</returns>
    ''' <remarks></remarks>
    Public Function To2(ByVal url) As String
        ' Fills templates\TransferToShop.xml with the FSRAR id, a running number, a new GUID, the
        ' date and one position per checked row. The result is saved under request_files and
        ' posted to /opt/in/TransferToShop. Returns the url text from the reply, or "error: ..."
        ' text, or Nothing after a logged exception.
        Try
            Dim result As String = ""
            Dim XMLTemplate As New XmlDocument()
            Dim xmlfilepath As String = "templates\TransferToShop.xml"
            Dim xmlfilepathfin As String = "request_files\TransferToShop.xml"

            XMLTemplate.Load(xmlfilepath)

            For Each elem As XmlElement In XMLTemplate.GetElementsByTagName("ns:FSRAR_ID")
                ' Only elements that still hold the placeholder are filled, so a template with a
                ' fixed id keeps it.
                If elem.FirstChild.Value = "#FSRAR_ID#" Then
                    elem.FirstChild.Value = RSA
                End If
            Next

            For Each elem As XmlElement In XMLTemplate.GetElementsByTagName("tts:TransferNumber")
                'Добавляем счётчик
                Dim XmlToCount As New XmlDocument
                ' The counter file holds one TransferCount element, and each call adds one and
                ' saves it, so transfer numbers keep rising across sessions. Example: a stored 0
                ' becomes 1 and "1" goes into the template; the next call writes 2. VB converts
                ' the text value to a number before adding 1.
                If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\TransferTo.xml") Then
                    XmlToCount.Load(GlobalRSAFolder & "\TransferTo.xml")
                    For Each NumberElement As XmlElement In XmlToCount.GetElementsByTagName("TransferCount")
                        result = (NumberElement.FirstChild.Value + 1)
                        NumberElement.FirstChild.Value = result
                    Next
                    XmlToCount.Save(GlobalRSAFolder & "\TransferTo.xml")
                    elem.FirstChild.Value = result
                Else
                    'Если ран впервые
                    FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\TransferTo.xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?><TransferCount>0</TransferCount>", False)
                    XmlToCount.Load(GlobalRSAFolder & "\TransferTo.xml")
                    For Each NumberElement As XmlElement In XmlToCount.GetElementsByTagName("TransferCount")
                        result = (NumberElement.FirstChild.Value + 1)
                        NumberElement.FirstChild.Value = result
                    Next
                    XmlToCount.Save(GlobalRSAFolder & "\TransferTo.xml")
                    elem.FirstChild.Value = result
                End If
            Next


            For Each elem As XmlElement In XMLTemplate.GetElementsByTagName("ns:TransferToShop")
                ' The first child of ns:TransferToShop gets a freshly generated GUID as its text,
                ' so every request carries its own identifier.
                Dim transferGuid As Guid = Guid.NewGuid()
                elem.FirstChild.InnerText = transferGuid.ToString()
            Next

            For Each elem As XmlElement In XMLTemplate.GetElementsByTagName("tts:TransferDate")
                ' The date is filled only where the template still holds the placeholder.
                If elem.FirstChild.Value = "#DATE_TIRE#" Then
                    elem.FirstChild.Value = GetDateTire()
                End If
            Next

            'Добавляем товары в заявку

            Dim ContentNode As XmlNode = Nothing
            Dim PostionNode As XmlNode = Nothing


            ' Walks DocumentElement → ns:Document → ns:TransferToShop → its children, to find the
            ' sample position and the content container.
            For Each node As XmlNode In XMLTemplate.DocumentElement
                If node.Name = "ns:Document" Then
                    For Each CNode As XmlNode In node
                        If CNode.Name = "ns:TransferToShop" Then
                            For Each TTNode As XmlNode In CNode
                                ' The sample tts:Position is captured from each child's children
                                ' before tts:Content is emptied in the same pass. Swapping these
                                ' two steps would lose the only copy of the position template.
                                For Each NodeTS As XmlNode In TTNode
                                    If NodeTS.Name = "tts:Position" Then
                                        PostionNode = NodeTS
                                    End If
                                Next
                                If TTNode.Name = "tts:Content" Then
                                    ContentNode = TTNode
                                    ' RemoveAll strips the sample position, and any attributes, so
                                    ' only the cloned rows remain. PostionNode is now detached but
                                    ' still serves as the source for cloning.
                                    TTNode.RemoveAll()
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            ' One deep clone of the sample position is made per checked row, in the order of
            ' LV.CheckedItems.
            For i As Integer = 0 To LV.CheckedItems.Count - 1
                Dim NewPostionNode As XmlNode = PostionNode.CloneNode(True)

                For Each NodeTS As XmlElement In NewPostionNode
                    If NodeTS.Name = "tts:Identity" Then
                        ' Identities run from 1 upward; for example, the third checked row gets
                        ' Identity 3.
                        NodeTS.InnerText = i + 1
                    End If
                    If NodeTS.Name = "tts:ProductCode" Then
                        ' Sub-item 5 is the alc code column, 4 the quantity and 7 the form B
                        ' reference, in the column order used by LoadOst and tmrost_Tick.
                        NodeTS.InnerText = LV.CheckedItems(i).SubItems(5).Text
                    End If
                    If NodeTS.Name = "tts:Quantity" Then
                        NodeTS.InnerText = LV.CheckedItems(i).SubItems(4).Text
                    End If
                    If NodeTS.Name = "tts:InformF2" Then
                        ' The form B reference goes into the first child of tts:InformF2, not into
                        ' tts:InformF2 itself.
                        NodeTS.FirstChild.InnerText = LV.CheckedItems(i).SubItems(7).Text
                    End If
                Next
                ContentNode.AppendChild(NewPostionNode)
            Next

            ' Both branches end with the filled request saved at xmlfilepathfin.
            If FileIO.FileSystem.FileExists(xmlfilepathfin) Then
                FileIO.FileSystem.DeleteFile(xmlfilepathfin)
                XMLTemplate.Save(xmlfilepathfin)
            Else
                XMLTemplate.Save(xmlfilepathfin)
            End If


            Dim filesize As Long = New IO.FileInfo(xmlfilepathfin).Length

            Dim replya As String = ""

            ' 256000 bytes is 250 × 1024, the 250 KB named in the message. The size is measured
            ' after the file is written, so an oversized request stays on disk but is not sent.
            If filesize <= 256000 Then
                Dim XMLresp As New XmlDocument

                Dim RequestResponse As String = RequestUTM(url & "/opt/in/TransferToShop", xmlfilepathfin)
                XMLresp.LoadXml(RequestResponse)
                ' If the reply holds several url elements, the value of the last one is kept.
                For Each urlel As XmlElement In XMLresp.GetElementsByTagName("url")
                    replya = urlel.FirstChild.Value
                Next
                ' Error elements are read only when no url came back. Each gets the prefix "error:
                ' ", and again the last one is kept.
                If replya = "" Then
                    For Each UrlElement As XmlElement In XMLresp.GetElementsByTagName("error")
                        replya = "error: " & UrlElement.FirstChild.Value
                    Next
                End If
            Else
                replya = "error: " & "ФСРАР: Размер запроса превышает допустый размер в 250 Кб. Выберите меньшее количество для перемещения."
            End If
            Return replya
        Catch ex As Exception
            'ОБРАБАТЫВАЕМ ОШИБКУ.

            ErrorLogWrite(ex)

            ' Button4_Click treats this Nothing like an empty reply, because Nothing equals "" in
            ' a VB string comparison.
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Процедура, которая каждые 10 секунд проверяет ответы в исходящей папке УТМ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TmrAnswer_Tick(sender As Object, e As EventArgs) Handles TmrAnswer.Tick
        Dim xmlOut As New Xml.XmlDocument
        ' IsReply records that a url with the awaited id appeared, whether it is a ticket or not;
        ' only then does the wait end.
        Dim IsReply As Boolean = False
        Dim tc_CommentsAll As String = ""
        Dim tc_Comments As String = ""
        Dim tc_OperationComment As String = ""
        Try
            ' The same UTM output listing that tmrost_Tick reads. Each url whose single replyId
            ' attribute equals WaitAnswerGUID belongs to this transfer.
            xmlOut.Load(LocalHost & "/opt/out")
            Dim strLinks1 = xmlOut.GetElementsByTagName("url")

            For i As Integer = 0 To strLinks1.Count - 1
                If strLinks1.Item(i).Attributes.Count = 1 Then
                    If strLinks1.Item(i).Attributes.Item(0).Name = "replyId" Then
                        If strLinks1.Item(i).Attributes.Item(0).Value = WaitAnswerGUID Then
                            IsReply = True

                            Dim xmlDocRes As New XmlDocument

                            ' Only ticket documents are read. Their comments build up in
                            ' tc_CommentsAll across all matching urls, while tc_Comments and
                            ' tc_OperationComment keep only the last ticket's values.
                            If Get_XMLType(strLinks1.Item(i).InnerText) = "ns:Ticket" Then
                                tc_Comments = GetAtrib_Single(strLinks1.Item(i).InnerText, "tc:Comments")
                                tc_OperationComment = GetAtrib_Single(strLinks1.Item(i).InnerText, "tc:OperationComment")
                                If Not tc_Comments = "" Then tc_CommentsAll = tc_CommentsAll + tc_Comments & vbNewLine & vbNewLine
                                If Not tc_OperationComment = "" Then tc_CommentsAll = tc_CommentsAll + tc_OperationComment & vbNewLine & vbNewLine
                                If tc_Comments = "" And tc_OperationComment = "" Then tc_CommentsAll = tc_CommentsAll & "Незвестный результат по ссылке " & strLinks1.Item(i).InnerText & vbNewLine & vbNewLine
                                SetStatus()
                            End If
                        End If
                    End If
                End If

            Next

            ' Any matching url ends the wait, even one that is not a ticket. In that case the
            ' message box below shows empty text.
            If IsReply Then

                WaitAnswerGUID = ""
                TmrAnswer.Stop()
                TmrAnswer.Enabled = False
                MsgBox(tc_CommentsAll)
                ' When a reply starts with this text, getArrayForbiddenToTransferFormB treats the
                ' text after its first colon as a comma-separated list of form B references.
                Dim strfind As String = "Запрещено передавать в торговый зал помарочные и экспортные партии продукции"

                ' Mid(s, 1, n) compares the first n characters, so a message that only starts with
                ' strfind still matches. A shorter string gives a shorter piece and simply fails
                ' the test.
                If Mid(tc_Comments, 1, strfind.Length) = strfind Or Mid(tc_OperationComment, 1, strfind.Length) = strfind Or Mid(tc_CommentsAll, 1, strfind.Length) = strfind Then
                    Dim ostna = ""
                    ' Precedence of the source text: tc_OperationComment, checked last, wins over
                    ' tc_Comments, which wins over the joined text.
                    If Mid(tc_CommentsAll, 1, strfind.Length) = strfind Then
                        ostna = tc_CommentsAll
                    End If
                    If Mid(tc_Comments, 1, strfind.Length) = strfind Then
                        ostna = tc_Comments
                    End If
                    If Mid(tc_OperationComment, 1, strfind.Length) = strfind Then
                        ostna = tc_OperationComment
                    End If
                    Dim kolvoOstatkov As Integer = 0
                    Dim aarray() As String = getArrayForbiddenToTransferFormB(ostna)
                    If MessageBox.Show("Найдены позиции запрещёные к передаче в торговый зал. Снять отметки с этих позиций?", "Внимание", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                        ' Each row whose form B reference (sub-item 7) equals an entry of the list
                        ' is turned red and unchecked. A repeated Button4 click then sends only
                        ' the remaining rows, and kolvoOstatkov counts the matches.
                        For i As Integer = 0 To LV.Items.Count - 1
                            Dim FormB As String = LV.Items.Item(i).SubItems(7).Text 'Code Form B
                            For Each txt As String In aarray
                                If FormB = txt Then
                                    LV.Items.Item(i).ForeColor = Color.Red
                                    LV.Items.Item(i).Checked = False
                                    kolvoOstatkov = kolvoOstatkov + 1
                                End If
                            Next
                        Next
                        MessageBox.Show("Готово. " & vbNewLine & "Найдено: " & kolvoOstatkov.ToString)
                    End If
                End If

                ' The wait file is deleted whatever the reply said, so the next Button4 click
                ' starts a new request.
                FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\WaitTo.txt")

                ' Puts back the caption stored when the request was sent or the wait was restored,
                ' and makes the button usable again.
                Button4.Text = DefTextButton4
                Button4.Enabled = True
                Button4.ForeColor = Color.Black
                WaitAnswerGUID = ""
                TmrAnswer.Stop()
                TmrAnswer.Enabled = False


                SetStatus()
            Else
                'Если ответа не пришло
            End If
        Catch ex As SystemException
            'ОБРАБАТЫВАЕМ ОШИБКУ.

            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Процедура, которая отмечает и снимает отметку всем позициям в ListView
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Checks or unchecks every row. The caption then names the action the next click will
        ' take.
        If IsPressedChecked = False Then
            Try
                For i As Integer = 0 To LV.Items.Count - 1
                    LV.Items(i).Checked = True
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            Button1.Text = "Снять отметку со всех"
        Else
            Try
                For i As Integer = 0 To LV.Items.Count - 1
                    LV.Items(i).Checked = False
                Next
            Catch ex As Exception
                'ОБРАБАТЫВАЕМ ОШИБКУ.

                ErrorLogWrite(ex)
            End Try
            Button1.Text = "Отметить Всё"

        End If
        IsPressedChecked = Not IsPressedChecked
    End Sub


    ''' <summary>
    ''' Процедура, которая выгружает в Microsoft Excel содержимое ListView
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MicrosoftOfficeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MicrosoftOfficeToolStripMenuItem.Click
        Try
            ' An empty version string from GetExcelVersion stops the export before any dialog
            ' opens.
            If Not GetExcelVersion() = "" Then
                ' The suggested file name is built from the window title, which may include the
                ' data date at this point.
                Dim savefiledg As New SaveFileDialog With {
                    .Filter = "Файл Excel (*.xlsx)|*.xlsx|Файл Excel (*.xls)|*.xls",
                    .Title = "Сохранить как файл Microsoft Excel ",
                    .FileName = ToAcceptedFileName(Me.Text)}
                If savefiledg.ShowDialog() = DialogResult.OK Then
                    If Not savefiledg.FileName = "" Then
                        ' Errors raised in SaveExcelFile are rethrown, land in the Catch below and
                        ' are shown with their message.
                        SaveExcelFile(savefiledg.FileName)
                        MsgBox("Выгрузка завершена")
                        SetStatus()
                    End If
                End If
            Else
                MsgBox("Не установлен пакет Microsoft Office, выгрузка невозможна", MsgBoxStyle.Critical, "Внимание!")
            End If
        Catch ex As Exception
            'ОБРАБАТЫВАЕМ ОШИБКУ.

            ErrorLogWrite(ex)

            MsgBox("Выгрузка выполнена с ошибками: " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Внимание!")
        End Try
    End Sub

    ''' <summary>
    ''' Процедура, которая выгружает в OpenOffice/LibreOffice Calc содержимое ListView
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OpenOfficeLibreOfficeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenOfficeLibreOfficeToolStripMenuItem.Click
        Try
            ' Finding either LibreOffice or OpenOffice is enough to allow the export.
            If Not GetLibreOfficeVersion() = "" Or Not GetOpenOfficeVersion() = "" Then
                Dim savefiledg As New SaveFileDialog With {
                    .Filter = "Файл OpenDocument Spreadsheet|*.ods",
                    .Title = "Сохранить как файл OpenOffice/LibreOffice ",
                    .FileName = ToAcceptedFileName(Me.Text)}
                If savefiledg.ShowDialog() = DialogResult.OK Then
                    If Not savefiledg.FileName = "" Then
                        SaveFreeOffice(savefiledg.FileName)
                        MsgBox("Выгрузка завершена")
                        SetStatus()
                    End If
                End If
            Else
                MsgBox("Не установлен пакет OpenOffice или LibreOffice, выгрузка невозможна", MsgBoxStyle.Critical, "Внимание!")
            End If
        Catch ex As Exception
            'ОБРАБАТЫВАЕМ ОШИБКУ.

            ErrorLogWrite(ex)
            MsgBox("Выгрузка выполнена с ошибками: " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Внимание!")
        End Try
    End Sub


    ''' <summary>
    ''' Процедура, которая обрабатывает сортировку в ListView по клику на заголовке столбца
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub LV_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles LV.ColumnClick
        'С помощью встроенного IComparer выполняем сортировку по любой колонке
        'Номер колонки (0, 1, 2...) передаем при создании класса. А направление сортировки автоматически меняется на противоположное
        If e.Column <> sortColumn Then
            'Определяем какая колонка была нажата. И определяем направление сортировки.
            sortColumn = e.Column
            ' A newly clicked column always starts ascending; clicking the same column again flips
            ' the direction. Assigning a new ListViewItemComparer makes the list re-sort at once
            ' with that column and direction.
            LV.Sorting = SortOrder.Ascending
        Else
            If LV.Sorting = SortOrder.Ascending Then
                LV.Sorting = SortOrder.Descending
            Else
                LV.Sorting = SortOrder.Ascending
            End If
        End If
        'Выполняем сортировку и перерисовываем элементы в ListView
        LV.ListViewItemSorter = New ListViewItemComparer(e.Column, LV.Sorting)
    End Sub

    ''' <summary>
    ''' Функция, которая возвращает массив запрещённых к передаче в торговый зал из ответа (если метод отравляет строку)
    ''' </summary>
    ''' <param name="ListForbiddenFormB">Список запрещённых формВ (строка) в формате С, Е, 4-1w, А4-ОТ</param>
    ''' <returns>Возвращает массив строк типа String с запрещёнными к передаче в торговый зал формами В. В данном примере возвращает массив: {"C", "E", "4-1w", "А4-ОТ"}</returns>
    ''' <remarks></remarks>
    Public Function getArrayForbiddenToTransferFormB(ByVal ListForbiddenFormB As String) As String()
        ' Takes the text between the first colon and any second one. Example: "...: C, E, 4-1w"
        ' gives "C, E, 4-1w", which splits on commas into "C", " E", " 4-1w" and is trimmed to
        ' {"C", "E", "4-1w"}. Text without a colon gives a one-element split, so index 1 throws.
        Dim ostar As String = ListForbiddenFormB.Split(":"c)(1).Trim
        Dim TempArray() As String = ostar.Split(","c)
        ' Starts with one empty element, so a list with nothing after the colon returns an array
        ' holding just "".
        Dim ResultArray() As String = {""}
        For i As Integer = 0 To TempArray.Count - 1
            If Not TempArray(i) = "" Then
                ' ReDim Preserve grows the array up to index i and keeps earlier values, so each
                ' kept entry stays at its original position.
                ReDim Preserve ResultArray(i)
                ResultArray(i) = TempArray(i).Trim
            End If
        Next
        Return ResultArray
    End Function

    ''' <summary>
    ''' Процедура, которая в момент нажатия правой кнопки мыши получает координаты и высчитывает на каком столбце ListView сделали клик
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub LV_MouseClick(sender As Object, e As MouseEventArgs) Handles LV.MouseClick
        ' Walks the column spans from left to right, starting at the focused row's left edge.
        ' Example: with a left edge of 0 and widths 60 and 400, a click at X 100 misses the first
        ' span; totalWidth then becomes 60, and 100 lies between 60 and 460, so i is 1. If no span
        ' holds the click, the loop runs out and i ends at the sub-item count.
        Dim i As Integer = 0
        ' Column spans start at the row's left edge, which moves left as the list scrolls.
        Dim totalWidth As Integer = LV.FocusedItem.Bounds.Left

        For i = 0 To LV.Items(LV.FocusedItem.Index).SubItems.Count - 1
            If e.X > totalWidth And e.X < LV.Columns(i).Width + totalWidth Then
                Exit For
            End If
            totalWidth += LV.Columns(i).Width
        Next
        FocusedColumn = i
        ' The column is recorded on every click, but only the right button opens the cell menu.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            ContextMenuStrip2.Show(LV, New Point(e.X, e.Y))

        End If
    End Sub

    ''' <summary>
    ''' Процедура, которая копирует в буфер обмена текст выделенной ячейки в ListView
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub КопироватьТекстЯчейкиToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles КопироватьТекстЯчейкиToolStripMenuItem.Click
        Dim FullText As String = ""
        Try
            ' Each selected row adds its cell from FocusedColumn and a line break. The clipboard
            ' is set after every row, so it ends up holding all of them. A column index outside
            ' the row lands in the Catch.
            For i As Integer = 0 To LV.SelectedItems.Count - 1
                ' Indexing through SelectedIndices reaches the same row as SelectedItems(i).
                FullText = FullText & LV.Items(LV.SelectedIndices.Item(i)).SubItems(FocusedColumn).Text & vbNewLine
                Clipboard.SetText(FullText)
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибка копирования ячейки!")
        End Try
    End Sub

    ''' <summary>
    ''' Процедура, которая копирует в буфер обмена строку по тексту выделенной ячейки в ListView
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub КопироватьТекстСтрокиToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles КопироватьТекстСтрокиToolStripMenuItem.Click
        Dim FullText As String = ""
        For i = 0 To LV.SelectedItems.Count - 1
            ' Starts at 1 to skip the row-number column. Each line reads "header: value", and rows
            ' are separated by a blank line.
            For z = 1 To LV.SelectedItems(i).SubItems.Count - 1
                FullText = FullText & LV.Columns.Item(z).Text & ": " & LV.Items(LV.SelectedIndices.Item(i)).SubItems(z).Text & vbNewLine
            Next
            FullText = FullText & vbNewLine
        Next

        Clipboard.SetText(FullText)
    End Sub
    ''' <summary>
    ''' Выгружает содержимое списка в файл OpenOffice/LibreOffice Calc (.ods)
    ''' </summary>
    Public Sub SaveFreeOffice(ByVal FileName As String)
        ' All the work is done by FreeOffice.SaveListViewToOds, which receives the list control
        ' itself and the chosen path.
        FreeOffice.SaveListViewToOds(LV, FileName)
    End Sub

End Class
