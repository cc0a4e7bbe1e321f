''' <summary>
''' A data contract for a request to control tracing on a job: which job and service it targets, the
''' kind of trace action, the log detail level, the trace folder, and who asked and from which
''' machine. Every property is a plain accessor over a backing field, serialized in explicit Order 1
''' to 11. A new RequestId is created on construction and again by Clone, so a copy sent onward is a
''' distinct request from its source. ToString builds a multi-line summary for logging that says
''' only whether requester groups are present and never prints their contents.
''' </summary>
<Runtime.Serialization.DataContractAttribute()> _
Public Class MFTTraceRequest
	''' <summary>
	''' None is the enum's zero value, so a request whose RequestType was never assigned reads as
	''' None.
	''' </summary>
	Public Enum RequestTypes
		None
		TraceStart
		TraceStartWrap
		TraceStop
		TraceSplit
           TraceDumpWrap
           TraceDumpWrapAndContinue
       End Enum

       ''' <summary>
       ''' The data contract serializer does not run this constructor when deserializing, so a
       ''' received request keeps the RequestId that was serialized with it.
       ''' </summary>
       Public Sub New()
           _RequestId = Guid.NewGuid()
       End Sub

	Private _JobId As Guid
       ''' <summary>
       ''' The Order values fix the member sequence in the serialized form, and both sides of the
       ''' contract depend on it, so changing an existing number changes the wire layout.
       ''' </summary>
       <Runtime.Serialization.DataMember(Order:=1)> _
	Public Property JobId() As Guid
		Get
               Return _JobId
		End Get
		Set(ByVal value As Guid)
               _JobId = value
		End Set
	End Property

	Private _JobKey As Guid
       <Runtime.Serialization.DataMember(Order:=2)> _
	Public Property JobKey() As Guid
		Get
               Return _JobKey
		End Get
		Set(ByVal value As Guid)
               _JobKey = value
		End Set
	End Property


	Private _ComServiceId As Guid
       <Runtime.Serialization.DataMember(Order:=3)> _
	Public Property ComServiceId() As Guid
		Get
               Return _ComServiceId
		End Get
		Set(ByVal value As Guid)
               _ComServiceId = value
		End Set
	End Property


	Private _JobDisplayId As String
       <Runtime.Serialization.DataMember(Order:=4)> _
	Public Property JobDisplayId() As String
		Get
               Return _JobDisplayId
		End Get
		Set(ByVal value As String)
               _JobDisplayId = value
		End Set
	End Property

	Private _RequestType As RequestTypes
       <Runtime.Serialization.DataMember(Order:=5)> _
	Public Property RequestType() As RequestTypes
		Get
               Return _RequestType
		End Get
		Set(ByVal value As RequestTypes)
               _RequestType = value
		End Set
	End Property

	Private _LogDetailLevel As SPIEnumLib.SPIEnums.LogDetailLevels
       <Runtime.Serialization.DataMember(Order:=6)> _
	Public Property LogDetailLevel() As SPIEnumLib.SPIEnums.LogDetailLevels
		Get
               Return _LogDetailLevel
		End Get
		Set(ByVal value As SPIEnumLib.SPIEnums.LogDetailLevels)
			_LogDetailLevel = value
		End Set
	End Property

	Private _TraceFolder As String
       <Runtime.Serialization.DataMember(Order:=7)> _
	Public Property TraceFolder() As String
		Get
               Return _TraceFolder
		End Get
		Set(ByVal value As String)
               _TraceFolder = value
		End Set
	End Property

	Private _RequesterUserId As String
       <Runtime.Serialization.DataMember(Order:=8)> _
	Public Property RequesterUserId() As String
		Get
               Return _RequesterUserId
		End Get
		Set(ByVal value As String)
               _RequesterUserId = value
		End Set
	End Property

	Private _RequesterMachine As String
       <Runtime.Serialization.DataMember(Order:=9)> _
	Public Property RequesterMachine() As String
		Get
               Return _RequesterMachine
		End Get
		Set(ByVal value As String)
               _RequesterMachine = value
		End Set
	End Property

	Private _RequesterGroups As String
       <Runtime.Serialization.DataMember(Order:=10)> _
	Public Property RequesterGroups() As String
		Get
               Return _RequesterGroups
		End Get
		Set(ByVal value As String)
               _RequesterGroups = value
		End Set
       End Property

       Private _RequestId As Guid
       <Runtime.Serialization.DataMember(Order:=11)> _
       Public Property RequestId() As Guid
           Get
               Return _RequestId
           End Get
           Set(ByVal value As Guid)
               _RequestId = value
           End Set
       End Property


       Public Overrides Function ToString() As String
           ' The placeholders {0} to {7} are filled by position, so reordering the argument list
           ' without the text mislabels values; Nothing strings such as TraceFolder format as
           ' empty.
           Dim retstr As String = String.Format("MFTTraceRequest JobId={0}, RequestType={1}, JobDisplayId={2}, TraceFolder={3}" _
                                       & Environment.NewLine _
                                       & "RequesterUserId={4}, RequesterMachine={5}, ComServiceId={6}, JobKey={7}", _
                                       JobId.ToString(), RequestType.ToString(), JobDisplayId, TraceFolder, _
                                       RequesterUserId, RequesterMachine, ComServiceId.ToString(), JobKey.ToString) _
                                       & Environment.NewLine & _
                                       String.Format("LogDetailLevel={0}", LogDetailLevel.ToString())

           retstr &= String.Format(", RequestId={0}", RequestId)

           ' Len returns 0 for both Nothing and an empty string, so either case prints (none).
           If Len(RequesterGroups) = 0 Then
               retstr &= ", RequesterGroups=(none)"
           Else
               retstr &= ", RequesterGroups=(present)"
           End If

           Return retstr
       End Function


       Public Function Clone() As MFTTraceRequest
           ' MemberwiseClone copies every field; Guids and the enums are values and strings are
           ' immutable, so the shallow copy shares nothing that can be changed through the
           ' original.
           Dim result As MFTTraceRequest = CType(Me.MemberwiseClone, MFTTraceRequest)
           ' A fresh id makes the copy a separate request rather than a duplicate of the source.
           result.RequestId = Guid.NewGuid()
           Return result
       End Function

   End Class
