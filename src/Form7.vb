' Sends a request for a producer's product list, waits for the reply, and shows it in the ListView
' LV, one row per product. Button1_Click passes TextBox1's text to QueryAP and keeps the returned
' identifier in ReplyID_AP and in db\WaitQueryAP.txt. The tmrOst timer polls the listing at
' LocalHost + "/opt/out" until a url entry has that replyId, then loads the reply, archives it and
' fills the list. Each completed request adds one line to two parallel text files, one with the
' entered text and one with a short name. ComboBox1 lists the names, and LoadAP uses the selected
' index to reopen the archived file.
Imports System.Xml

Public Class Form7

    ''' <summary>
    ''' Holds the identifier QueryAP returned, or the one read back from db\WaitQueryAP.txt on load;
    ''' tmrost_Tick compares it with each replyId attribute and resets it to empty once the reply is
    ''' handled.
    ''' </summary>
    Public ReplyID_AP As String = "" 'Идентификатор на который извещать об получении ответа на запрос рестов
    ''' <summary>
    ''' Overwritten by LoadAP and tmrost_Tick with the number of child nodes under the first
    ''' rap:Products element of the document they load; LoadAP also shows it in the title.
    ''' </summary>
    Public OSTATKI_Count As Integer = 0 'Для отображения позиций в табе "Продукция производителя"
    ''' <summary>
    ''' Compared with replyId attributes only in TmrAnswer_Tick, which resets it to empty after
    ''' showing a matching reply.
    ''' </summary>
    Dim WaitAnswerGUID As String = ""
    ''' <summary>
    ''' Both arrays come from files that tmrost_Tick appends together, one line per completed
    ''' request, so position n in each describes the same request; LoadAP relies on the combo index
    ''' matching the position in InnApArray.
    ''' </summary>
    Dim InnApList() As String
    Dim InnApArray() As String

    Private Sub Form7_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            If (FileIO.FileSystem.FileExists("db\Archived QueryAp\QueryApList - ShortName.txt")) Then
                ' The CRLF line ends are split on, and any line feed left in an entry is stripped
                ' below; the entry after the final line break is empty and is skipped.
                InnApList = FileIO.FileSystem.ReadAllText("db\Archived QueryAp\QueryApList - ShortName.txt").Split(vbNewLine)
                InnApArray = FileIO.FileSystem.ReadAllText("db\Archived QueryAp\QueryApList.txt").Split(vbNewLine)
                For i As Integer = 0 To InnApList.Count - 1
                    Dim s As String = Replace(InnApList(i), vbLf, "")
                    If s <> "" Then
                        ComboBox1.Items.Add(s)
                    End If
                Next
                ' Entries are cleaned in place rather than dropped, so InnApArray keeps one slot
                ' per file line and its indices stay aligned with the short-name file.
                For i = 0 To InnApArray.Count - 1
                    Dim s1 As String
                    s1 = Replace(InnApArray(i), vbLf, "")
                    If s1 <> "" Then
                        InnApArray(i) = s1
                    End If
                Next
            End If

            ' The thirteen columns must stay in the same order as the SubItems added in LoadAP and
            ' tmrost_Tick, which fill them by position: product fields, then producer, then
            ' importer.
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
                .Columns.Add("FSRAR_ID импортёра", 100)
                .Columns.Add("ИНН импортёра")
                .Columns.Add("Импортёр", 150)
                .Columns.Add("Полный адрес", 500)
                .FullRowSelect = True
            End With

            ' The wait file exists only between a successful Button1_Click and the handling of its
            ' reply, so its presence means a request from an earlier session is still pending; the
            ' form reloads its identifier and text and locks the input again.
            If (FileIO.FileSystem.FileExists("db\WaitQueryAP.txt") = True) Then 'Если происходит ожидание обработки заказа
                ReplyID_AP = FileIO.FileSystem.ReadAllText("db\WaitQueryAP.txt")
                If (FileIO.FileSystem.FileExists("db\WaitINN.txt") = True) Then
                    TextBox1.Text = FileIO.FileSystem.ReadAllText("db\WaitINN.txt")
                End If
                tmrOst.Enabled = True
                Button1.Enabled = False
                TextBox1.Enabled = False
                SetStatus("Ожидание продукции проивзодителя...")
                ' One tick runs at once, so a reply that arrived while the form was closed is
                ' shown without waiting for the first timer interval.
                tmrost_Tick(Me, e)
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the list from the archived reply chosen in ComboBox1: the selected index picks the
    ''' entry in InnApArray, which gives the file name "&lt;entry&gt;-QueryAP.xml". With nothing
    ''' selected the list is left as it is; if the file is missing, only the column headers remain.
    ''' </summary>
    Private Sub LoadAP()
        Try
            If ComboBox1.SelectedIndex >= 0 Then
                ' Clear removes the columns as well as the rows, which is why the headers are
                ' added again before any row.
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
                    .Columns.Add("FSRAR_ID импортёра", 100)
                    .Columns.Add("ИНН импортёра")
                    .Columns.Add("Импортёр", 150)
                    .Columns.Add("Полный адрес", 500)
                    .FullRowSelect = True
                End With
                Dim fl As String = "db\Archived QueryAp\" & Me.InnApArray(Me.ComboBox1.SelectedIndex) & "-QueryAP.xml"
                If FileIO.FileSystem.FileExists(fl) Then
                    Dim XmlDoc As New XmlDocument
                    XmlDoc.Load(fl)

                    Dim child1 As XmlNode
                    Dim lst As XmlNodeList
                    ' Only the first rap:Products element is read. If the document has none,
                    ' child1 is Nothing, the next line throws, and the Catch logs the error.
                    child1 = XmlDoc.GetElementsByTagName("rap:Products").Item(0)
                    OSTATKI_Count = child1.ChildNodes.Count 'Количество остатков
                    ' Each child of Products becomes one row. For example, with three children the
                    ' title shows "0 / 2", "1 / 2" and "2 / 2" as the rows are read.
                    For Позиция = 0 To OSTATKI_Count - 1
                        SetStatus(Позиция & " / " & OSTATKI_Count - 1)
                        lst = child1.ChildNodes.Item(Позиция).ChildNodes
                        ' Every field starts empty for each product, so an element missing from a
                        ' product leaves an empty cell rather than the previous product's value.
                        Dim Product_FullName As String = ""
                        Dim pref_AlcCode As String = ""
                        Dim pref_Capacity As String = ""
                        Dim pref_AlcVolume As String = ""
                        Dim pref_ProductVCode As String = ""
                        Dim oref_ClientRegId As String = ""
                        Dim oref_INN As String = ""
                        Dim oref_ShortName As String = ""
                        Dim oref_address As String = ""


                        Dim imp_ClientRegId As String = ""
                        Dim imp_INN As String = ""
                        Dim imp_ShortName As String = ""
                        Dim imp_address As String = ""

                        ' Names are matched with their prefixes, so "pref:AlcCode" matches but an
                        ' element with a different prefix does not. If a name appears twice, the
                        ' later value wins.
                        For Each xnod As Xml.XmlNode In lst

                            If xnod.Name = "pref:AlcCode" Then
                                pref_AlcCode = xnod.InnerText
                            End If
                            If xnod.Name = "pref:FullName" Then
                                Product_FullName = xnod.InnerText
                            End If
                            If xnod.Name = "pref:Capacity" Then
                                pref_Capacity = xnod.InnerText
                            End If
                            If xnod.Name = "pref:AlcVolume" Then
                                pref_AlcVolume = xnod.InnerText
                            End If
                            If xnod.Name = "pref:ProductVCode" Then
                                pref_ProductVCode = xnod.InnerText
                            End If

                            ' Producer and Importer have the same layout. Their address text sits
                            ' one level deeper, in oref:description under oref:address, hence the
                            ' extra inner loop.
                            If xnod.Name = "pref:Producer" Then
                                For Each xel As Xml.XmlElement In xnod
                                    If xel.Name = "oref:ClientRegId" Then
                                        oref_ClientRegId = xel.InnerText
                                    End If
                                    If xel.Name = "oref:INN" Then
                                        oref_INN = xel.InnerText
                                    End If
                                    If xel.Name = "oref:ShortName" Then
                                        oref_ShortName = xel.InnerText
                                    End If
                                    If xel.Name = "oref:address" Then
                                        For Each xe As Xml.XmlElement In xel
                                            If xe.Name = "oref:description" Then
                                                oref_address = xe.InnerText
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                            If xnod.Name = "pref:Importer" Then
                                For Each xel As Xml.XmlElement In xnod
                                    If xel.Name = "oref:ClientRegId" Then
                                        imp_ClientRegId = xel.InnerText
                                    End If
                                    If xel.Name = "oref:INN" Then
                                        imp_INN = xel.InnerText
                                    End If
                                    If xel.Name = "oref:ShortName" Then
                                        imp_ShortName = xel.InnerText
                                    End If
                                    If xel.Name = "oref:address" Then
                                        For Each xe As Xml.XmlElement In xel
                                            If xe.Name = "oref:description" Then
                                                imp_address = xe.InnerText
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                        ' The first column holds the AlcCode; Button2_Click searches on this text.
                        Dim oLV As ListViewItem = LV.Items.Add(pref_AlcCode)
                        oLV.SubItems.Add(Product_FullName)
                        oLV.SubItems.Add(pref_Capacity)
                        oLV.SubItems.Add(pref_AlcVolume)
                        oLV.SubItems.Add(pref_ProductVCode)
                        oLV.SubItems.Add(oref_ClientRegId)
                        oLV.SubItems.Add(oref_INN)
                        oLV.SubItems.Add(oref_ShortName)
                        oLV.SubItems.Add(oref_address)
                        oLV.SubItems.Add(imp_ClientRegId)
                        oLV.SubItems.Add(imp_INN)
                        oLV.SubItems.Add(imp_ShortName)
                        oLV.SubItems.Add(imp_address)
                    Next
                End If
            End If
            ' The integer is converted to text for the title. When nothing was selected or the
            ' file was missing, it shows the count left from the previous load.
            SetStatus(OSTATKI_Count)
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Keeps the list filling the form with fixed margins. For example, an 800 x 600 form gives a
    ''' list 760 wide and 480 high.
    ''' </summary>
    Private Sub Form7_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        LV.Height = Me.Height - 120
        LV.Width = Me.Width - 40
    End Sub

    ''' <summary>
    ''' With no argument, or an empty one, only the fixed title is shown; otherwise the message
    ''' follows it after a dash.
    ''' </summary>
    Sub SetStatus(Optional ByVal msg As String = "")
        If msg <> "" Then
            Me.Text = "Список продукции производителя - " & msg
        Else
            Me.Text = "Список продукции производителя"
        End If
    End Sub

    ''' <summary>
    ''' Closing this form shows the menu form again.
    ''' </summary>
    Private Sub Form7_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        frmMenu.Show()
    End Sub

    ''' <summary>
    ''' Sends the request and switches the form into waiting mode. Input stays locked until
    ''' tmrost_Tick handles the reply or a failure result is shown here.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            SetStatus("Обработка запроса...")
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
                .Columns.Add("FSRAR_ID импортёра", 100)
                .Columns.Add("ИНН импортёра")
                .Columns.Add("Импортёр", 150)
                .Columns.Add("Полный адрес", 500)
                .FullRowSelect = True
            End With
            ' QueryAP gets the address and the text typed in TextBox1, and the result is read here
            ' as either a failure message or the reply identifier.
            Dim str As String = QueryAP(LocalHost, TextBox1.Text)
            ' A result counts as a failure when it is empty or its first five characters are
            ' "error", for example "error: no connection". Mid on an empty string returns an empty
            ' string, so the non-short-circuit Or does not throw.
            If (str = "" Or Mid(str, 1, 5) = "error") Then
                MsgBox(str)
                Button1.Enabled = True
                TextBox1.Enabled = True
                tmrOst.Stop()
                SetStatus()
            Else
                ReplyID_AP = str
                ' Both wait files are overwritten rather than appended, so only the latest request
                ' is resumed by Form7_Load. tmrost_Tick uses the saved text to name the archive
                ' file.
                FileIO.FileSystem.WriteAllText("db\WaitQueryAP.txt", ReplyID_AP, False)
                FileIO.FileSystem.WriteAllText("db\WaitINN.txt", TextBox1.Text, False)
                Button1.Enabled = False
                TextBox1.Enabled = False
                tmrOst.Start()
                SetStatus("Ожидание продукции проивзодителя...")
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Polls the same listing for a reply to WaitAnswerGUID. From each matching ns:Ticket it
    ''' collects tc:Comments and tc:OperationComment into one message. After the scan, any match
    ''' shows the message, clears the identifier and stops this timer.
    ''' </summary>
    Private Sub TmrAnswer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrAnswer.Tick
        Dim doc As New System.Xml.XmlDocument
        Dim NewMsg As Boolean = False
        Dim msg As String = ""
        Dim tmpComments As String = ""
        Dim tmpOperationComment As String = ""
        Try
            doc.Load(LocalHost + "/opt/out")
            Dim nodes As XmlNodeList = doc.GetElementsByTagName("url")
            For i As Integer = 0 To nodes.Count - 1
                ' Only url elements with exactly one attribute, and that attribute named replyId,
                ' are considered; the element's text is passed on to the reply helpers.
                If ((nodes.Item(i).Attributes.Count = 1) AndAlso (nodes.Item(i).Attributes.Item(0).Name = "replyId")) Then
                    If (nodes.Item(i).Attributes.Item(0).Value = WaitAnswerGUID) Then
                        NewMsg = True
                        Dim TmpXML As New XmlDocument
                        If Get_XMLType(nodes.Item(i).InnerText) = "ns:Ticket" Then 'Если принято или отклонено
                            tmpComments = GetAtrib_Single(nodes.Item(i).InnerText, "tc:Comments")
                            tmpOperationComment = GetAtrib_Single(nodes.Item(i).InnerText, "tc:OperationComment")
                            If tmpComments <> "" Then
                                msg = msg & tmpComments & ControlChars.CrLf & ControlChars.CrLf
                            End If
                            If tmpOperationComment <> "" Then
                                msg = msg & tmpOperationComment & ControlChars.CrLf & ControlChars.CrLf
                            End If
                            ' A Ticket with neither comment is still reported, with the reply's
                            ' url text, so each matched Ticket adds something to the message.
                            If tmpComments = "" And tmpOperationComment = "" Then
                                msg = msg & "Незвестный результат по ссылке " & nodes.Item(i).InnerText & ControlChars.CrLf & ControlChars.CrLf
                            End If
                            SetStatus()
                        End If
                    End If
                    ' The temporaries are reset after every url element with a replyId attribute,
                    ' so comments from one ticket are never counted for the next.
                    tmpComments = ""
                    tmpOperationComment = ""
                End If
            Next
            If NewMsg = True Then
                NewMsg = False
                MsgBox(msg)
                WaitAnswerGUID = ""
                TmrAnswer.Stop()

            End If
        Catch ex As SystemException
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Polls for the reply to ReplyID_AP. A reply that is not an ns:Ticket is read as the product
    ''' list: it is shown, archived and added to the combo list, and the wait ends. A Ticket ends
    ''' the wait with its comment shown instead.
    ''' </summary>
    Private Sub tmrost_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrOst.Tick
        Dim doc As New System.Xml.XmlDocument
        Try
            doc.Load(LocalHost + "/opt/out")
            Dim nodes As XmlNodeList = doc.GetElementsByTagName("url")
            For i As Integer = 0 To nodes.Count - 1
                ' The attribute count, name and value must all match. AndAlso stops at the first
                ' false test, so Item(0) is read only when the element has exactly one attribute.
                If ((nodes.Item(i).Attributes.Count = 1) AndAlso (nodes.Item(i).Attributes.Item(0).Name = "replyId") AndAlso (nodes.Item(i).Attributes.Item(0).Value = ReplyID_AP)) Then
                    Dim TmpXML As New XmlDocument
                    If Get_XMLType(nodes.Item(i).InnerText) <> "ns:Ticket" Then 'Если обработан успешно
                        LV.Items.Clear()
                        ' The url element's text is the location the reply document is loaded
                        ' from.
                        TmpXML.Load(nodes.Item(i).InnerText)
                        Dim Last_QueryAP_ShortName As String = ""
                        Try
                            ' The file name is the text the user entered, the same value later
                            ' appended to QueryApList.txt, so LoadAP can rebuild the name from the
                            ' list. A failed save is ignored so the list is still shown.
                            TmpXML.Save("db\Archived QueryAP\" & TextBox1.Text & "-QueryAP.xml")
                        Catch ex As Exception

                        End Try

                        Dim child1 As XmlNode
                        Dim lst As XmlNodeList
                        child1 = TmpXML.GetElementsByTagName("rap:Products").Item(0)
                        OSTATKI_Count = child1.ChildNodes.Count 'Количество остатков
                        ' The row-building loop matches LoadAP's, so both paths give the same
                        ' columns for the same document.
                        For Позиция = 0 To OSTATKI_Count - 1
                            lst = child1.ChildNodes.Item(Позиция).ChildNodes
                            Dim Product_FullName As String = ""
                            Dim pref_AlcCode As String = ""
                            Dim pref_Capacity As String = ""
                            Dim pref_AlcVolume As String = ""
                            Dim pref_ProductVCode As String = ""
                            Dim oref_ClientRegId As String = ""
                            Dim oref_INN As String = ""
                            Dim oref_ShortName As String = ""
                            Dim oref_address As String = ""


                            Dim imp_ClientRegId As String = ""
                            Dim imp_INN As String = ""
                            Dim imp_ShortName As String = ""
                            Dim imp_address As String = ""

                            For Each xnod As Xml.XmlNode In lst

                                If xnod.Name = "pref:AlcCode" Then
                                    pref_AlcCode = xnod.InnerText
                                End If
                                If xnod.Name = "pref:FullName" Then
                                    Product_FullName = xnod.InnerText
                                End If
                                If xnod.Name = "pref:Capacity" Then
                                    pref_Capacity = xnod.InnerText
                                End If
                                If xnod.Name = "pref:AlcVolume" Then
                                    pref_AlcVolume = xnod.InnerText
                                End If
                                If xnod.Name = "pref:ProductVCode" Then
                                    pref_ProductVCode = xnod.InnerText
                                End If

                                If xnod.Name = "pref:Producer" Then
                                    For Each xel As Xml.XmlElement In xnod
                                        If xel.Name = "oref:ClientRegId" Then
                                            oref_ClientRegId = xel.InnerText
                                        End If
                                        If xel.Name = "oref:INN" Then
                                            oref_INN = xel.InnerText
                                        End If
                                        If xel.Name = "oref:ShortName" Then
                                            oref_ShortName = xel.InnerText
                                        End If
                                        If xel.Name = "oref:address" Then
                                            For Each xe As Xml.XmlElement In xel
                                                If xe.Name = "oref:description" Then
                                                    oref_address = xe.InnerText
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                                If xnod.Name = "pref:Importer" Then
                                    For Each xel As Xml.XmlElement In xnod
                                        If xel.Name = "oref:ClientRegId" Then
                                            imp_ClientRegId = xel.InnerText
                                        End If
                                        If xel.Name = "oref:INN" Then
                                            imp_INN = xel.InnerText
                                        End If
                                        If xel.Name = "oref:ShortName" Then
                                            imp_ShortName = xel.InnerText
                                        End If
                                        If xel.Name = "oref:address" Then
                                            For Each xe As Xml.XmlElement In xel
                                                If xe.Name = "oref:description" Then
                                                    imp_address = xe.InnerText
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                            ' The first product alone names the archived entry. When INN is
                            ' non-empty, the producer's short name is used; otherwise the
                            ' importer's is.
                            If Позиция = 0 Then 'Первая строка в обработке ответа о продукции проивзодиелей - привязка продукции к ИНН и наименованию организации
                                If INN <> "" Then 'Если запрашивается продукция производителей нашей фирмы
                                    Last_QueryAP_ShortName = oref_ShortName
                                Else
                                    Last_QueryAP_ShortName = imp_ShortName
                                End If

                            End If

                            Dim oLV As ListViewItem = LV.Items.Add(pref_AlcCode)
                            oLV.SubItems.Add(Product_FullName)
                            oLV.SubItems.Add(pref_Capacity)
                            oLV.SubItems.Add(pref_AlcVolume)
                            oLV.SubItems.Add(pref_ProductVCode)
                            oLV.SubItems.Add(oref_ClientRegId)
                            oLV.SubItems.Add(oref_INN)
                            oLV.SubItems.Add(oref_ShortName)
                            oLV.SubItems.Add(oref_address)

                            oLV.SubItems.Add(imp_ClientRegId)
                            oLV.SubItems.Add(imp_INN)
                            oLV.SubItems.Add(imp_ShortName)
                            oLV.SubItems.Add(imp_address)

                            ' The title shows the zero-based index of the row just added.
                            SetStatus(Позиция)
                        Next
                        ' The timer is stopped before the file work below, so later ticks do not
                        ' process this reply again.
                        tmrOst.Stop()
                        tmrOst.Enabled = False
                        ' Bookkeeping runs only while the wait file exists. Names and entries are
                        ' appended only when a short name was found, so an empty Products list
                        ' adds nothing to the combo list.
                        If (FileIO.FileSystem.FileExists("db\WaitQueryAP.txt") = True) Then
                            If Last_QueryAP_ShortName <> "" Then
                                ' Both files are appended together, one line each, which keeps
                                ' their lines paired. For example, after requests for A and then
                                ' B, QueryApList.txt holds A then B, and the short-name file holds
                                ' their names in the same order.
                                FileIO.FileSystem.WriteAllText("db\Archived QueryAp\QueryApList.txt", TextBox1.Text & vbNewLine, True)
                                FileIO.FileSystem.WriteAllText("db\Archived QueryAp\QueryApList - ShortName.txt", Last_QueryAP_ShortName & vbNewLine, True)
                            End If
                            If (FileIO.FileSystem.FileExists("db\WaitQueryAP.txt") = True) Then
                                FileIO.FileSystem.DeleteFile("db\WaitQueryAP.txt")
                            End If
                            If (FileIO.FileSystem.FileExists("db\WaitINN.txt") = True) Then
                                FileIO.FileSystem.DeleteFile("db\WaitINN.txt")
                            End If

                            'Добавление нового склада в список доступных для отображения
                            InnApList = Nothing
                            ' Both arrays are rebuilt from the files in the same way as
                            ' Form7_Load, so the new entry appears in ComboBox1 and its index
                            ' lines up with InnApArray.
                            InnApArray = Nothing
                            If (FileIO.FileSystem.FileExists("db\Archived QueryAp\QueryApList - ShortName.txt") = True) Then
                                ComboBox1.Items.Clear()
                                InnApList = FileIO.FileSystem.ReadAllText("db\Archived QueryAp\QueryApList - ShortName.txt").Split(vbNewLine)
                                InnApArray = FileIO.FileSystem.ReadAllText("db\Archived QueryAp\QueryApList.txt").Split(vbNewLine)
                                For i2 As Integer = 0 To InnApList.Count - 1
                                    Dim s As String = Replace(InnApList(i2), vbLf, "")
                                    If s <> "" Then
                                        ComboBox1.Items.Add(s)
                                    End If
                                Next
                                'Замена невидимого символа в массиве ИНН
                                For i2 = 0 To InnApArray.Count - 1
                                    Dim s1 As String
                                    s1 = Replace(InnApArray(i2), vbLf, "")
                                    If s1 <> "" Then
                                        InnApArray(i2) = s1
                                    End If
                                Next
                            End If

                            MsgBox("Данные последнего запроса успешно загружены")
                        End If
                        ' Input is unlocked and ReplyID_AP is cleared, which ends the wait in
                        ' memory just as deleting the wait files ends it on disk.
                        Button1.Enabled = True
                        TextBox1.Enabled = True
                        tmrOst.Enabled = False

                        ReplyID_AP = ""
                        SetStatus()
                    Else
                        ' A Ticket in reply to the request is shown through its tc:Comments text,
                        ' and the wait is ended without touching the list or the archive.
                        tmrOst.Stop()
                        MsgBox(GetAtrib_Single(nodes.Item(i).InnerText, "tc:Comments"))
                        ' Button1_Click always writes both wait files together, so only the first
                        ' is checked before both are deleted.
                        If (FileIO.FileSystem.FileExists("db\WaitQueryAP.txt") = True) Then
                            FileIO.FileSystem.DeleteFile("db\WaitQueryAP.txt")
                            FileIO.FileSystem.DeleteFile("db\WaitINN.txt")
                        End If
                        Button1.Enabled = True
                        TextBox1.Enabled = True
                        tmrOst.Enabled = False

                        ReplyID_AP = ""
                        SetStatus()
                    End If
                End If
            Next

        Catch ex As SystemException
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Choosing an archived entry reloads the list from its saved file.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        LoadAP()
    End Sub

    Private Sub ComboBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.TextChanged

    End Sub

    ''' <summary>
    ''' Selects and scrolls to the first row whose AlcCode ends with the text in TextBox2. For
    ''' example, for code "0123456789" and search "789", Mid starts at 10 - 3 + 1 = 8, reads "789"
    ''' and matches. Clicking with an empty box matches the first row, because an empty suffix
    ''' always matches.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' With single selection, selecting the found row replaces any earlier selection instead of
        ' adding to it.
        LV.MultiSelect = False
        Try
            If LV.Items.Count <> 0 Then

                For i As Integer = 0 To LV.Items.Count - 1
                    If Mid(LV.Items(i).Text, LV.Items(i).Text.Length - TextBox2.Text.Length + 1, TextBox2.Text.Length) = TextBox2.Text Then
                        LV.EnsureVisible(i)
                        LV.FocusedItem = LV.Items(i)
                        LV.Items(i).Selected = True
                        LV.Items(i).Focused = True
                        Me.ActiveControl = LV
                        ' Only the first match is selected; searching again with the same text
                        ' finds the same row.
                        Exit For
                    End If
                Next

            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub


    Private Sub LV_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LV.SelectedIndexChanged

    End Sub


    Private Sub TextBox2_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox2.KeyDown
        Try
            ' Enter with an empty box does nothing, unlike a click on Button2.
            If TextBox2.Text <> "" Then
                ' An empty search box is ignored here.
                If e.KeyCode = Keys.Enter Then
                    ' The key event arguments are passed on as plain EventArgs, which
                    ' Button2_Click does not read.
                    Button2_Click(Me, e)
                End If
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts at -1 so that the first click on any column, including column 0, is seen as a new
    ''' column and sorts ascending.
    ''' </summary>
    Dim sortColumn As Integer = -1

    ''' <summary>
    ''' A click on a new column sorts it ascending, and a repeat click on the same column flips the
    ''' order. A new ListViewItemComparer is then given the column index and order; assigning it to
    ''' ListViewItemSorter makes the list re-sort.
    ''' </summary>
    Private Sub LV_ColumnClick(ByVal sender As Object,
        ByVal e As ColumnClickEventArgs) Handles LV.ColumnClick

        ' Determine whether the column is the same as the last column clicked.
        If e.Column <> sortColumn Then
            ' Set the sort column to the new column.
            sortColumn = e.Column
            ' Set the sort order to ascending by default.
            LV.Sorting = Windows.Forms.SortOrder.Ascending
        Else
            ' Determine what the last sort order was and change it.
            If LV.Sorting = Windows.Forms.SortOrder.Ascending Then
                LV.Sorting = Windows.Forms.SortOrder.Descending
            Else
                LV.Sorting = Windows.Forms.SortOrder.Ascending
            End If
        End If

        ' Call the sort method to manually sort.
        LV.ListViewItemSorter = New _
           ListViewItemComparer(e.Column, LV.Sorting)
        ' The listview will now be sorted by the chosen value. 
    End Sub


End Class
