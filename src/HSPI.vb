Imports HomeSeerAPI
Imports System.Threading

''' <summary>
''' The object that both clients hand to the host: the host's calls into the plugin arrive here.
''' </summary>
Public Class HSPI
  Implements IPlugInAPI

  Public Const IFACE_NAME As String = "RadioThermostat"
  Public Shared bShutDown As Boolean = False
  Public OurInstanceFriendlyName As String = ""
  Private page As WebPage

  Public Function InitIO() As String Implements IPlugInAPI.InitIO
    page = New WebPage(IFACE_NAME)
    hs.RegisterPage(IFACE_NAME, IFACE_NAME, Instance)
    Dim poll As New Thread(AddressOf PollThermostats)
    poll.IsBackground = True
    poll.Start()
    Return ""
  End Function

  Public Sub ShutdownIO() Implements IPlugInAPI.ShutdownIO
    bShutDown = True
  End Sub

  Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String Implements IPlugInAPI.GetPagePlugin
    Return page.GetPagePlugin(pageName, user, userRights, queryString)
  End Function

  Public Function PostBackProc(ByVal pageName As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String Implements IPlugInAPI.PostBackProc
    Return page.postBackProc(pageName, data, user, userRights)
  End Function

  ''' <summary>
  ''' Sets the thermostat property behind each device to the control's value, then writes the
  ''' thermostat's values back to its devices.
  ''' </summary>
  Public Sub SetIOMulti(ByVal colSend As List(Of CAPIControl)) Implements IPlugInAPI.SetIOMulti
    For Each ctrl As CAPIControl In colSend
      Dim dev As KeyValuePair(Of Thermostat, String) = Devices(ctrl.Ref)
      CallByName(dev.Key, dev.Value, CallType.Let, ctrl.ControlValue)
      UpdateDevices(dev.Key)
    Next
  End Sub

  ''' <summary>
  ''' Every 30 seconds until shutdown, reads each thermostat again and shows what it answered.
  ''' </summary>
  Private Sub PollThermostats()
    Do Until bShutDown
      Thread.Sleep(30000)
      For Each thermo As Thermostat In Thermostats.ToArray()
        thermo.Update()
        If Not thermo.NotResponding Then UpdateDevices(thermo)
      Next
    Loop
  End Sub
End Class
