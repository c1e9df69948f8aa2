' Reads incoming waybill XML from a path or URL and extracts the organisation name, schema
' version, total sum, number, identity and dates. It also checks the HostUTM "/opt/out" listing
' for a ticket whose tc:Identity matches a given value. The waybill tags occur under several
' namespace prefixes (wb to wb4, oref and oref2), so each reader tries them in a fixed order and
' keeps the first that yields something. Every call loads its document anew, and the date readers
' reload the file once per prefix tried through GetAtrib_Single. SortByOrderingFormBRegInfo is the
' one routine that writes, saving a RegInfo file back in place.
Imports System.Xml
Module ModuleEGAIS

    Public Const ForReadXML As String = "http://192.168.1.122:8080/opt/out/WayBill/73"
    Public Const ForReadXML2 As String = "C:\Users\User1\Desktop\test.xml"
    Public Const ForReadXML3 As String = "C:\Users\User1\Desktop\УТМ, копии страниц\opt\out\WayBill\1.xml"
#Region "Приходные Накладные"
    Public NAC_Public

    'Получаем название ПОСТАВЩИКА из Приходной накладной 
    '======================================================
    Public Function GetWayBill_Provider(ByVal XML_path As String) As String
        ' Returns the text of the first oref:ShortName element, else the first oref:FullName, else
        ' the same two under oref2; only the first element of each tag counts, and an empty text
        ' moves on to the next tag. An empty path returns "", and a load error is logged and also
        ' gives "".
        Try
            If XML_path <> "" Then
                Dim returnvalue As String = ""

                Dim xmlDoc As New XmlDocument
                xmlDoc.Load(XML_path)
                Dim node_list As XmlNodeList
                'Получаем ОРГАНИЗАЦИЮ отправитель из WayBill 
                '==============================================================================
                node_list = xmlDoc.GetElementsByTagName("oref:ShortName")
                For Each n1 As XmlNode In node_list
                    If n1.LocalName = "ShortName" Then
                        returnvalue = n1.InnerText
                        Exit For
                    End If
                Next

                If returnvalue = "" Then
                    node_list = xmlDoc.GetElementsByTagName("oref:FullName")
                    For Each n1 As XmlNode In node_list
                        If n1.LocalName = "FullName" Then
                            returnvalue = n1.InnerText
                            Exit For
                        End If
                    Next
                End If


                If returnvalue = "" Then

                    node_list = xmlDoc.GetElementsByTagName("oref2:ShortName")
                    For Each n1 As XmlNode In node_list
                        If n1.Name = "oref2:ShortName" Then
                            returnvalue = n1.InnerText
                            Exit For
                        End If
                    Next

                    If returnvalue = "" Then

                        node_list = xmlDoc.GetElementsByTagName("oref2:FullName")
                        For Each n1 As XmlNode In node_list
                            If n1.Name = "oref2:FullName" Then
                                returnvalue = n1.InnerText
                                Exit For
                            End If
                        Next

                    End If

                End If
                Return returnvalue

            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
        Return ""
    End Function

    'Получаем версию WayBill

    Public Function GetWayBill_Version(ByVal XML_path As String) As String
        ' Drops the first three characters, the "ns:" prefix, from the name of the first child of
        ' ns:Document, so ns:WayBill_v3 yields WayBill_v3; an empty path or a failure gives "".
        Try
            If XML_path <> "" Then
                Dim xmlDoc As New XmlDocument
                xmlDoc.Load(XML_path)

                Return Mid(xmlDoc.GetElementsByTagName("ns:Document").Item(0).ChildNodes.Item(0).Name, 4)

            End If
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
        Return ""
    End Function


    'Получаем общую сумму из WayBill 
    Public Function GetWayBill_Summ(ByVal XML_path As String) As String

        ' Sums quantity times price over the positions of the first Content element found, trying
        ' the wb, wb2, wb3 and wb4 prefixes in that order, and returns the total formatted as
        ' currency in the current culture. Any error jumps to L0, which returns the total reached
        ' so far as a plain number without currency formatting.
        On Error GoTo L0
        Dim Summ As Double
        Dim returnvalue As Double
        If XML_path <> "" Then
            Dim Quantity As Double = 0
            Dim Price As Double = 0

            Dim Name As String
            Dim xmlDoc As New XmlDocument
            xmlDoc.Load(XML_path)
            Dim node_list As XmlNodeList
            node_list = xmlDoc.GetElementsByTagName("wb:Content")
            If node_list.Count <= 0 Then
                node_list = xmlDoc.GetElementsByTagName("wb2:Content")
                If node_list.Count <= 0 Then
                    node_list = xmlDoc.GetElementsByTagName("wb3:Content")
                    If node_list.Count <= 0 Then
                        node_list = xmlDoc.GetElementsByTagName("wb4:Content")
                    End If
                End If
            End If


            ' Each child of Content is a position whose own children are scanned for quantity and
            ' price under any prefix. The product is taken when the price is met, so the quantity
            ' must come before the price; quantity 2.5 and price 100.00 add 250 to the total.
            For i = 0 To node_list.Item(0).ChildNodes.Count - 1
                Dim n1 As XmlNode
                n1 = node_list.Item(0).ChildNodes.Item(i)

                For i2 = 0 To n1.ChildNodes.Count - 1
                    Name = n1.ChildNodes.Item(i2).Name
                    If Name = "wb:Quantity" Or Name = "wb2:Quantity" Or Name = "wb3:Quantity" Or Name = "wb4:Quantity" Then
                        ' The dot becomes a comma before the implicit conversion to Double, which
                        ' follows the current culture; under a culture with a comma decimal
                        ' separator "2.5" is then read as 2.5.
                        Quantity = n1.ChildNodes.Item(i2).InnerText.Replace("."c, ","c)
                    End If
                    If Name = "wb:Price" Or Name = "wb2:Price" Or Name = "wb3:Price" Or Name = "wb4:Price" Then
                        Price = n1.ChildNodes.Item(i2).InnerText.Replace("."c, ","c)
                        Summ = Quantity * Price
                    End If

                Next
                returnvalue += Summ
            Next

        End If
        ' The normal path returns here, so L0 is reached only through the error handler.
        Return String.Format("{0:c}", returnvalue)
L0:
        Return returnvalue.ToString

    End Function

    'Получаем номер контента накладной

    Public Function GetWayBill_Name(ByVal XML_path As String) As String
        ' Returns the text of an element of the first NUMBER tag that has matches, trying wb, wb2,
        ' wb3 then wb4. The loop overwrites returnvalue, so with several matches the last one
        ' wins; a missing tag or an error returns "".
        On Error GoTo L0
        Dim returnvalue As String = ""
        If XML_path <> "" Then
            Dim xmlDoc As New XmlDocument
            xmlDoc.Load(XML_path)
            Dim node_list As XmlNodeList

            node_list = xmlDoc.GetElementsByTagName("wb:NUMBER")
            If node_list.Count = 0 Then
                node_list = xmlDoc.GetElementsByTagName("wb2:NUMBER")
                If node_list.Count = 0 Then
                    node_list = xmlDoc.GetElementsByTagName("wb3:NUMBER")
                    If node_list.Count = 0 Then
                        node_list = xmlDoc.GetElementsByTagName("wb4:NUMBER")
                    End If
                End If
            End If

            ' Matches are cast to XmlElement, which every element returned by GetElementsByTagName
            ' is.
            For Each n1 As XmlElement In node_list
                returnvalue = n1.InnerText

            Next
        End If
        Return returnvalue
L0:
        Return returnvalue
    End Function

    'Получаем ИД из WayBill_v3 или WayBill_v4

    Public Function GetWayBill_Id(ByVal XML_path As String) As String
        ' Takes the first ns:WayBill_v3 element, or the first ns:WayBill_v4 when there is none,
        ' and returns the text of its first direct child named Identity under any wb prefix.
        ' Deeper descendants are not searched, and a document with neither element throws here,
        ' which is logged and gives "".
        Try
            Dim returnvalue As String = ""
            If XML_path <> "" Then
                Dim xmlDoc As New XmlDocument
                xmlDoc.Load(XML_path)
                Dim node_list As XmlNodeList

                node_list = xmlDoc.GetElementsByTagName("ns:WayBill_v3")
                If node_list.Count = 0 Then node_list = xmlDoc.GetElementsByTagName("ns:WayBill_v4")
                Dim count As Integer
                count = node_list.Item(0).ChildNodes.Count
                If count <= 0 Then
                    node_list = xmlDoc.GetElementsByTagName("ns:WayBill_v3")
                    count = node_list.Item(0).ChildNodes.Count
                    If count <= 0 Then
                        node_list = xmlDoc.GetElementsByTagName("ns:WayBill_v4")
                        count = node_list.Item(0).ChildNodes.Count
                    End If
                End If

                For i = 0 To count - 1
                    If node_list.Item(0).ChildNodes.Item(i).Name = "wb:Identity" Or node_list.Item(0).ChildNodes.Item(i).Name = "wb2:Identity" Or node_list.Item(0).ChildNodes.Item(i).Name = "wb3:Identity" Or node_list.Item(0).ChildNodes.Item(i).Name = "wb4:Identity" Then
                        returnvalue = node_list.Item(0).ChildNodes.Item(i).InnerText
                        Exit For
                    End If
                Next

            End If
            Return returnvalue
        Catch ex As Exception
            ErrorLogWrite(ex)
            Return ""
        End Try

    End Function


    'Получаем дату создания проводки из WayBill

    Public Function GetWayBill_Date(ByVal XML_path As String) As String
        ' Tries the Date tag under wb, wb2, wb3 and wb4 in that order and returns the first
        ' non-empty value. Each try reloads the file through GetAtrib_Single, and the Nothing it
        ' gives for a missing tag counts as empty.
        On Error Resume Next
        Dim returnvalue As String = ""


        returnvalue = GetAtrib_Single(XML_path, "wb:Date")
        If returnvalue = "" Then
            returnvalue = GetAtrib_Single(XML_path, "wb2:Date")
            If returnvalue = "" Then
                returnvalue = GetAtrib_Single(XML_path, "wb3:Date")
                If returnvalue = "" Then
                    returnvalue = GetAtrib_Single(XML_path, "wb4:Date")
                End If
            End If
        End If
        Return returnvalue

    End Function

    'Получаем дату поставки из WayBill

    Public Function GetWayBill_ShippingDate(ByVal XML_path As String) As String
        ' Same prefix cascade as GetWayBill_Date, applied to the shipping date.
        On Error Resume Next
        Dim returnvalue As String = ""


        returnvalue = GetAtrib_Single(XML_path, "wb:ShippingDate")
        If returnvalue = "" Then
            returnvalue = GetAtrib_Single(XML_path, "wb2:ShippingDate")
            If returnvalue = "" Then
                returnvalue = GetAtrib_Single(XML_path, "wb3:ShippingDate")
                If returnvalue = "" Then
                    returnvalue = GetAtrib_Single(XML_path, "wb4:ShippingDate")
                End If
            End If
        End If
        Return returnvalue

    End Function

    'Проверяем получили ли мы Тикет в списки подтверждения для ид из WayBill
    Public Function GetWayBill_AcceptByID(ByVal HostUTM As String, ByVal ID_WayBill As String) As Boolean
        ' Loads the HostUTM + "/opt/out" listing and collects the text of url elements whose only
        ' attribute is replyId and whose path names a Ticket. It then loads each collected ticket
        ' and returns True at the first whose tc:Identity equals ID_WayBill. Empty arguments
        ' return False at once, and any load or parse error ends the search with the result found
        ' so far.
        Dim returnvalue As Boolean = False
        Dim count As Integer = -1
        Dim list() As String
        Dim ss As String

        If ID_WayBill = "" Then Return returnvalue

        If HostUTM = "" Then Return returnvalue

        Dim xmlDoc As New XmlDocument
        Try
            xmlDoc.Load(HostUTM & "/opt/out")

            Dim node_list As XmlNodeList
            node_list = xmlDoc.GetElementsByTagName("url")

            Dim count_nodes As Integer = node_list.Count()

            ' Sized for count_nodes + 101 entries; unused slots stay Nothing and are skipped
            ' below, because Nothing equals "" in comparison.
            ReDim list(count_nodes + 100)

            For i = 0 To count_nodes - 1

                If node_list.Item(i).Attributes.Count = 1 Then

                    If node_list.Item(i).Attributes.Item(0).Name = "replyId" Then
                        ' Mid is 1-based and the check relies on each URL being HostUTM followed
                        ' by "/opt/out/" (9 characters), so the 6 characters at HostUTM.Length +
                        ' 10 begin the document type; for a 21-character host they are characters
                        ' 31 to 36 and must read Ticket.
                        If Mid(node_list.Item(i).ChildNodes.Item(0).InnerText, HostUTM.Length + 10, 6) = "Ticket" Then
                            count += 1
                            ss = node_list.Item(i).ChildNodes.Item(0).InnerText
                            list(count) = ss
                        End If

                    End If
                End If

            Next
            For i = 0 To list.Length - 1
                If list(i) = "" Then

                Else
                    ss = list(i)
                    ' Each ticket is loaded from its URL by GetAtrib_Single, so one full download
                    ' per collected ticket until a match is found.
                    If GetAtrib_Single(ss, "tc:Identity") = ID_WayBill Then
                        returnvalue = True
                        Exit For
                    End If

                End If

            Next

        Catch
        End Try


        Return returnvalue

    End Function


    'Проверяем получили ли мы Тикет в списки подтверждения для ид из WayBill
    Public Function GetWayBill_AcceptByURL(ByVal HostUTM As String, ByVal WayBill_URL As String) As Boolean
        ' Same search as GetWayBill_AcceptByID but compares each ticket's tc:Identity with
        ' WayBill_URL and has no test for empty arguments. Under On Error Resume Next a listing
        ' that fails to load leaves count_nodes at 0 and every slot empty, so the result is False.
        On Error Resume Next

        Dim returnvalue As Boolean = False
        Dim count As Integer = -1
        Dim list() As String
        Dim ss As String

        Dim xmlDoc As New XmlDocument

        xmlDoc.Load(HostUTM & "/opt/out")

        Dim node_list As XmlNodeList
        node_list = xmlDoc.GetElementsByTagName("url")

        Dim count_nodes As Integer = node_list.Count()

        ReDim list(count_nodes + 100)

        For i = 0 To count_nodes - 1
            If node_list.Item(i).Attributes.Count <> 1 Then Continue For
            If node_list.Item(i).Attributes.Item(0).Name <> "replyId" Then Continue For
            If Mid(node_list.Item(i).ChildNodes.Item(0).InnerText, HostUTM.Length + 10, 6) = "Ticket" Then
                count += 1
                ss = node_list.Item(i).ChildNodes.Item(0).InnerText
                list(count) = ss
            End If

        Next
        For i = 0 To list.Length - 1
            If list(i) = "" Then Continue For

            ss = list(i)

            Dim WBRegID As String = GetAtrib_Single(ss, "tc:Identity")
            If WBRegID = WayBill_URL Then
                returnvalue = True
                Exit For
            End If


        Next


        Return returnvalue

    End Function

    'Возвращает код успеха при сортировке накладной 2Б
    'Сортирует "wbr:Content" в файле RegInfo от меньшего к большему
    '=================================================================
    Public Function SortByOrderingFormBRegInfo(ByVal xml_path As String) As Integer

        ' Rewrites the file so the children of its first wbr:Content element follow ascending
        ' wbr:Identity order, returning 1 after saving and 0 if the file is missing or any step
        ' throws, in which case the exception is logged and the file is left unchanged. The
        ' identities must be the integers 1 to N for N positions, each read from the position's
        ' first child.
        If FileIO.FileSystem.FileExists(xml_path) Then
            Try
                'Загрузка файла в оперативную память
                Dim xmlAnswerTicket As New XmlDocument
                xmlAnswerTicket.Load(xml_path)

                'Пути к Нодам
                Dim wbr_ContentNode As XmlNode
                Dim wbr_Content_count As Integer
                Dim wbr_ContentArray() As XmlNode
                Dim wbr_IdentityPath As String

                'Узнаём узлы
                wbr_ContentNode = xmlAnswerTicket.GetElementsByTagName("wbr:Content").Item(0)
                ' The array is then redimensioned with upper bound N, giving slots 0 to N, so
                ' identities 1 to N index directly and slot 0 stays unused.
                wbr_Content_count = wbr_ContentNode.ChildNodes.Count

                'Берём массив узлов
                ReDim wbr_ContentArray(wbr_Content_count)
                wbr_IdentityPath = "wbr:Identity"

                Dim identity As Integer = 0

                For i1 = 0 To wbr_Content_count - 1
                    Dim el As XmlNode = wbr_ContentNode.ChildNodes.Item(i1)
                    If el.ChildNodes.Item(0).Name = wbr_IdentityPath Then
                        ' Each position goes into the slot named by its identity; with identities
                        ' 3, 1, 2 the slots 1, 2, 3 hold them in order, and the later loop appends
                        ' slots 1 to N after clearing Content. An identity of N + 1 or more is
                        ' outside the array and throws before anything is saved.
                        identity = CType(el.ChildNodes.Item(0).InnerText, Integer)
                        wbr_ContentArray(identity) = el

                    End If
                Next

                'Выделяем ноду
                Dim wbr_ContentLitst As XmlNodeList = xmlAnswerTicket.DocumentElement.GetElementsByTagName("wbr:Content")
                'Удаляем всё
                wbr_ContentLitst.Item(0).RemoveAll()
                'Записываем в буфер
                For i1 = 0 To wbr_Content_count - 1
                    'Добавим
                    wbr_ContentLitst.Item(0).AppendChild(wbr_ContentArray(i1 + 1))
                Next
                'Сохраняем
                xmlAnswerTicket.Save(xml_path)


                Return 1
            Catch ex As Exception
                ErrorLogWrite(ex)
            End Try
        End If
        Return 0

    End Function


#End Region


End Module
