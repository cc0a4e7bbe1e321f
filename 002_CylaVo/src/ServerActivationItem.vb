' A bindable row model for one product's activation state on one computer, holding the licensing
' values that a list or grid shows and edits. Each notifying setter raises PropertyChanged through
' OnPropertyChanged, so WPF bindings refresh. Setters for ProductId and IsActivated also announce
' the computed properties that read them. AllowActivate combines activation state, Type,
' FromPrimaryLicense and ActivationFlags bits to decide whether an activate action is offered.
Imports System.ComponentModel

Public Class ServerActivationItem
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Flags attribute with powers of two lets a filter combine choices, e.g. Activated Or
    ''' Unactivated = 5, tested bit by bit.
    ''' </summary>
    <Flags()>
    Public Enum ActivationDisplayOptions
        Activated = 1
        Deactivated = 2
        Unactivated = 4
    End Enum

    ''' <summary>
    ''' The default product is the one whose workstation rows AllowActivate also checks against
    ''' ANAF_BlockClientActivate.
    ''' </summary>
    Private m_ProductId As SPICommonLib4.SPICommon.ProductIds = SPICommonLib4.SPICommon.ProductIds.CollectionExportTelerik
    Private m_IsActivated As Boolean = False
    Private m_ComputerName As String = ""
    Private m_Status As String = ""
    Private m_Type As String = ""
    Private m_DaysRemaining As String = ""
    Private m_BytesRemaining As String = ""
    Private m_Key As String = ""
    Private _ActivationFlags As SPILicenseLib4.SPILicense.Activations_Flags
    Private _RequestActivation As Boolean
    Private _RequestDeactivation As Boolean
    Private _FromPrimaryLicense As Boolean
    Private _ExpirationString As String = ""

#Region "Properties"

    ''' <summary>
    ''' True only for rows never activated: IsActivated False with Status "" gives True, but Status
    ''' "Deactivated" gives False; it raises no change notification of its own.
    ''' </summary>
    Public ReadOnly Property IsUnactivated As Boolean
        Get
            Return (IsActivated = False AndAlso Status <> "Deactivated")
        End Get
    End Property

    Public Property Key As String
        Get
            Return m_Key
        End Get
        Set(value As String)
            m_Key = value
            OnPropertyChanged("Key")
        End Set
    End Property

    ''' <summary>
    ''' The setter raises no notification, and AllowActivate is re-announced only by the IsActivated
    ''' setter, so set flags, Type and FromPrimaryLicense before IsActivated when the UI must
    ''' reflect them.
    ''' </summary>
    Public Property ActivationFlags As SPILicenseLib4.SPILicense.Activations_Flags
        Get
            Return _ActivationFlags
        End Get
        Set(value As SPILicenseLib4.SPILicense.Activations_Flags)
            _ActivationFlags = value
        End Set
    End Property

    Public Property ProductId As SPICommonLib4.SPICommon.ProductIds
        Get
            Return m_ProductId
        End Get
        Set(value As SPICommonLib4.SPICommon.ProductIds)
            ' ProductShortName and ProductFullName are computed from m_ProductId, so they are
            ' announced here for bindings to re-read them.
            m_ProductId = value
            OnPropertyChanged("ProductId")
            OnPropertyChanged("ProductShortName")
            OnPropertyChanged("ProductFullName")
        End Set
    End Property

    Public ReadOnly Property ProductFullName As String
        Get
            Return cSPI.SPI_ProductNameAndVersionFromId(Me.m_ProductId)
        End Get
    End Property

    Public ReadOnly Property ProductShortName As String
        Get
            Return cSPI.SPI_ProductNameFromId(m_ProductId)
        End Get
    End Property

    Public Property IsActivated As Boolean
        Get
            Return m_IsActivated
        End Get
        Set(value As Boolean)
            ' AllowActivate and AllowDeactivate both read IsActivated, hence the extra
            ' notifications.
            m_IsActivated = value
            OnPropertyChanged("IsActivated")
            OnPropertyChanged("AllowDeactivate")
            OnPropertyChanged("AllowActivate")
        End Set
    End Property

    Public Property RequestActivation As Boolean
        Get
            Return _RequestActivation
        End Get
        Set(value As Boolean)
            _RequestActivation = value
            OnPropertyChanged("RequestActivation")
        End Set
    End Property

    Public Property RequestDeactivation As Boolean
        Get
            Return _RequestDeactivation
        End Get
        Set(value As Boolean)
            _RequestDeactivation = value
            OnPropertyChanged("RequestDeactivation")
        End Set
    End Property

    Public ReadOnly Property AllowActivate As Boolean
        Get
            Dim result As Boolean
            ' Needs not activated, a known Type unless the row came from the primary license, and
            ' the ANAF_BlockActivate bit clear; e.g. IsActivated False, Type "Unknown Type",
            ' FromPrimaryLicense False gives False.
            result = (IsActivated = False AndAlso (Type <> "Unknown Type" OrElse FromPrimaryLicense = True) AndAlso (ActivationFlags And SPILicenseLib4.SPILicense.Activations_Flags.ANAF_BlockActivate) = 0)
            ' Extra rule for the default product: a "Workstation" row is refused when
            ' ANAF_BlockClientActivate is set, even if the line above allowed it.
            If (ProductId = SPICommonLib4.SPICommon.ProductIds.CollectionExportTelerik) AndAlso Type = "Workstation" AndAlso (ActivationFlags And SPILicenseLib4.SPILicense.Activations_Flags.ANAF_BlockClientActivate) <> 0 Then
                result = False
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property AllowDeactivate As Boolean
        Get
            Return IsActivated
        End Get
    End Property

    Public Property FromPrimaryLicense As Boolean
        Get
            Return _FromPrimaryLicense
        End Get
        Set(value As Boolean)
            _FromPrimaryLicense = value
        End Set
    End Property

    Public Property ComputerName As String
        Get
            Return m_ComputerName
        End Get
        Set(value As String)
            m_ComputerName = value
            OnPropertyChanged("ComputerName")
        End Set
    End Property

    Public Property Status As String
        Get
            Return m_Status
        End Get
        Set(value As String)
            m_Status = value
            OnPropertyChanged("Status")
        End Set
    End Property

    Public Property Type As String
        Get
            Return m_Type
        End Get
        Set(value As String)
            m_Type = value
            OnPropertyChanged("Type")
        End Set
    End Property

    Public Property DaysRemaining As String
        Get
            Return m_DaysRemaining
        End Get
        Set(value As String)
            m_DaysRemaining = value
            OnPropertyChanged("DaysRemaining")
        End Set
    End Property

    Public Property ExpirationString As String
        Get
            Return _ExpirationString
        End Get
        Set(value As String)
            ' Unlike the other setters, notifies only when the text actually changes.
            If value <> _ExpirationString Then
                _ExpirationString = value
                OnPropertyChanged("ExpirationString")
            End If
        End Set
    End Property

    Public Property BytesRemaining As String
        Get
            Return m_BytesRemaining
        End Get
        Set(value As String)
            m_BytesRemaining = value
            OnPropertyChanged("BytesRemaining")
        End Set
    End Property

#End Region 'Properties

#Region "Change Event"

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every notifying setter funnels through here, passing the property name as a literal string
    ''' that must match the property for bindings to update.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal propname As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propname))
    End Sub

#End Region
End Class
