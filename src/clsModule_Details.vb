''' <summary>
''' Holds the identification numbers, versions, modes and channel list of one module as plain
''' settable properties. The constructor zeroes every number, sets OperationMode to Off and starts
''' with an empty channel list, so Set_Channel can append straight away. Channels can be added one
''' at a time with Set_Channel, or replaced wholesale through the Channels setter, which copies the
''' list it is given.
''' </summary>
Public Class clsModule_Details
    Private _ID As UShort
    Private _Master As Boolean
    Private _OpusType As String
    Private _CurrentNo As UShort
    Private _MonthYear As UShort
    Private _ProjectNumber As UShort
    Private _PartsList As Byte
    Private _ElectricalDiagram As Byte
    Private _HardwareVersion As Byte
    Private _SoftwareVersion As Byte
    Private _E2Version As Byte
    Private _OperationMode As OperationMode
    Private _CommunicationType As Communicationtype
    Private _Channels As List(Of clsChannel_Details)
    ''' <summary>
    ''' ID is exposed as Integer but stored as UShort, so a value outside 0 to 65535 throws
    ''' OverflowException when integer overflow checks are on, as they are by default.
    ''' </summary>
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property
    Public Property Master As Boolean
        Get
            Return _Master
        End Get
        Set(value As Boolean)
            _Master = value
        End Set
    End Property
    Public Property OpusType As String
        Get
            Return _OpusType
        End Get
        Set(value As String)
            _OpusType = value
        End Set
    End Property
    Public Property CurrentNo As UShort
        Get
            Return _CurrentNo
        End Get
        Set(value As UShort)
            _CurrentNo = value
        End Set
    End Property
    Public Property MonthYear As UShort
        Get
            Return _MonthYear
        End Get
        Set(value As UShort)
            _MonthYear = value
        End Set
    End Property
    Public Property ProjectNumber As UShort
        Get
            Return _ProjectNumber
        End Get
        Set(value As UShort)
            _ProjectNumber = value
        End Set
    End Property
    Public Property PartsList As Byte
        Get
            Return _PartsList
        End Get
        Set(value As Byte)
            _PartsList = value
        End Set
    End Property
    Public Property ElectricalDiagram As Byte
        Get
            Return _ElectricalDiagram
        End Get
        Set(value As Byte)
            _ElectricalDiagram = value
        End Set
    End Property
    Public Property HardwareVersion As Byte
        Get
            Return _HardwareVersion
        End Get
        Set(value As Byte)
            _HardwareVersion = value
        End Set
    End Property
    Public Property SoftwareVersion As Byte
        Get
            Return _SoftwareVersion
        End Get
        Set(value As Byte)
            _SoftwareVersion = value
        End Set
    End Property
    Public Property E2Version As Byte
        Get
            Return _E2Version
        End Get
        Set(value As Byte)
            _E2Version = value
        End Set
    End Property
    Public Property OperationMode As OperationMode
        Get
            Return _OperationMode
        End Get
        Set(value As OperationMode)
            _OperationMode = value
        End Set
    End Property
    Public Property CommunicationType As Communicationtype
        Get
            Return _CommunicationType
        End Get
        Set(value As Communicationtype)
            _CommunicationType = value
        End Set
    End Property
    Public Property Channels As List(Of clsChannel_Details)
        Get
            ' The getter hands out the live list, so any change a caller makes to it changes this
            ' module's channels.
            Return _Channels
        End Get
        Set(value As List(Of clsChannel_Details))
            ' Assigning replaces the current channels with a copy of the list. Assigning
            ' Nothing throws ArgumentNullException.
            _Channels = New List(Of clsChannel_Details)(value)
        End Set
    End Property

    Public Sub Set_Channel(inpChannel As clsChannel_Details)
        ' Appends without checking for Nothing or duplicates, so the same channel object can
        ' appear twice.
        _Channels.Add(inpChannel)
    End Sub
    Public Sub New()
        Me._ID = 0
        Me._Master = False
        ' _OpusType starts as Nothing, so readers must allow for Nothing until it is set.
        Me._OpusType = Nothing
        Me._CurrentNo = 0
        Me._MonthYear = 0
        Me._ProjectNumber = 0
        Me._PartsList = 0
        Me._ElectricalDiagram = 0
        Me._HardwareVersion = 0
        Me._SoftwareVersion = 0
        Me._E2Version = 0
        Me._OperationMode = OperationMode.Off
        ' _CommunicationType is not assigned in this constructor and keeps Communicationtype's
        ' zero value; _Channels must be created here for Set_Channel to work.
        Me._Channels = New List(Of clsChannel_Details)
    End Sub
End Class
