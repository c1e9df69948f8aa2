' Builds an act that puts the listed products on the balance of the second register (the shop
' floor), sends it to the local UTM and waits for the answer. Button1_Click checks the rows.
' ActWriteOnShop then fills the XML template from the list view LV, the stock file and archived
' product replies, saves it, posts it and returns the reply id. That id is kept in
' WaitAnswerGUID_OnShop and in the WaitOnShop.txt file, and TmrAnswer_Tick polls /opt/out for it
' until a ticket arrives. Button4_Click and tmrost_Tick do the same for information requests on
' unknown alcocodes, and FillAp writes the received data into the matching rows.
Imports System.ComponentModel
Imports System.Xml
Imports System.IO
Imports System.Text
Imports FileSystem = Microsoft.VisualBasic.FileIO.FileSystem


''' <summary>
''' Two flows share the form. The act flow uses WaitAnswerGUID_OnShop, WaitOnShop_txt and TmrAnswer,
''' and the alcocode flow uses AlcocodeForRequest, ReplyID_AP and tmrOst. LV columns have fixed
''' meanings: 0 row number, 1 product name, 2 capacity, 3 alcohol volume, 4 quantity, 5 alcocode, 6
''' unit type, and 7 to 19 the product code, producer and importer details as FillAp writes them.
''' </summary>
Public Class Form3_2
    ''' <summary>
    ''' Reply id that UTM returned for the act in flight. TmrAnswer_Tick matches it against the
    ''' replyId attribute, and "" means nothing is awaited.
    ''' </summary>
    Public WaitAnswerGUID_OnShop As String = ""
    Dim IsPressedChecked As Boolean = False
    ''' <summary>
    ''' Button1's caption, saved by Form3_2_Load before it is replaced with the cancel caption. It
    ''' is set only when the form opens while an answer is pending, and the cancel branch of
    ''' Button1_Click restores it.
    ''' </summary>
    Dim DefTextButton1 As String
    ''' <summary>
    ''' Marker file that holds the pending reply id, so a wait survives closing and reopening the
    ''' form. While it exists, Button1_Click takes the cancel branch instead of sending.
    ''' </summary>
    Public WaitOnShop_txt = PathCon(GlobalRSAFolder & "\" & "WaitOnShop.txt")
    ''' <summary>
    ''' Declared as Object but holds a String array. Button4_Click rebuilds it on each click with
    ''' one entry per unknown row.
    ''' </summary>
    Dim AlcocodeForRequest As Object = New String() {""}
    ''' <summary>
    ''' Reply ids of pending alcocode requests. tmrost_Tick blanks each one when it is answered and
    ''' stops once all are blank.
    ''' </summary>
    Dim ReplyID_AP() As String = {""}
    ''' <summary>
    ''' Public flag read by Timer1_Tick. When it is True, that tick offers to turn negative
    ''' quantities positive and then clears it.
    ''' </summary>
    Public isFindedNegativeOst As Boolean = False


    ''' <summary>
    ''' Three guards run in order before anything is sent: no pending wait file, no row still marked
    ''' unknown, and no row with an empty quantity. Only then is the user asked to confirm and
    ''' ActWriteOnShop called.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        'Cообщение для операции "Поставить на баланс..."
        Dim AddText As String = ""
        'проверка на ожидание предыдущего запроса
        If Not FileSystem.FileExists(WaitOnShop_txt) Then
            'проверка на наличие неизвестных алкокодов
            If IsUnknownProduct() = False Then
                'проверка на количество продукции
                If IsZeroQuantity() = False Then
                    'запрос подтверждения операции
                    Dim d_Write_ON_REGISTER1 As Integer = MsgBox("Поставить данные позиции (" & LV.Items.Count & ")" & " на баланс Второго Регистра (в Торговый зал)?" & vbCrLf & vbCrLf & AddText, MsgBoxStyle.YesNo)
                    If d_Write_ON_REGISTER1 = vbYes Then

                        'Запись акта поставки
                        SetStatus("Обработка запроса...")
                        ' Disabled while the act is built, so a click cannot send it twice.
                        Button1.Enabled = False
                        ' ActWriteOnShop returns the reply id or an "error: ..." text. In offline
                        ' mode it assigns no result, and since Nothing compares equal to "" in
                        ' Visual Basic, the failure branch below runs.
                        Dim OnShopAns As String = ActWriteOnShop(LocalHost)
                        ' An empty result or one that starts with "error" is a failure; any other
                        ' text is stored as the GUID to wait for.
                        If OnShopAns = "" Or Mid(OnShopAns, 1, 5) = "error" Then
                            ' This text comes from the catch in ActWriteOnShop when the UTM reply
                            ' has no root element to parse, so the message adds a hint about the
                            ' connection to UTM.
                            If OnShopAns = "error: Отсутствует корневой элемент." Then
                                MsgBox(OnShopAns & vbCrLf & "Возможно отсутствует связь с УТМ")
                            Else
                                MsgBox(OnShopAns)
                            End If
                            ' The button is re-enabled so the user can retry. The timer is stopped
                            ' in case it was still running from an earlier wait.
                            Button1.Enabled = True
                            TmrAnswer.Stop()
                            Call SetStatus("")
                            Exit Sub
                        End If


                        ' The id is kept in memory for TmrAnswer_Tick and on disk for the next
                        ' opening of the form, and both copies are cleared together when the
                        ' answer arrives or the wait is cancelled.
                        WaitAnswerGUID_OnShop = OnShopAns

                        'запись GUID запроса в WaitOnShop.txt
                        FileSystem.WriteAllText(WaitOnShop_txt, WaitAnswerGUID_OnShop, False)
                        ' Button1 stays disabled until TmrAnswer_Tick finds the matching answer
                        ' and re-enables it.
                        Button1.Enabled = False
                        TmrAnswer.Start()
                        Call SetStatus("Ожидание постановки...")

                    End If
                Else
                    ' An empty quantity cell blocks sending. A cell reading "0" passes, because
                    ' IsZeroQuantity checks only for empty text.
                    MsgBox("Не указано количество продукции", MsgBoxStyle.Information)
                End If
            Else
                MsgBox("Найдены неизвестные позиции. Выполните запрос остатков или запросите информацию по неизвестным алкокодам", MsgBoxStyle.Information)
            End If
        Else
            'запрос отмены ожидания
            Dim CancelAnsw As Integer = MsgBox(strCancelAndNewRequestWarning, vbCritical + vbQuestion + vbYesNo + MsgBoxStyle.DefaultButton2, "Внимание!")
            ' Cancelling only forgets the request locally: the timer stops, the id and the wait
            ' file are removed and the caption is restored. Nothing is sent to UTM, so a later
            ' answer to the old act is no longer matched.
            If CancelAnsw = vbYes Then
                TmrAnswer.Stop()
                TmrAnswer.Enabled = False
                WaitAnswerGUID_OnShop = ""
                Button1.Enabled = True

                If FileSystem.FileExists(WaitOnShop_txt) Then
                    FileSystem.DeleteFile(WaitOnShop_txt)
                End If
                Button1.Text = DefTextButton1
                Button1.ForeColor = Color.Black
                Call SetStatus("")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True as soon as one row has an empty quantity cell (column 4). An empty list returns
    ''' False.
    ''' </summary>
    Private Function IsZeroQuantity() As Boolean
        IsZeroQuantity = False
        For i As Integer = 0 To LV.Items.Count - 1
            If LV.Items.Item(i).SubItems(4).Text = "" Then
                IsZeroQuantity = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns True if any row's name column (1) still holds the "&lt;не найдено&gt;" marker for an
    ''' alcocode without product data. FillAp replaces that text when the information arrives.
    ''' </summary>
    Private Function IsUnknownProduct() As Boolean
        IsUnknownProduct = False
        For i As Integer = 0 To LV.Items.Count - 1
            If LV.Items.Item(i).SubItems(1).Text = "<не найдено>" Then
                IsUnknownProduct = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Edits the quantity of the last selected row in the Form1 dialog, as a double click does.
    ''' </summary>
    Private Sub LV_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles LV.KeyDown
        ' Only the Enter key is handled. The MouseEventArgs passed on is Nothing, which
        ' LV_MouseDoubleClick never reads.
        If e.KeyCode = Keys.Return Then

            'изменение количества по нажатию клавиши Enter
            If LV.SelectedIndices.Count <> 0 Then
                ' Enter edits the row as a double click does, with the row's unit.
                LV_MouseDoubleClick(sender, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Edits the quantity of the last selected row through the modal Form1, then normalises the
    ''' text and recounts the total. With no selection the index lookup throws, and the catch logs
    ''' it.
    ''' </summary>
    Private Sub LV_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LV.MouseDoubleClick
        Try
            'изменение количества по двойному щелчку
            Dim ind As Integer = LV.SelectedIndices(LV.SelectedIndices.Count - 1)
            ' Form1's caption shows the product name, and its text box starts with the current
            ' quantity.
            Form1.Text = LV.Items.Item(ind).SubItems(1).Text
            Form1.TextBox1.Text = LV.Items.Item(ind).SubItems(4).Text

            ' Column 6 holds the unit type. "Unpacked" is measured in decalitres with Form1's
            ' ComboBox1 shown, and "Packed" in pieces with it hidden. Any other value leaves
            ' Form1's settings from its previous use.
            If LV.Items.Item(ind).SubItems(6).Text = "Unpacked" Then
                Form1.ComboBox1.Visible = True
                Form1.Measure = "декалитры"
            End If
            If LV.Items.Item(ind).SubItems(6).Text = "Packed" Then
                Form1.ComboBox1.Visible = False
                Form1.Measure = "шт"
            End If
            Form1.ShowDialog()

            'проверка на ".0000"

            If LV.Items.Item(ind).SubItems(6).Text <> "Unpacked" Then
                ' For anything but "Unpacked", ".0000" is appended unless the text already
                ' contains it. "12" becomes "12.0000" on the first pass. "12.0000" first becomes
                ' "12.0000.0000", then the match at position 3 writes back "12.0000". An empty
                ' entry runs no pass and leaves the old cell text in place.
                For i As Integer = 1 To Form1.TextBox1.Text.Length
                    If Mid(Form1.TextBox1.Text, i, 5) = ".0000" Then
                        LV.Items.Item(ind).SubItems(4).Text = Form1.TextBox1.Text
                        Exit For
                    Else
                        LV.Items.Item(ind).SubItems(4).Text = Form1.TextBox1.Text & ".0000"
                    End If
                Next
            Else
                ' Unpacked quantities are stored exactly as typed.
                LV.Items.Item(ind).SubItems(4).Text = Form1.TextBox1.Text
            End If

            ' Recounts the total in the caption after the edit.
            Call ReCalcBottle()
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Turns templates\ActChargeOnShop_v2.xml into a complete act and saves it as the request file
    ''' plus a numbered archive copy. It then posts the act to url/opt/in/ActChargeOnShop_v2 and
    ''' returns the reply id from the &lt;url&gt; element, or "error: " followed by the UTM error or
    ''' exception text. All file paths are relative to the working directory.
    ''' </summary>
    Function ActWriteOnShop(ByVal url) As String
        Try
            Dim ActWriteOnShopc As String = ""
            'request to  UTM
            Dim doc As New XmlDocument
            Dim ActWriteOnShopPath As String = "templates\ActChargeOnShop_v2.xml"
            Dim ActWriteOnShopRequestPath As String = "request_files\ActChargeOnShop_v2.xml"
            ' The template is reread on every call, so its placeholders are intact each time.
            doc.Load(ActWriteOnShopPath)

            'заполнение тегов заголовка
            For Each oldFSRAR_ID As System.Xml.XmlElement In doc.GetElementsByTagName("ns:FSRAR_ID")
                ' Only an element still holding the #FSRAR_ID# placeholder gets RSA. Other
                ' ns:FSRAR_ID elements keep their text.
                If oldFSRAR_ID.FirstChild.Value = "#FSRAR_ID#" Then
                    oldFSRAR_ID.FirstChild.Value = RSA
                End If
            Next

            'проверка на наличие счётчика актов
            For Each oldNumber As System.Xml.XmlElement In doc.GetElementsByTagName("ainp:Number")
                ' The act number is a running counter in ActWriteOnShop_From.xml under the RSA
                ' folder. It is incremented and saved before the act is sent, so a failed send
                ' still uses up a number.
                Dim xmlActWriteOnShop_From As New XmlDocument
                If FileSystem.FileExists(GlobalRSAFolder & "\" & "ActWriteOnShop_From.xml") Then
                    xmlActWriteOnShop_From.Load(GlobalRSAFolder & "\" & "ActWriteOnShop_From.xml")
                    For Each SDCnt As System.Xml.XmlElement In xmlActWriteOnShop_From.GetElementsByTagName("OnShopCount")
                        ' The counter text is converted to a number for the addition and written
                        ' back as text, for example "4" becomes "5". The same value becomes the
                        ' act's ainp:Number.
                        ActWriteOnShopc = SDCnt.FirstChild.Value + 1
                        SDCnt.FirstChild.Value = ActWriteOnShopc
                    Next
                    xmlActWriteOnShop_From.Save(GlobalRSAFolder & "\" & "ActWriteOnShop_From.xml")
                    oldNumber.FirstChild.Value = ActWriteOnShopc
                Else
                    ' With no counter file yet, the count starts at 0, and the loop below raises
                    ' it to 1 for the first act.
                    FileSystem.WriteAllText(GlobalRSAFolder & "\" & "ActWriteOnShop_From.xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?><OnShopCount>0</OnShopCount>", False)
                    xmlActWriteOnShop_From.Load(GlobalRSAFolder & "\" & "ActWriteOnShop_From.xml")
                    For Each SDCnt As System.Xml.XmlElement In xmlActWriteOnShop_From.GetElementsByTagName("OnShopCount")
                        ActWriteOnShopc = SDCnt.FirstChild.Value + 1
                        SDCnt.FirstChild.Value = ActWriteOnShopc
                    Next
                    xmlActWriteOnShop_From.Save(GlobalRSAFolder & "\" & "ActWriteOnShop_From.xml")
                    oldNumber.FirstChild.Value = ActWriteOnShopc


                End If
            Next


            'создание ActID
            For Each actid As System.Xml.XmlElement In doc.GetElementsByTagName("ns:ActChargeOnShop_v2")
                ' The first child of the act element gets a fresh GUID as its identity on every
                ' call.
                actid.FirstChild.InnerText = Guid.NewGuid.ToString()

                'определение причина постановки
                For Each НоваяПозиция1 As System.Xml.XmlElement In actid
                    ' With an empty ComboBox1, the header keeps the template's values.
                    If ComboBox1.Text <> "" Then
                        If НоваяПозиция1.Name = "ainp:Header" Then

                            For Each HeaderField As System.Xml.XmlElement In НоваяПозиция1
                                If HeaderField.Name = "ainp:TypeChargeOn" Then
                                    HeaderField.InnerText = ComboBox1.Text
                                End If
                                If HeaderField.Name = "ainp:ActWriteOff" Then
                                    ' The write-off act reference from TextBoxWOF is filled only
                                    ' for "Пересортица", the only reason for which
                                    ' ComboBox1_SelectedIndexChanged shows that box.
                                    If (ComboBox1.SelectedItem = "Пересортица") Then
                                        HeaderField.InnerText = TextBoxWOF.Text
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            Next

            'установка даты акта
            Dim Dat As DateTime = DateTimePicker1.Value()
            ' The date is built by hand as year-month-day with a zero-padded month and day, so
            ' month 3 and day 7 give "03" and "07". Only an ainp:ActDate still holding #DATE_TIRE#
            ' is replaced.
            Dim StrDat As String = Dat.Date.Year.ToString
            Dim StrDatMonth As String = Dat.Month.ToString
            Dim StrDatDay As String = Dat.Date.Day.ToString
            If StrDatMonth.Length < 2 Then
                StrDatMonth = "0" & StrDatMonth
            End If
            If StrDatDay.Length < 2 Then
                StrDatDay = "0" & StrDatDay
            End If
            Dim StrDat1 As String = StrDat & "-" & StrDatMonth & "-" & StrDatDay
            For Each ActDateNode As System.Xml.XmlElement In doc.GetElementsByTagName("ainp:ActDate")
                If ActDateNode.FirstChild.Value = "#DATE_TIRE#" Then
                    ActDateNode.FirstChild.Value = StrDat1
                End If
            Next
            'заполнение перечня строк
            'загрузка остатков
            Dim PathOst As String = "db\" & RSA & "-ost_reg2" & ".xml"
            ' xmlost is reused, but it is reloaded from PathOst inside the row loop, so the stock
            ' file is read once per row.
            Dim xmlost As New XmlDocument()

            'всё, что находится в царстве <ns:Document>
            Dim rootost As XmlElement = doc.DocumentElement
            ' Walks ns:Document, then ns:ActChargeOnShop_v2, then ainp:Content, and rebuilds that
            ' content from LV with one Position per row.
            For Each CN As System.Xml.XmlNode In rootost
                If CN.Name = "ns:Document" Then
                    For Each Гнездо1 As System.Xml.XmlNode In CN
                        If Гнездо1.Name = "ns:ActChargeOnShop_v2" Then
                            For Each HNode1 As System.Xml.XmlNode In Гнездо1

                                If HNode1.Name = "ainp:Content" Then


                                    ' RemoveAll drops any positions the template holds before the
                                    ' rows are added.
                                    HNode1.RemoveAll()

                                    'проработка ТабЧасти, заполнение ТЧ
                                    For i As Integer = 0 To LV.Items.Count - 1
                                        ' Each Position and its children take the Content
                                        ' element's prefix and namespace, so they serialise in the
                                        ' template's namespace.
                                        Dim LinePosition As System.Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, HNode1.Prefix, "Position", HNode1.NamespaceURI)
                                        Dim NodeID As System.Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, LinePosition.Prefix, "Identity", LinePosition.NamespaceURI)

                                        Dim ExistsAlc As Boolean = False

                                        ' Identity is the 1-based row order at send time, not the
                                        ' text in column 0.
                                        NodeID.InnerText = CStr(i + 1)
                                        LinePosition.AppendChild(NodeID)

                                        NodeID = doc.CreateNode(Xml.XmlNodeType.Element, LinePosition.Prefix, "Quantity", LinePosition.NamespaceURI)
                                        ' Quantity goes into the act as the cell text with a
                                        ' decimal point, e.g. "12.0000" for packed goods.
                                        NodeID.InnerText = Replace(LV.Items.Item(i).SubItems(4).Text, ",", ".")
                                        LinePosition.AppendChild(NodeID)

                                        ''---------- 
                                        'Проерка наличия ТЧ
                                        '-----------

                                        If FileSystem.FileExists(PathOst) Then
                                            ' The row's alcocode (column 5) is looked up in the
                                            ' second-register stock file. The outer loop walks
                                            ' each stock entry under rst:Products, and the inner
                                            ' loop finds its rst:Product child.
                                            xmlost.Load(PathOst)
                                            Dim dnP As XmlNode = xmlost.GetElementsByTagName("rst:Products").Item(0)
                                            Dim wholenods As XmlNodeList
                                            Dim t As Integer = 0
                                            For t = 0 To dnP.ChildNodes.Count - 1
                                                ' DoEvents keeps the form responsive during the
                                                ' scan, which covers the whole stock once per row.
                                                System.Windows.Forms.Application.DoEvents()
                                                wholenods = dnP.ChildNodes.Item(t).ChildNodes
                                                For Each NNode1 As System.Xml.XmlNode In wholenods
                                                    If NNode1.Name = "rst:Product" Then
                                                        For Each NNode2 As System.Xml.XmlNode In NNode1
                                                            Dim Posit As System.Xml.XmlNode
                                                            If NNode2.Name = "pref:AlcCode" Then
                                                                If NNode2.InnerText = LV.Items.Item(i).SubItems(5).Text Then

                                                                    ' A match here suppresses the archived-reply
                                                                    ' fallback below.
                                                                    ExistsAlc = True
                                                                    'Заполнение секции "Продукция" в соответствии с данными из остатков

                                                                    Dim p As Integer = 0
                                                                    ' The stock Product is copied child by child. Plain
                                                                    ' fields become pref elements with the same local
                                                                    ' name and text. Producer is rebuilt with its inner
                                                                    ' elements in the oref namespace, including one
                                                                    ' level of address children.
                                                                    Posit = doc.CreateNode(Xml.XmlNodeType.Element, LinePosition.Prefix, "Product", LinePosition.NamespaceURI)

                                                                    For p = 0 To NNode1.ChildNodes.Count - 1
                                                                        If NNode1.ChildNodes.Item(p).LocalName = "Producer" Then
                                                                            Dim xElemPp As XmlNode
                                                                            Dim xGelemPr As XmlNode
                                                                            Dim d As Integer = 0
                                                                            xElemPp = NNode1.ChildNodes.Item(p)
                                                                            'создание дочерних элементов в Product
                                                                            Dim xqElem1 As XmlElement = doc.CreateElement("pref", xElemPp.LocalName, "http://fsrar.ru/WEGAIS/ProductRef_v2")
                                                                            Posit.AppendChild(xqElem1)
                                                                            For d = 0 To xElemPp.ChildNodes.Count - 1
                                                                                xGelemPr = xElemPp.ChildNodes.Item(d)
                                                                                ' Each Producer child, the organisation wrapper,
                                                                                ' becomes an oref element. Its fields are copied as
                                                                                ' text, and an address gets its own oref children.
                                                                                Dim xqElem2 As XmlElement = doc.CreateElement("oref", xGelemPr.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")

                                                                                xqElem1.AppendChild(xqElem2)
                                                                                For Each vnuki As XmlElement In xGelemPr.ChildNodes

                                                                                    If vnuki.LocalName = "address" Then
                                                                                        Dim xqElem3 As XmlElement = doc.CreateElement("oref", vnuki.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")
                                                                                        xqElem2.AppendChild(xqElem3)
                                                                                        For Each vnuki2 As XmlElement In vnuki.ChildNodes
                                                                                            Dim xqElem4 As XmlElement = doc.CreateElement("oref", vnuki2.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")
                                                                                            xqElem4.InnerText = vnuki2.InnerText
                                                                                            xqElem3.AppendChild(xqElem4)
                                                                                        Next

                                                                                    Else

                                                                                        Dim xqElem4 As XmlElement = doc.CreateElement("oref", vnuki.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")
                                                                                        xqElem4.InnerText = vnuki.InnerText
                                                                                        xqElem2.AppendChild(xqElem4)

                                                                                    End If

                                                                                Next
                                                                            Next

                                                                        Else
                                                                            Dim EElem As XmlElement = doc.CreateElement("pref", NNode1.ChildNodes.Item(p).LocalName, "http://fsrar.ru/WEGAIS/ProductRef_v2")
                                                                            EElem.InnerText = NNode1.ChildNodes.Item(p).InnerText
                                                                            Posit.AppendChild(EElem)
                                                                        End If
                                                                    Next

                                                                    ' ImportNode makes deep copies of nodes that already
                                                                    ' belong to doc. Each matching stock entry appends
                                                                    ' its own Product to LinePosition and another copy
                                                                    ' of the Position to the content.
                                                                    LinePosition.AppendChild(LinePosition.OwnerDocument.ImportNode(Posit, True))
                                                                    HNode1.AppendChild(HNode1.OwnerDocument.ImportNode(LinePosition, True))
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                Next
                                            Next


                                        End If

                                        ' Fallback for alcocodes missing from the stock file: the
                                        ' archived product reply that tmrost_Tick saved. A row
                                        ' found in neither place adds no Position to the act.
                                        If ExistsAlc = False Then
                                            Dim pathtoQueryAP As String = "db\Archived QueryAP\" & LV.Items.Item(i).SubItems(5).Text & "-QueryAPCode" & ".xml"
                                            If FileSystem.FileExists(pathtoQueryAP) Then
                                                Dim docQueryAP As XmlDocument = New XmlDocument
                                                docQueryAP.Load(pathtoQueryAP)
                                                ' Only the first product under rap:Products is used.
                                                Dim rootAP As XmlNode = docQueryAP.GetElementsByTagName("rap:Products").Item(0)
                                                Dim CoProducts As Integer = rootAP.ChildNodes.Count

                                                Dim childnodesAP As XmlNodeList = rootAP.ChildNodes.Item(0).ChildNodes

                                                Dim Posit2 As System.Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, LinePosition.Prefix, "Product", LinePosition.NamespaceURI)

                                                For Each NNodeAP1 As XmlNode In childnodesAP

                                                    Dim xqElem0 As XmlElement
                                                    Dim ColApPr As Integer = NNodeAP1.ChildNodes.Count - 1

                                                    Dim IsProduceOka As Boolean = False

                                                    Dim xElemPp1 As XmlNode
                                                    ' For Producer this loop walks its children. For any
                                                    ' other field it runs once per child node, which for
                                                    ' a text-only field means once, and copies the field
                                                    ' as a pref element.
                                                    For p As Integer = 0 To ColApPr
                                                        If NNodeAP1.LocalName = "Producer" Then

                                                            xElemPp1 = NNodeAP1.ChildNodes.Item(p)

                                                            If IsProduceOka = False Then
                                                                ' pref:Producer is created for the first child only
                                                                ' and reused for the rest.
                                                                xqElem0 = doc.CreateElement("pref", NNodeAP1.LocalName, "http://fsrar.ru/WEGAIS/ProductRef_v2")
                                                                Posit2.AppendChild(xqElem0)
                                                                IsProduceOka = True
                                                            End If

                                                            If xElemPp1.LocalName <> "address" Then
                                                                Select Case xElemPp1.Name
                                                                    ' UL, FL, TS and FO wrap an organisation. Their
                                                                    ' fields are copied into oref elements, and a nested
                                                                    ' address gets one more level.
                                                                    Case "oref:UL", "oref:FL", "oref:TS", "oref:FO"
                                                                        Dim xqElem1 As XmlElement = doc.CreateElement("oref", xElemPp1.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")
                                                                        For Each OraInn As Object In xElemPp1
                                                                            If OraInn.LocalName <> "address" Then
                                                                                Dim xqElem2 As XmlElement = doc.CreateElement("oref", OraInn.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")
                                                                                xqElem2.InnerText = OraInn.InnerText
                                                                                xqElem1.AppendChild(xqElem2)
                                                                            Else
                                                                                Dim xqElem2 As XmlElement = doc.CreateElement("oref", OraInn.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")
                                                                                For Each OrAddress As Object In OraInn
                                                                                    Dim xqElem3 As XmlElement = doc.CreateElement("oref", OrAddress.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")
                                                                                    xqElem3.InnerText = OrAddress.innertext
                                                                                    xqElem2.AppendChild(xqElem3)
                                                                                Next
                                                                                xqElem1.AppendChild(xqElem2)
                                                                            End If

                                                                        Next
                                                                        xqElem0.AppendChild(xqElem1)
                                                                    ' Any other direct child of Producer is copied using
                                                                    ' its first child's text.
                                                                    Case Else
                                                                        Dim xqElem1 As XmlElement = doc.CreateElement("oref", xElemPp1.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")
                                                                        xqElem1.InnerText = xElemPp1.FirstChild.InnerText
                                                                        xqElem0.AppendChild(xqElem1)
                                                                End Select
                                                            Else
                                                                ' An address directly under Producer is copied with
                                                                ' its children as oref elements.
                                                                Dim xqElem1 As XmlElement = doc.CreateElement("oref", xElemPp1.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")

                                                                For Each jneg As Object In xElemPp1
                                                                    Dim xqElem2 As XmlElement = doc.CreateElement("oref", jneg.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")
                                                                    xqElem2.InnerText = jneg.innertext
                                                                    xqElem1.AppendChild(xqElem2)
                                                                Next
                                                                xqElem0.AppendChild(xqElem1)
                                                            End If

                                                        Else
                                                            Dim EElem As XmlElement = doc.CreateElement("pref", NNodeAP1.LocalName, "http://fsrar.ru/WEGAIS/ProductRef_v2")
                                                            EElem.InnerText = NNodeAP1.InnerText
                                                            Posit2.AppendChild(EElem)
                                                        End If
                                                    Next

                                                Next

                                                LinePosition.AppendChild(LinePosition.OwnerDocument.ImportNode(Posit2, True))
                                                HNode1.AppendChild(HNode1.OwnerDocument.ImportNode(LinePosition, True))
                                            End If

                                        End If


                                    Next

                                End If
                            Next
                        End If
                    Next
                End If
            Next

            ' The request file is replaced on each call. RequestUTM sends the act from this path.
            If FileSystem.FileExists(ActWriteOnShopRequestPath) Then
                FileSystem.DeleteFile(ActWriteOnShopRequestPath)
                doc.Save(ActWriteOnShopRequestPath)
            Else
                doc.Save(ActWriteOnShopRequestPath)
            End If
            Dim ActWriteOnShopfilename As String = ""
            If Not (FileSystem.DirectoryExists("db\Archived Write-on")) Then
                FileSystem.CreateDirectory("db\Archived Write-on")
            End If
            ' The archive copy takes the first unused number from 1 to 10000. With -1 and -2
            ' present it writes ActWriteOnShopv2-3.xml, and if all 10000 exist no copy is written.
            For i As Integer = 1 To 10000
                ActWriteOnShopfilename = "db\Archived Write-on\" & "ActWriteOnShopv2" & "-" & (i).ToString & ".xml"
                If Not FileSystem.FileExists(ActWriteOnShopfilename) Then
                    doc.Save(ActWriteOnShopfilename)
                    Exit For
                End If
            Next

            Dim ActWriteOnShop_InpurText As String = ""

            Dim docAnsver As New XmlDocument
            'запись акта
            SetStatus("")

            ' In offline mode the act is built and archived but not sent, and the function returns
            ' no value.
            If OfflineMode = False Then
                Dim UTMReply As String = RequestUTM(url & "/opt/in/ActChargeOnShop_v2", ActWriteOnShopRequestPath)
                'обработка ответа от УТМ
                docAnsver.LoadXml(UTMReply)
                ' The reply's <url> text is the reply id, and if there are several the last one
                ' wins. With none, the last <error> text is returned with an "error: " prefix, and
                ' with neither the result is "".
                For Each UrlElement As System.Xml.XmlElement In docAnsver.GetElementsByTagName("url")
                    ActWriteOnShop_InpurText = UrlElement.FirstChild.Value
                Next
                If ActWriteOnShop_InpurText = "" Then
                    'ошибка в ответе
                    For Each ErrorElement As System.Xml.XmlElement In docAnsver.GetElementsByTagName("error")
                        ActWriteOnShop_InpurText = "error: " & ErrorElement.FirstChild.Value
                    Next

                End If
                ActWriteOnShop = ActWriteOnShop_InpurText


            End If

        Catch ex As Exception
            ErrorLogWrite(ex)
            ' Exceptions, including an unparsable UTM reply, come back as "error: " plus the
            ' message, which Button1_Click shows.
            ActWriteOnShop = "error: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The form caption doubles as the status line: the fixed title alone, or the title plus " - "
    ''' and msg when msg is not empty.
    ''' </summary>
    Sub SetStatus(Optional ByVal msg As String = "")
        Dim AppName As String = "Поставить на баланс в Торговый зал"
        If msg = "" Then
            Me.Text = AppName
        Else
            Me.Text = AppName & " - " & msg
        End If
    End Sub
    ''' <summary>
    ''' Polls the UTM outbox (/opt/out) for a &lt;url&gt; whose single replyId attribute equals the
    ''' pending id. Any match ends the wait, but only ticket documents add text to the message, so a
    ''' non-ticket match ends it with an empty message box.
    ''' </summary>
    Private Sub TmrAnswer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrAnswer.Tick
        If OfflineMode = False Then
            Dim docAnswer As New XmlDocument
            Dim ActWriteOnShopactf As Boolean = False
            Dim ActWriteOnShopax As String = ""
            Dim ActWriteOnShopcom As String = ""
            Dim ActWriteOnShoptc As String = ""
            Try
                'обработка всего пакета входящих, ожидание ответного тикета

                docAnswer.Load(LocalHost & "/opt/out")
                Dim ActWriteOnShopnodes As XmlNodeList = docAnswer.GetElementsByTagName("url")
                Dim ActWriteOnShopi As Integer
                For ActWriteOnShopi = 0 To ActWriteOnShopnodes.Count - 1
                    'проверка наличия аттрибутов
                    If ActWriteOnShopnodes(ActWriteOnShopi).Attributes.Count = 1 AndAlso ActWriteOnShopnodes(ActWriteOnShopi).Attributes(0).Name = "replyId" Then
                        If ActWriteOnShopnodes(ActWriteOnShopi).Attributes(0).Value = WaitAnswerGUID_OnShop Then
                            ActWriteOnShopactf = True
                            Dim xmlAnsActWriteOnShop As New XmlDocument
                            ' The url element's text is the address of the outgoing document, and
                            ' only tickets are read for comments.
                            If Get_XMLType(ActWriteOnShopnodes.Item(ActWriteOnShopi).InnerText) = "ns:Ticket" Then
                                'обработка ответов
                                ActWriteOnShopax = GetAtrib_Single(ActWriteOnShopnodes.Item(ActWriteOnShopi).InnerText, "tc:Comments")
                                ActWriteOnShopcom = GetAtrib_Single(ActWriteOnShopnodes.Item(ActWriteOnShopi).InnerText, "tc:OperationComment")

                                If ActWriteOnShopax <> "" Then
                                    ActWriteOnShoptc = ActWriteOnShoptc + ActWriteOnShopax + vbCrLf + vbCrLf
                                End If
                                If ActWriteOnShopcom <> "" Then
                                    ActWriteOnShoptc = ActWriteOnShoptc + ActWriteOnShopcom + vbCrLf + vbCrLf
                                End If


                                ' A ticket with neither comment still produces a line naming its
                                ' address.
                                If ActWriteOnShopax = "" And ActWriteOnShopcom = "" Then
                                    ActWriteOnShoptc = ActWriteOnShoptc + "Незвестный результат по ссылке " & ActWriteOnShopnodes.Item(ActWriteOnShopi).InnerText & vbCrLf + vbCrLf
                                End If

                                Call SetStatus("")

                            End If
                        End If
                    End If
                Next

                ' After a match the timer stops and the result is shown. The in-memory id, the
                ' wait file and Button1 are reset, the same clean-up as a cancel except for the
                ' caption.
                If ActWriteOnShopactf = True Then
                    TmrAnswer.Stop()
                    TmrAnswer.Enabled = False
                    MsgBox(ActWriteOnShoptc)
                    WaitAnswerGUID_OnShop = ""
                    Button1.Enabled = True

                    If FileSystem.FileExists(WaitOnShop_txt) Then
                        FileSystem.DeleteFile(WaitOnShop_txt)
                    End If

                End If

            Catch ex1 As System.SystemException
                ' Load or parse failures leave the wait in place, so the next tick tries again.
                ErrorLogWrite(ex1)
                ' The timer is held while the box is open, so boxes do not pile up.
                Dim Polling As Boolean = TmrAnswer.Enabled
                TmrAnswer.Stop()
                MsgBox(ex1.Message, MsgBoxStyle.Critical, "Ошибка!")
                TmrAnswer.Enabled = Polling
            End Try

        End If
    End Sub

    ''' <summary>
    ''' The reasons go into ComboBox1 in a fixed order, and "Пересортица" is preset as the text that
    ''' ActWriteOnShop writes into ainp:TypeChargeOn.
    ''' </summary>
    Private Sub Form3_2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ComboBox1.Items.Add("Пересортица")
        ComboBox1.Items.Add("Излишки")
        ComboBox1.Items.Add("Продукция, полученная до 01.01.2016")
        ComboBox1.Items.Add("Производство_Сливы")
        ComboBox1.Text = "Пересортица"

        'проверка на запущенность запросов 

        If FileSystem.FileExists(WaitOnShop_txt) Then
            ' A wait file means an act from an earlier opening is still unanswered. Its id is
            ' restored, polling resumes and Button1 becomes the red cancel button. One tick runs
            ' at once, so an answer that is already waiting shows without delay.
            WaitAnswerGUID_OnShop = FileSystem.ReadAllText(WaitOnShop_txt)

            TmrAnswer.Enabled = True
            DefTextButton1 = Button1.Text
            Button1.Text = strCancelAndNewRequest
            Button1.ForeColor = Color.Red
            Call SetStatus("Ожидание постановки...")
            Call TmrAnswer_Tick(Me, e)
        End If
        ' The caption shows the quantity total from the start.
        Call ReCalcBottle()

    End Sub

    ''' <summary>
    ''' A running tmrOst means alcocode requests are still pending, so closing asks first, since
    ''' their replies would not be collected. Otherwise the form closes at once. In both cases LV
    ''' and the form are cleared and disposed before closing.
    ''' </summary>
    Private Sub Form3_2_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            If tmrOst.Enabled = True Then
                If (System.Windows.Forms.MessageBox.Show(Me, "При выходе с этого окна, его содержимое не будет сохранено, а запросы не будут получены." & vbCrLf & vbCrLf & "Действительно выйти?", "Выполняются запросы", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes) Then
                    e.Cancel = False
                    Me.LV.Clear()
                    Me.LV.Dispose()
                    Me.Dispose()
                Else
                    e.Cancel = True
                End If
            Else
                e.Cancel = False
                Me.LV.Clear()
                Me.LV.Dispose()
                Me.Dispose()
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Control returns to Form3, which is refreshed and shown again once this form is gone.
    ''' </summary>
    Private Sub Form3_2_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            Me.LV.Clear()
            Me.LV.Dispose()
            Me.Dispose()
            Form3.Refresh()
            Form3.Show()
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Column last sorted. The starting value of -1 matches no column, so the first click sorts
    ''' ascending.
    ''' </summary>
    Private sortColumn As Integer = -1
    ''' <summary>
    ''' A new column sorts ascending, and the same column toggles the order. Assigning
    ''' ListViewItemSorter sorts the items at once, so ReCalcNumber then rewrites column 0 as 1 to n
    ''' in the new order.
    ''' </summary>
    Private Sub LV_ColumnClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles LV.ColumnClick
        If e.Column <> sortColumn Then 'Если щёлкнули по столбцу, который не сортирован, то устанавливаем сортировку по возрастанию
            ' Set the sort column to the new column.
            sortColumn = e.Column

            ' Set the sort order to ascending by default.

            LV.Sorting = SortOrder.Ascending
        Else
            If LV.Sorting = SortOrder.Ascending Then
                LV.Sorting = SortOrder.Descending
            Else 'Меняем сортировку на противоположную
                LV.Sorting = SortOrder.Ascending
            End If
        End If

        ' Ask the ListView to sort the data.
        LV.ListViewItemSorter = New ListViewItemComparer(e.Column, LV.Sorting)
        Call ReCalcNumber()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' Rows are added through FormAddAlcocodeToLV, shown modally with this form as owner, and
        ' the total is recounted afterwards.
        FormAddAlcocodeToLV.ShowDialog(Me)
        Call ReCalcBottle()
    End Sub

    ''' <summary>
    ''' Only the first selected row is removed, and any error is swallowed.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        'удаление списка выделеннвх строк ListView1
        If LV.SelectedIndices.Count <> 0 Then
            Try
                LV.Items.Item(LV.SelectedIndices(0)).Remove()
                Call ReCalcNumber()
                Call ReCalcBottle()
            Catch ex As Exception

            End Try
        End If


    End Sub

    ''' <summary>
    ''' Column 0 is a display number rewritten from the current order. ActWriteOnShop numbers its
    ''' positions separately.
    ''' </summary>
    Private Sub ReCalcNumber()
        For i As Integer = 0 To LV.Items.Count - 1
            LV.Items.Item(i).SubItems(0).Text = i + 1
        Next
    End Sub

    ''' <summary>
    ''' Collects the alcocodes (column 5) of rows still marked unknown and sends one
    ''' product-information request per code through QueryAPCode. It then starts tmrOst to poll for
    ''' the replies.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Try
            Dim Counter As Integer = 0
            ' ReDim leaves a single element set to Nothing, so AlcocodeForRequest(0) stays Nothing
            ' when no row is unknown, which the check below relies on. With unknown rows 2 and 5,
            ' the array ends with their two codes.
            ReDim AlcocodeForRequest(Counter)
            For i As Integer = 0 To LV.Items.Count - 1
                If LV.Items.Item(i).SubItems(1).Text = "<не найдено>" Then


                    ReDim Preserve AlcocodeForRequest(Counter)
                    AlcocodeForRequest(Counter) = LV.Items.Item(i).SubItems(5).Text

                    Counter += 1
                End If
            Next

            If AlcocodeForRequest(0) <> Nothing Then

                'запрос подтверждения операции
                Dim AnsActQueryOst As Integer = MsgBox("Выполнить запрос неизвестных алкокодов?" & vbCrLf & vbCrLf, MsgBoxStyle.YesNo)
                If AnsActQueryOst = vbYes Then
                    'запись акта
                    Call SetStatus("Обработка запроса...")
                    Dim AstCounter As Integer = 0
                    ' Each successful reply id is added to ReplyID_AP. The first one overwrites
                    ' element 0, because ReDim Preserve resizes the array to AstCounter + 1
                    ' elements. The buttons stay disabled until tmrost_Tick finds every id
                    ' answered.
                    For Each AlcoCode As Object In AlcocodeForRequest
                        Call SetStatus("Запрос " & AlcoCode & "...")

                        Dim QeryApReply As String = QueryAPCode(LocalHost, AlcoCode)
                        ' An empty reply, or one starting with "error", re-enables the buttons,
                        ' but the remaining codes in the list are still requested.
                        If Mid(QeryApReply, 1, 5) = "error" Or Mid(QeryApReply, 1, 5) = "" Then
                            MsgBox(QeryApReply)
                            Button1.Enabled = True
                            Button3.Enabled = True
                            Button4.Enabled = True
                            Button5.Enabled = True
                            MsgBox(QeryApReply)
                            Call SetStatus("")
                        Else
                            ReDim Preserve ReplyID_AP(AstCounter)
                            ReplyID_AP(AstCounter) = QeryApReply
                            AstCounter = AstCounter + 1
                            Button1.Enabled = False
                            Button3.Enabled = False
                            Button4.Enabled = False
                            Button5.Enabled = False
                            tmrOst.Start()
                            Call SetStatus("Ожидание информации...")
                        End If
                    Next

                End If

            Else
                MessageBox.Show("Неизвестных алкокодов не обнаружено")
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
            Call SetStatus("")
        End Try
    End Sub
    ''' <summary>
    ''' Runs while alcocode requests are pending. It first counts the non-empty ids, and with none
    ''' left it re-enables the buttons and stops itself, though the scan below still runs on this
    ''' tick.
    ''' </summary>
    Private Sub tmrost_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrOst.Tick
        Dim CounterReqA As Integer = 0

        For i As Integer = 0 To ReplyID_AP.Count - 1
            If ReplyID_AP(i) <> "" Then
                CounterReqA = CounterReqA + 1
            End If
        Next
        If CounterReqA = 0 Then
            Call SetStatus("")
            Button1.Enabled = True

            Button3.Enabled = True
            Button4.Enabled = True
            Button5.Enabled = True

            tmrOst.Enabled = False
        End If
        Dim doc As New XmlDocument
        Try
            For p As Integer = 0 To ReplyID_AP.Count - 1
                If ReplyID_AP(p) <> "" Then
                    ' The outbox is reloaded once for each pending id.
                    doc.Load(LocalHost & "/opt/out")

                    Dim nodes As XmlNodeList = doc.GetElementsByTagName("url")
                    Dim i As Integer
                    For i = 0 To nodes.Count - 1
                        'проверка наличия аттрибутов
                        If nodes.Item(i).Attributes.Count = 1 AndAlso nodes.Item(i).Attributes.Item(0).Name = "replyId" Then
                            If nodes.Item(i).Attributes.Item(0).Value = ReplyID_AP(p) Then
                                Dim xmlAnsAC As New XmlDocument
                                ' A ticket answer is only shown and ends that request. Any other
                                ' document is taken as the product information.
                                If Get_XMLType(nodes.Item(i).InnerText) = "ns:Ticket" Then
                                    ReplyID_AP(p) = ""
                                    MsgBox(GetAtrib_Single(nodes.Item(i).InnerText, "tc:Comments"))
                                Else
                                    ' The reply is saved under the archive name that
                                    ' ActWriteOnShop's fallback looks for, then FillAp fills the
                                    ' table from it. If loading or saving fails, the id stays
                                    ' pending and is tried again on the next tick.
                                    xmlAnsAC.Load(nodes.Item(i).InnerText)

                                    Dim Alccd As String = GetAtrib_Single(nodes.Item(i).InnerText, "pref:AlcCode")

                                    Try
                                        Dim pathtoQueryAP As String = "db\Archived QueryAP\" & Alccd & "-QueryAPCode" & ".xml"
                                        xmlAnsAC.Save(pathtoQueryAP)
                                        ReplyID_AP(p) = ""
                                        'Post обработка и заполнение остатков
                                        Call FillAp(pathtoQueryAP)
                                    Catch ex2 As Exception
                                        ErrorLogWrite(ex2)
                                    End Try
                                End If
                            End If
                        End If

                    Next
                End If
            Next
        Catch ex As Exception
            ErrorLogWrite(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Runs once per start, because Timer1.Enabled is set False at the end of every tick, even
    ''' right after the restart inside the branch. When isFindedNegativeOst is set, it offers to
    ''' drop a leading "-" from every quantity, so "-3.0000" becomes "3.0000". The flag is cleared
    ''' whatever the answer.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            If isFindedNegativeOst = True Then
                Timer1.Stop()
                Dim t As Integer = MsgBox("Найдены отрицательные остатки по остаткам продуцкии" & vbCrLf & vbCrLf & "Перевести все позиции в положительные?", MsgBoxStyle.YesNo)
                If t = vbYes Then
                    For i As Integer = 0 To LV.Items.Count - 1
                        ' The inner loop repeats the same column 4 check once per column. After
                        ' the first pass a single minus is gone, so the later passes change
                        ' nothing.
                        For j As Integer = 1 To LV.Columns.Count - 1
                            Dim LvText As String = LV.Items.Item(i).SubItems(4).Text
                            If Strings.Left(LvText, 1) = "-" Then
                                LV.Items.Item(i).SubItems(4).Text = Strings.Right(LvText, LvText.Length - 1)
                            End If
                        Next
                    Next
                End If
                isFindedNegativeOst = False
                Timer1.Start()
            End If
            Timer1.Enabled = False
            Call ReCalcBottle()
        Catch ex As Exception
            ErrorLogWrite(ex)
            Timer1.Enabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Reads an archived product-information reply and writes its fields into the LV row whose
    ''' alcocode matches. For each product under rap:Products it collects the product fields, the
    ''' producer and the importer, then updates the first row whose column 5 equals the file's
    ''' pref:AlcCode. If no row matches, nothing changes.
    ''' </summary>
    Sub FillAp(ByVal PathToQueryAPfile As String)
        Try
            'при получении ответа на запрос остатков очищается поле для записи нового остатка и выводятся данные АП в LV
            If FileSystem.FileExists(PathToQueryAPfile) Then
                Dim docQueryAP As XmlDocument = New XmlDocument
                docQueryAP.Load(PathToQueryAPfile)
                Dim rootAP As XmlNode = docQueryAP.GetElementsByTagName("rap:Products").Item(0)
                Dim CoProducts As Integer = rootAP.ChildNodes.Count


                Dim childnodesAP As XmlNodeList
                Dim i As Integer

                For i = 0 To CoProducts - 1

                    childnodesAP = rootAP.ChildNodes.Item(i).ChildNodes

                    Dim alccode As String = ""
                    Dim fullname As String = ""
                    Dim capacity As String = ""
                    Dim alcVolume As String = ""

                    Dim productVcode As String = ""
                    Dim OrgRegId As String = ""
                    Dim OrgINN As String = ""
                    Dim OrgKPP As String = ""
                    Dim OrgCountry As String = ""
                    Dim OrgRegionCode As String = ""
                    Dim OrgFullName As String = ""
                    Dim OrgShortName As String = ""
                    Dim OrgADRegId As String = ""
                    Dim OrgADINN As String = ""
                    Dim OrgADShortName As String = ""
                    Dim OrgADAddress As String = ""
                    Dim OrgFullAddress As String = ""
                    Dim typefromrest As String = ""

                    For Each WK1 As System.Xml.XmlNode In childnodesAP

                        If WK1.Name = "pref:AlcCode" Then
                            alccode = WK1.InnerText
                        End If
                        If WK1.Name = "pref:FullName" Then
                            fullname = WK1.InnerText
                        End If
                        If WK1.Name = "pref:Capacity" Then
                            capacity = WK1.InnerText
                        End If
                        If WK1.Name = "pref:AlcVolume" Then
                            alcVolume = WK1.InnerText
                        End If
                        If WK1.Name = "pref:ProductVCode" Then
                            productVcode = WK1.InnerText
                        End If
                        If WK1.Name = "pref:UnitType" Then
                            typefromrest = WK1.InnerText
                        End If
                        If WK1.Name = "pref:Producer" Then
                            For Each WK2 As System.Xml.XmlElement In WK1
                                For Each WK3 As Object In WK2
                                    ' If WK3 is a text node, or WK2 is an address, then WK2 is
                                    ' itself a field directly under Producer and is matched by
                                    ' WK2's name. Otherwise WK2 is an organisation wrapper, and
                                    ' WK3 is one of its fields, matched by its own name.
                                    If (WK3.name = "#text" Or WK2.Name = "oref:address") Then
                                        If WK2.Name = "oref:ClientRegId" Then
                                            OrgRegId = WK3.InnerText
                                        End If
                                        If WK2.Name = "oref:INN" Then
                                            OrgINN = WK3.InnerText
                                        End If
                                        If WK2.Name = "oref:KPP" Then
                                            OrgKPP = WK3.InnerText
                                        End If
                                        If WK2.Name = "oref:FullName" Then
                                            OrgFullName = WK3.InnerText
                                        End If
                                        If WK2.Name = "oref:ShortName" Then
                                            OrgShortName = WK3.InnerText
                                        End If
                                        If WK2.Name = "oref:address" Then
                                            ' For an address directly under Producer, WK3 is each
                                            ' address field, and its text child supplies the
                                            ' value.
                                            For Each adr As Object In WK3
                                                If WK3.Name = "oref:Country" Then
                                                    OrgCountry = adr.InnerText
                                                End If
                                                If WK3.Name = "oref:RegionCode" Then
                                                    OrgRegionCode = adr.InnerText
                                                End If
                                                If WK3.Name = "oref:description" Then
                                                    OrgFullAddress = adr.InnerText
                                                End If
                                            Next
                                        End If
                                    Else
                                        If WK3.Name = "oref:ClientRegId" Then
                                            OrgRegId = WK3.InnerText
                                        End If
                                        If WK3.Name = "oref:INN" Then
                                            OrgINN = WK3.InnerText
                                        End If
                                        If WK3.Name = "oref:KPP" Then
                                            OrgKPP = WK3.InnerText
                                        End If
                                        If WK3.Name = "oref:FullName" Then
                                            OrgFullName = WK3.InnerText
                                        End If
                                        If WK3.Name = "oref:ShortName" Then
                                            OrgShortName = WK3.InnerText
                                        End If
                                        ' A wrapped address is read field by field, keeping the
                                        ' country, the region code and the description.
                                        If WK3.Name = "oref:address" Then
                                            For Each adr As System.Xml.XmlElement In WK3
                                                If adr.Name = "oref:Country" Then
                                                    OrgCountry = adr.InnerText
                                                End If
                                                If adr.Name = "oref:RegionCode" Then
                                                    OrgRegionCode = adr.InnerText
                                                End If
                                                If adr.Name = "oref:description" Then
                                                    OrgFullAddress = adr.InnerText
                                                End If
                                            Next
                                        End If
                                    End If
                                Next
                            Next
                        End If

                        ' Importer fields are flat apart from the address, from which only the
                        ' description is kept.
                        If WK1.Name = "pref:Importer" Then
                            For Each WK21 As System.Xml.XmlElement In WK1
                                If WK21.Name = "oref:ClientRegId" Then
                                    OrgADRegId = WK21.InnerText
                                End If
                                If WK21.Name = "oref:INN" Then
                                    OrgADINN = WK21.InnerText
                                End If
                                If WK21.Name = "oref:ShortName" Then
                                    OrgADShortName = WK21.InnerText
                                End If

                                If WK21.Name = "oref:address" Then
                                    For Each adr As System.Xml.XmlElement In WK21


                                        If adr.Name = "oref:description" Then
                                            OrgADAddress = adr.InnerText
                                        End If
                                    Next
                                End If



                            Next
                        End If
                    Next

                    ' The row is matched by the pref:AlcCode that GetAtrib_Single reads from the
                    ' file, not by the alccode collected above, so every product in the file
                    ' updates the same row.
                    Dim AlcFromFile As String = GetAtrib_Single(PathToQueryAPfile, "pref:AlcCode")
                    For k As Integer = 0 To LV.Items.Count - 1
                        If LV.Items.Item(k).SubItems(5).Text = AlcFromFile Then
                            ' Writing the product name over column 1 removes the "<не найдено>"
                            ' marker, so IsUnknownProduct no longer counts this row unless the
                            ' name came back empty.
                            LV.Items.Item(k).SubItems(1).Text = fullname
                            LV.Items.Item(k).SubItems(2).Text = capacity
                            LV.Items.Item(k).SubItems(3).Text = alcVolume
                            LV.Items.Item(k).SubItems(6).Text = typefromrest
                            LV.Items.Item(k).SubItems(7).Text = productVcode
                            LV.Items.Item(k).SubItems(8).Text = OrgShortName
                            LV.Items.Item(k).SubItems(9).Text = OrgFullName
                            LV.Items.Item(k).SubItems(10).Text = OrgINN
                            LV.Items.Item(k).SubItems(11).Text = OrgKPP
                            LV.Items.Item(k).SubItems(12).Text = OrgRegId
                            LV.Items.Item(k).SubItems(13).Text = OrgCountry
                            LV.Items.Item(k).SubItems(14).Text = OrgRegionCode
                            LV.Items.Item(k).SubItems(15).Text = OrgFullAddress
                            LV.Items.Item(k).SubItems(16).Text = OrgADRegId
                            LV.Items.Item(k).SubItems(17).Text = OrgADINN
                            LV.Items.Item(k).SubItems(18).Text = OrgADShortName
                            LV.Items.Item(k).SubItems(19).Text = OrgADAddress

                            Exit For
                        End If

                    Next

                Next

            End If

        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Sums the quantity column over all rows and shows the total in the caption, so rows "12.0000"
    ''' and "3.0000" show "15 единиц".
    ''' </summary>
    Private Sub ReCalcBottle()
        Dim StrCountConvert As String = ""
        Dim CountConvert As Double = 0
        Call SetStatus("Выполняется подсчёт количества единиц продукции...")
        For i As Integer = 0 To LV.Items.Count - 1
            StrCountConvert = LV.Items.Item(i).SubItems(4).Text
            Try
                ' The dot becomes a comma because CDbl parses with the current culture, which is
                ' expected to use a comma as decimal separator. CountConvert is a Double, so
                ' "1.5000" twice gives 3. Empty or non-numeric cells are logged and skipped.
                CountConvert = CountConvert + CDbl(StrCountConvert.Replace(".", ","))
            Catch ex As Exception
                ErrorLogWrite(ex)
            End Try


        Next
        ' The progress text set above is replaced here by the total.
        Call SetStatus(CountConvert.ToString() & " единиц")
    End Sub

    ''' <summary>
    ''' The write-off act field is shown only for "Пересортица" and is cleared for any other reason,
    ''' so a value typed for it does not linger.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        LabelWOF.Visible = (ComboBox1.SelectedItem = "Пересортица")
        TextBoxWOF.Visible = (ComboBox1.SelectedItem = "Пересортица")
        If ComboBox1.SelectedItem <> "Пересортица" Then TextBoxWOF.Text = ""
    End Sub

End Class
