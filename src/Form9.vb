''' <summary>
''' Shows one waybill file, the path held in LoadedTTNForAdvancedView, as a table of its positions,
''' and sends accept, reject and repeal requests for it, then polls the local service at LocalHost
''' for the reply. State survives between sessions in small files. A WaitAnswer_&lt;name&gt;.txt
''' holds the reply GUID, a _Operation.txt holds the label of the requested operation, a _Repeal.txt
''' is a flag, and a -TransitInfo.xml beside the waybill records the final outcome. On load the form
''' reads TransitInfo to lock a finished waybill, derives the wait-file paths, fills the list and
''' resumes polling if a GUID file still exists. The request buttons persist the GUID and start
''' TmrAnswer; the tick handler matches replies by replyId, and on a final outcome it writes
''' TransitInfo and removes the wait files through NoWaitAnswer.
''' </summary>
Public Class Form9

    'Папка с отправленными и полученными файлами ТТН
    Public TTN_FolderRSA As String = "db\Archived TTN\" & RSA & "\"
    'GUID ТТН, который ожидает ответа из ЕГАИС - для Рабочего стола
    Public WaitAnswer_GUID As String = ""
    'Файл *-WaitAnswerWayBillAct_GUID.txt с GUID ТТН, по которому идет ожидание ответа
    Public WaitAnswerWayBillAct_GUID_txt = ""
    'Файл с типом операца по накладной
    Public WaitAnswer_Operation_file As String = ""
    'Файл с признаком ожидания распорведения от поставщика
    Dim WaitAnswer_Repeal_file As String = ""
    ''' <summary>
    ''' Index of the column last clicked in LV; -1 matches no real column, so the first click on any
    ''' column starts an ascending sort.
    ''' </summary>
    Dim sortColumn As Integer = -1


    ''' <summary>
    ''' Startup order matters here: the title is set, any recorded outcome is applied, then the
    ''' wait-file paths are derived before LoadWayBill and before the GUID check, because that check
    ''' and the tick handler both read those paths.
    ''' </summary>
    Private Sub Form9_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Builds the title from the waybill's name, provider, date and sum; Date.Parse uses
            ' the current culture, so a date it cannot read throws into the outer Catch and the
            ' rest of the load is skipped.
            Me.Text = "Накладная " & GetWayBill_Name(LoadedTTNForAdvancedView) & " от " & GetWayBill_Provider(LoadedTTNForAdvancedView) & " (" & Date.Parse(GetWayBill_Date(LoadedTTNForAdvancedView)).ToLongDateString & ") на сумму " & GetWayBill_Summ(LoadedTTNForAdvancedView) & " " & System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol

            'Проверяем, если ТТН свёрнута
            Dim TransitFile As String = Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-TransitInfo.xml"
            ' A TransitInfo file exists only after WriteTransitInfo recorded an outcome; its
            ' presence means the waybill was already processed, so the operation buttons are
            ' locked below.
            If FileIO.FileSystem.FileExists(TransitFile) Then
                Dim ActDocTransit As New Xml.XmlDocument
                Try
                    ' A load failure is ignored here; the document then stays empty, the loop
                    ' finds no WayBillTransit element, and the CDate calls below throw into the
                    ' outer Catch.
                    ActDocTransit.Load(TransitFile)
                Catch ex As Exception
                End Try
                Dim ActLastattr, ActLastattrDate As String
                ' The file has the fixed shape written by WriteTransitInfo: one WayBillTransit
                ' root with Act (the outcome label) and ActDate (the time it was written) as
                ' children.
                For Each elem As Xml.XmlElement In ActDocTransit.GetElementsByTagName("WayBillTransit")
                    For Each TicketElem As Xml.XmlElement In elem
                        If TicketElem.Name = "Act" Then ActLastattr = TicketElem.FirstChild.Value
                        If TicketElem.Name = "ActDate" Then ActLastattrDate = TicketElem.FirstChild.Value
                    Next
                Next
                SetStateOperationsButtons(False)
                ' ActDate was written from Date.Now as text in the current culture, so CDate reads
                ' it back as long as the culture has not changed; for example Act "Принята" gives
                ' a title suffix of that label plus the long date and time.
                SetStatus(ActLastattr & " " & CDate(ActLastattrDate).ToLongDateString & " " & CDate(ActLastattrDate).ToLongTimeString)
            End If

            'Устанавливаем имя файла, где хранится ожидающий GUID
            WaitAnswerWayBillAct_GUID_txt = TTN_FolderRSA & "WaitAnswer_" & FileIO.FileSystem.GetName(Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4)) & ".txt"
            'Устаналиваем файл операции по накладной
            WaitAnswer_Operation_file = TTN_FolderRSA & "WaitAnswer_" & FileIO.FileSystem.GetName(Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4)) & "_Operation.txt"
            'Устанавливаем имя файла, где хранится признак ожидания распроведения от поставщика
            WaitAnswer_Repeal_file = TTN_FolderRSA & "WaitAnswer_" & FileIO.FileSystem.GetName(Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4)) & "_Repeal.txt"

            ' Filling the list does not depend on the wait state, so a waybill that is still
            ' waiting still shows its positions.
            LoadWayBill()

            'Включаем ожидание ответа, если необходимо
            If FileIO.FileSystem.FileExists(WaitAnswerWayBillAct_GUID_txt) Then
                ' A surviving GUID file means a request was sent in an earlier session and its
                ' reply never completed; the GUID is reloaded so TmrAnswer_Tick can match the
                ' reply again.
                WaitAnswer_GUID = FileIO.FileSystem.ReadAllText(WaitAnswerWayBillAct_GUID_txt)
                ' The repeal flag file is created by the tick handler once the repeal request
                ' itself is accepted, so its presence means the supplier's answer is still
                ' pending.
                If FileIO.FileSystem.FileExists(WaitAnswer_Repeal_file) Then
                    SetStatus("Ожидание распроведения от поставщика...")
                Else
                    SetStatus("Ожидание ответа по накладной из ЕГАИС...")
                End If
                TmrAnswer.Enabled = True
                ' While waiting, accept, reject and the two other operation buttons are locked,
                ' and only the reset button stays usable, so a second request cannot overwrite the
                ' stored GUID.
                SetStateOperationsButtons(False)
                ButtonRepeal.Enabled = False
                ButtonNoWait.Enabled = True
                ' Calls the tick handler directly so a reply that is already available is handled
                ' at once, without waiting for the first timer interval.
                TmrAnswer_Tick(Me, e)
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the whole title from the waybill on each call instead of appending to the current
    ''' title, so repeated status messages never stack; an empty msg restores the plain title.
    ''' </summary>
    Private Sub SetStatus(Optional ByVal msg As String = "")
        'msg - сообщение
        Try
            If msg <> "" Then
                ' The message follows a "  -  " separator after the currency symbol. The waybill
                ' data is reread through the Get* helpers on every call.
                Me.Text = "Накладная " & GetWayBill_Name(LoadedTTNForAdvancedView) & " от " & GetWayBill_Provider(LoadedTTNForAdvancedView) & " (" & Date.Parse(GetWayBill_Date(LoadedTTNForAdvancedView)).ToLongDateString & ") на сумму " & GetWayBill_Summ(LoadedTTNForAdvancedView) & " " & System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol + "  -  " + msg
            Else
                Me.Text = "Накладная " & GetWayBill_Name(LoadedTTNForAdvancedView) & " от " & GetWayBill_Provider(LoadedTTNForAdvancedView) & " (" & Date.Parse(GetWayBill_Date(LoadedTTNForAdvancedView)).ToLongDateString & ") на сумму " & GetWayBill_Summ(LoadedTTNForAdvancedView) & " " & System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol
            End If
        Catch ex As Exception
            ' A failure here, such as an unparsable waybill date, is only logged and the title
            ' keeps its previous text.
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears LV and rebuilds the 27 columns, then adds one row per child of the waybill's Content
    ''' element. The subitem order below must match the column order here and the cell order in
    ''' saveExcelFile.
    ''' </summary>
    Private Sub LoadWayBill()
        'Чтение XML-документа транспортного контейнера (ТТН)
        Try
            ' Clear removes columns as well as items, which is why every column is added again on
            ' each call.
            LV.Clear()
            With LV
                .View = View.Details
                .CheckBoxes = False
                .GridLines = True
                .Columns.Add("№", 30)
                .Columns.Add("Наименование", 400)
                .Columns.Add("Количество/декалитры", 160)
                .Columns.Add("Цена", 75)
                .Columns.Add("Сумма", 75)
                .Columns.Add("Объём", 70)
                .Columns.Add("Крепость", 70)
                .Columns.Add("Алкокод", 150)
                .Columns.Add("Справка А", 150)
                .Columns.Add("Справка Б", 150)
                .Columns.Add("Код продукта")
                .Columns.Add("Производитель", 120)
                .Columns.Add("Производитель (полностью)", 200)
                .Columns.Add("ИНН", 80)
                .Columns.Add("КПП", 80)
                .Columns.Add("FSRAR_ID", 100)
                .Columns.Add("Код страны")
                .Columns.Add("Код региона")
                .Columns.Add("Адрес")
                .Columns.Add("Импортёр", 120)
                .Columns.Add("Импортёр (полностью)", 200)
                .Columns.Add("ИНН импортёра", 80)
                .Columns.Add("КПП импортёра", 80)
                .Columns.Add("FSRAR_ID импортёра", 100)
                .Columns.Add("Код страны импортёра")
                .Columns.Add("Код региона импортёра")
                .Columns.Add("Адрес импортёра")
            End With

            LV.FullRowSelect = True

            Dim strXMLTTN As String = LoadedTTNForAdvancedView
            ' A missing waybill file leaves the list with headers and no rows, and no error is
            ' raised.
            If FileIO.FileSystem.FileExists(strXMLTTN) Then
                Dim WaitTTN As New Xml.XmlDocument
                WaitTTN.Load(strXMLTTN)
                ' Waybill formats differ only in the namespace prefix of Content, so the prefixes
                ' wb, wb2, wb3 and wb4 are tried in turn and the first that finds an element is
                ' used.
                Dim nodes As Xml.XmlNodeList = WaitTTN.GetElementsByTagName("wb:Content")
                If nodes.Count <= 0 Then
                    nodes = WaitTTN.GetElementsByTagName("wb2:Content")
                    If nodes.Count <= 0 Then
                        nodes = WaitTTN.GetElementsByTagName("wb3:Content")
                        If nodes.Count <= 0 Then
                            nodes = WaitTTN.GetElementsByTagName("wb4:Content")
                        End If
                    End If
                End If
                ' Takes the first Content element. If no prefix matched, Item(0) is Nothing and
                ' the ChildNodes access throws into the outer Catch, so rows added so far stay in
                ' the list.
                Dim WaitTTNContent As Xml.XmlNode = nodes.Item(0)
                ' Each child of Content is one position; its index i gives the displayed row
                ' number i + 1.
                For i As Integer = 0 To WaitTTNContent.ChildNodes.Count - 1
                    Dim WaitTTNPosition As Xml.XmlNodeList = WaitTTNContent.ChildNodes.Item(i).ChildNodes
                    Dim p_Quantity As String = ""
                    Dim p_InformF1, p_InformF2, p_Name, p_AlcCode, p_Price, p_Capacity As String
                    Dim p_AlcVolume, p_ProductVCode As String
                    Dim p_ClientRegId, p_INN, p_KPP, p_ProduserFullName As String
                    Dim p_CountrySSTCode, p_RegionCode, p_ProduserShortName, p_description As String
                    Dim p_ClientRegIdImporter, p_INNImporter, p_KPPImporter, p_ImporterShortName, p_ImporterCountrySSTCode As String
                    Dim p_ImporterRegionCode, p_ImporterFullName, p_Importeraddress As String
                    ' Every field starts as an empty string, so a tag missing from a position
                    ' yields an empty cell. Only Quantity and Price also feed the CDbl sum below.
                    p_InformF1 = "" : p_Quantity = "" : p_InformF2 = "" : p_Name = "" : p_AlcCode = "" : p_Price = "" : p_Capacity = "" : p_AlcVolume = "" : p_ProductVCode = ""
                    p_ClientRegId = "" : p_INN = "" : p_KPP = "" : p_ProduserFullName = "" : p_CountrySSTCode = "" : p_RegionCode = "" : p_description = ""
                    p_ClientRegIdImporter = "" : p_INNImporter = "" : p_KPPImporter = "" : p_Importeraddress = "" : p_ImporterCountrySSTCode = "" : p_ImporterRegionCode = ""
                    p_ProduserShortName = "" : p_ImporterShortName = "" : p_ImporterFullName = ""

                    ' Fields are matched by LocalName, so the namespace prefix of each tag is
                    ' ignored, as it differs between waybill formats.
                    For Each attr As Xml.XmlNode In WaitTTNPosition
                        If attr.LocalName = "Quantity" Then
                            p_Quantity = attr.InnerText
                        End If

                        If attr.LocalName = "Price" Then
                            p_Price = attr.InnerText
                        End If

                        ' The form-A registration id appears under InformA, InformF1 or FARegId,
                        ' either in a RegId or InformF1 child or as the element's own text.
                        If attr.LocalName = "InformA" Or attr.LocalName = "InformF1" Or attr.LocalName = "FARegId" Then

                            For Each attr1 As Xml.XmlNode In attr
                                If attr1.LocalName = "RegId" Or attr1.LocalName = "InformF1" Then
                                    p_InformF1 = attr1.InnerText
                                End If
                                Try
                                    ' An element child has a Nothing Value, which VB compares as
                                    ' equal to "", so this branch takes only text children; it
                                    ' covers the case where the id is the direct text of FARegId.
                                    If attr1.Value <> "" Then
                                        p_InformF1 = attr1.InnerText
                                    End If
                                Catch ex As Exception
                                    ErrorLogWrite(ex)
                                End Try
                            Next
                        End If

                        ' The form-B id sits one level deeper, inside an item element, as a BRegId
                        ' or F2RegId element or as that item's own text. If several items exist,
                        ' the last one read wins.
                        If attr.LocalName = "InformB" Or attr.LocalName = "InformF2" Then

                            For Each attr1 As Xml.XmlNode In attr
                                If attr1.LocalName = "InformBItem" Or attr1.LocalName = "InformF2Item" Or attr1.LocalName = "F2RegId" Then
                                    For Each attr2 As Xml.XmlNode In attr1
                                        If attr2.LocalName = "BRegId" Or attr2.LocalName = "F2RegId" Then
                                            p_InformF2 = attr2.InnerText
                                        End If
                                        Try
                                            ' Same rule as for form A: only a text node has a
                                            ' non-empty Value here, so text placed directly inside
                                            ' the item is taken.
                                            If attr2.Value <> "" Then
                                                p_InformF2 = attr2.InnerText
                                            End If
                                        Catch ex As Exception
                                            ErrorLogWrite(ex)
                                        End Try
                                    Next
                                End If
                            Next
                        End If

                        ' Product carries the name, alcohol code, capacity, strength, product
                        ' code, and the producer and importer blocks.
                        If attr.LocalName = "Product" Then

                            For Each attr1 As Xml.XmlNode In attr
                                If attr1.LocalName = "AlcCode" Then
                                    p_AlcCode = attr1.InnerText
                                End If
                                If attr1.LocalName = "FullName" Then
                                    p_Name = attr1.InnerText
                                End If
                                If attr1.LocalName = "Capacity" Then
                                    p_Capacity = attr1.InnerText
                                End If
                                If attr1.LocalName = "AlcVolume" Then
                                    p_AlcVolume = attr1.InnerText
                                End If
                                If attr1.LocalName = "ProductVCode" Then
                                    p_ProductVCode = attr1.InnerText
                                End If
                                ' The producer may be wrapped in a UL, FO or TS element or written
                                ' with its fields directly under Producer. The first loop reads
                                ' the wrapped form and the second the direct form, so either
                                ' layout fills the same fields.
                                If attr1.LocalName = "Producer" Then
                                    ' The loop variable is typed XmlElement, so every child of
                                    ' Producer is cast to an element as it is read.
                                    For Each attr2 As Xml.XmlElement In attr1
                                        If attr2.LocalName = "UL" Or attr2.LocalName = "UL" Or attr2.LocalName = "FO" Or attr2.LocalName = "TS" Then
                                            For Each attr3 As Xml.XmlElement In attr2
                                                If attr3.LocalName = "ClientRegId" Then p_ClientRegId = attr3.InnerText
                                                If attr3.LocalName = "INN" Then p_INN = attr3.InnerText
                                                If attr3.LocalName = "KPP" Then p_KPP = attr3.InnerText
                                                If attr3.LocalName = "FullName" Then p_ProduserFullName = attr3.InnerText
                                                If attr3.LocalName = "ShortName" Then p_ProduserShortName = attr3.InnerText
                                                ' Inside address, Country, RegionCode and
                                                ' description feed the producer country, region and
                                                ' address columns.
                                                If attr3.LocalName = "address" Then
                                                    For Each attr4 As Xml.XmlElement In attr3
                                                        If attr4.LocalName = "Country" Then p_CountrySSTCode = attr4.InnerText
                                                        If attr4.LocalName = "RegionCode" Then p_RegionCode = attr4.InnerText
                                                        If attr4.LocalName = "description" Then p_description = attr4.InnerText
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next

                                    ' Reads the layout with no wrapper element. For the wrapped
                                    ' layout these names do not occur at this level, so nothing
                                    ' read in the first loop is overwritten.
                                    For Each attr2 As Xml.XmlElement In attr1
                                        If attr2.LocalName = "ClientRegId" Then p_ClientRegId = attr2.InnerText
                                        If attr2.LocalName = "INN" Then p_INN = attr2.InnerText
                                        If attr2.LocalName = "KPP" Then p_KPP = attr2.InnerText
                                        If attr2.LocalName = "FullName" Then p_ProduserFullName = attr2.InnerText
                                        If attr2.LocalName = "ShortName" Then p_ProduserShortName = attr2.InnerText
                                        If attr2.LocalName = "address" Then
                                            For Each attr3 As Xml.XmlElement In attr2
                                                If attr3.LocalName = "Country" Then p_CountrySSTCode = attr3.InnerText
                                                If attr3.LocalName = "RegionCode" Then p_RegionCode = attr3.InnerText
                                                If attr3.LocalName = "description" Then p_description = attr3.InnerText
                                            Next
                                        End If
                                    Next
                                End If

                                ' Importer fields are read only in the direct layout, with no UL,
                                ' FO or TS wrapper, into their own set of variables.
                                If attr1.LocalName = "Importer" Then
                                    For Each attr2 As Xml.XmlElement In attr1
                                        If attr2.LocalName = "ClientRegId" Then p_ClientRegIdImporter = attr2.InnerText
                                        If attr2.LocalName = "INN" Then p_INNImporter = attr2.InnerText
                                        If attr2.LocalName = "KPP" Then p_KPPImporter = attr2.InnerText
                                        If attr2.LocalName = "ShortName" Then p_ImporterShortName = attr2.InnerText
                                        If attr2.LocalName = "FullName" Then p_ImporterFullName = attr2.InnerText
                                        If attr2.LocalName = "address" Then
                                            For Each attr3 As Xml.XmlElement In attr2
                                                If attr3.LocalName = "Country" Then p_ImporterCountrySSTCode = attr3.InnerText
                                                If attr3.LocalName = "RegionCode" Then p_ImporterRegionCode = attr3.InnerText
                                                If attr3.LocalName = "description" Then p_Importeraddress = attr3.InnerText
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next

                    ' The row number becomes column 0 (№); the subitems below follow the column
                    ' headers exactly, 26 more cells for 27 columns in total.
                    Dim newListItem As ListViewItem = LV.Items.Add(i + 1)
                    newListItem.SubItems.Add(p_Name)
                    ' The decimal point in the file is replaced by a comma for display, for
                    ' example "12.5" shows as "12,5".
                    newListItem.SubItems.Add(Replace(p_Quantity, ".", ","))
                    newListItem.SubItems.Add(p_Price & " " & System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol)
                    ' Sum = quantity × price. With a culture whose decimal separator is a comma,
                    ' "12.5" and "100.50" become 12,5 and 100,50, giving 1256,25. An empty
                    ' quantity or price makes CDbl throw, which ends the load in the outer Catch.
                    newListItem.SubItems.Add(CDbl(Replace(p_Quantity, ".", ",")) * CDbl(Replace(p_Price, ".", ",")) & " " & System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol)
                    newListItem.SubItems.Add(p_Capacity)
                    newListItem.SubItems.Add(p_AlcVolume)
                    newListItem.SubItems.Add(p_AlcCode)
                    newListItem.SubItems.Add(p_InformF1)
                    newListItem.SubItems.Add(p_InformF2)
                    newListItem.SubItems.Add(p_ProductVCode)
                    newListItem.SubItems.Add(p_ProduserShortName)
                    newListItem.SubItems.Add(p_ProduserFullName)
                    newListItem.SubItems.Add(p_INN)
                    newListItem.SubItems.Add(p_KPP)
                    newListItem.SubItems.Add(p_ClientRegId)
                    newListItem.SubItems.Add(p_CountrySSTCode)
                    newListItem.SubItems.Add(p_RegionCode)
                    newListItem.SubItems.Add(p_description)
                    newListItem.SubItems.Add(p_ImporterShortName)
                    newListItem.SubItems.Add(p_ImporterFullName)
                    newListItem.SubItems.Add(p_INNImporter)
                    newListItem.SubItems.Add(p_KPPImporter)
                    newListItem.SubItems.Add(p_ClientRegIdImporter)
                    newListItem.SubItems.Add(p_ImporterCountrySSTCode)
                    newListItem.SubItems.Add(p_ImporterRegionCode)
                    newListItem.SubItems.Add(p_Importeraddress)
                Next

            End If

        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try

    End Sub

    Private Sub Form9_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

    End Sub

    ''' <summary>
    ''' Closing this form brings Form6 back into view.
    ''' </summary>
    Private Sub Form9_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Form6.Show()
    End Sub

    ''' <summary>
    ''' Accept button. It sends an accepting act for the waybill's registration id, then stores the
    ''' reply GUID and the label "Принята" so that TmrAnswer_Tick and a later Form9_Load can follow
    ''' the reply.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' OfflineMode blocks every server request, so only a warning is shown.
        If OfflineMode = False Then
            Try
                Dim buttons As MsgBoxStyle = MsgBoxStyle.YesNo Or MsgBoxStyle.Information
                Dim result As MsgBoxResult
                result = MsgBox("Вы действительно хотите ПРИНЯТЬ накладную?", buttons, "Внимание")
                If result = MsgBoxResult.Yes Then
                    SetStatus("Обработка запроса...")
                    Dim Result_WayBillAct As String = ""
                    ' The version string selects which WayBillAct variant builds the act. A
                    ' version not listed in the four checks leaves the result empty, which is
                    ' handled as a failure below.
                    Dim WayBillVersion As String = GetWayBill_Version(LoadedTTNForAdvancedView)

                    ' The registration id comes from the -FormBRegInfo.xml file stored beside the
                    ' waybill (element wbr:WBRegId). The last argument True asks for acceptance;
                    ' Button3 passes False.
                    If WayBillVersion = "WayBill" Then Result_WayBillAct = WayBillAct(LocalHost, GetAtrib_Single(Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-FormBRegInfo.xml", "wbr:WBRegId"), True)
                    If WayBillVersion = "WayBill_v2" Then Result_WayBillAct = WayBillAct_v2(LocalHost, GetAtrib_Single(Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-FormBRegInfo.xml", "wbr:WBRegId"), True)
                    If WayBillVersion = "WayBill_v3" Then Result_WayBillAct = WayBillAct_v3(LocalHost, GetAtrib_Single(Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-FormBRegInfo.xml", "wbr:WBRegId"), True)
                    If WayBillVersion = "WayBill_v4" Then Result_WayBillAct = WayBillAct_v4(LocalHost, GetAtrib_Single(Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-FormBRegInfo.xml", "wbr:WBRegId"), True)

                    ' An empty result or one starting with "error" counts as a failed send. The
                    ' operation buttons are re-enabled, polling stops and the plain title returns.
                    If Result_WayBillAct = "" Or Mid(Result_WayBillAct, 1, 5) = "error" Then
                        MsgBox(Result_WayBillAct)
                        SetStateOperationsButtons(True)
                        ButtonNoWait.Enabled = False
                        TmrAnswer.Stop()
                        SetStatus()
                        Exit Sub
                    Else
                        ' A successful send returns the GUID that the reply will carry as its
                        ' replyId, so TmrAnswer_Tick matches replies against this value.
                        WaitAnswer_GUID = Result_WayBillAct
                        ' The archive folder may not exist yet for this RSA, so it is created
                        ' before either wait file is written.
                        If FileIO.FileSystem.DirectoryExists(TTN_FolderRSA) = False Then FileIO.FileSystem.CreateDirectory(TTN_FolderRSA)
                        FileIO.FileSystem.WriteAllText(WaitAnswerWayBillAct_GUID_txt, WaitAnswer_GUID, False)
                        ' The label saved here is what WriteTransitInfo later records as the
                        ' outcome once the server confirms the act.
                        FileIO.FileSystem.WriteAllText(WaitAnswer_Operation_file, "Принята", False)
                        SetStateOperationsButtons(False)
                        ButtonNoWait.Enabled = True
                        ' Polling starts only after both files are on disk, so a restart during
                        ' the wait can resume through Form9_Load.
                        TmrAnswer.Start()
                    End If
                    SetStatus("Ожидание акта подтверждения накладной...")
                Else
                End If
            Catch ex As Exception
                ErrorLogWrite(ex)
            End Try
        Else
            MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны. Перезапустите программу и подключитесь к УТМ в режиме ""Онлайн""", "Внимание!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

    End Sub

    ''' <summary>
    ''' Records the final outcome of the waybill in -TransitInfo.xml next to it. Form9_Load reads
    ''' this file later to lock the operation buttons and show the outcome.
    ''' </summary>
    Private Sub WriteTransitInfo(state As String)

        Dim ActDoc As New Xml.XmlDocument
        ' The path comes from the waybill path without its last four characters (".xml") plus
        ' "-TransitInfo.xml"; the reset button and the repeal branch of the tick handler delete
        ' this same path.
        Dim TransitFile As String = Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-TransitInfo.xml"
        ' For an existing file, the Act and ActDate text nodes are overwritten in place, so the
        ' file keeps one outcome, the latest one.
        If FileIO.FileSystem.FileExists(TransitFile) Then
            ActDoc.Load(TransitFile)
            For Each elem As Xml.XmlElement In ActDoc.GetElementsByTagName("WayBillTransit")
                For Each TicketElem As Xml.XmlElement In elem
                    If TicketElem.Name = "Act" Then TicketElem.FirstChild.Value = state
                    ' Date.Now is stored as text in the current culture; Form9_Load reads it back
                    ' with CDate.
                    If TicketElem.Name = "ActDate" Then TicketElem.FirstChild.Value = Date.Now
                Next
            Next

            ActDoc.Save(TransitFile)
        Else
            ' A new file gets a skeleton with "0" placeholders, so that Act and ActDate have text
            ' nodes for FirstChild to reach; it is loaded again and filled the same way as an
            ' existing file.
            FileIO.FileSystem.WriteAllText(TransitFile, "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><WayBillTransit><Act>0</Act><ActDate>0</ActDate></WayBillTransit>", False)
            ActDoc.Load(TransitFile)

            For Each elem As Xml.XmlElement In ActDoc.GetElementsByTagName("WayBillTransit")
                For Each TicketElem As Xml.XmlElement In elem
                    If TicketElem.Name = "Act" Then TicketElem.FirstChild.Value = state
                    If TicketElem.Name = "ActDate" Then TicketElem.FirstChild.Value = Date.Now
                Next
            Next

            ActDoc.Save(TransitFile)

        End If

    End Sub


    ''' <summary>
    ''' Polls the service's /opt/out list for replies whose replyId equals WaitAnswer_GUID. It
    ''' collects the fields of every match in one pass, then decides the outcome from all of them
    ''' together. Without a match, nothing changes and the next tick tries again.
    ''' </summary>
    Private Sub TmrAnswer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrAnswer.Tick
        ' The timer keeps firing in offline mode, but each tick does nothing.
        If OfflineMode = False Then
            Dim ActDoc As New Xml.XmlDocument
            Dim Found_GUID As Boolean = False
            Dim ActLastattr As String = ""
            Dim ActLastInfo As String = ""
            Dim ActDocType As String = ""
            Dim ConfirmRepealResultOperation As String = ""
            Dim ConfirmRepealResultDate As String = ""
            Dim RepealNote As String = ""
            Dim ConfirmRepealNote As String = ""
            Dim AllData As String = ""
            Try
                ' Loads the list of outgoing documents from the local service; each url element
                ' holds one document address in its text.
                ActDoc.Load(LocalHost & "/opt/out")
                Dim NodeList As Xml.XmlNodeList = ActDoc.GetElementsByTagName("url")
                For i As Integer = 0 To NodeList.Count - 1
                    ' A url element is taken only when its single attribute is replyId; elements
                    ' with no attribute or with more than one are skipped.
                    If NodeList.Item(i).Attributes.Count = 1 Then
                        If NodeList.Item(i).Attributes.Item(0).Name = "replyId" Then
                            If NodeList.Item(i).Attributes.Item(0).Value = WaitAnswer_GUID Then
                                Found_GUID = True
                                ' The element text is the document address; Get_XMLType and
                                ' GetAtrib_Single receive it to tell the document type and read
                                ' its fields.
                                AllData = NodeList.Item(i).InnerText
                                ' A Ticket's DocType tells what it answers. WayBillAct tickets and
                                ' RequestRepealWB tickets give a Conclusion and Comments, while a
                                ' WAYBILL ticket gives the operation name and result, and a
                                ' comment.
                                If Get_XMLType(AllData) = "ns:Ticket" Then
                                    ActDocType = GetAtrib_Single(AllData, "tc:DocType")
                                    ' The test for "WAYBILLACT_V" is on the upper-cased type, so
                                    ' every act version shares this branch.
                                    If ActDocType.ToUpper.Contains("WAYBILLACT_V") Then
                                        ActLastattr = GetAtrib_Single(AllData, "tc:Conclusion")
                                        ActLastInfo = GetAtrib_Single(AllData, "tc:Comments")
                                    End If
                                    ' Here the match is exact, so only a ticket about the waybill
                                    ' itself gives the Confirm/UnConfirm operation and its
                                    ' Accepted/Rejected result.
                                    If ActDocType.ToUpper = "WAYBILL" Then
                                        ConfirmRepealResultOperation = GetAtrib_Single(AllData, "tc:OperationName")
                                        ConfirmRepealResultDate = GetTicketOperationResult(AllData, "tc:OperationResult")
                                        RepealNote = GetAtrib_Single(AllData, "tc:OperationComment")
                                    End If
                                    If ActDocType.ToUpper.Contains("REQUESTREPEALWB") Then
                                        ActLastattr = GetAtrib_Single(AllData, "tc:Conclusion")
                                        ActLastInfo = GetAtrib_Single(AllData, "tc:Comments")
                                    End If
                                End If
                                ' A ConfirmRepealWB document is the supplier's reply to a repeal
                                ' request; its Note is what the user sees below.
                                If Get_XMLType(AllData) = "ns:ConfirmRepealWB" Then
                                    ActDocType = "ConfirmRepealWB"
                                    ConfirmRepealNote = GetAtrib_Single(AllData, "wt:Note")
                                    Found_GUID = True
                                End If
                            End If
                        End If
                    End If
                Next
                ' The variables are local to this tick, so the branches below see only documents
                ' found in this listing. For an accept, the Accepted act ticket and the WAYBILL
                ' ticket must both be present in the same tick for the "Confirm" path to run,
                ' unless the repeal flag file exists.
                If Found_GUID = True Then
                    ' The repeal flag lets this block run without an accepted act ticket, as the
                    ' supplier's answer to a repeal carries no act conclusion.
                    If ActLastattr = "Accepted" Or FileIO.FileSystem.FileExists(WaitAnswer_Repeal_file) Then
                        'Акт в ЕГАИС принят сервером и обработка его не ошиблась
                        If ConfirmRepealResultOperation = "Confirm" Then
                            ' Confirm + Accepted finishes the operation: the label stored in the
                            ' operation file, or "Обработана" if that file is missing, becomes the
                            ' recorded outcome and the operation buttons stay locked.
                            If ConfirmRepealResultDate = "Accepted" Then
                                'Процесс проведения / отмены проведения завершён
                                AllData = ActLastInfo & vbCrLf & vbCrLf & RepealNote
                                ' The file must be read before NoWaitAnswer runs, because
                                ' NoWaitAnswer deletes it.
                                If FileIO.FileSystem.FileExists(WaitAnswer_Operation_file) Then
                                    Dim ostate As String = FileIO.FileSystem.ReadAllText(WaitAnswer_Operation_file)
                                    WriteTransitInfo(ostate)
                                    SetStatus(ostate)
                                Else
                                    WriteTransitInfo("Обработана")
                                    SetStatus("Обработана")
                                End If
                                TmrAnswer.Stop()
                                TmrAnswer.Enabled = False
                                SetStateOperationsButtons(False)
                                ButtonNoWait.Enabled = False
                                ButtonRepeal.Enabled = True
                                'удаляем WaitAnswer
                                NoWaitAnswer()
                                MsgBox(AllData)
                            End If
                            ' Confirm + Rejected unlocks the operation buttons so the user can try
                            ' again; no outcome is written to TransitInfo.
                            If ConfirmRepealResultDate = "Rejected" Then
                                'Процесс проведения / отмены проведения отклонён

                                AllData = ActLastInfo & vbCrLf & vbCrLf & RepealNote
                                SetStateOperationsButtons(True)
                                TmrAnswer.Stop()
                                TmrAnswer.Enabled = False
                                ButtonNoWait.Enabled = False
                                'удаляем WaitAnswer
                                NoWaitAnswer()
                                MsgBox(AllData)
                            End If
                        End If

                        ' UnConfirm results are split by the text of the operation comment:
                        ' "отказана" means the rejection went through and "отменен" means the
                        ' repeal went through.
                        If ConfirmRepealResultOperation = "UnConfirm" Then
                            ' If the comment contains neither word, an Accepted UnConfirm changes
                            ' nothing in this tick.
                            If ConfirmRepealResultDate = "Accepted" Then
                                'Процесс проведения / отмены проведения завершён
                                AllData = ActLastInfo & vbCrLf & vbCrLf & RepealNote
                                'Если отказ
                                If RepealNote.ToLower.Contains("отказана") Then
                                    ' A completed rejection is recorded as "Отказана", and the
                                    ' repeal button is enabled as it is after an acceptance.
                                    WriteTransitInfo("Отказана")

                                    SetStatus("Отказана")
                                    TmrAnswer.Stop()
                                    TmrAnswer.Enabled = False
                                    SetStateOperationsButtons(False)
                                    ButtonNoWait.Enabled = False
                                    ButtonRepeal.Enabled = True
                                    'удаляем WaitAnswer
                                    NoWaitAnswer()
                                    MsgBox(AllData)
                                End If
                                'Если возврат проведения
                                If RepealNote.ToLower.Contains("отменен") Then
                                    ' After a completed repeal the waybill returns to its
                                    ' unprocessed state. The TransitInfo file and the repeal flag
                                    ' are removed, so a later Form9_Load does not lock it, and the
                                    ' operation buttons are unlocked.
                                    TmrAnswer.Stop()
                                    TmrAnswer.Enabled = False
                                    SetStateOperationsButtons(True)
                                    ButtonNoWait.Enabled = False
                                    Dim TTN_Transit As String = Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-TransitInfo.xml"
                                    If FileIO.FileSystem.FileExists(TTN_Transit) Then FileIO.FileSystem.DeleteFile(TTN_Transit)
                                    If FileIO.FileSystem.FileExists(WaitAnswer_Repeal_file) Then FileIO.FileSystem.DeleteFile(WaitAnswer_Repeal_file)
                                    'удаляем WaitAnswer
                                    NoWaitAnswer()
                                    MsgBox(AllData)
                                    SetStatus()
                                End If
                            End If
                            ' UnConfirm + Rejected unlocks the operation buttons and ends the
                            ' wait, with no TransitInfo record.
                            If ConfirmRepealResultDate = "Rejected" Then
                                'Процесс проведения / отмены проведения отклонён
                                AllData = ActLastInfo & vbCrLf & vbCrLf & RepealNote
                                SetStateOperationsButtons(True)
                                TmrAnswer.Stop()
                                TmrAnswer.Enabled = False
                                ButtonNoWait.Enabled = False
                                'удаляем WaitAnswer
                                NoWaitAnswer()
                                MsgBox(AllData)
                            End If
                        End If
                        ' An accepted RequestRepealWB ticket without any operation result only
                        ' means the request was received. The flag file makes later ticks, and a
                        ' later Form9_Load, wait for the supplier's answer.
                        If (ActDocType.ToUpper.Contains("REQUESTREPEALWB") = True And ConfirmRepealResultOperation = "") Then
                            ' The flag is created only once, so later ticks do not reset the
                            ' status text.
                            If FileIO.FileSystem.FileExists(WaitAnswer_Repeal_file) = False Then
                                FileIO.FileSystem.WriteAllText(WaitAnswer_Repeal_file, "", False)
                                SetStatus("Ожидание распроведения от поставщика...")
                            End If
                        End If

                    End If
                    ' A rejected act or repeal request ends the wait in every case; what differs
                    ' is whether the waybill is treated as already processed.
                    If ActLastattr = "Rejected" Then
                        ' This comment prefix means an act for this waybill was already sent
                        ' earlier. The outcome is then recorded as "Обработана ранее", with the
                        ' stored label in parentheses and a question mark when it is known, and
                        ' the buttons stay locked.
                        If ActLastInfo.StartsWith("Вами уже высылался акт на данную ТТН") Then
                            ' For example, a stored label "Принята" gives the outcome "Обработана
                            ' ранее (Принята?)".
                            If FileIO.FileSystem.FileExists(WaitAnswer_Operation_file) Then
                                Dim ostate As String = FileIO.FileSystem.ReadAllText(WaitAnswer_Operation_file)
                                WriteTransitInfo(String.Format("Обработана ранее ({0}?)", ostate))
                            Else
                                WriteTransitInfo("Обработана ранее")
                            End If

                            SetStateOperationsButtons(False)
                        Else
                            SetStateOperationsButtons(True)
                        End If
                        TmrAnswer.Stop()
                        TmrAnswer.Enabled = False
                        ButtonNoWait.Enabled = False
                        'удаляем WaitAnswer
                        NoWaitAnswer()
                        MsgBox(ActLastInfo)
                    End If
                    ' The supplier's ConfirmRepealWB reply ends the repeal wait: the flag file is
                    ' removed and the repeal button is enabled again. TransitInfo is not changed
                    ' in this branch.
                    If (ActDocType = "ConfirmRepealWB") Then
                        TmrAnswer.Stop()
                        TmrAnswer.Enabled = False
                        ButtonNoWait.Enabled = False
                        ButtonRepeal.Enabled = True
                        'удаляем WaitAnswer
                        NoWaitAnswer()
                        ' NoWaitAnswer does not touch the repeal flag, so each path that ends a
                        ' repeal deletes it separately.
                        If FileIO.FileSystem.FileExists(WaitAnswer_Repeal_file) Then FileIO.FileSystem.DeleteFile(WaitAnswer_Repeal_file)
                        MsgBox(ConfirmRepealNote)
                        SetStatus()
                    End If

                End If
            Catch ex As SystemException
                ErrorLogWrite(ex)
                ' The timer is held while the box is open, so boxes do not pile up.
                Dim Polling As Boolean = TmrAnswer.Enabled
                ' MsgBox blocks the UI thread, but a running Windows Forms timer would queue more
                ' ticks that can fail again.
                TmrAnswer.Stop()
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Ошибка!")
                TmrAnswer.Enabled = Polling
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Reject button. It follows the same steps as Button1, but the act is built with False and the
    ''' label "Отказана" is stored for WriteTransitInfo.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        If OfflineMode = False Then
            Try
                Dim buttons As MsgBoxStyle = MsgBoxStyle.YesNo Or MsgBoxStyle.Information
                Dim result As MsgBoxResult
                result = MsgBox("Вы действительно хотите ОТКАЗАТЬСЯ от накладной?", buttons, "Внимание")
                If result = MsgBoxResult.Yes Then
                    SetStatus("Обработка запроса...")
                    Dim Result_WayBillAct As String = ""
                    Dim WayBillVersion As String = GetWayBill_Version(LoadedTTNForAdvancedView)

                    ' The version chooses the act builder as in Button1; an unknown version leaves
                    ' the result empty and goes to the failure branch.
                    If WayBillVersion = "WayBill" Then Result_WayBillAct = WayBillAct(LocalHost, GetAtrib_Single(Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-FormBRegInfo.xml", "wbr:WBRegId"), False)
                    If WayBillVersion = "WayBill_v2" Then Result_WayBillAct = WayBillAct_v2(LocalHost, GetAtrib_Single(Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-FormBRegInfo.xml", "wbr:WBRegId"), False)
                    If WayBillVersion = "WayBill_v3" Then Result_WayBillAct = WayBillAct_v3(LocalHost, GetAtrib_Single(Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-FormBRegInfo.xml", "wbr:WBRegId"), False)
                    If WayBillVersion = "WayBill_v4" Then Result_WayBillAct = WayBillAct_v4(LocalHost, GetAtrib_Single(Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-FormBRegInfo.xml", "wbr:WBRegId"), False)

                    ' The failure message is prefixed here, and unlike Button1 the reset button is
                    ' not disabled in this branch.
                    If Result_WayBillAct = "" Or Mid(Result_WayBillAct, 1, 5) = "error" Then
                        MsgBox("Отправка акта не удалась: " & Result_WayBillAct)
                        SetStateOperationsButtons(True)
                        TmrAnswer.Stop()
                        SetStatus()
                        Exit Sub
                    Else
                        ' Stores the GUID and then the label, as Button1 does; the tick handler
                        ' and a later Form9_Load depend on both files.
                        WaitAnswer_GUID = Result_WayBillAct
                        If FileIO.FileSystem.DirectoryExists(TTN_FolderRSA) = False Then FileIO.FileSystem.CreateDirectory(TTN_FolderRSA)
                        FileIO.FileSystem.WriteAllText(WaitAnswerWayBillAct_GUID_txt, WaitAnswer_GUID, False)
                        FileIO.FileSystem.WriteAllText(WaitAnswer_Operation_file, "Отказана", False)
                        SetStateOperationsButtons(False)
                        ButtonNoWait.Enabled = True
                        TmrAnswer.Start()
                        TmrAnswer.Start()
                        SetStatus("Ожидание акта отказа накладной...")
                    End If
                Else
                End If
            Catch ex As Exception
                ErrorLogWrite(ex)
            End Try
        Else
            MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны. Перезапустите программу и подключитесь к УТМ в режиме ""Онлайн""", "Внимание!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

    End Sub

    ''' <summary>
    ''' Repeal button (ButtonRepeal). It sends a repeal request for the registration id and waits
    ''' for its reply. No operation file is written, so an outcome later read from that file falls
    ''' back to the default labels in the tick handler.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRepeal.Click

        If OfflineMode = False Then
            Try
                Dim buttons As MsgBoxStyle = MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.DefaultButton2
                Dim result As MsgBoxResult
                result = MsgBox("Вы действительно хотите ОТМЕНИТЬ ПРОВЕДЕНИЕ накладной?", buttons, "Внимание!")
                If result = MsgBoxResult.Yes Then
                    SetStatus("Обработка запроса...")
                    Dim Result_WayBillAct As String = ""
                    ' The registration id is read from the same -FormBRegInfo.xml used by the
                    ' accept and reject acts.
                    Dim WayBillRegId As String = GetAtrib_Single(Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-FormBRegInfo.xml", "wbr:WBRegId")

                    Result_WayBillAct = RequestRepealWB(LocalHost, WayBillRegId)

                    ' On failure the repeal button is enabled again so the user can retry; the
                    ' other operation buttons keep their state.
                    If Result_WayBillAct = "" Or Mid(Result_WayBillAct, 1, 5) = "error" Then
                        TmrAnswer.Stop()
                        MsgBox("Отправка акта не удалась: " & Result_WayBillAct)
                        ButtonRepeal.Enabled = True
                        SetStatus()
                        Exit Sub
                    Else
                        ' The returned GUID replaces any earlier one. The tick handler then looks
                        ' for the RequestRepealWB ticket and later the supplier's reply under this
                        ' replyId.
                        WaitAnswer_GUID = Result_WayBillAct
                        If FileIO.FileSystem.DirectoryExists(TTN_FolderRSA) = False Then FileIO.FileSystem.CreateDirectory(TTN_FolderRSA)
                        FileIO.FileSystem.WriteAllText(WaitAnswerWayBillAct_GUID_txt, WaitAnswer_GUID, False)
                        ButtonRepeal.Enabled = False
                        TmrAnswer.Start()
                        SetStatus("Ожидание отмены проведения накладной...")
                    End If
                Else
                End If
            Catch ex As Exception
                ErrorLogWrite(ex)
            End Try
        Else
            MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны. Перезапустите программу и подключитесь к УТМ в режиме ""Онлайн""", "Внимание!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Opens FormDivisive and hides this form instead of closing it, so FormClosed, and with it
    ''' Form6.Show, is not triggered.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If OfflineMode = False Then
            FormDivisive.Show()
            Me.Hide()
        Else
            MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны. Перезапустите программу и подключитесь к УТМ в режиме ""Онлайн""", "Внимание!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Shows Form11 as a modal dialog owned by this form.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        Form11.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' Same pattern as Button2: in online mode it shows FormVozvrat and hides this form.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        If OfflineMode = False Then
            FormVozvrat.Show()
            Me.Hide()
        Else
            MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны. Перезапустите программу и подключитесь к УТМ в режиме ""Онлайн""", "Внимание!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' A click on a new column sorts ascending; another click on the same column toggles between
    ''' ascending and descending. A new comparer is assigned each time, and assigning
    ''' ListViewItemSorter is what triggers the re-sort.
    ''' </summary>
    Private Sub LV_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles LV.ColumnClick
        If e.Column <> sortColumn Then
            sortColumn = e.Column
            LV.Sorting = SortOrder.Ascending
        Else
            If LV.Sorting = SortOrder.Ascending Then
                LV.Sorting = SortOrder.Descending
            Else
                LV.Sorting = SortOrder.Ascending
            End If
        End If
        ' The comparer gets the column index and the order chosen above.
        LV.ListViewItemSorter = New ListViewItemComparer(e.Column, LV.Sorting)
    End Sub

    ''' <summary>
    ''' Opens the export menu right below Button7; its items call the Excel and .ods export
    ''' handlers.
    ''' </summary>
    Private Sub Button7_Click(sender As System.Object, e As System.EventArgs) Handles Button7.Click
        ContextMenuStrip1.Show(Button7, New Point(0, Button7.Height))
    End Sub

    ''' <summary>
    ''' Writes LV to a new Excel workbook through late-bound COM automation: a bold header row
    ''' first, then one sheet row per list item from row 2. Errors are logged and passed on to the
    ''' caller.
    ''' </summary>
    Public Sub saveExcelFile(FileName As String)
        ' Late binding through CreateObject means Excel is found at run time, and every member
        ' call below is resolved dynamically.
        Dim app As Object = CreateObject("Excel.Application")
        app.screenupdating = True
        app.Visible = False

        Dim libro As Object
        libro = app.workbooks.add()
        ' Header cells take the column texts in order; Excel cells are 1-based, so column j goes
        ' to cell j + 1.
        For j As Integer = 0 To LV.Columns.Count - 1
            app.workbooks(1).worksheets(1).cells(1, j + 1).value = LV.Columns.Item(j).Text
            app.workbooks(1).worksheets(1).cells(1, j + 1).Font.Bold = True
        Next

        app.workbooks(1).worksheets(1).Columns("A:I").EntireColumn.AutoFit()

        For i As Integer = 1 To LV.Items.Count
            ' DoEvents lets the title progress message repaint between rows, since the export runs
            ' on the UI thread.
            System.Windows.Forms.Application.DoEvents()
            SetStatus("Выгрузка в " & FileName & " - " & i & " из " & LV.Items.Count)
            ' NumberFormatLocal "@" marks cells as text, so Excel keeps values such as codes and
            ' ids as written instead of converting them to numbers.
            app.workbooks(1).worksheets(1).Columns().range("B" & (i + 1) & ":AA" & i).NumberFormatLocal = "@"
            ' List item i - 1 fills sheet row i + 1, and subitems 0 to 26 go to columns 1 to 27,
            ' matching the 27 columns built by LoadWayBill.
            app.workbooks(1).worksheets(1).cells(i + 1, 1).value = LV.Items.Item(i - 1).SubItems(0).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 2).value = LV.Items.Item(i - 1).SubItems(1).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 3).value = LV.Items.Item(i - 1).SubItems(2).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 4).value = LV.Items.Item(i - 1).SubItems(3).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 5).value = LV.Items.Item(i - 1).SubItems(4).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 6).value = LV.Items.Item(i - 1).SubItems(5).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 7).value = LV.Items.Item(i - 1).SubItems(6).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 8).value = LV.Items.Item(i - 1).SubItems(7).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 9).value = LV.Items.Item(i - 1).SubItems(8).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 10).value = LV.Items.Item(i - 1).SubItems(9).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 11).value = LV.Items.Item(i - 1).SubItems(10).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 12).value = LV.Items.Item(i - 1).SubItems(11).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 13).value = LV.Items.Item(i - 1).SubItems(12).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 14).value = LV.Items.Item(i - 1).SubItems(13).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 15).value = LV.Items.Item(i - 1).SubItems(14).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 16).value = LV.Items.Item(i - 1).SubItems(15).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 17).value = LV.Items.Item(i - 1).SubItems(16).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 18).value = LV.Items.Item(i - 1).SubItems(17).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 19).value = LV.Items.Item(i - 1).SubItems(18).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 20).value = LV.Items.Item(i - 1).SubItems(19).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 21).value = LV.Items.Item(i - 1).SubItems(20).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 22).value = LV.Items.Item(i - 1).SubItems(21).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 23).value = LV.Items.Item(i - 1).SubItems(22).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 24).value = LV.Items.Item(i - 1).SubItems(23).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 25).value = LV.Items.Item(i - 1).SubItems(24).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 26).value = LV.Items.Item(i - 1).SubItems(25).Text
            app.workbooks(1).worksheets(1).cells(i + 1, 27).value = LV.Items.Item(i - 1).SubItems(26).Text
        Next

        Try
            ' DisplayAlerts = 0 suppresses Excel prompts during SaveAs, such as the confirmation
            ' to overwrite an existing file.
            app.DisplayAlerts = 0
            libro.SaveAs(FileName, If(LCase(FileName).EndsWith(".xls"), 56, 51)) ' 56: .xls, 51: .xlsx
        Catch ex As Exception
            ErrorLogWrite(ex)
            Throw
        Finally
            ' The Finally block closes the workbooks and quits Excel even when SaveAs fails, so a
            ' failed export does not leave a hidden Excel process open.
            app.Workbooks.Close()
            app.quit()
            app.DisplayAlerts = 1
            app = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Exports to Excel after a save dialog; the default file name is derived from the current
    ''' title. saveExcelFile throws on failure, and the Catch here turns that into a message.
    ''' </summary>
    Private Sub MicrosoftOfficeToolStripMenuItem_Click(sender As Object, e As System.EventArgs) Handles MicrosoftOfficeToolStripMenuItem.Click

        Try
            ' An empty version string from GetExcelVersion is treated as Excel not being
            ' installed.
            If GetExcelVersion() <> "" Then
                Dim file As New SaveFileDialog With {.Filter = "Файл Excel (*.xlsx)|*.xlsx|Файл Excel (*.xls)|*.xls", .Title = "Сохранить список как файл Microsoft Excel", .FileName = ToAcceptedFileName(Me.Text)}
                If file.ShowDialog() = Windows.Forms.DialogResult.OK AndAlso file.FileName <> "" Then
                    saveExcelFile(file.FileName)
                    MsgBox("Выгрузка завершена")
                    ' Restores the plain title, which saveExcelFile left showing its last progress
                    ' message.
                    SetStatus()
                End If
            Else
                MsgBox("Не установлен пакет Microsoft Office, выгрузка невозможна", MsgBoxStyle.Critical, "Внимание!")
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
            MsgBox("Выгрузка выполнена с ошибками: " + vbCrLf + vbCrLf + ex.Message, MsgBoxStyle.Critical, "Внимание!")
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the Excel export, but it needs either LibreOffice or OpenOffice to be detected,
    ''' and it writes an .ods file through SaveFreeOffice.
    ''' </summary>
    Private Sub OpenOfficeLibreOfficeToolStripMenuItem_Click(sender As Object, e As System.EventArgs) Handles OpenOfficeLibreOfficeToolStripMenuItem.Click
        Try
            If GetLibreOfficeVersion() <> "" Or GetOpenOfficeVersion() <> "" Then
                Dim file As New SaveFileDialog With {.Filter = "Файл OpenDocument Spreadsheet|*.ods", .Title = "Сохранить список как файл OpenOffice/LibreOffice ", .FileName = ToAcceptedFileName(Me.Text)}
                If file.ShowDialog() = Windows.Forms.DialogResult.OK AndAlso file.FileName <> "" Then
                    saveFreeOffice(file.FileName)
                    MsgBox("Выгрузка завершена")
                    SetStatus()
                End If
            Else
                MsgBox("Не установлен пакет OpenOffice или LibreOffice, выгрузка невозможна", MsgBoxStyle.Critical, "Внимание!")
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
            MsgBox("Выгрузка выполнена с ошибками: " + vbCrLf + vbCrLf + ex.Message, MsgBoxStyle.Critical, "Внимание!")
        End Try
    End Sub

    ''' <summary>
    ''' Abandons the current wait after confirmation. It unlocks the operation buttons, removes the
    ''' GUID and operation files, and deletes TransitInfo and the repeal flag, so the waybill shows
    ''' as unprocessed on the next load.
    ''' </summary>
    Private Sub ButtonNoWait_Click(sender As Object, e As EventArgs) Handles ButtonNoWait.Click
        Dim buttons As MsgBoxStyle = MsgBoxStyle.YesNo Or MsgBoxStyle.Information
        Dim result As MsgBoxResult
        result = MsgBox("Вы действительно хотите СБРОСИТЬ ОЖИДАНИЕ ответа по накладной?", buttons, "Внимание")
        If result = MsgBoxResult.Yes Then
            ' Buttons are unlocked first; NoWaitAnswer then stops the timer if a GUID file is
            ' present.
            SetStateOperationsButtons(True)
            NoWaitAnswer()
            SetStatus()
            ' Deleting TransitInfo also clears a recorded outcome, so a waybill that was already
            ' processed can be operated on again.
            Dim TTN_Transit As String = Microsoft.VisualBasic.Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) & "-TransitInfo.xml"
            If FileIO.FileSystem.FileExists(TTN_Transit) Then FileIO.FileSystem.DeleteFile(TTN_Transit)

            If FileIO.FileSystem.FileExists(WaitAnswer_Repeal_file) Then FileIO.FileSystem.DeleteFile(WaitAnswer_Repeal_file)

        End If
    End Sub

    ''' <summary>
    ''' Ends a wait by stopping TmrAnswer, deleting the GUID file and the operation file, and
    ''' clearing WaitAnswer_GUID. The repeal flag is left for callers to handle.
    ''' </summary>
    Private Sub NoWaitAnswer()
        ' On Error Resume Next continues after any failed step, such as a locked file, so the
        ' steps after it still run.
        On Error Resume Next
        ' Everything here depends on the GUID file existing: without it, the timer is not stopped
        ' by this method, and callers stop it themselves.
        If FileIO.FileSystem.FileExists(WaitAnswerWayBillAct_GUID_txt) Then
            TmrAnswer.Enabled = False
            TmrAnswer.Stop()
            FileIO.FileSystem.DeleteFile(WaitAnswerWayBillAct_GUID_txt)
            If FileIO.FileSystem.FileExists(WaitAnswer_Operation_file) Then FileIO.FileSystem.DeleteFile(WaitAnswer_Operation_file)
            WaitAnswer_GUID = ""
        End If
    End Sub

    ''' <summary>
    ''' Switches accept, reject and Button2 together. ButtonRepeal and ButtonNoWait are set
    ''' separately by each caller, as their state depends on which operation is pending or finished.
    ''' </summary>
    Public Sub SetStateOperationsButtons(ByVal OnOrOff As Boolean)
        Button1.Enabled = OnOrOff
        Button2.Enabled = OnOrOff
        Button3.Enabled = OnOrOff
    End Sub

    ''' <summary>
    ''' Выгружает содержимое списка в файл OpenOffice/LibreOffice Calc (.ods)
    ''' </summary>
    Public Sub SaveFreeOffice(ByVal FileName As String)
        FreeOffice.SaveListViewToOds(LV, FileName)
    End Sub

End Class
