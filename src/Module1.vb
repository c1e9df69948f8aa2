' Holds process-wide state and helpers for a program that drives a local UTM service over HTTP, by
' default at localhost:8080. Init has to run first: it reads the version into UTM_ver, then RSA
' and GOST, whose parsing branches on UTM_ver, and derives INN and GlobalRSAFolder, which later
' calls read. The request functions share one path: load an XML template from templates, replace
' placeholder texts such as #FSRAR_ID# with RSA and the call's arguments, save it under
' request_files, post it with RequestUTM, and return the reply's url text or an "error: " string.
' Act and repeal requests number themselves from counter files in GlobalRSAFolder.
Imports System.Environment
Imports System.Windows.Forms.Application
Imports System.Xml
Imports System.Reflection

Module Module1
    Public UTMStartPage As String
    ''' <summary>
    ''' Filled by Init through GetRSA and written into every #FSRAR_ID# placeholder and into
    ''' ClientId in RequestRepealWB, so a request built before Init carries whatever it held then,
    ''' initially empty.
    ''' </summary>
    Public RSA As String = ""
    ''' <summary>
    ''' Set by Init to GOST's value, or read from INN.txt in GlobalRSAFolder when that is empty;
    ''' CurrentCPP and ActWriteOfShow_v2 write it into their #INN# placeholder.
    ''' </summary>
    Public INN As String = ""
    ''' <summary>
    ''' Result of GetGOST; Get_INN's fallback cuts an INN out of it by taking the text between its
    ''' first and second hyphen.
    ''' </summary>
    Public GOST As String = ""
    ''' <summary>
    ''' Version text from GetUTM_version; GetRSA, GetGOST and GetCompanyName choose their parsing by
    ''' comparing against it, so it must be set before any of them runs.
    ''' </summary>
    Public UTM_ver As String = ""
    ''' <summary>
    ''' Base address of the local service; several functions here post to it directly even when they
    ''' are given a url argument.
    ''' </summary>
    Public LocalHost As String = "http://localhost:8080"
    ''' <summary>
    ''' Per-RSA folder under the startup path's db\RSA; it holds INN.txt and the act and repeal
    ''' counter files, so a different RSA starts its own numbering.
    ''' </summary>
    Public GlobalRSAFolder As String = ""
    ''' <summary>
    ''' Read only to build the empty-TTN_ID messages in the act and repeal functions, which drop its
    ''' last four characters and append "-FormBRegInfo.xml", e.g. "w1.xml" becomes
    ''' "w1-FormBRegInfo.xml".
    ''' </summary>
    Public LoadedTTNForAdvancedView As String = ""
    Public FormBForAdvancedView As String = ""

    Public OfflineMode As Boolean = False
    Public QuickAccept As Boolean = False

    Public strCancelAndNewRequest As String = "Не дожидаться результата и отправить новый запрос..."
    Public strCancelAndNewRequestWarning As String = " Не получив результата, невозможно будет проверить успешность предыдущего запроса!" + vbCrLf + vbCrLf + "Продолжить?"

    ''' <summary>
    ''' Rewrites the file in XmlDocument's own serialization by loading it and saving it to the same
    ''' path; any load or save failure is logged and not passed to the caller.
    ''' </summary>
    Public Sub ToNorm(ByVal filePath As String)
        Try
            Dim doc As XmlDocument = New XmlDocument
            doc.Load(filePath)
            doc.Save(filePath)
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the shared state in dependency order: the version first, then RSA, then GOST and INN.
    ''' GlobalRSAFolder is rebuilt after each step so that it names the RSA known at that point, and
    ''' it must be final before INN.txt is read or written.
    ''' </summary>
    Public Sub Init()
        Try
            ' Logging is set up before anything else so that failures in the network steps below
            ' can be recorded.
            ErrorLog.LogInit()
            ' RSA still holds its earlier value here, empty on a first call, so this first folder
            ' is the bare db\RSA path.
            GlobalRSAFolder = PathCon(Application.StartupPath + "\db\RSA\" + RSA)
            ' The version is fetched before RSA and GOST because both select their parsing by
            ' UTM_ver; an exception here skips every later step.
            UTM_ver = GetUTM_version(LocalHost)
            GlobalRSAFolder = PathCon(Application.StartupPath + "\db\RSA\" + RSA)
            ' GetRSA returns the text "0" when it fails, and the folder built on the next line
            ' then ends in that text.
            RSA = GetRSA(LocalHost)
            GlobalRSAFolder = PathCon(Application.StartupPath + "\db\RSA\" + RSA)
            ' INN is taken straight from GOST; when GetGOST fails it returns Nothing, which VB's
            ' string comparison treats as equal to "", so the INN.txt fallback below still runs.
            GOST = GetGOST(LocalHost)
            INN = GOST
            GlobalRSAFolder = PathCon(Application.StartupPath + "\db\RSA\" + RSA)
            ' Fallback for an empty INN: read it from INN.txt in the RSA folder, or create that
            ' file when it is missing.
            If INN = "" Then
                If My.Computer.FileSystem.FileExists(PathCon(GlobalRSAFolder + "\INN.txt")) Then
                    INN = My.Computer.FileSystem.ReadAllText(PathCon(GlobalRSAFolder + "\INN.txt"))
                Else
                    If INN = "" Then
                    End If
                    ' On this path INN is still empty, so the file is created with empty text, and
                    ' later runs read that same empty text until the file is filled.
                    My.Computer.FileSystem.WriteAllText(PathCon(GlobalRSAFolder + "\INN.txt"), INN, False)
                End If
            End If
        Catch ex As Exception
            ' A failure at any step skips the remaining ones, so later fields keep the values they
            ' had before the call.
            ErrorLog.ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the installed spreadsheet application's major version number to a release name,
    ''' returning "" when none is registered or when automation fails.
    ''' </summary>
    Public Function GetExcelVersion() As String
        Try
            ' Looks up the ProgID without starting the application, so a machine without it
            ' returns "" quickly.
            If Type.GetTypeFromProgID("Excel.Application") Is Nothing Then
                Return ""
            Else
                ' Late-bound automation: this starts an instance of the application, and its
                ' Version property is read through it.
                Dim xlApp As Object = CreateObject("Excel.Application")
                Dim strver As String
                Dim findVer As Double
                ' Val reads the leading number and Ceiling rounds it up, so "16.0" gives 16 and
                ' maps to "2016", while "14.5" would give 15 and map to "2013".
                findVer = Math.Ceiling(Val(xlApp.Version.ToString()))
                If findVer = 9 Then
                    strver = "2000"
                ElseIf findVer = 10 Then
                    strver = "XP"
                ElseIf findVer = 11 Then
                    strver = "2003"
                ElseIf findVer = 12 Then
                    strver = "2007"
                ElseIf findVer = 14 Then
                    strver = "2010"
                ElseIf findVer = 15 Then
                    strver = "2013"
                ElseIf findVer = 16 Then
                    strver = "2016"
                Else
                    ' Numbers with no name in this table, such as 13 or 17, come back as the raw
                    ' version text with a trailing "?", e.g. "17.0?".
                    strver = xlApp.Version.ToString & "?"
                End If
                Return strver
            End If
        Catch ex As Exception
            ' Any automation error yields "" as well, the same result as no installation.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Converts Windows-style separators for Unix hosts, e.g. "db\RSA\x" becomes "db/RSA/x"; on any
    ''' other platform the path is returned unchanged.
    ''' </summary>
    Public Function PathCon(ByVal path As String) As String
        ' OSPlatform is the name of the current PlatformID value; only the exact text "Unix"
        ' triggers the conversion.
        Dim OSPlatform As String = My.Computer.Info.OSPlatform.ToString()
        If OSPlatform = "Unix" Then
            Return path.Replace("\", "/")
        End If
        Return path
    End Function


    ''' <summary>
    ''' Gets the service version in up to three tries. It first asks /info/version and returns any
    ''' reply other than a fixed text as it is; on that text, or if the request throws, it downloads
    ''' the URL page and parses it instead. Parsing takes the text between the first "&lt;pre&gt;"
    ''' and the following "&lt;/pre", then returns the characters after its first colon up to the
    ''' end of that line.
    ''' </summary>
    Public Function GetUTM_version(ByVal URL As String) As String
        Dim strStart, strFinish As Integer
        Dim strMid As String = ""
        Dim strCard As String = ""

        Dim isColon As Boolean
        Dim begi, endi As Integer

        Dim strStart1, strFinish1 As Integer
        Dim strMid1 As String = ""
        Dim isColon1 As Boolean

        Dim strStart2, strFinish2 As Integer
        Dim strMid2 As String = ""
        Dim isColon2 As Boolean

        'Отработка версии УТМ 1.0 через сервис
        Dim strRet As String = ""
        ' One WebClient serves every stage, including the retries in both Catch blocks and the
        ' last /info/version request.
        Dim tmp As New System.Net.WebClient()
        Try
            Try
                strRet = tmp.DownloadString(LocalHost + "/info/version")
                ' A reply equal to this fixed text is treated as the endpoint being absent, and
                ' the start page is parsed instead.
                If strRet = "Нет такой страницы!" Then
                    strRet = tmp.DownloadString(URL)
                    Dim tmpStr As String = ""
                    ' Scans with 5-character windows: the first "<pre>" fixes strStart just past
                    ' the tag, and the first "</pre" after it ends the slice. Without a closing
                    ' tag strMid keeps everything after "<pre>"; without "<pre>" it stays empty
                    ' and so does the result.
                    For t As Integer = 1 To strRet.Length
                        tmpStr = Mid(strRet, t, 5)
                        If tmpStr = "<pre>" Then
                            ' strStart is 0, which equals Nothing for an Integer, until the first
                            ' "<pre>", so later "<pre>" tags do not move the start.
                            If strStart = Nothing Then
                                strStart = t + 5
                            End If
                            strMid = Mid(strRet, strStart)
                        End If
                        If tmpStr = "</pre" Then
                            If strFinish = 0 Then strFinish = t
                            strMid = Mid(strRet, strStart, strFinish - strStart)
                            Exit For
                        End If
                    Next

                    ' Both markers go back to 0 so the colon scan below can reuse strStart for the
                    ' colon position.
                    strStart = Nothing
                    strFinish = Nothing
                    ' Worked trace: for strMid "Ver:2.0" followed by a line feed, the colon is at
                    ' 4, so strStart is 4; at h = 7 strCard becomes Mid(strMid, 5, 3) = "2.0" and
                    ' the next character is the line feed, ending the loop. Any space after the
                    ' colon is kept, and with no line break strCard runs to the end of strMid.
                    For h As Integer = 1 To strMid.Length
                        If Mid(strMid, h, 1) = ":" Then
                            If strStart = Nothing Then strStart = h
                            strCard = Mid(strMid, strStart + 1)
                            isColon = True
                        End If
                        If isColon Then strCard = Mid(strMid, strStart + 1, h - strStart)
                        tmpStr = Mid(strMid, h + 1, 1)
                        If tmpStr = vbLf Or tmpStr = vbCrLf OrElse tmpStr = vbCr Then Exit For
                    Next
                    Return strCard
                End If
                tmp.Dispose()
                ' A reply other than the fixed text is returned verbatim, with no parsing.
                Return strRet
            Catch exc As Exception
                ' The first request threw, so the URL page is parsed with the same steps as above,
                ' using its own set of variables.
                strRet = tmp.DownloadString(URL)
                Dim tmpStr1 As String = ""
                For t As Integer = 1 To strRet.Length
                    tmpStr1 = Mid(strRet, t, 5)
                    If tmpStr1 = "<pre>" Then
                        If strStart1 = Nothing Then
                            strStart1 = t + 5
                        End If
                        strMid1 = Mid(strRet, strStart1)
                    End If
                    If tmpStr1 = "</pre" Then
                        If strFinish1 = 0 Then strFinish1 = t
                        strMid1 = Mid(strRet, strStart1, strFinish1 - strStart1)
                        Exit For
                    End If
                Next

                strStart1 = Nothing
                strFinish1 = Nothing
                For h1 As Integer = 1 To strMid1.Length
                    If Mid(strMid1, h1, 1) = ":" Then
                        If strStart1 = Nothing Then strStart1 = h1
                        strCard = Mid(strMid1, strStart1 + 1)
                        isColon1 = True
                    End If
                    If isColon1 Then strCard = Mid(strMid1, strStart1 + 1, h1 - strStart1)
                    tmpStr1 = Mid(strMid1, h1 + 1, 1)
                    If tmpStr1 = vbLf Or tmpStr1 = vbCrLf OrElse tmpStr1 = vbCr Then Exit For
                Next
                Return strCard
            End Try
        Catch ex1 As Exception
            ' Reached only when the parsing inside the first Catch also threw; the page is
            ' downloaded and parsed a third time, and an exception here propagates to the caller.
            strRet = tmp.DownloadString(URL)
            Dim tmpStr2 As String = ""
            For t As Integer = 1 To strRet.Length
                tmpStr2 = Mid(strRet, t, 5)
                If tmpStr2 = "<pre>" Then
                    If strStart2 = Nothing Then
                        strStart2 = t + 5
                    End If
                    strMid2 = Mid(strRet, strStart2)
                End If
                If tmpStr2 = "</pre" Then
                    If strFinish2 = 0 Then strFinish2 = t
                    strMid2 = Mid(strRet, strStart2, strFinish2 - strStart2)
                    Exit For
                End If
            Next

            strStart2 = Nothing
            strFinish2 = Nothing
            For h2 As Integer = 1 To strMid2.Length
                If Mid(strMid2, h2, 1) = ":" Then
                    If strStart2 = Nothing Then strStart2 = h2
                    strCard = Mid(strMid2, strStart2 + 1)
                    isColon2 = True
                End If
                If isColon2 Then strCard = Mid(strMid2, strStart2 + 1, h2 - strStart2)
                tmpStr2 = Mid(strMid2, h2 + 1, 1)
                If tmpStr2 = vbLf Or tmpStr2 = vbCrLf OrElse tmpStr2 = vbCr Then Exit For
            Next
        End Try


        'Отработка версии УТМ 1.1 через сервис
        If strCard = "" Then
            ' Only the outer Catch path can arrive here, since every earlier path returns;
            ' /info/version is asked once more, and its fixed text or any failure gives "".
            Try
                strRet = tmp.DownloadString(LocalHost + "/info/version")
                If strRet = "Нет такой страницы!" Then
                    Return ""
                Else
                    Return strRet
                End If
            Catch ex As Exception
                ErrorLog.ErrorLogWrite(ex)
                Return ""
            End Try
        End If
        Return strCard
    End Function

    ''' <summary>
    ''' Extracts the RSA identifier in a way chosen by UTM_ver: by parsing the start page or the
    ''' /info/certificate/RSA page for 2.0.2 to 2.0.4, or through X_509_for_utm for 2.1.6, 3.0.8 and
    ''' 4.0.2. Other versions try GetAtrib_Single on /diagnosis first, then page parsing, then
    ''' X_509_for_utm. A failure outside the inner handler is logged and the text "0" is returned.
    ''' </summary>
    Public Function GetRSA(ByVal URL As String) As String
        Dim strStart, strFinish As Integer, strMid As String = "", strCard As String = ""
        Dim isColon As Boolean, begi, endi As Integer
        Try
            Select Case UTM_ver
                Case "2.0.2"
                    Dim cmd As String = ""
                    Dim tmp As New System.Net.WebClient()
                    cmd = tmp.DownloadString(URL)
                    Dim tmpStr As String = ""

                    For t As Integer = 1 To cmd.Length
                        ' Until the marker is seen the scan compares 19-character windows;
                        ' afterwards it compares single characters 19 positions ahead, that is, in
                        ' the text following the marker, looking for the closing double quote.
                        If isColon = False Then tmpStr = Mid(cmd, t, 19) Else tmpStr = Mid(cmd, t + 19, 1)
                        ' Worked example: for a start page containing <pre id="FSRAR-RSA-12345">,
                        ' strStart points at "1", the quote after "5" sets endi, and the slice
                        ' returns "12345" without the prefix.
                        If tmpStr = "<pre id=" + Chr(34) + "FSRAR-RSA-" Then
                            If strStart = Nothing Then
                                strStart = t + 19
                            End If
                            strMid = Mid(cmd, strStart)
                            isColon = True
                        End If
                        If tmpStr = Chr(34) Then
                            endi = t + 19
                            strMid = Mid(cmd, strStart, endi - strStart)
                            Exit For
                        End If
                    Next
                    Return strMid
                Case "2.0.3"
                    Dim cmd1 As String = ""
                    Dim tmp1 As New System.Net.WebClient()
                    ' This branch reads the certificate page; the 33-character marker includes the
                    ' "FSRAR-RSA-" prefix, so only the part after it is kept.
                    cmd1 = tmp1.DownloadString(URL + "/info/certificate/RSA")
                    Dim tmpStr1 As String = ""
                    Dim tmp11 As String = ""

                    For t1 As Integer = 1 To cmd1.Length
                        If isColon = False Then tmpStr1 = Mid(cmd1, t1, 33) Else tmpStr1 = Mid(cmd1, t1 + 33, 1)
                        If tmpStr1 = "<h1>Certificate alias: FSRAR-RSA-" Then
                            If strStart = Nothing Then
                                strStart = t1 + 33
                            End If
                            tmp11 = Mid(cmd1, strStart)
                            isColon = True
                        End If
                        ' The value ends at the next "<", the start of whatever tag follows the
                        ' alias text.
                        If tmpStr1 = "<" Then
                            endi = t1 + 33
                            tmp11 = Mid(cmd1, strStart, endi - strStart)
                            Exit For
                        End If
                    Next
                    ' A trailing "_E" is dropped, e.g. alias text "12345_E" returns "12345". When
                    ' the marker is absent tmp11 is empty, Mid gets start -1 and throws, which
                    ' sends the call to the outer handler.
                    If Mid(tmp11, tmp11.Length - 1, 2) = "_E" Then
                        tmp11 = Mid(tmp11, 1, tmp11.Length - 2)
                    End If
                    Return tmp11
                ' Identical to the 2.0.3 branch, including the "_E" trimming and the empty-result
                ' behaviour.
                Case "2.0.4"
                    Dim cmd2 As String = ""
                    Dim tmp2 As New System.Net.WebClient()
                    cmd2 = tmp2.DownloadString(URL + "/info/certificate/RSA")
                    Dim tmpStr2 As String = ""
                    Dim tmp22 As String = ""

                    For t2 As Integer = 1 To cmd2.Length
                        If isColon = False Then tmpStr2 = Mid(cmd2, t2, 33) Else tmpStr2 = Mid(cmd2, t2 + 33, 1)
                        If tmpStr2 = "<h1>Certificate alias: FSRAR-RSA-" Then
                            If strStart = Nothing Then
                                strStart = t2 + 33
                            End If
                            tmp22 = Mid(cmd2, strStart)
                            isColon = True
                        End If
                        If tmpStr2 = "<" Then
                            endi = t2 + 33
                            tmp22 = Mid(cmd2, strStart, endi - strStart)
                            Exit For
                        End If
                    Next
                    If Mid(tmp22, tmp22.Length - 1, 2) = "_E" Then
                        tmp22 = Mid(tmp22, 1, tmp22.Length - 2)
                    End If
                    Return tmp22
                ' For these versions the URL argument is ignored, the lookup goes to LocalHost
                ' through X_509_for_utm, and its result is returned unchanged.
                Case "2.1.6"
                    Return X_509_for_utm.GetCertDataFromUTM_RSA(LocalHost, "")
                Case "3.0.8"
                    Return X_509_for_utm.GetCertDataFromUTM_RSA(LocalHost, "")
                Case "4.0.2"
                    Return X_509_for_utm.GetCertDataFromUTM_RSA(LocalHost, "")
                Case Else
                    ' Unknown versions first ask GetAtrib_Single for the CN attribute at
                    ' /diagnosis; only an empty answer moves on to the certificate page.
                    Dim RSATry As String = GetAtrib_Single(LocalHost + "/diagnosis", "CN")
                    If RSATry <> "" Then
                        Return RSATry
                    Else
                        Try
                            Dim cmd1 As String = ""
                            Dim tmp1 As New System.Net.WebClient()
                            cmd1 = tmp1.DownloadString(URL + "/info/certificate/RSA")
                            Dim tmpStr1 As String = ""
                            Dim tmp11 As String = ""

                            For t1 As Integer = 1 To cmd1.Length
                                If isColon = False Then tmpStr1 = Mid(cmd1, t1, 33) Else tmpStr1 = Mid(cmd1, t1 + 33, 1)
                                If tmpStr1 = "<h1>Certificate alias: FSRAR-RSA-" Then
                                    If strStart = Nothing Then
                                        strStart = t1 + 33
                                    End If
                                    tmp11 = Mid(cmd1, strStart)
                                    isColon = True
                                End If
                                If tmpStr1 = "<" Then
                                    endi = t1 + 33
                                    tmp11 = Mid(cmd1, strStart, endi - strStart)
                                    Exit For
                                End If
                            Next
                            If Mid(tmp11, tmp11.Length - 1, 2) = "_E" Then
                                tmp11 = Mid(tmp11, 1, tmp11.Length - 2)
                            End If
                            Return tmp11
                        Catch exx As Exception
                            ' If the page parsing throws, including the empty-result case of the
                            ' "_E" check, the error is logged and X_509_for_utm is asked instead.
                            ErrorLog.ErrorLogWrite(exx)
                            Return X_509_for_utm.GetCertDataFromUTM_RSA(LocalHost, "")
                        End Try
                    End If
            End Select
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            ' The return type is String, so the integer 0 comes back as the text "0", which Init
            ' then stores as RSA.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Gets the value stored in GOST by a method chosen by UTM_ver: start-page parsing for 2.0.2,
    ''' the certificate alias from /info/certificate/GOST for 2.0.3 and 2.0.4, X_509_for_utm for
    ''' 2.1.6, an organization reply for versions starting with "4", and a chain of fallbacks
    ''' otherwise. Errors not handled inside a branch are logged and Nothing is returned.
    ''' </summary>
    Public Function GetGOST(ByVal URL As String) As String
        Dim strStart, strFinish As Integer, strMid As String = "", strCard As String = ""
        Dim isColon As Boolean, begi, endi As Integer
        Try
            Select Case UTM_ver
                Case "2.0.2"
                    Dim cmd3 As String = ""
                    Dim tmp3 As New System.Net.WebClient()
                    ' UTF-8 decoding is set so that the Cyrillic heading compared below matches
                    ' the downloaded text.
                    tmp3.Encoding = New System.Text.UTF8Encoding()
                    cmd3 = tmp3.DownloadString(URL)
                    Dim tmpStr3 As String = ""
                    For t As Integer = 1 To cmd3.Length
                        ' The 24-character window looks for the certificate heading; once it is
                        ' found, the page is cut to start there, so the next search finds the
                        ' first <pre id=" after the heading rather than an earlier one.
                        tmpStr3 = Mid(cmd3, t, 24)
                        If tmpStr3 = "<h3>Сертификат ГОСТ</h3>" Then

                            cmd3 = Mid(cmd3, t)

                            For t2 As Integer = 1 To cmd3.Length
                                ' Same window technique as GetRSA's 2.0.2 branch: after the
                                ' 9-character <pre id=" marker, the value runs up to the next
                                ' double quote and nothing is stripped from it.
                                If isColon = False Then tmpStr3 = Mid(cmd3, t2, 9) Else tmpStr3 = Mid(cmd3, t2 + 9, 1)
                                If tmpStr3 = "<pre id=" + Chr(34) Then
                                    If strStart = Nothing Then
                                        strStart = t2 + 9
                                    End If
                                    strMid = Mid(cmd3, strStart)
                                    isColon = True
                                End If
                                If tmpStr3 = Chr(34) Then
                                    endi = t2 + 9
                                    strMid = Mid(cmd3, strStart, endi - strStart)
                                    Exit For
                                End If
                            Next

                        End If
                    Next
                    Return strMid
                Case "2.0.3"
                    Dim cmd4 As String = ""
                    Dim tmp4 As New System.Net.WebClient()
                    cmd4 = tmp4.DownloadString(URL + "/info/certificate/GOST")
                    Dim tmpStr4 As String = ""
                    Dim tmp44 As String = ""

                    For t As Integer = 1 To cmd4.Length
                        If isColon = False Then tmpStr4 = Mid(cmd4, t, 23) Else tmpStr4 = Mid(cmd4, t + 23, 1)
                        ' Unlike GetRSA, this 23-character marker stops before any prefix, so the
                        ' whole alias up to the next "<" is returned, e.g. <h1>Certificate alias:
                        ' ABC-123</h1> gives "ABC-123"; no "_E" is trimmed.
                        If tmpStr4 = "<h1>Certificate alias: " Then
                            If strStart = Nothing Then
                                strStart = t + 23
                            End If
                            tmp44 = Mid(cmd4, strStart)
                            isColon = True
                        End If
                        If tmpStr4 = "<" Then
                            endi = t + 23
                            tmp44 = Mid(cmd4, strStart, endi - strStart)
                            Exit For
                        End If
                    Next
                    Return tmp44
                Case "2.0.4"
                    Dim cmd5 As String = ""
                    Dim tmp5 As New System.Net.WebClient()
                    cmd5 = tmp5.DownloadString(URL + "/info/certificate/GOST")
                    Dim tmpStr5 As String = ""
                    Dim tmp55 As String = ""

                    For t As Integer = 1 To cmd5.Length
                        If isColon = False Then tmpStr5 = Mid(cmd5, t, 23) Else tmpStr5 = Mid(cmd5, t + 23, 1)
                        If tmpStr5 = "<h1>Certificate alias: " Then
                            If strStart = Nothing Then
                                strStart = t + 23
                            End If
                            tmp55 = Mid(cmd5, strStart)
                            isColon = True
                        End If
                        If tmpStr5 = "<" Then
                            endi = t + 23
                            tmp55 = Mid(cmd5, strStart, endi - strStart)
                            Exit For
                        End If
                    Next
                    Return tmp55
                ' An empty result or an exception leaves the Select without a Return, so for this
                ' version the function ends and returns Nothing.
                Case "2.1.6"
                    Try
                        Dim InnUtm As String = X_509_for_utm.GetCertDataFromUTM_INN(LocalHost, "")
                        If InnUtm <> "" Then
                            Return InnUtm
                        End If
                    Catch
                    End Try
                Case Else
                    ' Any version text whose first character is "4" reads /api/gost/orginfo
                    ' instead of certificate pages.
                    If Left(UTM_ver, 1) = "4" Then
                        Dim tmp_ As String = ""
                        Dim ret() As String
                        tmp_ = New System.Net.WebClient().DownloadString(New System.Uri(URL + "/api/gost/orginfo"))
                        ' The reply is split by hand: the first character is dropped, the rest is
                        ' cut at commas, quotes are removed and each piece is cut at colons.
                        ' Example: {"inn":"123","x":"y"} gives the pieces inn:123 and x:y}, so
                        ' "123" is returned; without an "inn" key the result is "".
                        ret = Mid(tmp_, 2, tmp_.Length - 1).Split(","c)
                        For Each il As String In ret
                            Dim vv() As String = il.Replace(Chr(34), "").Split(":"c)
                            If vv(0) = "inn" Then Return vv(1)
                        Next
                        Return ""
                    End If
                    Dim tmp56_ As String = ""
                    Try
                        ' Other versions try X_509_for_utm first and only parse the certificate
                        ' page when it returns empty text.
                        tmp56_ = X_509_for_utm.GetCertDataFromUTM_INN(LocalHost, "")
                        If tmp56_ <> "" Then
                            Return tmp56_
                        End If
                        Dim cmd56 As String = ""
                        Dim tmp56 As New System.Net.WebClient()
                        cmd56 = tmp56.DownloadString(URL + "/info/certificate/GOST")
                        Dim tmpStr56 As String = ""

                        For t As Integer = 1 To cmd56.Length
                            If isColon = False Then tmpStr56 = Mid(cmd56, t, 23) Else tmpStr56 = Mid(cmd56, t + 23, 1)
                            If tmpStr56 = "<h1>Certificate alias: " Then
                                If strStart = Nothing Then
                                    strStart = t + 23
                                End If
                                tmp56_ = Mid(cmd56, strStart)
                                isColon = True
                            End If
                            If tmpStr56 = "<" Then
                                endi = t + 23
                                tmp56_ = Mid(cmd56, strStart, endi - strStart)
                                Exit For
                            End If
                        Next
                    Catch
                        ' If either step throws, the page is fetched and parsed once more with its
                        ' own start and flag variables, so values left by the failed attempt do
                        ' not shift the slice.
                        Dim strStartRetry As Integer, isColonRetry As Boolean
                        Dim cmdRetry As String = ""
                        Dim tmpRetry As New System.Net.WebClient()
                        cmdRetry = tmpRetry.DownloadString(URL + "/info/certificate/GOST")
                        Dim tmpStrRetry As String = ""

                        For t As Integer = 1 To cmdRetry.Length
                            If isColonRetry = False Then tmpStrRetry = Mid(cmdRetry, t, 23) Else tmpStrRetry = Mid(cmdRetry, t + 23, 1)
                            If tmpStrRetry = "<h1>Certificate alias: " Then
                                If strStartRetry = Nothing Then
                                    strStartRetry = t + 23
                                End If
                                tmp56_ = Mid(cmdRetry, strStartRetry)
                                isColonRetry = True
                            End If
                            If tmpStrRetry = "<" Then
                                endi = t + 23
                                tmp56_ = Mid(cmdRetry, strStartRetry, endi - strStartRetry)
                                Exit For
                            End If
                        Next
                    End Try
                    ' If the retry finds no marker, tmp56_ keeps whatever the earlier steps
                    ' stored, which may be "".
                    Return tmp56_
            End Select
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            ' Nothing, not "", is returned on failure; Init's comparison with "" still treats it
            ' as empty.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the INN from X_509_for_utm; only if that call throws does it derive one from GOST,
    ''' taking the text between the first and second hyphen. A 12-character result starting with
    ''' "000" is cut to its last 10 characters, so GOST "A-000123456789-B" gives "0123456789". With
    ''' no hyphen the result is ""; an error in this fallback is logged and Nothing is returned.
    ''' </summary>
    Public Function Get_INN(ByVal URL As String) As String
        Try
            Get_INN = X_509_for_utm.GetCertDataFromUTM_INN(LocalHost, "")
        Catch
            Dim get_INN2 As String = "", get_INN3 As String = "", isColon_ As Boolean
            Try
                For i As Integer = 1 To GOST.Length
                    If Mid(GOST, i, 1) = "-" And isColon_ = False Then
                        get_INN2 = Right(GOST, GOST.Length - i)
                        For u As Integer = 1 To get_INN2.Length
                            If Mid(get_INN2, u, 1) = "-" Then
                                get_INN3 = Left(get_INN2, u - 1)
                                Exit For
                            End If
                        Next
                        ' When the remainder holds no further hyphen, get_INN3 is still empty and
                        ' takes the whole remainder, e.g. GOST "A-123" gives "123".
                        If get_INN2 <> "" And get_INN3 = "" Then get_INN3 = get_INN2
                        If get_INN3.Length = 12 Then
                            If Left(get_INN3, 3) = "000" Then
                                get_INN3 = Right(get_INN3, 10)
                            End If
                        End If
                        isColon_ = True
                        Exit For
                    End If
                Next
                Return get_INN3
            Catch ex As Exception
                ErrorLog.ErrorLogWrite(ex)
            End Try
        End Try
    End Function


    ''' <summary>
    ''' Validates the check digits of a 10- or 12-character number; every other length, including 0,
    ''' returns False. Digits are taken with Mid and multiplied through VB's implicit
    ''' string-to-number conversion, so a non-digit character raises InvalidCastException, which
    ''' this function does not catch.
    ''' </summary>
    Public Function CheckINN(ByVal cINN As String) As Boolean
        CheckINN = False
        Select Case cINN.Length
            ' Worked example: for "1234567894" the weighted sum of the first nine digits is
            ' 2+8+30+12+25+54+28+48+72 = 279, 279 mod 11 = 4, mod 10 still 4, which equals the
            ' tenth digit, so the result is True.
            Case 10
                'контрольная сумма - это остаток от деления суммы (2*N1+4*N2+10*N3+3*N4+5*N5+9*N6+4*N7+6*N8+8*N9) на 11. 
                'Остаток от деления на 11 проверяется на совпадение с десятым знаком ИНН. Если сумма больше 9, остаток от деления на 11 еще раз делится на 10. 
                'Остаток проверяется на совпадение с десятым знаком ИНН.
                If ((2 * Mid(cINN, 1, 1) + 4 * Mid(cINN, 2, 1) + 10 * Mid(cINN, 3, 1) + 3 * Mid(cINN, 4, 1) + 5 * Mid(cINN, 5, 1) + 9 * Mid(cINN, 6, 1) + 4 * Mid(cINN, 7, 1) + 6 * Mid(cINN, 8, 1) + 8 * Mid(cINN, 9, 1)) Mod 11) Mod 10 = Mid(cINN, 10, 1) Then CheckINN = True Else CheckINN = False
            Case 12
                'контрольная сумма - это остаток от деления суммы (7*N1+2*N2+4*N3+10*N4+3*N5+5*N6+9*N7+4*N8+6*N9+8*N10+0*N11) на 11. 
                'Остаток от деления на 11 проверяется на совпадение с 11-м знаком ИНН. Если сумма больше 9, остаток от деления на 11 еще раз делится на 10. 
                'Остаток проверяется на совпадение с 11-м знаком ИНН. Число N12 проверяется при использовании алгоритма для проверки с 10-го знака.
                Dim kon1 As Integer = ((7 * Mid(cINN, 1, 1) + 2 * Mid(cINN, 2, 1) + 4 * Mid(cINN, 3, 1) + 10 * Mid(cINN, 4, 1) + 3 * Mid(cINN, 5, 1) + 5 * Mid(cINN, 6, 1) + 9 * Mid(cINN, 7, 1) + 4 * Mid(cINN, 8, 1) + 6 * Mid(cINN, 9, 1) + 8 * Mid(cINN, 10, 1)) Mod 11) Mod 10
                ' Continuing with the eleven digits "12345678904", the sum is 282 and 282 mod 11 =
                ' 7, so "123456789047" passes both checks and returns True.
                Dim kon2 As Integer = ((3 * Mid(cINN, 1, 1) + 7 * Mid(cINN, 2, 1) + 2 * Mid(cINN, 3, 1) + 4 * Mid(cINN, 4, 1) + 10 * Mid(cINN, 5, 1) + 3 * Mid(cINN, 6, 1) + 5 * Mid(cINN, 7, 1) + 9 * Mid(cINN, 8, 1) + 4 * Mid(cINN, 9, 1) + 6 * Mid(cINN, 10, 1) + 8 * Mid(cINN, 11, 1)) Mod 11) Mod 10
                If kon1 = Mid(cINN, 11, 1) And kon2 = Mid(cINN, 12, 1) Then CheckINN = True Else CheckINN = False
        End Select
    End Function

    ''' <summary>
    ''' Reports whether the program runs from inside the temp folder by comparing the start of
    ''' Application.StartupPath with the temp path. Only that prefix is compared, so a sibling
    ''' folder whose name merely begins with the temp path, like "C:\Temp2" for "C:\Temp", also
    ''' counts.
    ''' </summary>
    Public Function IsTEMP() As Boolean
        IsTEMP = False
        Dim myTemp As String = My.Computer.FileSystem.SpecialDirectories.Temp
        If Mid(Application.StartupPath, 1, myTemp.Length) = myTemp Then
            IsTEMP = True
        End If
    End Function

    ''' <summary>
    ''' Builds QueryAPSingle.xml from its template with RSA and the given INN_, posts it to url +
    ''' "/opt/in/QueryAP", and returns the text of the reply's last url element, or "" when there is
    ''' none. Unlike most functions here it has no error-element fallback, and on any failure it
    ''' logs and returns Nothing.
    ''' </summary>
    Public Function QueryAP(ByVal url As String, ByVal INN_ As String) As String
        Try
            Dim xmlFile As System.Xml.XmlDocument
            xmlFile = New System.Xml.XmlDocument()
            ' Template and request paths are relative, so they resolve against the current working
            ' directory, not the startup folder.
            xmlFile.Load("templates/QueryAPSingle.xml")
            For Each el In xmlFile.GetElementsByTagName("ns:FSRAR_ID")
                Dim il As XmlElement = CType(el, XmlElement)
                ' Only text exactly equal to the placeholder is replaced; an element with no child
                ' node has no FirstChild and throws into the Catch below.
                If il.FirstChild.Value = "#FSRAR_ID#" Then
                    il.FirstChild.Value = RSA
                End If
            Next
            For Each el In xmlFile.GetElementsByTagName("qp:Value")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#INN#" Then
                    il.FirstChild.Value = INN_
                End If
                ' The save sits inside the qp:Value loop, so the file is written once per such
                ' element, and the last write carries every replacement made so far.
                If My.Computer.FileSystem.FileExists("request_files\QueryAPSingle.xml") Then
                    My.Computer.FileSystem.DeleteFile("request_files\QueryAPSingle.xml")
                    xmlFile.Save("request_files\QueryAPSingle.xml")
                Else
                    xmlFile.Save("request_files\QueryAPSingle.xml")
                End If
            Next
            Dim strRes As String = ""
            Dim docRest As New XmlDocument()
            ' With no resolver, DTDs or external entities in the service's reply are not fetched
            ' while parsing.
            docRest.XmlResolver = Nothing
            Dim strAns As String = RequestUTM(url + "/opt/in/QueryAP", "request_files\QueryAPSingle.xml")
            ' LoadXml throws on an empty or non-XML reply, which the Catch turns into a logged
            ' error and a Nothing result.
            docRest.LoadXml(strAns)
            ' If the reply has several url elements, the last one wins.
            For Each el2 In docRest.GetElementsByTagName("url")
                Dim il2 As XmlElement = CType(el2, XmlElement)
                strRes = il2.FirstChild.Value
            Next
            QueryAP = strRes
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow as QueryAP with #CODE# filled from AlcoCode and posted to /opt/in/QueryAP_v2. When
    ''' the reply has no url, the inner text of the last A element becomes "error: " plus that text,
    ''' and exceptions also return "error: " plus the message, so callers can test for the "error: "
    ''' prefix.
    ''' </summary>
    Public Function QueryAPCode(ByVal url As String, ByVal AlcoCode As String) As String
        Try
            Dim xmlFile As System.Xml.XmlDocument
            xmlFile = New System.Xml.XmlDocument()
            xmlFile.Load("templates/QueryAPCode.xml")
            For Each el In xmlFile.GetElementsByTagName("ns:FSRAR_ID")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#FSRAR_ID#" Then
                    il.FirstChild.Value = RSA
                End If
            Next
            For Each el In xmlFile.GetElementsByTagName("qp:Value")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#CODE#" Then
                    il.FirstChild.Value = AlcoCode
                End If
                If My.Computer.FileSystem.FileExists("request_files\QueryAPCode.xml") Then
                    My.Computer.FileSystem.DeleteFile("request_files\QueryAPCode.xml")
                    xmlFile.Save("request_files\QueryAPCode.xml")
                Else
                    xmlFile.Save("request_files\QueryAPCode.xml")
                End If
            Next
            Dim strRes As String = ""
            Dim docRest As New XmlDocument()
            docRest.XmlResolver = Nothing
            Dim strAns As String = RequestUTM(url + "/opt/in/QueryAP_v2", "request_files\QueryAPCode.xml")
            docRest.LoadXml(strAns)
            For Each el2 In docRest.GetElementsByTagName("url")
                Dim il2 As XmlElement = CType(el2, XmlElement)
                strRes = il2.FirstChild.Value
            Next
            If strRes = "" Then
                For Each el2 In docRest.GetElementsByTagName("A")
                    Dim il2 As XmlElement = CType(el2, XmlElement)
                    strRes = "error: " & il2.InnerText
                Next
            End If
            QueryAPCode = strRes
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return "error: " & ex.Message
        End Try
    End Function


    'Остатки ОК
    Public Function Ostatki(ByVal url As String) As String
        ' Sends the QueryParameters template, filled only with RSA, to url + "/opt/in/QueryRests".
        ' The raw reply is saved to db\answer_ostatki.xml before it is read, replacing the
        ' previous answer; the result is the last url text, or "error: " plus the last error
        ' element's text, or Nothing after an exception.
        Try
            Dim xmlFile As System.Xml.XmlDocument
            xmlFile = New System.Xml.XmlDocument()
            xmlFile.Load("templates\QueryParameters.xml")
            For Each el In xmlFile.GetElementsByTagName("ns:FSRAR_ID")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#FSRAR_ID#" Then
                    il.FirstChild.Value = RSA
                End If
            Next
            If My.Computer.FileSystem.FileExists("request_files\QueryParameters.xml") Then
                My.Computer.FileSystem.DeleteFile("request_files\QueryParameters.xml")
                xmlFile.Save("request_files\QueryParameters.xml")
            Else
                xmlFile.Save("request_files\QueryParameters.xml")
            End If
            Dim strRes As String = ""
            Dim docRest As New XmlDocument()
            docRest.XmlResolver = Nothing
            Dim strAns As String = RequestUTM(url + "/opt/in/QueryRests", "request_files\QueryParameters.xml")
            docRest.LoadXml(strAns)
            docRest.Save("db\answer_ostatki.xml")
            For Each el2 In docRest.GetElementsByTagName("url")
                Dim il2 As XmlElement = CType(el2, XmlElement)
                strRes = il2.FirstChild.Value
            Next
            ' An empty url result falls back to error elements; if the reply has neither, "" is
            ' returned.
            If strRes = "" Then
                For Each el2 In docRest.GetElementsByTagName("error")
                    Dim il2 As XmlElement = CType(el2, XmlElement)
                    strRes = "error: " & il2.FirstChild.Value
                Next
            End If
            Ostatki = strRes
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return Nothing
        End Try
    End Function

    Public Function WayBill_OK()

    End Function


    ''' <summary>
    ''' Counterpart of Ostatki that posts the filled QueryRestsShop.xml to url +
    ''' "/opt/in/QueryRestsShop_v2" and keeps the raw reply in db\answer_ostatki_reg2.xml, with the
    ''' same url-or-error result.
    ''' </summary>
    Public Function Ostatki_reg2(ByVal url As String) As String
        Try
            ' Template and request paths go through PathCon so that they use forward slashes on
            ' Unix hosts.
            Dim str1 As String = PathCon("templates\QueryRestsShop.xml")
            Dim str2 As String = PathCon("request_files\QueryRestsShop.xml")
            Dim t1 As XmlDocument = New XmlDocument(), strLogin As String = ""
            t1.Load(str1)
            For Each el In t1.GetElementsByTagName("ns:FSRAR_ID")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#FSRAR_ID#" Then
                    il.FirstChild.Value = RSA
                End If
            Next
            If My.Computer.FileSystem.FileExists(str2) Then
                My.Computer.FileSystem.DeleteFile(str2)
                t1.Save(str2)
            Else
                t1.Save(str2)
            End If
            Dim strRes As String = ""
            Dim docRest As New XmlDocument()
            docRest.XmlResolver = Nothing
            Dim strAns As String = RequestUTM(url + "/opt/in/QueryRestsShop_v2", str2)

            docRest.LoadXml(strAns)
            docRest.Save("db\answer_ostatki_reg2.xml")
            For Each el2 In docRest.GetElementsByTagName("url")
                Dim il2 As XmlElement = CType(el2, XmlElement)
                strRes = il2.FirstChild.Value
            Next
            If strRes = "" Then
                For Each el2 In docRest.GetElementsByTagName("error")
                    Dim il2 As XmlElement = CType(el2, XmlElement)
                    strRes = "error: " & il2.FirstChild.Value
                Next
            End If
            Ostatki_reg2 = strRes
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Posts the filled QueryNATTN.xml to url + "/opt/in/QueryNATTN" and stores the raw reply in
    ''' db\answer_NATTN.xml; the result follows the same url-or-error rule as Ostatki.
    ''' </summary>
    Public Function QueryNATTN(ByVal url As String) As String
        Try
            Dim file1 As String = "templates\QueryNATTN.xml", str2 As String = "request_files\QueryNATTN.xml"
            Dim t1 As XmlDocument = New XmlDocument(), strLogin As String = ""
            t1.Load(file1)
            For Each el In t1.GetElementsByTagName("ns:FSRAR_ID")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#FSRAR_ID#" Then
                    il.FirstChild.Value = RSA
                End If
            Next
            For Each el In t1.GetElementsByTagName("qp:Value")
                Dim il As XmlElement = CType(el, XmlElement)
                ' The query parameter uses the same #FSRAR_ID# placeholder, so it carries the
                ' caller's own RSA.
                If il.FirstChild.Value = "#FSRAR_ID#" Then
                    il.FirstChild.Value = RSA
                End If
            Next
            If My.Computer.FileSystem.FileExists(str2) Then
                My.Computer.FileSystem.DeleteFile(str2)
                t1.Save(str2)
            Else
                t1.Save(str2)
            End If
            Dim strRes As String = ""
            Dim docRest As New XmlDocument()
            docRest.XmlResolver = Nothing
            Dim strAns As String = RequestUTM(url + "/opt/in/QueryNATTN", str2)

            docRest.LoadXml(strAns)
            docRest.Save("db\answer_NATTN.xml")
            For Each el2 In docRest.GetElementsByTagName("url")
                Dim il2 As XmlElement = CType(el2, XmlElement)
                strRes = il2.FirstChild.Value
            Next
            If strRes = "" Then
                For Each el2 In docRest.GetElementsByTagName("error")
                    Dim il2 As XmlElement = CType(el2, XmlElement)
                    strRes = "error: " & il2.FirstChild.Value
                Next
            End If
            QueryNATTN = strRes
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills #TTN_ID# with the given TTN_ID and posts QueryResendDoc.xml to url +
    ''' "/opt/in/QueryResendDoc", saving the raw reply to db\answer_QueryResendDoc.xml. An empty
    ''' TTN_ID is written as is, since this function makes no check on it.
    ''' </summary>
    Public Function ResendTTN(ByVal url As String, ByVal TTN_ID As String) As String
        Try
            Dim file1 As String = "templates\QueryResendDoc.xml", str2 As String = "request_files\QueryResendDoc.xml"
            Dim t1 As XmlDocument = New XmlDocument(), strLogin As String = ""
            t1.Load(file1)
            For Each el In t1.GetElementsByTagName("ns:FSRAR_ID")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#FSRAR_ID#" Then
                    il.FirstChild.Value = RSA
                End If
            Next
            For Each el In t1.GetElementsByTagName("qp:Value")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#TTN_ID#" Then
                    il.FirstChild.Value = TTN_ID
                End If
            Next
            If My.Computer.FileSystem.FileExists(str2) Then
                My.Computer.FileSystem.DeleteFile(str2)
                t1.Save(str2)
            Else
                t1.Save(str2)
            End If
            Dim strRes As String = ""
            Dim docRest As New XmlDocument()
            docRest.XmlResolver = Nothing
            Dim strAns As String = RequestUTM(url + "/opt/in/QueryResendDoc", str2)

            docRest.LoadXml(strAns)
            docRest.Save("db\answer_QueryResendDoc.xml")
            For Each el2 In docRest.GetElementsByTagName("url")
                Dim il2 As XmlElement = CType(el2, XmlElement)
                strRes = il2.FirstChild.Value
            Next
            If strRes = "" Then
                For Each el2 In docRest.GetElementsByTagName("error")
                    Dim il2 As XmlElement = CType(el2, XmlElement)
                    strRes = "error: " & il2.FirstChild.Value
                Next
            End If
            ResendTTN = strRes
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills RSA and the shared INN into CurrentCPP_v2.xml and posts it to LocalHost +
    ''' "/opt/in/QueryClients_v2"; the url argument is not used. Exceptions return "error: " plus
    ''' the message instead of Nothing.
    ''' </summary>
    Public Function CurrentCPP(ByVal url As String) As String
        Try
            Dim file1 As String = "templates\CurrentCPP_v2.xml"
            Dim str1 As String = "request_files\CurrentCPP_v2.xml"
            Dim t1 As XmlDocument = New XmlDocument(), strLogin As String = ""
            t1.Load(file1)
            For Each el In t1.GetElementsByTagName("ns:FSRAR_ID")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#FSRAR_ID#" Then
                    il.FirstChild.Value = RSA
                End If
            Next
            For Each el In t1.GetElementsByTagName("qp:Value")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#INN#" Then
                    il.FirstChild.Value = INN
                End If
            Next
            If My.Computer.FileSystem.FileExists(str1) Then
                My.Computer.FileSystem.DeleteFile(str1)
                t1.Save(str1)
            Else
                t1.Save(str1)
            End If
            Dim strRes As String = ""
            Dim docRest As New XmlDocument()
            docRest.XmlResolver = Nothing
            Dim strAns As String = RequestUTM(LocalHost + "/opt/in/QueryClients_v2", str1)
            docRest.LoadXml(strAns)
            For Each el2 In docRest.GetElementsByTagName("url")
                Dim il2 As XmlElement = CType(el2, XmlElement)
                strRes = il2.FirstChild.Value
            Next
            If strRes = "" Then
                For Each el2 In docRest.GetElementsByTagName("error")
                    Dim il2 As XmlElement = CType(el2, XmlElement)
                    strRes = "error: " & il2.FirstChild.Value
                Next
            End If
            CurrentCPP = strRes
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return "error: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Sends the CurrentCPP.xml template, filled with RSA and INN, to LocalHost +
    ''' "/opt/in/QueryPartner", ignoring url; results follow the url-or-"error: " rule of
    ''' CurrentCPP.
    ''' </summary>
    Public Function ActWriteOfShow_v2(ByVal url As String) As String
        Try
            Dim file1 As String = "templates\CurrentCPP.xml"
            Dim str1 As String = "request_files\CurrentCPP.xml"
            Dim t1 As XmlDocument = New XmlDocument(), strLogin As String = ""
            t1.Load(file1)
            For Each el In t1.GetElementsByTagName("ns:FSRAR_ID")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#FSRAR_ID#" Then
                    il.FirstChild.Value = RSA
                End If
            Next
            For Each el In t1.GetElementsByTagName("qp:Value")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#INN#" Then
                    il.FirstChild.Value = INN
                End If
            Next
            If My.Computer.FileSystem.FileExists(str1) Then
                My.Computer.FileSystem.DeleteFile(str1)
                t1.Save(str1)
            Else
                t1.Save(str1)
            End If
            Dim strRes As String = ""
            Dim docRest As New XmlDocument()
            docRest.XmlResolver = Nothing
            Dim strAns As String = RequestUTM(LocalHost + "/opt/in/QueryPartner", str1)
            docRest.LoadXml(strAns)
            For Each el2 In docRest.GetElementsByTagName("url")
                Dim il2 As XmlElement = CType(el2, XmlElement)
                strRes = il2.FirstChild.Value
            Next
            If strRes = "" Then
                For Each el2 In docRest.GetElementsByTagName("error")
                    Dim il2 As XmlElement = CType(el2, XmlElement)
                    strRes = "error: " & il2.FirstChild.Value
                Next
            End If
            ActWriteOfShow_v2 = strRes
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return "error: " & ex.Message
        End Try
    End Function

    'Автоматическое подтверждение (на акцепт) не актуален приведена отправка через сервер
    Public Function WayBillAct(ByVal url As String, ByVal TTN_ID As String, ByVal IsAccepted As Boolean) As String
        ' Builds an accept or reject act for waybill TTN_ID from WayBillAct.xml. Placeholders are
        ' replaced only where they still hold their marker text, except ACTNUMBER, which always
        ' gets the next counter value. Returns the reply's url text, or "error: " plus the error
        ' element's text or the exception message.
        Try
            Dim strNum As String = ""
            Dim Tshtmp As String = "templates\WayBillAct.xml"
            Dim file1 As String = "request_files\WayBillAct.xml"
            Dim t1 As XmlDocument = New XmlDocument(), strLogin As String = ""
            t1.Load(Tshtmp)
            For Each el In t1.GetElementsByTagName("ns:FSRAR_ID")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#FSRAR_ID#" Then
                    il.FirstChild.Value = RSA
                End If
            Next
            For Each el In t1.GetElementsByTagName("wa:IsAccept")
                Dim il As XmlElement = CType(el, XmlElement)
                If IsAccepted = True Then
                    If il.FirstChild.Value = "#ISACCEPTED#" Then il.FirstChild.Value = "Accepted" ' 1
                Else
                    If il.FirstChild.Value = "#ISACCEPTED#" Then il.FirstChild.Value = "Rejected" ' 0
                End If
            Next
            For Each el In t1.GetElementsByTagName("wa:ActDate")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#DATE_TIRE#" Then il.FirstChild.Value = GetDateTire()
            Next
            For Each el In t1.GetElementsByTagName("wa:WBRegId")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#TTN_ID#" Then il.FirstChild.Value = TTN_ID
            Next
            ' Act numbers come from WayBillAct_Count.xml in GlobalRSAFolder, shared by all four
            ' act functions, so numbering continues across them. The stored value is read,
            ' increased by one and saved back before the request is sent, so a number is used up
            ' even when posting fails; a file holding 41 gives act number 42 and then holds 42.
            For Each el In t1.GetElementsByTagName("wa:ACTNUMBER")
                Dim il As XmlElement = CType(el, XmlElement)
                Dim t3 As XmlDocument = New XmlDocument
                If My.Computer.FileSystem.FileExists(GlobalRSAFolder + "\WayBillAct_Count.xml") Then
                    t3.Load(GlobalRSAFolder + "\WayBillAct_Count.xml")
                    For Each el2 In t3.GetElementsByTagName("WayBillActCount")
                        Dim il2 As XmlElement = CType(el2, XmlElement)
                        ' VB's + with a string and an integer adds numerically, so "41" + 1 is 42,
                        ' not "411".
                        strNum = il2.FirstChild.Value + 1
                        il2.FirstChild.Value = strNum
                    Next
                Else
                    ' On first use the counter file is created holding 0, so the first act is
                    ' numbered 1. Each wa:ACTNUMBER element in the template advances the counter
                    ' once.
                    My.Computer.FileSystem.WriteAllText(GlobalRSAFolder + "\WayBillAct_Count.xml", "<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "UTF-8" + Chr(34) + " standalone=" + Chr(34) + "no" + Chr(34) + "?><WayBillActCount>0</WayBillActCount>", False)
                    t3.Load(GlobalRSAFolder + "\WayBillAct_Count.xml")
                    For Each el2 In t3.GetElementsByTagName("WayBillActCount")
                        Dim il2 As XmlElement = CType(el2, XmlElement)
                        strNum = il2.FirstChild.Value + 1
                        il2.FirstChild.Value = strNum
                    Next
                End If
                t3.Save(GlobalRSAFolder + "\WayBillAct_Count.xml")
                il.FirstChild.Value = strNum
            Next
            If My.Computer.FileSystem.FileExists(file1) Then
                My.Computer.FileSystem.DeleteFile(file1)
                t1.Save(file1)
            Else
                t1.Save(file1)
            End If
            Dim strRes As String = ""
            Dim xmlDoc_Result As New XmlDocument()
            xmlDoc_Result.XmlResolver = Nothing
            ' The request goes to LocalHost; the url parameter is not used by this function or by
            ' its _v2 to _v4 versions.
            Dim strAns As String = RequestUTM(LocalHost + "/opt/in/WayBillAct", file1)
            xmlDoc_Result.LoadXml(strAns)
            For Each el2 In xmlDoc_Result.GetElementsByTagName("url")
                Dim il2 As XmlElement = CType(el2, XmlElement)
                strRes = il2.FirstChild.Value
            Next
            If strRes = "" Then
                For Each el2 In xmlDoc_Result.GetElementsByTagName("error")
                    Dim il2 As XmlElement = CType(el2, XmlElement)
                    strRes = "error: " & il2.FirstChild.Value
                Next
            End If
            WayBillAct = strRes
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return "error: " & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Same as WayBillAct with the _v2 template and endpoint, plus a check that TTN_ID is not
    ''' empty. The check runs before the act number is taken, so a rejected call does not advance
    ''' the counter.
    ''' </summary>
    Public Function WayBillAct_v2(ByVal url As String, ByVal TTN_ID As String, ByVal IsAccepted As Boolean) As String
        Try
            Dim strNum As String = ""
            Dim Tshtmp As String = "templates\WayBillAct_v2.xml"
            Dim file1 As String = "request_files\WayBillAct_v2.xml"
            Dim t1 As XmlDocument = New XmlDocument(), strLogin As String = ""
            t1.Load(Tshtmp)
            For Each el In t1.GetElementsByTagName("ns:FSRAR_ID")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#FSRAR_ID#" Then
                    il.FirstChild.Value = RSA
                End If
            Next
            For Each el In t1.GetElementsByTagName("wa:IsAccept")
                Dim il As XmlElement = CType(el, XmlElement)
                If IsAccepted = True Then
                    If il.FirstChild.Value = "#ISACCEPTED#" Then il.FirstChild.Value = "Accepted" ' 1
                Else
                    If il.FirstChild.Value = "#ISACCEPTED#" Then il.FirstChild.Value = "Rejected" ' 0
                End If
            Next
            For Each el In t1.GetElementsByTagName("wa:ActDate")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#DATE_TIRE#" Then il.FirstChild.Value = GetDateTire()
            Next
            For Each el In t1.GetElementsByTagName("wa:WBRegId")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#TTN_ID#" Then
                    ' An empty TTN_ID raises ArgumentNullException, which this function's own
                    ' Catch turns into "error: " plus the message naming the expected
                    ' -FormBRegInfo.xml file.
                    If TTN_ID <> "" Then
                        il.FirstChild.Value = TTN_ID
                    Else
                        Throw New ArgumentNullException("TTN_ID", "Идентификатор накладной не может быть пустым." & vbCrLf & _
                                                        "Возможно отсутствует файл " + Chr(34) + Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) + "-FormBRegInfo" + ".xml" + Chr(34) + vbCrLf & _
                                                       "Удалите накладную через WayBillManager и загрузите её повторно")
                    End If
                End If
            Next
            For Each el In t1.GetElementsByTagName("wa:ACTNUMBER")
                Dim il As XmlElement = CType(el, XmlElement)
                Dim t3 As XmlDocument = New XmlDocument
                If My.Computer.FileSystem.FileExists(GlobalRSAFolder + "\WayBillAct_Count.xml") Then
                    t3.Load(GlobalRSAFolder + "\WayBillAct_Count.xml")
                    For Each el2 In t3.GetElementsByTagName("WayBillActCount")
                        Dim il2 As XmlElement = CType(el2, XmlElement)
                        strNum = il2.FirstChild.Value + 1
                        il2.FirstChild.Value = strNum
                    Next
                Else
                    My.Computer.FileSystem.WriteAllText(GlobalRSAFolder + "\WayBillAct_Count.xml", "<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "UTF-8" + Chr(34) + " standalone=" + Chr(34) + "no" + Chr(34) + "?><WayBillActCount>0</WayBillActCount>", False)
                    t3.Load(GlobalRSAFolder + "\WayBillAct_Count.xml")
                    For Each el2 In t3.GetElementsByTagName("WayBillActCount")
                        Dim il2 As XmlElement = CType(el2, XmlElement)
                        strNum = il2.FirstChild.Value + 1
                        il2.FirstChild.Value = strNum
                    Next
                End If
                t3.Save(GlobalRSAFolder + "\WayBillAct_Count.xml")
                il.FirstChild.Value = strNum
            Next
            If My.Computer.FileSystem.FileExists(file1) Then
                My.Computer.FileSystem.DeleteFile(file1)
                t1.Save(file1)
            Else
                t1.Save(file1)
            End If
            Dim strRes As String = ""
            Dim xmlDoc_Result As New XmlDocument()
            xmlDoc_Result.XmlResolver = Nothing
            Dim strAns As String = RequestUTM(LocalHost + "/opt/in/WayBillAct_v2", file1)
            xmlDoc_Result.LoadXml(strAns)
            For Each el2 In xmlDoc_Result.GetElementsByTagName("url")
                Dim il2 As XmlElement = CType(el2, XmlElement)
                strRes = il2.FirstChild.Value
            Next
            If strRes = "" Then
                For Each el2 In xmlDoc_Result.GetElementsByTagName("error")
                    Dim il2 As XmlElement = CType(el2, XmlElement)
                    strRes = "error: " & il2.FirstChild.Value
                Next
            End If
            WayBillAct_v2 = strRes
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return "error: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Extends WayBillAct_v2 with a wa:Note, which is set on every call to a fixed accept or reject
    ''' text whatever the template holds there.
    ''' </summary>
    Public Function WayBillAct_v3(ByVal url As String, ByVal TTN_ID As String, ByVal IsAccepted As Boolean) As String
        Try
            Dim strNum As String = ""
            Dim Tshtmp As String = "templates\WayBillAct_v3.xml"
            Dim file1 As String = "request_files\WayBillAct_v3.xml"
            Dim t1 As XmlDocument = New XmlDocument(), strLogin As String = ""
            t1.Load(Tshtmp)
            For Each el In t1.GetElementsByTagName("ns:FSRAR_ID")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#FSRAR_ID#" Then
                    il.FirstChild.Value = RSA
                End If
            Next
            For Each el In t1.GetElementsByTagName("wa:IsAccept")
                Dim il As XmlElement = CType(el, XmlElement)
                If IsAccepted = True Then
                    If il.FirstChild.Value = "#ISACCEPTED#" Then il.FirstChild.Value = "Accepted" ' 1
                Else
                    If il.FirstChild.Value = "#ISACCEPTED#" Then il.FirstChild.Value = "Rejected" ' 0
                End If
            Next
            For Each el In t1.GetElementsByTagName("wa:Note")
                Dim il As XmlElement = CType(el, XmlElement)
                If IsAccepted = True Then
                    il.FirstChild.Value = "Принимаем продукцию" ' 1
                Else
                    il.FirstChild.Value = "Не принимаем продукцию" ' 0    
                End If
            Next
            For Each el In t1.GetElementsByTagName("wa:ActDate")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#DATE_TIRE#" Then il.FirstChild.Value = GetDateTire()
            Next
            For Each el In t1.GetElementsByTagName("wa:WBRegId")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#TTN_ID#" Then
                    If TTN_ID <> "" Then
                        il.FirstChild.Value = TTN_ID
                    Else
                        Throw New ArgumentNullException("TTN_ID", "Идентификатор накладной не может быть пустым." & vbCrLf & _
                                                        "Возможно отсутствует файл " + Chr(34) + Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) + "-FormBRegInfo" + ".xml" + Chr(34) + vbCrLf & _
                                                       "Удалите накладную через WayBillManager и загрузите её повторно")
                    End If
                End If
            Next
            For Each el In t1.GetElementsByTagName("wa:ACTNUMBER")
                Dim il As XmlElement = CType(el, XmlElement)
                Dim t3 As XmlDocument = New XmlDocument
                If My.Computer.FileSystem.FileExists(GlobalRSAFolder + "\WayBillAct_Count.xml") Then
                    t3.Load(GlobalRSAFolder + "\WayBillAct_Count.xml")
                    For Each el2 In t3.GetElementsByTagName("WayBillActCount")
                        Dim il2 As XmlElement = CType(el2, XmlElement)
                        strNum = il2.FirstChild.Value + 1
                        il2.FirstChild.Value = strNum
                    Next
                Else
                    My.Computer.FileSystem.WriteAllText(GlobalRSAFolder + "\WayBillAct_Count.xml", "<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "UTF-8" + Chr(34) + " standalone=" + Chr(34) + "no" + Chr(34) + "?><WayBillActCount>0</WayBillActCount>", False)
                    t3.Load(GlobalRSAFolder + "\WayBillAct_Count.xml")
                    For Each el2 In t3.GetElementsByTagName("WayBillActCount")
                        Dim il2 As XmlElement = CType(el2, XmlElement)
                        strNum = il2.FirstChild.Value + 1
                        il2.FirstChild.Value = strNum
                    Next
                End If
                t3.Save(GlobalRSAFolder + "\WayBillAct_Count.xml")
                il.FirstChild.Value = strNum
            Next
            If My.Computer.FileSystem.FileExists(file1) Then
                My.Computer.FileSystem.DeleteFile(file1)
                t1.Save(file1)
            Else
                t1.Save(file1)
            End If
            Dim strRes As String = ""
            Dim xmlDoc_Result As New XmlDocument()
            xmlDoc_Result.XmlResolver = Nothing
            Dim strAns As String = RequestUTM(LocalHost + "/opt/in/WayBillAct_v3", file1)
            xmlDoc_Result.LoadXml(strAns)
            For Each el2 In xmlDoc_Result.GetElementsByTagName("url")
                Dim il2 As XmlElement = CType(el2, XmlElement)
                strRes = il2.FirstChild.Value
            Next
            If strRes = "" Then
                For Each el2 In xmlDoc_Result.GetElementsByTagName("error")
                    Dim il2 As XmlElement = CType(el2, XmlElement)
                    strRes = "error: " & il2.FirstChild.Value
                Next
            End If
            WayBillAct_v3 = strRes
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return "error: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Extends WayBillAct_v3 with a new GUID in each wa:Identity and a wa:ChangeOwnership value,
    ''' IsChange for acceptance and NotChange otherwise; both are written without checking for a
    ''' placeholder.
    ''' </summary>
    Public Function WayBillAct_v4(ByVal url As String, ByVal TTN_ID As String, ByVal IsAccepted As Boolean) As String
        Try
            Dim strNum As String = ""
            Dim Tshtmp As String = "templates\WayBillAct_v4.xml"
            Dim file1 As String = "request_files\WayBillAct_v4.xml"
            Dim t1 As XmlDocument = New XmlDocument(), strLogin As String = ""
            t1.Load(Tshtmp)
            For Each el In t1.GetElementsByTagName("ns:FSRAR_ID")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#FSRAR_ID#" Then
                    il.FirstChild.Value = RSA
                End If
            Next
            For Each el In t1.GetElementsByTagName("wa:Identity")
                Dim aa As XmlNode = CType(el, XmlElement).FirstChild
                ' A fresh GUID per call means two submissions of the same act never share an
                ' Identity value.
                Dim actGuid As Guid = System.Guid.NewGuid()
                aa.Value = actGuid.ToString
            Next
            For Each el In t1.GetElementsByTagName("wa:IsAccept")
                Dim il As XmlElement = CType(el, XmlElement)
                If IsAccepted = True Then
                    If il.FirstChild.Value = "#ISACCEPTED#" Then il.FirstChild.Value = "Accepted" ' 1
                Else
                    If il.FirstChild.Value = "#ISACCEPTED#" Then il.FirstChild.Value = "Rejected" ' 0
                End If
            Next
            For Each el In t1.GetElementsByTagName("wa:Note")
                Dim il As XmlElement = CType(el, XmlElement)
                If IsAccepted = True Then
                    il.FirstChild.Value = "Принимаем продукцию" ' 1
                Else
                    il.FirstChild.Value = "Не принимаем продукцию" ' 0    
                End If
            Next
            For Each el In t1.GetElementsByTagName("wa:ActDate")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#DATE_TIRE#" Then il.FirstChild.Value = GetDateTire()
            Next
            For Each el In t1.GetElementsByTagName("wa:WBRegId")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#TTN_ID#" Then
                    If TTN_ID <> "" Then
                        il.FirstChild.Value = TTN_ID
                    Else
                        Throw New ArgumentNullException("TTN_ID", "Идентификатор накладной не может быть пустым." & vbCrLf & _
                                                        "Возможно отсутствует файл " + Chr(34) + Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) + "-FormBRegInfo" + ".xml" + Chr(34) + vbCrLf & _
                                                       "Удалите накладную через WayBillManager и загрузите её повторно")
                    End If
                End If
            Next
            For Each el In t1.GetElementsByTagName("wa:ChangeOwnership")
                Dim il As XmlElement = CType(el, XmlElement)
                If IsAccepted = True Then
                    il.FirstChild.Value = "IsChange" ' 1
                Else
                    il.FirstChild.Value = "NotChange" ' 0    
                End If
            Next
            For Each el In t1.GetElementsByTagName("wa:ACTNUMBER")
                Dim il As XmlElement = CType(el, XmlElement)
                Dim t3 As XmlDocument = New XmlDocument
                If My.Computer.FileSystem.FileExists(GlobalRSAFolder + "\WayBillAct_Count.xml") Then
                    t3.Load(GlobalRSAFolder + "\WayBillAct_Count.xml")
                    For Each el2 In t3.GetElementsByTagName("WayBillActCount")
                        Dim il2 As XmlElement = CType(el2, XmlElement)
                        strNum = il2.FirstChild.Value + 1
                        il2.FirstChild.Value = strNum
                    Next
                Else
                    My.Computer.FileSystem.WriteAllText(GlobalRSAFolder + "\WayBillAct_Count.xml", "<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "UTF-8" + Chr(34) + " standalone=" + Chr(34) + "no" + Chr(34) + "?><WayBillActCount>0</WayBillActCount>", False)
                    t3.Load(GlobalRSAFolder + "\WayBillAct_Count.xml")
                    For Each el2 In t3.GetElementsByTagName("WayBillActCount")
                        Dim il2 As XmlElement = CType(el2, XmlElement)
                        strNum = il2.FirstChild.Value + 1
                        il2.FirstChild.Value = strNum
                    Next
                End If
                t3.Save(GlobalRSAFolder + "\WayBillAct_Count.xml")
                il.FirstChild.Value = strNum
            Next
            If My.Computer.FileSystem.FileExists(file1) Then
                My.Computer.FileSystem.DeleteFile(file1)
                t1.Save(file1)
            Else
                t1.Save(file1)
            End If
            Dim strRes As String = ""
            Dim xmlDoc_Result As New XmlDocument()
            xmlDoc_Result.XmlResolver = Nothing
            Dim strAns As String = RequestUTM(LocalHost + "/opt/in/WayBillAct_v4", file1)
            xmlDoc_Result.LoadXml(strAns)
            For Each el2 In xmlDoc_Result.GetElementsByTagName("url")
                Dim il2 As XmlElement = CType(el2, XmlElement)
                strRes = il2.FirstChild.Value
            Next
            If strRes = "" Then
                For Each el2 In xmlDoc_Result.GetElementsByTagName("error")
                    Dim il2 As XmlElement = CType(el2, XmlElement)
                    strRes = "error: " & il2.FirstChild.Value
                Next
            End If
            WayBillAct_v4 = strRes
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return "error: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Builds a repeal request for waybill TTN_ID from RequestRepealWB.xml and posts it to
    ''' LocalHost + "/opt/in/RequestRepealWB". It fills the children of each ns:RequestRepealWB
    ''' element by name: ClientId with RSA, RequestNumber from its own counter, RequestDate with the
    ''' current date and time, and WBRegId with TTN_ID.
    ''' </summary>
    Public Function RequestRepealWB(ByVal url As String, ByVal TTN_ID As String) As String
        Try
            Dim strNum As String = ""
            Dim Tshtmp As String = "templates\RequestRepealWB.xml"
            Dim file1 As String = "request_files\RequestRepealWB.xml"
            Dim t1 As XmlDocument = New XmlDocument(), strLogin As String = ""
            t1.Load(Tshtmp)
            For Each el In t1.GetElementsByTagName("ns:FSRAR_ID")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#FSRAR_ID#" Then
                    il.FirstChild.Value = RSA
                End If
            Next
            ' This request has its own counter file, RequestRepealWB_Count.xml, separate from the
            ' act counter; like that one, it starts at 0 and is increased and saved before
            ' sending.
            Dim tNum As New XmlDocument
            If My.Computer.FileSystem.FileExists(GlobalRSAFolder + "\RequestRepealWB_Count.xml") Then
                tNum.Load(GlobalRSAFolder + "\RequestRepealWB_Count.xml")
                For Each el2 In tNum.GetElementsByTagName("RequestRepealWB_Count")
                    Dim il2 As XmlElement = CType(el2, XmlElement)
                    strNum = il2.FirstChild.Value + 1
                    il2.FirstChild.Value = strNum
                Next
            Else
                My.Computer.FileSystem.WriteAllText(GlobalRSAFolder + "\RequestRepealWB_Count.xml", "<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "UTF-8" + Chr(34) + " standalone=" + Chr(34) + "yes" + Chr(34) + "?><RequestRepealWB_Count>0</RequestRepealWB_Count>", False)
                tNum.Load(GlobalRSAFolder + "\RequestRepealWB_Count.xml")
                For Each el2 In tNum.GetElementsByTagName("RequestRepealWB_Count")
                    Dim il2 As XmlElement = CType(el2, XmlElement)
                    strNum = il2.FirstChild.Value + 1
                    il2.FirstChild.Value = strNum
                Next
            End If

            ' The counter is saved before the TTN_ID check below, so a call with an empty TTN_ID
            ' still uses up a request number.
            tNum.Save(GlobalRSAFolder + "\RequestRepealWB_Count.xml")
            For Each el As XmlElement In t1.GetElementsByTagName("ns:RequestRepealWB")
                ' Children are matched by qualified name, so the template must use the qp prefix
                ' for them; other children are left unchanged, and ClientId is overwritten
                ' whatever it holds.
                For Each el_2 As XmlElement In el
                    If el_2.Name = "qp:ClientId" Then el_2.FirstChild.Value = RSA
                    If el_2.Name = "qp:RequestNumber" Then el_2.FirstChild.Value = strNum
                    If el_2.Name = "qp:RequestDate" Then
                        Dim strSecond As String
                        Dim t As DateTime = DateTime.Now
                        ' The time is always HH:mm:ss, whatever the culture, e.g. "09:05:07".
                        strSecond = t.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                        el_2.FirstChild.Value = GetDateTire() & "T" & strSecond
                    End If
                    If el_2.Name = "qp:WBRegId" Then
                        ' Only a WBRegId still holding the marker is checked; an empty TTN_ID
                        ' raises ArgumentNullException, which the Catch returns as "error: " plus
                        ' its message.
                        If el_2.FirstChild.Value = "#TTN_ID#" Then
                            If TTN_ID <> "" Then
                                el_2.FirstChild.Value = TTN_ID
                            Else
                                Throw New ArgumentNullException("TTN_ID", "Идентификатор накладной не может быть пустым." & vbCrLf & _
                                                                "Возможно отсутствует файл " + Chr(34) + Left(LoadedTTNForAdvancedView, LoadedTTNForAdvancedView.Length - 4) + "-FormBRegInfo" + ".xml" + Chr(34) + vbCrLf & _
                                                               "Удалите накладную через WayBillManager и загрузите её повторно")
                            End If
                        End If
                    End If
                Next
            Next

            If My.Computer.FileSystem.FileExists(file1) Then
                My.Computer.FileSystem.DeleteFile(file1)
                t1.Save(file1)
            Else
                t1.Save(file1)
            End If
            Dim strRes As String = ""
            Dim xmlDoc_Result As New XmlDocument()
            xmlDoc_Result.XmlResolver = Nothing
            Dim strAns As String = RequestUTM(LocalHost + "/opt/in/RequestRepealWB", file1)
            xmlDoc_Result.LoadXml(strAns)
            For Each el2 In xmlDoc_Result.GetElementsByTagName("url")
                Dim il2 As XmlElement = CType(el2, XmlElement)
                strRes = il2.FirstChild.Value
            Next
            If strRes = "" Then
                For Each el2 In xmlDoc_Result.GetElementsByTagName("error")
                    Dim il2 As XmlElement = CType(el2, XmlElement)
                    strRes = "error: " & il2.FirstChild.Value
                Next
            End If
            RequestRepealWB = strRes
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return "error: " & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Returns a company name for versions whose text compares at or above "2.0.3", and "" for
    ''' others. It asks X_509_for_utm first; only if that throws does it parse the CN field of
    ''' /info/certificate/GOST. A failure during that parse is logged and Nothing is returned.
    ''' </summary>
    Public Function GetCompanyName(ByVal url) As String
        Dim strStart, strFinish As Integer, CompanyName As String
        Dim isColon As Boolean, begi, endi As Integer
        ' This is a string comparison, character by character, so "2.1.6" and "4.0.2" pass but a
        ' version such as "10.0" would not, since "1" sorts before "2".
        If UTM_ver >= "2.0.3" Then
            Try
                GetCompanyName = X_509_for_utm.GetCertDataFromUTM_CompanyName(LocalHost, "")
            Catch
                Try
                    Dim cmd1 As String = ""
                    cmd1 = New System.Net.WebClient().DownloadString(url & "/info/certificate/GOST")
                    Dim tmpStr1 As String = ""
                    Dim tmp11 As String = ""
                    Dim t3 As String = ""

                    For t1 As Integer = 1 To cmd1.Length
                        ' Window scan as in GetRSA, three characters wide: after "CN=" is found,
                        ' single characters following it are tested until the first comma, which
                        ' ends the value.
                        If isColon = False Then tmpStr1 = Mid(cmd1, t1, 3) Else tmpStr1 = Mid(cmd1, t1 + 3, 1)
                        If tmpStr1 = "CN=" Then
                            If strStart = Nothing Then
                                strStart = t1 + 3
                            End If
                            tmp11 = Mid(cmd1, strStart)
                            isColon = True
                        End If
                        If tmpStr1 = "," Then
                            endi = t1 + 3

                            ' The CN value is a list of numeric character references split on ";".
                            ' Each piece loses its first two characters and the rest is taken as a
                            ' code point, so "&#65;&#66;" gives "AB". A piece starting with a
                            ' space adds a space first.
                            Dim tGetCompanyName() As String = Mid(cmd1, strStart, endi - strStart).Split(";"c)
                            Dim tt As String
                            Try
                                For i As Integer = 0 To tGetCompanyName.Count - 1
                                    If tGetCompanyName(i) <> "" Then
                                        If Mid(tGetCompanyName(i), 1, 1) = " " Then
                                            t3 += " "
                                            ' Mid from position 3 removes the two leading
                                            ' characters and ChrW converts the numeric rest, so
                                            ' the piece " &#66" adds a space and then "B".
                                            tt = Mid(tGetCompanyName(i).Trim(), 3, tGetCompanyName(i).Length)
                                            t3 += ChrW(tt)
                                        Else
                                            tt = Mid(tGetCompanyName(i).Trim(), 3, tGetCompanyName(i).Length)
                                            t3 += ChrW(tt)
                                        End If
                                    End If
                                Next
                                ' After one CN value is decoded the scan stops; a piece that
                                ' cannot be converted also stops it, keeping the text built so
                                ' far.
                                Exit For
                            Catch exChar As Exception
                                Exit For
                            End Try
                        End If
                    Next
                    ' If no "CN=" followed by a comma is found, t3 stays "" and that is returned.
                    GetCompanyName = t3
                Catch ex As Exception
                    ErrorLog.ErrorLogWrite(ex)
                    Return Nothing
                End Try
            End Try
        Else
            GetCompanyName = ""
        End If
    End Function

    ''' <summary>
    ''' Removes each character that Windows forbids in file names by replacing it with the empty
    ''' tstr, so "a/b:c?.xml" becomes "abc.xml". Other characters, including control characters,
    ''' pass unchanged; Nothing as input fails on Length, is logged, and returns Nothing.
    ''' </summary>
    Public Function ToAcceptedFileName(ByVal NameForTest As String) As String
        Try
            Dim tChar As String, retString As String = ""
            Dim tstr As String = ""
            For i39 As Integer = 1 To NameForTest.Length
                tChar = Mid(NameForTest, i39, 1)
                Select Case tChar
                    Case "\"
                        tChar = tstr
                    Case "/"
                        tChar = tstr
                    Case ":"
                        tChar = tstr
                    Case "*"
                        tChar = tstr
                    Case "?"
                        tChar = tstr
                    Case Chr(34)
                        tChar = tstr
                    Case "<"
                        tChar = tstr
                    Case ">"
                        tChar = tstr
                    Case "|"
                        tChar = tstr
                End Select
                retString += tChar
            Next
            Return retString
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Puts FormB into every qp:Value of QueryRestBCode.xml without looking for a placeholder and
    ''' posts it to LocalHost + "/opt/in/QueryRestBCode", ignoring url. Returns the last url text,
    ''' or "error: " plus the error element's text or the exception message.
    ''' </summary>
    Public Function QueryRestBCode(ByVal url As String, ByVal FormB As String) As String
        Try
            Dim file1 As String = "templates\QueryRestBCode.xml", str2 As String = "request_files\QueryRestBCode.xml"
            Dim t1 As XmlDocument = New XmlDocument(), strLogin As String = ""
            t1.Load(file1)
            For Each el In t1.GetElementsByTagName("ns:FSRAR_ID")
                Dim il As XmlElement = CType(el, XmlElement)
                If il.FirstChild.Value = "#FSRAR_ID#" Then
                    il.FirstChild.Value = RSA
                End If
            Next
            For Each el In t1.GetElementsByTagName("qp:Value")
                Dim il As XmlElement = CType(el, XmlElement)
                il.FirstChild.Value = FormB
            Next
            If My.Computer.FileSystem.FileExists(str2) Then
                My.Computer.FileSystem.DeleteFile(str2)
                t1.Save(str2)
            Else
                t1.Save(str2)
            End If
            Dim strRes As String = ""
            Dim docRest As New XmlDocument()
            docRest.XmlResolver = Nothing
            Dim strAns As String = RequestUTM(LocalHost + "/opt/in/QueryRestBCode", str2)

            docRest.LoadXml(strAns)
            For Each el2 In docRest.GetElementsByTagName("url")
                Dim il2 As XmlElement = CType(el2, XmlElement)
                strRes = il2.FirstChild.Value
            Next
            If strRes = "" Then
                For Each el2 In docRest.GetElementsByTagName("error")
                    Dim il2 As XmlElement = CType(el2, XmlElement)
                    strRes = "error: " & il2.FirstChild.Value
                Next
            End If
            QueryRestBCode = strRes
        Catch ex As Exception
            ErrorLog.ErrorLogWrite(ex)
            Return "error: " & ex.Message
        End Try
    End Function
End Module
