Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh UTM stand-in on a free loopback port, with the program's globals pointed at it and
''' Init run as frmMenu runs it. The working folder is the test folder, which holds templates\.
''' </summary>
Public Class TestUtm
    Implements IDisposable

    Public ReadOnly Server As UtmStandIn.UtmServer

    Public Sub New()
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        Directory.CreateDirectory("request_files")
        If Directory.Exists("db") Then Directory.Delete("db", True)
        Directory.CreateDirectory("db")
        Dim port As Integer = New Uri(DeadHost()).Port
        Server = New UtmStandIn.UtmServer(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.xml"), port)
        Server.Start()
        Module1.LocalHost = "http://localhost:" & port
        Module1.OfflineMode = False
        Module1.RSA = ""
        Module1.Init()
        ' The program runs from its own folder, where db\RSA\<RSA> and GlobalRSAFolder are one folder.
        Module1.GlobalRSAFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "db", "RSA", Module1.RSA)
        Directory.CreateDirectory(Module1.GlobalRSAFolder)
    End Sub

    Public ReadOnly Property Egais As UtmStandIn.Egais
        Get
            Return Server.Egais
        End Get
    End Property

    ''' <summary>The documents in /opt/out under a reply id.</summary>
    Public Function Replies(replyId As String) As List(Of XmlDocument)
        Return Egais.Out.Where(Function(d) d.ReplyId = replyId).Select(Function(d)
                                                                          Dim x As New XmlDocument
                                                                          x.LoadXml(d.Xml)
                                                                          Return x
                                                                      End Function).ToList()
    End Function

    Public Shared Function Text(doc As XmlDocument, tag As String) As String
        Dim n = doc.GetElementsByTagName(tag)
        Return If(n.Count = 0, "", n(0).InnerText)
    End Function

    ''' <summary>An address on this machine where no module answers.</summary>
    Public Shared Function DeadHost() As String
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return "http://localhost:" & port
    End Function

    ''' <summary>Runs a form's private handler, as its timer or button would.</summary>
    Public Shared Sub Fire(target As Object, handler As String)
        target.GetType().GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(target, {Nothing, EventArgs.Empty})
    End Sub

    ''' <summary>A form's private field.</summary>
    Public Shared Function Field(target As Object, name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(target)
    End Function

    ''' <summary>Runs a form's private method.</summary>
    Public Shared Function [Call](target As Object, method As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(target, args)
    End Function

    ''' <summary>Saves the single reply to a request where the program's timer would save it.</summary>
    Public Function SaveReply(replyId As String, file As String) As XmlDocument
        Dim doc = Replies(replyId).Single()
        Directory.CreateDirectory(Path.GetDirectoryName(Module1.PathCon(file)))
        doc.Save(Module1.PathCon(file))
        Return doc
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub
End Class
