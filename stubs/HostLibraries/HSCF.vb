' Stand-in for the host's HSCF library: service calls between two programs over one TCP socket. Each
' call and each reply is one ScsMessage, written with BinaryFormatter behind its length in 4 bytes.
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp

Namespace HSCF.Communication.Scs.Communication
  Public Enum CommunicationStates
    Connected
    Disconnected
  End Enum
End Namespace

Namespace HSCF.Communication.Scs.Communication.EndPoints.Tcp
  Public Class ScsTcpEndPoint
    Public ReadOnly IpAddress As String
    Public ReadOnly TcpPort As Integer

    Public Sub New(ipAddress As String, port As Integer)
      Me.IpAddress = ipAddress
      TcpPort = port
    End Sub
  End Class
End Namespace

Namespace HSCF.Communication.ScsServices.Client
  Public Interface IScsServiceClient(Of T)
    Inherits IDisposable
    Event Disconnected As EventHandler
    ReadOnly Property CommunicationState As CommunicationStates
    ReadOnly Property ServiceProxy As T
    Sub Connect()
    Sub Disconnect()
  End Interface

  Public Class ScsServiceClientBuilder
    ''' <summary>
    ''' Calls that the other side makes over the client's socket run on clientObject.
    ''' </summary>
    Public Shared Function CreateClient(Of T)(endPoint As ScsTcpEndPoint, clientObject As Object) As IScsServiceClient(Of T)
      Return New ScsServiceClient(Of T)(endPoint, clientObject)
    End Function
  End Class

  Friend Class ScsServiceClient(Of T)
    Implements IScsServiceClient(Of T)
    Private ReadOnly endPoint As ScsTcpEndPoint
    Private ReadOnly clientObject As Object
    Private connection As ScsConnection

    Public Event Disconnected As EventHandler Implements IScsServiceClient(Of T).Disconnected

    Public Sub New(endPoint As ScsTcpEndPoint, clientObject As Object)
      Me.endPoint = endPoint
      Me.clientObject = clientObject
    End Sub

    Public Sub Connect() Implements IScsServiceClient(Of T).Connect
      Dim tcp As New TcpClient
      Dim attempt As IAsyncResult = tcp.BeginConnect(endPoint.IpAddress, endPoint.TcpPort, Nothing, Nothing)
      If Not attempt.AsyncWaitHandle.WaitOne(5000) Then
        tcp.Close()
        Throw New TimeoutException("Timeout occured.")
      End If
      tcp.EndConnect(attempt)
      connection = New ScsConnection(tcp, clientObject)
      AddHandler connection.Closed, Sub() RaiseEvent Disconnected(Me, EventArgs.Empty)
    End Sub

    Public ReadOnly Property CommunicationState As CommunicationStates Implements IScsServiceClient(Of T).CommunicationState
      Get
        Return If(connection IsNot Nothing AndAlso connection.IsOpen, CommunicationStates.Connected, CommunicationStates.Disconnected)
      End Get
    End Property

    Public ReadOnly Property ServiceProxy As T Implements IScsServiceClient(Of T).ServiceProxy
      Get
        ' Before Connect there is no connection, so reading ServiceProxy here fails with a null
        ' reference, unlike the host's HSCF library, which builds the proxy when the client is
        ' made and connects first when a call is made while disconnected.
        Return connection.GetProxy(Of T)()
      End Get
    End Property

    Public Sub Disconnect() Implements IScsServiceClient(Of T).Disconnect
      If connection IsNot Nothing Then connection.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Disconnect()
    End Sub
  End Class
End Namespace

Namespace HSCF.Communication.ScsServices
  <Serializable>
  Public Class ScsMessage
    Public Id As Integer
    Public IsReply As Boolean
    Public TypeName, MethodName, ErrorText As String
    Public Args As Object()
    Public Result As Object
  End Class

  ''' <summary>
  ''' One open socket: its calls go out through GetProxy, and the other side's calls run on localObject.
  ''' </summary>
  Public Class ScsConnection
    ''' <summary>
    ''' The connection whose call this thread runs.
    ''' </summary>
    <ThreadStatic> Public Shared Current As ScsConnection
    Public Event Closed As EventHandler
    Private ReadOnly tcp As TcpClient
    Private ReadOnly localObject As Object
    ''' <summary>
    ''' Calls waiting for their reply, by id; Nothing until it arrives.
    ''' </summary>
    Private ReadOnly pending As New Dictionary(Of Integer, ScsMessage)
    Private lastId As Integer
    Private open As Boolean = True

    Public Sub New(tcp As TcpClient, localObject As Object)
      Me.tcp = tcp
      Me.localObject = localObject
      Dim reader As New Thread(AddressOf Read)
      reader.IsBackground = True
      reader.Start()
    End Sub

    Public ReadOnly Property IsOpen As Boolean
      Get
        Return open
      End Get
    End Property

    Public Function GetProxy(Of T)() As T
      Return DirectCast(New Proxy(GetType(T), Me).GetTransparentProxy(), T)
    End Function

    Public Function Invoke(type As Type, methodName As String, args As Object()) As Object
      Dim msg As New ScsMessage With {.TypeName = type.AssemblyQualifiedName, .MethodName = methodName, .Args = args}
      SyncLock pending
        lastId += 1
        msg.Id = lastId
        pending(msg.Id) = Nothing
      End SyncLock
      Send(msg)
      SyncLock pending
        ' A reply that never comes keeps the caller waiting for as long as the socket stays open,
        ' because this stub sets no limit; the host's HSCF library gives up on a service call
        ' after its Timeout, one minute unless set, and throws.
        While pending(msg.Id) Is Nothing
          If Not open Then Throw New IOException("The connection is closed.")
          Monitor.Wait(pending)
        End While
        msg = pending(msg.Id)
        pending.Remove(msg.Id)
      End SyncLock
      If msg.ErrorText IsNot Nothing Then Throw New Exception(msg.ErrorText)
      Return msg.Result
    End Function

    Public Sub Close()
      SyncLock pending
        If Not open Then Return
        open = False
        tcp.Close()
        Monitor.PulseAll(pending)
      End SyncLock
      RaiseEvent Closed(Me, EventArgs.Empty)
    End Sub

    Private Sub Read()
      Try
        Dim input As New BinaryReader(tcp.GetStream())
        Do
          Dim msg As ScsMessage = New BinaryFormatter().Deserialize(New MemoryStream(input.ReadBytes(input.ReadInt32())))
          If msg.IsReply Then
            SyncLock pending
              pending(msg.Id) = msg
              Monitor.PulseAll(pending)
            End SyncLock
          Else
            ThreadPool.QueueUserWorkItem(Sub() Answer(msg))
          End If
        Loop
      Catch
      End Try
      Close()
    End Sub

    Private Sub Answer(msg As ScsMessage)
      Current = Me
      Dim reply As New ScsMessage With {.Id = msg.Id, .IsReply = True}
      Try
        reply.Result = Type.GetType(msg.TypeName).GetMethod(msg.MethodName).Invoke(localObject, msg.Args)
      Catch ex As Exception
        reply.ErrorText = If(ex.InnerException, ex).Message
      End Try
      Send(reply)
    End Sub

    ''' <summary>
    ''' A socket that fails to take the message is closed, which ends the calls waiting on it.
    ''' </summary>
    Private Sub Send(msg As ScsMessage)
      Dim buffer As New MemoryStream
      Call New BinaryFormatter().Serialize(buffer, msg)
      Try
        SyncLock tcp
          Dim output As New BinaryWriter(tcp.GetStream())
          output.Write(CInt(buffer.Length))
          output.Write(buffer.ToArray())
          output.Flush()
        End SyncLock
      Catch
        Close()
      End Try
    End Sub

    Private Class Proxy
      Inherits RealProxy
      Private ReadOnly type As Type
      Private ReadOnly connection As ScsConnection

      Public Sub New(type As Type, connection As ScsConnection)
        MyBase.New(type)
        Me.type = type
        Me.connection = connection
      End Sub

      Public Overrides Function Invoke(msg As IMessage) As IMessage
        Dim methodCall As IMethodCallMessage = msg
        Try
          Return New ReturnMessage(connection.Invoke(type, methodCall.MethodName, methodCall.Args), Nothing, 0, methodCall.LogicalCallContext, methodCall)
        Catch ex As Exception
          Return New ReturnMessage(ex, methodCall)
        End Try
      End Function
    End Class
  End Class
End Namespace
