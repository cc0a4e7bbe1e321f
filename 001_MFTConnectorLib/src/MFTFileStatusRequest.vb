' Defines a serializable request message carrying a command type plus the identifiers, flag
' filters, date window, paging range and sort order for a file-status query, along with details of
' who is asking. Every property is a plain data member serialized by its declared Order, except
' the two date properties, which also clear the DateTimeKind of any value they are given. ToString
' renders the request as a multi-line diagnostic summary that hides the contents of
' RequesterGroups and adds the sort and command-text lines only when they hold something.
Imports System.Runtime.Serialization
Imports System.Text

Imports SPICommonLib4.SPICommon

''' <summary>
''' Only members marked DataMember take part in data contract serialization, so a new property needs
''' the attribute to be sent.
''' </summary>
<DataContract()>
Public Class MFTFileStatusRequest

   Public Enum CommandTypes
      QueryFileStates = 0
      QueryCompleted = 1
      QueryInstances = 2
      QueryAlerts = 3
      QueryVolumes = 4
      QueryRootPaths = 5
      QueryMachines = 6
      QueryRuleSets = 7
      Subscribe = 8
      Unsubscribe = 9
      QuerySubfolders = 10
      QueryJobStatistics = 11
   End Enum

   ''' <summary>
   ''' Stored as Byte, so any new value must stay within 0 to 255.
   ''' </summary>
   Public Enum SortFieldValues As Byte
      None = 0
      EventTimeAsc = 1
      EventTimeDesc = 2
      EventDescAsc = 3
      EventDescDesc = 4
      FileNameAsc = 5
      FileNameDesc = 6
      BytesAsc = 7
      BytesDesc = 8
      DurationAsc = 9
      DurationDesc = 10
      FolderAsc = 11
      FolderDesc = 12
      EventSeverityAsc = 13
      EventSeverityDesc = 14
   End Enum

   ''' <summary>
   ''' Values are single bits so callers can OR several together; Flags makes the enum's ToString
   ''' list the set names, as ToString below relies on.
   ''' </summary>
   <Flags()>
   Public Enum MFTFileStatusRequest_Flags
      None = &H0
      ReturnUnresolvedAlerts = &H1
      ReturnResolvedAlerts = &H2
      ExcludeAlertTypeList = &H4
      CommandTextFilters = &H8
      IncludeQueuedActions = &H10
      ReturnFiles = &H20
      IncludeDeleted = &H40
      ContinueRequest = &H80
      IncludeAdds = &H100
      IncludeReplaced = &H200
      IncludeDeletes = &H400
      IncludeAlters = &H800
      IncludeStatusChanges = &H1000
      ProcessSubfolders = &H2000
      DBUpdates = &H4000
      IncludeOther = &H8000I
      OnlySystemAlerts = &H10000
      FromEndpoint = &H20000
   End Enum

   ''' <summary>
   ''' Defaults for the date window when a caller never sets LowDate or HighDate; the setters below
   ''' do not run for these initial values.
   ''' </summary>
   Private _LowDate As Date = #1/1/1900#
   Private _HighDate As Date = #12/31/2078#

   ''' <summary>
   ''' Order fixes each member's position in the serialized form, so changing these numbers can
   ''' break exchange with peers built against the current numbering.
   ''' </summary>
   <DataMember(Order:=1)> Public Property RequestId As System.Guid
   <DataMember(Order:=2)> Public Property RootPathId As System.Guid
   <DataMember(Order:=3)> Public Property RuleSetId As System.Guid

   <DataMember(Order:=4)> Public Property VolumeId As Integer
   <DataMember(Order:=5)> Public Property ParentFolderId As Long
   <DataMember(Order:=6)> Public Property InstanceId As Long
   <DataMember(Order:=7)> Public Property SubfolderPath As String
   <DataMember(Order:=8)> Public Property Flags As MFTFileStatusRequest_Flags

   <DataMember(Order:=9)> Public Property RequesterProgramType As SPIProgramIds
   <DataMember(Order:=10)> Public Property RequesterJobId As System.Guid
   <DataMember(Order:=11)> Public Property RequesterUserId As String
   <DataMember(Order:=12)> Public Property RequesterMachine As String
   <DataMember(Order:=13)> Public Property RequesterGroups As String
   <DataMember(Order:=14)> Public Property RequesterConnectorId As System.Guid
   <DataMember(Order:=15)> Public Property RequesterCultureId As String

   <DataMember(Order:=30)> Public Property CommandType As CommandTypes
   <DataMember(Order:=31)> Public Property CommandText As String

   <DataMember(Order:=32)>
   Public Property LowDate As Date
      Get
         Return _LowDate
      End Get
      Set(value As Date)
         ' Dropping the kind means the stored value no longer says whether it was local or UTC, so
         ' it serializes and prints without a time zone conversion.
         _LowDate = Date.SpecifyKind(value, DateTimeKind.Unspecified)
      End Set
   End Property

   <DataMember(Order:=33)>
   Public Property HighDate As Date
      Get
         Return _HighDate
      End Get
      Set(value As Date)
         _HighDate = Date.SpecifyKind(value, DateTimeKind.Unspecified)
      End Set
   End Property

   <DataMember(Order:=34)> Public Property RangeStart As Integer
   <DataMember(Order:=35)> Public Property RangeNumRecords As Integer

   <DataMember(Order:=40)> Public Property ServerId As Integer
   <DataMember(Order:=41)> Public Property FileId As Long
   <DataMember(Order:=42)> Public Property EventSeverity As EventSeverity
   <DataMember(Order:=43)> Public Property AlteredBy As String

   ''' <summary>
   ''' May be Nothing when not set; ToString checks for this before reading it.
   ''' </summary>
   <DataMember(Order:=44)> Public Property SortFields As List(Of SortFieldValues)
   <DataMember(Order:=45)> Public Property GroupId As System.Guid
   <DataMember(Order:=46)> Public Property ExecId As Long
   <DataMember(Order:=47)> Public Property TotalItemsReported As Integer

   Public Overrides Function ToString() As String
      Dim lBuilder As New StringBuilder(2048)
      lBuilder.Append("MFTFileStatusRequest ")
      lBuilder.AppendFormat("CommandType={0}", Me.CommandType)
      lBuilder.AppendFormat(", RequestId={0}", Me.RequestId)
      ' The n0 format adds group separators and no decimals, for example 1234567 prints as
      ' 1,234,567 under an English culture.
      lBuilder.AppendFormat(", ServerId={0:n0}", Me.ServerId)
      lBuilder.AppendFormat(", RootPathId={0}", Me.RootPathId)
      lBuilder.Append(Environment.NewLine)

      lBuilder.Append("    ")
      lBuilder.AppendFormat("VolumeId={0:n0}", Me.VolumeId)
      lBuilder.AppendFormat(", ParentFolderId={0:n0}", Me.ParentFolderId)
      lBuilder.AppendFormat(", FileId={0:n0}", Me.FileId)
      lBuilder.AppendFormat(", InstanceId={0:n0}", Me.InstanceId)
      lBuilder.Append(Environment.NewLine)

      lBuilder.Append("    ")
      lBuilder.AppendFormat("GroupId={0}", Me.GroupId)
      lBuilder.AppendFormat(", ExecId={0:n0}", Me.ExecId)
      lBuilder.Append(Environment.NewLine)

      lBuilder.Append("    ")
      lBuilder.AppendFormat("SubfolderPath={0}", Me.SubfolderPath)
      lBuilder.Append(Environment.NewLine)

      lBuilder.Append("    ")
      lBuilder.AppendFormat("Flags={0}", Me.Flags)
      lBuilder.AppendFormat(", RequesterProgramType={0}", Me.RequesterProgramType)
      lBuilder.AppendFormat(", RequesterConnectorId={0}", Me.RequesterConnectorId)
      lBuilder.AppendFormat(", RuleSetId={0}", Me.RuleSetId)
      lBuilder.Append(Environment.NewLine)

      lBuilder.Append("    ")
      lBuilder.AppendFormat("RequesterUserId={0}", Me.RequesterUserId)
      lBuilder.AppendFormat(", RequesterMachine={0}", Me.RequesterMachine)
      lBuilder.AppendFormat(", RequesterJobId={0}", Me.RequesterJobId)
      ' Dates print in the current culture's default format, so the text differs between machines.
      lBuilder.AppendFormat(", LowDate={0}", Me.LowDate)
      lBuilder.AppendFormat(", HighDate={0}", Me.HighDate)
      lBuilder.Append(Environment.NewLine)

      lBuilder.Append("    ")
      lBuilder.AppendFormat("RangeStart={0:n0}", Me.RangeStart)
      lBuilder.AppendFormat(", RangeNumRecords={0:n0}", Me.RangeNumRecords)
      lBuilder.AppendFormat(", EventSeverity={0}", Me.EventSeverity)
      lBuilder.AppendFormat(", AlteredBy={0}", Me.AlteredBy)
      ' Len returns 0 for Nothing as well as for an empty string, so both print (none); only
      ' presence is shown, never the group text.
      If Len(Me.RequesterGroups) = 0 Then
         lBuilder.Append(", RequesterGroups=(none)")
      Else
         lBuilder.Append(", RequesterGroups=(present)")
      End If

      If Me.SortFields IsNot Nothing Then
         If Me.SortFields.Count > 0 Then
            lBuilder.Append(Environment.NewLine)
            lBuilder.Append("    ")
            lBuilder.Append("SortFields=")
            For Each lItem As SortFieldValues In Me.SortFields
               lBuilder.Append(lItem.ToString())
               lBuilder.Append(", ")
            Next
            ' Removes the trailing comma and space; with EventTimeAsc and BytesDesc the text ends
            ' "EventTimeAsc, BytesDesc, " and becomes "EventTimeAsc, BytesDesc". The Count check
            ' above guarantees at least two characters were appended.
            lBuilder.Length -= 2
         End If
      End If

      ' Len again treats Nothing as empty, so no line is added when CommandText is unset.
      If Len(Me.CommandText) > 0 Then
         lBuilder.Append(Environment.NewLine)
         lBuilder.Append("    ")
         lBuilder.AppendFormat("CommandText={0}", Me.CommandText)
      End If

      Return lBuilder.ToString()
   End Function

End Class
