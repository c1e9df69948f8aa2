' Shows the archived waybills of the current RSA folder in a list, checks the local service at
' LocalHost & "/opt/out" for new waybills, and exports the list to a spreadsheet. On load,
' LoadTTNList rebuilds the rows from TTN_NumberList.ini and TTN_List.ini, and SortingFormBRegInfo
' sorts each saved registration document once. The TmrLoadWayBill tick pairs each new waybill with
' its registration form by identity and number, saves both files, records them in the same two INI
' files and appends a row. WayBillListFileID is kept aligned with the ListView row indices,
' because the open handlers look up the file path by row index. IsWaybillProcessing stops the
' window from closing while new waybills are being written, and TmrAnswer separately waits for the
' reply whose replyId equals WaitQNATTN_GUID.
Imports System.Xml

''' <summary>
''' Window for the waybill list. Its fields hold the per-row file paths, the archive folder of the
''' current RSA and the reply identifier that TmrAnswer waits for.
''' </summary>
Public Class Form6
    ' Форма накладных

    Public WaitQNATTN_GUID As String = ""
    ''' <summary>
    ''' Marker file for a pending request. TmrAnswer_Tick deletes it once a reply with the matching
    ''' replyId has been seen.
    ''' </summary>
    Public WaitQNATTN_txt As String = GlobalRSAFolder & "\" & "WaitQNATTN.txt"
    
    ''массив данных для накладных
    Private WayBillListFileID As String() = {""}

    ''' <summary>
    ''' Relative archive folder with a trailing backslash, so file names can be appended to it
    ''' directly. It is built from RSA once, when the form instance is created.
    ''' </summary>
    Public TTN_FolderRSA As String = "db\Archived TTN\" & RSA & "\"

    Public WaitAnswer_GUID As String = ""

    Public WaitAnswerWayBillAct_GUID_txt = ""

    ''' <summary>
    ''' True only while the load timer writes new waybills; Form6_Closing refuses to close the
    ''' window while it is set.
    ''' </summary>
    Public IsWaybillProcessing As Boolean = False

    Private sortColumn As Integer = -1

    ''' <summary>
    ''' One downloaded waybill document. It keeps the parsed XmlDocument together with the identity
    ''' and number that are used to pair it with a registration form.
    ''' </summary>
    Private Class TTN

        ''' <summary>
        ''' Loads the document from the given URL or path, so a failing download or bad XML throws
        ''' out of the constructor to the timer's handler.
        ''' </summary>
        Public Sub New(url As String)
            Dim xml As New System.Xml.XmlDocument
            xml.Load(url)

            Dim list As XmlNodeList

            ' The prefixes wb, wb3 and wb4 are tried in that order, and the first prefix with any
            ' match is used. GetElementsByTagName matches the qualified name, so a prefix not
            ' listed here finds nothing.
            list = xml.GetElementsByTagName("wb:Identity")

            If (list.Count = 0) Then
                list = xml.GetElementsByTagName("wb3:Identity")

                If (list.Count = 0) Then
                    list = xml.GetElementsByTagName("wb4:Identity")
                End If
            End If

            If (list.Count <> 0) Then
                ' Takes the text of the first child of the first matching element. With no match
                ' the property stays Nothing.
                Me.Identity = list(0).ChildNodes(0).Value
            End If

            list = xml.GetElementsByTagName("wb:NUMBER")

            If (list.Count = 0) Then
                list = xml.GetElementsByTagName("wb3:NUMBER")

                If (list.Count = 0) Then
                    list = xml.GetElementsByTagName("wb4:NUMBER")
                End If
            End If

            If (list.Count <> 0) Then
                Me.Number = list(0).ChildNodes(0).Value
            End If

            ' The loaded document is kept so that the timer can save it to disk later without
            ' fetching it again.
            Me.XMLDoc = xml
        End Sub

        Property XMLDoc As XmlDocument
        Property Number As String
        Property Identity As String

        ''' <summary>
        ''' Displays as "number (identity)", for example "123 (abc)".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0} ({1})", Number, Identity)
        End Function
    End Class

    ''' <summary>
    ''' One registration form document. Only the wbr:Identity and wbr:WBNUMBER values are read, and
    ''' they are compared with a waybill's Identity and Number for pairing.
    ''' </summary>
    Private Class Form2RegInfo
        Public Sub New(url As String)
            Dim xml As New System.Xml.XmlDocument
            xml.Load(url)

            Dim list As XmlNodeList

            list = xml.GetElementsByTagName("wbr:Identity")

            If (list.Count <> 0) Then
                Me.Identity = list(0).ChildNodes(0).Value
            End If

            ' The waybill number is read from WBNUMBER, which gives it the same meaning as
            ' TTN.Number for the equality test in the load timer.
            list = xml.GetElementsByTagName("wbr:WBNUMBER")

            If (list.Count <> 0) Then
                Me.Number = list(0).ChildNodes(0).Value
            End If

            Me.XMLDoc = xml
        End Sub

        Property XMLDoc As XmlDocument
        Property Number As String
        Property Identity As String

        Public Overrides Function ToString() As String
            Return String.Format("{0}", Number)
        End Function
    End Class

    ''' <summary>
    ''' A waybill matched with its registration form. Identity and Number are copied from the
    ''' waybill, and those are the values that pairing already found equal in both documents.
    ''' </summary>
    Private Class TTNPair
        Property Identity As String
        Property Number As String
        Public TTN As TTN
        Public Form2RegInfo As Form2RegInfo

        Public Sub New(waybill As TTN, regInfo As Form2RegInfo)
            Me.TTN = waybill
            Me.Form2RegInfo = regInfo
            Me.Identity = waybill.Identity
            Me.Number = waybill.Number
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0} ({1})", Number, Identity)
        End Function
    End Class

    ''' <summary>
    ''' Загрузка формы Накладные
    ''' </summary>
    ''' <param name="sender">Системные переменные</param>
    ''' <param name="e">Системные переменные</param>
    ''' <remarks></remarks>
    Public Sub Form6_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Columns added here are discarded when LoadTTNList clears the list, because
        ' ListView.Clear also removes columns; LoadTTNList then adds them again with an 80-pixel
        ' status column.
        Try
            ' Outside offline mode the polling timer starts before the archive is read, so new
            ' waybills keep being checked for even while the saved list loads.
            If OfflineMode = False Then
                TmrLoadWayBill.Enabled = True
            End If

            Button4.Visible = False  'Кнопка временно не работает

            Me.Text = "Накладные"

            With Me.ListView1
                .View = View.Details
                .GridLines = True
                .Columns.Add("Состояние")
                .Columns.Add("Номер", 150)
                .Columns.Add("Создан", 90)
                .Columns.Add("Поставка", 90)
                .Columns.Add("Отправитель", 200)
                .Columns.Add("Сумма", 100)
                .Columns.Add("Разгрузка", 600)
                .FullRowSelect = True

            End With

            ' Rows come first, then sorting of the registration files; both walk the same
            ' TTN_NumberList.ini entries.
            LoadTTNList()

            SortingFormBRegInfo()

            If OfflineMode = False Then
                ' A non-empty version string from the local module counts as a reachable service.
                ' The tick is then called directly so that the first check runs at once instead of
                ' after one timer interval.
                If GetUTM_version(LocalHost) <> "" Then
                    TmrLoadWayBill.Enabled = True
                    TmrLoadWayBill_Tick(Me, e)
                End If
            End If

        Catch Exep As Exception
            ErrorLogWrite(Exep)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the list from disk. TTN_NumberList.ini, section TTNNumberList, holds Count and the
    ''' keys 1..Count giving waybill numbers, and TTN_List.ini, section TTNFileList, maps each
    ''' number to a file name relative to the RSA folder. The load timer writes both files in this
    ''' same layout.
    ''' </summary>
    Private Sub LoadTTNList()
        Try
            Dim LVI As ListViewItem
            ' Clear removes both the items and the columns, so the columns are added again just
            ' below.
            Me.ListView1.Clear()

            With Me.ListView1
                .View = View.Details
                .GridLines = True
                .Columns.Add("Состояние", 80)
                .Columns.Add("Номер", 150)
                .Columns.Add("Создан", 90)
                .Columns.Add("Поставка", 90)
                .Columns.Add("Отправитель", 200)
                .Columns.Add("Сумма", 100)
                .Columns.Add("Разгрузка", 600)
                .FullRowSelect = True
            End With

            Dim Folder = "db\Archived TTN\" & RSA & "\"

            Dim WaybillListFileName() As String = {""}

            ' Without the number list no rows are added, and the title is only reset.
            If FileIO.FileSystem.FileExists(Folder & "\" & "TTN_NumberList.ini") Then

                '--- читаем количество файлов в массиве
                Dim StrCount As String = ReadIni(Folder & "\" & "TTN_NumberList.ini", "TTNNumberList", "Count")

                ' Count is read as text and converted with CInt. An empty or non-numeric value
                ' throws, and the whole load is logged and ends with whatever rows were already
                ' added.
                For i = 1 To CInt(StrCount)

                    SetStatus("Загрузка накладных: " & i.ToString() & " из " & StrCount)

                    '--- читаем название файла в массиве 
                    Dim str As String = ReadIni(Folder & "\" & "TTN_NumberList.ini", "TTNNumberList", i)

                    '-- читаем название папки из ini файла , подставляем в путь 
                    Dim FilePath As String = Folder & ReadIni(Folder & "\" & "TTN_List.ini", "TTNFileList", str)

                    ' The array gets indices 0 to Count. For Count = 3 it holds 4 slots, and since
                    ' a row is added only for an existing file, row indices stay at 2 or below.
                    ReDim Preserve WayBillListFileID(CInt(StrCount))

                    If FileIO.FileSystem.FileExists(FilePath) Then

                        '-- запрашиваем данные из разработанного файла с инфой о состоянии документа
                        Dim TransitInfoPath As String = Microsoft.VisualBasic.Left(FilePath, FilePath.Length - 4) & "-TransitInfo.xml"

                        ' The status column is filled only when a matching "-TransitInfo.xml"
                        ' exists; that name is built by replacing the four-character ".xml" ending
                        ' of the waybill path.
                        If FileIO.FileSystem.FileExists(TransitInfoPath) Then

                            Dim Doc = New System.Xml.XmlDocument
                            Dim TransitNode As XmlElement

                            ' A failed load is only logged, so the row is still added with an
                            ' empty status, because an empty document has no WayBillTransit
                            ' elements.
                            Try
                                Doc.Load(TransitInfoPath)
                            Catch ex As Exception
                                ErrorLogWrite(ex)
                            End Try

                            ' One row per waybill, even when the file cannot be read; the last Act
                            ' element gives its status.
                            LVI = ListView1.Items.Add("")
                            For Each TransitNode In Doc.GetElementsByTagName("WayBillTransit")
                                For Each elm As XmlElement In TransitNode
                                    If elm.Name = "Act" Then
                                        LVI.Text = elm.FirstChild.Value
                                    End If
                                Next
                            Next

                            ' The row index in ListView1 is what the open handlers use to look up
                            ' WayBillListFileID, so each row added here gets the path at its own
                            ' index, also when an earlier waybill's file was missing.
                            WayBillListFileID(ListView1.Items.Count - 1) = FilePath

                            LVI.SubItems.Add(GetWayBill_Name(FilePath))
                            LVI.SubItems.Add(GetWayBill_Date(FilePath))
                            LVI.SubItems.Add(GetWayBill_ShippingDate(FilePath))
                            LVI.SubItems.Add(GetWayBill_Provider(FilePath))
                            LVI.SubItems.Add(GetWayBill_Summ(FilePath) & " " & System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol)

                            ' The unloading point is looked up under the prefixes wb, wb2, wb3 and
                            ' wb4, and the first non-empty result is kept.
                            Dim UnLoadPoint As String = GetAtrib_Single(FilePath, "wb:TRAN_UNLOADPOINT")

                            If UnLoadPoint = "" Then
                                UnLoadPoint = GetAtrib_Single(FilePath, "wb2:TRAN_UNLOADPOINT")
                            End If

                            If UnLoadPoint = "" Then
                                UnLoadPoint = GetAtrib_Single(FilePath, "wb3:TRAN_UNLOADPOINT")
                            End If

                            If UnLoadPoint = "" Then
                                UnLoadPoint = GetAtrib_Single(FilePath, "wb4:TRAN_UNLOADPOINT")
                            End If

                            LVI.SubItems.Add(UnLoadPoint)
                        Else
                            ' With no transit file, the status stays empty but every other column
                            ' is filled exactly as in the branch above.
                            LVI = ListView1.Items.Add("")

                            WayBillListFileID(ListView1.Items.Count - 1) = FilePath

                            LVI.SubItems.Add(GetWayBill_Name(FilePath))
                            LVI.SubItems.Add(GetWayBill_Date(FilePath))
                            LVI.SubItems.Add(GetWayBill_ShippingDate(FilePath))
                            LVI.SubItems.Add(GetWayBill_Provider(FilePath))
                            LVI.SubItems.Add(GetWayBill_Summ(FilePath) & " " & System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol)

                            Dim UnLoadPoint As String = GetAtrib_Single(FilePath, "wb:TRAN_UNLOADPOINT")

                            If UnLoadPoint = "" Then
                                UnLoadPoint = GetAtrib_Single(FilePath, "wb2:TRAN_UNLOADPOINT")
                            End If

                            If UnLoadPoint = "" Then
                                UnLoadPoint = GetAtrib_Single(FilePath, "wb3:TRAN_UNLOADPOINT")
                            End If

                            If UnLoadPoint = "" Then
                                UnLoadPoint = GetAtrib_Single(FilePath, "wb4:TRAN_UNLOADPOINT")
                            End If

                            LVI.SubItems.Add(UnLoadPoint)
                        End If

                    End If

                Next
            End If

            SetStatus()
        Catch Exep As Exception
            ErrorLogWrite(Exep)
        End Try

    End Sub

    ''' <summary>
    ''' Закрытие формы
    ''' </summary>
    ''' <param name="sender">Системные переменные</param>
    ''' <param name="e">Системные переменные</param>
    ''' <remarks></remarks>
    Private Sub Form6_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Hiding the form does not stop its timer, and closing does not touch it either, so it is
        ' stopped here before the menu window is shown again.
        TmrLoadWayBill.Enabled = False
        frmMenu.Show()
    End Sub

    ''' <summary>
    ''' Walks the same number list as LoadTTNList and, for each waybill with a "-FormBRegInfo.xml"
    ''' beside it, runs SortByOrderingFormBRegInfo at most once. The outcome is recorded in
    ''' SortedFormB.ini, section Sorted, under the waybill number.
    ''' </summary>
    Public Sub SortingFormBRegInfo()
        Try
            Dim Folder = "db\Archived TTN\" & RSA & "\"

            Dim SortStatus As String = ""


            If FileIO.FileSystem.FileExists(Folder & "\" & "TTN_NumberList.ini") Then

                '--- читаем количество файлов в массиве
                Dim StrCount As String = ReadIni(Folder & "\" & "TTN_NumberList.ini", "TTNNumberList", "Count")

                Dim SortedPath As String = Folder & "SortedFormB.ini"

                ' The record file is deleted before the loop, so every stored status is cleared
                ' and each registration file is sorted again on every load.
                If FileIO.FileSystem.FileExists(SortedPath) = True Then
                    FileIO.FileSystem.DeleteFile(SortedPath)
                End If

                For i = 1 To CInt(StrCount)

                    SetStatus("Cортировка позиций в файлах FormBRegInfo: " & i.ToString() & " из " & StrCount)

                    '--- читаем название файла в массиве 
                    Dim str As String = ReadIni(Folder & "\" & "TTN_NumberList.ini", "TTNNumberList", i)

                    '-- читаем название папки из ini файла , подставляем в путь 
                    Dim FilePath As String = Folder & ReadIni(Folder & "\" & "TTN_List.ini", "TTNFileList", str)

                    If FileIO.FileSystem.FileExists(FilePath) Then

                        '-- запрашиваем данные из разработанного файла с инфой о состоянии документа
                        Dim FormB_path As String = Microsoft.VisualBasic.Left(FilePath, FilePath.Length - 4) & "-FormBRegInfo.xml"

                        If FileIO.FileSystem.FileExists(FormB_path) Then

                            SortStatus = ReadIni(SortedPath, "Sorted", str)

                            ' For a String, comparing with Nothing is the same as comparing with
                            ' "", so only numbers with no stored status are sorted. A stored "NO"
                            ' or "OK" skips the file.
                            If SortStatus = Nothing And SortStatus <> "OK" Then
                                ' A return value of 1 is recorded as "OK", and any other value as
                                ' "NO".
                                If SortByOrderingFormBRegInfo(FormB_path) = 1 Then
                                    WriteIni(SortedPath, "Sorted", str, "OK")
                                Else
                                    WriteIni(SortedPath, "Sorted", str, "NO")
                                End If
                            End If

                        End If

                    End If
                Next

            End If
            SetStatus()
        Catch Exep As Exception
            ErrorLogWrite(Exep)
        End Try
    End Sub

    ''' <summary>
    ''' Открыть накладную
    ''' </summary>
    ''' <param name="sender">Системные переменные</param>
    ''' <param name="e">Системные переменные</param>
    ''' <remarks></remarks>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            ' The focused row's index selects the path in WayBillListFileID, which LoadTTNList and
            ' the timer keep at the same index as the row.
            If Me.ListView1.FocusedItem.Index <> -1 Then
                LoadedTTNForAdvancedView = WayBillListFileID(Me.ListView1.FocusedItem.Index)
                Me.Hide()

                ' The timer is stopped before the form hides, so no rows are appended while
                ' another window works with the chosen file.
                TmrLoadWayBill.Enabled = False
                Form9.Show()
            End If
        Catch Exep As Exception
            ErrorLogWrite(Exep)
        End Try

    End Sub

    ''' <summary>
    ''' Не обработанные накладные 
    ''' </summary>
    ''' <param name="sender">Системные переменные</param>
    ''' <param name="e">Системные переменные</param>
    ''' <remarks></remarks>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Try
            '--- открываем форме с накладными на получение
            Form12.ShowDialog(Me)
        Catch Exep As Exception
            ErrorLogWrite(Exep)
        End Try


    End Sub

    ''' <summary>
    ''' Установка текста
    ''' </summary>
    ''' <param name="msg">текст</param>
    ''' <remarks></remarks>
    Private Sub SetStatus(Optional ByVal msg As String = "")
        ' An empty message restores the plain title. Progress text is shown as "Накладные -
        ' message".
        If msg <> "" Then
            '--- установка заголовка формы через процедуру
            Me.Text = "Накладные - " & msg
        Else
            '--- установка заголовка формы через процедуру
            Me.Text = "Накладные"
        End If
    End Sub

    ''' <summary>
    ''' Polls the local service for new documents, pairs waybills with their registration forms, and
    ''' writes every pair not yet in TTN_List.ini. New rows are appended after the existing ones.
    ''' </summary>
    Private Sub TmrLoadWayBill_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrLoadWayBill.Tick
        If OfflineMode = False Then
            ' An unreachable module or a failed save is logged, and the window can be closed again.
            Try

                ' Creates the archive folder and the RSA subfolder when they are missing, so the
                ' saves below have a target directory.
                Dim Folder As String = "db\Archived TTN"

                ' The current row count is where the first new row will go, so the path array is
                ' filled from this index upward.
                Dim NextIndex As Integer = Me.ListView1.Items.Count

                If FileIO.FileSystem.DirectoryExists(Folder) Then
                    If FileIO.FileSystem.DirectoryExists(TTN_FolderRSA) = False Then
                        FileIO.FileSystem.CreateDirectory(TTN_FolderRSA)
                    End If
                Else
                    FileIO.FileSystem.CreateDirectory(Folder)
                    FileIO.FileSystem.CreateDirectory(TTN_FolderRSA)
                End If

                SetStatus("Проверка новых накладных...")

                Dim Doc = New XmlDocument
                ' The response lists url elements whose text is the address of one outgoing
                ' document.
                Dim Url = LocalHost & "/opt/out"

                Doc.Load(Url)

                Dim nodeList As XmlNodeList = Doc.GetElementsByTagName("url")
                Dim url_Count As Integer = nodeList.Count

                Dim WaybillsAndForms As New List(Of String)
                For Each UrlElement As XmlElement In nodeList
                    ' Matching ignores case because the text is upper-cased first. An address
                    ' containing both words is later treated as a waybill, since WAYBILL is tested
                    ' first.
                    If UrlElement.InnerText.ToUpper().Contains("WAYBILL") Or UrlElement.InnerText.ToUpper().Contains("FORM") Then

                        ' добавляем все что содержат Waybill или Form(встречается FormBRegInfo_v2)
                        WaybillsAndForms.Add(UrlElement.InnerText)
                    End If
                Next

                Dim TTNPairList = New List(Of TTNPair)
                Dim TTNList = New List(Of TTN)
                Dim Form2List = New List(Of Form2RegInfo)

                ' Each address is fetched and parsed here, and one failing download aborts the
                ' whole tick through the catch below.
                For Each record As String In WaybillsAndForms
                    If record.ToUpper().Contains("WAYBILL") Then
                        TTNList.Add(New TTN(record))
                    Else
                        Form2List.Add(New Form2RegInfo(record))
                    End If
                Next

                ' Every waybill is compared with every form, so a waybill is paired with each form
                ' that has the same identity and number, and an unmatched document is not saved.
                For Each waybill As TTN In TTNList
                    For Each form As Form2RegInfo In Form2List
                        If waybill.Identity = form.Identity And waybill.Number = form.Number Then
                            TTNPairList.Add(New TTNPair(waybill, form))
                        End If
                    Next
                Next

                ' Set before anything is written to disk, and cleared on both the normal and the
                ' error path, so the window cannot be closed in the middle of a save.
                IsWaybillProcessing = True

                For Each TTNPair As TTNPair In TTNPairList
                    Dim TTNNumber_INI As String = ReadIni(TTN_FolderRSA & "TTN_List.ini",
                                                          "TTNFileList",
                                                          TTNPair.Number)

                    ' A number already mapped in TTN_List.ini has been saved before, so it is
                    ' skipped. This makes repeated ticks add each waybill only once.
                    If Not (TTNNumber_INI = "") Then
                        Continue For
                    End If

                    SetStatus("Загрузка новых накладных...")

                    ' The stem is the GetDateTire value, the number with file-name characters
                    ' removed, and a new GUID. The GUID keeps names unique even for equal numbers
                    ' and times.
                    Dim outputFile As String = GetDateTire() & "-" & ToAcceptedFileName(TTNPair.Number) & "-" & Guid.NewGuid().ToString()
                    Dim WayBillFileName = outputFile & ".xml"
                    Dim FormBRegInfoFileName = outputFile & "-FormBRegInfo.xml"

                    Dim fileName = TTN_FolderRSA & WayBillFileName

                    SetStatus(String.Format("Сохранение новой накладной {0}...", TTNPair.Number))

                    ' Waybill and registration form share one stem; the form gets
                    ' "-FormBRegInfo.xml", which SortingFormBRegInfo rebuilds by replacing the
                    ' ".xml" ending.
                    TTNPair.TTN.XMLDoc.Save(fileName)
                    TTNPair.Form2RegInfo.XMLDoc.Save(TTN_FolderRSA & FormBRegInfoFileName)

                    ' Only the bare file name is stored, and LoadTTNList prefixes it with the RSA
                    ' folder when reading.
                    WriteIni(TTN_FolderRSA & "TTN_List.ini",
                             "TTNFileList",
                             TTNPair.Number,
                             WayBillFileName)

                    '--- проверка на файл n записать в файл новый номер накладной
                    If IO.File.Exists(TTN_FolderRSA & "TTN_NumberList.ini") Then
                        ' Count comes back as text, and adding 1 converts it to a number, so a
                        ' count of "5" becomes 6 and the new number is stored under key 6.
                        Dim StrCount As String = ReadIni(TTN_FolderRSA & "TTN_NumberList.ini", "TTNNumberList", "Count")

                        WriteIni(TTN_FolderRSA & "TTN_NumberList.ini", "TTNNumberList", "Count", StrCount + 1)
                        WriteIni(TTN_FolderRSA & "TTN_NumberList.ini", "TTNNumberList", StrCount + 1, TTNPair.Number)
                    Else
                        '--- запись в файл n numberwaybill
                        WriteIni(TTN_FolderRSA & "TTN_NumberList.ini", "TTNNumberList", "Count", 1)
                        ' A missing list file starts at Count 1, with the number under key 1.
                        WriteIni(TTN_FolderRSA & "TTN_NumberList.ini", "TTNNumberList", 1, TTNPair.Number)

                    End If
                    SetStatus(String.Format("Загрузка накладной {0} в программу...", TTNPair.Number))

                    ' The array grows so that the new path sits at the same index as the row added
                    ' below. NextIndex started at the row count, so row index and array index stay
                    ' aligned.
                    ReDim Preserve WayBillListFileID(NextIndex)

                    WayBillListFileID(NextIndex) = TTN_FolderRSA & WayBillFileName
                    NextIndex += 1

                    With Me.ListView1
                        Dim LVI = .Items.Add("")
                        LVI.SubItems.Add(TTNPair.Number)
                        ' Date, shipping date, provider, sum and unloading point are read back
                        ' from the saved file, the same way LoadTTNList reads them.
                        LVI.SubItems.Add(GetWayBill_Date(fileName))
                        LVI.SubItems.Add(GetWayBill_ShippingDate(fileName))
                        LVI.SubItems.Add(GetWayBill_Provider(fileName))
                        LVI.SubItems.Add(GetWayBill_Summ(fileName) & " " & System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol)

                        Dim UnLoadPoint As String = GetAtrib_Single(fileName, "wb:TRAN_UNLOADPOINT")

                        If UnLoadPoint = "" Then
                            UnLoadPoint = GetAtrib_Single(fileName, "wb2:TRAN_UNLOADPOINT")
                        End If

                        If UnLoadPoint = "" Then
                            UnLoadPoint = GetAtrib_Single(fileName, "wb3:TRAN_UNLOADPOINT")
                        End If

                        If UnLoadPoint = "" Then
                            UnLoadPoint = GetAtrib_Single(fileName, "wb4:TRAN_UNLOADPOINT")
                        End If

                        LVI.SubItems.Add(UnLoadPoint)

                    End With
                Next
                IsWaybillProcessing = False
                SetStatus()
            Catch ex As Exception
                ErrorLogWrite(ex)
                ' Rows and INI entries already written before the failure remain, and pairs after
                ' it are tried again on the next tick because their numbers are not yet in
                ' TTN_List.ini.
                IsWaybillProcessing = False
                SetStatus()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Приведение строки к виду, допустимому как имя файла
    ''' </summary>
    ''' <param name="NameForTest">проверяемая строка</param>
    ''' <returns>Приведенная строка</returns>
    ''' <remarks></remarks>
    Function ToAcceptedFileName(ByVal NameForTest As String) As String

        Dim OutputWord As String = ""
        Dim BadSymbolReplace As String = ""

        ' Mid is one-based, so the loop runs from 1 to the length. An empty string returns an
        ' empty result.
        For i As Integer = 1 To NameForTest.Length

            Dim Symv As String = Microsoft.VisualBasic.Mid(NameForTest, i, 1)

            Select Case Symv
                Case "\"
                    Symv = BadSymbolReplace
                Case "/"
                    Symv = BadSymbolReplace
                Case ":"
                    Symv = BadSymbolReplace
                Case "*"
                    Symv = BadSymbolReplace
                Case "?"
                    Symv = BadSymbolReplace
                Case """"
                    Symv = BadSymbolReplace
                Case "<"
                    Symv = BadSymbolReplace
                Case ">"
                    Symv = BadSymbolReplace
                Case "|"
                    Symv = BadSymbolReplace
            End Select

            OutputWord = OutputWord & Symv
        Next

        Return OutputWord
    End Function
    ''' <summary>
    ''' проверка дошел ли запрос на аннулирование ТТН
    ''' </summary>
    ''' <param name="sender">Системные переменные</param>
    ''' <param name="e">Системные переменные</param>
    ''' <remarks></remarks>
    Private Sub TmrAnswer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrAnswer.Tick

        If OfflineMode = False Then
            Dim xml As XmlDocument = New XmlDocument
            Dim TicketIsLoad As Boolean = False
            Dim AllComment As String = ""
            Dim Comments As String = ""
            Dim OperationComment As String = ""

            Try
                xml.Load(LocalHost & "/opt/out")

                Dim List As XmlNodeList
                List = xml.GetElementsByTagName("url")

                For z = 0 To List.Count - 1

                    ' Only url elements with exactly one attribute, named replyId, are compared
                    ' with the awaited identifier.
                    If List.Item(z).Attributes.Count = 1 Then
                        If List.Item(z).Attributes.Item(0).Name = "replyId" Then

                            If List.Item(z).Attributes.Item(0).Value = WaitQNATTN_GUID Then

                                ' Any matching reply ends the wait, even one that is not a Ticket,
                                ' and in that case the message shown is empty.
                                TicketIsLoad = True

                                Dim xmlAnswer As XmlDocument = New XmlDocument

                                ' For a Ticket, Comments and OperationComment are each added when
                                ' non-empty, followed by two line breaks.
                                If Get_XMLType(List.Item(z).InnerText) = "ns:Ticket" Then


                                    Comments = GetAtrib_Single(List.Item(z).InnerText, "tc:Comments")
                                    OperationComment = GetAtrib_Single(List.Item(z).InnerText, "tc:OperationComment")

                                    If Comments <> "" Then
                                        AllComment = AllComment & Comments & vbCrLf & vbCrLf
                                    End If
                                    If OperationComment <> "" Then
                                        AllComment = AllComment & OperationComment & vbCrLf & vbCrLf
                                    End If

                                    ' When both are empty, a line naming the document address is
                                    ' added instead, so the message is never silently blank for a
                                    ' ticket.
                                    If Comments = "" And OperationComment = "" Then
                                        AllComment = AllComment & "Незвестный результат по ссылке " & List.Item(z).InnerText & vbCrLf & vbCrLf
                                    End If

                                    SetStatus()

                                End If

                            End If
                        End If
                    End If

                Next

                ' The timer is stopped before the message box, so further ticks cannot run while
                ' the modal message is open.
                If TicketIsLoad = True Then
                    TmrAnswer.Stop()
                    TmrAnswer.Enabled = False

                    MsgBox(AllComment)
                    WaitQNATTN_GUID = ""
                    FileIO.FileSystem.DeleteFile(WaitQNATTN_txt)

                End If
            Catch ex As SystemException
                ErrorLogWrite(ex)
                SetStatus()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Двойной щелчек левой кнопкой мыши по заголовку списка накладных
    ''' </summary>
    ''' <param name="sender">Системные переменные</param>
    ''' <param name="e">Системные переменные</param>
    ''' <remarks></remarks>
    Private Sub ListView1_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ListView1.MouseDoubleClick
        Try
            ' Opens the clicked row's file. The row index is the key into WayBillListFileID, as
            ' with Button1.
            If Me.ListView1.SelectedIndices(0) <> -1 Then

                LoadedTTNForAdvancedView = WayBillListFileID(Me.ListView1.FocusedItem.Index)
                Me.Hide()

                TmrLoadWayBill.Enabled = False
                Form9.Show()
            End If
        Catch Exep As Exception
            ErrorLogWrite(Exep)
        End Try
    End Sub

    ''' <summary>
    ''' Выбор строки в заголовке списка накладных с помощью стрелочек и нажатие клавиши "Ввод" (Enter) 
    ''' равнозначно двойному щелчку правой клавишей мыши на заголовке списка накладных
    ''' </summary>
    ''' <param name="sender">Системные переменные</param>
    ''' <param name="e">Системные переменные</param>
    ''' <remarks></remarks>
    Private Sub ListView1_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ListView1.KeyDown
        Try
            If e.KeyData = Keys.Enter Then
                If Me.ListView1.SelectedIndices(0) <> -1 Then
                    ' Enter opens the first selected row's file and hides this form, like a double
                    ' click.
                    LoadedTTNForAdvancedView = WayBillListFileID(Me.ListView1.SelectedIndices(0))

                    Me.Hide()

                    Form9.Show()
                End If
            End If
        Catch Exep As Exception
            ErrorLogWrite(Exep)
        End Try
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' DefaultButton2 makes No the default answer, so pressing Enter does not confirm the
        ' request.
        Dim dlgButtons As MsgBoxStyle = MsgBoxStyle.YesNo + MsgBoxStyle.Information + MsgBoxStyle.DefaultButton2

        If MsgBox("Выполнение запроса из этого окна не контролируется программой и запрос будет отправлен вслепую." & vbCrLf &
                  "Если нужно отменить накладную из списка, откройте накладную и отправьте запрос из этой накладной." & vbCrLf & vbCrLf &
                  "Продолжить создание слепого запроса?", dlgButtons, "Внимание!") = MsgBoxResult.Yes Then
            Form10.ShowDialog()
            Form10.MaskedTextBox1.Focus()
        End If
    End Sub

    Private Sub ListView1_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles ListView1.ColumnClick

    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        ' The menu opens directly below the button, because the point is in the button's own
        ' coordinates, at its full height.
        ContextMenuStrip1.Show(Button5, New Point(0, Button5.Height))
    End Sub

    ''' <summary>
    ''' Late-bound Excel automation copies the header row and all rows of ListView1 into a new
    ''' workbook and saves it under FileName. Excel is closed in the Finally block even when the
    ''' save fails.
    ''' </summary>
    Public Sub saveExcelFile(FileName As String)
        Dim objExcel As Object = CreateObject("Excel.Application")
        objExcel.screenupdating = True
        objExcel.Visible = False

        Dim excelwb = objExcel.workbooks.add


        For ii = 0 To Me.ListView1.Columns.Count - 1
            ' Row 1 holds the column titles in bold, one cell per ListView column, starting at
            ' column 1.
            objExcel.workbooks(1).worksheets(1).cells(1, ii + 1).value = Me.ListView1.Columns(ii).Text
            objExcel.workbooks(1).worksheets(1).cells(1, ii + 1).Font.Bold = True
        Next

        ' AutoFit runs while only the header is present, so column widths follow the titles and
        ' not the data.
        objExcel.workbooks(1).worksheets(1).Columns("A:I").EntireColumn.AutoFit

        '-- запись результатов ----
        For j = 1 To Me.ListView1.Items.Count
            ' DoEvents lets the title bar repaint the progress text during a long export.
            System.Windows.Forms.Application.DoEvents()
            SetStatus("Выгрузка в " & FileName & " - " & j & " из " & Me.ListView1.Items.Count)

            ' The "@" format makes Excel store cell values as text, which keeps numbers and dates
            ' in the form shown in the list.
            objExcel.workbooks(1).worksheets(1).Columns.range("B" & j + 1 & ":" & "I" & j).NumberFormatLocal = "@"

            ' Data starts at row 2, and row j takes list item j - 1. The first seven columns are
            ' copied, which match the seven columns added by LoadTTNList.
            objExcel.workbooks(1).worksheets(1).cells(j + 1, 1).value = Me.ListView1.Items.Item(j - 1).SubItems(0).Text
            objExcel.workbooks(1).worksheets(1).cells(j + 1, 2).value = Me.ListView1.Items.Item(j - 1).SubItems(1).Text
            objExcel.workbooks(1).worksheets(1).cells(j + 1, 3).value = Me.ListView1.Items.Item(j - 1).SubItems(2).Text
            objExcel.workbooks(1).worksheets(1).cells(j + 1, 4).value = Me.ListView1.Items.Item(j - 1).SubItems(3).Text
            objExcel.workbooks(1).worksheets(1).cells(j + 1, 5).value = Me.ListView1.Items.Item(j - 1).SubItems(4).Text
            objExcel.workbooks(1).worksheets(1).cells(j + 1, 6).value = Me.ListView1.Items.Item(j - 1).SubItems(5).Text
            objExcel.workbooks(1).worksheets(1).cells(j + 1, 7).value = Me.ListView1.Items.Item(j - 1).SubItems(6).Text
        Next

        Try
            ' Suppresses Excel prompts, such as overwriting an existing file, during SaveAs. A
            ' save error is logged and passed on to the caller once Excel is closed.
            objExcel.DisplayAlerts = 0
            excelwb.SaveAs(FileName, If(LCase(FileName).EndsWith(".xls"), 56, 51)) ' 56: .xls, 51: .xlsx
        Catch ee As Exception
            ErrorLogWrite(ee)
            Throw
        Finally
            ' Runs on success and on failure, so no hidden Excel process is left open.
            objExcel.Workbooks.Close()
            objExcel.quit()
            objExcel.DisplayAlerts = 1
            objExcel = Nothing
        End Try
    End Sub

    Private Sub MicrosoftOfficeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MicrosoftOfficeToolStripMenuItem.Click
        Try
            ' An empty version string means Excel is not available, and the user is told that
            ' export is impossible.
            If GetExcelVersion() <> "" Then
                Dim SaveDialog As New SaveFileDialog
                With SaveDialog
                    .Filter = "Файл Excel (*.xlsx)|*.xlsx|Файл Excel (*.xls)|*.xls"
                    .Title = "Сохранить как файл Microsoft Excel "
                    ' The form title is the suggested file name after forbidden characters are
                    ' removed; for example "Накладные - x/y" becomes "Накладные - xy".
                    .FileName = ToAcceptedFileName(Me.Text)
                    If .ShowDialog = System.Windows.Forms.DialogResult.OK Then
                        If .FileName <> "" Then
                            ' saveExcelFile rethrows a save error, and it reaches the catch below,
                            ' which shows the message to the user.
                            saveExcelFile(.FileName)
                            MsgBox("Выгрузка завершена")
                            SetStatus()
                        End If
                    End If
                End With
            Else
                MsgBox("Не установлен пакет Microsoft Office, выгрузка невозможна", MsgBoxStyle.Critical, "Внимание!")
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
            MsgBox("Выгрузка выполнена с ошибками: " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Внимание!")
        End Try
    End Sub

    Private Sub OpenOfficeLibreOfficeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenOfficeLibreOfficeToolStripMenuItem.Click
        Try
            ' Either LibreOffice or OpenOffice is enough; both give the same .ods export.
            If GetLibreOfficeVersion() <> "" Or GetOpenOfficeVersion() <> "" Then
                Dim SaveDialog As New SaveFileDialog
                With SaveDialog
                    .Filter = "Файл OpenDocument Spreadsheet|*.ods"
                    .Title = "Сохранить как файл OpenOffice/LibreOffice "
                    .FileName = ToAcceptedFileName(Me.Text)
                    If .ShowDialog = System.Windows.Forms.DialogResult.OK Then
                        If .FileName <> "" Then
                            saveFreeOffice(.FileName)
                            MsgBox("Выгрузка завершена")
                            SetStatus()
                        End If
                    End If
                End With
            Else
                MsgBox("Не установлен пакет OpenOffice или LibreOffice, выгрузка невозможна", MsgBoxStyle.Critical, "Внимание!")
            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
            MsgBox("Выгрузка выполнена с ошибками: " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Внимание!")
        End Try
    End Sub

    Private Sub Form6_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Cancelling follows the flag directly, so the window closes normally whenever no waybills
        ' are being saved.
        e.Cancel = IsWaybillProcessing
        If IsWaybillProcessing = True Then
            MessageBox.Show("В закрытии окна отказано, происходит загрузка новых накладных")
        End If
    End Sub
    ''' <summary>
    ''' Выгружает содержимое списка в файл OpenOffice/LibreOffice Calc (.ods)
    ''' </summary>
    Public Sub SaveFreeOffice(ByVal FileName As String)
        ' Passes the list and the target file name on to FreeOffice.SaveListViewToOds, which
        ' writes the .ods file.
        FreeOffice.SaveListViewToOds(ListView1, FileName)
    End Sub

End Class
