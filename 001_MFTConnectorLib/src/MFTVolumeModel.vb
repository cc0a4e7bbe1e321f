#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?

<System.Runtime.Serialization.DataContractAttribute()> _
Public Class MFTVolumeModel

    Private _VolumeId As Integer
    ''' <summary>
    ''' The Order values set the serialized member sequence; renumbering one changes the layout that
    ''' both sides of the contract expect.
    ''' </summary>
    <System.Runtime.Serialization.DataMember(Order:=1)> _
    Public Property VolumeId() As Integer
        Get
            Return _VolumeId
        End Get
        Set(ByVal value As Integer)
            _VolumeId = value
        End Set
    End Property

    Private _ComputerId As Integer
    <System.Runtime.Serialization.DataMember(Order:=2)> _
    Public Property ComputerId() As Integer
        Get
            Return _ComputerId
        End Get
        Set(ByVal value As Integer)
            _ComputerId = value
        End Set
    End Property

    Private _AgentId As Integer
    <System.Runtime.Serialization.DataMember(Order:=3)> _
    Public Property AgentId() As Integer
        Get
            Return _AgentId
        End Get
        Set(ByVal value As Integer)
            _AgentId = value
        End Set
    End Property

    Private _VolumePath As String
    <System.Runtime.Serialization.DataMember(Order:=4)> _
    Public Property VolumePath() As String
        Get
            Return _VolumePath
        End Get
        Set(ByVal value As String)
            _VolumePath = value
        End Set
    End Property

    ''' <summary>
    ''' Short, as in MFTVolStats, so values outside -32768 to 32767 cannot be held.
    ''' </summary>
    Private _MaxFileCopies As Short
    <System.Runtime.Serialization.DataMember(Order:=5)> _
    Public Property MaxFileCopies() As Short
        Get
            Return _MaxFileCopies
        End Get
        Set(ByVal value As Short)
            _MaxFileCopies = value
        End Set
    End Property

    Private _MaxDiskBusy As Integer
    <System.Runtime.Serialization.DataMember(Order:=6)> _
    Public Property MaxDiskBusy() As Integer
        Get
            Return _MaxDiskBusy
        End Get
        Set(ByVal value As Integer)
            _MaxDiskBusy = value
        End Set
    End Property


    ''' <summary>
    ''' Unlike MFTVolStats, the second line has no indent; a VolumePath of Nothing prints as empty,
    ''' and 1234 prints as 1,234 under an English culture.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(2048)

        sb.Append("MFTVolumeModel ")
        sb.AppendFormat("VolumeId={0:n0}", VolumeId)
        sb.AppendFormat(", ComputerId={0:n0}", ComputerId)
        sb.AppendFormat(", AgentId={0:n0}", AgentId)
        sb.Append(Environment.NewLine)

        sb.AppendFormat("VolumePath={0}", VolumePath)
        sb.AppendFormat(", MaxDiskBusy={0:n0}", MaxDiskBusy)
        sb.AppendFormat(", MaxFileCopies={0:n0}", MaxFileCopies)
        Return sb.ToString

    End Function


End Class

#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42106 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?
