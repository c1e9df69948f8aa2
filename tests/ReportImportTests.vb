''' <summary>
''' Imports a sales report from an .xls file into the shop-floor write-off. Form3 is loaded from the
''' saved register 2 reply, and its Button6 opens the file dialog. A Dialogs handler fills that
''' dialog through FileDialog's private fileNameComboBox and openSaveButton fields. The rows land in
''' Form3_1, where they are edited and checked before the priced act is sent. The result is checked
''' against register 2 and the saved request file.
''' </summary>
Public Class ReportImportTests
    <Fact>
    Public Sub ASalesReportFillsTheShopWriteOffFromTheXls()
        Using utm As New TestUtm()
            ' The report's vodka row stands for loose goods here.
            utm.Egais.Products("0000000000011111111").UnitType = "Unpacked"
            utm.SaveReply(Module1.Ostatki_reg2(Module1.LocalHost), "db\" & Module1.RSA & "-ost_reg2.xml")
            Dim f3 As New Form3()
            TestUtm.Call(f3, "LoadOst")
            Dim report = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "sales.xls")
            Using answers As New Dialogs(Function(d)
                                  If d.Text = f3.OpenFileDialog1.Title Then
                                      ' Reflection on FileDialog's non-public instance fields
                                      ' reaches the combo and button of the dialog being shown.
                                      ' Only a dialog whose caption matches OpenFileDialog1's
                                      ' title is answered.
                                      Dim field = Function(name As String) GetType(FileDialog).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f3.OpenFileDialog1)
                                      CType(field("fileNameComboBox"), ComboBox).Text = report
                                      CType(field("openSaveButton"), Button).PerformClick()
                                      Return True
                                  End If
                                  Return False
                              End Function)
                TestUtm.Fire(f3, "Button6_Click")
                ' Exactly one message is expected, containing "не найдены"; the third row's column
                ' 1 then reads "<пусто>".
                Assert.Contains("не найдены", answers.Messages.Single())
            End Using
            Dim rows = ЕГАИС.My.MyProject.Forms.Form3_1.LV.Items.Cast(Of ListViewItem).ToList()
            Assert.Equal(3, rows.Count)
            Assert.Equal("3", rows(0).SubItems(4).Text)
            ' The first row has quantity 3 in column 4, price 85 in column 5 and the alcocode in
            ' column 6.
            Assert.Equal("85", rows(0).SubItems(5).Text)
            Assert.Equal("0000000000044444444", rows(0).SubItems(6).Text)
            Assert.Equal("<пусто>", rows(2).SubItems(1).Text)

            ' The priced act reads a quantity with a decimal point and writes the sum with one.
            rows(0).SubItems(4).Text = "3.0000"
            ' A loose row's double click offers decalitres and keeps the quantity as typed.
            Dim writeOff = ЕГАИС.My.MyProject.Forms.Form3_1
            ' The loose row's dialog offers decalitres, and "1,5" stays as typed in column 4.
            Assert.Equal("декалитры", RegisterTests.TypeQuantity(writeOff, rows(1), "1,5"))
            Assert.Equal("1,5", rows(1).SubItems(4).Text)
            rows(0).Checked = True
            rows(1).Checked = True
            Dim reply As String
            Using New Dialogs()
                reply = writeOff.ActWriteOfShopWithPrice(Module1.LocalHost)
            End Using
            Assert.Equal("Accepted", TestUtm.Text(utm.Replies(reply).Single(), "tc:Conclusion"))
            ' The first row's sum is 3 × 85 = 255, written as ">255<" in the saved priced act.
            Assert.Contains(">255<", File.ReadAllText(Module1.PathCon("request_files\ActWriteOfShopv2_SumSale.xml")))
            Assert.Equal(4.5D, utm.Egais.Register2("0000000000011111111"))
        End Using
    End Sub
End Class
