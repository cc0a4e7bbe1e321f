Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Text
Imports SPICommonLib4.SPICommon

'''<summary>
''' MFTHubRequest contains the base class for all requests and responses
''' between the Connector and the Hub.  
''' </summary>
''' <remarks>
''' MFTHubRequest is used by the Connector as a request to the Hub. An 
''' appropriate Subclass such as AdminLoginRequest, RuleSetEnableActivateRequest 
''' or FileSystemScanStatusRequest, etc. is used.  MFTHubRequest is also  
''' used by the Hub to reply to the Connector within the DQController.  
''' Examples of this are UserLoggedInSuccess and UserLoggedInFailure.
''' 
''' Note that if RequestId is a Zero GUID, the Hub doesn't reply.  
''' </remarks>
''' 
<DataContract>
Public Class MFTHubRequest

    Private _DateFilter As Date
    Private _RequesterProgramType As SPICommonLib4.SPICommon.SPIProgramIds
    Private _RequesterMachine As String
    Private _ClientVersionString As String

    ''' <summary>
    ''' Nothing is initialised here, so a new request has RequestId = Guid.Empty, RequestType =
    ''' 0 (which no member of RequestTypes uses) and Nothing for every string, list and model.
    ''' Set RequestId before sending if a reply is expected.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' protobuf-net takes each DataMember Order as the field number on the wire, so a number
    ''' must not be changed or reused once messages are exchanged. New members can take unused
    ''' numbers in the gaps, such as 9 to 19 or 26 to 29.
    ''' </summary>
    <DataMember(Order:=1)> _
    Public Property RequestId As Guid

    <DataMember(Order:=2)> _
    Public Property RequestType As RequestTypes

    <DataMember(Order:=3)> _
    Public Property RootPathId As Guid

    <DataMember(Order:=4)> _
    Public Property RuleSetId As Guid

    <DataMember(Order:=5)> _
    Public Property ServerId As Integer

    <DataMember(Order:=6)> _
    Public Property VolumeId As Integer

    <DataMember(Order:=7)> _
    Public Property FileId As Long

    <DataMember(Order:=8)> _
    Public Property InstanceId As Long

    <DataMember(Order:=20)> _
    Public Property DateFilter As Date
        Get
            Return _DateFilter
        End Get
        Set(value As Date)
            ' Only the Kind is replaced and the ticks are kept, so a Local 14:30 is stored as
            ' Unspecified 14:30 rather than being shifted to another zone.
            _DateFilter = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    <DataMember(Order:=22)> _
    Public Property GuidList As List(Of Guid)

    <DataMember(Order:=23)> _
    Public Property CommandText As String

    <DataMember(Order:=24)> _
    Public Property SourcePath As String

    <DataMember(Order:=25)> _
    Public Property DestinationPath As String

    <DataMember(Order:=30)> _
    Public Property RestorePermissions As Boolean

    <DataMember(Order:=31)> _
    Public Property ProcessSubfolders As Boolean

    <DataMember(Order:=32)> _
    Public Property PreserveLocks As Boolean

    <DataMember(Order:=33)> _
    Public Property GroupId As Guid

    ''' <summary>
    ''' The setter is Friend, so code outside this assembly can read the program type but cannot
    ''' assign it.
    ''' </summary>
    <DataMember(Order:=40)> _
    Public Property RequesterProgramType As SPICommonLib4.SPICommon.SPIProgramIds
        Friend Set(value As SPICommonLib4.SPICommon.SPIProgramIds)
            _RequesterProgramType = value
        End Set
        Get
            Return _RequesterProgramType
        End Get
    End Property

    <DataMember(Order:=41)> _
    Public Property RequesterUserId As String

    ''' <summary>
    ''' The setter is Friend here too, as with RequesterProgramType.
    ''' </summary>
    <DataMember(Order:=42)> _
    Public Property RequesterMachine As String
        Friend Set(value As String)
            _RequesterMachine = value
        End Set
        Get
            Return _RequesterMachine
        End Get
    End Property

    <DataMember(Order:=43)> _
    Public Property RequesterGroups As String

    <DataMember(Order:=44)> _
    Public Property RequesterConnectorId As Guid

    ''' <summary>
    ''' The setter is Friend, as with RequesterProgramType; ClientVersionInt below is derived
    ''' from this string.
    ''' </summary>
    <DataMember(Order:=45)> _
    Public Property ClientVersionString As String
        Friend Set(value As String)
            _ClientVersionString = value
        End Set
        Get
            Return _ClientVersionString
        End Get
    End Property

    ''' <summary>
    ''' This has no DataMember, so it is never sent. It is recomputed from ClientVersionString
    ''' on every read, and its result for a Nothing or malformed string is whatever cSPI
    ''' returns.
    ''' </summary>
    Public ReadOnly Property ClientVersionInt As Int32
        Get
            Return SPICommonSource.cSPI.BytesToInt(SPICommonSource.cSPI.ParseVersionString(ClientVersionString))
        End Get
    End Property

    <DataMember(Order:=46)> _
    Public Property RequesterCultureId As String

    <DataMember(Order:=50)> _
    Public Property MachineModel As MFTMachineModel

    <DataMember(Order:=51)> _
    Public Property ListenModel As MFTListenModel

    <DataMember(Order:=52)> _
    Public Property OutboundConnectionModel As MFTOutboundConnectionModel

    <DataMember(Order:=53)> _
    Public Property VolumeModel As MFTVolumeModel

    Public Overrides Function ToString() As String
        ' 2048 is only the starting capacity; the builder grows when paths, CommandText or
        ' model text are longer.
        Dim sb As New StringBuilder(2048)

        sb.Append("MFTHubRequest ")
        sb.AppendFormat("RequestType={0}", RequestType)
        sb.AppendFormat(", RequestId={0}", RequestId)
        sb.AppendFormat(", ProcessSubfolders={0}", ProcessSubfolders)

        '' Second Line
        sb.Append(Environment.NewLine)
        sb.AppendFormat("ClientVersionString={0}", ClientVersionString)
        sb.AppendFormat(", RequesterProgramType={0}", RequesterProgramType)
        sb.AppendFormat(", RequesterUserId={0}", RequesterUserId)
        sb.AppendFormat(", RequesterMachine={0}", RequesterMachine)
        sb.AppendFormat(", RequesterConnectorId={0}", RequesterConnectorId)
        ' Len returns 0 for Nothing as well as for an empty string, so both print (none). The
        ' group names themselves are never written to this text.
        If Len(RequesterGroups) = 0 Then
            sb.Append(", RequesterGroups=(none)")
        Else
            sb.Append(", RequesterGroups=(present)")
        End If

        '' Third Line
        sb.Append(Environment.NewLine)
        sb.AppendFormat("RootPathId={0}", RootPathId)
        sb.AppendFormat(", RuleSetId={0}", RuleSetId)
        ' n0 groups digits by the current culture, for example 1234567 prints as 1,234,567
        ' under en-US, so the log text varies with the thread culture.
        sb.AppendFormat(", ServerId={0:n0}", ServerId)
        sb.AppendFormat(", VolumeId={0:n0}", VolumeId)
        sb.AppendFormat(", GroupId={0}", GroupId)

        '' Fourth Line
        sb.Append(Environment.NewLine)
        sb.AppendFormat("FileId={0:n0}", FileId)
        sb.AppendFormat(", InstanceId={0:n0}", InstanceId)
        sb.AppendFormat(", RestorePermissions={0}", RestorePermissions)
        sb.AppendFormat(", PreserveLocks={0}", PreserveLocks)

        '' Fifth Line
        sb.Append(Environment.NewLine)
        sb.AppendFormat("DateFilter={0}", DateFilter)
        ' The Nothing check comes first, so AndAlso never reads Count on a missing list. An
        ' empty list prints nothing, not even the label.
        If GuidList IsNot Nothing AndAlso GuidList.Count > 0 Then
            sb.Append(", GuidList=")
            For Each id In GuidList
                sb.AppendFormat("{0}; ", id)
            Next id

            ' This removes the trailing "; " after the last id, so two ids give "a; b; " cut
            ' to "a; b". It runs only when at least one id was appended, so the cut never
            ' reaches the label.
            sb.Length -= 2
        End If

        ' Len skips both a Nothing and an empty CommandText. The path checks below test only
        ' for Nothing, so an empty SourcePath or DestinationPath still gets its own line with
        ' no value.
        If Len(CommandText) > 0 Then
            sb.Append(Environment.NewLine)
            sb.AppendFormat("CommandText={0}", CommandText)
        End If
        If SourcePath IsNot Nothing Then
            sb.Append(Environment.NewLine)
            sb.AppendFormat("SourcePath={0}", SourcePath)
        End If
        If DestinationPath IsNot Nothing Then
            sb.Append(Environment.NewLine)
            sb.AppendFormat("DestinationPath={0}", DestinationPath)
        End If
        ' Each model that is present adds its own ToString text on a new line, always in the
        ' order machine, listen, outbound connection, volume.
        If MachineModel IsNot Nothing Then
            sb.Append(Environment.NewLine)
            sb.Append(MachineModel.ToString())
        End If
        If ListenModel IsNot Nothing Then
            sb.Append(Environment.NewLine)
            sb.Append(ListenModel.ToString())
        End If
        If OutboundConnectionModel IsNot Nothing Then
            sb.Append(Environment.NewLine)
            sb.Append(OutboundConnectionModel.ToString())
        End If
        If VolumeModel IsNot Nothing Then
            sb.Append(Environment.NewLine)
            sb.Append(VolumeModel.ToString())
        End If

        Return sb.ToString()
    End Function


#Region "Enumerations"
    '''<summary>
    ''' RequestTypes contains an enumeration of all known Hub Requests.
    ''' </summary>
    ''' 
    Public Enum RequestTypes
        '' These values are sent in the messages and should not be renumbered 
        '' or reordered.  Add new items to the end of the list.  

        Connect = 1
        ''' <summary>
        ''' This takes 2 from its position. Values 3 to 7 are left unassigned because
        ''' MachineQuery is pinned to 8.
        ''' </summary>
        SubscribeToUIUpdates

        '''----------------------------------------------------------------------
        '''<summary>
        ''' Request of a machine which a server is running on.  
        ''' Connector Request.  No arguments.  
        ''' Hub Reply. MachineModel
        '''</summary>
        '''----------------------------------------------------------------------
        MachineQuery = 8

        '''----------------------------------------------------------------------
        '''<summary>
        ''' Functions: Update or create machine info
        ''' Connector Request: MachineModel.  
        ''' Hub Reply.  MachineAddOrUpdateSuccess
        '''</summary>
        '''----------------------------------------------------------------------
        MachineAddOrUpdate = 9

        '''----------------------------------------------------------------------
        '''<summary>
        ''' Functions: Delete machine from machines table unto itself and its ListenJoinServers
        ''' Connector Request: Machine (id) and ListenJoinServerId
        ''' Hub Reply. MachineAddOrUpdateResponse
        '''</summary>
        '''----------------------------------------------------------------------
        MachineDelete

        '''----------------------------------------------------------------------
        '''<summary>
        ''' Functions: Add or update the passed in Listen
        ''' Connector Request: ListenModel.  
        ''' Hub Reply:ListenAddOrUpdateResponse
        '''</summary>
        '''----------------------------------------------------------------------
        ListenAddOrUpdate

        '''----------------------------------------------------------------------
        '''<summary>
        ''' Functions: Delete the passed in Listen
        ''' Connector Request: ListenId and ListenJoinServerId
        ''' Hub Reply: ListenDeleteResponse
        '''</summary>
        '''----------------------------------------------------------------------
        ListenDelete

        '''----------------------------------------------------------------------
        '''<summary>
        ''' Functions: Update or create outbound connection
        ''' Connector Request: OutboundConnectionModel
        '''</summary>
        '''----------------------------------------------------------------------
        OutboundConnectionAddOrUpdate

        ''' <summary>
        ''' Members without an explicit value count up from the one before: MachineDelete is 10,
        ''' this is 14, and Disconnect ends at 45. Inserting a member anywhere before the end
        ''' shifts every later number sent on the wire.
        ''' </summary>
        OutboundConnectionDelete

        '' Enables the RuleSet and performs actions.
        EnableRuleSet

        '' Disables the RuleSet and performs actions.
        DisableRuleSet

        '' Enables all RuleSets and performs actions.
        EnbleAllRuleSets

        '' Disables ALL RuleSets and performs actions.
        DisableAllRuleSets

        '' XMessage to all hubs that this hub is the only
        '' hub.
        BecomeHubHaster

        ReScanFolder

        HubFolderScanRequest

        SatisfyAlerts

        RetryAlerts

        '' These are the following requests: 
        '' disable root path rescan (ConnectorId, ServerId, RootPathId)
        '' enable root path rescan (ConnectorId, ServerId, RootPathId)
        DisableRootPath
        EnableRootPath

        NewServerId

        '''--------------------------------------------------------
        '''<summary>
        ''' Message: dqUpdateVolumeRecord transfers the values
        ''' MachineId, ServerId, VolumeId, ConnectorId
        ''' from the connector to the hub
        ''' 
        ''' Response: dqVolumeIdChanged returns
        ''' MachineId, ServerId, VolumeId, ConnectorId, RootPathId(GUID)
        ''' from the hub to the connector.
        ''' </summary>
        '''--------------------------------------------------------
        NewVolumeId

        ReScanRuleSet

        '' DisableServer used to be RootPathOffline
        DisableServer

        EnableServer

        '' ---------- COPY ---------
        CopyMirror
        ''' <summary>
        ''' By position the copy values are 31 to 33, and the restore values below are 34 to 36.
        ''' </summary>
        CopyRecentMaster
        CopyDifferingMaster

        '' ------------------ RESTORE
        RestoreMirror
        RestoreDiffering
        RestoreRecent

        '' If enabled from a Ruleset Menu from a ruleset, requests a disable followed by an enable 
        '' none of the active jobs will be canceled, and the rootpaths will not change status.
        EnableRuleSetNoActions

        '' If enabled from a Server Menu on Server Page, enable, but do not perform actions.
        EnableServerNoActions

        '' If enabled from a Root Path Menu from a RuleSetPage, 
        EnableRootPathNoActions

        '' Request to perform a UpdateVolume process of UpdateVolumeCommand
        UpdateVolume


        '''---------------------------------------------
        ''' Scheduler Start and Hold Commands (version 5)
        ''' Message: UserId
        ''' Response: None Given
        '''
        ScheduleStart

        ScheduleHold

        ''''''SkipStepCommand (NEW)
        ''''''Message: RuleSetId, UserName
        ''''''Response: None Given
        ScheduleSkipStep

        '' Connector Request to force reset all statistics counters in Ruleset and Root Paths in Memory and database 
        ResetRuleSetStatistics

        '' Connector Request, DisconnectCommand
        '' sent from Connector to Hub timer to clean up ConnectionCommandWorker and UIUpdateSubscription for the Connector
        Disconnect
    End Enum

#End Region

End Class
