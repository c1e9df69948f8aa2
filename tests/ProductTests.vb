''' <summary>
''' Outlets and products: the requests, the stand-in's replies and the forms' own readers.
''' </summary>
Public Class ProductTests
    <Fact>
    Public Sub TheOrganisationsOutletsAreListed()
        Using utm As New TestUtm()
            utm.SaveReply(Module1.CurrentCPP(Module1.LocalHost), "db\" & Module1.INN & "-cpp.xml")
            Dim f As New Form4()
            TestUtm.Call(f, "LoadCPP")
            Assert.Equal(2, f.LV.Items.Count)
            Assert.Contains(f.LV.Items.Cast(Of ListViewItem), Function(i) i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Any(Function(s) s.Text = "Москва, ул. Мира, д. 5, магазин 2"))
        End Using
    End Sub

    <Fact>
    Public Sub AProductByAlcocodeShowsItsProducerFromAReplyAPv2()
        Using utm As New TestUtm()
            Dim code = "0000000000011111111"
            utm.SaveReply(Module1.QueryAPCode(Module1.LocalHost, code), "db\Archived QueryAP\" & code & "-QueryAPCode.xml")
            File.WriteAllText(Module1.PathCon("db\Archived QueryAP\QueryApCodeList.txt"), code & vbCrLf)
            File.WriteAllText(Module1.PathCon("db\Archived QueryAP\QueryApCodeName.txt"), "Водка" & vbCrLf)
            Dim f As New Form8()
            TestUtm.Fire(f, "Form8_Load")
            f.ComboBox1.SelectedIndex = 0
            Dim row = f.LV.Items.Cast(Of ListViewItem).Single()
            Assert.Equal(code, row.SubItems(0).Text)
            Assert.Equal("5000000000", row.SubItems(6).Text)
            Assert.Equal("ЗАО Винзавод", row.SubItems(7).Text)
        End Using
    End Sub

    <Fact>
    Public Sub AProducersProductsAreListedByItsINN()
        Using utm As New TestUtm()
            utm.SaveReply(Module1.QueryAP(Module1.LocalHost, "7800000002"), "db\Archived QueryAP\7800000002-QueryAP.xml")
            File.WriteAllText(Module1.PathCon("db\Archived QueryAP\QueryApList.txt"), "7800000002" & vbNewLine)
            File.WriteAllText(Module1.PathCon("db\Archived QueryAP\QueryApList - ShortName.txt"), "ООО Пивоварня" & vbNewLine)
            Dim f As New Form7()
            TestUtm.Fire(f, "Form7_Load")
            f.ComboBox1.SelectedIndex = 0
            Assert.Equal(2, f.LV.Items.Count)
        End Using
    End Sub
End Class
