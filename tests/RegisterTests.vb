''' <summary>
''' Registers 1, 2 and 3 through the program's own forms against the UTM stand-in.
''' </summary>
Public Class RegisterTests
    ''' <summary>
    ''' Finds the first row whose cell in the given column holds the text. LINQ's First throws
    ''' InvalidOperationException when nothing matches, so a missing lot fails the test here rather
    ''' than at a later assertion.
    ''' </summary>
    Private Shared Function Row(lv As ListView, column As Integer, text As String) As ListViewItem
        Return lv.Items.Cast(Of ListViewItem).First(Function(i) i.SubItems(column).Text = text)
    End Function

    ''' <summary>
    ''' Sends the register 1 stock request and writes its single reply to db\&lt;RSA&gt;-ost.xml,
    ''' where the form's timer would put it. It then runs the private LoadOst, so the list fills
    ''' from that file without waiting for a tick.
    ''' </summary>
    Private Shared Function LoadRegister1(utm As TestUtm) As Form2
        utm.SaveReply(Module1.Ostatki(Module1.LocalHost), "db\" & Module1.RSA & "-ost.xml")
        Dim f As New Form2()
        TestUtm.Call(f, "LoadOst")
        Return f
    End Function

    ''' <summary>
    ''' Works like LoadRegister1 for register 2, using the reg2 request and the -ost_reg2.xml file
    ''' that Form3 reads.
    ''' </summary>
    Private Shared Function LoadRegister2(utm As TestUtm) As Form3
        utm.SaveReply(Module1.Ostatki_reg2(Module1.LocalHost), "db\" & Module1.RSA & "-ost_reg2.xml")
        Dim f As New Form3()
        TestUtm.Call(f, "LoadOst")
        Return f
    End Function

    <Fact>
    Public Sub Register1StockIsRequestedListedAndKept()
        Using utm As New TestUtm()
            Dim f = LoadRegister1(utm)
            Assert.Equal(4, f.LV.Items.Count)
            ' In register 1 lists, column 7 holds the FormB, column 4 the quantity and column 9
            ' the producer.
            Assert.Equal("20", Row(f.LV, 7, "FB-000000011111111").SubItems(4).Text)
            Assert.Equal("ЗАО Винзавод", Row(f.LV, 7, "FB-000000022222222").SubItems(9).Text)
        End Using
    End Sub

    <Fact>
    Public Sub CheckedLotsMoveToTheShopFloorAndMarkedLotsAreRefused()
        Using utm As New TestUtm()
            Dim f = LoadRegister1(utm)
            Dim lot = Row(f.LV, 7, "FB-000000011111111")
            ' The lot is listed with 20 and 5 is typed, so To2 moves 5. Register 1 keeps 20 − 5 =
            ' 15, and the alcocode's register 2 balance reads 11 afterwards.
            lot.SubItems(4).Text = "5"
            lot.Checked = True
            Dim reply = f.To2(Module1.LocalHost)
            Assert.Equal("Accepted", TestUtm.Text(utm.Replies(reply).Single(), "tc:Conclusion"))
            Assert.Equal(11D, utm.Egais.Register2("0000000000011111111"))
            Assert.Equal(15D, utm.Egais.Register1.First(Function(r) r.FormB = "FB-000000011111111").Quantity)

            ' Unchecking the first lot makes the second request carry only the second FormB. The
            ' rejected ticket's comments parse back to exactly that one FormB.
            lot.Checked = False
            Row(f.LV, 7, "FB-000000022222222").Checked = True
            reply = f.To2(Module1.LocalHost)
            Dim ticket = utm.Replies(reply).Single()
            Assert.Equal("Rejected", TestUtm.Text(ticket, "tc:Conclusion"))
            Assert.Equal({"FB-000000022222222"}, f.getArrayForbiddenToTransferFormB(TestUtm.Text(ticket, "tc:Comments")))
        End Using
    End Sub

    <Fact>
    Public Sub ABalanceReplyInTheNewerFormatFillsTheRegistrationAndProducerColumns()
        Using utm As New TestUtm()
            Dim f As New Form2()
            ' Setting the reply id directly and firing the timer makes tmrost_Tick fetch and read
            ' the reply itself instead of a saved file.
            f.ReplyID_OSTATKI = Module1.Ostatki(Module1.LocalHost)
            Dim reply = utm.Egais.Out.Single(Function(d) d.ReplyId = f.ReplyID_OSTATKI)
            ' Renames the registration-id tags to their F1/F2 forms and wraps the producer in a UL
            ' element, so the same reply reads in the newer layout. Column 6 must still get the
            ' lot's FormA and column 9 the producer.
            reply.Xml = reply.Xml.Replace("rst:InformARegId", "rst:InformF1RegId").Replace("rst:InformBRegId", "rst:InformF2RegId").
                Replace("<pref:Producer>", "<pref:Producer><oref:UL>").Replace("</pref:Producer>", "</oref:UL></pref:Producer>")
            TestUtm.Fire(f, "tmrost_Tick")
            Dim lot = Row(f.LV, 7, "FB-000000022222222")
            Assert.Equal(utm.Egais.Register1.First(Function(r) r.FormB = "FB-000000022222222").FormA, lot.SubItems(6).Text)
            Assert.Equal("ЗАО Винзавод", lot.SubItems(9).Text)
        End Using
    End Sub

    <Fact>
    Public Sub ATransferTheModuleNeverReceivedLeavesNothingToWaitFor()
        Using utm As New TestUtm()
            Dim f = LoadRegister1(utm)
            Row(f.LV, 7, "FB-000000011111111").Checked = True
            ' DeadHost is a loopback port that was free a moment earlier, so the transfer cannot
            ' connect. Afterwards no WaitTo.txt may remain and Button4 must be enabled again.
            Module1.LocalHost = TestUtm.DeadHost()
            Using New Dialogs()
                TestUtm.Fire(f, "Button4_Click")
            End Using
            Assert.False(File.Exists(Path.Combine(Module1.GlobalRSAFolder, "WaitTo.txt")))
            Assert.True(f.Button4.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Register2IsListedAndWrittenOffFromTheShopFloor()
        Using utm As New TestUtm()
            Dim f3 = LoadRegister2(utm)
            Assert.Equal(2, f3.LV.Items.Count)
            ' In register 2 lists the alcocode sits in column 5.
            Row(f3.LV, 5, "0000000000044444444").Checked = True
            TestUtm.Fire(f3, "Button1_Click")
            ' Button1_Click fills the default instance of Form3_1 with the checked rows, so the
            ' test reaches that form through My.Forms.
            Dim writeOff = ЕГАИС.My.MyProject.Forms.Form3_1
            Assert.Equal(1, writeOff.LV.Items.Count)
            ' The 4 typed here is written off, and the alcocode's register 2 balance reads 6
            ' afterwards.
            writeOff.LV.Items(0).SubItems(4).Text = "4"
            writeOff.LV.Items(0).Checked = True
            Dim reply = writeOff.ActWriteOfShop(Module1.LocalHost)
            Assert.Equal("Accepted", TestUtm.Text(utm.Replies(reply).Single(), "tc:Conclusion"))
            Assert.Equal(6D, utm.Egais.Register2("0000000000044444444"))
        End Using
    End Sub

    <Fact>
    Public Sub TheMarksOfAFormBAreRequestedShownAndWrittenOff()
        Using utm As New TestUtm()
            ' QueryRestBCode returns the reply id, and the saved reply lists three ce:amc marks.
            ' FormMarks later reads the same file through the FormB set in FormBForAdvancedView.
            Dim reply = Module1.QueryRestBCode(Module1.LocalHost, "FB-000000022222222")
            Dim marks = utm.SaveReply(reply, "db\Archived FormB\" & Module1.RSA & "\FB-000000022222222.xml")
            Assert.Equal(3, marks.GetElementsByTagName("ce:amc").Count)

            Module1.FormBForAdvancedView = "FB-000000022222222"
            Dim shown = ЕГАИС.My.MyProject.Forms.FormMarks
            TestUtm.Fire(shown, "FormMarks_Load")
            Assert.Equal(3, shown.LV.Items.Count)

            Dim writeOff = ЕГАИС.My.MyProject.Forms.FormWriteOff
            TestUtm.Fire(writeOff, "FormWriteOff_Load")
            ' Enter on a mark edits nothing: the list has no quantity column.
            writeOff.LV.Items(0).Selected = True
            TestUtm.Call(writeOff, "LV_KeyDown", writeOff.LV, New KeyEventArgs(Keys.Enter))
            writeOff.LV.Items(0).Checked = True
            ' Only the first mark is checked, so one mark is written off. The lot's quantity reads
            ' 2, and the mark shown in column 1 of the first row is gone from its marks.
            reply = writeOff.ActWriteOff(Module1.LocalHost)
            Assert.Equal("Accepted", TestUtm.Text(utm.Replies(reply).Single(), "tc:Conclusion"))
            Dim lot = utm.Egais.Register1.First(Function(r) r.FormB = "FB-000000022222222")
            Assert.Equal(2D, lot.Quantity)
            Assert.DoesNotContain(shown.LV.Items(0).SubItems(1).Text, lot.Marks)

            ' A saved answer that lists no marks opens an empty list.
            File.WriteAllText(Module1.PathCon("db\Archived FormB\" & Module1.RSA & "\FB-000000099999999.xml"), "<Documents><Document><ReplyRestBCode/></Document></Documents>")
            Module1.FormBForAdvancedView = "FB-000000099999999"
            ' A new instance, not the default one, so the earlier FormMarks list does not carry
            ' over.
            Dim empty As New FormMarks()
            TestUtm.Fire(empty, "FormMarks_Load")
            Assert.Equal(0, empty.LV.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AStockReplyWaitingAtLoadReplacesTheListedRowsAndEndsTheWait()
        Using utm As New TestUtm()
            ' Both the saved reply and WaitOstatki.txt exist before load, so FormRegister3_Load
            ' finds a pending wait. It lists the 4 rows, and Button2 no longer offers to cancel
            ' and request anew.
            utm.SaveReply(Module1.Ostatki(Module1.LocalHost), "db\" & Module1.RSA & "-ost.xml")
            File.WriteAllText(Path.Combine(Module1.GlobalRSAFolder, "WaitOstatki.txt"), Module1.Ostatki(Module1.LocalHost))
            Dim f As New FormRegister3()
            Using New Dialogs()
                TestUtm.Fire(f, "FormRegister3_Load")
            End Using
            Assert.Equal(4, f.LV.Items.Count)
            Assert.DoesNotContain(Module1.strCancelAndNewRequest, f.Button2.Text)
        End Using
    End Sub

    <Fact>
    Public Sub AnAutomaticMarksReplyIsTakenWhenItComesAfterItsWindow()
        Using utm As New TestUtm()
            utm.SaveReply(Module1.Ostatki(Module1.LocalHost), "db\" & Module1.RSA & "-ost.xml")
            ' The automated wait file holds the reply id of a marks request already answered.
            ' After SetListAllFormB and AutoRequest the file must be gone, meaning the reply was
            ' taken.
            Dim wait = Path.Combine(Module1.GlobalRSAFolder, "WaitRestBCode_AUTOMATED.txt")
            File.WriteAllText(wait, Module1.QueryRestBCode(Module1.LocalHost, "FB-000000022222222"))
            Dim f As New FormRegister3()
            TestUtm.Fire(f, "FormRegister3_Load")
            TestUtm.Call(f, "SetListAllFormB")
            TestUtm.Call(f, "AutoRequest")
            Assert.False(File.Exists(wait))
        End Using
    End Sub
    ''' <summary>
    ''' Double-clicks a row of a shown form and answers the quantity dialog (Form1) with a typed
    ''' value and OK; returns the unit the dialog offered.
    ''' </summary>
    Friend Shared Function TypeQuantity(f As Form, row As ListViewItem, value As String, Optional enter As Boolean = False) As String
        ' Stays Nothing when no Form1 dialog appears, so a caller can tell the dialog never
        ' opened.
        Dim unit As String = Nothing
        ' A fresh dialog, as on the first edit after the program starts.
        ЕГАИС.My.MyProject.Forms.Form1 = Nothing
        ' The row is selected first, since the key and double-click paths act on the selected row.
        row.Selected = True
        ' The handler answers only Form1. It records the unit shown (the ComboBox text when
        ' visible, else "шт"), types the value and presses OK. Returning False leaves any other
        ' dialog to Dialogs.
        Using New Dialogs(Function(d)
                              Dim q = TryCast(d, Form1)
                              If q Is Nothing Then Return False
                              unit = If(q.ComboBox1.Visible, q.ComboBox1.Text, "шт")
                              q.TextBox1.Text = value
                              q.Button1.PerformClick()
                              Return True
                          End Function)
            ' enter chooses the LV_KeyDown path; otherwise a left double click with a click count
            ' of 2 is raised. The sender is Nothing in both cases.
            If enter Then
                TestUtm.Call(f, "LV_KeyDown", Nothing, New KeyEventArgs(Keys.Enter))
            Else
                TestUtm.Call(f, "LV_MouseDoubleClick", Nothing, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))
            End If
        End Using
        Return unit
    End Function

    ''' <summary>
    ''' Saves the register 2 reply first, then clears Form3_2's default instance so a fresh
    ''' charge-on form is built. It fills the add form and presses its Button1; CheckBox1 switches
    ''' between one alcocode and several, one per line.
    ''' </summary>
    Private Shared Function AddAlcocodes(utm As TestUtm, text As String, several As Boolean) As Form3_2
        utm.SaveReply(Module1.Ostatki_reg2(Module1.LocalHost), "db\" & Module1.RSA & "-ost_reg2.xml")
        ЕГАИС.My.MyProject.Forms.Form3_2 = Nothing
        Dim add = ЕГАИС.My.MyProject.Forms.FormAddAlcocodeToLV
        add.CheckBox1.Checked = several
        add.TextBox1.Text = text
        TestUtm.Fire(add, "Button1_Click")
        Return ЕГАИС.My.MyProject.Forms.Form3_2
    End Function

    <Fact>
    Public Sub AlcocodesAddedToTheChargeOnActGoOnTheShopFloor()
        Using utm As New TestUtm()
            Dim chargeOn = AddAlcocodes(utm, "0000000000011111111", False)
            ' Single confirms exactly one row was added; column 5 holds the alcocode.
            Assert.Equal("0000000000011111111", chargeOn.LV.Items.Cast(Of ListViewItem).Single().SubItems(5).Text)
            chargeOn.Show()
            ' A packaged product offers no unit combo, so the dialog reports "шт". The typed 5
            ' comes back with four decimals as "5.0000".
            Assert.Equal("шт", TypeQuantity(chargeOn, chargeOn.LV.Items(0), "5"))
            Assert.Equal("5.0000", chargeOn.LV.Items(0).SubItems(4).Text)
            ' The dialog leaves the form that opened it usable.
            Assert.True(chargeOn.Enabled)
            chargeOn.Hide()
            Dim reply = chargeOn.ActWriteOnShop(Module1.LocalHost)
            Assert.Equal("Accepted", TestUtm.Text(utm.Replies(reply).Single(), "tc:Conclusion"))
            Assert.Equal(11D, utm.Egais.Register2("0000000000011111111"))
        End Using
    End Sub

    <Fact>
    Public Sub SeveralAlcocodesOnePerLineGiveOneRowEach()
        Using utm As New TestUtm()
            ' Mixed LF and CRLF line ends plus a trailing break still give two rows and no empty
            ' one.
            Dim chargeOn = AddAlcocodes(utm, "0000000000011111111" & vbLf & "0000000000044444444" & vbCrLf, True)
            Assert.Equal({"0000000000011111111", "0000000000044444444"}, chargeOn.LV.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(5).Text))
        End Using
    End Sub

    <Fact>
    Public Sub LooseGoodsAreWrittenOffInDecalitresAsTypedAndForm3KeepsItsStock()
        Using utm As New TestUtm()
            ' Register 2 starts at 12.5 for the loose product, so writing off 2.5 leaves 12.5 −
            ' 2.5 = 10.
            utm.Egais.Register2("0000000000033333333") = 12.5D
            Dim f3 = LoadRegister2(utm)
            Dim stock = Row(f3.LV, 5, "0000000000033333333")
            Dim stockQuantity = stock.SubItems(4).Text
            stock.Checked = True
            TestUtm.Fire(f3, "Button1_Click")
            Dim writeOff = ЕГАИС.My.MyProject.Forms.Form3_1
            Dim row1 = Row(writeOff.LV, 5, "0000000000033333333")
            ' For a loose product the dialog offers decalitres. The comma form "2,5" stays in the
            ' cell as typed, while the saved act file carries ">2.5<".
            Assert.Equal("декалитры", TypeQuantity(writeOff, row1, "2,5", enter:=True))
            Assert.Equal("2,5", row1.SubItems(4).Text)
            ' Form3_1 gets copies of the cells, so Form3's row still reads its stock.
            Assert.Equal(stockQuantity, stock.SubItems(4).Text)
            ' The act carries the quantity with a decimal point.
            row1.Checked = True
            Assert.Equal("Accepted", TestUtm.Text(utm.Replies(writeOff.ActWriteOfShop(Module1.LocalHost)).Single(), "tc:Conclusion"))
            Assert.Equal(10D, utm.Egais.Register2("0000000000033333333"))
            Assert.Contains(">2.5<", File.ReadAllText(Module1.PathCon("request_files\ActWriteOfShopv2.xml")))
            writeOff.Hide()
        End Using
    End Sub

    <Fact>
    Public Sub TheQuantityDialogRefusesANonNumberInLitresAndGivesBackTheValueItGot()
        ' The dialog runs on its own here, with no TestUtm server.
        Dim q As New Form1()
        q.Measure = "литры"
        q.TextBox1.Text = "2,5"
        ' In litres the load turns "2,5" into "25". "1,,2" is then refused on Enter (AcceptValue
        ' False), and closing puts back "2,5", the value the dialog received.
        TestUtm.Fire(q, "Form1_Load")
        Assert.Equal("25", q.TextBox1.Text)
        q.TextBox1.Text = "1,,2"
        TestUtm.Call(q, "TextBox1_KeyDown", q.TextBox1, New KeyEventArgs(Keys.Enter))
        Assert.False(q.AcceptValue)
        TestUtm.Call(q, "Form1_Closing", q, New ComponentModel.CancelEventArgs())
        Assert.Equal("2,5", q.TextBox1.Text)
    End Sub
End Class
