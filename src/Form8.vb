' Lets the user ask a local service at LocalHost for the products registered under an alcohol
' code, then polls that service's /opt/out index for the reply and shows the products in the LV
' list. Button1_Click sends the query and writes the reply ID and the code to
' db\WaitQueryAPCode.txt and db\WaitCode.txt, so Form8_Load can resume a pending wait after a
' restart. When tmrost_Tick finds a matching product reply, it archives the XML, appends the code
' and a name to two parallel text lists and refills ComboBox1. Choosing a ComboBox1 entry makes
' LoadAP redraw that archived reply. ReplyID_AP and the two wait files together mark a pending
' query, and all three are cleared once a reply of either kind arrives.
Imports System.Xml

Public Class Form8

    ''' <summary>
    ''' Reply ID returned by QueryAPCode. tmrost_Tick compares it with each replyId attribute in the
    ''' /opt/out index, and it is reset to "" once a reply has been handled.
    ''' </summary>
    Public ReplyID_AP As String = ""
    ''' <summary>
    ''' Number of child nodes under rap:Products in the reply loaded last; both LoadAP and
    ''' tmrost_Tick overwrite it and use it as their loop bound.
    ''' </summary>
    Public OSTATKI_Count As Integer = 0
    ''' <summary>
    ''' Reply ID that TmrAnswer_Tick looks for in the /opt/out index; it is set back to "" when that
    ''' reply has been reported.
    ''' </summary>
    Private WaitAnswerGUID As String = ""

    ''' <summary>
    ''' Codes read from QueryApCodeList.txt. The array is indexed with ComboBox1.SelectedIndex, so
    ''' it must stay line-for-line aligned with ApCodeNameArray, which fills the combo box.
    ''' </summary>
    Private ApCodeList() As String
    Private ApCodeNameArray() As String

    Private Sub Form8_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            If My.Computer.FileSystem.FileExists("db\Archived QueryAP\QueryApCodeList.txt") Then
                ' Lines are written with vbCrLf, and splitting on Cr alone leaves each later piece
                ' with a leading Lf. For example, "A" & vbCrLf & "B" & vbCrLf splits into "A",
                ' vbLf & "B" and vbLf; the loops below turn these into "A", "B" and an empty
                ' piece.
                ApCodeList = My.Computer.FileSystem.ReadAllText("db\Archived QueryAP\QueryApCodeList.txt").Split(ControlChars.Cr)
                ApCodeNameArray = My.Computer.FileSystem.ReadAllText("db\Archived QueryAP\QueryApCodeName.txt").Split(ControlChars.Cr)
                Dim i As Integer
                For i = 0 To ApCodeList.Count - 1
                    Dim tmp As String = Replace(ApCodeList(i), vbLf, "")
                    ' An empty piece keeps its position rather than being removed, so both arrays
                    ' keep the same length and the same indices.
                    If tmp <> "" Then ApCodeList(i) = tmp
                Next
                For i = 0 To ApCodeNameArray.Count - 1
                    Dim tmp As String = Replace(ApCodeNameArray(i), vbLf, "")
                    If tmp <> "" Then
                        ApCodeNameArray(i) = tmp
                        ' Only non-empty names go into the combo box. Combo index i therefore
                        ' matches ApCodeList(i) as long as empty pieces occur only at the end of
                        ' the files.
                        ComboBox1.Items.Add(tmp)
                    End If
                Next
            End If

            ' Nine-column layout for a fresh form; LoadAP rebuilds it with four extra importer
            ' columns.
            With LV
                .View = View.Details
                .GridLines = True
                .Columns.Add("АлкоКод", 150)
                .Columns.Add("Название", 400)
                .Columns.Add("Объём", 60)
                .Columns.Add("Крепость", 60)

                .Columns.Add("Код продукта")
                .Columns.Add("FSRAR_ID", 100)
                .Columns.Add("ИНН")
                .Columns.Add("Производитель", 150)
                .Columns.Add("Полный адрес", 500)
                .FullRowSelect = True
            End With

            ' If this file exists, an earlier session sent a query and no reply was handled. The
            ' stored reply ID and code are restored, and the inputs stay locked while tmrOst keeps
            ' polling.
            If My.Computer.FileSystem.FileExists("db\WaitQueryAPCode.txt") Then
                ReplyID_AP = My.Computer.FileSystem.ReadAllText("db\WaitQueryAPCode.txt")
                If My.Computer.FileSystem.FileExists("db\WaitCode.txt") Then
                    TextBox2.Text = My.Computer.FileSystem.ReadAllText("db\WaitCode.txt")
                End If
                tmrOst.Enabled = True
                Button1.Enabled = False
                TextBox2.Enabled = False
                SetStatus("Ожидание информации...")
                ' Polling once right away avoids waiting the full 60 000 ms timer interval before
                ' the first check; a reply found now resets the title.
                tmrost_Tick(Me, e)
            End If
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Redraws the archived reply for the code selected in ComboBox1. It does nothing when no entry
    ''' is selected (SelectedIndex of -1). Any exception, such as a missing rap:Products element, is
    ''' logged rather than shown to the user.
    ''' </summary>
    Private Sub LoadAP()
        Try
            If ComboBox1.SelectedIndex >= 0 Then
                ' ListView.Clear removes the columns as well as the items, so the 13 columns are
                ' added again before any rows.
                LV.Clear()

                With LV
                    .View = View.Details
                    .GridLines = True
                    .Columns.Add("АлкоКод", 150)
                    .Columns.Add("Название", 400)
                    .Columns.Add("Объём", 60)
                    .Columns.Add("Крепость", 60)

                    .Columns.Add("Код продукта")
                    .Columns.Add("FSRAR_ID", 100)
                    .Columns.Add("ИНН", 100)
                    .Columns.Add("Производитель", 150)
                    .Columns.Add("Полный адрес", 500)

                    ' The four importer columns below line up with the _Imp subitems added to each
                    ' row.
                    .Columns.Add("FSRAR_ID импортёра", 100)
                    .Columns.Add("ИНН импортёра")

                    .Columns.Add("Импортёр", 150)
                    .Columns.Add("Полный адрес", 500)

                    .FullRowSelect = True
                End With

                ' Builds the same name that tmrost_Tick saves under. "QueryAp" and "QueryAP" refer
                ' to the same folder on the case-insensitive Windows file system.
                Dim FileName As String = "db\Archived QueryAp\" & ApCodeList(ComboBox1.SelectedIndex) & "-QueryAPCode.xml"

                If My.Computer.FileSystem.FileExists(FileName) Then
                    Dim Doc As New XmlDocument
                    Doc.Load(FileName)
                    ' Takes only the first rap:Products element. If there is none, NodeRoot is
                    ' Nothing, the next line throws, and the Catch logs the error.
                    Dim NodeRoot As XmlNode = Doc.GetElementsByTagName("rap:Products").Item(0)

                    OSTATKI_Count = NodeRoot.ChildNodes.Count

                    For i As Integer = 0 To OSTATKI_Count - 1
                        ' Shows a zero-based position against the last index; for 3 products the
                        ' title runs "0 / 2", "1 / 2", "2 / 2".
                        SetStatus(CStr(i) & " / " & CStr(OSTATKI_Count - 1))

                        ' The field variables are declared inside the loop, so each product starts
                        ' with empty values.
                        Dim tmpList As XmlNodeList = NodeRoot.ChildNodes.Item(i).ChildNodes
                        Dim FullName As String = ""
                        Dim AlcCode As String = ""
                        Dim Capasity As String = ""
                        Dim AlcVolume As String = ""
                        Dim ProductVCode As String = ""

                        Dim ClientRegId As String = ""
                        Dim INN As String = ""
                        Dim ShortName As String = ""
                        Dim address_description As String = ""

                        Dim ClientRegId_Imp As String = ""
                        Dim INN_Imp As String = ""
                        Dim ShortName_Imp As String = ""
                        Dim address_description_Imp As String = ""

                        ' Fields are matched by their full prefixed names. A tag under another
                        ' prefix leaves its column empty, and a repeated tag keeps its last value.
                        For Each tmpNode As XmlNode In tmpList
                            If tmpNode.Name = "pref:AlcCode" Then AlcCode = tmpNode.InnerText
                            If tmpNode.Name = "pref:FullName" Then FullName = tmpNode.InnerText
                            If tmpNode.Name = "pref:Capacity" Then Capasity = tmpNode.InnerText
                            If tmpNode.Name = "pref:AlcVolume" Then AlcVolume = tmpNode.InnerText
                            If tmpNode.Name = "pref:ProductVCode" Then ProductVCode = tmpNode.InnerText

                            If tmpNode.Name = "pref:Producer" Then
                                ' ClientFields gives the requisite elements whether they sit
                                ' directly in the producer element or inside a UL/FL/FO/TS
                                ' wrapper.
                                For Each xml_el_1 As XmlElement In ClientFields(tmpNode)
                                    If xml_el_1.Name = "oref:ClientRegId" Then ClientRegId = xml_el_1.InnerText
                                    If xml_el_1.Name = "oref:INN" Then INN = xml_el_1.InnerText
                                    If xml_el_1.Name = "oref:ShortName" Then ShortName = xml_el_1.InnerText

                                    If xml_el_1.Name = "oref:address" Then
                                        ' The address element is searched only one level down for
                                        ' its description text.
                                        For Each xml_el_2 As XmlElement In xml_el_1
                                            If xml_el_2.Name = "oref:description" Then address_description = xml_el_2.InnerText
                                        Next
                                    End If
                                Next
                            End If

                            If tmpNode.Name = "pref:Importer" Then
                                For Each xml_el_1 As XmlElement In ClientFields(tmpNode)
                                    If xml_el_1.Name = "oref:ClientRegId" Then ClientRegId_Imp = xml_el_1.InnerText
                                    If xml_el_1.Name = "oref:INN" Then INN_Imp = xml_el_1.InnerText
                                    If xml_el_1.Name = "oref:ShortName" Then ShortName_Imp = xml_el_1.InnerText

                                    If xml_el_1.Name = "oref:address" Then
                                        For Each xml_el_2 As XmlElement In xml_el_1
                                            If xml_el_2.Name = "oref:description" Then address_description_Imp = xml_el_2.InnerText
                                        Next
                                    End If
                                Next
                            End If
                        Next

                        ' The subitems must be added in the same order as the columns defined
                        ' above.
                        With LV.Items.Add(AlcCode)
                            .SubItems.Add(FullName)
                            .SubItems.Add(Capasity)
                            .SubItems.Add(AlcVolume)

                            .SubItems.Add(ProductVCode)
                            .SubItems.Add(ClientRegId)
                            .SubItems.Add(INN)
                            .SubItems.Add(ShortName)
                            .SubItems.Add(address_description)

                            .SubItems.Add(ClientRegId_Imp)
                            .SubItems.Add(INN_Imp)
                            .SubItems.Add(ShortName_Imp)
                            .SubItems.Add(address_description_Imp)
                        End With
                    Next
                End If
            End If
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub

    Private Sub Form8_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' Keeps the list 150 pixels shorter and 50 pixels narrower than the form, leaving room for
        ' the controls around it.
        LV.Height = Me.Height - 150
        LV.Width = Me.Width - 50
    End Sub

    ''' <summary>
    ''' Uses the window title as a status line; calling with no argument restores the plain title.
    ''' </summary>
    Public Sub SetStatus(Optional ByVal msg As String = "")
        If msg <> "" Then Me.Text = "Список продукции по алкокоду - " & msg Else _
            Me.Text = "Список продукции по алкокоду"
    End Sub

    Private Sub Form8_FormClosed(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.FormClosedEventArgs) _
        Handles MyBase.FormClosed
        ' Closing this form shows the menu form again.
        frmMenu.Show()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            SetStatus("Обработка запроса...")
            ' Clearing and rebuilding the columns removes any rows still shown from an earlier
            ' query before the new one is sent.
            LV.Clear()
            With LV
                .View = View.Details
                .GridLines = True
                .Columns.Add("АлкоКод", 150)
                .Columns.Add("Название", 400)
                .Columns.Add("Объём", 60)
                .Columns.Add("Крепость", 60)

                .Columns.Add("Код продукта")
                .Columns.Add("FSRAR_ID", 100)
                .Columns.Add("ИНН")
                .Columns.Add("Производитель", 150)
                .Columns.Add("Полный адрес", 500)
                .FullRowSelect = True
            End With
            Dim tmpStr As String
            ' The code is trimmed before sending. An empty result, or one starting with the
            ' lowercase text "error", counts as a failure.
            tmpStr = QueryAPCode(LocalHost, TextBox2.Text.Trim)
            If tmpStr = "" Or Mid(tmpStr, 1, 5) = "error" Then
                ' On failure the message is shown, the inputs are unlocked and polling stops, so
                ' the user can try again.
                MsgBox(tmpStr)
                Button1.Enabled = True
                TextBox2.Enabled = True
                tmrOst.Stop()
                SetStatus()
            Else
                ReplyID_AP = tmpStr
                ' Writing both files lets Form8_Load resume this wait if the form or the program
                ' is closed before the reply arrives.
                My.Computer.FileSystem.WriteAllText("db\WaitQueryAPCode.txt", ReplyID_AP, False)
                My.Computer.FileSystem.WriteAllText("db\WaitCode.txt", TextBox2.Text, False)

                Button1.Enabled = False
                TextBox2.Enabled = False
                ' Starting tmrOst leaves the reply to tmrost_Tick, which unlocks the inputs when a
                ' reply of either kind arrives.
                tmrOst.Start()
                SetStatus("Ожидание информации...")
            End If
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Polls the same /opt/out index for the reply whose ID is WaitAnswerGUID. Text from each
    ''' matching Ticket is collected, shown in one message box, and the timer stops.
    ''' </summary>
    Private Sub TmrAnswer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrAnswer.Tick
        Dim xmlDoc As New XmlDocument
        Dim OpComplit As Boolean = False
        Dim result As String = ""
        Dim res1 As String = ""
        Dim res2 As String = ""


        Try
            ' XmlDocument.Load with a URL downloads the index. Each url element carries a replyId
            ' attribute, and its text is the address of one reply document.
            xmlDoc.Load(LocalHost & "/opt/out")
            Dim LoadDocList As XmlNodeList = xmlDoc.GetElementsByTagName("url")

            For i As Integer = 0 To LoadDocList.Count - 1
                ' Only entries with exactly one attribute, named replyId, are checked; all others
                ' are skipped.
                If LoadDocList.Item(i).Attributes.Count = 1 Then
                    If LoadDocList.Item(i).Attributes.Item(0).Name = "replyId" Then

                        If LoadDocList.Item(i).Attributes.Item(0).Value = Me.WaitAnswerGUID Then
                            'получили результат операции
                            OpComplit = True
                            Dim xml_doc_answ As New XmlDocument
                            ' Text is collected only from Ticket replies. A matching reply of any
                            ' other type still sets OpComplit, so the wait ends with whatever text
                            ' has been gathered.
                            If Get_XMLType(LoadDocList.Item(i).InnerText) = "ns:Ticket" Then
                                res1 = GetAtrib_Single(LoadDocList.Item(i).InnerText, "tc:Comments")
                                res2 = GetAtrib_Single(LoadDocList.Item(i).InnerText, "tc:OperationComment")

                                ' A blank line separates the parts, so several matching tickets
                                ' build up one combined message.
                                If res1 <> "" Then result &= res1 & vbCrLf & vbCrLf
                                If res2 <> "" Then result &= res2 & vbCrLf & vbCrLf

                                ' If a ticket has neither comment field, its address is reported
                                ' so the user can look at it.
                                If res1 = "" And res2 = "" Then result &= "Незвестный результат по ссылке " & LoadDocList.Item(i).InnerText & vbCrLf & vbCrLf
                                SetStatus()
                            End If
                        End If
                        ' Reset for each entry so one ticket's comments cannot carry into the next
                        ' one.
                        res1 = ""
                        res2 = ""
                    End If
                End If
            Next

            ' The message is shown only after the whole index has been scanned, so all matching
            ' entries are included.
            If OpComplit = True Then
                OpComplit = False
                MsgBox(result)
                WaitAnswerGUID = ""
                TmrAnswer.Stop()
            End If
        Catch e1 As SystemException
            ErrorLog.ErrorLogWrite(e1)
        End Try
    End Sub

    ''' <summary>
    ''' Looks for the reply to ReplyID_AP in the /opt/out index. A product reply is archived, shown
    ''' and added to the combo list. A Ticket reply is shown as a message. Either kind ends the
    ''' wait.
    ''' </summary>
    Private Sub tmrost_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrOst.Tick
        Dim xmlDoc As New XmlDocument
        Try
            xmlDoc.Load(LocalHost & "/opt/out")
            Dim LoadDocList As XmlNodeList = xmlDoc.GetElementsByTagName("url")
            For i As Integer = 0 To LoadDocList.Count - 1
                If LoadDocList.Item(i).Attributes.Count = 1 Then
                    If LoadDocList.Item(i).Attributes.Item(0).Name = "replyId" Then

                        If LoadDocList.Item(i).Attributes.Item(0).Value = ReplyID_AP Then
                            'ПОЛУЧИЛ ОТВЕТ

                            Dim tmpXML As New XmlDocument

                            ' Anything other than a Ticket is treated as the product list; a
                            ' Ticket goes to the Else branch and is shown as a message.
                            If Get_XMLType(LoadDocList.Item(i).InnerText) <> "ns:Ticket" Then
                                LV.Items.Clear()
                                ' The entry's text is the address of the reply document, which is
                                ' loaded straight from the service.
                                tmpXML.Load(LoadDocList.Item(i).InnerText)

                                Dim ADDRESS_description_tmp As String = ""
                                'Сохраняем
                                Try
                                    ' Saved under the code in TextBox2 so LoadAP can reopen it
                                    ' later. A failed save is ignored, so the list is still shown.
                                    tmpXML.Save("db\Archived QueryAP\" & TextBox2.Text & "-QueryAPCode.xml")
                                Catch ex As Exception

                                End Try


                                Dim AlcCode As String = ""
                                Dim FullName As String = ""
                                Dim Capasity As String = ""
                                Dim AlcVolume As String = ""
                                Dim ProductVCode As String = ""

                                Dim ClientRegId As String = ""
                                Dim INN As String = ""
                                Dim ShortName As String = ""
                                Dim address_description As String = ""

                                Dim ClientRegId_Imp As String = ""
                                Dim INN_Imp As String = ""
                                Dim ShortName_Imp As String = ""
                                Dim address_description_Imp As String = ""

                                ' Same parsing as LoadAP, except that the variables live outside
                                ' the loop and are reset explicitly.
                                Dim NodeRoot As XmlNode = tmpXML.GetElementsByTagName("rap:Products").Item(0)
                                OSTATKI_Count = NodeRoot.ChildNodes.Count
                                For j As Integer = 0 To OSTATKI_Count - 1
                                    Dim tmpList As XmlNodeList = NodeRoot.ChildNodes.Item(j).ChildNodes
                                    ' Without these resets, a product that lacks a tag would show
                                    ' the previous product's value.
                                    FullName = ""
                                    AlcCode = ""
                                    Capasity = ""
                                    AlcVolume = ""
                                    ProductVCode = ""

                                    ClientRegId = ""
                                    INN = ""
                                    ShortName = ""
                                    address_description = ""

                                    ClientRegId_Imp = ""
                                    INN_Imp = ""
                                    ShortName_Imp = ""
                                    address_description_Imp = ""

                                    For Each tmpNode As XmlNode In tmpList
                                        If tmpNode.Name = "pref:AlcCode" Then AlcCode = tmpNode.InnerText
                                        If tmpNode.Name = "pref:FullName" Then FullName = tmpNode.InnerText
                                        If tmpNode.Name = "pref:Capacity" Then Capasity = tmpNode.InnerText
                                        If tmpNode.Name = "pref:AlcVolume" Then AlcVolume = tmpNode.InnerText
                                        If tmpNode.Name = "pref:ProductVCode" Then ProductVCode = tmpNode.InnerText

                                        If tmpNode.Name = "pref:Producer" Then
                                            For Each xml_el_1 As XmlElement In ClientFields(tmpNode)
                                                If xml_el_1.Name = "oref:ClientRegId" Then ClientRegId = xml_el_1.InnerText
                                                If xml_el_1.Name = "oref:INN" Then INN = xml_el_1.InnerText
                                                If xml_el_1.Name = "oref:ShortName" Then ShortName = xml_el_1.InnerText

                                                If xml_el_1.Name = "oref:address" Then
                                                    For Each xml_el_2 As XmlElement In xml_el_1
                                                        If xml_el_2.Name = "oref:description" Then address_description = xml_el_2.InnerText
                                                    Next
                                                End If
                                            Next
                                        End If

                                        If tmpNode.Name = "pref:Importer" Then
                                            For Each xml_el_1 As XmlElement In ClientFields(tmpNode)
                                                If xml_el_1.Name = "oref:ClientRegId" Then ClientRegId_Imp = xml_el_1.InnerText
                                                If xml_el_1.Name = "oref:INN" Then INN_Imp = xml_el_1.InnerText
                                                If xml_el_1.Name = "oref:ShortName" Then ShortName_Imp = xml_el_1.InnerText

                                                If xml_el_1.Name = "oref:address" Then
                                                    For Each xml_el_2 As XmlElement In xml_el_1
                                                        If xml_el_2.Name = "oref:description" Then address_description_Imp = xml_el_2.InnerText
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next

                                    ' The combo box name comes from the first product only. The
                                    ' producer's ShortName is used when Module1.INN is non-empty,
                                    ' otherwise the importer's. The module is named explicitly
                                    ' because the local INN variable hides that name.
                                    If j = 0 Then
                                        If Module1.INN <> "" Then
                                            ADDRESS_description_tmp = ShortName
                                        Else
                                            ADDRESS_description_tmp = ShortName_Imp
                                        End If
                                    End If


                                    With LV.Items.Add(AlcCode)
                                        .SubItems.Add(FullName)
                                        .SubItems.Add(Capasity)
                                        .SubItems.Add(AlcVolume)

                                        .SubItems.Add(ProductVCode)
                                        .SubItems.Add(ClientRegId)
                                        .SubItems.Add(INN)
                                        .SubItems.Add(ShortName)
                                        .SubItems.Add(address_description)

                                        .SubItems.Add(ClientRegId_Imp)
                                        .SubItems.Add(INN_Imp)
                                        .SubItems.Add(ShortName_Imp)
                                        .SubItems.Add(address_description_Imp)

                                    End With
                                    ' The title shows the zero-based index of the row just added.
                                    SetStatus(CStr(j))
                                Next
                                ' Polling stops before the bookkeeping so that a later tick cannot
                                ' handle the same reply again.
                                tmrOst.Stop()
                                tmrOst.Enabled = False
                                ' The archive lists are updated only while a wait file exists,
                                ' which both Button1_Click and a resumed wait create.
                                If My.Computer.FileSystem.FileExists("db\WaitQueryAPCode.txt") Then
                                    ' The code and the name are appended only together and only
                                    ' when the name is non-empty, which keeps the two lists
                                    ' line-for-line aligned.
                                    If ADDRESS_description_tmp <> "" Then
                                        My.Computer.FileSystem.WriteAllText("db\Archived QueryAP\QueryApCodeList.txt", TextBox2.Text & vbCrLf, True)
                                        My.Computer.FileSystem.WriteAllText("db\Archived QueryAP\QueryApCodeName.txt", ADDRESS_description_tmp & vbCrLf, True)
                                    End If
                                    ' Appending nothing makes both lists exist for the reads below,
                                    ' also when the first reply had no name to keep.
                                    My.Computer.FileSystem.WriteAllText("db\Archived QueryAP\QueryApCodeList.txt", "", True)
                                    My.Computer.FileSystem.WriteAllText("db\Archived QueryAP\QueryApCodeName.txt", "", True)

                                    ' Removing the wait files marks the query as finished, so
                                    ' Form8_Load will not resume it.
                                    If My.Computer.FileSystem.FileExists("db\WaitQueryAPCode.txt") Then My.Computer.FileSystem.DeleteFile("db\WaitQueryAPCode.txt")
                                    If My.Computer.FileSystem.FileExists("db\WaitCode.txt") Then My.Computer.FileSystem.DeleteFile("db\WaitCode.txt")

                                    ' Rebuilds both arrays and the combo box the same way
                                    ' Form8_Load does, so the new entry can be selected right
                                    ' away.
                                    ApCodeList = Nothing
                                    ApCodeNameArray = Nothing
                                    ComboBox1.Items.Clear()

                                    ApCodeList = My.Computer.FileSystem.ReadAllText("db\Archived QueryAP\QueryApCodeList.txt").Split(ControlChars.Cr)
                                    ApCodeNameArray = My.Computer.FileSystem.ReadAllText("db\Archived QueryAp\QueryApCodeName.txt").Split(ControlChars.Cr)
                                    Dim ii As Integer
                                    For ii = 0 To ApCodeList.Count - 1
                                        Dim tmp As String = Replace(ApCodeList(ii), vbLf, "")
                                        If tmp <> "" Then ApCodeList(ii) = tmp
                                    Next
                                    For ii = 0 To ApCodeNameArray.Count - 1
                                        Dim tmp As String = Replace(ApCodeNameArray(ii), vbLf, "")
                                        If tmp <> "" Then
                                            ApCodeNameArray(ii) = tmp
                                            ComboBox1.Items.Add(tmp)
                                        End If
                                    Next
                                    MsgBox("Данные последнего запроса успешно загружены")
                                End If
                                ' The inputs are unlocked and ReplyID_AP is cleared whether or not
                                ' the archive lists were updated.
                                Button1.Enabled = True
                                TextBox2.Enabled = True
                                tmrOst.Enabled = False
                                ReplyID_AP = ""
                                SetStatus()
                            Else
                                tmrOst.Stop()
                                ' A Ticket reply means no product list; its tc:Comments text is
                                ' shown, and the wait files are removed so the query is not
                                ' resumed.
                                MsgBox(GetAtrib_Single(LoadDocList.Item(i).InnerText, "tc:Comments"))
                                If My.Computer.FileSystem.FileExists("db\WaitQueryAPCode.txt") Then
                                    My.Computer.FileSystem.DeleteFile("db\WaitQueryAPCode.txt")
                                    My.Computer.FileSystem.DeleteFile("db\WaitCode.txt")
                                End If
                                Button1.Enabled = True
                                TextBox2.Enabled = True

                                tmrOst.Enabled = False
                                ReplyID_AP = ""
                                SetStatus()
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        LoadAP()
    End Sub

    Private Sub ComboBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.TextChanged

    End Sub

    ''' <summary>
    ''' Pressing Enter in TextBox1 puts the code that Get_AlcoCodeFromAkciz extracts into TextBox2,
    ''' ready for Button1.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Try
            If TextBox1.Text <> "" Then
                ' VB converts the string "13" to the number 13, which is the value of Keys.Enter.
                If e.KeyCode = "13" Then
                    Dim tmpStr As String = Get_AlcoCodeFromAkciz(TextBox1.Text)
                    TextBox2.Text = tmpStr
                End If
            End If
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Index of the column sorted last; -1 means no column yet, so the first click on any column
    ''' sorts ascending.
    ''' </summary>
    Private sortColumn As Integer = -1

    Private Sub LV_ColumnClick(ByVal sender As Object, _
    ByVal e As System.Windows.Forms.ColumnClickEventArgs) _
    Handles LV.ColumnClick

        ' Clicking a new column sorts it ascending; clicking the same column again switches
        ' between ascending and descending.
        If e.Column <> sortColumn Then
            sortColumn = e.Column
            LV.Sorting = System.Windows.Forms.SortOrder.Ascending
        Else
            If LV.Sorting = System.Windows.Forms.SortOrder.Ascending Then
                LV.Sorting = System.Windows.Forms.SortOrder.Descending
            Else
                LV.Sorting = System.Windows.Forms.SortOrder.Ascending
            End If
        End If

        ' Setting ListViewItemSorter makes the ListView sort at once, using a new comparer for
        ' this column and order.
        LV.ListViewItemSorter = New ListViewItemComparer(e.Column, LV.Sorting)
    End Sub

    ''' <summary>
    ''' Реквизиты производителя или импортёра: в ReplyAP_v2 они вложены в oref:UL (FL, FO, TS), в ReplyAP лежат прямо в элементе.
    ''' </summary>
    Private Function ClientFields(ByVal Client As XmlNode) As XmlNodeList
        ' Only the first child is checked. For example, a Producer whose first child is oref:UL
        ' yields the elements inside UL, while one whose first child is oref:ClientRegId yields
        ' its own children.
        Dim Wrapper As XmlNode = Client.FirstChild
        If Wrapper IsNot Nothing AndAlso {"oref:UL", "oref:FL", "oref:FO", "oref:TS"}.Contains(Wrapper.Name) Then Return Wrapper.ChildNodes
        ' A client element with no children has a FirstChild of Nothing and gets its own empty
        ' child list, so the caller's loop simply does not run.
        Return Client.ChildNodes
    End Function

End Class
