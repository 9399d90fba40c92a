' Stand-in for the home-automation host program, not the host itself: it serves IHSApplication and
' IAppCallbackAPI to a plugin on 127.0.0.1 and does the host's part through typed commands.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports HomeSeerAPI
Imports HSCF.Communication.ScsServices

Public Class Host
  Implements IHSApplication, IAppCallbackAPI

  Public Plugin As IPlugInAPI
  Public PlugInName, Instance, PageName As String
  ''' <summary>
  ''' Device names and values; a device's ref is its index plus one.
  ''' </summary>
  Public ReadOnly Names As New List(Of String), Values As New List(Of Double)
  Private listener As TcpListener

  Public Shared Sub Main()
    Dim host As New Host
    host.Listen(10400)
    Console.WriteLine("Host stand-in on 127.0.0.1:10400. " & host.Run("help"))
    Dim line As String = Console.ReadLine()
    Do Until line Is Nothing
      Try
        Console.WriteLine(host.Run(line))
      Catch ex As Exception
        Console.WriteLine("Error: " & ex.Message)
      End Try
      If line = "quit" Then Exit Do
      line = Console.ReadLine()
    Loop
  End Sub

  Public Sub Listen(port As Integer)
    listener = New TcpListener(IPAddress.Loopback, port)
    listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
    listener.Start()
    Dim accept As New Thread(
      Sub()
        Try
          Do
            Dim connection As New ScsConnection(listener.AcceptTcpClient(), Me)
          Loop
        Catch
        End Try
      End Sub)
    accept.IsBackground = True
    accept.Start()
  End Sub

  Public Sub [Stop]()
    listener.Stop()
  End Sub

  ''' <summary>
  ''' Does one typed command and returns what it prints.
  ''' </summary>
  Public Function Run(line As String) As String
    Dim words() As String = line.Trim.Split(" "c)
    Select Case words(0)
      Case "page"
        Return Plugin.GetPagePlugin(PageName, "", 0, "")
      Case "post"
        Return Plugin.PostBackProc(PageName, If(words.Length > 1, words(1), ""), "", 0)
      Case "devices"
        Dim list As New StringBuilder
        SyncLock Names
          For i As Integer = 0 To Names.Count - 1
            list.AppendLine((i + 1) & " " & Names(i) & " = " & Values(i))
          Next
        End SyncLock
        Return list.ToString
      Case "control"
        Plugin.SetIOMulti(New List(Of CAPIControl) From {New CAPIControl With {.Ref = words(1), .ControlValue = words(2)}})
        Return Run("devices")
      Case "quit"
        Plugin.ShutdownIO()
        Return "Plugin shut down."
      Case Else
        Return "Commands: page | post <form data, e.g. ip=127.0.0.1:8081> | devices | control <ref> <value> | quit"
    End Select
  End Function

  Public ReadOnly Property APIVersion As Double Implements IHSApplication.APIVersion, IAppCallbackAPI.APIVersion
    Get
      Return 3
    End Get
  End Property

  Public Sub Connect(plugInName As String, instance As String) Implements IHSApplication.Connect
    Me.PlugInName = plugInName
    Me.Instance = instance
    Plugin = ScsConnection.Current.GetProxy(Of IPlugInAPI)()
    Console.WriteLine("Plugin " & plugInName & " connected, instance " & instance)
    Plugin.InitIO()
  End Sub

  Public Function GetPageHeader(pageName As String, title As String, extraMeta As String, onLoad As String, noNav As Boolean, noHeader As Boolean, headOnly As Boolean, bodyOnly As Boolean, isNav As Boolean) As String Implements IHSApplication.GetPageHeader
    Return "<html><head><title>" & title & "</title>" & extraMeta & "</head><body>"
  End Function

  Public Function GetPageFooter(noEndTags As Boolean) As String Implements IHSApplication.GetPageFooter
    Return If(noEndTags, "", "</body></html>")
  End Function

  ''' <summary>
  ''' Only the name is stored here, so the page can be reached only through the page and post
  ''' commands, whereas the real host makes a registered page reachable from its web server.
  ''' </summary>
  Public Sub RegisterPage(pageName As String, plugInName As String, instance As String) Implements IHSApplication.RegisterPage
    Me.PageName = pageName
  End Sub

  Public Function NewDeviceRef(name As String) As Integer Implements IHSApplication.NewDeviceRef
    SyncLock Names
      Names.Add(name)
      Values.Add(0)
      Return Names.Count
    End SyncLock
  End Function

  Public Sub SetDeviceValueByRef(ref As Integer, value As Double) Implements IHSApplication.SetDeviceValueByRef
    Values(ref - 1) = value
  End Sub
End Class
