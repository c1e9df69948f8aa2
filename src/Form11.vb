Imports System.Xml

''' <summary>
''' Карточка открытой накладной (LoadedTTNForAdvancedView): реквизиты заголовка, регистрация в ЕГАИС
''' из файла -FormBRegInfo.xml и последнее действие из -TransitInfo.xml. Только для чтения.
''' </summary>
Public Class Form11
    ''' <summary>
    ''' Fills the two-column list from the waybill named by LoadedTTNForAdvancedView and from up to
    ''' two files beside it; nothing here writes to any of these files.
    ''' </summary>
    Private Sub Form11_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LV.Items.Clear()
        Try
            Dim TTN As String = LoadedTTNForAdvancedView
            ' Drops the last four characters, normally the ".xml" extension: "db\123.xml" gives
            ' "db\123", so the files looked up are "db\123-FormBRegInfo.xml" and
            ' "db\123-TransitInfo.xml". A path shorter than four characters makes Left throw, and
            ' that lands in the Catch below.
            Dim BaseName As String = Microsoft.VisualBasic.Left(TTN, TTN.Length - 4)
            Dim RegInfo As String = BaseName & "-FormBRegInfo.xml"
            Dim Transit As String = BaseName & "-TransitInfo.xml"

            AddRow("Идентификатор", GetWayBill_Id(TTN))
            AddRow("Номер", GetWayBill_Name(TTN))
            AddRow("Дата", GetWayBill_Date(TTN))
            AddRow("Дата отгрузки", GetWayBill_ShippingDate(TTN))
            AddRow("Поставщик", GetWayBill_Provider(TTN))
            AddRow("Получатель", GetConsignee(TTN))
            AddRow("Сумма", GetWayBill_Summ(TTN))
            ' The registration rows are shown only when the registration file exists. Without it
            ' the list ends after the header rows, with no empty placeholders.
            If FileIO.FileSystem.FileExists(RegInfo) Then
                AddRow("Регистрационный номер ТТН", GetAtrib_Single(RegInfo, "wbr:WBRegId"))
                AddRow("Номер фиксации в ЕГАИС", GetAtrib_Single(RegInfo, "wbr:EGAISFixNumber"))
                AddRow("Дата фиксации в ЕГАИС", GetAtrib_Single(RegInfo, "wbr:EGAISFixDate"))
            End If
            If FileIO.FileSystem.FileExists(Transit) Then
                AddRow("Последнее действие", GetAtrib_Single(Transit, "Act"))
                AddRow("Дата действия", GetAtrib_Single(Transit, "ActDate"))
            End If
        Catch ex As Exception
            ' Any failure stops filling the list at that point. Rows added before the exception
            ' stay visible, so a broken waybill can show a partial card.
            ErrorLogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The name becomes the item's text in the first column, and the value becomes its first
    ''' subitem in the second column.
    ''' </summary>
    Private Sub AddRow(ByVal Name As String, ByVal Value As String)
        LV.Items.Add(Name).SubItems.Add(Value)
    End Sub

    ''' <summary>
    ''' Краткое (или полное) наименование получателя из wb:Consignee любой версии накладной.
    ''' </summary>
    Private Function GetConsignee(ByVal XML_path As String) As String
        ' A file that cannot be loaded throws to the caller; in Form11_Load that is logged and
        ' ends the list.
        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(XML_path)
        For Each Node As XmlElement In xmlDoc.GetElementsByTagName("*")
            ' Elements are matched by LocalName, so the element is found under any prefix or
            ' namespace.
            If Node.LocalName = "Consignee" Then
                ' ShortName is searched through the whole Consignee subtree before FullName is
                ' tried. Within one Consignee, the first non-empty ShortName wins even if a
                ' FullName comes earlier in the document.
                For Each NameTag As String In {"ShortName", "FullName"}
                    For Each Child As XmlElement In Node.GetElementsByTagName("*")
                        If Child.LocalName = NameTag AndAlso Child.InnerText <> "" Then Return Child.InnerText
                    Next
                Next
            End If
        Next
        ' Reached when no Consignee element exists or when every Consignee has empty names. If the
        ' first Consignee has no name, the later ones are still tried.
        Return ""
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Close()
    End Sub
End Class
