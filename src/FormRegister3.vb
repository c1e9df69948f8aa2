' Drives a form that shows the stock balance kept in a local XML file. It asks a local service at
' LocalHost for fresh balances and for per-Справка Б mark data, and lets the user open follow-up
' forms or export the rows. Each request returns an ID that is written to a Wait*.txt file under
' GlobalRSAFolder and kept in a field. A matching timer then polls LocalHost/opt/out for a url
' element whose replyId equals that ID, so a wait survives reopening the form. Mark requests obey
' a ten-minute spacing, stored in LastRequestTimeFormB.txt and counted down by Timer1 or
' Timer10MinCalc. Archived per-Справка Б files feed ColorFormB, whose columns later enable Button4
' and Button5.
Imports System.Xml
Partial Public Class FormRegister3
    ''' <summary>
    ''' Reply ID of the pending balance request. It is written to WaitOstatki.txt and matched
    ''' against each url element's replyId by tmrost_Tick. It goes back to an empty string once a
    ''' reply is handled or the wait is cancelled.
    ''' </summary>
    Public ReplyID_OSTATKI As String = ""
    ''' <summary>
    ''' Number of children of the first rst:Products element in the most recently parsed balance
    ''' document. LoadOst and tmrost_Tick both set it and loop over that many positions.
    ''' </summary>
    Public OSTATKI_Count As Integer = 0
    ''' <summary>
    ''' Reply ID awaited by TmrAnswer_Tick, restored from WaitTo.txt in the load handler.
    ''' </summary>
    Dim WaitAnswerGUID As String = ""
    ''' <summary>
    ''' Reply ID of a manual mark request from Button1_Click, mirrored in WaitRestBCode.txt and
    ''' polled by TmrMark_Tick.
    ''' </summary>
    Dim WaitMarkAnswerGUID As String = ""
    ''' <summary>
    ''' Reply ID of the current automatic mark request, mirrored in WaitRestBCode_AUTOMATED.txt and
    ''' compared by IsMarkRequestReceived. AutoRequest treats the file, not this field, as the sign
    ''' that a reply is still pending.
    ''' </summary>
    Dim WaitMarkAnswerGUID_AUTOMATED As String = ""
    Dim IsPressedChecked As Boolean = False
    ''' <summary>
    ''' Index of the column under the last click in LV, found by LV_MouseClick from column widths
    ''' and used by the copy-cell menu item. It is -1 until the first click.
    ''' </summary>
    Dim FocusedColumn As Integer = -1
    ''' <summary>
    ''' Column LV was last sorted by. A click on the same column flips the order; a click elsewhere
    ''' restarts ascending.
    ''' </summary>
    Dim sortColumn As Integer = -1
    ''' <summary>
    ''' Captions of Button1, Button2 and Button4 saved before the cancel hint is appended, so a
    ''' finished or cancelled wait can put the plain text back.
    ''' </summary>
    Dim DefTextButton1 As String
    Dim DefTextButton2 As String
    Dim DefTextButton4 As String
    ''' <summary>
    ''' Time of the last mark request, re-read from LastRequestTimeFormB.txt on every tick of Timer1
    ''' and Timer10MinCalc. It is DateTime.MinValue when the file is absent, which makes the elapsed
    ''' time exceed any window.
    ''' </summary>
    Public LastRequest As DateTime
    ''' <summary>
    ''' Minimum spacing between mark requests, ten minutes. Both countdown timers compare the
    ''' elapsed time against it.
    ''' </summary>
    Dim dectime As TimeSpan = TimeSpan.Parse("00:10:00")
    ''' <summary>
    ''' True while an automatic mark run is active. Setting it False asks the run to stop, after
    ''' which tmrAutoRequestMark keeps ticking until LastReplyIsReceived. While True, Button1
    ''' requests and column sorting are refused.
    ''' </summary>
    Dim Button7_Enabled As Boolean
    ''' <summary>
    ''' Queue of Справка Б values for the automatic run, taken from column 7 by SetListAllFormB. The
    ''' head is the next item to request and is removed only after its reply is found.
    ''' </summary>
    Dim ListAllFormB As List(Of String)
    ''' <summary>
    ''' True when no automatic request is outstanding. AutoRequest clears it before sending and sets
    ''' it from IsMarkRequestReceived, and the stop path in tmrAutoRequestMark_Tick waits for it.
    ''' </summary>
    Dim LastReplyIsReceived As Boolean
    ''' <summary>
    ''' Limits the automatic run to one error message box per form instance; nothing in this class
    ''' resets it.
    ''' </summary>
    Dim IsErrorShown As Boolean

    Private Sub FormRegister3_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Closing this form always re-shows frmMenu. The follow-up forms opened from here hide
        ' this form rather than close it, so frmMenu reappears only when this form itself closes.
        frmMenu.Show()
    End Sub

    Private Sub FormRegister3_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' Button6 starts hidden, and no code in this class makes it visible.
            Button6.Visible = False

            SetStatus()


            ' The Wait*.txt and LastRequestTimeFormB.txt files live in this folder, so it must
            ' exist before any request writes to it.
            If Not FileIO.FileSystem.DirectoryExists(GlobalRSAFolder) Then
                FileIO.FileSystem.CreateDirectory(GlobalRSAFolder)
            End If

            ' These columns are short-lived. LoadOst starts with LV.Clear, which drops columns as
            ' well as items, and then builds its own eleven-column layout with different widths.
            With LV
                .View = View.Details
                .GridLines = True

                .Columns.Add("Номер")
                .Columns.Add("Название", 400)
                .Columns.Add("Объём", 60)
                .Columns.Add("Крепость", 60)
                .Columns.Add("Количество", 70)
                .Columns.Add("АлкоКод", 150)
                .Columns.Add("Справка А", 150)
                .Columns.Add("Справка Б", 150)
                .Columns.Add("Код продукта")
                .Columns.Add("Дата остатков", 100)
                .Columns.Add("Марок")
                .FullRowSelect = True
            End With

            ' LoadOst appends the balance file's date to the caption. Any SetStatus call below
            ' that restores a wait overwrites it.
            LoadOst()

            ' A balance request left pending from an earlier session is resumed here. Button2 gets
            ' the red cancel hint and stays enabled, so a click reaches the cancel branch of
            ' Button2_Click. tmrost_Tick is run once immediately rather than after the first
            ' interval.
            If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitOstatki.txt") Then
                ReplyID_OSTATKI = FileIO.FileSystem.ReadAllText(GlobalRSAFolder & "\WaitOstatki.txt")
                SetStatus("Ожидание текущих остатков...")
                tmrOst.Enabled = True
                DefTextButton2 = Button2.Text
                Button2.Text = Button2.Text + " (" + strCancelAndNewRequest + ")"
                Dim toolTip As ToolTip = New ToolTip()
                toolTip.SetToolTip(Button2, Button2.Text)
                Button2.ForeColor = Color.Red
                tmrost_Tick(Me, e)
            End If

            ' Same resumption for the reply awaited by TmrAnswer_Tick; here Button4 carries the
            ' cancel hint.
            If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitTo.txt") Then
                WaitAnswerGUID = FileIO.FileSystem.ReadAllText(GlobalRSAFolder & "\WaitTo.txt")
                DefTextButton4 = Button4.Text
                Button4.Text = Button4.Text + " (" + strCancelAndNewRequest + ")"
                Dim toolTip As ToolTip = New ToolTip()
                toolTip.SetToolTip(Button4, Button4.Text)
                Button4.ForeColor = Color.Red
                TmrAnswer.Start()
                SetStatus("Ожидание перемещения...")
            End If

            ' The automatic query still waiting for its reply is looked for again by AutoRequest.
            If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitRestBCode_AUTOMATED.txt") Then
                WaitMarkAnswerGUID_AUTOMATED = FileIO.FileSystem.ReadAllText(GlobalRSAFolder & "\WaitRestBCode_AUTOMATED.txt")
            End If

            ' Saved unconditionally so Timer1_Tick has a caption to restore even when no mark
            ' request is pending.
            DefTextButton1 = Button1.Text
            ' Resumes a pending manual mark request. Timer1 restarts the ten-minute countdown from
            ' the stored request time, and tmrMark polls for the reply.
            If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitRestBCode.txt") Then
                WaitMarkAnswerGUID = FileIO.FileSystem.ReadAllText(GlobalRSAFolder & "\WaitRestBCode.txt")
                DefTextButton1 = Button1.Text
                Button1.Text = Button1.Text + " (" + strCancelAndNewRequest + ")"
                Dim toolTip As ToolTip = New ToolTip()
                toolTip.SetToolTip(Button1, Button1.Text)
                Button1.ForeColor = Color.Red
                tmrMark.Start()
                Timer1.Start()
                SetStatus("Ожидание марок...")
            End If

            ' Rows whose archived Справка Б file exists get their date and mark-count columns
            ' filled and are coloured.
            ColorFormB()
            ' Started even with no pending request. If the last mark request is under ten minutes
            ' old, Button1 stays disabled and shows the remaining time; otherwise the first tick
            ' re-enables it and stops the timer.
            Timer1.Start()


        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    Private Sub FormRegister3_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

    End Sub

    ''' <summary>
    ''' Rebuilds the caption from the fixed title plus an optional suffix, so each call replaces any
    ''' earlier status, including the date LoadOst appended. An empty msg gives the bare title.
    ''' </summary>
    Public Sub SetStatus(Optional msg As String = "")

        If msg <> "" Then
            Me.Text = "Акцизные марки (Третий регистр ЕГАИС) - " & msg
            Exit Sub
        End If

        Me.Text = "Акцизные марки (Третий регистр ЕГАИС)"
    End Sub

    ''' <summary>
    ''' Rebuilds LV from the saved balance document db\&lt;RSA&gt;-ost.xml, one row per child of its
    ''' first rst:Products element. Nothing is shown when the file is missing, and the path is
    ''' relative to the working directory. The Марок column is always left empty here; ColorFormB
    ''' fills it later from archived files.
    ''' </summary>
    Private Sub LoadOst()
        Try
            LV.Clear()
            With LV
                .View = View.Details
                .GridLines = True

                .Columns.Add("Номер", 50)
                .Columns.Add("Название", 400)
                .Columns.Add("Объём", 60)
                .Columns.Add("Крепость", 60)
                .Columns.Add("Количество", 70)
                .Columns.Add("АлкоКод", 140)
                .Columns.Add("Справка А", 140)
                .Columns.Add("Справка Б", 140)
                .Columns.Add("Код продукта")
                .Columns.Add("Дата остатков", 150)
                .Columns.Add("Марок")
            End With

            Dim FileName As String = "db\" + RSA + "-ost.xml"
            If FileIO.FileSystem.FileExists(FileName) Then
                Me.Text = Me.Text & " - Данные от " & GetRestDate(PathCon(FileName))

                Dim DOC As New XmlDocument
                DOC.Load(FileName)
                ' Only the first rst:Products element is read. A document without one yields
                ' Nothing, the Count access throws, and the catch logs it, leaving LV with columns
                ' but no rows.
                Dim RSTNodes As XmlNode = DOC.GetElementsByTagName("rst:Products").Item(0)
                OSTATKI_Count = RSTNodes.ChildNodes.Count

                For i = 0 To OSTATKI_Count - 1
                    Dim RSTListItems As XmlNodeList = RSTNodes.ChildNodes.Item(i).ChildNodes

                    Dim strQuantity As String = ""
                    Dim strFORMA1REGID As String = ""
                    Dim strFORMA2REGID As String = ""
                    Dim strNAIMENOVANIE As String = ""
                    Dim strALCOCODE As String = ""
                    Dim strCAPACITY As String = ""
                    Dim strALCVOLUME As String = ""
                    Dim strPRODUCTVCODE As String = ""
                    Dim strFORMA2RESTDATE As String = ""
                    Dim fileForm2_Path As String = ""
                    Dim strFORMA2ReplyFixed As String = ""

                    For Each RSTPositionField As XmlNode In RSTListItems

                        If RSTPositionField.Name = "rst:Quantity" Then
                            strQuantity = RSTPositionField.InnerText
                        End If

                        ' Either tag name fills the same column. If both appear, the later one in
                        ' document order wins.
                        If RSTPositionField.Name = "rst:InformARegId" Or RSTPositionField.Name = "rst:InformF1RegId" Then
                            strFORMA1REGID = RSTPositionField.InnerText
                        End If

                        If RSTPositionField.Name = "rst:InformBRegId" Or RSTPositionField.Name = "rst:InformF2RegId" Then
                            strFORMA2REGID = RSTPositionField.InnerText
                            ' The Справка Б value names the archived mark file; when that file
                            ' exists, its rest date fills the Дата остатков column.
                            fileForm2_Path = PathCon("db\Archived FormB\" & RSA & "\" & strFORMA2REGID & ".xml")
                            If FileIO.FileSystem.FileExists(fileForm2_Path) Then strFORMA2RESTDATE = GetRestDate(fileForm2_Path)
                        End If

                        If RSTPositionField.Name = "rst:Product" Then

                            For Each RSTProductField As XmlNode In RSTPositionField

                                If RSTProductField.Name = "pref:AlcCode" Then
                                    strALCOCODE = RSTProductField.InnerText
                                End If

                                If RSTProductField.Name = "pref:FullName" Then
                                    strNAIMENOVANIE = RSTProductField.InnerText
                                End If

                                If RSTProductField.Name = "pref:Capacity" Then
                                    strCAPACITY = RSTProductField.InnerText
                                End If

                                If RSTProductField.Name = "pref:AlcVolume" Then
                                    strALCVOLUME = RSTProductField.InnerText
                                End If

                                If RSTProductField.Name = "pref:ProductVCode" Then
                                    strPRODUCTVCODE = RSTProductField.InnerText
                                End If


                            Next

                        End If

                    Next

                    ' The integer is converted to text, so column 0 holds the 1-based position;
                    ' for example, the third product gets "3".
                    With LV.Items.Add(i + 1)
                        .SubItems.Add(strNAIMENOVANIE)
                        .SubItems.Add(strCAPACITY)
                        .SubItems.Add(strALCVOLUME)
                        .SubItems.Add(strQuantity)
                        .SubItems.Add(strALCOCODE)
                        .SubItems.Add(strFORMA1REGID)
                        .SubItems.Add(strFORMA2REGID)
                        .SubItems.Add(strPRODUCTVCODE)
                        .SubItems.Add(strFORMA2RESTDATE)
                        .SubItems.Add(strFORMA2ReplyFixed) 'Доступно по марке
                    End With
                Next

            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a balance request when none is pending, or offers to abandon the pending one when
    ''' WaitOstatki.txt exists. The file check, not the field, decides the branch, so a wait
    ''' restored at load can be cancelled.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If Not OfflineMode Then

            If Not FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitOstatki.txt") Then

                Try
                    SetStatus("Обработка запроса...")
                    ' LV switches to a sixteen-column checkbox layout before the request, matching
                    ' the producer fields tmrost_Tick adds. The old rows disappear until the reply
                    ' arrives or, on failure, LoadOst refills them.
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
                        .FullRowSelect = True
                    End With


                    ' Ostatki yields either a reply ID or a string that is empty or starts with
                    ' "error"; only the first five characters are checked for that prefix.
                    Dim ret = Ostatki(LocalHost)

                    If ret = "" Or Mid(ret, 1, 5) = "error" Then
                        MsgBox(ret)
                        Button2.Enabled = True
                        tmrOst.Stop()
                        SetStatus()
                        LoadOst()
                    Else
                        ReplyID_OSTATKI = ret

                        ' Persisting the ID lets FormRegister3_Load resume the wait after the form
                        ' or program is reopened.
                        FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\WaitOstatki.txt", ReplyID_OSTATKI, False)

                        ' Button2 is disabled while a wait started here is pending, so the cancel
                        ' branch below is reached only for waits restored at load.
                        Button2.Enabled = False
                        tmrOst.Start()
                        SetStatus("Ожидание текущих остатков...")
                    End If

                Catch ex As Exception
                    ErrorLogWrite(ex)
                End Try

            Else
                If MsgBox(strCancelAndNewRequestWarning,
                          MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, "Внимание!") = MsgBoxResult.Yes Then
                    ' Cancelling only forgets the ID locally. A reply that arrives later is no
                    ' longer matched by tmrost_Tick.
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
                    Exit Sub
                End If
            End If
        Else
            MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны. Перезапустите программу и подключитесь к УТМ в режиме ""Онлайн""",
                            "Внимание!",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Polls the local reply list at LocalHost/opt/out. Only url elements with exactly one
    ''' attribute, named replyId and equal to ReplyID_OSTATKI, count, and the element text is the
    ''' address of the reply document. A non-Ticket reply is taken as the balance itself; a Ticket
    ''' reply carries comments that are shown instead. Either ends the wait.
    ''' </summary>
    Private Sub tmrost_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrOst.Tick
        Dim DOC As New XmlDocument
        Try
            ' Any load or parse failure is caught below as a SystemException and logged. The timer
            ' keeps running, so the next tick retries.
            DOC.Load(LocalHost & "/opt/out")

            Dim RSTNodes As XmlNodeList = DOC.GetElementsByTagName("url")

            For i = 0 To RSTNodes.Count - 1

                If RSTNodes.Item(i).Attributes.Count = 1 Then
                    If RSTNodes.Item(i).Attributes.Item(0).Name = "replyId" Then

                        If RSTNodes.Item(i).Attributes.Item(0).Value = ReplyID_OSTATKI Then
                            Dim NewDoc As New XmlDocument
                            If Get_XMLType(RSTNodes.Item(i).InnerText) <> "ns:Ticket" Then
                                NewDoc.Load(RSTNodes.Item(i).InnerText)
                                ' The reply replaces the current balance file that LoadOst reads
                                ' on the next load.
                                NewDoc.Save("db\" + RSA + "-ost.xml")
                                Try
                                    If Not FileIO.FileSystem.DirectoryExists("db\Archived Balances\" + RSA) Then
                                        FileIO.FileSystem.CreateDirectory("db\Archived Balances\" + RSA)
                                    End If
                                    ' The archive name is GetDateTire plus the unpadded hour,
                                    ' minute and second; for example, 9:05:07 gives "_9_5_7.xml".
                                    ' A failure here is swallowed so the display still updates.
                                    NewDoc.Save("db\Archived Balances\" + RSA + "\" + RSA + "-ost-" + GetDateTire() + "_" + DateTime.Now.Hour.ToString + "_" + DateTime.Now.Minute.ToString + "_" + DateTime.Now.Second.ToString + ".xml")
                                Catch ex As Exception

                                End Try

                                Dim RSTNodess As XmlNode = NewDoc.GetElementsByTagName("rst:Products").Item(0)
                                OSTATKI_Count = RSTNodess.ChildNodes.Count
                                ' The rows LoadOst showed at load are replaced, not added to.
                                LV.Items.Clear()

                                ' Rows are built as in LoadOst but with producer fields added.
                                ' Only the rst:InformARegId and rst:InformBRegId tag names are
                                ' read here.
                                For J = 0 To OSTATKI_Count - 1
                                    Dim RSTListItems As XmlNodeList = RSTNodess.ChildNodes.Item(J).ChildNodes
                                    Dim strQuantity As String = ""
                                    Dim strFORMA1REGID As String = ""
                                    Dim strFORMA2REGID As String = ""
                                    Dim strNAIMENOVANIE As String = ""
                                    Dim strALCOCODE As String = ""
                                    Dim strCAPACITY As String = ""
                                    Dim strALCVOLUME As String = ""
                                    Dim strPRODUCTVCODE As String = ""
                                    Dim strFULLNAME As String = ""
                                    Dim strINN As String = ""
                                    Dim strKPP As String = ""
                                    Dim strFSRAR_ID As String = ""
                                    Dim strCOUNTRY As String = ""
                                    Dim strREGION As String = ""
                                    Dim strADDRESS As String = ""
                                    For Each RSTPositionField As XmlNode In RSTListItems
                                        If RSTPositionField.Name = "rst:Quantity" Then
                                            strQuantity = RSTPositionField.InnerText
                                        End If
                                        If RSTPositionField.Name = "rst:InformARegId" Then
                                            strFORMA1REGID = RSTPositionField.InnerText
                                        End If
                                        If RSTPositionField.Name = "rst:InformBRegId" Then
                                            strFORMA2REGID = RSTPositionField.InnerText
                                        End If
                                        If RSTPositionField.Name = "rst:Product" Then
                                            For Each RSTProductField As XmlNode In RSTPositionField
                                                If RSTProductField.Name = "pref:AlcCode" Then
                                                    strALCOCODE = RSTProductField.InnerText
                                                End If
                                                If RSTProductField.Name = "pref:FullName" Then
                                                    strNAIMENOVANIE = RSTProductField.InnerText
                                                End If
                                                If RSTProductField.Name = "pref:Capacity" Then
                                                    strCAPACITY = RSTProductField.InnerText
                                                End If
                                                If RSTProductField.Name = "pref:AlcVolume" Then
                                                    strALCVOLUME = RSTProductField.InnerText
                                                End If
                                                If RSTProductField.Name = "pref:ProductVCode" Then
                                                    strPRODUCTVCODE = RSTProductField.InnerText
                                                End If

                                                If RSTProductField.Name = "pref:Producer" Then
                                                    ' The loop variable is XmlElement, so each producer
                                                    ' child is cast. A non-element child would raise
                                                    ' InvalidCastException, which the outer catch logs,
                                                    ' abandoning this tick.
                                                    For Each RSTProducerField As XmlElement In RSTProductField
                                                        If RSTProducerField.Name = "oref:ClientRegId" Then
                                                            strFSRAR_ID = RSTProducerField.InnerText
                                                        End If
                                                        If RSTProducerField.Name = "oref:INN" Then
                                                            strINN = RSTProducerField.InnerText
                                                        End If
                                                        If RSTProducerField.Name = "oref:KPP" Then
                                                            strKPP = RSTProducerField.InnerText
                                                        End If
                                                        If RSTProducerField.Name = "oref:ShortName" Then
                                                            strFULLNAME = RSTProducerField.InnerText
                                                        End If
                                                        If RSTProducerField.Name = "oref:address" Then
                                                            For Each RSTAddressField As XmlElement In RSTProducerField
                                                                If RSTAddressField.Name = "oref:Country" Then
                                                                    strCOUNTRY = RSTAddressField.InnerText
                                                                End If
                                                                If RSTAddressField.Name = "oref:RegionCode" Then
                                                                    strREGION = RSTAddressField.InnerText
                                                                End If
                                                                If RSTAddressField.Name = "oref:description" Then
                                                                    strADDRESS = RSTAddressField.InnerText
                                                                End If
                                                            Next
                                                        End If
                                                    Next

                                                End If


                                            Next

                                        End If

                                    Next


                                    ' The sixteen subitems line up with the layout set in
                                    ' Button2_Click; the Excel export copies only the first
                                    ' eleven.
                                    With LV.Items.Add(J + 1)
                                        .SubItems.Add(strNAIMENOVANIE)
                                        .SubItems.Add(strCAPACITY)
                                        .SubItems.Add(strALCVOLUME)
                                        .SubItems.Add(strQuantity)
                                        .SubItems.Add(strALCOCODE)
                                        .SubItems.Add(strFORMA1REGID)
                                        .SubItems.Add(strFORMA2REGID)
                                        .SubItems.Add(strPRODUCTVCODE)
                                        .SubItems.Add(strFULLNAME)
                                        .SubItems.Add(strINN)
                                        .SubItems.Add(strKPP)
                                        .SubItems.Add(strFSRAR_ID)
                                        .SubItems.Add(strCOUNTRY)
                                        .SubItems.Add(strREGION)
                                        .SubItems.Add(strADDRESS)
                                    End With
                                Next

                                tmrOst.Stop()
                                Button2.Enabled = True
                                ' A wait restored at load had the cancel hint added to the caption.
                                If DefTextButton2 <> "" Then Button2.Text = DefTextButton2
                                Button2.ForeColor = Color.Black
                                tmrOst.Enabled = False
                                ReplyID_OSTATKI = ""
                                SetStatus()


                                ' Deleting the file ends the persisted wait, so the next load does
                                ' not resume it. The success message is tied to the file's
                                ' presence.
                                If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitOstatki.txt") Then

                                    MsgBox("Остатки последнего запроса успешно загружены")

                                    FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\WaitOstatki.txt")

                                End If

                            Else
                                ' A Ticket reply: its tc:Comments and tc:OperationComment texts
                                ' are joined, each followed by a blank line. A fallback naming the
                                ' reply address is used when both are empty.
                                Dim tagComments As String = GetAtrib_Single(RSTNodes.Item(i).InnerText, "tc:Comments")
                                Dim tagOperationComm As String = GetAtrib_Single(RSTNodes.Item(i).InnerText, "tc:OperationComment")
                                Dim Reply_Comm As String = ""

                                If tagComments <> "" Then Reply_Comm = Reply_Comm & tagComments & vbNewLine & vbNewLine
                                If tagOperationComm <> "" Then Reply_Comm = Reply_Comm & tagOperationComm & vbNewLine & vbNewLine

                                If tagComments = "" And tagOperationComm = "" Then Reply_Comm = Reply_Comm & "Незвестный результат по ссылке " & RSTNodes.Item(i).InnerText & vbNewLine & vbNewLine

                                Button2.Enabled = True
                                If DefTextButton2 <> "" Then Button2.Text = DefTextButton2
                                Button2.ForeColor = Color.Black
                                tmrOst.Enabled = False
                                ReplyID_OSTATKI = ""
                                SetStatus()
                                tmrOst.Stop()

                                MsgBox(Reply_Comm)
                                If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitOstatki.txt") Then

                                    FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\WaitOstatki.txt")

                                End If
                            End If


                        End If
                    End If
                End If


            Next

        Catch ex As SystemException
            ErrorLogWrite(ex)
        End Try
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' Drops ContextMenuStrip1 just below Button3, aligned with its left edge.
        ContextMenuStrip1.Show(Button3, New Point(0, Button3.Height))
    End Sub

    ''' <summary>
    ''' Writes LV to a new Excel workbook through late-bound COM, so Excel must be installed but
    ''' needs no build-time reference. Row 1 holds the column captions in bold, and each item goes
    ''' to the next row. Finally closes and quits Excel whether or not the save succeeds; a save
    ''' error is logged and re-thrown for the menu handler to show.
    ''' </summary>
    Public Sub SaveExcelFile(ByVal FileName As String)
        Dim ExcelAppL As Object = CreateObject("Excel.Application")

        ExcelAppL.screenupdating = True
        ExcelAppL.Visible = False
        Dim ExcelBookL As Object = ExcelAppL.workbooks.add

        For i As Integer = 0 To LV.Columns.Count - 1
            ExcelAppL.workbooks(1).worksheets(1).cells(1, i + 1).value = LV.Columns(i).Text
            ExcelAppL.workbooks(1).worksheets(1).cells(1, i + 1).Font.Bold = True
        Next

        ExcelAppL.workbooks(1).worksheets(1).Columns("A:I").EntireColumn.AutoFit

        For I = 1 To LV.Items.Count
            ' DoEvents lets the caption progress text, such as "... - 5 из 120", repaint during a
            ' long export.
            Application.DoEvents()
            SetStatus("Выгрузка в " & FileName & " - " & I & " из " & LV.Items.Count.ToString)
            ' Text format "@" keeps Excel from turning code-like values into numbers. For I = 1
            ' the range is B2:P1, rows 1 and 2, so each pass formats the current row and the one
            ' above.
            ExcelAppL.workbooks(1).worksheets(1).Columns.range("B" & I + 1 & ":P" & I).NumberFormatLocal = "@"
            ' Only subitems 0 to 10 are copied, matching LoadOst's eleven columns. Rows in the
            ' sixteen-column layout lose their producer fields, and a row with fewer than eleven
            ' subitems raises an exception.
            ExcelAppL.workbooks(1).worksheets(1).cells(I + 1, 1).value = LV.Items(I - 1).SubItems(0).Text
            ExcelAppL.workbooks(1).worksheets(1).cells(I + 1, 2).value = LV.Items(I - 1).SubItems(1).Text
            ExcelAppL.workbooks(1).worksheets(1).cells(I + 1, 3).value = LV.Items(I - 1).SubItems(2).Text
            ExcelAppL.workbooks(1).worksheets(1).cells(I + 1, 4).value = LV.Items(I - 1).SubItems(3).Text
            ExcelAppL.workbooks(1).worksheets(1).cells(I + 1, 5).value = LV.Items(I - 1).SubItems(4).Text
            ExcelAppL.workbooks(1).worksheets(1).cells(I + 1, 6).value = LV.Items(I - 1).SubItems(5).Text
            ExcelAppL.workbooks(1).worksheets(1).cells(I + 1, 7).value = LV.Items(I - 1).SubItems(6).Text
            ExcelAppL.workbooks(1).worksheets(1).cells(I + 1, 8).value = LV.Items(I - 1).SubItems(7).Text
            ExcelAppL.workbooks(1).worksheets(1).cells(I + 1, 9).value = LV.Items(I - 1).SubItems(8).Text
            ExcelAppL.workbooks(1).worksheets(1).cells(I + 1, 10).value = LV.Items(I - 1).SubItems(9).Text
            ExcelAppL.workbooks(1).worksheets(1).cells(I + 1, 11).value = LV.Items(I - 1).SubItems(10).Text
        Next

        Try
            ' With alerts off, SaveAs overwrites an existing file without prompting.
            ExcelAppL.DisplayAlerts = 0
            ExcelBookL.SaveAs(FileName, If(LCase(FileName).EndsWith(".xls"), 56, 51)) ' 56: .xls, 51: .xlsx
        Catch ex As Exception
            ErrorLogWrite(ex)
            Throw
        Finally
            ExcelAppL.Workbooks.Close()
            ExcelAppL.quit()
            ExcelAppL.DisplayAlerts = 1
            ExcelAppL = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Opens FormWriteOff for the first selected row and hides this form. The caption uses
    ''' FormBForAdvancedView, set by LV_SelectedIndexChanged, and the rest date of the row's
    ''' archived file. Button4 is enabled only when that row has a mark count.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click

        If Not OfflineMode Then
            If LV.SelectedIndices.Count = 0 Then Exit Sub
            If LV.SelectedIndices(0) = -1 Then Exit Sub
            Dim FormBPath As String = Nothing
            FormBPath = PathCon("db\Archived FormB\" + RSA + "\") + LV.Items(LV.SelectedIndices(0)).SubItems(7).Text + ".xml"
            FormWriteOff.Text = "Списание с Третьего регистра (" + LV.Items(LV.SelectedIndices(0)).SubItems(1).Text + ") по справке " + FormBForAdvancedView + " - " + GetRestDate(FormBPath)
            FormWriteOff.Show(Me)
            Me.Hide()
        Else
            MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны. Перезапустите программу и подключитесь к УТМ в режиме ""Онлайн""",
                            "Внимание!",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Polls for the reply awaited in WaitAnswerGUID. Any matching url element ends the wait, but
    ''' only a Ticket reply contributes text, so a matching reply of another type ends it with an
    ''' empty message box.
    ''' </summary>
    Private Sub TmrAnswer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrAnswer.Tick
        Dim DOC As New XmlDocument
        Dim IsAnswerFound As Boolean = False
        Dim Reply_Comm As String = ""
        Dim tagComments As String = ""
        Dim tagOperationComm As String = ""

        Try
            DOC.Load(LocalHost & "/opt/out")
            Dim RSTNodes As XmlNodeList = DOC.GetElementsByTagName("url")
            For i = 0 To RSTNodes.Count - 1
                If RSTNodes.Item(i).Attributes.Count = 1 Then
                    If RSTNodes.Item(i).Attributes.Item(0).Name = "replyId" Then
                        If RSTNodes.Item(i).Attributes.Item(0).Value = WaitAnswerGUID Then
                            IsAnswerFound = True
                            Dim NewDoc As New XmlDocument
                            If Get_XMLType(RSTNodes.Item(i).InnerText) = "ns:Ticket" Then
                                tagComments = GetAtrib_Single(RSTNodes.Item(i).InnerText, "tc:Comments")
                                tagOperationComm = GetAtrib_Single(RSTNodes.Item(i).InnerText, "tc:OperationComment")
                                If tagComments <> "" Then Reply_Comm = Reply_Comm & tagComments & vbNewLine & vbNewLine
                                If tagOperationComm <> "" Then Reply_Comm = Reply_Comm & tagOperationComm & vbNewLine & vbNewLine

                                If tagComments = "" And tagOperationComm = "" Then Reply_Comm = Reply_Comm & "Незвестный результат по ссылке " & RSTNodes.Item(i).InnerText & vbNewLine & vbNewLine
                                SetStatus()
                            End If
                        End If

                        tagComments = ""
                        tagOperationComm = ""
                    End If
                End If
            Next

            If IsAnswerFound Then

                WaitAnswerGUID = ""
                TmrAnswer.Stop()
                TmrAnswer.Enabled = False
                MsgBox(Reply_Comm)
                Dim CheckErrorType As String = "Запрещено передавать в торговый зал помарочные и экспортные партии продукции"
                ' The forbidden-transfer case is recognised by the message's fixed prefix. The
                ' Справка Б list after its colon is parsed, and matching rows are unchecked and
                ' turned red.
                If Mid(Reply_Comm, 1, CheckErrorType.Length) = CheckErrorType Then
                    Dim CountRemoved As Integer = 0
                    Dim ListForbiddenFormB As String() = getArrayForbiddenToTransferFormB(Reply_Comm)
                    If MessageBox.Show("Найдены позиции запрещёные к передаче в торговый зал. Снять отметки с этих позиций?", "Внимание", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.Yes Then
                        ' Every row whose column 7 equals any list entry is unchecked and coloured
                        ' red. CountRemoved counts matches, so a value listed twice counts twice
                        ' for one row.
                        For i = 0 To LV.Items.Count - 1
                            Dim FormBLiveRequest As String = LV.Items(i).SubItems(7).Text
                            For Each r As String In ListForbiddenFormB
                                If FormBLiveRequest = r Then
                                    LV.Items(i).ForeColor = Color.Red
                                    LV.Items(i).Checked = False
                                    CountRemoved = CountRemoved + 1
                                End If
                            Next
                        Next
                        MessageBox.Show("Готово. " & vbNewLine & "Найдено: " + CountRemoved.ToString)
                    End If
                End If

                FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\WaitTo.txt")
                Button4.Text = DefTextButton4
                Button4.ForeColor = Color.Black
                WaitAnswerGUID = ""
                TmrAnswer.Stop()
                TmrAnswer.Enabled = False
                SetStatus()
            End If
        Catch ex As SystemException
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a manual mark request for the first selected row, or offers to cancel the pending one
    ''' when WaitRestBCode.txt exists. Both branches need a selection and first show the ten-minute
    ''' confirmation. The whole click is refused while an automatic run is active.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If Not OfflineMode Then

            If Not Button7_Enabled Then
                ' A nonzero count converts to True; with nothing selected, the click does nothing.
                If LV.SelectedIndices.Count Then
                    If MsgBox("Запрос марок разрешен ЕГАИС раз в 10 минут", MsgBoxStyle.OkCancel, "Выполнить запрос?") = MsgBoxResult.Ok Then

                        ' Column 7 is the Справка Б, and that is what QueryRestBCode receives,
                        ' whatever the variable is called.
                        Dim AlcoCode As String = LV.Items(LV.SelectedIndices(0)).SubItems(7).Text

                        If Not FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitRestBCode.txt") Then

                            Try
                                SetStatus("Обработка запроса...")

                                Dim ret = QueryRestBCode(LocalHost, AlcoCode)

                                If ret = "" Or Mid(ret, 1, 5) = "error" Then
                                    MsgBox(ret)
                                    Button1.Enabled = True
                                    tmrMark.Stop()
                                    SetStatus()
                                    LoadOst()
                                Else
                                    WaitMarkAnswerGUID = ret
                                    ' The request time is stored alongside the ID, so both the
                                    ' pending wait and the ten-minute countdown survive a restart;
                                    ' Timer1 re-reads it on every tick.
                                    FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\WaitRestBCode.txt", WaitMarkAnswerGUID, False)
                                    Button1.Enabled = False
                                    ' Timer1 puts the countdown on Button1's caption while tmrMark
                                    ' polls for the reply.
                                    Timer1.Start()
                                    tmrMark.Start()
                                    FileIO.FileSystem.WriteAllText(GlobalRSAFolder + "\LastRequestTimeFormB.txt", DateTime.Now, False)
                                    SetStatus("Ожидание марок по продукции...")
                                End If

                            Catch ex As Exception
                                ErrorLogWrite(ex)
                            End Try

                        Else
                            ' Reachable after Timer1 re-enables Button1 at the end of the ten
                            ' minutes while the reply is still missing, or for a wait restored at
                            ' load.
                            If MsgBox(strCancelAndNewRequestWarning,
                                      MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, "Внимание!") = MsgBoxResult.Yes Then
                                tmrMark.Stop()
                                tmrMark.Enabled = False
                                WaitMarkAnswerGUID = ""
                                Button1.Enabled = True

                                If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitRestBCode.txt") Then
                                    FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\WaitRestBCode.txt")
                                End If
                                Button1.Text = DefTextButton1
                                Button1.ForeColor = Color.Black
                                SetStatus()
                                Exit Sub
                            End If
                        End If

                    End If

                End If
            Else
                MessageBox.Show("Запущен автозапрос получения марок. Отключите его или дождитесь завершения")
                Exit Sub
            End If
        Else
            MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны. Перезапустите программу и подключитесь к УТМ в режиме ""Онлайн""",
                "Внимание!",
                MessageBoxButtons.OK,
                MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Exports LV to .xlsx or .xls when GetExcelVersion reports an installed Excel. The default
    ''' file name comes from the current caption, and the extension chosen in the dialog selects the
    ''' save format in SaveExcelFile.
    ''' </summary>
    Private Sub MicrosoftOfficeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MicrosoftOfficeToolStripMenuItem.Click

        Try
            Dim ExcelV As String = GetExcelVersion()

            If ExcelV <> "" Then
                Dim sfd As New SaveFileDialog
                sfd.Filter = "Файл Excel (*.xlsx)|*.xlsx|Файл Excel (*.xls)|*.xls"
                sfd.Title = "Сохранить как файл Microsoft Excel "
                sfd.FileName = ToAcceptedFileName(Me.Text)

                If sfd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    If sfd.FileName <> "" Then
                        SaveExcelFile(sfd.FileName)
                        MsgBox("Выгрузка завершена")
                        ' Resets the caption, which SaveExcelFile left showing the last progress
                        ' message.
                        SetStatus()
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

    ''' <summary>
    ''' Same flow for .ods. Finding either LibreOffice or OpenOffice is enough, and the writing is
    ''' delegated to SaveFreeOffice.
    ''' </summary>
    Private Sub OpenOfficeLibreOfficeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenOfficeLibreOfficeToolStripMenuItem.Click

        Try
            If GetLibreOfficeVersion() <> "" Or GetOpenOfficeVersion() <> "" Then
                Dim sfd As New SaveFileDialog
                sfd.Filter = "Файл OpenDocument Spreadsheet|*.ods"
                sfd.Title = "Сохранить как файл OpenOffice/LibreOffice "
                sfd.FileName = ToAcceptedFileName(Me.Text)

                If sfd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    If sfd.FileName <> "" Then
                        SaveFreeOffice(sfd.FileName)
                        MsgBox("Выгрузка завершена")
                        SetStatus()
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
    ''' Sorting is refused while an automatic run is active.
    ''' </summary>
    Private Sub LV_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles LV.ColumnClick
        If Button7_Enabled Then
            Exit Sub
        End If
        Try

            ' Если был задан пользовательский порядок сортировки, 
            ' а пользователь кликнул по другой колонке, сортируем список по возрастанию
            If e.Column <> sortColumn Then
                sortColumn = e.Column
                LV.Sorting = SortOrder.Ascending
            Else
                If LV.Sorting = System.Windows.Forms.SortOrder.Ascending Then
                    LV.Sorting = SortOrder.Descending
                Else
                    LV.Sorting = SortOrder.Ascending
                End If
            End If
            ' Запускаем сортировку
            LV.ListViewItemSorter = New ListViewItemComparer(e.Column, LV.Sorting)
        Catch ex As Exception

            ErrorLogWrite(ex)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Extracts the Справка Б list from a rejection message: the text between the first and second
    ''' colon is split on commas and each piece trimmed. For "...: A1, B2," the pieces are "A1", "
    ''' B2" and "", and the result is {"A1", "B2"}. A message without a colon makes the index 1
    ''' lookup throw.
    ''' </summary>
    Public Function getArrayForbiddenToTransferFormB(ByVal ListForbiddenFormB As String) As String()
        Dim AllProductString As String = (ListForbiddenFormB.Split(":")(1).Trim)
        Dim Array_AllProductString As String() = AllProductString.Split(",")
        Dim arrIn As String() = {""}
        For i = 0 To Array_AllProductString.Count - 1
            If Array_AllProductString(i) <> "" Then
                ' ReDim Preserve grows the array up to index i, so positions follow the split
                ' pieces. An empty piece between two entries leaves a Nothing slot; a trailing
                ' one, as in the example, leaves none.
                ReDim Preserve arrIn(i)
                arrIn(i) = Array_AllProductString(i).Trim
            End If
        Next
        Return arrIn
    End Function

    ''' <summary>
    ''' Finds the clicked column by summing column widths from the left until the click's x falls
    ''' inside one. With widths 50, 400, 60 and x = 470, the running start goes 0, 50, 450 and
    ''' column 2 is found. A click past the last column leaves i one past the last index. A right
    ''' click then opens ContextMenuStrip2 at the pointer.
    ''' </summary>
    Private Sub LV_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LV.MouseClick
        Dim s As Integer = 0
        Dim i As Integer = 0
        For i = 0 To LV.Items(LV.FocusedItem.Index).SubItems.Count - 1
            If e.X > s And e.X < LV.Columns(i).Width + s Then
                Exit For
            End If
            s = s + LV.Columns(i).Width
        Next

        FocusedColumn = i

        If e.Button = MouseButtons.Right Then
            ContextMenuStrip2.Show(LV, New Point(e.X, e.Y))
        End If
    End Sub

    ''' <summary>
    ''' Copies the FocusedColumn cell of every selected row, one per line. The clipboard is set
    ''' inside the loop with the growing text, so it ends up holding all rows. With no selection the
    ''' clipboard is untouched, and an invalid column index is reported in a message box.
    ''' </summary>
    Private Sub КопироватьТекстЯчейкиToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles КопироватьТекстЯчейкиToolStripMenuItem.Click
        Dim CellStr As String = ""
        Try
            For I As Integer = 0 To LV.SelectedItems.Count - 1
                CellStr &= LV.Items(LV.SelectedIndices(I)).SubItems(FocusedColumn).Text & vbNewLine
                Clipboard.SetText(CellStr)
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибка копирования ячейки!")
        End Try
    End Sub

    ''' <summary>
    ''' Copies each selected row as "caption: value" lines, one block per row followed by a blank
    ''' line. It starts at column 1, so the number or checkbox column is left out.
    ''' </summary>
    Private Sub КопироватьТекстСтрокиToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles КопироватьТекстСтрокиToolStripMenuItem.Click
        Dim StringText As String = ""
        For I As Integer = 0 To LV.SelectedItems.Count - 1
            For II As Integer = 1 To LV.SelectedItems(I).SubItems.Count - 1
                StringText &= LV.Columns(II).Text & ": " & LV.Items(LV.SelectedIndices(I)).SubItems(II).Text & vbNewLine
            Next
            StringText = StringText + vbNewLine
        Next

        Clipboard.SetText(StringText)
    End Sub

    ''' <summary>
    ''' Polls for the manual mark reply. A Ticket reply yields its comments. A ns:ReplyRestBCode
    ''' reply is stored as the archived file for the Справка Б named in rst:Inform2RegId, replacing
    ''' any older one. Its message reports how many marks the first rst:MarkInfo holds for the
    ''' matching row.
    ''' </summary>
    Private Sub TmrMark_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrMark.Tick
        Dim DOC As New XmlDocument
        Dim IsAnswerFound As Boolean = False
        Dim Reply_Comm As String = ""
        Dim tagComments As String = ""
        Dim tagOperationComm As String = ""

        Try
            DOC.Load(LocalHost & "/opt/out")
            Dim RSTNodes As XmlNodeList = DOC.GetElementsByTagName("url")
            For i = 0 To RSTNodes.Count - 1
                If RSTNodes.Item(i).Attributes.Count = 1 Then
                    If RSTNodes.Item(i).Attributes.Item(0).Name = "replyId" Then
                        If RSTNodes.Item(i).Attributes.Item(0).Value = WaitMarkAnswerGUID Then
                            IsAnswerFound = True
                            Dim NewDoc As New XmlDocument
                            If Get_XMLType(RSTNodes.Item(i).InnerText) = "ns:Ticket" Then

                                tagComments = GetAtrib_Single(RSTNodes.Item(i).InnerText, "tc:Comments")
                                tagOperationComm = GetAtrib_Single(RSTNodes.Item(i).InnerText, "tc:OperationComment")
                                If tagComments <> "" Then Reply_Comm = Reply_Comm & tagComments & vbNewLine & vbNewLine
                                If tagOperationComm <> "" Then Reply_Comm = Reply_Comm & tagOperationComm & vbNewLine & vbNewLine

                                If tagComments = "" And tagOperationComm = "" Then Reply_Comm = Reply_Comm & "Незвестный результат по ссылке " & RSTNodes.Item(i).InnerText & vbNewLine & vbNewLine
                                SetStatus()
                            End If
                            If Get_XMLType(RSTNodes.Item(i).InnerText) = "ns:ReplyRestBCode" Then
                                If Not FileIO.FileSystem.DirectoryExists("db\Archived FormB\" + RSA) Then
                                    FileIO.FileSystem.CreateDirectory("db\Archived FormB\" + RSA)
                                End If
                                ' In Visual Basic a string compared with Nothing counts as equal
                                ' when it is empty, so the amc test below is true only for a
                                ' non-empty ce:amc value.
                                Dim amc As String = GetAtrib_Single(RSTNodes.Item(i).InnerText, "ce:amc")
                                Dim fileFormB As String = GetAtrib_Single(RSTNodes.Item(i).InnerText, "rst:Inform2RegId")
                                Dim DocMarks As New XmlDocument
                                DocMarks.Load(RSTNodes.Item(i).InnerText)
                                Dim Path_FormB As String = PathCon("db\Archived FormB\" + RSA + "\" + fileFormB + ".xml")
                                If FileIO.FileSystem.FileExists(Path_FormB) Then
                                    FileIO.FileSystem.DeleteFile(Path_FormB)
                                End If

                                DocMarks.Save(Path_FormB)
                                Dim MarksCount As Integer = 0
                                ' Recolours all rows and refreshes their date and count columns
                                ' from the archive before the message is built.
                                ColorFormB()

                                ' Looks for the row whose column 7 equals the returned Справка Б.
                                ' If none matches, Reply_Comm keeps its earlier value and may stay
                                ' empty, in which case no message is shown.
                                For ii = 0 To LV.Items.Count - 1
                                    If LV.Items(ii).SubItems(7).Text = fileFormB Then
                                        If amc <> Nothing Then
                                            MarksCount = DocMarks.GetElementsByTagName("rst:MarkInfo").Item(0).ChildNodes.Count
                                            Reply_Comm = "По продукции №" _
                                                + LV.Items(ii).SubItems(0).Text _
                                                + vbNewLine + vbNewLine _
                                                + LV.Items(ii).SubItems(1).Text _
                                                + " (" + LV.Items(ii).SubItems(7).Text + ")" _
                                                + vbNewLine + vbNewLine _
                                                + "найдено марок:  " _
                                                & MarksCount & " шт."
                                            IsAnswerFound = True
                                            Exit For
                                        Else
                                            Reply_Comm = "По продукции №" _
                                            + LV.Items(ii).SubItems(0).Text _
                                            + vbNewLine _
                                            + vbNewLine _
                                            + LV.Items(ii).SubItems(1).Text _
                                            + " (" _
                                            + LV.Items(ii).SubItems(7).Text _
                                            + ")" _
                                            + vbNewLine _
                                            + vbNewLine _
                                            + "марок не обнаружено"
                                            IsAnswerFound = True
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        tagComments = ""
                        tagOperationComm = ""
                    End If
                End If
            Next

            If IsAnswerFound Then
                tmrMark.Stop()
                tmrMark.Enabled = False
                If Reply_Comm <> "" Then
                    MsgBox(Reply_Comm)
                End If

                ' Deleting the persisted ID keeps the wait from being resumed. Button1's caption
                ' is restored here, but Timer1 may still be counting and keeps overwriting it
                ' until the ten minutes pass.
                FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\WaitRestBCode.txt")
                Button1.Text = DefTextButton1
                Button1.ForeColor = Color.Black
                WaitMarkAnswerGUID = ""
                SetStatus()
            End If
        Catch ex As SystemException
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Counts down the ten-minute spacing after a mark request. When more than ten minutes have
    ''' passed since the stored request time, Button1 is re-enabled and the timer stops. Otherwise
    ''' Button1 is disabled and its caption shows the last five characters of the remaining time;
    ''' for example, a request at 12:00:00 and a tick at 12:03:30 leave 00:06:30, shown as "06:30".
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            If FileIO.FileSystem.FileExists(GlobalRSAFolder + "\LastRequestTimeFormB.txt") Then

                ' The stored text is converted to DateTime by Visual Basic's string-to-date rules.
                ' Text that does not parse throws, and the catch stops the timer.
                LastRequest = FileIO.FileSystem.ReadAllText(GlobalRSAFolder + "\LastRequestTimeFormB.txt")
            Else
                LastRequest = DateTime.MinValue
            End If

            Dim timenow As TimeSpan = New TimeSpan
            ' Passing the current time through ToString and ParseExact drops fractions of a
            ' second. It requires the default format to be exactly "dd.MM.yyyy H:mm:ss"; any other
            ' format throws, and the catch stops the timer.
            timenow = DateTime.ParseExact(DateTime.Now.ToString, "dd.MM.yyyy H:mm:ss", Nothing) - LastRequest
            Dim forSet As TimeSpan = New TimeSpan
            forSet = dectime - timenow

            If timenow > dectime Then

                Button1.Enabled = True
                Timer1.Enabled = False

            Else
                Button1.Enabled = False
                Button1.Text = Strings.Right(forSet.ToString, 5)

            End If

            ' Once the ten minutes are over, whichever tick comes first restores Button1's default
            ' caption. Within this method, only this branch restores it.
            If forSet <= TimeSpan.Zero Then
                Button1.Enabled = True
                Timer1.Enabled = False
                Button1.Text = DefTextButton1

            End If

        Catch ex As Exception
            Timer1.Enabled = False
            Timer1.Stop()
            ErrorLogWrite(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Walks all rows and looks up each row's archived Справка Б file by its column 7 value. When
    ''' the file exists, column 9 gets its rest date. A file with rst:MarkInfo puts that element's
    ''' child count in column 10 and turns the row green; one without turns it blue. Rows without a
    ''' file are left as they are, and the column indexes follow LoadOst's layout.
    ''' </summary>
    Sub ColorFormB()
        Dim formBFolderPath As String = PathCon("db\Archived FormB\" + RSA + "\")
        Dim formB As String = ""
        Dim path_formB As String = ""
        ' One XmlDocument is reused; each Load replaces its previous content.
        Dim DocMarks As New XmlDocument
        For I = 0 To LV.Items.Count - 1
            formB = LV.Items(I).SubItems(7).Text
            path_formB = formBFolderPath + formB + ".xml"
            If FileIO.FileSystem.FileExists(path_formB) Then
                If FileIO.FileSystem.FileExists(path_formB) Then
                    LV.Items(I).SubItems(9).Text = GetRestDate(path_formB)
                    DocMarks.Load(path_formB)
                    Dim xmlNodes As XmlNodeList = DocMarks.GetElementsByTagName("rst:MarkInfo")
                    If xmlNodes.Count <> 0 Then
                        Dim MarksCount = xmlNodes.Item(0).ChildNodes.Count
                        LV.Items(I).SubItems(10).Text = MarksCount
                        LV.Items(I).ForeColor = Color.Green

                    Else
                        LV.Items(I).ForeColor = Color.Blue
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens FormMarks modally for the first selected row, but only when its archived file exists
    ''' and contains rst:MarkInfo; otherwise nothing happens. The mouse arguments are never read,
    ''' which lets Button5 and the Enter key reuse this handler.
    ''' </summary>
    Private Sub LV_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LV.MouseDoubleClick
        Dim FormBPath As String = Nothing
        If LV.SelectedIndices.Count = 0 Then Exit Sub
        If LV.SelectedIndices(0) = -1 Then Exit Sub
        FormBPath = PathCon("db\Archived FormB\" + RSA + "\") + LV.Items(LV.SelectedIndices(0)).SubItems(7).Text + ".xml"
        If FileIO.FileSystem.FileExists(FormBPath) Then
            Dim DocMarks As New XmlDocument
            DocMarks.Load(FormBPath)
            Dim xmlNodes As XmlNodeList = DocMarks.GetElementsByTagName("rst:MarkInfo")
            If xmlNodes.Count <> 0 Then
                FormMarks.Text = "Акцизные марки (" + LV.Items(LV.SelectedIndices(0)).SubItems(1).Text + ") по справке " + FormBForAdvancedView + " - " + GetRestDate(FormBPath)
                FormMarks.ShowDialog()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Publishes the selected row's Справка Б in FormBForAdvancedView for the follow-up forms'
    ''' captions. Button4 and Button5 are enabled only when column 10 (Марок) is filled, which
    ''' ColorFormB does only for archived files that contain marks.
    ''' </summary>
    Private Sub LV_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LV.SelectedIndexChanged
        Try
            If LV.SelectedItems.Count = 0 Then
            Else
                FormBForAdvancedView = LV.Items(LV.SelectedIndices(0)).SubItems(7).Text
                If LV.Items(LV.SelectedIndices(0)).SubItems(10).Text <> "" Then
                    Button4.Enabled = True
                    Button5.Enabled = True
                Else

                    Button4.Enabled = False
                    Button5.Enabled = False
                End If
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to the double-click handler, which does not read the mouse arguments.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        Dim args As MouseEventArgs =
        New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)
        LV_MouseDoubleClick(Me, args)
    End Sub

    ''' <summary>
    ''' Pressing Enter on a selected row acts like a double-click.
    ''' </summary>
    Private Sub LV_KeyDown(sender As Object, e As KeyEventArgs) Handles LV.KeyDown
        Try
            If e.KeyData = Keys.Enter Then
                If LV.SelectedIndices.Count = 0 Then Exit Sub
                If LV.SelectedIndices(0) = -1 Then Exit Sub
                Dim args As MouseEventArgs =
             New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)
                LV_MouseDoubleClick(Me, args)
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens FormFixMark for the first selected row and hides this form. The caption includes the
    ''' rest date only when the archived Справка Б file exists.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click

        If Not OfflineMode Then
            If LV.SelectedIndices.Count = 0 Then Exit Sub
            If LV.SelectedIndices(0) = -1 Then Exit Sub
            Dim FormBPath As String = Nothing
            FormBPath = PathCon("db\Archived FormB\" + RSA + "\") + LV.Items(LV.SelectedIndices(0)).SubItems(7).Text + ".xml"
            If FileIO.FileSystem.FileExists(FormBPath) Then
                FormFixMark.Text = "Фиксация марок (" + LV.Items(LV.SelectedIndices(0)).SubItems(1).Text + ") по справке " + FormBForAdvancedView + " - " + GetRestDate(FormBPath)
            Else
                FormFixMark.Text = "Фиксация марок (" + LV.Items(LV.SelectedIndices(0)).SubItems(1).Text + ") по справке " + FormBForAdvancedView
            End If


            FormFixMark.Show(Me)
            Me.Hide()
        Else
            MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны. Перезапустите программу и подключитесь к УТМ в режиме ""Онлайн""",
                            "Внимание!",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Starts or stops the automatic mark run, and is refused while Timer1 is still counting down a
    ''' manual request. When tmrAutoRequestMark is idle, or only finishing a stopping run, a fresh
    ''' queue is taken and the estimated duration shown for confirmation. While a run is active, a
    ''' click offers to stop it, which only clears Button7_Enabled and lets the timer finish the
    ''' pending reply.
    ''' </summary>
    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        If Not OfflineMode Then
            If Not Timer1.Enabled Then
                If Not tmrAutoRequestMark.Enabled Then
                    ' The queue is a snapshot of the rows at this moment, in display order, so
                    ' later sorting or reloading does not change it.
                    SetListAllFormB()
                    Dim TimeForRequest As String = GetTimeForRequestEmptyMarks()
                    If MessageBox.Show("Запустить автозапрос марок? Операция займёт " & TimeForRequest, "Внимание", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                        Button7_Enabled = True
                        If Button7_Enabled Then
                            Button7.Text = "Автозапрос марок (Включено)"
                            tmrAutoRequestMark.Enabled = True
                        End If
                    End If
                Else
                    If Button7_Enabled Then
                        If MessageBox.Show("Остановить автозапрос дальнейших марок?", "Внимание", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                            Button7_Enabled = False
                        End If
                    Else
                        ' Restarting a stopping run replaces its queue with a new snapshot.
                        SetListAllFormB()
                        Dim TimeForRequest As String = GetTimeForRequestEmptyMarks()
                        If MessageBox.Show("Запустить автозапрос марок?" & vbNewLine & " Операция займёт " & TimeForRequest, "Внимание", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                            Button7_Enabled = True
                            If Button7_Enabled Then
                                Button7.Text = "Автозапрос марок (Включено)"
                                tmrAutoRequestMark.Enabled = True
                            End If
                        End If

                    End If
                End If
            Else
                MessageBox.Show("Запущен другой запрос получения марок. Дождитесь его завершения и повторите попытку")
                Exit Sub
            End If
        Else
            MessageBox.Show("В режиме ""Оффлайн"" запросы невозможны. Перезапустите программу и подключитесь к УТМ в режиме ""Онлайн""",
                            "Внимание!",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Maps the row number in column 0, converted to Integer, to the Справка Б for rows whose
    ''' column 9 date is empty and whose product code IsLowAlcoProduction does not exclude. Two rows
    ''' with the same number make Add throw, and non-numeric number text fails the conversion.
    ''' </summary>
    Private Function GetListEmptyMarks() As Dictionary(Of Integer, String)
        Dim EmptyMarks As New Dictionary(Of Integer, String)
        Dim listLength As Integer = LV.Items.Count
        Dim cntryfor As Integer = 0
        For z = 0 To listLength - 1
            Dim obj As System.Windows.Forms.ListViewItem.ListViewSubItemCollection = LV.Items(z).SubItems
            If obj(9).Text = "" And IsLowAlcoProduction(obj(8).Text) = False Then
                EmptyMarks.Add(obj(0).Text, obj(7).Text)
                cntryfor = cntryfor + 1
            End If
        Next

        Return EmptyMarks
    End Function

    ''' <summary>
    ''' Returns the shared queue itself, not a copy, so callers see and change the same list.
    ''' </summary>
    Private Function GetListAllFormB() As List(Of String)
        Return ListAllFormB
    End Function

    ''' <summary>
    ''' Unlike GetListEmptyMarks, it includes rows that already have mark data; only the product
    ''' codes excluded by IsLowAlcoProduction are left out.
    ''' </summary>
    Private Sub SetListAllFormB()

        Dim Emt_Mks As New List(Of String)

        For z = 0 To LV.Items.Count - 1
            Dim obj As System.Windows.Forms.ListViewItem.ListViewSubItemCollection = LV.Items(z).SubItems
            If IsLowAlcoProduction(obj(8).Text) = False Then
                Emt_Mks.Add(obj(7).Text)
            End If
        Next

        ListAllFormB = Emt_Mks
    End Sub

    ''' <summary>
    ''' Drops the head once its reply is handled; the exception from an empty or unset queue is
    ''' ignored.
    ''' </summary>
    Private Sub DelFrom_ListAllFormB()
        Try
            ListAllFormB.RemoveAt(0)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' True only for the six listed product codes, compared as exact strings; those rows are left
    ''' out of the automatic queue.
    ''' </summary>
    Private Function IsLowAlcoProduction(ProductCode As String) As Boolean
        Dim res As Boolean = False
        Select Case ProductCode
            Case "260"
                res = True
            Case "261"
                res = True
            Case "262"
                res = True
            Case "500"
                res = True
            Case "510"
                res = True
            Case "520"
                res = True
            Case Else
                res = False
        End Select
        Return res
    End Function

    ''' <summary>
    ''' Estimates the automatic run at 601 seconds per queued item, just over the ten-minute
    ''' spacing. For 7 items, 4207 s is 1 h 10 min 7 s, giving "1 ч 10 мин "; seconds are dropped.
    ''' An empty queue, or one under a minute, gives an empty string, and an unset queue throws.
    ''' </summary>
    Private Function GetTimeForRequestEmptyMarks() As String
        Dim outstr As String = ""
        Dim ts As TimeSpan = TimeSpan.FromSeconds(Double.Parse(GetListAllFormB().Count) * 601)
        If ts.Days <> 0 Then outstr = ts.Days & " д "
        If ts.Hours <> 0 Then outstr = outstr & ts.Hours & " ч "
        If ts.Minutes <> 0 Then outstr = outstr & ts.Minutes & " мин "
        Return outstr
    End Function

    ''' <summary>
    ''' Drives the automatic run, calling AutoRequest on every tick while it is enabled. After a
    ''' stop request the caption shows the run finishing and AutoRequest keeps polling until
    ''' LastReplyIsReceived. Then the caption is restored, Button1 is re-enabled unless the
    ''' ten-minute window is still open, and the timer turns itself off.
    ''' </summary>
    Private Sub tmrAutoRequestMark_Tick(sender As Object, e As EventArgs) Handles tmrAutoRequestMark.Tick
        If Button7_Enabled Then
            AutoRequest()
        Else
            Button7.Text = "Автозапрос марок (Завершается...)"
            If LastReplyIsReceived Then
                Button7.Text = "Автозапрос марок"
                If Not Timer10MinCalc.Enabled Then
                    Button1.Enabled = True
                End If

                SetStatus()
                tmrAutoRequestMark.Enabled = False
            Else
                AutoRequest()

            End If
        End If


    End Sub

    ''' <summary>
    ''' One step of the automatic mark request for the head of ListAllFormB. The cycle is: send a
    ''' query, start Timer10MinCalc, poll for the reply until it comes, and send the next query
    ''' only after the window ends. Queries are therefore at least ten minutes apart.
    ''' </summary>
    Private Sub AutoRequest()
        Application.DoEvents()
        Dim listMarksFormB As List(Of String) = GetListAllFormB()
        If listMarksFormB.Count <> 0 Then
            ' The value is a Справка Б from column 7. The head is removed only in
            ' IsMarkRequestReceived, after a reply for it has been found.
            Dim FormB As String = listMarksFormB.Item(0)
            ' A new query goes out only when the ten-minute window is closed and no automatic
            ' reply is pending on disk.
            If Not Timer10MinCalc.Enabled Then
                If Not FileIO.FileSystem.FileExists(GlobalRSAFolder & "\WaitRestBCode_AUTOMATED.txt") Then
                    Try
                        SetStatus("Автозапрос марок: Обработка запроса...")
                        ' Cleared before sending, so a stop request waits for this query's reply.
                        LastReplyIsReceived = False
                        Dim ret = QueryRestBCode(LocalHost, FormB)
                        If ret = "" Or Mid(ret, 1, 5) = "error" Then
                            ' A failed send stops the run at once and counts as answered, so the
                            ' next tick completes the stop path.
                            Button7_Enabled = False
                            LastReplyIsReceived = True
                            MsgBox(ret)
                            SetStatus(ret)
                            LoadOst()
                        Else
                            WaitMarkAnswerGUID_AUTOMATED = ret
                            ' Persisting the ID lets the load handler and the polling branch below
                            ' pick the wait up again.
                            FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\WaitRestBCode_AUTOMATED.txt", WaitMarkAnswerGUID_AUTOMATED, False)
                            Button1.Enabled = False
                            Timer10MinCalc.Start()
                            FileIO.FileSystem.WriteAllText(GlobalRSAFolder + "\LastRequestTimeFormB.txt", DateTime.Now, False)
                        End If
                    Catch ex As Exception
                        ErrorLogWrite(ex)
                    End Try
                Else
                    ' A reply that comes after the window, or after the form was reopened, is
                    ' still looked for.
                    LastReplyIsReceived = IsMarkRequestReceived()
                End If
            Else
                ' Inside the window, polling continues until the reply is found; after that, ticks
                ' do nothing until Timer10MinCalc turns off.
                If Not LastReplyIsReceived Then
                    LastReplyIsReceived = IsMarkRequestReceived()
                    Exit Sub
                End If
            End If
        Else
            ' An empty queue ends the run; the next tick finishes it through the stop path of
            ' tmrAutoRequestMark_Tick.
            Button7_Enabled = False
            LastReplyIsReceived = True
            SetStatus("Автозапрос марок: Выполнено")
        End If
    End Sub

    ''' <summary>
    ''' Polls for the reply to WaitMarkAnswerGUID_AUTOMATED and returns True only when a matching
    ''' url element is found. A ns:ReplyRestBCode reply replaces the archived file for its Справка Б
    ''' and recolours the rows. A Ticket reply only yields text for the one-time error box. Either
    ''' way the queue head is removed, so a refused item is not retried, and load or parse errors
    ''' are logged and give False.
    ''' </summary>
    Private Function IsMarkRequestReceived() As Boolean
        Dim OutRes As Boolean = False
        Try
            Dim DOC As New XmlDocument
            Dim IsAnswerFound As Boolean = False
            Dim Reply_Comm As String = ""
            Dim tagComments As String = ""
            Dim tagOperationComm As String = ""
            Try
                DOC.Load(LocalHost & "/opt/out")

                Dim RSTNodes As XmlNodeList = DOC.GetElementsByTagName("url")
                For i = 0 To RSTNodes.Count - 1

                    ' DoEvents keeps the form responsive while a long reply list is scanned.
                    Application.DoEvents()
                    If RSTNodes.Item(i).Attributes.Count = 1 Then
                        If RSTNodes.Item(i).Attributes.Item(0).Name = "replyId" Then
                            If RSTNodes.Item(i).Attributes.Item(0).Value = WaitMarkAnswerGUID_AUTOMATED Then
                                IsAnswerFound = True
                                Dim NewDoc As New XmlDocument
                                If Get_XMLType(RSTNodes.Item(i).InnerText) = "ns:Ticket" Then

                                    tagComments = GetAtrib_Single(RSTNodes.Item(i).InnerText, "tc:Comments")
                                    tagOperationComm = GetAtrib_Single(RSTNodes.Item(i).InnerText, "tc:OperationComment")
                                    If tagComments <> "" Then Reply_Comm = Reply_Comm & tagComments & vbNewLine & vbNewLine
                                    If tagOperationComm <> "" Then Reply_Comm = Reply_Comm & tagOperationComm & vbNewLine & vbNewLine

                                    If tagComments = "" And tagOperationComm = "" Then Reply_Comm = Reply_Comm & "Незвестный результат по ссылке " & RSTNodes.Item(i).InnerText & vbNewLine & vbNewLine
                                    SetStatus()
                                End If
                                If Get_XMLType(RSTNodes.Item(i).InnerText) = "ns:ReplyRestBCode" Then
                                    If Not FileIO.FileSystem.DirectoryExists("db\Archived FormB\" + RSA) Then
                                        FileIO.FileSystem.CreateDirectory("db\Archived FormB\" + RSA)
                                    End If
                                    Dim amc As String = GetAtrib_Single(RSTNodes.Item(i).InnerText, "ce:amc")
                                    Dim fileFormB As String = GetAtrib_Single(RSTNodes.Item(i).InnerText, "rst:Inform2RegId")
                                    Dim DocMarks As New XmlDocument
                                    DocMarks.Load(RSTNodes.Item(i).InnerText)
                                    Dim Path_FormB As String = PathCon("db\Archived FormB\" + RSA + "\" + fileFormB + ".xml")
                                    If FileIO.FileSystem.FileExists(Path_FormB) Then
                                        FileIO.FileSystem.DeleteFile(Path_FormB)
                                    End If

                                    DocMarks.Save(Path_FormB)
                                    ColorFormB()

                                End If
                            End If

                            tagComments = ""
                            tagOperationComm = ""
                        End If
                    End If
                Next

                If IsAnswerFound Then
                    ' Only the first error message in the form's lifetime is shown. Later ones are
                    ' not, so the run does not halt at repeated modal boxes.
                    If Reply_Comm <> "" And IsErrorShown = False Then
                        IsErrorShown = True
                        MsgBox(Reply_Comm)
                    End If
                    Try
                        ' The file is deleted before the head is removed. If the deletion throws,
                        ' the head stays queued, yet this call still returns True.
                        FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\WaitRestBCode_AUTOMATED.txt")
                        DelFrom_ListAllFormB()
                    Catch ex As Exception

                    End Try
                    OutRes = IsAnswerFound
                    SetStatus()
                End If
            Catch ex As SystemException
                ErrorLogWrite(ex)
            End Try
        Catch ex As Exception
        End Try

        Return OutRes
    End Function

    ''' <summary>
    ''' Uses the same ten-minute arithmetic as Timer1_Tick but updates the caption instead of
    ''' Button1. The caption shows the estimated remaining run time and the countdown to the next
    ''' query, or to the stop when one was requested. The timer turns off once more than ten minutes
    ''' have passed, which lets AutoRequest send again and lets the form close.
    ''' </summary>
    Private Sub Timer10MinCalc_Tick(sender As Object, e As EventArgs) Handles Timer10MinCalc.Tick
        Try
            If FileIO.FileSystem.FileExists(GlobalRSAFolder + "\LastRequestTimeFormB.txt") Then

                LastRequest = FileIO.FileSystem.ReadAllText(GlobalRSAFolder + "\LastRequestTimeFormB.txt")
            Else
                LastRequest = DateTime.MinValue
            End If

            Dim timenow As TimeSpan = New TimeSpan
            timenow = DateTime.ParseExact(DateTime.Now.ToString, "dd.MM.yyyy H:mm:ss", Nothing) - LastRequest
            Dim forSet As TimeSpan = New TimeSpan
            forSet = dectime - timenow

            If timenow > dectime Then

                Timer10MinCalc.Enabled = False

            Else
                Dim Str1 As String = Strings.Right(forSet.ToString, 5)
                Dim Str2 As String = GetTimeForRequestEmptyMarks()
                If Button7_Enabled Then
                    SetStatus("Автозапрос марок: Осталось: " & Str2 & ". До следующего запроса: " & Str1)
                Else
                    SetStatus("Автозапрос марок: Осталось: " & Str2 & ". До остановки: " & Str1)
                End If


            End If

            ' Exact zero happens only when a tick lands on the ten-minute mark to the second,
            ' showing "00:00" first. Otherwise the check above stops the timer one tick later.
            If forSet = TimeSpan.Zero Then
                Timer10MinCalc.Enabled = False
                SetStatus()
            End If

        Catch ex As Exception
            Timer10MinCalc.Enabled = False
            Timer10MinCalc.Stop()
            ErrorLogWrite(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Closing is refused while the window after an automatic query runs, which means for up to ten
    ''' minutes after each query.
    ''' </summary>
    Private Sub FormRegister3_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Timer10MinCalc.Enabled Then
            e.Cancel = True
            MessageBox.Show("Выполняется автозапрос марок. Операция выхода отменена")
        End If
    End Sub
    ''' <summary>
    ''' Выгружает содержимое списка в файл OpenOffice/LibreOffice Calc (.ods)
    ''' </summary>
    Public Sub SaveFreeOffice(ByVal FileName As String)
        ' Passes LV as it stands, so the export reflects the current column layout and row order.
        FreeOffice.SaveListViewToOds(LV, FileName)
    End Sub

End Class
