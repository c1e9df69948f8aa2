' Lists incoming waybills that have not been accepted yet, based on a saved reply document, and
' lets the user re-request one waybill or send an acceptance act for it. Button1 sends a list
' query through QueryNATTN. Its reply id is kept in WaitQNATTN_GUID and in WaitQNATTN.txt, so
' polling can resume after a restart. TmrQNTTN and TmrAnswer poll the outbox at LocalHost/opt/out
' for a url carrying that replyId. QNATTN_Load fills the grid from the saved QueryNATTN.xml.
' Timer1 enforces a ten-minute wait after a re-request, and TmrAccepAnws_Tick matches acceptance
' replies against per-row id files.
Imports System.Xml, System.IO, System.Text, System.Collections
Public Class Form12
    Public WaitAnswer_GUID As String = ""
    Public WaitAnswerWayBillAct_GUID_txt = ""
    ''' <summary>
    ''' Reply id of the pending list query, or empty when none is awaited. TmrQNTTN_Tick and
    ''' TmrAnswer_Tick compare each url's replyId attribute with it.
    ''' </summary>
    Public WaitQNATTN_GUID As String = ""
    ''' <summary>
    ''' Persists WaitQNATTN_GUID across sessions. If this file exists at load, polling restarts; it
    ''' is deleted once an answer has been handled.
    ''' </summary>
    Public WaitQNATTN_txt = GlobalRSAFolder & "\WaitQNATTN.txt"
    ''' <summary>
    ''' Holds the WbRegID of the waybill that was last re-requested. The path is relative, so it
    ''' resolves against the process's current directory.
    ''' </summary>
    Private WaitresendDoc_file As String = "db\RSA\" & RSA & "\WaitResendDoc.txt"
    ''' <summary>
    ''' WbRegID read from WaitresendDoc_file in QNATTN_Load; the row with this id is shown as
    ''' waiting instead of ready.
    ''' </summary>
    Private WaitTTN As String = ""
    ''' <summary>
    ''' Time of the last re-request, reloaded from LastRequestTime.txt. Timer1_Tick measures the
    ''' cooldown from it.
    ''' </summary>
    Public LastRequest As Date
    Private dectime As TimeSpan = TimeSpan.Parse("00:10:00")
    ''' <summary>
    ''' Column setup must come before QNATTN_Load, because each added row fills six cells by index.
    ''' The rows must exist before the status loop below reads their ids.
    ''' </summary>
    Private Sub Form12_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' CDate parses with the current culture, which matches how Button2_Click writes Date.Now
        ' into this file.
        If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\LastRequestTime.txt") Then
            LastRequest = CDate(FileIO.FileSystem.ReadAllText(GlobalRSAFolder & "\LastRequestTime.txt"))
        End If
        ' The accept button appears only when QuickAccept is set, and it stays disabled until
        ' ListView1_SelectedIndexChanged enables it.
        If QuickAccept = True Then
            Button3.Visible = True
            Button3.Enabled = False
        Else
            Button3.Visible = False
        End If
        Button2.Enabled = False
        With ListView1
            ' Clear removes both items and columns, so the columns added below are never
            ' duplicated.
            ListView1.Clear()
            .View = View.Details
            .GridLines = True
            ' Column indexes used by every handler: 0 WbRegID, 1 number, 2 date, 3 shipper, 4
            ' request result, 5 acceptance status.
            .Columns.Add("WBRegID", 100)
            .Columns.Add("Номер накладной", 150)
            .Columns.Add("Дата отправки", 90)
            .Columns.Add("Отправитель", 100)
            .Columns.Add("Результат запроса", 110)
            .Columns.Add("Статус", 130)
            .FullRowSelect = True
        End With
        QNATTN_Load()
        Dim FileName As String = ""
        ' Restores column 5 from per-row files named after the WbRegID. <id>.txt holds a pending
        ' act reply id and <id>_ok.txt marks a confirmed waybill; the _ok check runs second, so it
        ' wins when both files exist.
        For i = 0 To ListView1.Items.Count - 1
            FileName = ListView1.Items(i).Text
            If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\" & FileName & ".txt") Then
                ListView1.Items(i).SubItems(5).Text = "Ожидание..."
            End If
            If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\" & FileName & "_ok.txt") Then
                ListView1.Items(i).SubItems(5).Text = "Подтверждена"
            End If
        Next
        ' An unfinished list query resumes only when online. The direct tick call checks the
        ' outbox immediately instead of waiting a full timer interval.
        If FileIO.FileSystem.FileExists(WaitQNATTN_txt) Then
            If OfflineMode = False Then
                WaitQNATTN_GUID = FileIO.FileSystem.ReadAllText(WaitQNATTN_txt)
                SetStatus("Ожидание непринятых накладных...")
                TmrQNTTN.Enabled = True
                Button2.Enabled = False
                Call TmrQNTTN_Tick(Me, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows msg as a suffix of the fixed caption; an empty msg restores the bare caption.
    ''' </summary>
    Private Sub SetStatus(Optional ByVal msg As String = "")
        Try
            If msg <> "" Then
                Me.Text = "Запрос накладных - " & msg
            Else
                Me.Text = "Запрос накладных"
            End If
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps 100 px of height and 200 px of width free beside the list for the buttons and labels.
    ''' </summary>
    Private Sub Form12_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ListView1.Height = Me.Height - 100
        ListView1.Width = Me.Width - 200
    End Sub

    Private Sub ListView1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.SelectedIndexChanged
        Try
            If ListView1.FocusedItem.Index <> -1 Then
                ' The caption follows column 4: loaded or waiting rows offer a re-request, ready
                ' rows offer a request, and any other value keeps the previous caption.
                If ListView1.FocusedItem.SubItems(4).Text = "Загружена" Or ListView1.FocusedItem.SubItems(4).Text = "Ожидание..." Then
                    Button2.Text = "Перезапросить"
                End If
                If ListView1.FocusedItem.SubItems(4).Text = "Готова к запросу" Then
                    Button2.Text = "Запросить"
                End If
                ' While Timer1's cooldown runs, re-requesting stays blocked even when a row is
                ' selected.
                If Timer1.Enabled Then
                    Button2.Enabled = False
                Else
                    Button2.Enabled = True
                End If
                Button3.Enabled = True
            Else
                Button2.Enabled = False
                Button3.Enabled = False
            End If
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            If OfflineMode = True Then Exit Sub
            ' The query is sent only after the user confirms, because the prompt warns it is
            ' allowed once per 12 hours.
            If MsgBox("Запрос необработанных ТТН разрешен ЕГАИС раз в 12 часов", MsgBoxStyle.OkCancel, "Выполнить?") = vbOK Then
                SetStatus("Обработка запроса...")
                Dim res As String = QueryNATTN(LocalHost)
                ' An empty result, or one starting with "error", is treated as a failure: it is
                ' shown and polling stops. Any other result is the reply id to wait for.
                If res = "" Or Mid(res, 1, 5) = "error" Then
                    MsgBox(res)
                    Button1.Enabled = True
                    TmrQNTTN.Stop()
                    SetStatus("")
                    Exit Sub
                End If
                WaitQNATTN_GUID = res
                If Not (FileIO.FileSystem.DirectoryExists("db\RSA\" & RSA)) Then
                    FileIO.FileSystem.CreateDirectory("db\RSA\" & RSA)
                End If
                ' Writing the id before starting TmrQNTTN lets Form12_Load resume the wait later.
                ' Disabling Button1 prevents a second query while one is pending.
                FileIO.FileSystem.WriteAllText(WaitQNATTN_txt, WaitQNATTN_GUID, False)
                Button1.Enabled = False
                TmrQNTTN.Start()
                SetStatus("Ожидание непринятых накладных...")
            End If
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks for a url element with exactly one attribute, named replyId, whose value equals
    ''' WaitQNATTN_GUID. A non-Ticket reply is the list itself: it is fetched, saved as
    ''' QueryNATTN.xml, shown, and the wait file is removed. A Ticket reply is handed to
    ''' TmrAnswer_Tick. With no match, the timer simply keeps polling.
    ''' </summary>
    Private Sub TmrQNTTN_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrQNTTN.Tick
        If OfflineMode = True Then Exit Sub
        Dim xmlRes As New XmlDocument
        Try
            With xmlRes
                ' With no resolver, references to external resources inside the loaded document
                ' are not fetched.
                .XmlResolver = Nothing
                .Load(LocalHost & "/opt/out")
                Dim anode As XmlNodeList = .GetElementsByTagName("url")
                For i = 0 To anode.Count - 1
                    If anode.Item(i).Attributes.Count = 1 Then
                        If (anode.Item(i).Attributes.Item(0).Name = "replyId") Then
                            If (anode.Item(i).Attributes.Item(0).Value = WaitQNATTN_GUID) Then
                                Dim atype As String = Get_XMLType(anode.Item(i).InnerText)
                                If atype <> "ns:Ticket" Then
                                    Dim xmlRes2 As New XmlDocument
                                    xmlRes2.XmlResolver = Nothing
                                    ' The url element's InnerText is the reply's address, so the
                                    ' reply is loaded straight from it.
                                    xmlRes2.Load(anode.Item(i).InnerText)
                                    xmlRes2.Save("db\RSA\" & RSA & "\QueryNATTN.xml")
                                    QNATTN_Load()
                                    TmrQNTTN.Enabled = False
                                    TmrAnswer.Stop()
                                    Button1.Enabled = True
                                    If FileIO.FileSystem.FileExists(WaitQNATTN_txt) Then FileIO.FileSystem.DeleteFile(WaitQNATTN_txt)
                                Else
                                    ' TmrAnswer is enabled and run once synchronously, so the
                                    ' ticket's message is shown now. Both timers are then stopped,
                                    ' which ends the wait.
                                    TmrAnswer.Enabled = True
                                    Call TmrAnswer_Tick(Me, e)
                                    TmrQNTTN.Enabled = False
                                    TmrAnswer.Stop()
                                    Button1.Enabled = True
                                End If
                            End If
                        End If
                    End If
                Next
            End With
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the grid only when QueryNATTN.xml exists; otherwise the grid is left unchanged.
    ''' Starting Timer1 begins the cooldown and loaded-state checks. Only the first ttn:ttnlist
    ''' element is read, and each of its children is one waybill.
    ''' </summary>
    Public Sub QNATTN_Load()
        Try
            If FileIO.FileSystem.FileExists("db\RSA\" & RSA & "\QueryNATTN.xml") Then
                Dim FileList As String = "db\Archived TTN\" & RSA & "\TTN_List.ini"
                ListView1.Items.Clear()
                Timer1.Enabled = True
                If FileIO.FileSystem.FileExists(WaitresendDoc_file) Then WaitTTN = FileIO.FileSystem.ReadAllText(WaitresendDoc_file)
                Dim xml As New XmlDocument
                xml.XmlResolver = Nothing
                Dim WbRegID, TTNNumber, TTNDate, Shipper As String
                WbRegID = ""
                TTNNumber = ""
                TTNDate = ""
                Shipper = ""
                xml.Load("db\RSA\" & RSA & "\QueryNATTN.xml")
                ' If the document has no ttn:ttnlist, node is Nothing and the next line throws.
                ' The catch then logs the error and shows it.
                Dim node As XmlNode = xml.GetElementsByTagName("ttn:ttnlist").Item(0)
                Dim qty As Integer = node.ChildNodes.Count
                SetStatus("Найдено непринятых ТТН: " & qty.ToString)
                For i = 0 To qty - 1
                    Dim ChildNodes As XmlNodeList = node.ChildNodes.Item(i).ChildNodes
                    ' A row is added only when ttn:Shipper is reached, so ttn:WbRegID,
                    ' ttn:ttnNumber and ttn:ttnDate must come before it in each entry. WbRegID,
                    ' TTNNumber and TTNDate are not reset between entries, so a missing element takes the
                    ' value from the previous entry.
                    For Each TTNchild As XmlNode In ChildNodes
                        If TTNchild.Name = "ttn:WbRegID" Then WbRegID = TTNchild.InnerText
                        If TTNchild.Name = "ttn:ttnNumber" Then TTNNumber = TTNchild.InnerText
                        If TTNchild.Name = "ttn:ttnDate" Then TTNDate = TTNchild.InnerText
                        If TTNchild.Name = "ttn:Shipper" Then
                            Shipper = TTNchild.InnerText
                            SetStatus("Найдено непринятых ТТН: " & qty.ToString)
                            Dim item As ListViewItem = ListView1.Items.Add(WbRegID)
                            item.SubItems.Add(TTNNumber)
                            ' CDate uses the current culture. An unparseable ttnDate throws, the
                            ' catch ends the fill, and the rows added so far remain.
                            item.SubItems.Add(CDate(TTNDate).ToShortDateString)
                            item.SubItems.Add(Shipper)
                            ' A non-empty value for TTNNumber in section TTNFileList of the
                            ' archive index means the waybill was already loaded. Otherwise the
                            ' row shows waiting if its WbRegID is the pending re-request, or ready
                            ' if not. Without the index file, columns 4 and 5 stay empty.
                            If FileIO.FileSystem.FileExists(FileList) Then
                                If ReadIni(FileList, "TTNFileList", TTNNumber) <> "" Then 'накладная загружена
                                    item.SubItems.Add("Загружена")
                                    item.SubItems.Add("")
                                    ' A re-requested waybill that has already arrived no longer
                                    ' needs waiting, so the pending-resend file is removed.
                                    If WbRegID = WaitTTN Then 'если была в ожидании на повторную отправку, но при этом найдена среди полученных и обработанных
                                        If FileIO.FileSystem.FileExists(WaitresendDoc_file) Then FileIO.FileSystem.DeleteFile(WaitresendDoc_file)
                                    End If
                                Else
                                    If WbRegID = WaitTTN Then
                                        item.SubItems.Add("Ожидание...")
                                        item.SubItems.Add("")
                                    Else
                                        item.SubItems.Add("Готова к запросу")
                                        item.SubItems.Add("")
                                    End If
                                End If
                            Else
                                item.SubItems.Add("")
                                item.SubItems.Add("")
                            End If
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' For each url whose replyId matches and whose reply is a Ticket, appends tc:Comments and
    ''' tc:OperationComment, each followed by a blank line. If both are empty, a fallback line
    ''' naming the url is appended. A matching url of any type sets flag. Only
    ''' SystemException-derived errors are caught here.
    ''' </summary>
    Private Sub TmrAnswer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrAnswer.Tick
        If OfflineMode = True Then Exit Sub
        Dim xmlRes As New XmlDocument
        Dim xmlRes2 As XmlDocument
        Dim flag As Boolean = False
        Dim res As String = ""
        Dim Comments As String = ""
        Dim OperationComment As String = ""
        Try
            With xmlRes
                .XmlResolver = Nothing
                .Load(LocalHost & "/opt/out")
                Dim anode As XmlNodeList = .GetElementsByTagName("url")
                For i = 0 To anode.Count - 1
                    If anode.Item(i).Attributes.Count = 1 Then
                        If (anode.Item(i).Attributes.Item(0).Name = "replyId") Then
                            If (anode.Item(i).Attributes.Item(0).Value = WaitQNATTN_GUID) Then
                                flag = True
                                xmlRes2 = New XmlDocument
                                Dim atype As String = Get_XMLType(anode.Item(i).InnerText)
                                If atype = "ns:Ticket" Then
                                    Comments = GetAtrib_Single(anode.Item(i).InnerText, "tc:Comments")
                                    OperationComment = GetAtrib_Single(anode.Item(i).InnerText, "tc:OperationComment")
                                    If Comments <> "" Then res = res & Comments & vbCrLf & vbCrLf
                                    If OperationComment <> "" Then res = res & OperationComment & vbCrLf & vbCrLf
                                    If Comments = "" And OperationComment = "" Then res = res & "Незвестный результат по ссылке " & anode.Item(i).InnerText & vbCrLf & vbCrLf
                                    SetStatus("")
                                End If
                            End If
                        End If
                    End If
                Next

                ' Once a reply has been seen, both polls stop, the collected text is shown, and
                ' the pending id and its file are cleared so the wait does not resume at the next
                ' load.
                If flag = True Then
                    TmrQNTTN.Enabled = False
                    TmrQNTTN.Stop()
                    TmrAnswer.Stop()
                    TmrAnswer.Enabled = False
                    MsgBox(res)
                    WaitQNATTN_GUID = ""
                    FileIO.FileSystem.DeleteFile(WaitQNATTN_txt)
                End If
            End With
        Catch ex As SystemException
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Re-requests the focused waybill by WbRegID through ResendTTN, using the same
    ''' empty-or-"error" failure rule as Button1. On success, saving Date.Now starts the ten-minute
    ''' cooldown, and saving the WbRegID makes QNATTN_Load keep the row marked as waiting.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Try
            If MsgBox("Перезапросить?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                If ListView1.FocusedItem.Index = -1 Then Exit Sub
                Dim res As String = ResendTTN(LocalHost, ListView1.FocusedItem.SubItems(0).Text)
                If res = "" Or Mid(res, 1, 5) = "error" Then
                    MsgBox(res)
                    Exit Sub
                Else
                    Try
                        ListView1.FocusedItem.SubItems(4).Text = "Ожидание..."
                        ' Date.Now is written as current-culture text, and Form12_Load and
                        ' Timer1_Tick parse it back with CDate.
                        FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\lastrequesttime.txt", Date.Now, False)
                        FileIO.FileSystem.WriteAllText(WaitresendDoc_file, ListView1.FocusedItem.SubItems(0).Text, False)
                    Catch ex As Exception
                        ErrorLog.ErrorLogWrite(ex)
                    End Try
                    Timer1.Enabled = True
                    Timer1.Start()
                End If
            End If
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each tick computes the time elapsed since LastRequest. Example: a request at 12:00:00 seen
    ''' at 12:03:30 gives tmspn 00:03:30 and tmsp 00:06:30, so the label shows "06:30". If
    ''' LastRequestTime.txt is missing, LastRequest is MinValue, the elapsed time is huge, and the
    ''' cooldown ends at once.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            Dim DateFormat As IFormatProvider
            If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\LastRequestTime.txt") Then
                LastRequest = CDate(FileIO.FileSystem.ReadAllText(GlobalRSAFolder & "\LastRequestTime.txt"))
            Else
                LastRequest = CDate(DateTime.MinValue)
            End If
            ' ParseExact with "dd.MM.yyyy H:mm:ss" requires the culture's default DateTime text to
            ' match that pattern. Otherwise FormatException reaches the catch, which stops Timer1.
            Dim tmspn As TimeSpan = DateTime.ParseExact(System.DateTime.Now.ToString(), "dd.MM.yyyy H:mm:ss", DateFormat) - LastRequest
            Dim tmsp As TimeSpan = dectime - tmspn
            Dim FileDocNum As String
            ' Past ten minutes, the countdown labels hide and re-requesting is enabled again.
            If tmspn > dectime Then
                Label1.Visible = False
                Label2.Visible = False
                Button2.Enabled = True
                Timer1.Enabled = False
            Else
                Label1.Visible = True
                Label2.Visible = True
                Button2.Enabled = False
                ' During the cooldown, waiting rows whose number now appears in the archive index
                ' are promoted to loaded.
                For i = 0 To ListView1.Items.Count - 1
                    Dim FileList As String = "db\Archived TTN\" & RSA & "\TTN_List.ini"
                    ' kol counts promoted rows. When it equals the row count, the query result,
                    ' cooldown time and pending-resend files are deleted and polling ends.
                    Dim kol As Integer
                    FileDocNum = ListView1.Items(i).SubItems(1).Text
                    If FileIO.FileSystem.FileExists(FileList) Then
                        If ReadIni(FileList, "TTNFileList", FileDocNum) <> "" And ListView1.Items(i).SubItems(4).Text = "Ожидание..." Then
                            ListView1.Items(i).SubItems(4).Text = "Загружена"
                            kol = kol + 1
                        End If
                        If kol = ListView1.Items.Count Then
                            SetStatus("Все накладные загружены")
                            FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\lastrequesttime.txt")
                            FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\QueryNATTN.xml")
                            FileIO.FileSystem.DeleteFile(WaitresendDoc_file)
                            Timer1.Enabled = False
                        End If
                    End If
                Next
            End If
            ' Right(…, 5) keeps the mm:ss part of the hh:mm:ss remaining time.
            Label2.Text = Microsoft.VisualBasic.Right(tmsp.ToString(), 5)
            If tmsp = TimeSpan.Zero Then
                Label1.Visible = False
                Label2.Visible = False
                Button2.Enabled = True
                Timer1.Enabled = False
            End If
        Catch ex As Exception
            Timer1.Enabled = False
            Timer1.Stop()
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends an acceptance act for the focused waybill. The act version comes from
    ''' GetWayBill_Version on LoadedTTNForAdvancedView, not from the selected row. Only "WayBill_v3"
    ''' and "WayBill_v4" send anything; any other value leaves res empty, and that is treated as an
    ''' error. On success, the reply id is saved to &lt;WbRegID&gt;.txt for TmrAccepAnws_Tick to
    ''' match.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Try
            If MsgBox("Принять накладную " & ListView1.FocusedItem.SubItems(1).Text & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                If ListView1.FocusedItem.Index = -1 Then
                    MsgBox("Не выбрана накладная!")
                    Exit Sub
                End If
                Dim cutr As String = GetWayBill_Version(LoadedTTNForAdvancedView)
                Dim res As String = ""
                If cutr = "WayBill_v3" Then
                    res = WayBillAct_v3(LocalHost, ListView1.FocusedItem.SubItems(0).Text, True)
                End If
                If cutr = "WayBill_v4" Then
                    res = WayBillAct_v4(LocalHost, ListView1.FocusedItem.SubItems(0).Text, True)
                End If
                If res = "" Or Mid(res, 1, 5) = "error" Then
                    ListView1.FocusedItem.SubItems(5).Text = "Ошибка!"
                    MsgBox(res)
                Else
                    Try
                        ListView1.FocusedItem.SubItems(5).Text = "Ожидание..."
                        FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\" & ListView1.FocusedItem.SubItems(0).Text & ".txt", res, False)
                    Catch ex As Exception
                        ErrorLog.ErrorLogWrite(ex)
                    End Try
                End If
            End If
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Compares every replyId in the outbox with the ids stored in each row's &lt;WbRegID&gt;.txt
    ''' file. A matching Ticket whose Comments begin with the fixed 36-character phrase marks the
    ''' row as already confirmed. Otherwise, the row is confirmed only when OperationComment equals
    ''' the expected text exactly; any other text is shown in column 5 and appended to
    ''' &lt;WbRegID&gt;_error.txt.
    ''' </summary>
    Private Sub TmrAccepAnws_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrAccepAnws.Tick
        If OfflineMode = True Then Exit Sub
        Dim xmlRes As New XmlDocument
        Dim xmlRes2 As XmlDocument
        Dim id As String = ""
        Dim idfile As String = ""
        Dim File As String = ""
        Dim keystr As String = ""
        Dim answer As String = ""
        Try
            With xmlRes
                .XmlResolver = Nothing
                .Load(LocalHost & "/opt/out")
                Dim anode As XmlNodeList = .GetElementsByTagName("url")
                For i = 0 To anode.Count - 1
                    If anode.Item(i).Attributes.Count = 1 Then
                        If (anode.Item(i).Attributes.Item(0).Name = "replyId") Then
                            id = anode.Item(i).Attributes.Item(0).Value
                            For j = 0 To ListView1.Items.Count - 1
                                File = ListView1.Items(j).Text
                                ' The expected confirmation text is built from column 1 and the
                                ' short date in column 2, plus a fixed midnight time, so the exact
                                ' match depends on that displayed date format.
                                answer = "Накладная №" & ListView1.Items(j).SubItems(1).Text & " от " & ListView1.Items(j).SubItems(2).Text & " 00:00:00 подтверждена"
                                If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\" & File & ".txt") Then
                                    idfile = FileIO.FileSystem.ReadAllText(GlobalRSAFolder & "\" & File & ".txt")
                                    If id = idfile Then
                                        xmlRes2 = New XmlDocument
                                        Dim atype As String = Get_XMLType(anode.Item(i).InnerText)
                                        If atype = "ns:Ticket" Then
                                            Dim Comments As String = GetAtrib_Single(anode.Item(i).InnerText, "tc:Comments")
                                            keystr = GetAtrib_Single(anode.Item(i).InnerText, "tc:OperationComment")
                                            If Mid(Comments, 1, 36) = "Вами уже высылался акт на данную ТТН" Then
                                                ListView1.Items(j).SubItems(5).Text = "Уже подтверждена"
                                                If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\" & File & ".txt") Then
                                                    If FileIO.FileSystem.FileExists(GlobalRSAFolder & "\" & File & "_ok.txt") Then
                                                        ' When _ok already exists, deleting the id file is
                                                        ' used instead of renaming onto it. Either way,
                                                        ' <id>.txt disappears, so the row is not matched
                                                        ' again on later ticks.
                                                        FileIO.FileSystem.DeleteFile(GlobalRSAFolder & "\" & File & ".txt")
                                                    Else
                                                        ' RenameFile takes only a new file name, so the
                                                        ' renamed file stays in GlobalRSAFolder.
                                                        FileIO.FileSystem.RenameFile(GlobalRSAFolder & "\" & File & ".txt", File & "_ok.txt")
                                                    End If
                                                Else
                                                    FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\" & File & "_ok.txt", "", False)
                                                End If
                                            Else
                                                If keystr = answer Then
                                                    ListView1.Items(j).SubItems(5).Text = "Подтверждена"
                                                    FileIO.FileSystem.RenameFile(GlobalRSAFolder & "\" & File & ".txt", File & "_ok.txt")
                                                Else
                                                    ListView1.Items(j).SubItems(5).Text = keystr
                                                    ' Appending with True keeps earlier error texts in
                                                    ' the file.
                                                    FileIO.FileSystem.WriteAllText(GlobalRSAFolder & "\" & File & "_error.txt", keystr, True)
                                                End If
                                                SetStatus("")
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End With
        Catch ex As SystemException
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Last sorted column index; starting at -1 makes the first click on any column sort ascending.
    ''' </summary>
    Dim sortColumn As Integer = -1
    ''' <summary>
    ''' Clicking a different column sorts ascending, and clicking the same column toggles the order.
    ''' Assigning a new comparer each time also makes the list re-sort.
    ''' </summary>
    Private Sub ListView1_ColumnClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles ListView1.ColumnClick
        If e.Column <> sortColumn Then
            sortColumn = e.Column
            ListView1.Sorting = Windows.Forms.SortOrder.Ascending
        Else
            If ListView1.Sorting = Windows.Forms.SortOrder.Ascending Then
                ListView1.Sorting = Windows.Forms.SortOrder.Descending
            Else
                ListView1.Sorting = Windows.Forms.SortOrder.Ascending
            End If
        End If
        ListView1.ListViewItemSorter = New ListViewItemComparer(e.Column, ListView1.Sorting)
    End Sub
End Class
