' Lets the user pick the address of the UTM service, or in offline mode a locally stored FSRAR_ID
' folder, before opening frmMenu. Each online path downloads the page at the chosen address with
' WebClient, pulls its title out with a regular expression and, when that title differs from the
' compared text, shows frmMenu and closes this form; a failed download ends in a message box or a
' cleared caption. Addresses accepted through the Enter key or Button1 are appended to the UTM
' section of Config.ini as numbered keys 1..Count, and Load and Button2 read those keys back into
' ComboBox1. The globals LocalHost, UTMStartPage and OfflineMode carry the choice on to frmMenu,
' and Button2 flips OfflineMode, which changes what a pick in SelectedIndexChanged does.
Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Text.RegularExpressions
Public Class FrmIPSelect
    ''' <summary>
    ''' Load acts only on zero arguments, or on two or more with /setutmadr first, so a single
    ''' argument leaves the form empty with no address probed.
    ''' </summary>
    Private Args As ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
    ''' <summary>
    ''' Runs the probe only for Enter with non-empty text; any other key just clears the caption.
    ''' </summary>
    Private Sub ComboBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles ComboBox1.KeyDown
        Me.Text = ""
        If ComboBox1.Text <> "" AndAlso e.KeyValue = Keys.Enter Then
            ' Mid with start Length and length 1 takes the last character; for "abc/" that is "/",
            ' so LocalHost becomes "abc", and the same trimmed text is what gets saved below.
            If Mid(ComboBox1.Text, ComboBox1.Text.Length, 1) = "/" Then
                LocalHost = Mid(ComboBox1.Text, 1, ComboBox1.Text.Length - 1)
                Try
                    Me.Text = "Проверка адреса..."
                    Dim webClient = New WebClient()
                    Dim doc = webClient.DownloadString(LocalHost)
                    ' Captures the text between the first title start tag and the next closing
                    ' tag, skipping leading whitespace and ignoring case; a page with no title
                    ' captures nothing and so still passes the comparison below.
                    Dim Check = Regex.Match(doc, "\<title\b[^>]*\>\s*(?<Title>[\s\S]*?)\</title\>", RegexOptions.IgnoreCase).Groups("Title").Value
                    ' The menu opens only when the title differs from "УТМ"; when it matches,
                    ' control drops to Exit Sub and the form stays open with the checking caption.
                    If Check <> "УТМ" Then
                        Me.Text = "Загрузка меню..."
                        Me.UseWaitCursor = True
                        Dim Count As String
                        ' Count holds the number of saved addresses; the new address is written
                        ' before Count is raised, so keys 1..Count stay filled. Entering an
                        ' address that is already saved adds it again under a new key.
                        Count = ReadIni(Application.StartupPath & "\Config.ini", "UTM", "Count")
                        ' Val reads the stored Count, so "3" writes key 4; with no Count yet the
                        ' first address goes to key 1.
                        WriteIni(Application.StartupPath & "\Config.ini", "UTM", Val(Count) + 1, Mid(ComboBox1.Text, 1, ComboBox1.Text.Length - 1))
                        WriteIni(Application.StartupPath & "\Config.ini", "UTM", "Count", Val(Count) + 1)
                        frmMenu.Show()
                        Me.Close()
                    End If
                    ' Reached both after the menu opens and when the title matched, in which case
                    ' nothing is saved.
                    Exit Sub
                Catch ex As Exception
                    MsgBox("Подключение не было произведено, проверьте адрес и повторите попытку")
                End Try
            Else
                ' Without a trailing slash the text is probed and saved exactly as typed.
                LocalHost = ComboBox1.Text
                Try
                    Me.Text = "Проверка адреса..."
                    Dim webClient = New WebClient()
                    Dim doc = webClient.DownloadString(LocalHost)
                    Dim Check = Regex.Match(doc, "\<title\b[^>]*\>\s*(?<Title>[\s\S]*?)\</title\>", RegexOptions.IgnoreCase).Groups("Title").Value
                    If Check <> "УТМ" Then
                        Me.Text = "Загрузка меню..."
                        Me.UseWaitCursor = True
                        Dim Count As String
                        Count = ReadIni(Application.StartupPath & "\Config.ini", "UTM", "Count")
                        WriteIni(Application.StartupPath & "\Config.ini", "UTM", Val(Count) + 1, ComboBox1.Text)
                        WriteIni(Application.StartupPath & "\Config.ini", "UTM", "Count", Val(Count) + 1)
                        frmMenu.Show()
                        Me.Close()
                    End If
                    Exit Sub
                Catch ex As Exception
                    MsgBox("Подключение не было произведено, проверьте адрес и повторите попытку")
                    Exit Sub
                End Try
            End If
        End If
    End Sub
    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged

        ' In offline mode the item is a folder name under db\RSA rather than an address: RSA takes
        ' it, the other globals are blanked and frmMenu opens with no network check.
        If OfflineMode Then
            UTM_ver = ""
            RSA = ComboBox1.Text
            GOST = ""
            INN = ""
            GlobalRSAFolder = PathCon(Application.StartupPath & "\db\RSA\" & RSA)
            Me.Text = "Загрузка меню..."
            Me.UseWaitCursor = True
            frmMenu.Show()
            Me.Close()
        Else
            Me.Text = ""
            ' Picking a saved address probes it again but never writes to Config.ini, so selecting
            ' from the list adds no duplicate keys.
            If Mid(ComboBox1.Text, ComboBox1.Text.Length, 1) = "/" Then
                LocalHost = Mid(ComboBox1.Text, 1, ComboBox1.Text.Length - 1)
                Try
                    Me.Text = "Проверка адреса..."
                    Me.UseWaitCursor = True
                    Dim webClient = New WebClient()
                    Dim doc = webClient.DownloadString(LocalHost)
                    Dim Check = Regex.Match(doc, "\<title\b[^>]*\>\s*(?<Title>[\s\S]*?)\</title\>", RegexOptions.IgnoreCase).Groups("Title").Value
                    If Check <> "УТМ" Then
                        Me.Text = "Загрузка меню..."
                        Me.UseWaitCursor = True
                        webClient.Dispose()
                        ' Only the trailing-slash branch hands the downloaded page to UTMStartPage and
                        ' shows the address in the menu caption.
                        UTMStartPage = doc
                        doc = ""
                        frmMenu.Show()
                        frmMenu.Text = LocalHost
                        Me.Close()
                    End If
                    Exit Sub
                Catch ex As Exception
                    MsgBox("Подключение не было произведено, проверьте адрес и повторите попытку")
                    Exit Sub
                End Try
            Else
                ' This branch leaves UTMStartPage as it was, so frmMenu sees whatever page an
                ' earlier probe stored there.
                LocalHost = ComboBox1.Text
                Try
                    Me.Text = "Проверка адреса..."
                    Me.UseWaitCursor = True
                    Dim webClient = New WebClient()
                    Dim doc = webClient.DownloadString(LocalHost)
                    Dim Check = Regex.Match(doc, "\<title\b[^>]*\>\s*(?<Title>[\s\S]*?)\</title\>", RegexOptions.IgnoreCase).Groups("Title").Value
                    If Check <> "УТМ" Then
                        Me.Text = "Загрузка меню..."
                        Me.UseWaitCursor = True
                        webClient.Dispose()
                        frmMenu.Show()
                        Me.Close()
                    End If
                    Exit Sub
                Catch ex As Exception
                    MsgBox("Подключение не было произведено, проверьте адрес и повторите попытку")
                    ' This catch also resets the caption and the wait cursor, so the form is ready
                    ' for another pick.
                    Me.Text = ""
                    Me.UseWaitCursor = False
                    Exit Sub
                End Try
            End If
        End If

    End Sub

    Private Sub FrmIPSelect_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' With no arguments the saved list is loaded and then whatever LocalHost already holds is
        ' probed at once; on success the picker closes before the user can choose.
        If Args.Count = 0 Then
            If Not IsTEMP() Then
                ' Updater.exe, when present beside the program, is started without waiting for it
                ' to finish.
                If FileIO.FileSystem.FileExists(Application.StartupPath & "\Updater.exe") Then Process.Start(Application.StartupPath & "\Updater.exe")
                If FileIO.FileSystem.FileExists(PathCon(Application.StartupPath & "\Config.ini")) Then
                    Dim Count As String = ReadIni(PathCon(Application.StartupPath & "\Config.ini"), "UTM", "Count")
                    ' Keys 1..Count of the UTM section become list items in order; an empty or
                    ' zero Count adds nothing, and a Count that is not a number makes CInt throw.
                    If Not Count = "" Then
                        If CInt(Count) <> 0 Then
                            For i = 1 To CInt(Count)
                                ComboBox1.Items.Add(ReadIni(PathCon(Application.StartupPath & "\Config.ini"), "UTM", i))
                            Next i
                        End If
                    End If
                End If
                Try
                    Me.Text = "Проверка адреса..."
                    Dim webClient = New WebClient()
                    ' The page goes straight into UTMStartPage for frmMenu; if DownloadString
                    ' throws, the assignment never completes and the catch only clears the
                    ' caption, leaving the loaded list for the user.
                    UTMStartPage = webClient.DownloadString(LocalHost)
                    Dim Check = Regex.Match(UTMStartPage, "\<title\b[^>]*\>\s*(?<Title>[\s\S]*?)\</title\>", RegexOptions.IgnoreCase).Groups("Title").Value
                    If Check <> "УТМ" Then
                        Me.Text = "Загрузка меню..."
                        Me.UseWaitCursor = True
                        frmMenu.Show()
                        webClient.Dispose()
                        Me.Close()
                    End If
                Catch ex As Exception
                    Me.Text = ""
                End Try
            Else
                ' Running from an archive or temp folder shows the warning, and End then stops the
                ' whole application at once.
                MessageBox.Show("Программа запущенна из архива или временной папки." & vbNewLine & _
                                "Оптимальная работа невозможна." & vbNewLine & vbNewLine & _
                                "Распакуйте архив с программой и повторите запуск", _
                                "Внимание!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End
            End If
        ElseIf Args.Count >= 2 Then
            ' Only /setutmadr in any letter case is recognised; the second argument, lowercased,
            ' becomes the address, and any other first argument leaves the form blank.
            If Args.Item(0).ToLower = "/setutmadr" Then
                If Not IsTEMP() Then
                    If FileIO.FileSystem.FileExists(Application.StartupPath & "\Updater.exe") Then Process.Start(Application.StartupPath & "\Updater.exe")
                    LocalHost = Args.Item(1).ToLower
                    Try
                        Me.Text = "Проверка адреса..."
                        Dim webClient = New WebClient()
                        UTMStartPage = webClient.DownloadString(LocalHost)
                        Dim Check = Regex.Match(UTMStartPage, "\<title\b[^>]*\>\s*(?<Title>[\s\S]*?)\</title\>", RegexOptions.IgnoreCase).Groups("Title").Value
                        If Check <> "УТМ" Then
                            Me.Text = "Загрузка меню..."
                            Me.UseWaitCursor = True
                            frmMenu.Show()
                            webClient.Dispose()
                            Me.Close()
                        End If
                    Catch ex As Exception
                        MsgBox("Подключение не было произведено, проверьте адрес и повторите попытку")
                        Me.Text = ""
                        ' The saved list is loaded only when the command-line address fails, since
                        ' success closes this form.
                        If FileIO.FileSystem.FileExists(PathCon(Application.StartupPath & "\Config.ini")) Then
                            Dim Count As String = ReadIni(PathCon(Application.StartupPath & "\Config.ini"), "UTM", "Count")
                            If Not Count = "" Then
                                If CInt(Count) <> 0 Then
                                    For i = 1 To CInt(Count)
                                        ComboBox1.Items.Add(ReadIni(PathCon(Application.StartupPath & "\Config.ini"), "UTM", i))
                                    Next i
                                End If
                            End If
                        End If
                    End Try
                Else
                    MessageBox.Show("Программа запущенна из архива или временной папки." & vbNewLine & _
                                    "Оптимальная работа невозможна." & vbNewLine & vbNewLine & _
                                    "Распакуйте архив с программой и повторите запуск", _
                                    "Внимание!", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same probe-and-save sequence as the Enter handler, but triggered by a click and with the
    ''' Config.ini path passed through PathCon.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Text = ""
        If ComboBox1.Text <> "" Then
            If Mid(ComboBox1.Text, ComboBox1.Text.Length, 1) = "/" Then
                LocalHost = Mid(ComboBox1.Text, 1, ComboBox1.Text.Length - 1)
                Try
                    Me.Text = "Проверка адреса..."
                    Dim webClient = New WebClient()
                    Dim doc = webClient.DownloadString(LocalHost)
                    Dim Check = Regex.Match(doc, "\<title\b[^>]*\>\s*(?<Title>[\s\S]*?)\</title\>", RegexOptions.IgnoreCase).Groups("Title").Value
                    If Check <> "УТМ" Then
                        Me.Text = "Загрузка меню..."
                        Me.UseWaitCursor = True
                        Dim Count As String
                        Count = ReadIni(PathCon(Application.StartupPath & "\Config.ini"), "UTM", "Count")
                        WriteIni(PathCon(Application.StartupPath & "\Config.ini"), "UTM", Val(Count) + 1, Mid(ComboBox1.Text, 1, ComboBox1.Text.Length - 1))
                        WriteIni(PathCon(Application.StartupPath & "\Config.ini"), "UTM", "Count", Val(Count) + 1)
                        frmMenu.Show()
                        Me.Close()
                    End If
                    Exit Sub
                Catch ex As Exception
                    MsgBox("Подключение не было произведено, проверьте адрес и повторите попытку")
                End Try
            Else
                LocalHost = ComboBox1.Text
                Try
                    Me.Text = "Проверка адреса..."
                    Dim webClient = New WebClient()
                    Dim doc = webClient.DownloadString(LocalHost)
                    Dim Check = Regex.Match(doc, "\<title\b[^>]*\>\s*(?<Title>[\s\S]*?)\</title\>", RegexOptions.IgnoreCase).Groups("Title").Value
                    If Check <> "УТМ" Then
                        Me.Text = "Загрузка меню..."
                        Me.UseWaitCursor = True
                        Dim Count As String
                        Count = ReadIni(PathCon(Application.StartupPath & "\Config.ini"), "UTM", "Count")
                        WriteIni(PathCon(Application.StartupPath & "\Config.ini"), "UTM", Val(Count) + 1, ComboBox1.Text)
                        WriteIni(PathCon(Application.StartupPath & "\Config.ini"), "UTM", "Count", Val(Count) + 1)
                        frmMenu.Show()
                        Me.Close()
                    End If
                Catch ex As Exception
                    MsgBox("Подключение не было произведено, проверьте адрес и повторите попытку")
                End Try
            End If
        End If

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Each click flips the mode and clears and refills ComboBox1 from the matching source, so
        ' the list follows the current mode.
        OfflineMode = Not OfflineMode

        If OfflineMode Then
            ComboBox1.Items.Clear()
            Label1.Text = "FSRAR_ID для просмотра"
            ' Directory names under db\RSA become the items; the folder list is fetched once for
            ' the count and again for each item, and a missing db\RSA folder makes GetDirectories
            ' throw.
            For i = 0 To FileIO.FileSystem.GetDirectories(PathCon(Application.StartupPath & "\db\RSA\")).Count - 1
                With FileIO.FileSystem.GetDirectories(PathCon(Application.StartupPath & "\db\RSA\"))(i)
                    Dim DirInfo As System.IO.DirectoryInfo = FileIO.FileSystem.GetDirectoryInfo(.ToString)
                    ComboBox1.Items.Add(DirInfo.Name)
                End With
            Next i
            ' The button caption names the mode that the next click switches to.
            Button2.Text = "Режим ""Онлайн"""
        Else
            Button2.Text = "Режим ""Оффлайн"""
            Label1.Text = "Адрес подключения к УТМ"
            ComboBox1.Items.Clear()
            If FileIO.FileSystem.FileExists(PathCon(Application.StartupPath & "\Config.ini")) Then
                Dim Count As String = ReadIni(PathCon(Application.StartupPath & "\Config.ini"), "UTM", "Count")
                ' Count <> 0 compares a string with a number, so VB converts Count to a number
                ' first; an empty Count is stopped by the left side before that conversion runs.
                If Not Count = "" AndAlso Count <> 0 Then
                    For i = 1 To CInt(Count)
                        ComboBox1.Items.Add(ReadIni(PathCon(Application.StartupPath & "\Config.ini"), "UTM", i))
                    Next i
                End If
            End If
        End If

    End Sub
End Class
