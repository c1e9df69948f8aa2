''' <summary>
''' The Windows pieces under Mono: INI files through the kernel32 declarations, and the request
''' templates filled by the builders and posted through curl.exe.
''' </summary>
Public Class PlumbingTests
    <Fact>
    Public Sub IniValuesRoundTripThroughTheProfileCalls()
        ' A unique file name keeps repeated or parallel runs from sharing one INI file.
        Dim ini = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "test-" & Guid.NewGuid().ToString("N") & ".ini")
        Module_INI.WriteIni(ini, "UTM", "Count", "1")
        Module_INI.WriteIni(ini, "UTM", "1", "http://localhost:8080")
        Module_INI.WriteIni(ini, "Settings", "QuickAccept", "True")
        ' These names differ only in case from UTM/Count. The reads below show they reach the same
        ' entry: Count reads back as 2, Utm finds key 1, and the file holds a single [UTM] header.
        Module_INI.WriteIni(ini, "utm", "count", "2")
        Assert.Equal("2", Module_INI.ReadIni(ini, "UTM", "Count"))
        Assert.Equal("http://localhost:8080", Module_INI.ReadIni(ini, "Utm", "1"))
        Assert.Equal("True", Module_INI.ReadIni(ini, "Settings", "QuickAccept"))
        ' A key that was never written reads back as Nothing, not as an empty string.
        Assert.Null(Module_INI.ReadIni(ini, "UTM", "2"))
        Assert.Equal(1, File.ReadAllLines(ini).Count(Function(l) l.StartsWith("[UTM]", StringComparison.OrdinalIgnoreCase)))
        File.Delete(ini)
    End Sub

    ''' <summary>
    ''' Checks a request file that a builder has just written. It must parse as XML, keep no #NAME#
    ''' placeholder, and contain every expected value.
    ''' </summary>
    Private Shared Sub AssertFilled(file As String, ParamArray values As String())
        Dim text = IO.File.ReadAllText(Module1.PathCon(file))
        Dim doc As New XmlDocument
        ' Only the parse uses the BOM-trimmed text; the placeholder and value checks run on the
        ' raw text.
        doc.LoadXml(text.TrimStart(ChrW(&HFEFF)))
        Assert.DoesNotMatch("#[A-Z_]+#", text)
        For Each v In values
            Assert.Contains(v, text)
        Next
    End Sub

    <Fact>
    Public Sub TheQueryBuildersFillTheirTemplates()
        Using utm As New TestUtm()
            ' Each builder call is followed at once by a check of the file it fills. 030000111222
            ' is expected in every request built for this organisation.
            Module1.QueryAP(Module1.LocalHost, "5000000000")
            AssertFilled("request_files\QueryAPSingle.xml", "030000111222", "5000000000")
            Module1.QueryAPCode(Module1.LocalHost, "0000000000011111111")
            AssertFilled("request_files\QueryAPCode.xml", "0000000000011111111")
            Module1.CurrentCPP(Module1.LocalHost)
            AssertFilled("request_files\CurrentCPP_v2.xml", "7707083893")
            Module1.QueryNATTN(Module1.LocalHost)
            AssertFilled("request_files\QueryNATTN.xml", "<qp:Value>030000111222</qp:Value>")
            Module1.ResendTTN(Module1.LocalHost, "TTN-0000000301")
            AssertFilled("request_files\QueryResendDoc.xml", "TTN-0000000301")
            Module1.Ostatki(Module1.LocalHost)
            AssertFilled("request_files\QueryParameters.xml", "030000111222")
            Module1.Ostatki_reg2(Module1.LocalHost)
            AssertFilled("request_files\QueryRestsShop.xml", "030000111222")
            Module1.QueryRestBCode(Module1.LocalHost, "FB-000000022222222")
            AssertFilled("request_files\QueryRestBCode.xml", "FB-000000022222222")
        End Using
    End Sub

    <Fact>
    Public Sub TheWaybillActBuildersFillTheirTemplates()
        Using utm As New TestUtm()
            Module1.WayBillAct_v3(Module1.LocalHost, "TTN-0000000301", True)
            ' Act numbers count up across calls (1, then 2), so the counter is kept between
            ' builders. True gives Accepted and False gives Rejected.
            AssertFilled("request_files\WayBillAct_v3.xml", "TTN-0000000301", "<wa:IsAccept>Accepted</wa:IsAccept>", "<wa:ACTNUMBER>1</wa:ACTNUMBER>", Module2.GetDateTire())
            Module1.WayBillAct_v4(Module1.LocalHost, "TTN-0000000402", False)
            AssertFilled("request_files\WayBillAct_v4.xml", "TTN-0000000402", "<wa:IsAccept>Rejected</wa:IsAccept>", "<wa:ACTNUMBER>2</wa:ACTNUMBER>", "NotChange")
            Module1.RequestRepealWB(Module1.LocalHost, "TTN-0000000301")
            ' The repeal request's date is followed by T, so it is written as a date-time.
            AssertFilled("request_files\RequestRepealWB.xml", "TTN-0000000301", "<qp:RequestNumber>1</qp:RequestNumber>", Module2.GetDateTire() & "T")
        End Using
    End Sub

    <Fact>
    Public Sub AProgramThatWritesMuchToItsErrorStreamStillEnds()
        ' The command writes 300000 bytes to stderr before it prints done to stdout. RunProg must
        ' drain stderr while it waits; otherwise the child blocks on a full pipe and the 30-second
        ' wait fails.
        Dim run = Threading.Tasks.Task.Run(Function() Module2.RunProg("sh", "-c ""head -c 300000 /dev/zero | tr '\0' x >&2; echo done"""))
        Assert.True(run.Wait(30000))
        Assert.Equal("done", run.Result.Trim())
    End Sub

    <Fact>
    Public Sub AnUploadedDocumentIsAFormFieldAndItsAnswerIsShown()
        Using utm As New TestUtm()
            Module1.QueryAPCode(Module1.LocalHost, "0000000000011111111")
            Dim sent = utm.Egais.Out.Count
            Using answers As New Dialogs()
                Module2.PostXML(Module1.LocalHost & "/opt/in/QueryAP_v2", Module1.PathCon("request_files\QueryAPCode.xml"))
                ' Exactly one message box appears, and it shows the module's reply containing
                ' <url>.
                Assert.Contains("<url>", answers.Messages.Single())
            End Using
            Assert.Equal(sent + 1, utm.Egais.Out.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ADocumentTheModuleRefusesComesBackAsAnError()
        Using utm As New TestUtm()
            Module1.RSA = "030000999999"
            Assert.StartsWith("error: ", Module1.QueryAPCode(Module1.LocalHost, "0000000000011111111"))
            Assert.StartsWith("error: ", Module1.Ostatki(Module1.LocalHost))
        End Using
    End Sub
End Class
