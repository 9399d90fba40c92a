' Stand-in for the host's HomeSeerAPI library: the interfaces between the host and a plugin, with only
' the members that this project and the host stand-in use.
Namespace HomeSeerAPI
  Public Interface IHSApplication
    ReadOnly Property APIVersion As Double
    Sub Connect(plugInName As String, instance As String)
    Function GetPageHeader(pageName As String, title As String, extraMeta As String, onLoad As String, noNav As Boolean, noHeader As Boolean, headOnly As Boolean, bodyOnly As Boolean, isNav As Boolean) As String
    Function GetPageFooter(noEndTags As Boolean) As String
    Sub RegisterPage(pageName As String, plugInName As String, instance As String)
    Function NewDeviceRef(name As String) As Integer
    Sub SetDeviceValueByRef(ref As Integer, value As Double)
  End Interface

  Public Interface IAppCallbackAPI
    ReadOnly Property APIVersion As Double
  End Interface

  ''' <summary>
  ''' What the host calls on a plugin.
  ''' </summary>
  Public Interface IPlugInAPI
    Function InitIO() As String
    Sub ShutdownIO()
    Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String
    Function PostBackProc(pageName As String, data As String, user As String, userRights As Integer) As String
    Sub SetIOMulti(colSend As List(Of CAPIControl))
  End Interface

  ''' <summary>
  ''' A control that the host hands to the plugin: set the device Ref to ControlValue.
  ''' </summary>
  <Serializable>
  Public Class CAPIControl
    Public Ref As Integer
    Public ControlValue As Double
  End Class
End Namespace
