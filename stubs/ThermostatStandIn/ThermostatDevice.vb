' Stand-in for a Wi-Fi thermostat, not a real device: serves one thermostat's HTTP JSON interface from
' its state in memory, and prints each request it handles.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization

Public Class ThermostatDevice
  Public ReadOnly State As New Dictionary(Of String, Object) From {
    {"temp", 66.5}, {"tmode", 1}, {"fmode", 0}, {"override", 0}, {"hold", 0}, {"t_heat", 68.0}, {"t_cool", 78.0}, {"t_type_post", 0}}
  Public Name As String = "Thermostat"
  Public Reboots As Integer
  Private Shared ReadOnly Highest As New Dictionary(Of String, Integer) From {{"tmode", 3}, {"fmode", 2}, {"hold", 1}}
  Private ReadOnly listener As New HttpListener
  Private ReadOnly jss As New JavaScriptSerializer

  Public Shared Sub Main(args() As String)
    Dim address As String = If(args.Length > 0, args(0), "127.0.0.1:8081")
    Call New ThermostatDevice().Start(address)
    Console.WriteLine("Thermostat stand-in on http://" & address & "/")
    Thread.Sleep(Timeout.Infinite)
  End Sub

  ''' <summary>
  ''' Serves address (host:port) until Stop.
  ''' </summary>
  Public Sub Start(address As String)
    listener.Prefixes.Add("http://" & address & "/")
    listener.Start()
    Dim serve As New Thread(
      Sub()
        Try
          Do
            Answer(listener.GetContext())
          Loop
        Catch
        End Try
      End Sub)
    serve.IsBackground = True
    serve.Start()
  End Sub

  Public Sub [Stop]()
    listener.Close()
  End Sub

  Private Sub Answer(context As HttpListenerContext)
    Dim path As String = context.Request.Url.AbsolutePath.TrimEnd("/"c)
    Dim body As String = New StreamReader(context.Request.InputStream).ReadToEnd()
    Console.WriteLine(context.Request.HttpMethod & " " & path & " " & body)
    Dim reply As Object
    SyncLock State
      reply = If(context.Request.HttpMethod = "POST", Change(path, jss.Deserialize(Of Dictionary(Of String, Object))(body)), Read(path))
    End SyncLock
    Dim bytes() As Byte = Encoding.UTF8.GetBytes(jss.Serialize(reply))
    context.Response.ContentType = "application/json"
    context.Response.OutputStream.Write(bytes, 0, bytes.Length)
    context.Response.Close()
  End Sub

  Private Function Read(path As String) As Object
    Select Case path
      Case "/sys"
        Return New With {.uuid = "5cdad4a1b2c3", .api_version = 113, .fw_version = "1.04.84", .wlan_fw_version = "v10.105576"}
      Case "/tstat"
        Dim tstat As New Dictionary(Of String, Object)(State)
        tstat("tstate") = ThermostatState()
        tstat("fstate") = If(State("fmode") = 2 OrElse tstat("tstate") <> 0, 1, 0)
        tstat("time") = New With {.day = CInt(Now.DayOfWeek), .hour = Now.Hour, .minute = Now.Minute}
        Return tstat
      Case "/tstat/model"
        Return Reply("model", "Stand-in V1")
      Case "/sys/name"
        Return Reply("name", Name)
      Case Else
        Return Reply("error", "no such resource: " & path)
    End Select
  End Function

  ''' <summary>
  ''' Heat while below t_heat in Heat or Auto, cool while above t_cool in Cool or Auto, else off.
  ''' </summary>
  Private Function ThermostatState() As Integer
    Dim mode As Integer = State("tmode")
    ' Here tstate is worked out from temp and the two targets on every read, and temp never moves,
    ' whereas a real thermostat reports what its heating or cooling equipment is doing.
    If (mode = 1 OrElse mode = 3) AndAlso State("temp") < State("t_heat") Then Return 1
    If (mode = 2 OrElse mode = 3) AndAlso State("temp") > State("t_cool") Then Return 2
    Return 0
  End Function

  ''' <summary>
  ''' Takes a one-key object; an unknown key or a value out of its range changes nothing.
  ''' </summary>
  Private Function Change(path As String, data As Dictionary(Of String, Object)) As Object
    ' Only the first key of the posted object is used, and a posted t_heat or t_cool is refused as
    ' an unknown key, whereas a real thermostat's /tstat accepts several keys in one post, such as
    ' tmode together with t_heat.
    Dim key As String = data.Keys.First()
    Dim value As Object = data(key)
    Select Case path & " " & key
      Case "/tstat tmode", "/tstat fmode", "/tstat hold"
        If value < 0 OrElse value > Highest(key) Then Return Reply("error", "value out of range for " & key)
        State(key) = CInt(value)
      Case "/tstat it_heat", "/tstat it_cool"
        State(key.Substring(1)) = CDbl(value)
      Case "/sys/name name"
        Name = value
      Case "/sys/command command"
        If value <> "reboot" Then Return Reply("error", "unknown command " & value)
        Reboots += 1
      Case Else
        Return Reply("error", "unknown key " & key)
    End Select
    Return Reply("success", 0)
  End Function

  Private Shared Function Reply(key As String, value As Object) As Dictionary(Of String, Object)
    Return New Dictionary(Of String, Object) From {{key, value}}
  End Function
End Class
