Imports System.Xml

''' <summary>
''' Карточка акцизной марки, выбранной в FormMarks: код марки, алкокод из неё, справка Б и
''' наименование продукции из сохранённых остатков (db\&lt;RSA&gt;-ost.xml).
''' </summary>
Public Class FormMarksInfo
    Private Sub FormMarksInfo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LV.Items.Clear()
        Try
            If FormMarks.LV.SelectedItems.Count = 0 Then Exit Sub
            Dim Mark As String = FormMarks.LV.SelectedItems(0).SubItems(1).Text
            AddRow("Марка", Mark)
            AddRow("Алкокод", Get_AlcoCodeFromAkciz(Mark))
            AddRow("Справка Б", FormBForAdvancedView)
            AddRow("Наименование", GetProductName(FormBForAdvancedView))
        Catch ex As Exception
            ErrorLogWrite(ex)
        End Try
    End Sub

    Private Sub AddRow(ByVal Name As String, ByVal Value As String)
        LV.Items.Add(Name).SubItems.Add(Value)
    End Sub

    ''' <summary>
    ''' Наименование продукции по справке Б из сохранённых остатков первого регистра; "" если не найдено.
    ''' </summary>
    Private Function GetProductName(ByVal FormB As String) As String
        Dim FileName As String = "db\" & RSA & "-ost.xml"
        If Not FileIO.FileSystem.FileExists(FileName) Then Return ""
        Dim DOC As New XmlDocument
        DOC.Load(FileName)
        For Each Position As XmlElement In DOC.GetElementsByTagName("rst:StockPosition")
            For Each RegId As XmlElement In Position
                If (RegId.Name = "rst:InformBRegId" Or RegId.Name = "rst:InformF2RegId") AndAlso RegId.InnerText = FormB Then
                    Return Position.GetElementsByTagName("pref:FullName").Item(0).InnerText
                End If
            Next
        Next
        Return ""
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Close()
    End Sub
End Class
