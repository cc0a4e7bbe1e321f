' Acts as the WCF duplex client proxy for the hub service. Each constructor passes a callback
' InstanceContext, and optionally an endpoint configuration name, an address or a binding, to
' DuplexClientBase, which builds the channel. Hub-initiated calls are delivered to that callback
' object over the same connection. Each operation forwards its arguments unchanged to Channel and
' returns the channel's result. Every call exists as a blocking member and as a Task-returning
' twin. WCF opens the channel on first use if it has not been opened explicitly.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.CodeDom.Compiler
Imports System.Threading.Tasks
Imports SPICommonLib4
Imports SPIFileIOShared

Namespace SPIHubProxy
''' <summary>
''' DebuggerStepThrough makes the debugger step over these one-line forwarding members instead of
''' into them.
''' </summary>
<DebuggerStepThrough()>
<GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>
Public Class MELRADEXHubClient
   Inherits DuplexClientBase(Of ISPIHub)
   Implements ISPIHub

   ''' <summary>
   ''' Uses the default client endpoint in configuration for the ISPIHub contract, so the config
   ''' must define one.
   ''' </summary>
   Public Sub New(callbackInstance As InstanceContext)
      MyBase.New(callbackInstance)
   End Sub

   ''' <summary>
   ''' Selects a named client endpoint from configuration, using its binding and address.
   ''' </summary>
   Public Sub New(callbackInstance As InstanceContext, endpointConfigurationName As String)
      MyBase.New(callbackInstance, endpointConfigurationName)
   End Sub

   ''' <summary>
   ''' Keeps the named endpoint's binding but replaces its configured address with this URI string.
   ''' </summary>
   Public Sub New(callbackInstance As InstanceContext, endpointConfigurationName As String, remoteAddress As String)
      MyBase.New(callbackInstance, endpointConfigurationName, remoteAddress)
   End Sub

   Public Sub New(callbackInstance As InstanceContext, endpointConfigurationName As String, remoteAddress As EndpointAddress)
      MyBase.New(callbackInstance, endpointConfigurationName, remoteAddress)
   End Sub

   ''' <summary>
   ''' Builds the channel purely in code with no configuration lookup, so the binding must support
   ''' duplex callbacks.
   ''' </summary>
   Public Sub New(callbackInstance As InstanceContext, binding As Binding, remoteAddress As EndpointAddress)
      MyBase.New(callbackInstance, binding, remoteAddress)
   End Sub

   ''' <summary>
   ''' Blocks until the hub replies; the reply is returned as SPIExceptionData.
   ''' </summary>
   Public Function TraceRequest(Request As MFTTraceRequest) As SPIExceptionData _
                                                                            Implements ISPIHub.TraceRequest
      Return Channel.TraceRequest(Request)
   End Function

   ''' <summary>
   ''' The returned task completes when the reply arrives, and communication faults surface when it
   ''' is awaited.
   ''' </summary>
   Public Function TraceRequestAsync(Request As MFTTraceRequest) As Task(Of SPIExceptionData) _
                                                                            Implements ISPIHub.TraceRequestAsync
      Return Channel.TraceRequestAsync(Request)
   End Function

   Public Function FileStatusRequest(Request As MFTFileStatusRequest) As SPIExceptionData _
                                                                            Implements ISPIHub.FileStatusRequest
      Return Channel.FileStatusRequest(Request)
   End Function

   Public Function FileStatusRequestAsync(Request As MFTFileStatusRequest) As Task(Of SPIExceptionData) _
                                                                            Implements ISPIHub.FileStatusRequestAsync
      Return Channel.FileStatusRequestAsync(Request)
   End Function

   Public Function UIUpdates(MFTDBUpdates As MFTDBUpdates) As SPIExceptionData _
                                                                            Implements ISPIHub.UIUpdates
      Return Channel.UIUpdates(MFTDBUpdates)
   End Function

   Public Function UIUpdatesAsync(MFTDBUpdates As MFTDBUpdates) As Task(Of SPIExceptionData) _
                                                                            Implements ISPIHub.UIUpdatesAsync
      Return Channel.UIUpdatesAsync(MFTDBUpdates)
   End Function

   ''' <summary>
   ''' Sends the job id and the requester's identity, version string and flags as separate
   ''' parameters rather than as one request object.
   ''' </summary>
   Public Function GetServiceStatus(JobId As Guid, RequesterProgramType As Integer, RequesterMachine As String, ClientVersionString As String, ClientFlags As Integer) As MFTServiceStatus _
                                                                            Implements ISPIHub.GetServiceStatus
      Return Channel.GetServiceStatus(JobId, RequesterProgramType, RequesterMachine, ClientVersionString, ClientFlags)
   End Function

   Public Function GetServiceStatusAsync(JobId As Guid, RequesterProgramType As Integer, RequesterMachine As String, ClientVersionString As String, ClientFlags As Integer) As Task(Of MFTServiceStatus) _
                                                                            Implements ISPIHub.GetServiceStatusAsync
      Return Channel.GetServiceStatusAsync(JobId, RequesterProgramType, RequesterMachine, ClientVersionString, ClientFlags)
   End Function

   Public Function HubRequest(Request As MFTHubRequest) As SPIExceptionData _
                                                                            Implements ISPIHub.HubRequest
      Return Channel.HubRequest(Request)
   End Function

   Public Function HubRequestAsync(Request As MFTHubRequest) As Task(Of SPIExceptionData) _
                                                                            Implements ISPIHub.HubRequestAsync
      Return Channel.HubRequestAsync(Request)
   End Function

   ''' <summary>
   ''' Returns nothing to the caller; use SendSPISerializedWithReply when a reply object is needed.
   ''' </summary>
   Public Sub SendSPISerialized(SPISerialized As SPISerialized) _
                                                                            Implements ISPIHub.SendSPISerialized
      Channel.SendSPISerialized(SPISerialized)
   End Sub

   Public Function SendSPISerializedAsync(SPISerialized As SPISerialized) As Task _
                                                                            Implements ISPIHub.SendSPISerializedAsync
      Return Channel.SendSPISerializedAsync(SPISerialized)
   End Function

   ''' <summary>
   ''' Round-trips a serialized payload and hands back the hub's SPISerialized reply.
   ''' </summary>
   Public Function SendSPISerializedWithReply(SPISerialized As SPISerialized) As SPISerialized _
                                                                            Implements ISPIHub.SendSPISerializedWithReply
      Return Channel.SendSPISerializedWithReply(SPISerialized)
   End Function

   Public Function SendSPISerializedWithReplyAsync(SPISerialized As SPISerialized) As Task(Of SPISerialized) _
                                                                            Implements ISPIHub.SendSPISerializedWithReplyAsync
      Return Channel.SendSPISerializedWithReplyAsync(SPISerialized)
   End Function

End Class

End Namespace
