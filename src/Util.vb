Imports HomeSeerAPI

''' <summary>
''' What the plugin's parts share: the host's objects, and the thermostats with their devices.
''' </summary>
Module Util
  Public hs As IHSApplication
  Public callback As IAppCallbackAPI
  Public Instance As String = ""
  Public Thermostats As New List(Of Thermostat)
  ''' <summary>
  ''' Each device ref with the thermostat and the property that the device shows.
  ''' </summary>
  Public Devices As New Dictionary(Of Integer, KeyValuePair(Of Thermostat, String))
  Private ReadOnly DeviceProperties() As String = {"Temperature", "ThermostatMode", "FanMode", "HoldState", "TargetHeat", "TargetCool", "ThermostatState", "FanState", "TemporaryOverride"}

  ''' <summary>
  ''' Creates one device in the host for each property shown, set to the thermostat's value. False when
  ''' the host gives no device. A thermostat that gave no state throws before any device is made.
  ''' </summary>
  Public Function BuildThermostat(ByVal thermo As Thermostat) As Boolean
    For Each prop As String In DeviceProperties
      Dim value As Object = CallByName(thermo, prop, CallType.Get)
      Dim ref As Integer = hs.NewDeviceRef(thermo.Name & " " & prop)
      If ref < 1 Then Return False
      Devices(ref) = New KeyValuePair(Of Thermostat, String)(thermo, prop)
      hs.SetDeviceValueByRef(ref, value)
    Next
    Return True
  End Function

  Public Sub AddNewThermostat(ByVal thermo As Thermostat)
    Thermostats.Add(thermo)
  End Sub

  ''' <summary>
  ''' Writes the thermostat's cached values to its devices.
  ''' </summary>
  Public Sub UpdateDevices(ByVal thermo As Thermostat)
    For Each dev In Devices.ToArray()
      If dev.Value.Key Is thermo Then hs.SetDeviceValueByRef(dev.Key, CallByName(thermo, dev.Value.Value, CallType.Get))
    Next
  End Sub
End Module
