Imports System.Net
Imports System.Threading
Imports HostStandIn
Imports HSPI_RadioThermostat
Imports ThermostatStandIn
Imports Xunit

Module Helpers
  ''' <summary>
  ''' Checks the condition about every 100 ms and returns False once the deadline passes instead of
  ''' throwing, so callers wrap it in Assert.True; an exception from the condition propagates.
  ''' </summary>
  Function WaitFor(condition As Func(Of Boolean), seconds As Integer) As Boolean
    Dim deadline As Date = Now.AddSeconds(seconds)
    Do Until condition()
      If Now > deadline Then Return False
      Thread.Sleep(100)
    Loop
    Return True
  End Function

  ''' <summary>
  ''' The built plugin, started as the README starts it.
  ''' </summary>
  Function StartPlugin() As Process
    Dim start As New ProcessStartInfo("mono", "HSPI_RadioThermostat.exe server=127.0.0.1 instance=Test")
    start.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
    start.UseShellExecute = False
    start.RedirectStandardOutput = True
    Return Process.Start(start)
  End Function
End Module

<Collection("port 10400")>
Public Class StartTests
  <Fact>
  Sub PluginRegistersWithTheHostAndExitsOnShutdown()
    Dim host As New Host
    host.Listen(10400)
    Dim plugin As Process = StartPlugin()
    Try
      Assert.True(WaitFor(Function() host.PageName IsNot Nothing, 30))
      Assert.Equal("RadioThermostat", host.PlugInName)
      Assert.Equal("Test", host.Instance)
      ' quit calls ShutdownIO on the plugin, and the test expects the plugin's process to end
      ' within 10 seconds.
      host.Run("quit")
      Assert.True(plugin.WaitForExit(10000))
    Finally
      host.Stop()
    End Try
  End Sub

  <Fact>
  Sub PluginWithNoHostGivesUp()
    Dim plugin As Process = StartPlugin()
    Assert.True(plugin.WaitForExit(20000))
    Assert.Contains("Cannot connect attempt 1", plugin.StandardOutput.ReadToEnd())
  End Sub
End Class

''' <summary>
''' The plugin started against the host stand-in, with a thermostat stand-in added through its page.
''' </summary>
Public Class PluginFixture
  Implements IDisposable
  Public Const Address As String = "127.0.0.1:18081"
  Public ReadOnly Host As New Host, Device As New ThermostatDevice, Plugin As Process, Added As String

  ''' <summary>
  ''' Order matters: the device must listen before the post asks the plugin to add it, and the post
  ''' must wait for registration, because Run uses Host.Plugin, which stays Nothing until Connect
  ''' runs.
  ''' </summary>
  Public Sub New()
    Device.Start(Address)
    Host.Listen(10400)
    Plugin = StartPlugin()
    WaitFor(Function() Host.PageName IsNot Nothing, 30)
    ' As a class fixture this runs once for all tests in PluginTests, so the nine devices are
    ' created once and shared.
    Added = Host.Run("post ip=" & Address)
  End Sub

  Public Function DeviceValue(prop As String) As Double
    Return Host.Values(Host.Names.IndexOf("Thermostat " & prop))
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    Host.Run("quit")
    Plugin.WaitForExit(10000)
    Host.Stop()
    Device.Stop()
  End Sub
End Class

<Collection("port 10400")>
Public Class PluginTests
  Implements IClassFixture(Of PluginFixture)
  Private ReadOnly f As PluginFixture

  Public Sub New(fixture As PluginFixture)
    f = fixture
  End Sub

  <Fact>
  Sub PageShowsTheAddForm()
    Dim html As String = f.Host.Run("page")
    Assert.Contains("Manually Add Device", html)
    Assert.Contains("id='ip'", html)
  End Sub

  <Fact>
  Sub AddingAThermostatCreatesItsDevices()
    Assert.Contains("Thermostat with IP: " & PluginFixture.Address & " added.", f.Added)
    Assert.Equal(9, f.Host.Names.Count)
    Assert.Equal(66.5, f.DeviceValue("Temperature"))
    Assert.Equal(68.0, f.DeviceValue("TargetHeat"))
    Assert.Equal(f.Device.State("tmode"), CInt(f.DeviceValue("ThermostatMode")))
  End Sub

  <Fact>
  Sub AddingNothingOrAnAddressWhereNothingListensAddsNoDevice()
    ' An empty address adds nothing, and the reply "{}" is an empty divToUpdate serialized by
    ' postBackProc.
    Assert.Equal("{}", f.Host.Run("post ip="))
    Assert.Contains("Error adding thermostat with IP: 127.0.0.1:1", f.Host.Run("post ip=127.0.0.1:1"))
    Assert.Equal(9, f.Host.Names.Count)
  End Sub

  <Fact>
  Sub ControllingTheModeDeviceChangesTheThermostat()
    Dim ref As Integer = f.Host.Names.IndexOf("Thermostat ThermostatMode") + 1
    f.Host.Run("control " & ref & " 2")
    Assert.Equal(2, f.Device.State("tmode"))
    Assert.Equal(2.0, f.DeviceValue("ThermostatMode"))
    f.Host.Run("control " & ref & " 7")
    Assert.Equal(2, f.Device.State("tmode"))
    Assert.Equal(2.0, f.DeviceValue("ThermostatMode"))
  End Sub

  <Fact>
  Sub AChangeAtTheThermostatReachesItsDeviceWithinAPoll()
    Call New WebClient().UploadString("http://" & PluginFixture.Address & "/tstat", "{""fmode"":1}")
    Assert.True(WaitFor(Function() f.DeviceValue("FanMode") = 1, 40))
  End Sub
End Class

Public Class ThermostatTests
  <Fact>
  Sub ReadsAndChangesTheThermostat()
    Dim device As New ThermostatDevice
    device.Start("127.0.0.1:18082")
    Try
      Dim t As New Thermostat("127.0.0.1:18082")
      Assert.Equal(66.5F, t.Temperature)
      Assert.Equal("Stand-in V1", t.Model)
      Assert.Equal("5cdad4a1b2c3", t.System.uuid)
      Assert.Equal(Thermostat.TStates.Heat, t.ThermostatState)
      Assert.Equal(Thermostat.FStates.FanOn, t.FanState)
      Assert.Equal(Thermostat.Override.Disabled, t.TemporaryOverride)

      t.TargetHeat = 70
      t.TargetCool = 80
      Assert.Equal(70.0, device.State("t_heat"))
      Assert.Equal(80.0, device.State("t_cool"))
      device.State("t_heat") = 60.0
      t.Update()
      Assert.Equal(60.0F, t.TargetHeat)
      ' After t_heat drops to 60, the temperature of 66.5 is no longer below it, and tmode 1 never
      ' cools, so tstate becomes 0, Off.
      Assert.Equal(Thermostat.TStates.Off, t.ThermostatState)

      t.FanMode = Thermostat.FModes.FanOn
      t.HoldState = Thermostat.Hold.Enabled
      t.Name = "Hall"
      t.Reboot()
      Assert.Equal(2, device.State("fmode"))
      Assert.Equal(1, device.State("hold"))
      Assert.Equal("Hall", device.Name)
      Assert.Equal(1, device.Reboots)
      ' ToString joins four JSON objects in order: system, tstat, model and name.
      Assert.Matches("^{""uuid"".*}{""temp"".*}{""model"".*}{""name"":""Hall""}$", t.ToString())
    Finally
      device.Stop()
    End Try
  End Sub

  <Fact>
  Sub AnAddressWhereNothingListensLeavesItNotRespondingWithNoModelOrName()
    Dim t As New Thermostat("127.0.0.1:18083")
    Assert.True(t.NotResponding)
    Assert.Null(t.Model)
    Assert.Null(t.Name)
    Dim device As New ThermostatDevice
    device.Start("127.0.0.1:18083")
    Try
      t.Name = "Hall"
      Assert.Equal("Hall", t.Name)
    Finally
      device.Stop()
    End Try
  End Sub
End Class
