' Provides helpers for reading and sending XML files. It converts between numbers and base-36
' text, which is used to derive a 19-digit code from an excise code. It runs external programs and
' curl.exe and collects their output. It reads single values and dates from XML files, which every
' reader loads afresh with XmlDocument.Load on each call, and it uploads a file as a multipart
' form field. Failures are mostly absorbed: several routines log through ErrorLogWrite and return
' Nothing or an empty string, and the tag readers use On Error Resume Next. PostXML has no
' handler, so its file and web errors reach the caller.
Imports System.Net
Imports System.Text
Imports System.Xml
Module Module2


    ''' <summary>
    ''' Takes the 11 characters starting at 1-based position 9 of the excise code, reads them as a
    ''' base-36 number and left-pads the decimal result with zeros to 19 digits, so a slice decoding
    ''' to 12345 gives 0000000000000012345. PadLeft never truncates, so a longer decimal is returned
    ''' whole.
    ''' </summary>
    Public Function Get_AlcoCodeFromAkciz(ByVal AkcizCode As String) As String
        Get_AlcoCodeFromAkciz = Base36Decode(Mid(AkcizCode, 9, 11)).ToString.PadLeft(19, "0")
    End Function


    ''' <summary>
    ''' Digit alphabet shared by Base36Encode, Base36Decode and AlphaBToNumber; a character's index
    ''' here is its digit value, and only upper-case letters appear, which is why Base36Decode
    ''' upper-cases its input.
    ''' </summary>
    Private Const Chars As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
    ''' <summary>
    ''' Produces digits least significant first and lets the stack reverse them: 71 gives 71 Mod 36
    ''' = 35 ('Z'), then 1 ('1'), so the result is "1Z". Zero returns an empty string because the
    ''' loop never runs, and a negative argument gives a negative remainder, which is not a valid
    ''' index into b.
    ''' </summary>
    Public Function Base36Encode(ByVal arg As Long) As String
        Dim b As Char() = Chars.ToCharArray() 'массив из символов
        '0..9 и A..Z превратится в {'0','1',...,'9','A','B',...,'Z'}

        Dim s As New Stack(Of Char) 'стек, который перевернет число, 
        'ведь мы его переводим меньшими разрядами вперед
        Do While arg <> 0
            s.Push(b(arg Mod 36)) 'положим в стек очередную цифру числа в 36-ой с/с
            arg \= 36 'у целых чисел целочисленные арифметические операторы означают целочисленное деление
        Loop
        ' Stack.ToArray lists items in pop order, so the last-pushed, most significant digit comes
        ' first.
        Return New String(s.ToArray())
    End Function
    ''' <summary>
    ''' Weights each character by 36 to the power of its distance from the right end: "1Z" reversed
    ''' is Z,1, giving 35*1 + 1*36 = 71. Lower case is accepted through ToUpper, an empty string
    ''' returns 0, and a character outside Chars has index -1 and subtracts its place value instead
    ''' of raising an error.
    ''' </summary>
    Public Function Base36Decode(ByVal arg As String) As Long
        Dim a As IEnumerable(Of Char) = arg.ToUpper().Reverse()
        'т.к. уменьшающие разряды идут справа, то reverse для удобства
        Dim ret As Long = 0
        Dim i As Integer = 0
        For Each c As Char In a
            ret += Chars.IndexOf(c) * CLng(Math.Pow(36, i))
            'так как алфавит цифр известен, то индекс искомого символа в числе будет значением
            i += 1
        Next
        Return ret
    End Function
    'Restore alphabetical symbol to its number value

    Public Function AlphaBToNumber(ByVal symb As String) As String
        ' Linear search over Chars that returns the 0-based position as a string, e.g. "C" gives
        ' "12"; the comparison is case-sensitive, so "c", any multi-character string and the digit
        ' 0 itself all give "0".
        Dim s As String
        s = Chars
        Dim i As Integer
        For i = 1 To s.Length
            If symb = Mid(s, i, 1) Then
                AlphaBToNumber = CStr(i - 1)
                Exit Function
            End If
        Next
        AlphaBToNumber = CStr(0)
    End Function
    'Run Command Line Program
    Public Function RunProg(ByVal Command_ As String, ByVal Arg As String) As String
        ' Runs the executable hidden with all three streams redirected, waits for it to exit and
        ' returns its whole stdout decoded with code page 866; any failure, such as a missing
        ' executable, is logged and gives Nothing.
        Try
            Dim oProcess As New Process
            With oProcess.StartInfo
                .StandardOutputEncoding = System.Text.Encoding.GetEncoding(866)
                .FileName = Command_
                .Arguments = Arg
                .RedirectStandardOutput = True
                .RedirectStandardError = True
                .RedirectStandardInput = True
                .UseShellExecute = False
                .WindowStyle = ProcessWindowStyle.Hidden
                .CreateNoWindow = True

            End With
            oProcess.Start()
            ' stderr is drained in the background and stdout is read before the wait, so a full
            ' pipe cannot block either side.
            oProcess.BeginErrorReadLine()
            Dim oStreamReader As System.IO.StreamReader = oProcess.StandardOutput
            ' ReadToEnd returns only once the child closes its stdout, normally when it exits, so
            ' this call already waits for the program.
            Dim Output As String = oStreamReader.ReadToEnd
            oProcess.WaitForExit()
            Return Output
        Catch ex As Exception
            ErrorLogWrite(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sends a file by running curl.exe with a -F form field named xml_file and returns curl's
    ''' stdout, i.e. the server's response body, decoded as UTF-8; any exception is logged and
    ''' Nothing is returned.
    ''' </summary>
    Public Function RequestUTM(ByVal URL As String, ByVal filename As String) As String
        Try
            Dim oProcess As New Process
            ' Double quotes are removed from the path and the URL because each is wrapped in
            ' quotes here; a path C:\in\a.xml gives the arguments -F "xml_file=@C:\in\a.xml"
            ' followed by the quoted URL.
            Dim args As String = "-F ""xml_file=@" + Replace(filename, """", "") + """ """ & Replace(URL, """", "") & """"
            With oProcess.StartInfo
                .StandardOutputEncoding = System.Text.Encoding.UTF8
                .FileName = "curl.exe"
                .Arguments = args
                .RedirectStandardOutput = True
                .RedirectStandardError = True
                .RedirectStandardInput = True
                .UseShellExecute = False
                .WindowStyle = ProcessWindowStyle.Hidden
                .CreateNoWindow = True

            End With
            oProcess.Start()
            oProcess.BeginErrorReadLine()
            Dim oStreamReader As System.IO.StreamReader = oProcess.StandardOutput
            Dim Output As String = oStreamReader.ReadToEnd
            oProcess.WaitForExit()
            Return Output
        Catch ex As Exception
            ErrorLogWrite(ex)
            Return Nothing
        End Try
    End Function
    'Определяем тип XML - документа из места, куда мы его сохранили

    Public Function Get_XMLType(ByVal URL_XML As String) As String
        ' Returns the qualified name of the first child of the first ns:Document element, such as
        ' ns:WayBill_v3, which names the document type; an unloadable file or a missing
        ' ns:Document is logged and gives Nothing.
        Try
            Dim xmlDoc As New XmlDocument
            xmlDoc.Load(URL_XML)
            Return xmlDoc.GetElementsByTagName("ns:Document").Item(0).ChildNodes(0).Name
        Catch ex As Exception
            ErrorLogWrite(ex)
            Return Nothing
        End Try

    End Function
    'Загружаем XML Фаил в Сервер ЕГАИС

    Public Function Post(ByVal URL_upload As String, ByVal file_path As String) As String
        Try
            Dim req As Net.HttpWebRequest = HttpWebRequest.Create(URL_upload)

            ' The boundary is made distinct per call from the current tick count written in hex.
            Dim strBoundary As String = "---------------------------" & DateTime.Now.Ticks.ToString("x")
            Dim boundaryBytes = Encoding.ASCII.GetBytes("\r\n--" & strBoundary & "\r\n")


            req.ContentType = "multipart/form-data; boundary=" & strBoundary

            req.Method = "POST"

            req.KeepAlive = True
            req.UserAgent = "curl/7.50.2"

            Dim ContentDisposition As String = "Content-Disposition: form-data; name=" & Chr(34) & "xml_file" & Chr(34) & "; " & "filename=" & Chr(34) & file_path & Chr(34)
            req.Headers.Add(ContentDisposition)
        Catch ex As Exception
            ErrorLogWrite(ex)
            Return Nothing
        End Try
    End Function
    'Получаем любой элемент в XML по названию аттрибута
    'Это костыль!
    Public Function GetAtrib_Single(ByVal XML_path As String, ByVal atr As String) As String
        ' Returns the value of the first child node of the first element anywhere in the document
        ' whose qualified name equals atr, e.g. "wb:Date". With no such element, or one without
        ' children, Exit Function leaves the function's own result unset, so Nothing comes back;
        ' callers test against "", which Nothing equals in Visual Basic string comparison.
        On Error Resume Next
        Dim returnvalue As String = ""

        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(XML_path)
        Dim node_list As XmlNodeList
        node_list = xmlDoc.GetElementsByTagName(atr)

        If node_list.Count = 0 Then
            Exit Function
        End If
        If node_list.Item(0).ChildNodes.Count = 0 Then
            Exit Function
        End If

        ' An element's own Value is Nothing, so the text is taken from its first child node; if
        ' that child is itself an element, the result is Nothing.
        returnvalue = node_list.Item(0).ChildNodes.Item(0).Value

        Return returnvalue
    End Function
    ''' <summary>
    ''' Same lookup as GetAtrib_Single but reads the second element with the tag name. Zero matches
    ''' return Nothing; with a single match Item(1) is Nothing, the assignment fails and is skipped
    ''' under Resume Next, and "" is returned.
    ''' </summary>
    Public Function GetTicketOperationResult(ByVal XML_path As String, ByVal atr As String) As String
        On Error Resume Next
        Dim returnvalue As String = ""

        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(XML_path)
        Dim node_list As XmlNodeList
        node_list = xmlDoc.GetElementsByTagName(atr)

        If node_list.Count = 0 Then
            Exit Function
        End If

        returnvalue = node_list.Item(1).ChildNodes.Item(0).Value

        Return returnvalue
    End Function
    ''' <summary>
    ''' Uploads the document as the multipart field xml_file. Always returns Nothing; the reply is
    ''' only shown in a message box.
    ''' </summary>
    Public Function PostXML(ByVal URL_upload As String, ByVal file_path As String) As String

        Dim xml As New XmlDocument
        xml.Load(file_path)

        Dim wbClient As New WebClient
        ' Mixes a random number with the tick count in hex so the boundary is unlikely to occur
        ' inside the XML body.
        Dim boundary = "----------------------------" & Int(Rnd(DateTime.Now.Ticks) * 10 ^ 7) & DateTime.Now.Ticks.ToString("x")
        wbClient.Headers.Add("Content-Type", "multipart/form-data; boundary=" & boundary)

        ' One multipart part: opening boundary, disposition carrying only the file name without
        ' its folder, Content-Type text/xml, a blank line, the document re-serialized by OuterXml,
        ' then the closing boundary with its trailing dashes.
        Dim str As String = "--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""xml_file""; filename=""" & IO.Path.GetFileName(file_path) & """" & vbCrLf &
            "Content-Type: text/xml" & vbCrLf & vbCrLf & xml.OuterXml & vbCrLf & "--" & boundary & "--" & vbCrLf
        Dim data = Encoding.UTF8.GetBytes(str)
        ' UploadData sends the bytes and returns the response body; an HTTP error status raises a
        ' WebException, which is not caught here.
        Dim resp = wbClient.UploadData(URL_upload, "POST", data)

        MsgBox(Encoding.UTF8.GetString(resp))

        PostXML = Nothing
        Exit Function
    End Function

#Region "Работа с датами"
    ''' <summary>
    ''' Builds today's date as yyyy-MM-dd, padding a one-digit month or day with a leading zero, so
    ''' month 3 becomes "03".
    ''' </summary>
    Public Function GetDateTire() As String
        Try
            Dim y, m, d As String
            Dim dateRest As Date = Date.Now.Date
            y = dateRest.Year.ToString
            dateRest = Date.Now.Date
            m = dateRest.Month.ToString
            dateRest = Date.Now.Date
            d = dateRest.Day.ToString
            If m.Length < 2 Then
                m = "0" & m
            End If
            If d.Length < 2 Then
                d = "0" & d
            End If
            Return y & "-" & m & "-" & d
        Catch ex As Exception
            ErrorLogWrite(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reformats the text of the first rst:RestsDate element from yyyy-MM-ddThh:mm:ss.fff into
    ''' dd.MM.yyyy hh:mm:ss followed by " (мск)", dropping the fraction of a second. An empty path
    ''' returns "" directly; a missing element or malformed value is logged and also gives "".
    ''' </summary>
    Public Function GetRestDate(ByVal XML_path As String) As String
        Try
            If XML_path <> "" Then
                Dim xmlDoc As New XmlDocument
                xmlDoc.Load(XML_path)

                Dim t As String = xmlDoc.GetElementsByTagName("rst:RestsDate").Item(0).ChildNodes.Item(0).Value
                ' The part before T is split on '-' and reassembled in reverse order: day, month,
                ' year.
                Dim t_date As String = t.Split("T"c)(0).Split("-"c)(2) & "." & t.Split("T"c)(0).Split("-"c)(1) & "." & t.Split("T"c)(0).Split("-"c)(0)
                Dim t_time As String = t.Split("T"c)(1).Split("."c)(0) & " (мск)"
                Return t_date & " " & t_time

            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
        Return ""
    End Function
#End Region


End Module
