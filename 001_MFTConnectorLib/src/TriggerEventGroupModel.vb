' Holds a trigger event group as a WCF data contract with its id, name, description and AND/OR
' flags. ToString produces a two-line trace that includes ClassSize, and adds the serialized size
' when tracing is on.
Imports System.Runtime.Serialization
Imports System.Text

<DataContract()>
Public Class TriggerEventGroupModel

   <DataMember(Order:=1)>
   Public Property TriggerEventGroupId As Guid

   <DataMember(Order:=2)>
   Public Property GroupName As String

   <DataMember(Order:=3)>
   Public Property GroupDescription As String

   <DataMember(Order:=4)>
   Public Property LogicalOR As Boolean

   ''' <summary>
   ''' This True default applies only to objects built with New, because deserialization skips field
   ''' initializers.
   ''' </summary>
   <DataMember(Order:=5)>
   Public Property LogicalAND As Boolean = True

#Region "Methods"

   Public Overrides Function ToString() As String
      Dim sb As New StringBuilder(2048)

      sb.AppendFormat("TriggerEventGroup GroupName={0}", GroupName)
      sb.AppendFormat(", GroupDescription={0}", GroupDescription)
      sb.AppendFormat(", TriggerEventGroupId={0}", TriggerEventGroupId)
      sb.AppendFormat(", ClassSize={0:n0}", ClassSize)
      If MFTConnector.TraceSerializedSizes Then
         sb.AppendFormat(", SerializedSize={0:n0}", MFTConnector.SerializedSize(Me))
      End If
      sb.AppendLine()

      sb.AppendFormat("LogicalOR={0}", LogicalOR)
      sb.AppendFormat(", LogicalAND={0}", LogicalAND)

      Return sb.ToString
   End Function

   ''' <summary>
   ''' Estimates the size as 8 + 16 + 16 + 4 plus the UTF-8 bytes of GroupName and GroupDescription.
   ''' Empty strings give 44; GroupName "Ops" gives 47.
   ''' </summary>
   Public ReadOnly Property ClassSize() As Integer
      Get
         Dim size As Integer = 8

         size += 1 * 16       ' Guid size is 16
         size += 1 * 16       ' Guid size is 16

         Dim encoding As New System.Text.UTF8Encoding()

         size += 2 * 2
         size += encoding.GetByteCount(GroupName & GroupDescription & "")

         Return size
      End Get
   End Property

#End Region

End Class
