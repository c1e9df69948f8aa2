Imports System.IO.Compression

''' <summary>
''' The forms that were missing (Form11, Form22, FormMarksInfo) and the OpenOffice/LibreOffice export.
''' </summary>
Public Class FormsTests
    ''' <summary>
    ''' Finds the row whose first column equals the label and returns its second column. First
    ''' throws when no row carries that label, so a missing field fails the test rather than
    ''' comparing against an empty value.
    ''' </summary>
    Private Shared Function Value(lv As ListView, name As String) As String
        Return lv.Items.Cast(Of ListViewItem).First(Function(i) i.Text = name).SubItems(1).Text
    End Function

    <Fact>
    Public Sub TheWaybillCardShowsItsNumberSupplierAndRegistration()
        Using utm As New TestUtm()
            ' The waybill-loading tick runs before the card is built, because the next line reads
            ' the archive's TTN_List.ini to find the file stored for waybill ВЗ-301.
            TestUtm.Fire(New Form6(), "TmrLoadWayBill_Tick")
            ' The card's source is the archive folder for the current RSA, joined with the file
            ' name that TTN_List.ini maps to the key ВЗ-301 in section TTNFileList.
            Module1.LoadedTTNForAdvancedView = "db\Archived TTN\" & Module1.RSA & "\" & Module_INI.ReadIni("db\Archived TTN\" & Module1.RSA & "\TTN_List.ini", "TTNFileList", "ВЗ-301")
            Dim card As New Form11()
            TestUtm.Fire(card, "Form11_Load")
            Assert.Equal("ВЗ-301", Value(card.LV, "Номер"))
            Assert.Equal("ЗАО Винзавод", Value(card.LV, "Поставщик"))
            Assert.Equal("ООО Ромашка", Value(card.LV, "Получатель"))
            Assert.Equal("TTN-0000000301", Value(card.LV, "Регистрационный номер ТТН"))
        End Using
    End Sub

    <Fact>
    Public Sub AnInvalidINNIsRefusedAndAValidOneIsSaved()
        Using utm As New TestUtm()
            Dim change As New Form22()
            Dim innFile = Path.Combine(Module1.GlobalRSAFolder, "INN.txt")
            ' Emptying the file first lets the check below prove that the refused INNs wrote
            ' nothing.
            File.WriteAllText(innFile, "")
            ' This is ten digits yet is refused, and the next value fails on its letters, so
            ' SaveINN checks more than length and digits. The twelve-digit 500100732259 is
            ' accepted and written as the whole file.
            Assert.False(change.SaveINN("7707083894"))
            Assert.False(change.SaveINN("77070838ab"))
            Assert.Equal("", File.ReadAllText(innFile))
            Assert.True(change.SaveINN("500100732259"))
            Assert.Equal("500100732259", File.ReadAllText(innFile))
            ' A successful save also sets the menu form's isINNChange flag.
            Assert.True(ЕГАИС.My.MyProject.Forms.frmMenu.isINNChange)
        End Using
    End Sub

    <Fact>
    Public Sub TheMarkCardShowsTheAlcocodeAndProduct()
        Using utm As New TestUtm()
            ' Both replies are stored at the paths the forms read before FormMarks is loaded.
            utm.SaveReply(Module1.Ostatki(Module1.LocalHost), "db\" & Module1.RSA & "-ost.xml")
            utm.SaveReply(Module1.QueryRestBCode(Module1.LocalHost, "FB-000000022222222"), "db\Archived FormB\" & Module1.RSA & "\FB-000000022222222.xml")
            Module1.FormBForAdvancedView = "FB-000000022222222"
            Dim marks = ЕГАИС.My.MyProject.Forms.FormMarks
            TestUtm.Fire(marks, "FormMarks_Load")
            ' The card reads the selection from this default FormMarks instance, so it is shown
            ' and its second row is selected before the card loads.
            marks.Show()
            marks.LV.Items(1).Selected = True
            Dim card As New FormMarksInfo()
            TestUtm.Fire(card, "FormMarksInfo_Load")
            Assert.Equal(marks.LV.Items(1).SubItems(1).Text, Value(card.LV, "Марка"))
            ' The alcocode must keep all its leading zeros.
            Assert.Equal("0000000000022222222", Value(card.LV, "Алкокод"))
            Assert.Equal("Вино Каберне красное сухое 0,75 л", Value(card.LV, "Наименование"))
        End Using
    End Sub

    <Fact>
    Public Sub AListIsExportedAsAnOdsWithItsHeadersRowsAndLeadingZeros()
        Using utm As New TestUtm()
            utm.SaveReply(Module1.Ostatki(Module1.LocalHost), "db\" & Module1.RSA & "-ost.xml")
            Dim f As New Form2()
            TestUtm.Call(f, "LoadOst")
            Dim ods = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "export.ods")
            f.SaveFreeOffice(ods)
            Dim content As New XmlDocument
            Using zip = ZipFile.OpenRead(ods)
                ' An ODS file is a zip archive whose mimetype entry holds exactly this media type.
                Assert.Equal("application/vnd.oasis.opendocument.spreadsheet", New StreamReader(zip.GetEntry("mimetype").Open()).ReadToEnd())
                content.Load(zip.GetEntry("content.xml").Open())
            End Using
            ' Each table row becomes an array of its cell texts; rows(0) is the header row.
            Dim rows = content.GetElementsByTagName("table:table-row").Cast(Of XmlElement).Select(Function(r) r.GetElementsByTagName("text:p").Cast(Of XmlElement).Select(Function(c) c.InnerText).ToArray()).ToList()
            ' One header row plus one row per list item.
            Assert.Equal(1 + f.LV.Items.Count, rows.Count)
            Assert.Equal("Название", rows(0)(1))
            Assert.Equal(f.LV.Items(0).SubItems(5).Text, rows(1)(5))
            ' Column 5 must stay text with its leading zeros, for example 000000000001… rather
            ' than the number 1.
            Assert.StartsWith("000000000001", rows(1)(5))
        End Using
    End Sub

    <Fact>
    Public Sub NoOfficeVersionIsReportedWhenNoSuiteAnswers()
        Dim path = Environment.GetEnvironmentVariable("PATH")
        Try
            ' With PATH pointing at a folder that does not exist, neither suite can be found, and
            ' both lookups must give an empty string rather than throw.
            Environment.SetEnvironmentVariable("PATH", "/nonexistent")
            Assert.Equal("", FreeOffice.GetLibreOfficeVersion())
            Assert.Equal("", FreeOffice.GetOpenOfficeVersion())
        Finally
            ' PATH is restored in Finally so that a failed assertion does not leave later tests
            ' without it.
            Environment.SetEnvironmentVariable("PATH", path)
        End Try
    End Sub
End Class
