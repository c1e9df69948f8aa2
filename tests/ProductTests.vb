''' <summary>
''' Outlets and products: the requests, the stand-in's replies and the forms' own readers.
''' </summary>
Public Class ProductTests
    <Fact>
    Public Sub TheOrganisationsOutletsAreListed()
        Using utm As New TestUtm()
            ' The reply is stored under the INN-named file that LoadCPP reads.
            utm.SaveReply(Module1.CurrentCPP(Module1.LocalHost), "db\" & Module1.INN & "-cpp.xml")
            Dim f As New Form4()
            TestUtm.Call(f, "LoadCPP")
            Assert.Equal(2, f.LV.Items.Count)
            Assert.Contains(f.LV.Items.Cast(Of ListViewItem), Function(i) i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Any(Function(s) s.Text = "Москва, ул. Мира, д. 5, магазин 2"))

            ' A client without a state or an address shows them empty, not the previous client's.
            Dim saved As New XmlDocument
            ' The saved reply is edited in place: the second client loses its State and address,
            ' and the file is loaded again. This checks that columns 5 and 6 are cleared for that
            ' row rather than keeping the first client's values.
            saved.Load(Module1.PathCon("db\" & Module1.INN & "-cpp.xml"))
            Dim second = saved.GetElementsByTagName("rc:Client")(1)
            For Each gone In {"oref:State", "oref:address"}
                Dim n = CType(second, XmlElement).GetElementsByTagName(gone)(0)
                n.ParentNode.RemoveChild(n)
            Next
            saved.Save(Module1.PathCon("db\" & Module1.INN & "-cpp.xml"))
            TestUtm.Call(f, "LoadCPP")
            Assert.Equal("", f.LV.Items(1).SubItems(5).Text)
            Assert.Equal("", f.LV.Items(1).SubItems(6).Text)
        End Using
    End Sub

    <Fact>
    Public Sub ARefusedOutletsRequestEndsTheWait()
        Using utm As New TestUtm()
            Module1.INN = "7700000000"
            Dim f As New Form4()
            ' The reply id comes from a real request, and the timer is enabled as if that request
            ' had just been sent.
            f.ReplyID_CPP = Module1.CurrentCPP(Module1.LocalHost)
            f.TmrCPP.Enabled = True
            Using answers As New Dialogs()
                TestUtm.Fire(f, "TmrCPP_Tick")
                ' For an unknown INN the tick shows one message containing "не найдены". It then
                ' stops its timer and re-enables Button2.
                Assert.Contains("не найдены", answers.Messages.Single())
            End Using
            Assert.False(f.TmrCPP.Enabled)
            Assert.True(f.Button2.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub AProductByAlcocodeShowsItsProducerFromAReplyAPv2()
        Using utm As New TestUtm()
            Dim code = "0000000000011111111"
            utm.SaveReply(Module1.QueryAPCode(Module1.LocalHost, code), "db\Archived QueryAP\" & code & "-QueryAPCode.xml")
            ' One line in each list file gives the combo box a single entry, at index 0.
            File.WriteAllText(Module1.PathCon("db\Archived QueryAP\QueryApCodeList.txt"), code & vbCrLf)
            File.WriteAllText(Module1.PathCon("db\Archived QueryAP\QueryApCodeName.txt"), "Водка" & vbCrLf)
            Dim f As New Form8()
            TestUtm.Fire(f, "Form8_Load")
            ' Selecting the entry loads that code's archived reply. Columns 6 and 7 hold the
            ' producer's INN and name.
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

            ' A fresh request's answer shows the importer's columns too.
            f.TextBox1.Text = "7800000002"
            ' The click sends a new request for the INN in TextBox1. The timer tick then reads the
            ' answer, while Dialogs closes any message box it shows.
            TestUtm.Fire(f, "Button1_Click")
            Using New Dialogs()
                TestUtm.Fire(f, "tmrost_Tick")
            End Using
            Assert.Equal(2, f.LV.Items.Count)
            ' Every row has as many subitems as the list has columns, so the importer's columns
            ' are filled too.
            Assert.Equal(f.LV.Items(0).SubItems.Count, f.LV.Columns.Count)
        End Using
    End Sub
End Class
