' This is the client-side copy of the SPIHub duplex contract, used to build the channel to the hub
' service and to receive its callbacks. ConfigurationName ties it to the SPIHub.ISPIHub endpoint
' entry in configuration. Each operation states its Action and ReplyAction explicitly, so messages
' match the service's operations even though these interfaces sit in a different .NET namespace.
' Every request operation has a Task-returning twin that shares its Action, so a caller can either
' block or await the same service operation. The callback interface mirrors the service's, and the
' client implements it to take the hub's pushes.
Option Strict On
Option Explicit On

Imports SPIFileIOShared
Imports SPICommonLib4

Namespace SPIHubProxy
    
    ''' <summary>
    ''' The Namespace and CallbackContract must agree with the service's contract, or requests and
    ''' callbacks won't be dispatched to the right operations.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="http://BravaDor.com/SPIHub", ConfigurationName:="SPIHub.ISPIHub", CallbackContract:=GetType(ISPIHubCallback))>  _
    Public Interface ISPIHub
        
        ''' <summary>
        ''' With ProtoBehavior, protobuf-net encodes this operation's request and reply, so the
        ''' service must use the same serializer for it.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://BravaDor.com/SPIHub/ISPIHub/TraceRequest", ReplyAction:="http://BravaDor.com/SPIHub/ISPIHub/TraceRequestResponse"), _
         ProtoBuf.ServiceModel.ProtoBehaviorAttribute()> _
        Function TraceRequest(ByVal Request As MFTTraceRequest) As SPIExceptionData
        
        ''' <summary>
        ''' Shares TraceRequest's Action and ReplyAction, so WCF treats it as the asynchronous form
        ''' of the same operation rather than as a second one. Awaiting it yields the same
        ''' SPIExceptionData.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://BravaDor.com/SPIHub/ISPIHub/TraceRequest", ReplyAction:="http://BravaDor.com/SPIHub/ISPIHub/TraceRequestResponse")>  _
        Function TraceRequestAsync(ByVal Request As MFTTraceRequest) As System.Threading.Tasks.Task(Of SPICommonLib4.SPIExceptionData)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://BravaDor.com/SPIHub/ISPIHub/FileStatusRequest", ReplyAction:="http://BravaDor.com/SPIHub/ISPIHub/FileStatusRequestResponse"), _
         ProtoBuf.ServiceModel.ProtoBehaviorAttribute()> _
        Function FileStatusRequest(ByVal Request As MFTFileStatusRequest) As SPIExceptionData
        
        ''' <summary>
        ''' Like every Async twin in this interface, it pairs with the synchronous operation above
        ''' it through identical Action strings. Changing one string without the other would split
        ''' them into separate operations.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://BravaDor.com/SPIHub/ISPIHub/FileStatusRequest", ReplyAction:="http://BravaDor.com/SPIHub/ISPIHub/FileStatusRequestResponse")>  _
        Function FileStatusRequestAsync(ByVal Request As MFTFileStatusRequest) As System.Threading.Tasks.Task(Of SPICommonLib4.SPIExceptionData)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://BravaDor.com/SPIHub/ISPIHub/UIUpdates", ReplyAction:="http://BravaDor.com/SPIHub/ISPIHub/UIUpdatesResponse"), _
         ProtoBuf.ServiceModel.ProtoBehaviorAttribute()> _
        Function UIUpdates(ByVal MFTDBUpdates As MFTDBUpdates) As SPIExceptionData
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://BravaDor.com/SPIHub/ISPIHub/UIUpdates", ReplyAction:="http://BravaDor.com/SPIHub/ISPIHub/UIUpdatesResponse")>  _
        Function UIUpdatesAsync(ByVal MFTDBUpdates As MFTDBUpdates) As System.Threading.Tasks.Task(Of SPICommonLib4.SPIExceptionData)
        
        ''' <summary>
        ''' The five parameters are carried in the request message, so their names, types and order
        ''' must match the service's declaration. The reply is a full MFTServiceStatus rather than
        ''' SPIExceptionData.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://BravaDor.com/SPIHub/ISPIHub/GetServiceStatus", ReplyAction:="http://BravaDor.com/SPIHub/ISPIHub/GetServiceStatusResponse"), _
         ProtoBuf.ServiceModel.ProtoBehaviorAttribute()> _
        Function GetServiceStatus(ByVal JobId As System.Guid, ByVal RequesterProgramType As Integer, ByVal RequesterMachine As String, ByVal ClientVersionString As String, ByVal ClientFlags As Integer) As MFTServiceStatus
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://BravaDor.com/SPIHub/ISPIHub/GetServiceStatus", ReplyAction:="http://BravaDor.com/SPIHub/ISPIHub/GetServiceStatusResponse")>  _
        Function GetServiceStatusAsync(ByVal JobId As System.Guid, ByVal RequesterProgramType As Integer, ByVal RequesterMachine As String, ByVal ClientVersionString As String, ByVal ClientFlags As Integer) As System.Threading.Tasks.Task(Of MFTServiceStatus)
        
        ''' <summary>
        ''' Sends an MFTHubRequest to the service and returns an SPIExceptionData reply.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://BravaDor.com/SPIHub/ISPIHub/HubRequest", ReplyAction:="http://BravaDor.com/SPIHub/ISPIHub/HubRequestResponse"), _
         ProtoBuf.ServiceModel.ProtoBehaviorAttribute()> _
        Function HubRequest(ByVal Request As MFTHubRequest) As SPIExceptionData
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://BravaDor.com/SPIHub/ISPIHub/HubRequest", ReplyAction:="http://BravaDor.com/SPIHub/ISPIHub/HubRequestResponse")>  _
        Function HubRequestAsync(ByVal Request As MFTHubRequest) As System.Threading.Tasks.Task(Of SPICommonLib4.SPIExceptionData)
        
        ''' <summary>
        ''' It is one-way, so it has no ReplyAction. The call returns once the message is sent, and
        ''' no result or service fault reaches the caller.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(IsOneWay:=true, Action:="http://BravaDor.com/SPIHub/ISPIHub/SendSPISerialized"), _
         ProtoBuf.ServiceModel.ProtoBehaviorAttribute()> _
        Sub SendSPISerialized(ByVal SPISerialized As SPIFileIOShared.SPISerialized)
        
        ''' <summary>
        ''' The Async twin of SendSPISerialized: its Task completes once the message is handed to the
        ''' channel, and it shares the Action of SendSPISerialized.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(IsOneWay:=true, Action:="http://BravaDor.com/SPIHub/ISPIHub/SendSPISerialized")>  _
        Function SendSPISerializedAsync(ByVal SPISerialized As SPIFileIOShared.SPISerialized) As System.Threading.Tasks.Task
        
        ''' <summary>
        ''' This is the request-reply form of SendSPISerialized under its own Action, so the caller
        ''' waits for the service's SPISerialized answer.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://BravaDor.com/SPIHub/ISPIHub/SendSPISerializedWithReply", ReplyAction:="http://BravaDor.com/SPIHub/ISPIHub/SendSPISerializedWithReplyResponse"), _
         ProtoBuf.ServiceModel.ProtoBehaviorAttribute()> _
        Function SendSPISerializedWithReply(ByVal SPISerialized As SPIFileIOShared.SPISerialized) As SPIFileIOShared.SPISerialized
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://BravaDor.com/SPIHub/ISPIHub/SendSPISerializedWithReply", ReplyAction:="http://BravaDor.com/SPIHub/ISPIHub/SendSPISerializedWithReplyResponse")>  _
        Function SendSPISerializedWithReplyAsync(ByVal SPISerialized As SPIFileIOShared.SPISerialized) As System.Threading.Tasks.Task(Of SPIFileIOShared.SPISerialized)
    End Interface
    
    ''' <summary>
    ''' The client supplies an implementation of this interface when it opens the duplex channel,
    ''' and the hub service calls these methods on it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Interface ISPIHubCallback
        
        ''' <summary>
        ''' The hub sends a status package one-way, so the implementation can't return anything to
        ''' the service.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(IsOneWay:=true, Action:="http://BravaDor.com/SPIHub/ISPIHub/CallbackStatuses"),  _
         ProtoBuf.ServiceModel.ProtoBehaviorAttribute()>  _
        Sub CallbackStatuses(ByVal FileStatusPkg As MFTFileStatusPkg)
        
        ''' <summary>
        ''' Carries the same package as CallbackStatuses, but the service waits for the String this
        ''' method returns.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://BravaDor.com/SPIHub/ISPIHub/CallbackStatusesWithReply", ReplyAction:="http://BravaDor.com/SPIHub/ISPIHub/CallbackStatusesWithReplyResponse"),  _
         ProtoBuf.ServiceModel.ProtoBehaviorAttribute()>  _
        Function CallbackStatusesWithReply(ByVal FileStatusPkg As MFTFileStatusPkg) As String
        
        ''' <summary>
        ''' The service waits for the String returned after the client handles the database updates.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://BravaDor.com/SPIHub/ISPIHub/CallbackDBUpdates", ReplyAction:="http://BravaDor.com/SPIHub/ISPIHub/CallbackDBUpdatesResponse"),  _
         ProtoBuf.ServiceModel.ProtoBehaviorAttribute()>  _
        Function CallbackDBUpdates(ByVal MFTDBUpdates As MFTDBUpdates) As String
        
        ''' <summary>
        ''' The service sends an MFTHubResponse to the client and waits for the String this method
        ''' returns.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://BravaDor.com/SPIHub/ISPIHub/CallbackHubResponse", ReplyAction:="http://BravaDor.com/SPIHub/ISPIHub/CallbackHubResponseResponse"),  _
         ProtoBuf.ServiceModel.ProtoBehaviorAttribute()>  _
        Function CallbackHubResponse(ByVal Response As MFTHubResponse) As String
        
        ''' <summary>
        ''' These Actions sit under the ISPIHub path, not ISPIHubCallback, and must match what the
        ''' service sends, or the incoming callback won't find this method.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(IsOneWay:=true, Action:="http://BravaDor.com/SPIHub/ISPIHub/CallbackSPISerialized"),  _
         ProtoBuf.ServiceModel.ProtoBehaviorAttribute()>  _
        Sub CallbackSPISerialized(ByVal SPISerialized As SPIFileIOShared.SPISerialized)
        
        ''' <summary>
        ''' This is the reply form of CallbackSPISerialized, and the SPISerialized that this method
        ''' returns travels back to the service.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://BravaDor.com/SPIHub/ISPIHub/CallbackSPISerializedWithReply", ReplyAction:="http://BravaDor.com/SPIHub/ISPIHub/CallbackSPISerializedWithReplyResponse"),  _
         ProtoBuf.ServiceModel.ProtoBehaviorAttribute()>  _
        Function CallbackSPISerializedWithReply(ByVal SPISerialized As SPIFileIOShared.SPISerialized) As SPIFileIOShared.SPISerialized
    End Interface
    
End Namespace
