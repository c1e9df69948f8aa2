Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml

''' <summary>
''' Выгрузка списков в OpenOffice/LibreOffice Calc: версия установленного пакета и запись
''' содержимого ListView в файл OpenDocument Spreadsheet (.ods).
''' </summary>
Module FreeOffice
    ''' <summary>
    ''' The root element declares these three namespaces once; every office:, table: and text:
    ''' element in content.xml is then written against them.
    ''' </summary>
    Private Const OfficeNs As String = "urn:oasis:names:tc:opendocument:xmlns:office:1.0"
    Private Const TableNs As String = "urn:oasis:names:tc:opendocument:xmlns:table:1.0"
    Private Const TextNs As String = "urn:oasis:names:tc:opendocument:xmlns:text:1.0"

    ''' <summary>
    ''' Версия LibreOffice ("7.4.7.2") или "", если пакет не установлен.
    ''' </summary>
    Public Function GetLibreOfficeVersion() As String
        Return GetSofficeVersion("LibreOffice")
    End Function

    ''' <summary>
    ''' Версия OpenOffice или "", если пакет не установлен.
    ''' </summary>
    Public Function GetOpenOfficeVersion() As String
        Return GetSofficeVersion("OpenOffice")
    End Function

    ''' <summary>
    ''' Спрашивает soffice --version и возвращает слово после названия пакета, если пакет называет себя так.
    ''' </summary>
    Private Function GetSofficeVersion(ByVal SuiteName As String) As String
        Try
            ' A null answer from RunProg is treated like a missing package, so both version
            ' functions return "".
            Dim Answer As String = RunProg("soffice", "--version")
            If Answer Is Nothing Then Return ""
            For Each Line As String In Answer.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim Words() As String = Line.Trim.Split(" "c)
                If Words.Length > 1 AndAlso Words(0).StartsWith(SuiteName, StringComparison.OrdinalIgnoreCase) Then Return Words(1)
            Next
            Return ""
        Catch ex As Exception
            ErrorLogWrite(ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Записывает заголовки колонок и все строки списка в файл .ods; каждая ячейка пишется как текст,
    ''' чтобы коды не теряли ведущие нули.
    ''' </summary>
    Public Sub SaveListViewToOds(ByVal LV As ListView, ByVal FileName As String)
        Dim Rows As New List(Of String())
        ' The header has one cell per column. Each data row has one cell per subitem, so rows can
        ' be longer or shorter than the header; the sheet keeps them as they are.
        Dim Header(LV.Columns.Count - 1) As String
        For i As Integer = 0 To LV.Columns.Count - 1
            Header(i) = LV.Columns(i).Text
        Next
        Rows.Add(Header)
        For Each Item As ListViewItem In LV.Items
            Dim Cells(Item.SubItems.Count - 1) As String
            For i As Integer = 0 To Item.SubItems.Count - 1
                Cells(i) = Item.SubItems(i).Text
            Next
            Rows.Add(Cells)
        Next

        ' The archive is opened in Create mode, which fails on an existing file, so an earlier
        ' export under the same name is removed first.
        If File.Exists(FileName) Then File.Delete(FileName)
        Using Zip As ZipArchive = ZipFile.Open(FileName, ZipArchiveMode.Create)
            ' OpenDocument readers expect "mimetype" as the first entry, stored uncompressed, to
            ' identify the file type. That is why it is written before anything else and with
            ' NoCompression.
            WriteEntry(Zip, "mimetype", "application/vnd.oasis.opendocument.spreadsheet", CompressionLevel.NoCompression)
            WriteEntry(Zip, "META-INF/manifest.xml",
                "<?xml version=""1.0"" encoding=""UTF-8""?>" &
                "<manifest:manifest xmlns:manifest=""urn:oasis:names:tc:opendocument:xmlns:manifest:1.0"" manifest:version=""1.2"">" &
                "<manifest:file-entry manifest:full-path=""/"" manifest:media-type=""application/vnd.oasis.opendocument.spreadsheet""/>" &
                "<manifest:file-entry manifest:full-path=""content.xml"" manifest:media-type=""text/xml""/>" &
                "</manifest:manifest>", CompressionLevel.Optimal)
            WriteEntry(Zip, "content.xml", ContentXml(Rows), CompressionLevel.Optimal)
        End Using
    End Sub

    Private Function ContentXml(ByVal Rows As List(Of String())) As String
        Dim sb As New StringBuilder
        ' An XmlWriter over a StringBuilder would declare utf-16, so its declaration is
        ' suppressed. A UTF-8 declaration is prepended at the return instead, which matches the
        ' bytes that WriteEntry produces.
        Using w As XmlWriter = XmlWriter.Create(sb, New XmlWriterSettings With {.OmitXmlDeclaration = True})
            w.WriteStartElement("office", "document-content", OfficeNs)
            ' The table and text prefixes are declared on the root element, so later elements
            ' reuse them instead of each carrying its own xmlns attribute.
            w.WriteAttributeString("xmlns", "table", Nothing, TableNs)
            w.WriteAttributeString("xmlns", "text", Nothing, TextNs)
            w.WriteAttributeString("office", "version", OfficeNs, "1.2")
            w.WriteStartElement("office", "body", OfficeNs)
            w.WriteStartElement("office", "spreadsheet", OfficeNs)
            w.WriteStartElement("table", "table", TableNs)
            w.WriteAttributeString("table", "name", TableNs, "Лист1")
            For Each Row As String() In Rows
                w.WriteStartElement("table", "table-row", TableNs)
                For Each Cell As String In Row
                    w.WriteStartElement("table", "table-cell", TableNs)
                    ' Marking every cell as a string stops Calc from turning codes into numbers,
                    ' so leading zeros stay.
                    w.WriteAttributeString("office", "value-type", OfficeNs, "string")
                    w.WriteElementString("text", "p", TextNs, Cell)
                    w.WriteEndElement()
                Next
                w.WriteEndElement()
            Next
            ' Closes every element still open (table, spreadsheet, body and document-content), so
            ' only rows and cells are ended explicitly.
            w.WriteEndDocument()
        End Using
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" & sb.ToString
    End Function

    Private Sub WriteEntry(ByVal Zip As ZipArchive, ByVal Name As String, ByVal Text As String, ByVal Level As CompressionLevel)
        Using s As Stream = Zip.CreateEntry(Name, Level).Open()
            ' The encoder is built without a byte order mark, so "mimetype" holds exactly the
            ' media type and each XML entry starts with its declaration.
            Dim Bytes() As Byte = New UTF8Encoding(False).GetBytes(Text)
            s.Write(Bytes, 0, Bytes.Length)
        End Using
    End Sub
End Module
