' Declares the duplex WCF contract for the hub: clients call the ISPIHub operations, and the
' service pushes status packages, database updates, hub responses and serialized payloads back
' through ISPIHubCallback on the same connection. Every operation on both interfaces carries
' ProtoBehavior, so protobuf-net serializes its messages instead of the default data-contract
' serializer. Request operations report their outcome as SPIExceptionData or MFTServiceStatus. The
' ServiceKnownType entries let the four trigger model classes be recognised when they appear
' inside these messages.
Imports System.ServiceModel.Discovery
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports SPICommonLib4
Imports SPIFileIOShared
Imports SPILicenseLib4
' Define the service contract for the SPIHub service.
<ServiceContract(CallbackContract:=GetType(ISPIHubCallback), Namespace:="http://BravaDor.com/SPIHub")>
<System.ServiceModel.ServiceKnownType(GetType(TriggerActionModel))>
<System.ServiceModel.ServiceKnownType(GetType(TriggerEventGroupModel))>
<System.ServiceModel.ServiceKnownType(GetType(TriggerEventModel))>
<System.ServiceModel.ServiceKnownType(GetType(TriggerModel))>
Public Interface ISPIHub
    <OperationContract()>
    <ProtoBuf.ServiceModel.ProtoBehavior()>
    Function TraceRequest(Request As MFTTraceRequest) As SPIExceptionData
    <OperationContract()>
    <ProtoBuf.ServiceModel.ProtoBehavior()>
    Function FileStatusRequest(Request As MFTFileStatusRequest) As SPIExceptionData
    <OperationContract()>
    <ProtoBuf.ServiceModel.ProtoBehavior()>
    Function UIUpdates(ByVal MFTDBUpdates As MFTDBUpdates) As SPIExceptionData
    <OperationContract()>
    <ProtoBuf.ServiceModel.ProtoBehavior()>
    Function GetServiceStatus(ByVal JobId As Guid, ByVal RequesterProgramType As Integer, ByVal RequesterMachine As String, ByVal ClientVersionString As String, ByVal ClientFlags As Integer) As MFTServiceStatus
    <OperationContract()>
    <ProtoBuf.ServiceModel.ProtoBehavior()>
    Function HubRequest(ByVal Request As MFTHubRequest) As SPIExceptionData
    ''' <summary>
    ''' IsOneWay makes the caller return as soon as the message is sent, with no reply or fault
    ''' coming back, which is why this is a Sub.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    <ProtoBuf.ServiceModel.ProtoBehavior()>
    Sub SendSPISerialized(ByVal SPISerialized As SPISerialized)
    ''' <summary>
    ''' Carries the same payload type as SendSPISerialized, but the caller waits until the service
    ''' answers with its own SPISerialized.
    ''' </summary>
    <OperationContract(IsOneWay:=False)>
    <ProtoBuf.ServiceModel.ProtoBehavior()>
    Function SendSPISerializedWithReply(ByVal SPISerialized As SPISerialized) As SPISerialized
End Interface
''' <summary>
''' The client implements this, and the service invokes it over the callback channel, so a client
''' opening a duplex connection must supply an instance of it.
''' </summary>
Public Interface ISPIHubCallback
    <OperationContract(IsOneWay:=True)>
    <ProtoBuf.ServiceModel.ProtoBehavior()>
    Sub CallbackStatuses(ByVal FileStatusPkg As MFTFileStatusPkg)
    ''' <summary>
    ''' Unlike CallbackStatuses, the service waits here for the client's String reply before
    ''' carrying on.
    ''' </summary>
    <OperationContract()>
    <ProtoBuf.ServiceModel.ProtoBehavior()>
    Function CallbackStatusesWithReply(ByVal FileStatusPkg As MFTFileStatusPkg) As String
    <OperationContract()>
    <ProtoBuf.ServiceModel.ProtoBehavior()>
    Function CallbackDBUpdates(ByVal MFTDBUpdates As MFTDBUpdates) As String
    <OperationContract()>
    <ProtoBuf.ServiceModel.ProtoBehavior()>
    Function CallbackHubResponse(ByVal Response As MFTHubResponse) As String
    <OperationContract(IsOneWay:=True)>
    <ProtoBuf.ServiceModel.ProtoBehavior()>
    Sub CallbackSPISerialized(ByVal SPISerialized As SPISerialized)
    <OperationContract(IsOneWay:=False)>
    <ProtoBuf.ServiceModel.ProtoBehavior()>
    Function CallbackSPISerializedWithReply(ByVal SPISerialized As SPISerialized) As SPISerialized
End Interface
