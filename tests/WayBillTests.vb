''' <summary>
''' Incoming waybills: loading them (Form6), the acts on one (Form9, FormDivisive), its repeal, the
''' unprocessed list and the return to the supplier, against the UTM stand-in.
''' </summary>
Public Class WayBillTests
    ''' <summary>
    ''' The path is relative to the working folder; PathCon turns the backslashes into the running
    ''' system's separators.
    ''' </summary>
    Private Shared ReadOnly Folder As String = "db\Archived TTN\"

    ''' <summary>Form6 loads the waybills of /opt/out; the saved file of one by its number.</summary>
    Private Shared Function LoadWayBills(utm As TestUtm) As Form6
        ' One load-timer tick makes Form6 fetch the waybills from the server, save them and list
        ' them.
        Dim f6 As New Form6()
        TestUtm.Fire(f6, "TmrLoadWayBill_Tick")
        Return f6
    End Function

    Private Shared Function SavedFile(number As String) As String
        ' TTN_List.ini maps each waybill number to the name of its saved file under the RSA
        ' folder.
        Return Folder & Module1.RSA & "\" & Module_INI.ReadIni(Folder & Module1.RSA & "\TTN_List.ini", "TTNFileList", number)
    End Function

    ''' <summary>Opens a saved waybill in Form9 as Form6 does.</summary>
    Private Shared Function Open(number As String) As Form9
        ' Form9 reads the waybill named by this global in its load handler, the same way it does
        ' when Form6 opens one.
        Module1.LoadedTTNForAdvancedView = SavedFile(number)
        Dim f9 As New Form9()
        TestUtm.Fire(f9, "Form9_Load")
        Return f9
    End Function

    ''' <summary>
    ''' Fires the act button, then one answer-timer tick to take the reply. Dialogs records every
    ''' message shown meanwhile.
    ''' </summary>
    Private Shared Function Act(f9 As Form9, button As String) As List(Of String)
        Using answers As New Dialogs()
            TestUtm.Fire(f9, button)
            TestUtm.Fire(f9, "TmrAnswer_Tick")
            Return answers.Messages
        End Using
    End Function

    Private Shared Function Transit() As String
        ' Drops the 4-character ".xml" from the saved name, appends -TransitInfo.xml and reads its
        ' Act value, which holds the waybill's outcome.
        Return Module2.GetAtrib_Single(Module1.PathCon(Microsoft.VisualBasic.Left(Module1.LoadedTTNForAdvancedView, Module1.LoadedTTNForAdvancedView.Length - 4) & "-TransitInfo.xml"), "Act")
    End Function

    <Fact>
    Public Sub IncomingWaybillsAreSavedWithTheirRegistrationAndListed()
        Using utm As New TestUtm()
            Dim f6 = LoadWayBills(utm)
            Assert.Equal(2, f6.ListView1.Items.Count)
            Assert.Equal("ВЗ-301", f6.ListView1.Items(0).SubItems(1).Text)
            Assert.Equal("ЗАО Винзавод", f6.ListView1.Items(0).SubItems(4).Text)
            ' Each saved waybill gets a -FormBRegInfo.xml file beside it, and TTN_NumberList.ini
            ' counts 2.
            Assert.True(File.Exists(Module1.PathCon(Microsoft.VisualBasic.Left(SavedFile("ПВ-402"), SavedFile("ПВ-402").Length - 4) & "-FormBRegInfo.xml")))
            Assert.Equal("2", Module_INI.ReadIni(Folder & Module1.RSA & "\TTN_NumberList.ini", "TTNNumberList", "Count"))
            ' A second pass does not save them again.
            TestUtm.Fire(f6, "TmrLoadWayBill_Tick")
            Assert.Equal(2, f6.ListView1.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub EachSavedWaybillKeepsOneRowAndItsOwnFile()
        Using utm As New TestUtm()
            LoadWayBills(utm)
            ' One waybill loses its file and the other gets an unreadable TransitInfo. LoadTTNList
            ' lists only the one whose file exists, and WayBillListFileID's first entry points at
            ' that file.
            File.Delete(Module1.PathCon(SavedFile("ВЗ-301")))
            Dim kept = SavedFile("ПВ-402")
            File.WriteAllText(Module1.PathCon(Microsoft.VisualBasic.Left(kept, kept.Length - 4) & "-TransitInfo.xml"), "не XML")
            Dim f6 As New Form6()
            TestUtm.Call(f6, "LoadTTNList")
            Assert.Equal(1, f6.ListView1.Items.Count)
            Assert.Equal("ПВ-402", f6.ListView1.Items(0).SubItems(1).Text)
            Assert.EndsWith(Path.GetFileName(kept), CType(TestUtm.Field(f6, "WayBillListFileID"), String())(0))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnreachableModuleLeavesTheWaybillListFreeToClose()
        Using utm As New TestUtm()
            ' The load tick cannot reach the module, yet IsWaybillProcessing must end False so the
            ' form can still close.
            Module1.LocalHost = TestUtm.DeadHost()
            Dim f6 = LoadWayBills(utm)
            Assert.False(f6.IsWaybillProcessing)
        End Using
    End Sub

    <Fact>
    Public Sub TheAnswerTimerWaitsWhileItsErrorIsShown()
        Using utm As New TestUtm()
            LoadWayBills(utm)
            Dim f9 = Open("ВЗ-301")
            f9.TmrAnswer.Start()
            Module1.LocalHost = TestUtm.DeadHost()
            Dim ticking As New List(Of Boolean)
            ' The handler records whether the timer ran while the error dialog was up. It must
            ' have been stopped then (a single False) and running again once the dialog closed.
            Using New Dialogs(Function(d)
                                  ticking.Add(f9.TmrAnswer.Enabled)
                                  Return False
                              End Function)
                TestUtm.Fire(f9, "TmrAnswer_Tick")
            End Using
            Assert.Equal({False}, ticking)
            Assert.True(f9.TmrAnswer.Enabled)
            f9.TmrAnswer.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub TheIdentityOfAV4WaybillIsRead()
        Using utm As New TestUtm()
            LoadWayBills(utm)
            Assert.Equal("7a1f0c2e-2222-4c55-9d00-000000000402", ModuleEGAIS.GetWayBill_Id(SavedFile("ПВ-402")))
        End Using
    End Sub

    <Fact>
    Public Sub AcceptingAWaybillPutsItsGoodsOnRegister1()
        Using utm As New TestUtm()
            LoadWayBills(utm)
            Dim f9 = Open("ВЗ-301")
            Assert.Equal(2, f9.LV.Items.Count)
            ' Button1 accepts the waybill: the messages include "подтверждена", TransitInfo reads
            ' "Принята", and the lot's register 1 quantity is 10.
            Dim messages = Act(f9, "Button1_Click")
            Assert.Contains("подтверждена", String.Join(" ", messages))
            Assert.Equal("Принята", Transit())
            Assert.Equal(10D, utm.Egais.Register1.Single(Function(r) r.FormB = "FB-000000030100001").Quantity)
            ' A second act on the same waybill is refused by EGAIS.
            Dim reply = Module1.WayBillAct_v3(Module1.LocalHost, "TTN-0000000301", True)
            ' A second act for the same registration id returns a ticket whose comments say an act
            ' was already sent.
            Assert.StartsWith("Вами уже высылался акт на данную ТТН", TestUtm.Text(utm.Replies(reply)(0), "tc:Comments"))
        End Using
    End Sub

    <Fact>
    Public Sub RejectingAWaybillMarksItRefused()
        Using utm As New TestUtm()
            LoadWayBills(utm)
            Dim f9 = Open("ПВ-402")
            ' Button3 rejects the waybill: TransitInfo reads "Отказана", and register 1 holds no
            ' row for the FormB.
            Act(f9, "Button3_Click")
            Assert.Equal("Отказана", Transit())
            Assert.DoesNotContain(utm.Egais.Register1, Function(r) r.FormB = "FB-000000040200001")
        End Using
    End Sub

    <Fact>
    Public Sub ADivergenceActTakesTheRealQuantities()
        Using utm As New TestUtm()
            LoadWayBills(utm)
            Module1.LoadedTTNForAdvancedView = SavedFile("ВЗ-301")
            Dim fd As New FormDivisive()
            TestUtm.Fire(fd, "FormDivisive_Load")
            ' Sorted by name, the first position is no longer the first row.
            Dim handle = fd.LV.Handle
            TestUtm.Call(fd, "LV_ColumnClick", fd.LV, New ColumnClickEventArgs(1))
            Dim first = fd.LV.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = "1")
            Assert.NotEqual(0, first.Index)
            ' Column 3 holds the real quantity. Typed with a comma, it appears as "6.5" in the act
            ' marked Differences, and register 1 takes 6.5.
            first.SubItems(3).Text = "6,5"
            Dim reply As String = TestUtm.Call(fd, "WayBillAct_Divisive_v3", Module1.LocalHost, "TTN-0000000301")
            Dim act = LoadRequest("request_files\WayBillAct_Divisive_v3.xml")
            Assert.Equal("Differences", TestUtm.Text(act, "wa:IsAccept"))
            Assert.Contains(act.GetElementsByTagName("wa:RealQuantity").Cast(Of XmlNode), Function(n) n.InnerText = "6.5")
            ' The second reply under the act's id is the Confirm ticket.
            Assert.Equal("Confirm", TestUtm.Text(utm.Replies(reply)(1), "tc:OperationName"))
            Assert.Equal(6.5D, utm.Egais.Register1.Single(Function(r) r.FormB = "FB-000000030100001").Quantity)
        End Using
    End Sub

    Private Shared Function LoadRequest(file As String) As XmlDocument
        Dim doc As New XmlDocument
        doc.Load(Module1.PathCon(file))
        Return doc
    End Function

    <Fact>
    Public Sub ARepealedWaybillLeavesRegister1()
        Using utm As New TestUtm()
            LoadWayBills(utm)
            Dim f9 = Open("ВЗ-301")
            Act(f9, "Button1_Click")
            ' The repeal follows the accept on the same waybill. The messages include "отменена",
            ' and the FormB leaves register 1.
            Dim messages = Act(f9, "Button4_Click")
            Assert.Contains("отменена", String.Join(" ", messages))
            ' Takes the reply id of the last ConfirmRepealWB document sent. It checks that one
            ' document under that id has ns:ConfirmRepealWB as the first child of ns:Document.
            Assert.Equal("ns:ConfirmRepealWB", utm.Replies(utm.Egais.Out.Last(Function(d) d.DocType = "ConfirmRepealWB").ReplyId).Select(Function(d) d.GetElementsByTagName("ns:Document")(0).FirstChild.Name).Single(Function(n) n = "ns:ConfirmRepealWB"))
            Assert.DoesNotContain(utm.Egais.Register1, Function(r) r.FormB = "FB-000000030100001")
        End Using
    End Sub

    <Fact>
    Public Sub WaybillsWithoutAnActAreListedAsUnprocessed()
        Using utm As New TestUtm()
            ' Marking the second waybill Accepted leaves only TTN-0000000301 without an act in the
            ' QueryNATTN reply.
            utm.Egais.WayBills(1).State = "Accepted"
            Dim reply = Module1.QueryNATTN(Module1.LocalHost)
            utm.SaveReply(reply, "db\RSA\" & Module1.RSA & "\QueryNATTN.xml")
            Directory.CreateDirectory(Module1.PathCon(Folder & Module1.RSA))
            ' A TTN_List.ini holding one entry for another number is in place before the form
            ' loads.
            Module_INI.WriteIni(Folder & Module1.RSA & "\TTN_List.ini", "TTNFileList", "ВЗ-100", "earlier.xml")
            Dim f12 As New Form12()
            TestUtm.Call(f12, "QNATTN_Load")
            Assert.Equal(1, f12.ListView1.Items.Count)
            Assert.Equal("TTN-0000000301", f12.ListView1.Items(0).SubItems(0).Text)
        End Using
    End Sub
    <Fact>
    Public Sub AReturnToTheSupplierIsRegisteredAndLeavesRegister1()
        Using utm As New TestUtm()
            LoadWayBills(utm)
            ' Accepting first puts 10 on register 1 for the lot that the return then draws from.
            Module1.WayBillAct_v3(Module1.LocalHost, "TTN-0000000301", True)
            Module1.LoadedTTNForAdvancedView = SavedFile("ВЗ-301")
            Dim fv As New FormVozvrat()
            TestUtm.Fire(fv, "FormVozvrat_Load")
            ' A fractional quantity typed in the dialog stays as typed.
            fv.Show()
            ' Column 2 keeps "2,5", the saved TTNv4.xml request carries "2.5", and register 1 ends
            ' at 10 − 2.5 = 7.5.
            RegisterTests.TypeQuantity(fv, fv.LV.Items(0), "2,5")
            Assert.Equal("2,5", fv.LV.Items(0).SubItems(2).Text)
            fv.Hide()
            ' The second row is set to 0, leaving the first row's 2.5 as the quantity checked
            ' below.
            fv.LV.Items(1).SubItems(2).Text = "0"
            ' Cancel in the name prompt sends nothing.
            Dim sent = utm.Egais.Out.Count
            Using New Dialogs(Function(d)
                                  ' The handler clicks the Cancel button of the name prompt.
                                  ' SendTTNFromVosvrat then returns a string starting with
                                  ' "error", and the outgoing count is unchanged.
                                  Dim cancel = d.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.DialogResult = DialogResult.Cancel)
                                  If cancel Is Nothing Then Return False
                                  cancel.PerformClick()
                                  Return True
                              End Function)
                Assert.StartsWith("error", fv.SendTTNFromVosvrat(Module1.LocalHost))
            End Using
            Assert.Equal(sent, utm.Egais.Out.Count)
            Dim reply As String
            Using New Dialogs()
                reply = fv.SendTTNFromVosvrat(Module1.LocalHost)
            End Using
            Dim ticket = utm.Replies(reply).Single()
            ' A registered return gets a ticket whose RegID starts with "TTN-".
            Assert.StartsWith("TTN-", TestUtm.Text(ticket, "tc:RegID"))
            Assert.Equal("2.5", TestUtm.Text(LoadRequest("request_files\TTNv4.xml"), "wb:Quantity"))
            Assert.Equal(7.5D, utm.Egais.Register1.Single(Function(r) r.FormB = "FB-000000030100001").Quantity)
        End Using
    End Sub
    <Fact>
    Public Sub TheResendCooldownEndsOnceTheAwaitedWaybillHasArrived()
        Using utm As New TestUtm()
            utm.Egais.WayBills(1).State = "Accepted"
            utm.SaveReply(Module1.QueryNATTN(Module1.LocalHost), "db\RSA\" & Module1.RSA & "\QueryNATTN.xml")
            ' WaitResendDoc.txt names the awaited waybill and lastrequesttime.txt holds the
            ' current time. The resend cooldown is therefore in force, and the row shows
            ' "Ожидание...".
            Dim wait = Module1.PathCon("db\RSA\" & Module1.RSA & "\WaitResendDoc.txt")
            File.WriteAllText(wait, "TTN-0000000301")
            File.WriteAllText(Path.Combine(Module1.GlobalRSAFolder, "lastrequesttime.txt"), Date.Now.ToString())
            Directory.CreateDirectory(Module1.PathCon(Folder & Module1.RSA))
            Module_INI.WriteIni(Folder & Module1.RSA & "\TTN_List.ini", "TTNFileList", "ВЗ-100", "earlier.xml")
            Dim f12 As New Form12()
            TestUtm.Call(f12, "QNATTN_Load")
            Assert.Equal("Ожидание...", f12.ListView1.Items(0).SubItems(4).Text)
            LoadWayBills(utm)
            ' Once the waybill has been loaded, a timer tick marks the row "Загружена". It also
            ' deletes the wait file and the saved QueryNATTN.xml, which is the same file as the
            ' db\RSA one because GlobalRSAFolder is that folder here.
            TestUtm.Fire(f12, "Timer1_Tick")
            Assert.Equal("Загружена", f12.ListView1.Items(0).SubItems(4).Text)
            Assert.False(File.Exists(wait))
            Assert.False(File.Exists(Path.Combine(Module1.GlobalRSAFolder, "QueryNATTN.xml")))
        End Using
    End Sub
End Class
