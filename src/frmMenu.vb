' Shows a start menu that reads Config.ini, checks that the module at LocalHost answers, and fills
' its labels with RSA, INN, the company name and an address taken from a cached db\<INN>-cpp.xml
' file. When a WaitChange-<RSA>.txt file exists and the program is online, the stored reply id
' goes into WaitAnswerGUIDv2 and TmrAnswer starts polling LocalHost/opt/out until a url element
' carries that id as its replyId. The timer then shows the collected ticket comments, deletes the
' wait file and restores Button8. ChangeVersion3 builds an InfoVersionTTN document for the current
' RSA, hands it to RequestUTM and returns the url from the reply. Most buttons show another form
' and hide this one.
Imports System.Xml
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO

Public Class frmMenu
    ''' <summary>
    ''' Reply id read from WaitChange-&lt;RSA&gt;.txt at load. TmrAnswer_Tick compares it with each
    ''' replyId attribute and clears it once a match is found.
    ''' </summary>
    Public WaitAnswerGUIDv2 As String
    Public WaitDotsStep As Integer = 0
    ''' <summary>
    ''' When True, an offline load rereads INN from INN.txt even though INN already has a value.
    ''' </summary>
    Public isINNChange As Boolean = False
    Public Sub Menu_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Button8.Visible = False

        Text = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()

        ' Settings are applied only when Config.ini exists and the value read is not empty.
        ' Otherwise QuickAccept and IsLogWrite keep their current values.
        If FileIO.FileSystem.FileExists(PathCon(Application.StartupPath & "\Config.ini")) Then
            Dim IsLog As String = ReadIni(PathCon(Application.StartupPath & "\Config.ini"), "Settings", "Logging")
            Dim qca As String = ReadIni(PathCon(Application.StartupPath & "\Config.ini"), "Settings", "QuickAccept")
            If qca <> "" Then
                Try
                    ' CType from String to Boolean accepts "True" or "False" in any case, and
                    ' numeric text such as "1" (True) or "0" (False). Any other text throws, and
                    ' QuickAccept falls back to False.
                    QuickAccept = CType(qca, Boolean)
                Catch ex As Exception
                    QuickAccept = False
                End Try

            End If

            If IsLog <> "" Then
                Try
                    ' A Logging value that cannot be converted leaves IsLogWrite unchanged,
                    ' because the exception is swallowed.
                    ErrorLog.IsLogWrite = CType(IsLog, Boolean)
                Catch ex As Exception

                End Try
            End If
        End If

        ' The inner Catch logs everything raised from here on. The outer handler with the address
        ' prompt runs when the module cannot be reached at load, or if ErrorLogWrite itself throws.
        Try
            If OfflineMode = False Then

                Dim wc = New System.Net.WebClient
                ' The page at LocalHost is downloaded and the text between its title tags is
                ' taken, so "<title> X </title>" gives "X". A failed download throws into the
                ' outer handler, which offers another address. The form is made visible here only
                ' when that title differs from the fixed text.
                If Regex.Match(wc.DownloadString(LocalHost), "\<title\b[^>]*\>\s*(?<Title>[\s\S]*?)\</title\>", RegexOptions.IgnoreCase).Groups("Title").Value <> "УТМ" Then
                    Me.Visible = True
                    Me.Show()
                End If
                wc.Dispose()

                ' Label4 is filled from UTM_ver only after Init has run.
                Init()
                Label4.Text = UTM_ver
                If FileIO.FileSystem.DirectoryExists(GlobalRSAFolder) = False Then
                    FileIO.FileSystem.CreateDirectory(GlobalRSAFolder)
                End If

            Else
                ErrorLog.LogInit()

                ' INN becomes the whole text of INN.txt as stored, including any trailing line
                ' break.
                If INN = "" Or isINNChange Then
                    If FileIO.FileSystem.FileExists(PathCon(GlobalRSAFolder & "\INN.txt")) Then
                        INN = FileIO.FileSystem.ReadAllText(PathCon(GlobalRSAFolder & "\INN.txt"))
                    End If
                End If
            End If

            Try

                Label5.Text = RSA
                ' In Visual Basic a String compared with Nothing treats Nothing as empty, so an
                ' empty INN also shows the link text instead of a number.
                If INN = Nothing Then

                    Label6.Text = "Сменить ИНН"

                Else

                    Label6.Text = INN

                End If

                ' The name read from LocalHost can be replaced below by a FullName found in the
                ' cpp file.
                Label8.Text = GetCompanyName(LocalHost)

                If FileIO.FileSystem.DirectoryExists(PathCon("db\Archived QueryAP")) = False Then
                    FileIO.FileSystem.CreateDirectory(PathCon("db\Archived QueryAP"))
                End If

                If FileIO.FileSystem.DirectoryExists(PathCon(GlobalRSAFolder)) = False Then
                    FileIO.FileSystem.CreateDirectory(PathCon(GlobalRSAFolder))
                End If

                ' The file name is built from INN, so an empty INN looks for db\-cpp.xml. The walk
                ' goes Clients element, then item, then client, then the client's child elements.
                If FileIO.FileSystem.FileExists(PathCon("db\" & INN & "-cpp.xml")) = True Then
                    Dim XmlDocument = New XmlDocument()
                    XmlDocument.Load(PathCon("db\" & INN & "-cpp.xml"))

                    Dim Clients As XmlNodeList = XmlDocument.GetElementsByTagName("rc:Clients")

                    For Each NodeCli As XmlNode In Clients
                        For Each NodeClientItem As XmlElement In NodeCli
                            For Each NodeClient As XmlElement In NodeClientItem
                                For Each NodeValidRSA As XmlElement In NodeClient
                                    If NodeValidRSA.ChildNodes.Count Then
                                        ' A child element whose first child's text equals RSA
                                        ' marks the matching entry. Its first address description
                                        ' goes to Label7 with a tooltip, and its FullName goes to
                                        ' Label8.
                                        If NodeValidRSA.FirstChild.InnerText = RSA Then
                                            For Each oref_address As XmlElement In NodeValidRSA
                                                If oref_address.Name = "oref:address" Or oref_address.Name = "oref2:address" Then
                                                    For Each oref_description As XmlElement In oref_address
                                                        If oref_description.Name = "oref:description" Or oref_description.Name = "oref2:description" Then
                                                            Label7.Text = oref_description.InnerText
                                                            Dim ToolTip1 As New ToolTip()
                                                            ToolTip1.SetToolTip(Label7, Label7.Text)
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                                If oref_address.Name = "oref:FullName" Or oref_address.Name = "oref2:FullName" Then
                                                    Label8.Text = oref_address.InnerText
                                                End If
                                            Next oref_address
                                        End If
                                    End If


                                    ' This second pass is late-bound through Object. It matches
                                    ' children whose whole inner text equals RSA and then looks at
                                    ' their address descriptions in the same way.
                                    For Each NodeOref As Object In NodeValidRSA
                                        If NodeOref.InnerText = RSA Then
                                            For Each addr In NodeOref
                                                If addr.ParentNode.Name = "oref:address" Or addr.ParentNode.Name = "oref2:address" Then
                                                    For Each descr In addr
                                                        If descr.Name = "oref:description" Or descr.Name = "oref2:description" Then
                                                            Label7.Text = descr.InnerText
                                                            Dim ToolTip1 As New ToolTip()
                                                            ToolTip1.SetToolTip(Label7, Label7.Text)
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next

                                Next NodeValidRSA

                                ' Only the first client element under each item is examined before
                                ' moving to the next item.
                                Exit For
                            Next NodeClient
                        Next NodeClientItem
                    Next NodeCli

                End If

                ' Waiting for a reply resumes only online. The file's whole text becomes the reply
                ' id that the timer looks for.
                If FileIO.FileSystem.FileExists(PathCon(GlobalRSAFolder & "\WaitChange-" & RSA & ".txt")) AndAlso OfflineMode = False Then

                    WaitAnswerGUIDv2 = FileIO.FileSystem.ReadAllText(PathCon(GlobalRSAFolder & "\WaitChange-" & RSA & ".txt"))
                    Me.TmrAnswer.Enabled = True
                    TmrAnswer.Start()
                    Button8.Text = "...Ожидание ответа перехода на документооборот v3..."

                End If

            Catch ex As Exception
                ErrorLogWrite(ex)

            End Try

        Catch ex As Exception

            MsgBox(ex.Message & vbNewLine & vbNewLine & "Устраните проблему и повторите попытку", MsgBoxStyle.Information, "Ошибка соединения с УТМ")
            If MsgBox("Указать другой адрес?", MsgBoxStyle.YesNo, "Ошибка соединения с УТМ") = MsgBoxResult.Yes Then

                Me.Hide()
                Me.Visible = False
                FrmIPSelect.Show()
            Else
                End
            End If

        End Try

    End Sub


    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        Form2.Show()
        Me.Hide()
    End Sub


    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        Form3.Show()
        Me.Hide()
    End Sub

    Private Sub Button3_Click(sender As System.Object, e As System.EventArgs) Handles Button3.Click

        Form4.Show()
        Me.Hide()
    End Sub

    Private Sub Button4_Click(sender As System.Object, e As System.EventArgs) Handles Button4.Click

        Form8.Show()
        Me.Hide()
    End Sub

    Private Sub Button5_Click(sender As System.Object, e As System.EventArgs) Handles Button5.Click

        Form6.Show()
        Me.Hide()
    End Sub

    Private Sub Button6_Click(sender As System.Object, e As System.EventArgs) Handles Button6.Click

        Form7.Show()
        Me.Hide()

    End Sub

    Private Sub Button7_Click(sender As System.Object, e As System.EventArgs)


    End Sub

    Private Sub Label6_LinkClicked(sender As Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles Label6.LinkClicked

        ' Form22 is shown owned by this form, or brought to the front when it is already open. Its
        ' text box is filled only after Show, so it holds the current INN.
        If Form22.Visible Then Form22.Activate() Else Form22.Show(Me)
        Form22.TextBox1.Text = INN

    End Sub

    Private Sub TmrAnswer_Tick(sender As System.Object, e As System.EventArgs) Handles TmrAnswer.Tick
        ' Offline, the tick does nothing, so neither the dots nor the poll advance.
        If OfflineMode = False Then

            ' WaitDotsStep runs 1, 2, 3 and then resets to 0, so the dots change on every 5000 ms tick.
            ' One full cycle takes 15 seconds.
            WaitDotsStep += 1
            Select Case WaitDotsStep
                Case 1
                    Button8.Text = "Ожидание ответа перехода на документооборот v3..."
                Case 2
                    Button8.Text = "Ожидание ответа перехода на документооборот v3."
                Case 3
                    Button8.Text = "Ожидание ответа перехода на документооборот v3.."
                    WaitDotsStep = 0
            End Select
            Dim XmlDocument = New XmlDocument()
            Dim STr As Boolean = False

            Dim Doc = ""

            Dim Prim As String = ""
            Dim OpComment As String = ""
            Try
                ' Each tick reloads the full LocalHost/opt/out list. Any load or parse failure
                ' goes to the SystemException handler and is retried on the next tick.
                XmlDocument.Load(LocalHost + "/opt/out")

                Dim nodeListURL As XmlNodeList = XmlDocument.GetElementsByTagName("url")
                For q = 0 To nodeListURL.Count - 1
                    ' Only url elements with exactly one attribute, named replyId, are considered.
                    ' Every element that matches the stored id sets STr.
                    If nodeListURL.Item(q).Attributes.Count = 1 Then
                        If nodeListURL.Item(q).Attributes.Item(0).Name = "replyId" Then

                            If nodeListURL.Item(q).Attributes.Item(0).Value = WaitAnswerGUIDv2 Then
                                STr = True
                                Dim Doc1 As New XmlDocument
                                ' Only replies whose document type is "ns:Ticket" add text. For
                                ' example, Prim "A" and an empty OpComment add "A" followed by two
                                ' line breaks. When both are empty, a line naming the url is
                                ' added.
                                If Get_XMLType(nodeListURL.Item(q).InnerText) = "ns:Ticket" Then
                                    Prim = GetAtrib_Single(nodeListURL.Item(q).InnerText, "tc:Comments")
                                    OpComment = GetAtrib_Single(nodeListURL.Item(q).InnerText, "tc:OperationComment")

                                    If Prim <> "" Then
                                        Doc = (Doc + Prim + vbNewLine + vbNewLine)
                                    End If

                                    If OpComment <> "" Then
                                        Doc = (Doc + OpComment + vbNewLine + vbNewLine)
                                    End If

                                    If Prim = "" And OpComment = "" Then
                                        Doc = (Doc + "Незвестный результат по ссылке " + nodeListURL.Item(q).InnerText + vbNewLine + vbNewLine)
                                    End If
                                End If
                            End If

                            ' These are reset after each replyId element so that values from one
                            ' url never carry into the next.
                            Prim = ""
                            OpComment = ""
                        End If
                    End If
                Next

                ' A match ends the wait: the wait file is deleted, the id is cleared, Button8 is
                ' re-enabled and the timer stops. The collected text is then shown, and it is
                ' empty if no matching reply was a Ticket.
                If STr Then
                    STr = False
                    FileIO.FileSystem.DeleteFile(PathCon(GlobalRSAFolder & "\WaitChange-" & RSA & ".txt"))
                    WaitAnswerGUIDv2 = ""
                    With Button8
                        .Enabled = True
                        .Text = "Переход на версию 3"
                    End With
                    TmrAnswer.Stop()
                    MsgBox(Doc)

                End If
            Catch ex As SystemException
                ErrorLogWrite(ex)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Returns the text of the reply's url element. It returns Nothing when RSA is empty or when
    ''' any step throws, after logging the error.
    ''' </summary>
    Function ChangeVersion3(url As String) As String

        Try
            If RSA <> "" Then
                ' The template carries #FSRAR_ID# placeholders that are replaced after parsing.
                ' This way RSA is written as an escaped text node and not spliced into the markup.
                Dim notes As String = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & "?>" & _
                "<ns:Documents Version=" & Chr(34) & "1.0" & Chr(34) & " xmlns:xsi=" & Chr(34) & "http://www.w3.org/2001/XMLSchema-instance" & Chr(34) & " xmlns:ns=" & Chr(34) & "http://fsrar.ru/WEGAIS/WB_DOC_SINGLE_01" & Chr(34) & " xmlns:qp=" & Chr(34) & "http://fsrar.ru/WEGAIS/InfoVersionTTN" & Chr(34) & ">" & _
                "<ns:Owner>" & _
                "<ns:FSRAR_ID>" & "#FSRAR_ID#" & "</ns:FSRAR_ID>" & _
                "</ns:Owner>" & _
                "<ns:Document>" & _
                "<ns:InfoVersionTTN>" & _
                "<qp:ClientId>" & "#FSRAR_ID#" & "</qp:ClientId>" & _
                "<qp:WBTypeUsed>" & "WayBill_v3" & "</qp:WBTypeUsed>" & _
                "</ns:InfoVersionTTN>" & _
                "</ns:Document>" & _
                "</ns:Documents>"

                ' InfoVersionTTN.xml is a relative path, so it is resolved against the current
                ' working directory. It is rewritten on every call.
                If FileIO.FileSystem.FileExists("InfoVersionTTN.xml") = True Then
                    FileIO.FileSystem.DeleteFile("InfoVersionTTN.xml")
                    FileIO.FileSystem.WriteAllText("InfoVersionTTN.xml", notes, False)
                Else
                    FileIO.FileSystem.WriteAllText("InfoVersionTTN.xml", notes, False)
                End If

                Dim doc = New XmlDocument()
                doc.Load("InfoVersionTTN.xml")

                ' Only text nodes still equal to the placeholder are replaced, so both the Owner
                ' and ClientId entries receive RSA.
                For Each node As XmlElement In doc.GetElementsByTagName("ns:FSRAR_ID")
                    If node.FirstChild.Value = "#FSRAR_ID#" Then
                        node.FirstChild.Value = RSA
                    End If
                Next node

                For Each node As XmlElement In doc.GetElementsByTagName("qp:ClientId")
                    If node.FirstChild.Value = "#FSRAR_ID#" Then
                        node.FirstChild.Value = RSA
                    End If
                Next node

                doc.Save("InfoVersionTTN.xml")

                Dim VecStr As String = ""

                Dim DocXml = New XmlDocument
                ' The saved file and the target address url/opt/in/InfoVersionTTN go to
                ' RequestUTM, and its result is parsed as XML.
                Dim Result = RequestUTM(url & "/opt/in/InfoVersionTTN", "InfoVersionTTN.xml")
                DocXml.LoadXml(Result)

                ' If several url elements come back, the last one wins. If there are none, an
                ' empty string is returned.
                For Each urlNode As XmlElement In DocXml.GetElementsByTagName("url")
                    VecStr = urlNode.FirstChild.Value
                Next urlNode

                Return VecStr

            End If


        Catch ex As Exception
            ErrorLogWrite(ex)
            Return Nothing
        End Try

        Return Nothing
    End Function

    Private Sub Button8_Click(sender As System.Object, e As System.EventArgs) Handles Button8.Click

    End Sub

    Private Sub Button9_Click(sender As System.Object, e As System.EventArgs) Handles Button9.Click

        ' Like the handlers for Button1 to Button6, this shows the next form before hiding the
        ' menu. Hiding instead of closing keeps this form's state, including a running TmrAnswer.
        FormRegister3.Show()
        Me.Hide()

    End Sub
End Class
