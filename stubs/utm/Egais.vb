' Part of the UTM stand-in: the EGAIS side. State (organisation, catalogue, registers 1 and 2,
' waybills) is seeded from seed.xml and changed by the documents the client posts; every reply is
' computed from the request and this state, with the element names and prefixes that the
' client's readers compare literally.
Imports System.Globalization
Imports System.Security

Public Class Egais
    Private Const NsUris As String =
        " xmlns:ns=""http://fsrar.ru/WEGAIS/WB_DOC_SINGLE_01"" xmlns:tc=""http://fsrar.ru/WEGAIS/Ticket""" &
        " xmlns:rst=""http://fsrar.ru/WEGAIS/ReplyRests_v2"" xmlns:pref=""http://fsrar.ru/WEGAIS/ProductRef_v2""" &
        " xmlns:oref=""http://fsrar.ru/WEGAIS/ClientRef_v2"" xmlns:rap=""http://fsrar.ru/WEGAIS/ReplyAP_v2""" &
        " xmlns:rc=""http://fsrar.ru/WEGAIS/ReplyClient_v2"" xmlns:ce=""http://fsrar.ru/WEGAIS/CommonV3""" &
        " xmlns:wbr=""http://fsrar.ru/WEGAIS/TTNInformF2Reg"" xmlns:wt=""http://fsrar.ru/WEGAIS/ConfirmRepealWB""" &
        " xmlns:ttn=""http://fsrar.ru/WEGAIS/ReplyNoAnswerTTN"""
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Public Class Org
        Public Id, Inn, Kpp, ShortName, FullName, Country, Region, Address As String
    End Class
    Public Class Product
        Public AlcCode, FullName, Capacity, AlcVolume, VCode, UnitType, ProducerId As String
    End Class
    Public Class Rest1
        Public FormA, FormB, AlcCode As String
        Public Quantity As Decimal
        Public Marks As New List(Of String)
    End Class
    Public Class Position
        Public Identity As Integer
        Public AlcCode, FormA, SupplierFormB, FormB As String
        Public Quantity, Price As Decimal
    End Class
    Public Class WayBill
        Public Version, Identity, Number, WBDate, ShipperId, ConsigneeId, RegId, FixNumber, FixDate, State As String
        Public Positions As New List(Of Position)
    End Class
    Public Class OutDoc
        Public N As Integer
        Public DocType, ReplyId, Xml As String
    End Class

    Public ReadOnly Orgs As New Dictionary(Of String, Org)
    Public ReadOnly Products As New Dictionary(Of String, Product)
    Public ReadOnly Register1 As New List(Of Rest1)
    Public ReadOnly Register2 As New Dictionary(Of String, Decimal)
    Public ReadOnly WayBills As New List(Of WayBill)
    Public ReadOnly Out As New List(Of OutDoc)
    Public ReadOnly FsrarId, Inn, Kpp, OrgName As String
    Private counter As Integer

    Public Sub New(seedFile As String)
        Dim seed As New XmlDocument
        seed.Load(seedFile)
        Dim own As XmlElement = seed.SelectSingleNode("/Seed/Org")
        FsrarId = own.GetAttribute("FSRAR_ID") : Inn = own.GetAttribute("INN") : Kpp = own.GetAttribute("KPP")
        OrgName = own.GetAttribute("ShortName")
        AddOrg(own, FsrarId, Kpp, own.GetAttribute("Address"))
        For Each outlet As XmlElement In own.SelectNodes("Outlet")
            AddOrg(own, outlet.GetAttribute("FSRAR_ID"), outlet.GetAttribute("KPP"), outlet.GetAttribute("Address"))
        Next
        For Each p As XmlElement In seed.SelectNodes("/Seed/Producer")
            AddOrg(p, p.GetAttribute("ClientRegId"), p.GetAttribute("KPP"), p.GetAttribute("Address"))
        Next
        For Each p As XmlElement In seed.SelectNodes("/Seed/Product")
            Products(p.GetAttribute("AlcCode")) = New Product With {
                .AlcCode = p.GetAttribute("AlcCode"), .FullName = p.GetAttribute("FullName"), .Capacity = p.GetAttribute("Capacity"),
                .AlcVolume = p.GetAttribute("AlcVolume"), .VCode = p.GetAttribute("ProductVCode"), .UnitType = p.GetAttribute("UnitType"),
                .ProducerId = p.GetAttribute("Producer")}
        Next
        For Each r As XmlElement In seed.SelectNodes("/Seed/Rest1")
            Dim rest As New Rest1 With {.FormA = r.GetAttribute("FormA"), .FormB = r.GetAttribute("FormB"),
                .AlcCode = r.GetAttribute("AlcCode"), .Quantity = Num(r.GetAttribute("Quantity"))}
            For Each m As XmlElement In r.SelectNodes("Mark")
                rest.Marks.Add(m.InnerText)
            Next
            Register1.Add(rest)
        Next
        For Each r As XmlElement In seed.SelectNodes("/Seed/Rest2")
            Register2(r.GetAttribute("AlcCode")) = Num(r.GetAttribute("Quantity"))
        Next
        For Each w As XmlElement In seed.SelectNodes("/Seed/WayBill")
            Dim wb As New WayBill With {.Version = w.GetAttribute("Version"), .Identity = w.GetAttribute("Identity"),
                .Number = w.GetAttribute("Number"), .WBDate = w.GetAttribute("Date"), .ShipperId = w.GetAttribute("Shipper"),
                .ConsigneeId = FsrarId, .RegId = w.GetAttribute("WBRegId"), .FixNumber = w.GetAttribute("FixNumber"),
                .FixDate = w.GetAttribute("FixDate"), .State = ""}
            For Each p As XmlElement In w.SelectNodes("Position")
                wb.Positions.Add(New Position With {.Identity = wb.Positions.Count + 1, .AlcCode = p.GetAttribute("AlcCode"),
                    .Quantity = Num(p.GetAttribute("Quantity")), .Price = Num(p.GetAttribute("Price")), .FormA = p.GetAttribute("FormA"),
                    .SupplierFormB = p.GetAttribute("SupplierFormB"), .FormB = p.GetAttribute("FormB")})
            Next
            WayBills.Add(wb)
            PutWayBill(wb, Nothing)
        Next
    End Sub

    Private Sub AddOrg(e As XmlElement, id As String, kpp As String, address As String)
        Orgs(id) = New Org With {.Id = id, .Inn = e.GetAttribute("INN"), .Kpp = kpp, .ShortName = e.GetAttribute("ShortName"),
            .FullName = e.GetAttribute("FullName"), .Country = e.GetAttribute("Country"), .Region = e.GetAttribute("RegionCode"), .Address = address}
    End Sub

#Region "Transport"
    ''' <summary>
    ''' Takes a posted document: the &lt;A&gt; answer with the reply id, or with an error.
    ''' </summary>
    Public Function Accept(xml As String) As String
        Dim doc As New XmlDocument
        Try
            doc.LoadXml(xml)
        Catch ex As XmlException
            Return Err("Документ не является корректным XML: " & ex.Message)
        End Try
        Dim owner As String = First(doc.DocumentElement, "FSRAR_ID")
        If owner <> FsrarId Then Return Err("Идентификатор отправителя " & owner & " не совпадает с идентификатором УТМ " & FsrarId)
        Dim body As XmlElement = Nothing
        For Each n As XmlNode In doc.GetElementsByTagName("Document", "http://fsrar.ru/WEGAIS/WB_DOC_SINGLE_01")
            For Each c As XmlNode In n.ChildNodes
                If TypeOf c Is XmlElement Then body = c : Exit For
            Next
        Next
        If body Is Nothing Then Return Err("В документе нет ns:Document")
        ' Every reply is built and queued in Out before this method returns its answer, so the
        ' client's next poll already finds it. With the real UTM, replies arrive from EGAIS some
        ' time later.
        Dim replyId As String = Guid.NewGuid().ToString()
        Select Case body.LocalName
            Case "QueryRests" : ReplyRests(replyId)
            Case "QueryRestsShop_v2" : ReplyRestsShop(replyId)
            Case "QueryRestBCode" : ReplyRestBCode(replyId, First(body, "Value"))
            Case "QueryAP" : ReplyAP(replyId, First(body, "Value"), False)
            Case "QueryAP_v2" : ReplyAP(replyId, First(body, "Value"), True)
            Case "QueryClients_v2" : ReplyClients(replyId, First(body, "Value"))
            Case "TransferToShop" : Transfer(replyId, body, True)
            Case "TransferFromShop" : Transfer(replyId, body, False)
            Case "ActWriteOffShop_v2" : ShopAct(replyId, body, -1)
            Case "ActChargeOnShop_v2" : ShopAct(replyId, body, 1)
            Case "ActWriteOff_v3" : WriteOffMarks(replyId, body)
            Case "WayBillAct", "WayBillAct_v2", "WayBillAct_v3", "WayBillAct_v4" : WayBillAct(replyId, body)
            Case "RequestRepealWB" : RepealWB(replyId, First(body, "WBRegId"))
            Case "QueryNATTN" : ReplyNATTN(replyId)
            Case "QueryResendDoc" : ResendDoc(replyId, First(body, "Value"))
            Case "WayBill_v3", "WayBill_v4" : ReturnWayBill(replyId, body)
            Case Else : Return Err("Неизвестный тип документа: " & body.LocalName)
        End Select
        ' The sign is a hexadecimal SHA-256 hash of the posted text. The real UTM answers with a
        ' signature made with the organisation's key, so this value is not a signature of any
        ' kind.
        Dim sign As String = BitConverter.ToString(Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(xml))).Replace("-", "")
        Return "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?><A><url>" & replyId & "</url><sign>" & sign & "</sign><ver>2</ver></A>"
    End Function

    Private Shared Function Err(text As String) As String
        Return "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?><A><error>" & SecurityElement.Escape(text) & "</error><ver>2</ver></A>"
    End Function

    Public Function OutList(host As String) As String
        Dim sb As New Text.StringBuilder("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?><A>")
        For Each d In Out
            sb.Append(If(d.ReplyId Is Nothing, "<url>", "<url replyId=""" & d.ReplyId & """>"))
            sb.Append(host & "/opt/out/" & d.DocType & "/" & d.N & "</url>")
        Next
        Return sb.Append("<ver>2</ver></A>").ToString()
    End Function

    Private Function FindOut(key As String) As OutDoc
        Return Out.FirstOrDefault(Function(d) d.DocType & "/" & d.N = key)
    End Function

    Public Function OutDocument(key As String) As String
        Dim d = FindOut(key)
        Return If(d Is Nothing, Nothing, d.Xml)
    End Function

    Public Sub DeleteOut(key As String)
        Out.Remove(FindOut(key))
    End Sub

    Private Sub Put(docType As String, replyId As String, body As String)
        counter += 1
        Out.Add(New OutDoc With {.N = counter, .DocType = docType, .ReplyId = replyId,
            .Xml = "<?xml version=""1.0"" encoding=""UTF-8""?><ns:Documents Version=""1.0""" & NsUris & "><ns:Owner><ns:FSRAR_ID>" & FsrarId &
                   "</ns:FSRAR_ID></ns:Owner><ns:Document>" & body & "</ns:Document></ns:Documents>"})
    End Sub

    Private Sub Ticket(replyId As String, docType As String, accepted As Boolean, comments As String, Optional regId As String = "")
        Put("Ticket", replyId, "<ns:Ticket>" & T("tc:TicketDate", Now.ToString("s")) & T("tc:TransportId", replyId) & T("tc:RegID", regId) &
            T("tc:DocType", docType) & "<tc:Result>" & T("tc:Conclusion", If(accepted, "Accepted", "Rejected")) &
            T("tc:ConclusionDate", Now.ToString("s")) & T("tc:Comments", comments) & "</tc:Result></ns:Ticket>")
    End Sub

    Private Sub OperationTicket(replyId As String, regId As String, operation As String, comment As String)
        Put("Ticket", replyId, "<ns:Ticket>" & T("tc:TicketDate", Now.ToString("s")) & T("tc:TransportId", replyId) & T("tc:RegID", regId) &
            T("tc:DocType", "WayBill") & "<tc:OperationResult>" & T("tc:OperationName", operation) & T("tc:OperationResult", "Accepted") &
            T("tc:OperationDate", Now.ToString("s")) & T("tc:OperationComment", comment) & "</tc:OperationResult></ns:Ticket>")
    End Sub
#End Region

#Region "XML helpers"
    Private Shared Function T(tag As String, text As String) As String
        Return "<" & tag & ">" & SecurityElement.Escape(If(text, "")) & "</" & tag & ">"
    End Function

    Private Shared Function All(e As XmlNode, localName As String) As List(Of XmlElement)
        Return e.SelectNodes(".//*[local-name()='" & localName & "']").Cast(Of XmlElement).ToList()
    End Function

    Private Shared Function First(e As XmlNode, localName As String) As String
        Dim found = All(e, localName)
        Return If(found.Count = 0, "", found(0).InnerText.Trim())
    End Function

    Private Shared Function Num(s As String) As Decimal
        Return Decimal.Parse(s.Trim().Replace(",", "."), Inv)
    End Function

    Private Shared Function Qty(d As Decimal) As String
        Return If(d = Decimal.Truncate(d), d.ToString("0", Inv), d.ToString("0.0000", Inv))
    End Function

    ''' <summary>
    ''' An organisation's requisites; wrapped in oref:UL unless flat (as the register-1 readers expect).
    ''' </summary>
    Private Function OrgXml(id As String, flat As Boolean) As String
        Dim o = Orgs(id)
        Dim inner = T("oref:ClientRegId", o.Id) & T("oref:INN", o.Inn) & T("oref:KPP", o.Kpp) & T("oref:FullName", o.FullName) &
            T("oref:ShortName", o.ShortName) & "<oref:address>" & T("oref:Country", o.Country) & T("oref:RegionCode", o.Region) &
            T("oref:description", o.Address) & "</oref:address>"
        Return If(flat, inner, "<oref:UL>" & inner & "</oref:UL>")
    End Function

    Private Function ProductXml(code As String, flatProducer As Boolean) As String
        Dim p = Products(code)
        Dim sb = T("pref:FullName", p.FullName) & T("pref:AlcCode", p.AlcCode)
        If p.Capacity <> "" Then sb &= T("pref:Capacity", p.Capacity)
        If Not flatProducer Then sb &= T("pref:UnitType", p.UnitType)
        Return sb & T("pref:AlcVolume", p.AlcVolume) & T("pref:ProductVCode", p.VCode) &
            "<pref:Producer>" & OrgXml(p.ProducerId, flatProducer) & "</pref:Producer>"
    End Function
#End Region

#Region "Stock, marks, products, outlets"
    Private Sub ReplyRests(replyId As String)
        Dim sb As New Text.StringBuilder("<ns:ReplyRests>" & T("rst:RestsDate", Now.ToString("s")) & "<rst:Products>")
        For Each r In Register1.Where(Function(x) x.Quantity > 0)
            sb.Append("<rst:StockPosition>" & T("rst:Quantity", Qty(r.Quantity)) & T("rst:InformARegId", r.FormA) &
                T("rst:InformBRegId", r.FormB) & "<rst:Product>" & ProductXml(r.AlcCode, True) & "</rst:Product></rst:StockPosition>")
        Next
        Put("ReplyRests", replyId, sb.Append("</rst:Products></ns:ReplyRests>").ToString())
    End Sub

    Private Sub ReplyRestsShop(replyId As String)
        Dim sb As New Text.StringBuilder("<ns:ReplyRestsShop_v2>" & T("rst:RestsDate", Now.ToString("s")) & "<rst:Products>")
        For Each r In Register2.Where(Function(x) x.Value > 0)
            sb.Append("<rst:ShopPosition>" & T("rst:Quantity", Qty(r.Value)) & "<rst:Product>" & ProductXml(r.Key, False) & "</rst:Product></rst:ShopPosition>")
        Next
        Put("ReplyRestsShop_v2", replyId, sb.Append("</rst:Products></ns:ReplyRestsShop_v2>").ToString())
    End Sub

    Private Sub ReplyRestBCode(replyId As String, formB As String)
        Dim r = Register1.FirstOrDefault(Function(x) x.FormB = formB)
        If r Is Nothing Then
            Ticket(replyId, "QueryRestBCode", False, "Справка Б " & formB & " не найдена на остатках организации")
            Return
        End If
        Put("ReplyRestBCode", replyId, "<ns:ReplyRestBCode>" & T("rst:Inform2RegId", formB) & T("rst:RestsDate", Now.ToString("s")) &
            "<rst:MarkInfo>" & String.Concat(r.Marks.Select(Function(m) T("ce:amc", m))) & "</rst:MarkInfo></ns:ReplyRestBCode>")
    End Sub

    Private Sub ReplyAP(replyId As String, key As String, byCode As Boolean)
        Dim found = Products.Values.Where(Function(p) If(byCode, p.AlcCode = key, Orgs(p.ProducerId).Inn = key)).ToList()
        If found.Count = 0 Then
            Ticket(replyId, If(byCode, "QueryAP_v2", "QueryAP"), False, If(byCode, "Продукция с кодом " & key & " не найдена", "Продукция производителя с ИНН " & key & " не найдена"))
            Return
        End If
        Dim tag As String = If(byCode, "ReplyAP_v2", "ReplyAP")
        Put(tag, replyId, "<ns:" & tag & "><rap:Products>" &
            String.Concat(found.Select(Function(p) "<rap:Product>" & ProductXml(p.AlcCode, Not byCode) & "</rap:Product>")) &
            "</rap:Products></ns:" & tag & ">")
    End Sub

    Private Sub ReplyClients(replyId As String, inn As String)
        Dim found = Orgs.Values.Where(Function(o) o.Inn = inn).ToList()
        If found.Count = 0 Then
            Ticket(replyId, "QueryClients_v2", False, "Организации с ИНН " & inn & " не найдены")
            Return
        End If
        Put("ReplyClient_v2", replyId, "<ns:ReplyClient_v2><rc:Clients>" &
            String.Concat(found.Select(Function(o) "<rc:Client><oref:OrgInfoV2>" & OrgXml(o.Id, False) & "</oref:OrgInfoV2>" &
                T("oref:State", "Active") & T("oref:isLicense", "true") & T("oref:VersionWB", "WayBill_v4") & "</rc:Client>")) &
            "</rc:Clients></ns:ReplyClient_v2>")
    End Sub

    ''' <summary>
    ''' Register 2's quantity of an alcocode, 0 when it has none.
    ''' </summary>
    Private Function ShopQuantity(code As String) As Decimal
        Return If(Register2.ContainsKey(code), Register2(code), 0)
    End Function

    ''' <summary>
    ''' TransferToShop moves each position from register 1 (by its FormB) to register 2;
    ''' TransferFromShop moves it back.
    ''' </summary>
    Private Sub Transfer(replyId As String, body As XmlElement, toShop As Boolean)
        Dim docType As String = body.LocalName
        Dim forbidden As New List(Of String)
        Dim errors As New List(Of String)
        Dim moves As New List(Of Tuple(Of Rest1, String, Decimal))
        For Each pos In All(body, "Position")
            Dim formB = First(pos, "F2RegId")
            Dim code = First(pos, "ProductCode")
            Dim q = Num(First(pos, "Quantity"))
            Dim r = Register1.FirstOrDefault(Function(x) x.FormB = formB)
            If r Is Nothing Then
                errors.Add("Справка Б " & formB & " не найдена")
            ElseIf toShop AndAlso r.Marks.Count > 0 Then
                forbidden.Add(formB)
            ElseIf toShop AndAlso q > r.Quantity Then
                errors.Add("Недостаточно остатка по справке " & formB & ": " & Qty(r.Quantity))
            ElseIf Not toShop AndAlso q > ShopQuantity(code) Then
                errors.Add("Недостаточно остатка в торговом зале по коду " & code)
            Else
                moves.Add(Tuple.Create(r, code, q))
            End If
        Next
        If forbidden.Count > 0 Then
            Ticket(replyId, docType, False, "Запрещено передавать в торговый зал помарочные и экспортные партии продукции: " & String.Join(",", forbidden))
        ElseIf errors.Count > 0 Then
            Ticket(replyId, docType, False, String.Join("; ", errors))
        Else
            Dim sign As Integer = If(toShop, 1, -1)
            For Each m In moves
                m.Item1.Quantity -= sign * m.Item3
                Register2(m.Item2) = ShopQuantity(m.Item2) + sign * m.Item3
            Next
            Ticket(replyId, docType, True, "Документ успешно обработан. Перемещено позиций: " & moves.Count)
        End If
    End Sub

    ''' <summary>
    ''' ActWriteOffShop_v2 (sign -1) and ActChargeOnShop_v2 (sign +1) change register 2.
    ''' </summary>
    Private Sub ShopAct(replyId As String, body As XmlElement, sign As Integer)
        Dim changes As New List(Of Tuple(Of String, Decimal))
        For Each pos In All(body, "Position")
            Dim code = First(pos, "AlcCode")
            Dim q = Num(First(pos, "Quantity"))
            If sign < 0 AndAlso ShopQuantity(code) < q Then
                Ticket(replyId, body.LocalName, False, "Недостаточно остатка в торговом зале по коду " & code)
                Return
            End If
            If Not Products.ContainsKey(code) Then
                Ticket(replyId, body.LocalName, False, "Продукция с кодом " & code & " не найдена в справочнике ЕГАИС")
                Return
            End If
            changes.Add(Tuple.Create(code, q))
        Next
        For Each c In changes
            Register2(c.Item1) = ShopQuantity(c.Item1) + sign * c.Item2
        Next
        Ticket(replyId, body.LocalName, True, "Документ успешно обработан. Позиций: " & changes.Count)
    End Sub

    ''' <summary>
    ''' ActWriteOff_v3 by marks: the FormB loses the marks written off and as many units.
    ''' </summary>
    Private Sub WriteOffMarks(replyId As String, body As XmlElement)
        For Each pos In All(body, "Position")
            Dim formB = First(pos, "F2RegId")
            Dim r = Register1.FirstOrDefault(Function(x) x.FormB = formB)
            Dim marks = All(pos, "amc").Select(Function(m) m.InnerText.Trim()).ToList()
            If r Is Nothing Then
                Ticket(replyId, "ActWriteOff_v3", False, "Справка Б " & formB & " не найдена")
                Return
            End If
            Dim unknown = marks.Where(Function(m) Not r.Marks.Contains(m)).ToList()
            If unknown.Count > 0 Then
                Ticket(replyId, "ActWriteOff_v3", False, "Марки не числятся на справке " & formB & ": " & String.Join(",", unknown))
                Return
            End If
        Next
        For Each pos In All(body, "Position")
            Dim formB = First(pos, "F2RegId")
            Dim r = Register1.First(Function(x) x.FormB = formB)
            For Each m In All(pos, "amc")
                r.Marks.Remove(m.InnerText.Trim())
                r.Quantity -= 1
            Next
        Next
        Ticket(replyId, "ActWriteOff_v3", True, "Документ успешно обработан")
    End Sub
#End Region

#Region "Waybills"
    ''' <summary>
    ''' A waybill and its FORM2REGINFO into /opt/out.
    ''' </summary>
    Private Sub PutWayBill(wb As WayBill, replyId As String)
        Dim p As String = "wb"
        Dim content As New Text.StringBuilder
        For Each pos In wb.Positions
            content.Append("<wb:Position>" & T("wb:Identity", pos.Identity.ToString()) & "<wb:Product>" & ProductXml(pos.AlcCode, False) & "</wb:Product>" &
                T("wb:Quantity", Qty(pos.Quantity)) & T("wb:Price", pos.Price.ToString("0.00", Inv)) &
                If(wb.Version = "4", T("wb:FARegId", pos.FormA), "<wb:InformF1>" & T("ce:RegId", pos.FormA) & "</wb:InformF1>") &
                "<wb:InformF2><ce:InformF2Item>" & T("ce:F2RegId", pos.SupplierFormB) & "</ce:InformF2Item></wb:InformF2></wb:Position>")
        Next
        Dim tag As String = "WayBill_v" & wb.Version
        Put(tag, replyId, "<ns:" & tag & " xmlns:wb=""http://fsrar.ru/WEGAIS/TTNSingle_v" & wb.Version & """>" & T("wb:Identity", wb.Identity) &
            "<wb:Header>" & T("wb:NUMBER", wb.Number) & T("wb:Date", wb.WBDate) & T("wb:ShippingDate", wb.WBDate) & T("wb:Type", "WBInvoiceFromMe") &
            "<wb:Shipper>" & OrgXml(wb.ShipperId, False) & "</wb:Shipper><wb:Consignee>" & OrgXml(wb.ConsigneeId, False) & "</wb:Consignee>" &
            "<wb:Transport>" & T("wb:TRAN_TYPE", "413") & T("wb:TRAN_UNLOADPOINT", Orgs(wb.ConsigneeId).Address) & "</wb:Transport>" &
            "</wb:Header><wb:Content>" & content.ToString() & "</wb:Content></ns:" & tag & ">")
        Put("FORM2REGINFO", replyId, "<ns:TTNInformF2Reg><wbr:Header>" & T("wbr:Identity", wb.Identity) & T("wbr:WBRegId", wb.RegId) &
            T("wbr:EGAISFixNumber", wb.FixNumber) & T("wbr:EGAISFixDate", wb.FixDate) & T("wbr:WBNUMBER", wb.Number) & T("wbr:WBDate", wb.WBDate) &
            "</wbr:Header><wbr:Content>" &
            String.Concat(wb.Positions.Select(Function(x) "<wbr:Position>" & T("wbr:Identity", x.Identity.ToString()) & T("wbr:InformF2RegId", x.FormB) & "</wbr:Position>")) &
            "</wbr:Content></ns:TTNInformF2Reg>")
    End Sub

    Private Function FindWayBill(regId As String) As WayBill
        Return WayBills.FirstOrDefault(Function(w) w.RegId = regId AndAlso w.ConsigneeId = FsrarId)
    End Function

    Private Function WayBillText(wb As WayBill) As String
        Return "Накладная №" & wb.Number & " от " & Date.Parse(wb.WBDate, Inv).ToString("dd.MM.yyyy", Inv) & " 00:00:00"
    End Function

    ''' <summary>
    ''' WayBillAct (any version): Accepted, Rejected or Differences. Two tickets: the act's own and
    ''' the waybill's Confirm/UnConfirm. Accepting puts the goods on register 1 under the new FormBs.
    ''' </summary>
    Private Sub WayBillAct(replyId As String, body As XmlElement)
        Dim docType As String = body.LocalName
        Dim wb = FindWayBill(First(body, "WBRegId"))
        Dim isAccept As String = First(body, "IsAccept")
        If wb Is Nothing Then
            Ticket(replyId, docType, False, "Накладная " & First(body, "WBRegId") & " не найдена")
            Return
        End If
        If wb.State <> "" Then
            Ticket(replyId, docType, False, "Вами уже высылался акт на данную ТТН " & wb.RegId)
            Return
        End If
        Dim real As New Dictionary(Of Integer, Decimal)
        For Each pos In All(body, "Position")
            real(CInt(First(pos, "Identity"))) = Num(First(pos, "RealQuantity"))
        Next
        If isAccept = "Rejected" Then
            wb.State = "Rejected"
        Else
            wb.State = If(isAccept = "Differences", "Differences", "Accepted")
            For Each pos In wb.Positions
                If real.ContainsKey(pos.Identity) Then pos.Quantity = real(pos.Identity)
                If pos.Quantity > 0 Then Register1.Add(New Rest1 With {.FormA = pos.FormA, .FormB = pos.FormB, .AlcCode = pos.AlcCode, .Quantity = pos.Quantity})
            Next
        End If
        Ticket(replyId, docType, True, "Документ успешно принят. Акт к накладной " & wb.RegId & ": " & isAccept)
        OperationTicket(replyId, wb.RegId, If(wb.State = "Rejected", "UnConfirm", "Confirm"),
                        WayBillText(wb) & If(wb.State = "Rejected", " отказана", " подтверждена"))
    End Sub

    ''' <summary>
    ''' RequestRepealWB: the ticket, the supplier's ConfirmRepealWB and the waybill's repeal; an
    ''' accepted waybill's goods leave register 1 again.
    ''' </summary>
    Private Sub RepealWB(replyId As String, regId As String)
        Dim wb = FindWayBill(regId)
        If wb Is Nothing Then
            Ticket(replyId, "RequestRepealWB", False, "Накладная " & regId & " не найдена")
            Return
        End If
        Ticket(replyId, "RequestRepealWB", True, "Запрос на распроведение накладной " & regId & " принят")
        Put("ConfirmRepealWB", replyId, "<ns:ConfirmRepealWB><wt:Header>" & T("wt:IsConfirm", "Accepted") & T("wt:ConfirmNumber", regId) &
            T("wt:ConfirmDate", Now.ToString("yyyy-MM-dd", Inv)) & T("wt:WBRegId", regId) &
            T("wt:Note", "Поставщик подтвердил распроведение накладной " & wb.Number) & "</wt:Header></ns:ConfirmRepealWB>")
        If wb.State = "Accepted" OrElse wb.State = "Differences" Then
            For Each pos In wb.Positions
                Register1.RemoveAll(Function(r) r.FormB = pos.FormB)
            Next
        End If
        wb.State = ""
        OperationTicket(replyId, regId, "UnConfirm", WayBillText(wb) & " отменена")
    End Sub

    Private Sub ReplyNATTN(replyId As String)
        Put("ReplyNATTN", replyId, "<ns:ReplyNoAnswerTTN>" & T("ttn:Consignee", FsrarId) & T("ttn:ReplyDate", Now.ToString("s")) & "<ttn:ttnlist>" &
            String.Concat(WayBills.Where(Function(w) w.State = "" AndAlso w.ConsigneeId = FsrarId).Select(Function(w) "<ttn:NoAnswer>" & T("ttn:WbRegID", w.RegId) & T("ttn:ttnNumber", w.Number) & T("ttn:ttnDate", w.WBDate) & T("ttn:Shipper", w.ShipperId) & "</ttn:NoAnswer>")) &
            "</ttn:ttnlist></ns:ReplyNoAnswerTTN>")
    End Sub

    Private Sub ResendDoc(replyId As String, regId As String)
        Dim wb = FindWayBill(regId)
        If wb Is Nothing Then
            Ticket(replyId, "QueryResendDoc", False, "Накладная " & regId & " не найдена")
        Else
            PutWayBill(wb, replyId)
        End If
    End Sub

    ''' <summary>
    ''' A waybill from this organisation (a return to the supplier): registered as a new TTN, and
    ''' register 1 goes down by the quantities of the FormBs it names.
    ''' </summary>
    Private Sub ReturnWayBill(replyId As String, body As XmlElement)
        Dim changes As New List(Of Tuple(Of Rest1, Decimal))
        For Each pos In All(body, "Position")
            Dim formB = First(pos, "F2RegId")
            Dim q = Num(First(pos, "Quantity"))
            Dim r = Register1.FirstOrDefault(Function(x) x.FormB = formB)
            If r Is Nothing OrElse r.Quantity < q Then
                Ticket(replyId, body.LocalName, False, "Недостаточно остатка по справке " & formB)
                Return
            End If
            changes.Add(Tuple.Create(r, q))
        Next
        For Each c In changes
            c.Item1.Quantity -= c.Item2
        Next
        Dim regId As String = "TTN-" & (1000000000L + WayBills.Count + Out.Count).ToString()
        WayBills.Add(New WayBill With {.Version = body.LocalName.Substring(9), .Identity = First(body, "Identity"), .Number = First(body, "NUMBER"),
            .WBDate = First(body, "Date"), .ShipperId = FsrarId, .ConsigneeId = First(All(body, "Consignee")(0), "ClientRegId"), .RegId = regId, .State = "Sent"})
        Ticket(replyId, body.LocalName, True, "Накладная " & First(body, "NUMBER") & " зарегистрирована", regId)
    End Sub
#End Region
End Class
