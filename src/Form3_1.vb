' Lists stock from the shop's second register, lets the user check rows and adjust their
' quantities, and sends a write-off act for the checked rows to the UTM service, then polls for
' its reply. Button1 picks one of two act builders from the list layout. The reply id it gets back
' is kept both in WaitAnswerGUID_OffShop and in WaitOffShop.txt under GlobalRSAFolder. The file
' lets Form3_1_Load resume waiting after a restart and switch Button1 into a cancel button.
' TmrAnswer_Tick polls the UTM outbox for a reply carrying that id, shows its ticket text, and
' then clears the field, the file and the disabled button. Both builders fill a template, take the
' next act number from a counter file, copy product details from the register file, save a request
' copy and an archive copy, and post the request.
Imports System.Xml

Public Class Form3_1
    ''' <summary>
    ''' Reply id returned by the UTM for the act in flight, or empty when nothing is pending.
    ''' TmrAnswer_Tick matches it against the replyId attribute of outbox entries, and
    ''' WaitOffShop.txt holds the same value between sessions.
    ''' </summary>
    Public WaitAnswerGUID_OffShop As String = ""
    ''' <summary>
    ''' Toggle state for Button2: False means the next press checks every row, True means it
    ''' unchecks them.
    ''' </summary>
    Dim IsPressedChecked As Boolean = False
    ''' <summary>
    ''' Button1's caption, saved in Form3_1_Load before it is replaced by the cancel caption and put
    ''' back by the cancel branch of Button1_Click.
    ''' </summary>
    Dim DefTextButton1 As String
 ''' <summary>
 ''' Index of the column sorted last; -1 means none yet, so the first click on any column sorts
 ''' ascending.
 ''' </summary>
 Dim sortColumn As Integer = -1
    ''' <summary>
    ''' Runs after Form3_1_FormClosing has already cleared and disposed the list. Only this handler
    ''' brings Form3 back into view, and any error here is logged rather than shown.
    ''' </summary>
    Private Sub Form3_1_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            LV.Clear()
            LV.Dispose()
            Dispose()
            Form3.Show()
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try

    End Sub

    Private Sub Form3_1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Keeps the list filling the window, leaving 100 pixels of height and 50 of width for the
        ' surrounding controls; a form 600 high gives a list 500 high.
        LV.Height = Me.Height - 100
        LV.Width = Me.Width - 50
    End Sub


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
         ' The marker file, not the field, decides the mode, so a request sent in an earlier
         ' session still switches this button to cancelling. With no file the checked rows are
         ' sent; with the file the pending wait is dropped after confirmation.
         If Not FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitOffShop.txt") Then


            ' The count is used as a Boolean, so any checked row lets the send go ahead and zero
            ' shows the hint instead.
            If LV.CheckedItems.Count Then
                Dim strText As String = ""

                ' The question gives the number of checked rows; only Yes proceeds, and No leaves
                ' everything unchanged.
                If MsgBox("Списать данные позиции (" & LV.CheckedItems.Count & ") со Второго Регистра (с Торгового зала)?" & vbCrLf & vbCrLf & strText, MsgBoxStyle.YesNo) = vbYes Then
                    'Обработка запроса..."
                    SetStatus("Обработка запроса...")

                    Dim otvet As String = ""

                    ' The header text of column 5 tells the two list layouts apart. The priced
                    ' layout goes to ActWriteOfShopWithPrice, which adds SumSale to each position,
                    ' and any other header goes to ActWriteOfShop. Both builders post to
                    ' LocalHost.
                    If LV.Columns(5).Text = "Цена за единицу" Then
                        otvet = ActWriteOfShopWithPrice(LocalHost)
                    Else
                        otvet = ActWriteOfShop(LocalHost)
                    End If
                    ' The builders mark a UTM error by returning text that starts with "error: ",
                    ' and give Nothing when offline or when building the act failed.
                    If otvet = "" Or Mid(otvet, 1, 5) = "error" Then
                        ' Shows the error text, or an empty box when the builder returned Nothing.
                        ' The button, timer and title are then reset to their idle state.
                        MsgBox(otvet)
                        Button1.Enabled = True
                        TmrAnswer.Stop()
                        SetStatus()
                        Exit Sub
                    End If
                    'отправляем запрос на сервер УТМ

                    WaitAnswerGUID_OffShop = otvet

                    ' Persists the reply id, overwriting any old content, so that Form3_1_Load can
                    ' pick up the wait if the form or program is closed before the answer arrives.
                    FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\WaitOffShop.txt", WaitAnswerGUID_OffShop, False)
                    ' The button stays disabled until TmrAnswer_Tick sees the reply. In this
                    ' session no second act can be sent; the cancel branch is reached only when
                    ' the form opens again with the marker file present.
                    Button1.Enabled = False
                    TmrAnswer.Start()
                    SetStatus("Ожидание списания...")
                    Exit Sub
                End If
            Else
                MsgBox("Отметьте необходимую продукцию", MsgBoxStyle.Information)
                Exit Sub
            End If
        Else
            ' Cancelling resets only local state: the timer, the stored id, the marker file, and
            ' the button caption and colour. Nothing is sent to the UTM.
            If MsgBox(strCancelAndNewRequestWarning, MsgBoxStyle.Exclamation + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo, "Внимание!") = vbYes Then
                TmrAnswer.Stop()
                TmrAnswer.Enabled = False
                WaitAnswerGUID_OffShop = ""
                Button1.Enabled = True
                ' Existence is checked again so that a file already removed by a tick does not
                ' make DeleteFile throw.
                If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitOffShop.txt") Then
                    FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\WaitOffShop.txt")
                End If
                ' Restores the caption that Form3_1_Load saved before showing the cancel caption.
                Button1.Text = DefTextButton1
                Button1.ForeColor = Color.Black

                SetStatus()
            End If
        End If
    End Sub

    Private Sub LV_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles LV.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' The double click handler reads the last selected index, so it is called only when a
            ' row is selected. It is passed Nothing for the mouse arguments, which it never reads.
            If LV.SelectedIndices.Count > 0 Then
                ' Enter edits the row as a double click does, with the row's unit.
                LV_MouseDoubleClick(sender, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Edits the quantity in column 4 of the last selected row through Form1, shown modally. Form1
    ''' is given the row's column 1 text as its caption and the current quantity as its starting
    ''' value.
    ''' </summary>
    Private Sub LV_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LV.MouseDoubleClick
        Try
            ' With several rows selected, the last index in the selection is edited. With none
            ' selected, Item(-1) throws, and the catch logs the exception.
            Dim CurrentRow = LV.SelectedIndices.Item(LV.SelectedIndices.Count - 1)

            Form1.Text = LV.Items(CurrentRow).SubItems(1).Text
            Form1.TextBox1.Text = LV.Items(CurrentRow).SubItems(4).Text

            ' The packing type sets the unit in the quantity dialog: decalitres for "Unpacked", pieces
            ' for "Packed". Any other value leaves the dialog as it was last set. It is column 7 in the
            ' priced layout of a sales report and column 6 in the plain one.
            Dim PackingType As String = LV.Items(CurrentRow).SubItems(If(LV.Columns(5).Text = "Цена за единицу", 7, 6)).Text
            If PackingType = "Unpacked" Then
                Form1.ComboBox1.Visible = True
                Form1.Measure = "декалитры"
            End If
            If PackingType = "Packed" Then
                Form1.ComboBox1.Visible = False
                Form1.Measure = "шт"
            End If
            ' ShowDialog blocks until Form1 closes. Form1.TextBox1 is then read back as the new
            ' quantity.
            Form1.ShowDialog()
            ' For anything other than "Unpacked", the quantity is stored with a ".0000" suffix
            ' unless it already contains one. For "3": Mid gives "3", which does not match, so the
            ' column becomes "3.0000". For "3.0000": position 1 gives "3.000", so the column is
            ' briefly "3.0000.0000"; position 2 gives ".0000", so the column is set back to
            ' "3.0000" and the loop exits. An empty text runs no pass and leaves the column
            ' unchanged.
            If PackingType <> "Unpacked" Then
                For i As Integer = 1 To Form1.TextBox1.Text.Length
                    If Mid(Form1.TextBox1.Text, i, 5) = ".0000" Then
                        LV.Items(CurrentRow).SubItems(4).Text = Form1.TextBox1.Text
                        Exit For
                    Else
                        LV.Items(CurrentRow).SubItems(4).Text = Form1.TextBox1.Text & ".0000"
                    End If
                Next
            Else
                ' Decalitre quantities are stored exactly as typed.
                LV.Items(CurrentRow).SubItems(4).Text = Form1.TextBox1.Text
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Builds and sends a write-off act that carries a sale sum for each position. It returns the
    ''' reply url text, an "error: " string, or an empty string when the reply has neither. It
    ''' returns Nothing when offline or when any step throws; the exception is logged and shown.
    ''' Button1_Click treats Nothing and empty alike as failure.
    ''' </summary>
    Function ActWriteOfShopWithPrice(ByVal url) As String
        ' Nothing stays the result on the offline path and whenever the Catch block runs.
        ActWriteOfShopWithPrice = Nothing
        Try
            Dim otvet As String = ""


            Dim xmlDoc As New XmlDocument

            ' Both paths are relative to the current directory. The template must exist, and so
            ' must the request_files folder, or Load or Save throws and the act is abandoned.
            Dim xml As String = "templates\ActWriteOfShopv2_SumSale.xml"
            Dim requestFile As String = "request_files\ActWriteOfShopv2_SumSale.xml"
            xmlDoc.Load(xml)

            ' Замена FSRAR_ID на значение RSA
            For Each NodeOsnov As XmlElement In xmlDoc.GetElementsByTagName("ns:FSRAR_ID")
                ' Only a node still holding the placeholder is given the RSA value; a node with a
                ' fixed value in the template is left alone.
                If NodeOsnov.FirstChild.Value = "#FSRAR_ID#" Then
                    NodeOsnov.FirstChild.Value = RSA

                End If
            Next
            'определяем количество уже отправленных актов списания
            For Each NodeStoraged As XmlElement In xmlDoc.GetElementsByTagName("awr:ActNumber")
                ' The act number comes from a counter kept in ActWriteOfShop_From.xml in
                ' GlobalRSAFolder, which ActWriteOfShop shares. Numbers therefore rise across both
                ' kinds of act. The counter is saved before the request is posted, so it advances
                ' even if the post later fails.
                Dim xmlDocPosition As New XmlDocument

                If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\ActWriteOfShop_From.xml") Then
                    xmlDocPosition.Load(GlobalRSAFolder & "\ActWriteOfShop_From.xml")
                    For Each PositionNode As XmlElement In xmlDocPosition.GetElementsByTagName("OffShopCount")
                        ' CDbl then CStr turns the stored text into the next number: "41" gives
                        ' 42, saved back and written into ActNumber as "42".
                        otvet = CStr(CDbl(PositionNode.FirstChild.Value) + 1)
                        PositionNode.FirstChild.Value = otvet
                    Next
                    xmlDocPosition.Save(GlobalRSAFolder & "\ActWriteOfShop_From.xml")
                    NodeStoraged.FirstChild.Value = otvet
                Else
                    ' On first use the counter file is created holding 0, so the first act is
                    ' numbered 1.
                    FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\ActWriteOfShop_From.xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?><OffShopCount>0</OffShopCount>", False)
                    xmlDocPosition.Load(GlobalRSAFolder & "\ActWriteOfShop_From.xml")
                    For Each PositionNode As XmlElement In xmlDocPosition.GetElementsByTagName("OffShopCount")
                        otvet = CStr(CDbl(PositionNode.FirstChild.Value) + 1)
                        PositionNode.FirstChild.Value = otvet
                    Next
                    xmlDocPosition.Save(GlobalRSAFolder & "\ActWriteOfShop_From.xml")
                    NodeStoraged.FirstChild.Value = otvet
                End If
            Next
            'ищем в документе папку для актов списания
            For Each NodeEndPrimary As XmlElement In xmlDoc.GetElementsByTagName("ns:ActWriteOffShop_v2")
                ' The first child of the act element gets a fresh GUID on every build, so two acts
                ' never share this identifier even when their content is identical.
                NodeEndPrimary.FirstChild.InnerText = Guid.NewGuid.ToString()

                For Each NodeEndSecondary As XmlElement In NodeEndPrimary
                    ' TypeWriteOff in the header takes the combo box text. When the box is blank,
                    ' the template's own value stays; Form3_1_Load preselects a default.
                    If ComboBox1.Text <> "" Then

                        If NodeEndSecondary.Name = "awr:Header" Then
                            For Each NodeEndThird As XmlElement In NodeEndSecondary
                                If NodeEndThird.Name = "awr:TypeWriteOff" Then
                                    NodeEndThird.InnerText = ComboBox1.Text
                                End If
                            Next
                        End If
                    End If
                Next
            Next

            'поиск узла даты и подстановка актуальной даты на данный момент
            Dim current As DateTime = DateTimePicker1.Value
            ' The picker's date is formatted as year-month-day, with month and day padded to two
            ' digits: month 3 and day 7 become "03" and "07".
            Dim year As String = current.Date.Year.ToString
            Dim month As String = current.Month.ToString
            Dim day As String = current.Date.Day.ToString

            If month.Length < 2 Then month = "0" & month
            If day.Length < 2 Then day = "0" & day

            Dim today As String = year & "-" & month & "-" & day

            ' Only an ActDate still holding the placeholder receives the date.
            For Each DataPole As XmlElement In xmlDoc.GetElementsByTagName("awr:ActDate")
                If DataPole.FirstChild.Value = "#DATE_TIRE#" Then

                    DataPole.FirstChild.Value = today

                End If
            Next


            ' Register file for this RSA id in the db folder, supplying the full product
            ' description copied into each position.
            Dim xmlDocReg2Path As String = "db\" & RSA & "-ost_reg2.xml"
            Dim xmlDocReg2 As New XmlDocument

            Dim Pole As XmlElement
            ' The walk from the root to ns:Document, then ns:ActWriteOffShop_v2, then awr:Content
            ' compares qualified names. The template must use exactly these prefixes, or no
            ' positions are built.
            Pole = xmlDoc.DocumentElement
            'поиск узла в котором будет идти построение тела документа
            For Each NodePervuy As XmlNode In Pole
                If NodePervuy.Name = "ns:Document" Then
                    For Each WriteDoc As XmlNode In NodePervuy
                        If WriteDoc.Name = "ns:ActWriteOffShop_v2" Then
                            For Each NodeWriteOff As XmlNode In WriteDoc

                                'если найден узел контента, то выполняется добавлении в него тела документа
                                If NodeWriteOff.Name = "awr:Content" Then

                                    Dim NewContentNode As XmlNode
                                    Dim PositionField As XmlNode
                                    ' RemoveAll clears the template's sample content, together
                                    ' with any attributes, so the act lists only the checked rows.
                                    NodeWriteOff.RemoveAll()


                                    ' Checked rows are taken in the list's checked order. Identity
                                    ' numbers them from 1, so the third checked row becomes
                                    ' position 3.
                                    For CheckedIndex As Integer = 0 To LV.CheckedItems.Count - 1
                                        ' Position and its fields are created in Content's own
                                        ' prefix and namespace, so they serialize inside the act's
                                        ' namespace.
                                        NewContentNode = xmlDoc.CreateNode(XmlNodeType.Element, NodeWriteOff.Prefix, "Position", NodeWriteOff.NamespaceURI)
                                        PositionField = xmlDoc.CreateNode(XmlNodeType.Element, NewContentNode.Prefix, "Identity", NewContentNode.NamespaceURI)
                                        PositionField.InnerText = CStr(CheckedIndex + 1)
                                        NewContentNode.AppendChild(PositionField)
                                        PositionField = xmlDoc.CreateNode(XmlNodeType.Element, NewContentNode.Prefix, "Quantity", NewContentNode.NamespaceURI)
                                        ' A decimal comma is turned into a point; "2,5" becomes
                                        ' "2.5".
                                        PositionField.InnerText = Replace(LV.CheckedItems(CheckedIndex).SubItems(4).Text, ",", ".")
                                        NewContentNode.AppendChild(PositionField)
                                        PositionField = xmlDoc.CreateNode(XmlNodeType.Element, NewContentNode.Prefix, "SumSale", NewContentNode.NamespaceURI)
                                        ' SumSale is unit price times quantity, for example 250 ×
                                        ' 2.0000 = 500. Either decimal mark is read, and the sum is
                                        ' written with a point.
                                        PositionField.InnerText = (Double.Parse(LV.CheckedItems(CheckedIndex).SubItems(5).Text.Replace(",", "."), Globalization.CultureInfo.InvariantCulture) * Double.Parse(LV.CheckedItems(CheckedIndex).SubItems(4).Text.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)).ToString(Globalization.CultureInfo.InvariantCulture)
                                        NewContentNode.AppendChild(PositionField)

                                        'построение тела документа на основании имеющихся данных справочника (если таковой имеется)
                                        If FileIO.FileSystem.FileExists(xmlDocReg2Path) Then
                                            ' The register is loaded again for every checked row.
                                            ' A position is appended to the content only inside
                                            ' the match below, so with no register file, or no
                                            ' product with the row's code, the row does not appear
                                            ' in the act.
                                            xmlDocReg2.Load(xmlDocReg2Path)

                                            ' Takes the first rst:Products element. Each of its
                                            ' children is searched for rst:Product elements, and a
                                            ' missing Products element makes the next line throw.
                                            Dim NodeLevel1 As XmlNode = xmlDocReg2.GetElementsByTagName("rst:Products").Item(0)

                                            For NodeLevel1indx As Integer = 0 To (NodeLevel1.ChildNodes.Count - 1)
                                                ' Lets the window process pending messages while the
                                                ' register is scanned, since the scan repeats for
                                                ' each checked row.
                                                Application.DoEvents()
                                                Dim NodeLevel2 = NodeLevel1.ChildNodes.Item(NodeLevel1indx).ChildNodes
                                                For Each NodeLevel22 As XmlNode In NodeLevel2
                                                    If NodeLevel22.Name = "rst:Product" Then
                                                        For Each NodeLevel3 As XmlNode In NodeLevel22
                                                            If NodeLevel3.Name = "pref:AlcCode" Then
                                                                ' The match is on the alcohol code only. If several
                                                                ' register products share a code, only the first one
                                                                ' gives the position its Product.
                                                                If NodeLevel3.InnerText = LV.CheckedItems(CheckedIndex).SubItems(6).Text AndAlso NewContentNode.LastChild.LocalName <> "Product" Then
                                                                    ' The Product element is built in the content
                                                                    ' namespace, while its children are rebuilt in the
                                                                    ' product-reference namespace under the "pref"
                                                                    ' prefix.
                                                                    Dim NodeLevel5 As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, NewContentNode.Prefix, "Product", NewContentNode.NamespaceURI)

                                                                    ' Each child of the register product is copied by
                                                                    ' local name. Producer is copied as a tree, and
                                                                    ' every other child is flattened to its text.
                                                                    For NodeLevel4indx As Integer = 0 To (NodeLevel22.ChildNodes.Count - 1)
                                                                        Dim NodeLevel4I As XmlNode
                                                                        Dim NodeLEvel5I As XmlElement
                                                                        ' Producer's children are rebuilt under the "oref"
                                                                        ' prefix in the client-reference namespace. Their
                                                                        ' own children are copied as text, except address,
                                                                        ' whose children are copied one level deeper.
                                                                        If NodeLevel22.ChildNodes.Item(NodeLevel4indx).LocalName = "Producer" Then
                                                                            NodeLevel4I = NodeLevel22.ChildNodes.Item(NodeLevel4indx)

                                                                            NodeLEvel5I = xmlDoc.CreateElement("pref", NodeLevel4I.LocalName, "http://fsrar.ru/WEGAIS/ProductRef_v2")
                                                                            NodeLevel5.AppendChild(NodeLEvel5I)
                                                                            For NodeLevel6indx As Integer = 0 To (NodeLevel4I.ChildNodes.Count - 1)
                                                                                Dim NodeLevel6I As XmlNode = NodeLevel4I.ChildNodes.Item(NodeLevel6indx)
                                                                                Dim NodeLevel7I As XmlElement = xmlDoc.CreateElement("oref", NodeLevel6I.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")
                                                                                NodeLEvel5I.AppendChild(NodeLevel7I)
                                                                                ' The loop variable is typed XmlElement, so the
                                                                                ' register must hold no text or comment nodes at
                                                                                ' this depth; such a node makes the cast throw.
                                                                                For Each NOL As XmlElement In NodeLevel6I.ChildNodes
                                                                                    If NOL.LocalName = "address" Then
                                                                                        Dim NodeLevel8I As XmlElement = xmlDoc.CreateElement("oref", NOL.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")
                                                                                        NodeLevel7I.AppendChild(NodeLevel8I)
                                                                                        For Each NOL2 As XmlElement In NOL.ChildNodes
                                                                                            Dim NodeLevel9I As XmlElement = xmlDoc.CreateElement("oref", NOL2.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")
                                                                                            NodeLevel9I.InnerText = NOL2.InnerText
                                                                                            NodeLevel8I.AppendChild(NodeLevel9I)
                                                                                        Next
                                                                                        ' The address element has already been copied with
                                                                                        ' its children, so the plain text copy below is
                                                                                        ' skipped for it.
                                                                                        Continue For
                                                                                    End If
                                                                                    Dim NodeLevel10I As XmlElement = xmlDoc.CreateElement("oref", NOL.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")
                                                                                    NodeLevel10I.InnerText = NOL.InnerText
                                                                                    NodeLevel7I.AppendChild(NodeLevel10I)
                                                                                Next
                                                                            Next
                                                                        Else
                                                                            ' Any non-Producer child keeps only its text; nested
                                                                            ' structure under it is not reproduced.
                                                                            NodeLEvel5I = xmlDoc.CreateElement("pref", NodeLevel22.ChildNodes.Item(NodeLevel4indx).LocalName, "http://fsrar.ru/WEGAIS/ProductRef_v2")
                                                                            NodeLEvel5I.InnerText = NodeLevel22.ChildNodes.Item(NodeLevel4indx).InnerText
                                                                            NodeLevel5.AppendChild(NodeLEvel5I)
                                                                        End If
                                                                    Next
                                                                    ' ImportNode with deep set to True appends a copy of
                                                                    ' the built Product. The Position copied into the
                                                                    ' content on the next line therefore already
                                                                    ' includes it.
                                                                    NewContentNode.AppendChild(NewContentNode.OwnerDocument.ImportNode(NodeLevel5, True))
                                                                    'собираются все позиции, подходящие по названию и добавляются в тело документа
                                                                    NodeWriteOff.AppendChild(NodeWriteOff.OwnerDocument.ImportNode(NewContentNode, True))

                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                Next
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If
            Next


            ' Сохранение файла на диск
            If FileIO.FileSystem.FileExists(requestFile) Then
                ' The request file is replaced, and this copy is the one RequestUTM posts.
                FileIO.FileSystem.DeleteFile(requestFile)
                xmlDoc.Save(requestFile)
            Else
                xmlDoc.Save(requestFile)
            End If

            'отсылка запроса производится только если в настройках не заявлена работа в офф-лайн режиме
            'начиная с версии 1.1 сохранение файла-документа делается в подпапку Archived Write-off вместо сохранения в корне программы
            Dim ArchivePath As String = ""

            ' The archive folder is created on demand, relative to the current directory.
            If Not FileIO.FileSystem.DirectoryExists("db\Archived Write-off") Then
                FileIO.FileSystem.CreateDirectory("db\Archived Write-off")
            End If

            ' The act is archived under the first free number: with files 1 and 2 present it is
            ' saved as number 3. When all 10000 names exist, no archive copy is written. The
            ' priced and plain builders share this folder and numbering.
            For i As Integer = 1 To 10000
                ArchivePath = "db\Archived Write-off\ActWriteOfShopv2-" & i.ToString & ".xml"
                If Not FileIO.FileSystem.FileExists(ArchivePath) Then
                    xmlDoc.Save(ArchivePath)
                    Exit For
                End If
            Next


            otvet = ""
            Dim otvetDocument As New XmlDocument
            ' With no resolver, parsing the reply does not fetch any external resource it refers
            ' to.
            otvetDocument.XmlResolver = Nothing

            'здесь идет отсылка в УТМ

            SetStatus()
            ' In offline mode the act is built, saved and archived but not sent, and the function
            ' returns Nothing.
            If OfflineMode = False Then
                ' RequestUTM posts the saved request file to the act endpoint, and its text must
                ' be well-formed XML, or LoadXml throws into the Catch.
                Dim r As String = RequestUTM(url & "/opt/in/ActWriteOffShop_v2", requestFile)
                otvetDocument.LoadXml(r)
                ' The text of a url element is the reply id that TmrAnswer_Tick later waits for;
                ' with several, the last one wins.
                For Each NodeUrl As XmlElement In otvetDocument.GetElementsByTagName("url")
                    otvet = NodeUrl.FirstChild.Value
                Next
                ' Only when no url came back is the error element read. It is prefixed with
                ' "error: " so that Button1_Click can spot it from the first five characters.
                If otvet = "" Then
                    For Each NodeError As XmlElement In otvetDocument.GetElementsByTagName("error")
                        otvet = "error: " + NodeError.FirstChild.Value
                    Next
                End If
                ' A reply with neither element leaves an empty string, which Button1_Click also
                ' rejects.
                ActWriteOfShopWithPrice = otvet
            End If
        Catch ex As Exception
            ' Any failure abandons the act after the counter, request file and archive have
            ' possibly been written. Where it happened decides which of them exist.
            ErrorLogWrite(ex)
            MsgBox("Во время выполнения запроса возникла ошибка: " & vbCrLf & vbCrLf & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds and sends the same write-off act as ActWriteOfShopWithPrice, with the same counter,
    ''' archive naming, endpoint and return values. Its positions carry no SumSale, and the alcohol
    ''' code is read from column 5 instead of column 6.
    ''' </summary>
    Function ActWriteOfShop(ByVal url) As String
        ' Nothing is the result when offline or when the Catch block runs.
        ActWriteOfShop = Nothing
        Try
            Dim otvet As String = ""


            Dim xmlDoc As New XmlDocument

            ' Its own template and request file, both without the sale-sum field.
            Dim xml As String = "templates\ActWriteOfShopv2.xml"
            Dim requestFile As String = "request_files\ActWriteOfShopv2.xml"
            xmlDoc.Load(xml)

            ' Замена FSRAR_ID на значение RSA
            For Each NodeOsnov As XmlElement In xmlDoc.GetElementsByTagName("ns:FSRAR_ID")
                ' As in the priced builder, only the placeholder text is replaced.
                If NodeOsnov.FirstChild.Value = "#FSRAR_ID#" Then
                    NodeOsnov.FirstChild.Value = RSA

                End If
            Next
            'определяем количество уже отправленных актов списания
            For Each NodeStoraged As XmlElement In xmlDoc.GetElementsByTagName("awr:ActNumber")
                ' Shares ActWriteOfShop_From.xml with the priced builder, so act numbers run in
                ' one sequence whichever layout was used.
                Dim xmlDocPosition As New XmlDocument

                If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\ActWriteOfShop_From.xml") Then
                    xmlDocPosition.Load(GlobalRSAFolder & "\ActWriteOfShop_From.xml")
                    For Each PositionNode As XmlElement In xmlDocPosition.GetElementsByTagName("OffShopCount")
                        otvet = CStr(CDbl(PositionNode.FirstChild.Value) + 1)
                        PositionNode.FirstChild.Value = otvet
                    Next
                    xmlDocPosition.Save(GlobalRSAFolder & "\ActWriteOfShop_From.xml")
                    NodeStoraged.FirstChild.Value = otvet
                Else
                    FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\ActWriteOfShop_From.xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?><OffShopCount>0</OffShopCount>", False)
                    xmlDocPosition.Load(GlobalRSAFolder & "\ActWriteOfShop_From.xml")
                    For Each PositionNode As XmlElement In xmlDocPosition.GetElementsByTagName("OffShopCount")
                        otvet = CStr(CDbl(PositionNode.FirstChild.Value) + 1)
                        PositionNode.FirstChild.Value = otvet
                    Next
                    xmlDocPosition.Save(GlobalRSAFolder & "\ActWriteOfShop_From.xml")
                    NodeStoraged.FirstChild.Value = otvet
                End If
            Next
            'ищем в документе папку для актов списания
            For Each NodeEndPrimary As XmlElement In xmlDoc.GetElementsByTagName("ns:ActWriteOffShop_v2")
                ' A new GUID for each build identifies this act.
                NodeEndPrimary.FirstChild.InnerText = Guid.NewGuid.ToString()

                For Each NodeEndSecondary As XmlElement In NodeEndPrimary
                    If ComboBox1.Text <> "" Then

                        If NodeEndSecondary.Name = "awr:Header" Then
                            For Each NodeEndThird As XmlElement In NodeEndSecondary
                                If NodeEndThird.Name = "awr:TypeWriteOff" Then
                                    NodeEndThird.InnerText = ComboBox1.Text
                                End If
                            Next
                        End If
                    End If
                Next
            Next
            'поиск узла даты и подстановка актуальной даты на данный момент
            Dim current As DateTime = DateTimePicker1.Value
            ' Same year-month-day format with two-digit month and day as the priced builder, taken
            ' from the picker rather than the clock.
            Dim year As String = current.Date.Year.ToString
            Dim month As String = current.Month.ToString
            Dim day As String = current.Date.Day.ToString

            If month.Length < 2 Then month = "0" & month
            If day.Length < 2 Then day = "0" & day

            Dim today As String = year & "-" & month & "-" & day

            For Each DataPole As XmlElement In xmlDoc.GetElementsByTagName("awr:ActDate")
                If DataPole.FirstChild.Value = "#DATE_TIRE#" Then

                    DataPole.FirstChild.Value = today

                End If
            Next


            ' Register file supplying product descriptions, looked up by the RSA id.
            Dim xmlDocReg2Path As String = "db\" & RSA & "-ost_reg2.xml"
            Dim xmlDocReg2 As New XmlDocument

            Dim Pole As XmlElement
            Pole = xmlDoc.DocumentElement
            'поиск узла в котором будет идти построение тела документа
            For Each NodePervuy As XmlNode In Pole
                If NodePervuy.Name = "ns:Document" Then
                    For Each WriteDoc As XmlNode In NodePervuy
                        If WriteDoc.Name = "ns:ActWriteOffShop_v2" Then
                            For Each NodeWriteOff As XmlNode In WriteDoc
                                'если найден узел контента, то выполняется добавлении в него тела документа
                                If NodeWriteOff.Name = "awr:Content" Then
                                    Dim NewContentNode As XmlNode
                                    Dim PositionField As XmlNode
                                    ' Empties the template's content so that only checked rows are
                                    ' written.
                                    NodeWriteOff.RemoveAll()

                                    ' Each checked row, in checked order, becomes a position
                                    ' numbered from 1 in Identity.
                                    For CheckedIndex As Integer = 0 To LV.CheckedItems.Count - 1
                                        NewContentNode = xmlDoc.CreateNode(XmlNodeType.Element, NodeWriteOff.Prefix, "Position", NodeWriteOff.NamespaceURI)
                                        PositionField = xmlDoc.CreateNode(XmlNodeType.Element, NewContentNode.Prefix, "Identity", NewContentNode.NamespaceURI)
                                        PositionField.InnerText = CStr(CheckedIndex + 1)
                                        NewContentNode.AppendChild(PositionField)
                                        PositionField = xmlDoc.CreateNode(XmlNodeType.Element, NewContentNode.Prefix, "Quantity", NewContentNode.NamespaceURI)
                                        ' Quantity is sent with a point as the decimal mark.
                                        PositionField.InnerText = Replace(LV.CheckedItems(CheckedIndex).SubItems(4).Text, ",", ".")
                                        NewContentNode.AppendChild(PositionField)
                                        'построение тела документа на основании имеющихся данных справочника (если таковой имеется)
                                        If FileIO.FileSystem.FileExists(xmlDocReg2Path) Then
                                            ' As in the priced builder, a row becomes a position
                                            ' only when a register product with its alcohol code
                                            ' is found.
                                            xmlDocReg2.Load(xmlDocReg2Path)

                                            Dim NodeLevel1 As XmlNode = xmlDocReg2.GetElementsByTagName("rst:Products").Item(0)

                                            For NodeLevel1indx As Integer = 0 To (NodeLevel1.ChildNodes.Count - 1)
                                                Application.DoEvents()
                                                Dim NodeLevel2 = NodeLevel1.ChildNodes.Item(NodeLevel1indx).ChildNodes
                                                For Each NodeLevel22 As XmlNode In NodeLevel2
                                                    If NodeLevel22.Name = "rst:Product" Then
                                                        For Each NodeLevel3 As XmlNode In NodeLevel22
                                                            If NodeLevel3.Name = "pref:AlcCode" Then
                                                                ' In this layout the alcohol code sits in column 5.
                                                                ' The LastChild check stops a second matching
                                                                ' register product from adding another Product to
                                                                ' the same position.
                                                                If NodeLevel3.InnerText = LV.CheckedItems(CheckedIndex).SubItems(5).Text AndAlso NewContentNode.LastChild.LocalName <> "Product" Then
                                                                    Dim NodeLevel5 As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, NewContentNode.Prefix, "Product", NewContentNode.NamespaceURI)

                                                                    For NodeLevel4indx As Integer = 0 To (NodeLevel22.ChildNodes.Count - 1)
                                                                        Dim NodeLevel4I As XmlNode
                                                                        Dim NodeLEvel5I As XmlElement
                                                                        If NodeLevel22.ChildNodes.Item(NodeLevel4indx).LocalName = "Producer" Then
                                                                            NodeLevel4I = NodeLevel22.ChildNodes.Item(NodeLevel4indx)

                                                                            NodeLEvel5I = xmlDoc.CreateElement("pref", NodeLevel4I.LocalName, "http://fsrar.ru/WEGAIS/ProductRef_v2")
                                                                            NodeLevel5.AppendChild(NodeLEvel5I)
                                                                            For NodeLevel6indx As Integer = 0 To (NodeLevel4I.ChildNodes.Count - 1)
                                                                                Dim NodeLevel6I As XmlNode = NodeLevel4I.ChildNodes.Item(NodeLevel6indx)
                                                                                Dim NodeLevel7I As XmlElement = xmlDoc.CreateElement("oref", NodeLevel6I.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")
                                                                                NodeLEvel5I.AppendChild(NodeLevel7I)
                                                                                For Each NOL As XmlElement In NodeLevel6I.ChildNodes
                                                                                    If NOL.LocalName = "address" Then
                                                                                        Dim NodeLevel8I As XmlElement = xmlDoc.CreateElement("oref", NOL.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")
                                                                                        NodeLevel7I.AppendChild(NodeLevel8I)
                                                                                        For Each NOL2 As XmlElement In NOL.ChildNodes
                                                                                            Dim NodeLevel9I As XmlElement = xmlDoc.CreateElement("oref", NOL2.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")
                                                                                            NodeLevel9I.InnerText = NOL2.InnerText
                                                                                            NodeLevel8I.AppendChild(NodeLevel9I)
                                                                                        Next
                                                                                        Continue For
                                                                                    End If
                                                                                    Dim NodeLevel10I As XmlElement = xmlDoc.CreateElement("oref", NOL.LocalName, "http://fsrar.ru/WEGAIS/ClientRef_v2")
                                                                                    NodeLevel10I.InnerText = NOL.InnerText
                                                                                    NodeLevel7I.AppendChild(NodeLevel10I)
                                                                                Next
                                                                            Next
                                                                        Else
                                                                            NodeLEvel5I = xmlDoc.CreateElement("pref", NodeLevel22.ChildNodes.Item(NodeLevel4indx).LocalName, "http://fsrar.ru/WEGAIS/ProductRef_v2")
                                                                            NodeLEvel5I.InnerText = NodeLevel22.ChildNodes.Item(NodeLevel4indx).InnerText
                                                                            NodeLevel5.AppendChild(NodeLEvel5I)
                                                                        End If
                                                                    Next
                                                                    ' Attaches a deep copy of the built Product, then
                                                                    ' the whole Position is copied into the content.
                                                                    NewContentNode.AppendChild(NewContentNode.OwnerDocument.ImportNode(NodeLevel5, True))
                                                                    'собираются все позиции, подходящие по названию и добавляются в тело документа
                                                                    NodeWriteOff.AppendChild(NodeWriteOff.OwnerDocument.ImportNode(NewContentNode, True))
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                Next
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If
            Next


            ' Сохранение файла на диск
            If FileIO.FileSystem.FileExists(requestFile) Then
                ' The request file is rewritten for every build, and this file is what gets
                ' posted.
                FileIO.FileSystem.DeleteFile(requestFile)
                xmlDoc.Save(requestFile)
            Else
                xmlDoc.Save(requestFile)
            End If

            'отсылка запроса производится только если в настройках не заявлена работа в офф-лайн режиме
            'начиная с версии 1.1 сохранение файла-документа делается в подпапку Archived Write-off вместо сохранения в корне программы
            Dim ArchivePath As String = ""

            ' The archive folder and numbering are shared with the priced builder.
            If Not FileIO.FileSystem.DirectoryExists("db\Archived Write-off") Then
                FileIO.FileSystem.CreateDirectory("db\Archived Write-off")
            End If

            ' The first unused number from 1 to 10000 names the archive copy.
            For i As Integer = 1 To 10000
                ArchivePath = "db\Archived Write-off\ActWriteOfShopv2-" & i.ToString & ".xml"
                If Not FileIO.FileSystem.FileExists(ArchivePath) Then
                    xmlDoc.Save(ArchivePath)
                    Exit For
                End If
            Next


            otvet = ""
            Dim otvetDocument As New XmlDocument
            ' External resources referenced by the reply are not resolved.
            otvetDocument.XmlResolver = Nothing

            'здесь идет отсылка в УТМ


            SetStatus()
            If OfflineMode = False Then
                ' Posts the plain act to the same endpoint as the priced act.
                Dim r As String = RequestUTM(url & "/opt/in/ActWriteOffShop_v2", requestFile)
                otvetDocument.LoadXml(r)
                For Each NodeUrl As XmlElement In otvetDocument.GetElementsByTagName("url")
                    otvet = NodeUrl.FirstChild.Value
                Next
                If otvet = "" Then
                    For Each NodeError As XmlElement In otvetDocument.GetElementsByTagName("error")
                        otvet = "error: " + NodeError.FirstChild.Value
                    Next
                End If
                ' Holds the reply id, an "error: " text, or an empty string.
                ActWriteOfShop = otvet
            End If
        Catch ex As Exception
            ' Any failure leaves the result as Nothing after logging and showing the message.
            ErrorLogWrite(ex)
            MsgBox("Во время выполнения запроса возникла ошибка: " & vbCrLf & vbCrLf & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Sets the window caption to the base title, followed by " - " and the message when one is
    ''' given. Called with no argument, it resets the caption, which the builders and the poller do
    ''' when they finish.
    ''' </summary>
    Public Sub SetStatus(Optional ByVal msg As String = "")
        Dim Base_Text = "Списание с Торгового зала"
        ' An empty message and an omitted one both give the plain base title.
        If msg <> "" Then
            Me.Text = Base_Text & " - " & msg
            Exit Sub
        End If
        Me.Text = Base_Text
    End Sub


    Private Sub TmrAnswer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrAnswer.Tick
        ' In offline mode the timer keeps firing, but no request is made.
        If OfflineMode = True Then Exit Sub
        Dim xmlDoc1 As New XmlDocument()
        Dim state As Boolean = False
        Dim otvet As String = ""
        Dim strComments As String = ""
        Dim strOperationComment As String = ""
        Try
            ' XmlDocument.Load fetches the outbox listing straight from the UTM by URL. A network
            ' or parse failure lands in the SystemException handler.
            xmlDoc1.Load(LocalHost & "/opt/out")
            Dim list As XmlNodeList = xmlDoc1.GetElementsByTagName("url")
            For i As Integer = 0 To list.Count - 1
                ' Only url entries with exactly one attribute, named replyId, are compared with
                ' the stored id. Entries with other attributes are ignored.
                If list.Item(i).Attributes.Count = 1 Then
                    If list.Item(i).Attributes.Item(0).Name = "replyId" Then
                        ' A match ends the wait whatever the reply type. A non-ticket reply gives
                        ' an empty message box.
                        If list.Item(i).Attributes.Item(0).Value = WaitAnswerGUID_OffShop Then
                            state = True
                            Dim xmlDocAnswer As New XmlDocument

                            'генерация итогового сообщения пользователю
                            If Get_XMLType(list.Item(i).InnerText) = "ns:Ticket" Then
                                ' From a ticket, the comment and the operation comment are each
                                ' added, followed by a blank line. If both are empty, a line
                                ' naming the reply's address is shown instead.
                                strComments = GetAtrib_Single(list.Item(i).InnerText, "tc:Comments")
                                strOperationComment = GetAtrib_Single(list.Item(i).InnerText, "tc:OperationComment")
                                If strComments <> "" Then
                                    otvet = otvet & strComments & vbCrLf & vbCrLf
                                End If
                                If strOperationComment <> "" Then
                                    otvet = otvet & strOperationComment & vbCrLf & vbCrLf
                                End If
                                If strComments = "" And strOperationComment = "" Then
                                    otvet = otvet & "Незвестный результат по ссылке " & list.Item(i).InnerText & vbCrLf & vbCrLf
                                End If
                                SetStatus()
                            End If
                        End If
                    End If
                End If
            Next
            ' After a match the timer stops, the text is shown once, and the stored id and marker
            ' file are cleared, so no later tick reports it again.
            If state = True Then
                TmrAnswer.Stop()
                TmrAnswer.Enabled = False
                MsgBox(otvet)
                WaitAnswerGUID_OffShop = ""
                Button1.Enabled = True
                If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitOffShop.txt") Then
                    FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\WaitOffShop.txt")
                End If
            End If
        Catch ex As SystemException
            ' The timer is not stopped here, so a persistent failure shows a message on every
            ' tick.
            ErrorLogWrite(ex)
            MsgBox(ex.Message, vbCritical, "Ошибка!")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the write-off types, preselects a default, and resumes a wait left by an earlier
    ''' session.
    ''' </summary>
    Private Sub Form3_1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ComboBox1.Items.Add("Пересортица")
        ComboBox1.Items.Add("Недостача")
        ComboBox1.Items.Add("Уценка")
        ComboBox1.Items.Add("Порча")
        ComboBox1.Items.Add("Потери")
        ComboBox1.Items.Add("Проверки")
        ComboBox1.Items.Add("Арест")
        ComboBox1.Items.Add("Иные цели")
        ComboBox1.Items.Add("Реализация")
        ComboBox1.Items.Add("Производственные потери")
        ' This text becomes TypeWriteOff in the act unless the user changes or clears it.
        ComboBox1.Text = "Реализация"
        'проверка наличия отложенного ответного запроса
        If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitOffShop.txt") Then
            ' Restores the reply id saved by Button1_Click, so the poller looks for the same
            ' answer as before.
            WaitAnswerGUID_OffShop = FileIO.FileSystem.ReadAllText(GlobalRSAFolder & "\WaitOffShop.txt")
            ' Starts polling. The button keeps its default enabled state, so here it acts as the
            ' cancel button.
            TmrAnswer.Enabled = True

            ' Saved first so that the cancel branch of Button1_Click can restore the caption.
            DefTextButton1 = Button1.Text
            Button1.Text = strCancelAndNewRequest
            Button1.ForeColor = Color.Red

            SetStatus("Ожидание списания...")
            ' Checks the outbox once at once instead of waiting for the first timer interval.
            TmrAnswer_Tick(Me, e)
        End If
    End Sub



    ''' <summary>
    ''' Checks or unchecks every row in turn and changes its own caption to offer the opposite
    ''' action next time.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' The flag flips only after the loop succeeds. If it throws, the method exits early, and
        ' the next press repeats the same action.
        If IsPressedChecked = False Then
            Try
                For i As Integer = 0 To (LV.Items.Count - 1)
                    LV.Items(i).Checked = True
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Sub
            End Try
            Button2.Text = "Снять отметку со всех"
        Else
            Try
                For i As Integer = 0 To (LV.Items.Count - 1)
                    LV.Items(i).Checked = False
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Sub
            End Try
            Button2.Text = "Отметить Всё"
        End If
        IsPressedChecked = Not IsPressedChecked

    End Sub

    ''' <summary>
    ''' Runs before Form3_1_FormClosed, which repeats the clearing and disposing and then shows
    ''' Form3.
    ''' </summary>
    Private Sub Form3_1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            LV.Clear()
            LV.Dispose()
            Dispose()
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A click on a new column sorts it ascending, and a repeat click on the same column reverses
    ''' the direction.
    ''' </summary>
    Private Sub LV_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles LV.ColumnClick
        ' Comparing with the last sorted column decides whether this is a new sort or a reversal.
        If e.Column <> sortColumn Then
            ' Set a new sort column.
            sortColumn = e.Column
            ' Sort in ascending order.
            LV.Sorting = SortOrder.Ascending
        Else
            ' Reverse the current sort direction.
            If LV.Sorting = SortOrder.Ascending Then
                LV.Sorting = SortOrder.Descending
            Else
                LV.Sorting = SortOrder.Ascending
            End If
        End If

        ' A new comparer is built with the column and the direction chosen above, and assigning it
        ' makes the list re-sort with it.
        LV.ListViewItemSorter = New ListViewItemComparer(e.Column, LV.Sorting)

    End Sub


End Class
