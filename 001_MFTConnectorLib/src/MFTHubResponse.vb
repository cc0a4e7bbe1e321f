Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports System.Text

'''<summary>
''' MFTHubResponse contains the base class for all replies sent from the
''' Hub to the Connector.  
''' </summary>
''' <remarks>
''' Replies sent from the Hub to a Connector are packaged in an 
''' MFTHubResponse class. 
''' </remarks>
''' 
<DataContract>
Public Class MFTHubResponse
    ''' <summary>
    ''' Nothing is set here, so a new reply has Flags = None, RequestId = Guid.Empty and
    ''' ReplyHubId = 0. Message, the lists and MachineModel start as Nothing.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' These Order numbers are this class's own protobuf-net field numbers, separate from those
    ''' of MFTHubRequest. They must stay fixed for the same reason.
    ''' </summary>
    <DataMember(Order:=1)> _
    Public Property RequestId As Guid

    ''' <summary>
    ''' Int16 limits hub ids to the range -32,768 to 32,767. ToString labels this value HubId.
    ''' </summary>
    <DataMember(Order:=2)> _
    Public Property ReplyHubId As Int16

    ''' <summary>
    ''' This uses the request's enum, so the numbering rules of RequestTypes apply to replies as
    ''' well.
    ''' </summary>
    <DataMember(Order:=3)> _
    Public Property RequestType As MFTHubRequest.RequestTypes

    <DataMember(Order:=4)> _
    Public Property Flags As MFTHubResponse_Flags

    <DataMember(Order:=5)> _
    Public Property HubVersionString As String

    <DataMember(Order:=6)> _
    Public Property RangeNext As Long

    <DataMember(Order:=7)> _
    Public Property RangeLast As Long

    '''----------------------------------------------------------------------
    '''<summary>
    ''' A message to be displayed in a text box in the requester's program
    '''</summary>
    '''----------------------------------------------------------------------
    <DataMember(Order:=8)> _
    Public Property Message As String

    '''----------------------------------------------------------------------
    '''<summary>
    ''' Whether this error should be displayed with a warning flag 
    '''</summary>
    '''----------------------------------------------------------------------        
    <DataMember(Order:=9)> _
    Public Property IsWarning As Boolean

    <DataMember(Order:=10)> _
    Public Property RequesterConnectorId As Guid

    '''----------------------------------------------------------------------
    '''<summary>
    ''' A model of machine view
    '''</summary>
    '''----------------------------------------------------------------------
    <DataMember(Order:=20)> _
    Public Property MachineModel As MFTMachineModel

    <DataMember(Order:=21)> _
    Public Property ReplyGuid1 As Guid

    <DataMember(Order:=22)> _
    Public Property ReplyGuid2 As Guid

    <DataMember(Order:=23)> _
    Public Property GuidList As List(Of Guid)

    <DataMember(Order:=24)> _
    Public Property LongList As List(Of Long)

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(2048)

        sb.Append("MFTHubResponse ")
        sb.AppendFormat("RequestType={0}", RequestType)
        sb.AppendFormat(", HubId={0}", ReplyHubId)
        sb.AppendFormat(", RequestId={0}", RequestId)
        sb.AppendFormat(", RequesterConnectorId={0}", RequesterConnectorId)

        '' Second Line
        sb.Append(Environment.NewLine)
        sb.AppendFormat("HubVersionString={0}", HubVersionString)
        sb.AppendFormat(", Flags={0}", Flags)
        sb.AppendFormat(", RangeNext={0:n0}", RangeNext)
        sb.AppendFormat(", RangeLast={0:n0}", RangeLast)

        '' Third Line
        sb.Append(Environment.NewLine)
        sb.AppendFormat("ReplyGuid1={0}", ReplyGuid1)
        sb.AppendFormat(", ReplyGuid2={0}", ReplyGuid2)

        '' Fourth Line
        sb.Append(Environment.NewLine)
        sb.AppendFormat("IsWarning={0}", IsWarning)
        ' A Nothing Message prints as an empty value, because String.Format writes nothing for
        ' a null argument.
        sb.AppendFormat(", Message={0}", Message)

        ' Only MachineModel is appended. GuidList and LongList are never written to this text.
        If MachineModel IsNot Nothing Then
            sb.Append(Environment.NewLine)
            sb.Append(MachineModel.ToString())
        End If

        Return sb.ToString()
    End Function

#Region "Enumerations"
    ''' <summary>
    ''' None is 0, the value every new reply starts with.
    ''' </summary>
    Public Enum MFTHubResponse_Flags
        None
    End Enum

#End Region

End Class
