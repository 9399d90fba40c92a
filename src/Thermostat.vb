' Wraps a thermostat reached over HTTP at a given IP, whose API uses JSON. Update reads four
' endpoints through FetchJsonData and caches the decoded objects; the constructor calls it, so a
' new instance has already fetched once. Property getters read only that cache. Setters send one
' JSON key through SetValue and change the cached value only when the reply contains "success".
' TimeoutWebClient gives every GET a 5-second request timeout.
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Threading
Imports System.Net

Imports System.Web.Script.Serialization
Imports System.ComponentModel
Imports HomeSeerAPI

Imports Scheduler
Public Class Thermostat
  ''' <summary>
  ''' The enums take the device's integers by position, so tmode 2 reads as TModes.Cool. Reordering
  ''' members changes how values are read and sent.
  ''' </summary>
  Enum FModes
    FanAuto
    FanCirculate
    FanOn
  End Enum

  Enum FStates
    FanOff
    FanOn
  End Enum

  Enum Hold
    Disabled
    Enabled
  End Enum

  Enum Override
    Disabled
    Enabled
  End Enum

  Enum ProgramModes
    ProgramA
    ProgramB
    Vacation
    Holiday
  End Enum

  Enum TModes
    Off
    Heat
    Cool
    Auto
  End Enum

  Enum TStates
    Off
    Heat
    Cool
  End Enum

  Private _NotResponding As Boolean
  ReadOnly Property NotResponding() As Boolean
    Get
      Return _NotResponding
    End Get
  End Property

  ''' <summary>
  ''' A single serializer serves decoding, request bodies and ToString.
  ''' </summary>
  Private jss As JavaScriptSerializer = New JavaScriptSerializer
  Public Sub Reboot()

    SetValue("command", "reboot", "/sys/command")
  End Sub

# Region "classes"
  Public Class clsName
    Property name() As String
  End Class

  Private Class clsModel
    Property model() As String
  End Class

  Public Class clsSystem
    Property uuid() As String
    Property api_version() As Integer

    Property fw_version() As String
    Property wlan_fw_version() As String
  End Class

  Public Class clsTime
    Property day() As Integer
    Property hour() As Integer

    Property minute() As Integer
  End Class

  ''' <summary>
  ''' Property names must match the JSON keys exactly. Keys missing from a reply leave the defaults,
  ''' so t_cool and t_heat read 0 when absent.
  ''' </summary>
  Public Class clsState
    Property temp() As Single
    Property tmode() As Integer

    Property fmode() As Integer
    Property override() As Integer
    Property hold() As Integer
    Property t_cool() As Single = 0

    Property t_heat() As Single = 0
    Property tstate() As Integer
    Property fstate() As Integer
    Property time() As clsTime
    Property t_type_post() As Integer
  End Class

#End Region

  Private _System As clsSystem
  ''' <summary>
  ''' Model and Name give Nothing after a failed or empty fetch; the state getters below dereference
  ''' _State, which is Nothing then.
  ''' </summary>
  ReadOnly Property Model() As String
    Get
      Return _Model?.model
    End Get
  End Property
  ReadOnly Property System() As clsSystem
    Get
      Return _System
    End Get
  End Property

  Private _IP As String
  Private _State As clsState
  Private _Model As clsModel
  Private _Name As clsName

  Property Name() As String
    Get
      Return _Name?.name
    End Get
    Set(ByVal value As String)
      If SetValue("name", value, "/sys/name") Then
        _Name = New clsName With {.name = value}
      End If
    End Set
  End Property
  ReadOnly Property Temperature() As Single
    Get
      Return _State.temp
    End Get
  End Property
  Property ThermostatMode() As TModes
    Get
      Return _State.tmode
    End Get
    Set(ByVal Value As TModes)
      If SetValue("tmode", Value, "/tstat") Then
        _State.tmode = Value
      End If
    End Set
  End Property
  Property FanMode() As FModes
    Get
      Return _State.fmode
    End Get
    Set(ByVal Value As FModes)
      If SetValue("fmode", Value, "/tstat") Then
        _State.fmode = Value
      End If
    End Set
  End Property


  ReadOnly Property TemporaryOverride() As Override
    Get
      Return _State.override
    End Get
  End Property

  Property HoldState() As Hold
    Get
      Return _State.hold
    End Get

    Set(ByVal Value As Hold)
      If SetValue("hold", Value, "/tstat") Then
        _State.hold = Value
      End If
    End Set

  End Property


  Property TargetHeat() As Single
    Get
      Return _State.t_heat
    End Get
    Set(ByVal Value As Single)
      If SetValue("it_heat", Value, "/tstat") Then
        _State.t_heat = Value
      End If
    End Set
  End Property

  Property TargetCool() As Single
    Get
      Return _State.t_cool
    End Get
    Set(ByVal Value As Single)

      If SetValue("it_cool", Value, "/tstat") Then
        _State.t_cool = Value
      End If
    End Set
  End Property

  ReadOnly Property ThermostatState() As TStates
    Get
      Return _State.tstate
    End Get
  End Property

  ReadOnly Property FanState() As FStates
    Get
      Return _State.fstate
    End Get
  End Property

  Property IP() As String
    Get
      Return _IP
    End Get
    Set(ByVal Value As String)
      _IP = Value
    End Set
  End Property

  ''' <summary>
  ''' The flag is cleared first, so NotResponding reflects only this run. Each fetch is independent:
  ''' one failure leaves its field Nothing while the other fetches still run. When every attempt
  ''' times out, one fetch can take about 4×5 s plus 3×2 s = 26 s, and Update about 104 s.
  ''' </summary>
  Public Sub Update()
    _NotResponding = False

    _System = FetchJsonData(Of clsSystem)("http://" + _IP + "/sys/")
    _State = FetchJsonData(Of clsState)("http://" + _IP + "/tstat/")
    _Model = FetchJsonData(Of clsModel)("http://" + _IP + "/tstat/model")
    _Name = FetchJsonData(Of clsName)("http://" + _IP + "/sys/name")
  End Sub

  Public Sub New(ByVal IP As String)
    _IP = IP
    Update()
  End Sub

  ''' <summary>
  ''' Builds a one-entry hashtable, so the body is a single JSON object such as {"tmode":2}. The
  ''' serializer writes enums as their integers.
  ''' </summary>
  Private Function SetValue(ByVal attr As String, ByVal value As Object, Optional ByVal suffix As String = "/tstat") As Boolean

    Dim hash As Hashtable = New Hashtable
    hash.Add(attr, value)
    Dim str_val As String = jss.Serialize(hash)
    Dim ret As String = HttpPost("http://" + _IP + suffix, str_val)


    ' The match is a case-insensitive substring test on the raw reply. A non-success HTTP status
    ' raises a WebException from HttpPost, which propagates out of the setter rather than
    ' returning False.
    If (ret.ToLower.Contains("success")) Then
      Return True
    End If
    Return False


  End Function

  Public Overrides Function ToString() As String

    ' Writes the four cached objects back to back with no separator; any field still Nothing is
    ' written as null.
    Return jss.Serialize(_System) + jss.Serialize(_State) + jss.Serialize(_Model) + jss.Serialize(_Name)

  End Function

  ''' <summary>
  ''' Makes up to four attempts with a fresh client each time and 2 s between them. Only an
  ''' exception triggers a retry.
  ''' </summary>
  Private Function FetchJsonData(Of T)(ByVal url As String) As T
    Dim cnt As Integer = 1
    While True
      Dim w As TimeoutWebClient = New TimeoutWebClient
      Dim json As String = String.Empty

      Try
        json = w.DownloadString(url)
      Catch
        ' After the fourth failed attempt, the instance is marked not responding and Nothing is
        ' returned.
        If cnt >= 4 Then
          _NotResponding = True
          Return Nothing
        End If
        cnt += 1
        Thread.Sleep(2000)
        Continue While
      End Try
      ' An empty body returns Nothing at once, without a retry and without setting NotResponding.
      If Not String.IsNullOrEmpty(json) Then

        Return jss.Deserialize(Of T)(json)
      Else

        Return Nothing
      End If

    End While

  End Function

  ''' <summary>
  ''' Sends the UTF-8 JSON body with an explicit length and returns the whole response text. No
  ''' timeout is set here, so the WebRequest default applies.
  ''' </summary>
  Private Function HttpPost(ByVal url As String, ByVal parameters As String) As String
    Dim buffer As Byte() = Encoding.UTF8.GetBytes(parameters)

    Dim req As WebRequest = WebRequest.Create(url)
    req.ContentType = "application/json; charset=utf-8"
    req.Method = "POST"
    req.ContentLength = buffer.Length
    Dim newStream As Stream = req.GetRequestStream()
    newStream.Write(buffer, 0, buffer.Length)
    newStream.Close()

    Using resp As WebResponse = req.GetResponse(), sr As StreamReader = New StreamReader(resp.GetResponseStream())
      Return sr.ReadToEnd()
    End Using

  End Function

End Class
''' <summary>
''' A WebClient whose requests use a millisecond timeout, 5000 unless given.
''' </summary>
Public Class TimeoutWebClient
  Inherits WebClient
  Private mTimeout As Integer
  Public Property Timeout() As Integer
    Get
      Return mTimeout
    End Get
    Set(ByVal Value As Integer)
      mTimeout = Value
    End Set
  End Property
  Public Sub New()
    mTimeout = 5000
  End Sub
  Public Sub New(ByVal SetTimeout As Integer)
    mTimeout = SetTimeout
  End Sub
  ''' <summary>
  ''' The timeout is applied to every request the client creates, so a later change to Timeout
  ''' affects the next download.
  ''' </summary>
  Protected Overrides Function GetWebRequest(ByVal address As System.Uri) As WebRequest
    Dim result As System.Net.WebRequest = MyBase.GetWebRequest(address)
    result.Timeout = mTimeout
    Return result
  End Function
End Class
