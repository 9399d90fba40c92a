' Starts the plugin as a console process and links it to a host over TCP port 10400, using two
' service clients that both pass the shared plugin object. It reads optional server and instance
' arguments, then connects both clients, retrying only on timeouts. It then takes the proxies,
' registers with the host and polls until the link drops or HSPI.bShutDown is set. Finally it ends
' the whole process.
Imports HomeSeerAPI
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports System.Threading
Imports System.Runtime.CompilerServices

Module Main
  Public WithEvents client As IScsServiceClient(Of IHSApplication)

  Private WithEvents clientCallback As IScsServiceClient(Of IAppCallbackAPI)
  Private host As IHSApplication
  Public plugin As HSPI = New HSPI

  Public Sub Main()

    Dim ip As String = "127.0.0.1"
    For Each cmd As String In My.Application.CommandLineArgs
      Dim args() As String = cmd.Split(New String() {"="}, StringSplitOptions.None)
      Select Case args(0).ToLower
        Case "server"
          ip = args(1)
        Case "instance"
          ' A bare "instance" with no "=" has no second element, so the catch leaves Instance as
          ' "".
          Try
            Instance = args(1)
          Catch ex As Exception
            Instance = ""
          End Try
      End Select
    Next
    Console.WriteLine("Plugin: RadioThermostat Instance: " & Instance & " starting...")
    Console.WriteLine("Connecting to server at " & ip & "...")


    ' Both clients target the same address and port and get the same plugin object, one typed for
    ' IHSApplication and one for IAppCallbackAPI.
    client = ScsServiceClientBuilder.CreateClient(Of IHSApplication)(New ScsTcpEndPoint(ip, 10400), plugin)
    clientCallback = ScsServiceClientBuilder.CreateClient(Of IAppCallbackAPI)(New ScsTcpEndPoint(ip, 10400), plugin)

    Dim cnt As Integer = 1
    Do
      Try
        client.Connect()
        clientCallback.Connect()
        Try
          host = client.ServiceProxy
          Dim api_version As Double = host.APIVersion
          Console.WriteLine("Host API Version: " & api_version.ToString)
        Catch ex As Exception
          Console.WriteLine("Error getting API version from host object: " & ex.Message & "->" & ex.StackTrace)
        End Try

        Try
          callback = clientCallback.ServiceProxy
          Dim api_version As Double = callback.APIVersion
        Catch ex As Exception
          Console.WriteLine("Error getting API version from callback object: " & ex.Message & "->" & ex.StackTrace)
          Exit Sub
        End Try
      Catch ex As Exception
        Console.WriteLine("Cannot connect attempt " & cnt.ToString & ": " & ex.Message)
        ' Only a timeout message is retried, at once with no delay; cnt goes 1 to 5 across
        ' attempts, and the fifth timeout makes it 6, so that failure falls through to disposal.
        ' Any other error gives up on the first attempt.
        If ex.Message.ToLower.Contains("timeout occured.") Then
          cnt += 1
          If cnt < 6 Then
            Continue Do
          End If
        End If
        ' Both clients are disposed and cleared before returning, so neither stays open after a
        ' failed connect.
        If client IsNot Nothing Then
          client.Dispose()
          client = Nothing
        End If
        If clientCallback IsNot Nothing Then
          clientCallback.Dispose()
          clientCallback = Nothing
        End If
        wait(4)
        Exit Sub
      End Try
      Exit Do
    Loop
    Try
      hs = host
      plugin.OurInstanceFriendlyName = Instance

      ' Registration happens only after both proxies are obtained, and after hs and the friendly
      ' name are set.
      host.Connect("RadioThermostat", Instance)
      Console.WriteLine("Connected, waiting to be initialized...")

      ' Polls every 10 ms; the loop ends when the host client leaves the Connected state or the
      ' plugin sets HSPI.bShutDown.
      Do
        Thread.Sleep(10)
      Loop While client.CommunicationState = HSCF.Communication.Scs.Communication.CommunicationStates.Connected And HSPI.bShutDown = False

      Console.WriteLine("Connection lost, exiting")
      client.Disconnect()
      clientCallback.Disconnect()

      ' End stops the whole process, not just Main.
      wait(2)
      End
    Catch ex As Exception
      Console.WriteLine("Cannot connect(2): " & ex.Message)
      wait(2)
      End
    End Try
  End Sub

  Private Sub client_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles client.Disconnected
    Console.WriteLine("Disconnected from server - client")
  End Sub

  Private Sub wait(ByVal secs As Integer)
    Thread.Sleep(secs * 1000)
  End Sub

End Module
