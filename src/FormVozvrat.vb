' Builds one of two requests for the positions of a loaded incoming waybill and then waits for the
' answer. A return to the supplier goes out as a new waybill, and a move from the shop floor to
' the warehouse goes out as a transfer; both are XML requests to a local service. LoadWayBill
' reads the positions of the file named by LoadedTTNForAdvancedView into LV, where column 2 holds
' the editable quantity. The edit handlers and Button1 change that column, and reCheckSumm then
' recomputes the row sums and the total. Button6 uses ComboBox1 to pick SendTTNFromVosvrat or
' From2, and each fills an XML template from the non-zero rows, saves it under request_files and
' passes it to RequestUTM. The returned id is kept in WaitAnswer_GUID and in a marker file, and
' TmrAnswer polls until a url carrying a matching replyId appears.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Globalization
Public Class FormVozvrat
    ''' <summary>
    ''' Built once, when the form is created, from the fixed archive folder and the RSA value. It
    ''' ends with a separator so a file name can be appended directly.
    ''' </summary>
    Public TTN_FolderRSA As String = "db\Archived TTN\" & RSA & "\"
    ''' <summary>
    ''' Id returned by the last accepted request. TmrAnswer_Tick compares it with each url's replyId
    ''' attribute, and it is set back to empty once the answer has arrived.
    ''' </summary>
    Public WaitAnswer_GUID As String = ""
    ''' <summary>
    ''' Field initializers run when the form instance is constructed, so this marker path is fixed
    ''' from the waybill loaded at that moment. A later change of LoadedTTNForAdvancedView does not
    ''' change it. Button6_Click writes the pending return id into this file, and TmrAnswer_Tick
    ''' deletes it when the reply comes.
    ''' </summary>
    Public WaitAnswerWayBillAct_GUID_txt = GlobalRSAFolder & "\ReturnTo" & (Form6.ToAcceptedFileName(GetWayBill_Name(LoadedTTNForAdvancedView)) & ".txt")
    Dim sortColumn As Integer = -1

    ''' <summary>
    ''' The list must be built before reCheckSumm runs, because that method reads columns 2 and 3 of
    ''' each row and writes column 4. Any exception here ends the handler with nothing logged, so
    ''' later steps are skipped. One example is a waybill date that Date.Parse cannot read under the
    ''' current culture.
    ''' </summary>
    Private Sub FormVozvrat_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Index 0 is the return. Setting it raises SelectedIndexChanged, which shows its
            ' warning only for index 1, so no box appears at load.
            ComboBox1.SelectedIndex = 0
            ' Title shows the waybill name, the provider and the date in long form. SetStatus
            ' rebuilds exactly this text and can add a suffix to it.
            Me.Text = "ВОЗВРАТ накладной " & GetWayBill_Name(LoadedTTNForAdvancedView) & " от " & GetWayBill_Provider(LoadedTTNForAdvancedView) & " (" & Date.Parse(GetWayBill_Date(LoadedTTNForAdvancedView)).ToLongDateString & ")"

            LoadWayBill()
            reCheckSumm()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens Form1 as a quantity editor, prefilled with the row's name and quantity. The loop keeps
    ''' the typed text if ".0000" or a decimal comma occurs in it and otherwise appends ".0000": "12"
    ''' becomes "12.0000", and "12.0000" and "2,5" stay. Empty text skips the loop and leaves the cell
    ''' as it was.
    ''' </summary>
    Private Sub LV_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LV.MouseDoubleClick
        Try
            ' The last selected index is the row that gets edited. With nothing selected, Item
            ' throws and the catch logs it, leaving every row unchanged.
            Dim Index As Integer = LV.SelectedIndices.Item(LV.SelectedIndices.Count - 1)
            Form1.Text = LV.Items.Item(Index).SubItems(1).Text
            Form1.TextBox1.Text = LV.Items.Item(Index).SubItems(2).Text
            ' ShowDialog blocks until Form1 closes, so the loop below reads whatever the user left
            ' in its text box.
            Form1.ShowDialog()
            For q As Integer = 1 To Form1.TextBox1.Text.Length
                ' A fractional quantity such as "2,5" is kept as typed.
                If Mid(Form1.TextBox1.Text, q, 5) = ".0000" Or InStr(Form1.TextBox1.Text, ",") > 0 Then
                    LV.Items.Item(Index).SubItems(2).Text = Form1.TextBox1.Text
                    Exit For
                Else
                    LV.Items.Item(Index).SubItems(2).Text = Form1.TextBox1.Text & ".0000"
                End If
            Next
            ' Sums are recalculated after every edit, so column 4 and Label1 follow the new
            ' quantity.
            reCheckSumm()

        Catch ex As Exception
            ErrorLogWrite(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Recomputes each row sum as quantity times price, then the return total. Dots are turned into
    ''' commas and the currency suffix is stripped, and the strings are then converted to Double
    ''' under the current culture. For example, with a comma decimal separator, quantity "2.0000"
    ''' and price "150.50" plus the symbol become 2 and 150.5, giving a row sum of 301. A row that
    ''' cannot be converted throws; the catch logs it, and later rows and Label1 keep their old
    ''' text.
    ''' </summary>
    Private Sub reCheckSumm()
        Try
            Dim SummTTN As Double = 0
            Dim SummPos As Double = 0
            For i As Integer = 0 To LV.Items.Count - 1
                SummPos = Replace(LV.Items.Item(i).SubItems(2).Text, ".", ",") * Replace(Replace(LV.Items.Item(i).SubItems(3).Text, " " & NumberFormatInfo.CurrentInfo.CurrencySymbol, ""), ".", ",")
                SummTTN = SummTTN + SummPos
                ' The sum is written back with a space and the currency symbol, the same form as
                ' the price column.
                LV.Items.Item(i).SubItems(4).Text = SummPos & " " & NumberFormatInfo.CurrentInfo.CurrencySymbol
            Next
            ' Label1 holds the total, which Button6_Click repeats in its confirmation box.
            Label1.Text = "Возврат на сумму: " & SummTTN & " " & NumberFormatInfo.CurrentInfo.CurrencySymbol
        Catch ex As Exception
            ErrorLogWrite(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Adds the message to the standard title after "  -  ", or restores the plain title when the
    ''' message is empty or omitted. Button6_Click uses it for its processing and waiting states,
    ''' and TmrAnswer_Tick resets it once an answer arrives.
    ''' </summary>
    Private Sub SetStatus(Optional ByVal msg As String = "")
        Try

            If msg <> "" Then
                Me.Text = "ВОЗВРАТ накладной " & GetWayBill_Name(LoadedTTNForAdvancedView) & " от " & GetWayBill_Provider(LoadedTTNForAdvancedView) & " (" & Date.Parse(GetWayBill_Date(LoadedTTNForAdvancedView)).ToLongDateString & ")" & "  -  " & msg
            Else
                Me.Text = "ВОЗВРАТ накладной " & GetWayBill_Name(LoadedTTNForAdvancedView) & " от " & GetWayBill_Provider(LoadedTTNForAdvancedView) & " (" & Date.Parse(GetWayBill_Date(LoadedTTNForAdvancedView)).ToLongDateString & ")"
            End If

        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Recreates 27 columns and adds one row per position of the loaded waybill. Each row has its
    ''' number plus 26 subitems, in column order. Other methods rely on that order: column 2 is
    ''' quantity, 3 price, 4 sum, 7 alcohol code, 8 form A reg id and 9 form B reg id. If the file
    ''' does not exist, the list keeps only its headers.
    ''' </summary>
    Private Sub LoadWayBill()
        Try
            ' Clear removes columns as well as items, so a second call does not duplicate the
            ' headers.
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

                .FullRowSelect = True
            End With


            Dim file As String = LoadedTTNForAdvancedView
            If FileIO.FileSystem.FileExists(file) Then
                Dim oXML As New XmlDocument
                ' With no resolver, external DTDs or entities referenced by the file are not
                ' fetched.
                oXML.XmlResolver = Nothing
                oXML.Load(file)
                ' The content element is looked up by prefixed name, trying wb, then wb2, wb3 and
                ' wb4. When none is present, Content below is Nothing, the first access throws,
                ' and the catch logs it with no rows added.
                Dim oElm As XmlNodeList = oXML.GetElementsByTagName("wb:Content")
                If oElm.Count <= 0 Then
                    oElm = oXML.GetElementsByTagName("wb2:Content")
                    If oElm.Count <= 0 Then
                        oElm = oXML.GetElementsByTagName("wb3:Content")
                        If oElm.Count <= 0 Then
                            oElm = oXML.GetElementsByTagName("wb4:Content")
                        End If
                    End If
                End If
                Dim Content As XmlNode = oElm.Item(0)
                ' Each child of Content is one position. Its fields are matched below by local
                ' name, so the namespace prefix does not matter.
                For i As Integer = 0 To Content.ChildNodes.Count - 1
                    Dim Position As XmlNodeList = Content.ChildNodes.Item(i).ChildNodes
                    ' Every field restarts empty for each position, so a missing element gives an
                    ' empty cell rather than a value carried over from the previous position.
                    Dim Quantity As String = ""
                    Dim InformARegId As String = ""
                    Dim InformBItemF2RegId As String = ""
                    Dim ProductFullName As String = ""
                    Dim ProductAlcCode As String = ""
                    Dim ProductPrice As String = ""
                    Dim ProductCapacity As String = ""
                    Dim ProductAlcVolume As String = ""
                    Dim ProductProductVCode As String = ""
                    Dim ClientRegId As String = ""
                    Dim ProducerINN As String = ""
                    Dim ProducerKPP As String = ""
                    Dim ProducerShortName As String = ""
                    Dim ProducerFullName As String = ""
                    Dim Country As String = ""
                    Dim RegionCode As String = ""
                    Dim address As String = ""
                    Dim Importer_clientRegId As String = ""
                    Dim Importer_INN As String = ""
                    Dim Importer_KPP As String = ""
                    Dim Importer_FULLNAME As String = ""
                    Dim Importer_SHORTNAME As String = ""
                    Dim Importer_Country As String = ""
                    Dim Importer_RegionCode As String = ""
                    Dim Importer_address As String = ""


                    For Each xmlPosField As XmlNode In Position
                        If xmlPosField.LocalName = "Quantity" Then
                            Quantity = xmlPosField.InnerText
                        End If
                        If xmlPosField.LocalName = "Price" Then
                            ProductPrice = xmlPosField.InnerText
                        End If
                        ' Form A id comes from a RegId or InformF1 child. A text child also
                        ' counts, as when FARegId holds the id directly, because its Value is
                        ' non-empty. Element children have no Value and skip that branch.
                        If xmlPosField.LocalName = "InformA" Or xmlPosField.LocalName = "InformF1" Or xmlPosField.LocalName = "FARegId" Then
                            For Each xmlPosA As XmlNode In xmlPosField
                                If xmlPosA.LocalName = "RegId" Or xmlPosA.LocalName = "InformF1" Then
                                    InformARegId = xmlPosA.InnerText
                                End If
                                Try
                                    If xmlPosA.Value <> "" Then InformARegId = xmlPosA.InnerText
                                Catch ex As Exception
                                    ErrorLogWrite(ex)
                                End Try
                            Next
                        End If
                        ' Form B id is read one level deeper: from BRegId or F2RegId under an
                        ' InformBItem, InformF2Item or F2RegId child. When several match, the last
                        ' one wins.
                        If xmlPosField.LocalName = "InformB" Or xmlPosField.LocalName = "InformF2" Then
                            For Each xmlPosA As XmlNode In xmlPosField
                                If xmlPosA.LocalName = "InformBItem" Or xmlPosA.LocalName = "InformF2Item" Or xmlPosA.LocalName = "F2RegId" Then
                                    For Each xmlPos As XmlNode In xmlPosA
                                        If xmlPos.LocalName = "BRegId" Or xmlPos.LocalName = "F2RegId" Then
                                            InformBItemF2RegId = xmlPos.InnerText
                                        End If
                                        Try
                                            If xmlPos.Value <> "" Then InformBItemF2RegId = xmlPos.InnerText
                                        Catch ex As Exception
                                            ErrorLogWrite(ex)
                                        End Try
                                    Next
                                End If
                            Next
                        End If
                        If xmlPosField.LocalName = "Product" Then
                            For Each xmlProd As XmlNode In xmlPosField
                                If xmlProd.LocalName = "AlcCode" Then
                                    ProductAlcCode = xmlProd.InnerText
                                End If
                                If xmlProd.LocalName = "FullName" Then
                                    ProductFullName = xmlProd.InnerText
                                End If
                                If xmlProd.LocalName = "Capacity" Then
                                    ProductCapacity = xmlProd.InnerText
                                End If
                                If xmlProd.LocalName = "AlcVolume" Then
                                    ProductAlcVolume = xmlProd.InnerText
                                End If
                                If xmlProd.LocalName = "ProductVCode" Then
                                    ProductProductVCode = xmlProd.InnerText
                                End If
                                ' Producer data may sit inside a UL, FO or TS wrapper or directly
                                ' under Producer, so both shapes are read. The second loop runs
                                ' either way and finds nothing when the fields are wrapped.
                                If xmlProd.LocalName = "Producer" Then
                                    For Each xmlProd_Prod As XmlElement In xmlProd
                                        If xmlProd_Prod.LocalName = "UL" Or xmlProd_Prod.LocalName = "UL" Or xmlProd_Prod.LocalName = "FO" Or xmlProd_Prod.LocalName = "TS" Then
                                            For Each Node As XmlElement In xmlProd_Prod
                                                If Node.LocalName = "ClientRegId" Then ClientRegId = Node.InnerText
                                                If Node.LocalName = "INN" Then ProducerINN = Node.InnerText
                                                If Node.LocalName = "KPP" Then ProducerKPP = Node.InnerText
                                                If Node.LocalName = "FullName" Then ProducerFullName = Node.InnerText
                                                If Node.LocalName = "ShortName" Then ProducerShortName = Node.InnerText
                                                ' Country, region code and free-text description
                                                ' come from the nested address element.
                                                If Node.LocalName = "address" Then
                                                    For Each Node_adr As XmlElement In Node
                                                        If Node_adr.LocalName = "Country" Then Country = Node_adr.InnerText
                                                        If Node_adr.LocalName = "RegionCode" Then RegionCode = Node_adr.InnerText
                                                        If Node_adr.LocalName = "description" Then address = Node_adr.InnerText
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next
                                    For Each Node As XmlElement In xmlProd
                                        If Node.LocalName = "ClientRegId" Then ClientRegId = Node.InnerText
                                        If Node.LocalName = "INN" Then ProducerINN = Node.InnerText
                                        If Node.LocalName = "KPP" Then ProducerKPP = Node.InnerText
                                        If Node.LocalName = "FullName" Then ProducerFullName = Node.InnerText
                                        If Node.LocalName = "ShortName" Then ProducerShortName = Node.InnerText
                                        If Node.LocalName = "address" Then
                                            For Each Node_adr As XmlElement In Node
                                                If Node_adr.LocalName = "Country" Then Country = Node_adr.InnerText
                                                If Node_adr.LocalName = "RegionCode" Then RegionCode = Node_adr.InnerText
                                                If Node_adr.LocalName = "description" Then address = Node_adr.InnerText
                                            Next
                                        End If
                                    Next
                                End If
                                ' Importer fields are read only from direct children, with no
                                ' wrapper level as the producer has.
                                If xmlProd.LocalName = "Importer" Then
                                    For Each Node As XmlElement In xmlProd
                                        If Node.LocalName = "ClientRegId" Then Importer_clientRegId = Node.InnerText
                                        If Node.LocalName = "INN" Then Importer_INN = Node.InnerText
                                        If Node.LocalName = "KPP" Then Importer_KPP = Node.InnerText
                                        If Node.LocalName = "ShortName" Then Importer_SHORTNAME = Node.InnerText
                                        If Node.LocalName = "FullName" Then Importer_FULLNAME = Node.InnerText
                                        If Node.LocalName = "address" Then
                                            For Each Node_adr As XmlElement In Node
                                                If Node_adr.LocalName = "Country" Then Importer_Country = Node_adr.InnerText
                                                If Node_adr.LocalName = "RegionCode" Then Importer_RegionCode = Node_adr.InnerText
                                                If Node_adr.LocalName = "description" Then Importer_address = Node_adr.InnerText
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next
                    ' The row text is the 1-based position number. Adding subitems in column order
                    ' keeps each value under its header.
                    Dim itmz As ListViewItem = LV.Items.Add(i + 1)
                    itmz.SubItems.Add(ProductFullName)
                    ' Quantity is shown with a comma separator, so "10.0000" appears as "10,0000".
                    itmz.SubItems.Add(Replace(Quantity, ".", ","))
                    itmz.SubItems.Add(ProductPrice & " " & NumberFormatInfo.CurrentInfo.CurrencySymbol)
                    ' The starting sum is converted the same way as in reCheckSumm. A quantity or
                    ' price that does not convert throws and stops loading at this row, so only
                    ' earlier rows stay in the list.
                    itmz.SubItems.Add((Replace(Quantity, ".", ",") * Replace(ProductPrice, ".", ",")) & " " & NumberFormatInfo.CurrentInfo.CurrencySymbol)
                    itmz.SubItems.Add(ProductCapacity)
                    itmz.SubItems.Add(ProductAlcVolume)
                    itmz.SubItems.Add(ProductAlcCode)
                    itmz.SubItems.Add(InformARegId)
                    itmz.SubItems.Add(InformBItemF2RegId)
                    itmz.SubItems.Add(ProductProductVCode)
                    itmz.SubItems.Add(ProducerShortName)
                    itmz.SubItems.Add(ProducerFullName)
                    itmz.SubItems.Add(ProducerINN)
                    itmz.SubItems.Add(ProducerKPP)
                    itmz.SubItems.Add(ClientRegId)
                    itmz.SubItems.Add(Country)
                    itmz.SubItems.Add(RegionCode)
                    itmz.SubItems.Add(address)
                    itmz.SubItems.Add(Importer_SHORTNAME)
                    itmz.SubItems.Add(Importer_FULLNAME)
                    itmz.SubItems.Add(Importer_INN)
                    itmz.SubItems.Add(Importer_KPP)
                    itmz.SubItems.Add(Importer_clientRegId)
                    itmz.SubItems.Add(Importer_Country)
                    itmz.SubItems.Add(Importer_RegionCode)
                    itmz.SubItems.Add(Importer_address)
                Next
            End If

        Catch ex As Exception
            ErrorLogWrite(ex)

        End Try
    End Sub

    Private Sub FormVozvrat_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Keeps the list 100 pixels shorter and 40 narrower than the form, leaving room for the
        ' controls around it.
        LV.Height = Me.Height - 100
        LV.Width = Me.Width - 40
    End Sub

    ''' <summary>
    ''' Closing this form shows Form9 again.
    ''' </summary>
    Private Sub FormVozvrat_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Form9.Show()
    End Sub

    ''' <summary>
    ''' Polls the local service's outgoing list for the answer to the pending request. A url element
    ''' counts as the reply when it has exactly one attribute, that attribute is named replyId, and
    ''' its value equals WaitAnswer_GUID. For a ticket, its comments, operation comment and any new
    ''' RegID are gathered into one message. Once a reply is found, the timer stops, the message is
    ''' shown, the wait id is cleared, Button6 is enabled again and the return marker file is
    ''' removed.
    ''' </summary>
    Private Sub TmrAnswer_Tick(sender As Object, e As EventArgs) Handles TmrAnswer.Tick
        Dim oXML As New XmlDocument
        oXML.XmlResolver = Nothing
        Dim IsReply As Boolean = False
        Dim strA As String = ""
        Dim strInfo As String = ""
        Dim strStatus As String = ""
        Try
            ' Loading from the URL makes XmlDocument fetch the list itself. A failure to connect
            ' or parse throws into the handler at the end.
            oXML.Load(LocalHost & "/opt/out")
            Dim oElm As XmlNodeList = oXML.GetElementsByTagName("url")

            For i As Integer = 0 To oElm.Count - 1
                ' Urls without a single replyId attribute are skipped, as are replies to other
                ' requests.
                If oElm.Item(i).Attributes.Count = 1 Then
                    If oElm.Item(i).Attributes.Item(0).Name = "replyId" Then
                        If oElm.Item(i).Attributes.Item(0).Value = WaitAnswer_GUID Then
                            IsReply = True
                            Dim oXML3 As New XmlDocument
                            ' A matching reply of another document type still ends the wait but
                            ' adds no text, so the box shown can be empty.
                            If Get_XMLType(oElm.Item(i).InnerText) = "ns:Ticket" Then
                                strInfo = GetAtrib_Single(oElm.Item(i).InnerText, "tc:Comments")
                                strStatus = GetAtrib_Single(oElm.Item(i).InnerText, "tc:OperationComment")
                                If strInfo <> "" Then
                                    strA = strA & strInfo & vbCrLf & vbCrLf
                                End If
                                If strStatus <> "" Then
                                    strA = strA & strStatus & vbCrLf & vbCrLf
                                End If
                                ' A ticket with neither text is reported by its link, so the user
                                ' can still find it.
                                If strInfo = "" And strStatus = "" Then
                                    strA = strA & "Незвестный результат по ссылке " & oElm.Item(i).InnerText & vbCrLf & vbCrLf
                                End If
                                ' Restores the plain title, replacing the waiting message.
                                SetStatus()
                                Try
                                    ' A RegID on the ticket is appended to the message as the id
                                    ' of the new waybill.
                                    Dim newtticketid As String = GetAtrib_Single(oElm.Item(i).InnerText, "tc:RegID")
                                    If newtticketid <> "" Then strA = strA & "TTNID новой накладной:" & newtticketid
                                Catch ex As Exception
                                    ErrorLogWrite(ex)
                                End Try
                            End If

                        End If
                    End If
                End If
            Next
            If IsReply Then
                ' The timer is stopped before MsgBox, so no further ticks run while the box is
                ' open.
                TmrAnswer.Stop()
                TmrAnswer.Enabled = False
                MsgBox(strA)
                WaitAnswer_GUID = ""
                Button6.Enabled = True
                ' Only the return marker is removed here; a transfer writes its id to WaitFrom.txt
                ' instead.
                If FileIO.FileSystem.FileExists(WaitAnswerWayBillAct_GUID_txt) Then
                    FileIO.FileSystem.DeleteFile(WaitAnswerWayBillAct_GUID_txt)
                End If
            End If

        Catch ex As SystemException
            ' Any failure to load or read the list is logged and shown. Button6 is enabled again
            ' so the user can send again.
            ErrorLogWrite(ex)
            ' The timer is held while the box is open, so boxes do not pile up.
            Dim Polling As Boolean = TmrAnswer.Enabled
            TmrAnswer.Stop()
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Ошибка!")
            TmrAnswer.Enabled = Polling
            Button6.Enabled = True
        End Try
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        ' Opens Form11 as a modal dialog owned by this form.
        Form11.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' Sends the request chosen in ComboBox1. Index 0 returns the non-zero rows to the supplier as
    ''' a new waybill, and index 1 moves them to the warehouse. Both treat an empty result, or one
    ''' starting with "error", as failure: they show it, keep the button enabled and reset the
    ''' title. Otherwise the id is stored and written to a marker file, the button is disabled, and
    ''' the timer starts.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click

        Try
            Select Case ComboBox1.SelectedIndex
                Case 0
                    Dim ReturnCount = 0
                    For z As Integer = 0 To LV.Items.Count - 1
                        ' A row counts as returned unless its quantity text is exactly "0" or
                        ' "0.0000". For quantities "0", "2,5" and "1.0000" the count is 2.
                        If LV.Items.Item(z).SubItems(2).Text <> "0" And LV.Items.Item(z).SubItems(2).Text <> "0.0000" Then ReturnCount = ReturnCount + 1
                    Next
                    If ReturnCount <> 0 Then
                        ' The confirmation repeats the total from Label1 and the number of rows
                        ' counted above.
                        If MsgBox("ВЕРНУТЬ данные позиции поставщику?" & vbCrLf & vbCrLf & Label1.Text & vbCrLf & ReturnCount & " позиций.", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                            ' The title changes before the request is built, because
                            ' SendTTNFromVosvrat runs on this thread and blocks until it returns.
                            SetStatus("Обработка запроса...")
                            Dim sS As String = SendTTNFromVosvrat(LocalHost)
                            ' An empty result means the reply held no url element.
                            If sS = "" Or Mid(sS, 1, 5) = "error" Then
                                MsgBox(sS)
                                Button6.Enabled = True
                                TmrAnswer.Stop()
                                SetStatus()
                            Else
                                WaitAnswer_GUID = sS
                                ' The id overwrites any earlier content of the return marker file.
                                FileIO.FileSystem.WriteAllText(WaitAnswerWayBillAct_GUID_txt, WaitAnswer_GUID, False)
                                Button6.Enabled = False
                                ' Polling starts only after WaitAnswer_GUID is set, so the first
                                ' tick already has an id to match.
                                TmrAnswer.Start()
                                SetStatus("Ожидание ответа...")
                            End If
                        End If
                    Else
                        MsgBox("Нет позиций для возврата")
                    End If
                Case 1
                    ' Unlike the return, this branch asks for confirmation without showing a total
                    ' or a row count.
                    If MsgBox("Переместить данные позиции на Склад?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        SetStatus("Обработка запроса...")
                        ' No count check here; From2 skips rows whose quantity is exactly "0" or
                        ' "0.0000".
                        Dim sS As String = From2(LocalHost)
                        If sS = "" Or Mid(sS, 1, 5) = "error" Then
                            MsgBox(sS)
                            Button6.Enabled = True
                            TmrAnswer.Stop()
                            SetStatus()
                        Else
                            WaitAnswer_GUID = sS
                            ' The transfer id goes to WaitFrom.txt in the RSA folder, not to the
                            ' return marker.
                            FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\WaitFrom.txt", WaitAnswer_GUID, False)
                            Button6.Enabled = False
                            TmrAnswer.Start()
                            SetStatus("Ожидание перемещения...")
                        End If
                    End If
            End Select

        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enter edits the selected row's quantity as a double-click does, with the same Form1 dialog
    ''' and the same ".0000" rule, then recomputes the sums.
    ''' </summary>
    Private Sub LV_KeyDown(sender As Object, e As KeyEventArgs) Handles LV.KeyDown
        Try
            If e.KeyCode = Keys.Enter Then
                ' Throws when no row is selected; the catch logs it.
                Dim Index As Integer = LV.SelectedIndices.Item(LV.SelectedIndices.Count - 1)
                Form1.Text = LV.Items.Item(Index).SubItems(1).Text
                Form1.TextBox1.Text = LV.Items.Item(Index).SubItems(2).Text
                Form1.ShowDialog()
                For q As Integer = 1 To Form1.TextBox1.Text.Length
                    If Mid(Form1.TextBox1.Text, q, 5) = ".0000" Or InStr(Form1.TextBox1.Text, ",") > 0 Then
                        LV.Items.Item(Index).SubItems(2).Text = Form1.TextBox1.Text
                        Exit For
                    Else
                        LV.Items.Item(Index).SubItems(2).Text = Form1.TextBox1.Text & ".0000"
                    End If
                Next
                reCheckSumm()
            End If

        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a transfer request from templates\TransferFromShop.xml and passes it to RequestUTM
    ''' with url plus /opt/in/TransferFromShop. It fills the FSRAR_ID placeholder and takes the next
    ''' number from a counter file. It puts a new GUID in the first child of TransferFromShop and
    ''' sets the date placeholder. It then replaces the template position with one copy per non-zero
    ''' row. The result is the text of the last url element in the response, or "error: " plus the
    ''' message on any exception.
    ''' </summary>
    Public Function From2(url) As String
        Try
            Dim TransferNumber As String = ""
            Dim xdoc As New XmlDocument
            Dim sFile As String = "templates\TransferFromShop.xml"
            Dim sFileOut As String = "request_files\TransferFromShop.xml"
            xdoc.Load(sFile)
            ' Only text equal to the placeholder is replaced, so a template with a fixed id keeps
            ' it.
            For Each xmlElement As XmlElement In xdoc.GetElementsByTagName("ns:FSRAR_ID")
                If xmlElement.FirstChild.Value = "#FSRAR_ID#" Then
                    xmlElement.FirstChild.Value = RSA
                End If
            Next
            For Each xmlElement As XmlElement In xdoc.GetElementsByTagName("tfs:TransferNumber")
                Dim xdd As New XmlDocument
                ' The counter lives in TransferFrom.xml in the RSA folder. Each call adds one to
                ' the stored count and saves it before the request is sent.
                If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\TransferFrom.xml") Then
                    xdd.Load(GlobalRSAFolder & "\TransferFrom.xml")
                    For Each xmlElementn As XmlElement In xdd.GetElementsByTagName("TransferCount")
                        ' CDbl of the stored text plus one, kept as a string: "4" becomes "5".
                        TransferNumber = CDbl(xmlElementn.FirstChild.Value) + 1
                        xmlElementn.FirstChild.Value = TransferNumber
                    Next
                    xdd.Save(GlobalRSAFolder & "\TransferFrom.xml")
                    xmlElement.FirstChild.Value = TransferNumber
                Else
                    ' A missing counter file is created holding 0, so the first transfer gets
                    ' number 1.
                    FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\TransferFrom.xml", "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & "?><TransferCount>0</TransferCount>", False)

                    xdd.Load(GlobalRSAFolder & "\TransferFrom.xml")
                    For Each xmlElementn As XmlElement In xdd.GetElementsByTagName("TransferCount")
                        TransferNumber = CDbl(xmlElementn.FirstChild.Value) + 1
                        xmlElementn.FirstChild.Value = TransferNumber
                    Next
                    xdd.Save(GlobalRSAFolder & "\TransferFrom.xml")
                    xmlElement.FirstChild.Value = TransferNumber
                End If
            Next
            For Each xmlElement As XmlElement In xdoc.GetElementsByTagName("ns:TransferFromShop")
                ' Every request gets a new GUID in the first child of each TransferFromShop
                ' element.
                xmlElement.FirstChild.InnerText = Guid.NewGuid.ToString
            Next
            For Each xmlElement As XmlElement In xdoc.GetElementsByTagName("tfs:TransferDate")
                If xmlElement.FirstChild.Value = "#DATE_TIRE#" Then
                    ' The date is filled only where the template still holds its placeholder.
                    xmlElement.FirstChild.Value = GetDateTire()
                End If
            Next
            Dim oRoot As XmlElement = xdoc.DocumentElement
            Dim oXmlNd_Content As XmlNode
            Dim oXmlNd_Position As XmlNode
            ' Walks Document, then TransferFromShop, then each of its children. For each child,
            ' the Position template is found among its grandchildren before Content is emptied;
            ' reversing the steps would lose the template to RemoveAll.
            For Each oXmlNd As XmlNode In oRoot
                If oXmlNd.Name = "ns:Document" Then
                    For Each oXmlNd_fp As XmlNode In oXmlNd
                        If oXmlNd_fp.Name = "ns:TransferFromShop" Then
                            For Each oXmlNd_sp As XmlNode In oXmlNd_fp
                                For Each oXmlNd_tp As XmlNode In oXmlNd_sp
                                    If oXmlNd_tp.Name = "tfs:Position" Then
                                        oXmlNd_Position = oXmlNd_tp
                                    End If
                                Next

                                If oXmlNd_sp.Name = "tfs:Content" Then
                                    oXmlNd_Content = oXmlNd_sp
                                    ' RemoveAll drops the template positions and any attributes of
                                    ' Content; the positions are rebuilt below from the saved
                                    ' template.
                                    oXmlNd_sp.RemoveAll()
                                End If
                            Next

                        End If
                    Next

                End If

            Next
            Dim SentRows As Integer = 0
            For i As Integer = 0 To LV.Items.Count - 1
                If LV.Items.Item(i).SubItems(2).Text <> "0" And LV.Items.Item(i).SubItems(2).Text <> "0.0000" Then
                    ' A deep clone keeps the template's nested structure, such as the child under
                    ' InformF2 filled below.
                    Dim nodeClone As XmlNode = oXmlNd_Position.CloneNode(True)
                    For Each xmlElement As XmlElement In nodeClone
                        ' Identity counts only the rows sent. With quantities "0", "3" and
                        ' "1.0000", the two positions get 1 and 2.
                        If xmlElement.Name = "tfs:Identity" Then xmlElement.InnerText = SentRows + 1
                        ' Product code is the alcohol code from column 7; form B comes from column
                        ' 9 a few lines down.
                        If xmlElement.Name = "tfs:ProductCode" Then xmlElement.InnerText = LV.Items.Item(i).SubItems(7).Text
                        ' Quantity goes back to a dot separator, so "2,5" is sent as "2.5".
                        If xmlElement.Name = "tfs:Quantity" Then xmlElement.InnerText = Replace(LV.Items.Item(i).SubItems(2).Text, ",", ".")
                        If xmlElement.Name = "tfs:InformF2" Then
                            xmlElement.FirstChild.InnerText = LV.Items.Item(i).SubItems(9).Text

                        End If
                    Next
                    oXmlNd_Content.AppendChild(nodeClone)
                    SentRows = SentRows + 1
                End If
            Next
            ' Any earlier request file at the same path is deleted before the new one is saved.
            If FileIO.FileSystem.FileExists(sFileOut) Then
                FileIO.FileSystem.DeleteFile(sFileOut)
                xdoc.Save(sFileOut)
            Else
                xdoc.Save(sFileOut)
            End If
            Dim url_ As String = ""
            Dim xmlR_ As New XmlDocument
            xmlR_.XmlResolver = Nothing
            ' The response text from RequestUTM for the saved file is parsed as XML. A response
            ' that is not XML throws into the catch and becomes an error string.
            Dim RR As String = RequestUTM(url & "/opt/in/TransferFromShop", sFileOut)
            xmlR_.LoadXml(RR)
            Dim Elem As XmlNodeList = xmlR_.GetElementsByTagName("url")
            For Each UrlElement As XmlElement In Elem
                ' With several url elements the last one wins; with none, the result stays empty,
                ' which Button6_Click treats as failure.
                url_ = UrlElement.FirstChild.Value
            Next
            Return url_
        Catch ex As Exception
            ErrorLogWrite(ex)
            Return "error: " & ex.Message
        End Try
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            For i As Integer = 0 To LV.Items.Count - 1
                ' Every quantity becomes "0", so no row would be sent until the user edits the
                ' rows to return. The sums are then recomputed to zero.
                LV.Items.Item(i).SubItems(2).Text = "0"
            Next
            reCheckSumm()
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a return waybill from templates\TTNv4.xml. Shipper and consignee of the loaded
    ''' waybill are swapped. The header gets the user's name, today's date and the original waybill
    ''' name as base. Content holds a copy of the original position for each non-zero row, with the
    ''' edited quantity and the form ids. The saved file goes to RequestUTM with url plus
    ''' /opt/in/WayBill_v4, and the last url element's text is returned. Any exception, including a
    ''' row whose alcohol code is not found, yields "error: " plus the message.
    ''' </summary>
    Public Function SendTTNFromVosvrat(url As String) As String
        Try
            ' The suggested name joins the original waybill name and the date text from
            ' GetDateTire.
            Dim newtname As String = InputBox("Введите уникальное имя для новой накладной, которое будет отображено получателю возврата", "Имя новой накладной", "Возврат-" & GetWayBill_Name(LoadedTTNForAdvancedView) & "-" & GetDateTire())
            ' Cancel gives an empty name, and nothing is sent.
            If newtname = "" Then Return "error: Не указано имя новой накладной"
            Dim xdoc As New XmlDocument
            Dim sFile As String = "templates\TTNv4.xml"
            Dim sFileOut As String = "request_files\TTNv4.xml"
            xdoc.Load(sFile)
            ' Only text equal to the FSRAR_ID placeholder is replaced by RSA.
            For Each xmlElement As XmlElement In xdoc.GetElementsByTagName("ns:FSRAR_ID")
                If xmlElement.FirstChild.Value = "#FSRAR_ID#" Then
                    xmlElement.FirstChild.Value = RSA
                End If
            Next

            For Each xmlElement As XmlElement In xdoc.GetElementsByTagName("ns:WayBill_v4")
                For Each xmlE As XmlElement In xmlElement
                    ' Each request gets a new GUID as its Identity.
                    If xmlE.LocalName = "Identity" Then xmlE.InnerText = Guid.NewGuid.ToString
                    If xmlE.LocalName = "Header" Then
                        For Each xmlHeader As XmlElement In xmlE
                            If xmlHeader.LocalName = "NUMBER" Then xmlHeader.InnerText = newtname
                            If xmlHeader.LocalName = "Date" Then xmlHeader.InnerText = GetDateTire()
                            If xmlHeader.LocalName = "ShippingDate" Then xmlHeader.InnerText = GetDateTire()
                            ' The new shipper is this side, so the children of the original
                            ' Consignee are imported into Shipper, trying the v4 namespace first
                            ' and then v3. The Consignee branch below does the reverse with the
                            ' original Shipper.
                            If xmlHeader.LocalName = "Shipper" Then
                                xmlHeader.RemoveAll()
                                Dim xmlD As New XmlDocument
                                xmlD.XmlResolver = Nothing
                                ' The loaded waybill is read again for each header part.
                                ' ImportNode copies its nodes into xdoc so they can be appended
                                ' there.
                                xmlD.Load(LoadedTTNForAdvancedView)
                                Dim rootPos As XmlElement = xmlD.DocumentElement
                                Dim nodeList_xmlD As XmlNodeList = rootPos.GetElementsByTagName("Consignee", "http://fsrar.ru/WEGAIS/TTNSingle_v4")
                                If nodeList_xmlD.Count = 0 Then nodeList_xmlD = rootPos.GetElementsByTagName("Consignee", "http://fsrar.ru/WEGAIS/TTNSingle_v3")
                                For Each node As XmlNode In nodeList_xmlD
                                    For Each node1 As XmlNode In node
                                        Dim node__ As XmlNode = xdoc.ImportNode(node1, True)
                                        xmlHeader.AppendChild(node__)
                                    Next
                                Next

                            End If
                            If xmlHeader.LocalName = "Consignee" Then
                                xmlHeader.RemoveAll()
                                Dim xmlDc As New XmlDocument
                                xmlDc.XmlResolver = Nothing
                                xmlDc.Load(LoadedTTNForAdvancedView)
                                Dim rootPos As XmlElement = xmlDc.DocumentElement
                                Dim nodeList_xmlD_ As XmlNodeList = rootPos.GetElementsByTagName("Shipper", "http://fsrar.ru/WEGAIS/TTNSingle_v4")
                                If nodeList_xmlD_.Count = 0 Then nodeList_xmlD_ = rootPos.GetElementsByTagName("Shipper", "http://fsrar.ru/WEGAIS/TTNSingle_v3")
                                For Each node As XmlNode In nodeList_xmlD_
                                    For Each node1 As XmlNode In node
                                        Dim node__ As XmlNode = xdoc.ImportNode(node1, True)
                                        xmlHeader.AppendChild(node__)
                                    Next
                                Next
                            End If
                            ' Base and Note both point back to the original waybill by name.
                            If xmlHeader.LocalName = "Base" Then
                                xmlHeader.InnerText = GetWayBill_Name(LoadedTTNForAdvancedView)
                            End If
                            If xmlHeader.LocalName = "Note" Then
                                xmlHeader.InnerText = "Возврат по накладной " & GetWayBill_Name(LoadedTTNForAdvancedView)
                            End If
                        Next


                    End If
                    If xmlE.LocalName = "Content" Then
                        ' Content is emptied, then rebuilt from the original positions, so product
                        ' data stays as it was received.
                        xmlE.RemoveAll()
                        Dim strComapre As String = ""
                        For ii As Integer = 0 To LV.Items.Count - 1
                            If LV.Items.Item(ii).SubItems(2).Text <> "0" And LV.Items.Item(ii).SubItems(2).Text <> "0.0000" Then
                                strComapre = LV.Items.Item(ii).SubItems(7).Text
                                ' The original position is found by the alcohol code in column 7.
                                ' When a code repeats, the first position in the file is used.
                                Dim nodeForReplace As XmlNode = GetProductNodeFromTTN(LoadedTTNForAdvancedView, strComapre)
                                If Not nodeForReplace Is Nothing Then
                                    Dim nodeClone As XmlNode = xdoc.ImportNode(nodeForReplace, True)
                                    ' The imported position, its first child and each direct child
                                    ' get the wb prefix; deeper elements keep their own.
                                    nodeClone.Prefix = "wb"
                                    nodeClone.FirstChild.Prefix = "wb"
                                    Dim identity As Integer = 0
                                    For Each nodeRootElement As XmlElement In nodeClone
                                        nodeRootElement.Prefix = "wb"
                                        ' Fields are read in document order, so InformF2 gets the
                                        ' right form B only when Identity comes before it in the
                                        ' position.
                                        If nodeRootElement.LocalName = "Identity" Then identity = nodeRootElement.InnerText
                                        If nodeRootElement.LocalName = "Quantity" Then nodeRootElement.InnerText = Replace(LV.Items.Item(ii).SubItems(2).Text, ",", ".")
                                        ' Form A id from column 8 is written into the first child
                                        ' of InformF1 or FARegId.
                                        If nodeRootElement.LocalName = "InformF1" Or nodeRootElement.LocalName = "FARegId" Then nodeRootElement.FirstChild.InnerText = LV.Items.Item(ii).SubItems(8).Text
                                        ' The form B value is the one registered for this position
                                        ' in the FormBRegInfo file, looked up by Identity, not the
                                        ' id shown in column 9.
                                        If nodeRootElement.LocalName = "InformF2" Then nodeRootElement.FirstChild.FirstChild.InnerText = GetNewFormBFromFormBRegInfo(LoadedTTNForAdvancedView, identity)
                                    Next
                                    ' Reset so the next row cannot reuse this identity.
                                    identity = 0
                                    xmlE.AppendChild(nodeClone)
                                Else
                                    MsgBox("Fuck! -  " & strComapre)
                                    ' Throwing sends control to the catch, which returns an error
                                    ' string, so nothing is saved or sent when any row is missing.
                                    Throw New Exception
                                End If

                            End If
                        Next

                    End If
                Next

            Next
            If FileIO.FileSystem.FileExists(sFileOut) Then
                FileIO.FileSystem.DeleteFile(sFileOut)
                xdoc.Save(sFileOut)
            Else
                xdoc.Save(sFileOut)
            End If
            Dim url_ As String = ""
            Dim xmlR_ As New XmlDocument
            xmlR_.XmlResolver = Nothing
            Dim RR As String = RequestUTM(url & "/opt/in/WayBill_v4", sFileOut)
            xmlR_.LoadXml(RR)
            Dim Elem As XmlNodeList = xmlR_.GetElementsByTagName("url")
            For Each UrlElement As XmlElement In Elem
                url_ = UrlElement.FirstChild.Value
            Next
            Return url_
        Catch ex As Exception
            ErrorLogWrite(ex)
            Return "error: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns the InformF2RegId of the position with the given Identity from a companion file next
    ''' to the waybill. Its path is the waybill path minus its last four characters plus
    ''' "-FormBRegInfo.xml", so "db\x\TTN1.xml" gives "db\x\TTN1-FormBRegInfo.xml". The reg id must
    ''' follow Identity within the same position. If it does not, or the file or identity is
    ''' missing, the result is empty.
    ''' </summary>
    Private Function GetNewFormBFromFormBRegInfo(ttnFile As String, identity As Integer) As String
        Dim newFormB As String = ""
        Dim identityIsFinded As Boolean = False
        Try
            Dim file As String = Microsoft.VisualBasic.Left(ttnFile, ttnFile.Length - 4) & "-FormBRegInfo.xml"
            Dim formBDocument As New XmlDocument
            formBDocument.XmlResolver = Nothing

            If FileIO.FileSystem.FileExists(file) Then
                formBDocument.Load(file)
                For Each formBContent As XmlElement In formBDocument.GetElementsByTagName("wbr:Content")
                    ' Once the identity has matched, the outer loops stop at their next step, so
                    ' later positions are not scanned.
                    If identityIsFinded Then Exit For
                    For Each formBPosition As XmlElement In formBContent
                        If identityIsFinded Then Exit For
                        For Each formBPositionField As XmlElement In formBPosition
                            ' Only the first InformF2RegId after the matching Identity is taken.
                            If identityIsFinded AndAlso formBPositionField.LocalName = "InformF2RegId" Then
                                newFormB = formBPositionField.InnerText
                                Exit For
                            End If
                            If formBPositionField.LocalName = "Identity" Then
                                ' The text is compared with the integer identity, so "3" matches
                                ' 3.
                                If formBPositionField.InnerText = identity Then
                                    identityIsFinded = True
                                End If
                            End If
                        Next
                    Next
                Next
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
        Return newFormB
    End Function

    ''' <summary>
    ''' Returns the first position in the waybill's Content, in the v4 namespace or else v3, whose
    ''' product AlcCode equals the given code. It returns Nothing when no position matches or the
    ''' file cannot be read.
    ''' </summary>
    Private Function GetProductNodeFromTTN(ttnFile As String, alcoCodeFromLV As String) As XmlNode
        Dim oNd As XmlNode = Nothing
        Try
            Dim oXML As New XmlDocument()
            oXML.XmlResolver = Nothing
            Dim oE As XmlElement
            Dim oRoot As XmlElement
            Dim nodelist As XmlNodeList
            Dim alcoCodeHasFinded As Boolean = False
            oXML.Load(ttnFile)
            oRoot = oXML.DocumentElement
            oE = oXML.DocumentElement
            nodelist = oE.GetElementsByTagName("Content", "http://fsrar.ru/WEGAIS/TTNSingle_v4")
            If nodelist.Count = 0 Then nodelist = oE.GetElementsByTagName("Content", "http://fsrar.ru/WEGAIS/TTNSingle_v3")
            For Each xnd As XmlNode In nodelist
                For Each xndf As XmlNode In xnd
                    If alcoCodeHasFinded Then Exit For
                    For Each xndfp As XmlNode In xndf
                        If xndfp.LocalName = "Product" Then
                            For Each xndfpp As XmlElement In xndfp
                                If alcoCodeHasFinded Then Exit For
                                ' Only the first AlcCode inside Product decides: a match returns
                                ' this position, and a mismatch moves on to the next one.
                                If xndfpp.LocalName = "AlcCode" Then
                                    If xndfpp.InnerText = alcoCodeFromLV Then
                                        oNd = xndf
                                        alcoCodeHasFinded = True
                                        Exit For
                                    Else
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
            Next
            Return oNd


        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
        Return oNd
    End Function

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        ' Choosing index 1, the transfer, shows a warning box before anything is sent; index 0
        ' shows nothing.
        If ComboBox1.SelectedIndex = 1 Then
            MsgBox("Возврат продукции с Торгового зала на Склад не был до конца доработан и проверен. Учитывайте это при формировании запроса.", MsgBoxStyle.Exclamation, Application.ProductName)
        End If
    End Sub
End Class
