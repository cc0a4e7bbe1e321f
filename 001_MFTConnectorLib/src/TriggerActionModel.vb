' Holds one trigger action as a WCF data contract: its identifiers, sequencing and timing, and its
' source and destination agent paths. The DataMember Order values fix the element order on the
' wire. ToString builds a multi-line trace text that includes the estimate from ClassSize. It adds
' the serialized size only when MFTConnector.TraceSerializedSizes is on.
Imports System.Runtime.Serialization
Imports System.Text

<DataContract()>
Public Class TriggerActionModel

   <DataMember(Order:=1)>
   Public Property TriggerActionId As Guid

   <DataMember(Order:=2)>
   Public Property TriggerId As Guid

   <DataMember(Order:=3)>
   Public Property ActionName As String

   <DataMember(Order:=4)>
   Public Property ActionDescription As String

   <DataMember(Order:=5)>
   Public Property ActionText As String

   <DataMember(Order:=6)>
   Public Property IsBusy As Boolean

   <DataMember(Order:=7)>
   Public Property ActionSeq As Int16

   <DataMember(Order:=8)>
   Public Property ActionType As Int16

   <DataMember(Order:=9)>
   Public Property ActionDelay As Int16

   <DataMember(Order:=10)>
   Public Property PriorityAdjust As Int16

   <DataMember(Order:=11)>
   Public Property SourceAgentId As Integer

   <DataMember(Order:=12)>
   Public Property SourcePath As String

   <DataMember(Order:=13)>
   Public Property DestAgentId As Integer

   <DataMember(Order:=14)>
   Public Property DestPath As String

   ''' <summary>
   ''' DataContractSerializer does not run field initializers when deserializing, so this True
   ''' default holds only for objects built with New.
   ''' </summary>
   <DataMember(Order:=15)>
   Public Property OnlyOnSuccess As Boolean = True

#Region "Methods"

   Public Overrides Function ToString() As String
      Dim sb As New StringBuilder(2048)

      sb.AppendFormat("TriggerAction ActionName={0}", ActionName)
      sb.AppendFormat(", TriggerActionId={0}, TriggerId={1}", TriggerActionId, TriggerId)
      sb.AppendFormat(", ClassSize={0:n0}", ClassSize)
      ' Computing the serialized size costs a serialization pass, so it happens only when that
      ' tracing flag is set.
      If MFTConnector.TraceSerializedSizes Then
         sb.AppendFormat(", SerializedSize={0:n0}", MFTConnector.SerializedSize(Me))
      End If
      sb.AppendLine()

      sb.AppendFormat("IsBusy={0}", IsBusy)
      sb.AppendFormat(", ActionType={0}", ActionType)
      sb.AppendFormat(", ActionSeq={0:n0}", ActionSeq)
      sb.AppendFormat(", ActionDescription={0}", ActionDescription)
      sb.AppendLine()

      sb.AppendFormat("ActionDelay={0:n0}", ActionDelay)
      sb.AppendFormat(", PriorityAdjust={0:n0}", PriorityAdjust)
      sb.AppendFormat(", OnlyOnSuccess={0}", OnlyOnSuccess)
      ' Len returns 0 for Nothing as well as for empty strings, so each optional line is skipped
      ' in both cases.
      If Len(ActionText) > 0 Then
         sb.AppendLine()
         sb.AppendFormat("ActionText={0}", ActionText)
      End If

      If Len(SourcePath) > 0 Then
         sb.AppendLine()
         sb.AppendFormat("SourceAgentId={0:n0}", SourceAgentId)
         sb.AppendFormat(", SourcePath={0}", SourcePath)
      End If

      If Len(DestPath) > 0 Then
         sb.AppendLine()
         sb.AppendFormat("DestAgentId={0:n0}", DestAgentId)
         sb.AppendFormat(", DestPath={0}", DestPath)
      End If

      Return sb.ToString
   End Function

   ''' <summary>
   ''' Estimates the size as 32 + 40 + 32 + 10 plus the UTF-8 byte count of the five strings joined;
   ''' Nothing joins as empty. All-empty strings give 114; ActionName "Copy" alone gives 118.
   ''' </summary>
   Public ReadOnly Property ClassSize() As Integer
      Get
         Dim size As Integer = 32

         size += 5 * 8
         size += 4 * 8

         Dim encoding As New System.Text.UTF8Encoding()

         size += 5 * 2
         size += encoding.GetByteCount(ActionName & ActionDescription & ActionText & SourcePath & DestPath & "")

         Return size
      End Get
   End Property

   ''' <summary>
   ''' With no explicit values, the members number 0 through 5 in the order listed.
   ''' </summary>
   Public Enum TriggerAction_Types
      CopyFile
      CopyFolder
      RunHubScript
      RunRemoteScript
      DeleteFile
      DeleteFolder
   End Enum
#End Region

End Class
