' Plain data holders with no behaviour. Each property reads or writes its own private backing
' field, with no validation and no change notification. PolicyResult pairs a Policy with the
' outcome of handling it: a message, a failure flag, a change flag and a previous value. Policy
' carries an ID, a field name, a value and a configuration DataRow. The other three types hold
' file-name, user, serial, channel and timestamp strings. Instances share no state and need no
' call order.
#Region "Public Classes"
''' <summary>
''' Until set, the string fields are Nothing and both flags are False, so a fresh result reads as
''' not failed and unchanged.
''' </summary>
Public Class PolicyResult
    Private _Policy As Policy
    Private _Message As String
    Private _Failed As Boolean
    Private _MadeaChange As Boolean
    Private _PreviousValue As String
    ''' <summary>
    ''' Every member here is Friend, so other assemblies can hold a PolicyResult but cannot read or
    ''' set any of its values.
    ''' </summary>
    Friend Property Policy() As Policy
        Get
            Return _Policy
        End Get
        Set(value As Policy)
            _Policy = value
        End Set
    End Property

    Friend Property Message() As String
        Get
            Return _Message
        End Get
        Set(value As String)
            _Message = value
        End Set
    End Property

    Friend Property Failed() As Boolean
        Get
            Return _Failed
        End Get
        Set(value As Boolean)
            _Failed = value
        End Set
    End Property
    Friend Property MadeaChange() As Boolean
        Get
            Return _MadeaChange
        End Get
        Set(value As Boolean)
            _MadeaChange = value
        End Set
    End Property

    ''' <summary>
    ''' PreviousValue is an independent string, and nothing here copies Policy.Value into it.
    ''' </summary>
    Friend Property PreviousValue() As String
        Get
            Return _PreviousValue
        End Get
        Set(value As String)
            _PreviousValue = value
        End Set
    End Property
End Class
Public Class Policy
    ''' <summary>
    ''' The empty constructor leaves ID at 0 and FieldName, Value and config at Nothing.
    ''' </summary>
    Public Sub New()

    End Sub

    Private _ID As Integer
    ''' <summary>
    ''' ID and Value are Public, while FieldName and config are Friend, so code outside this
    ''' assembly sees only ID and Value.
    ''' </summary>
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property
    Private _FieldName As String
    Friend Property FieldName As String
        Get
            Return _FieldName
        End Get
        Set(value As String)
            _FieldName = value
        End Set
    End Property
    Private _Value As String
    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(value As String)
            _Value = value
        End Set
    End Property
    ''' <summary>
    ''' DataRow is a reference type, so the property stores the caller's row itself, and edits
    ''' through it change that row's table.
    ''' </summary>
    Private _config As DataRow
    Friend Property config() As DataRow
        Get
            Return _config
        End Get
        Set(value As DataRow)
            _config = value
        End Set
    End Property
End Class
#End Region

#Region "Private Classes"
''' <summary>
''' These classes have no access modifier, so at namespace level they default to Friend and are
''' usable only inside this assembly.
''' </summary>
Class AppDataListEntry
    Private AppDataFile As String
    Public Property FileName() As String
        Get
            Return AppDataFile
        End Get
        Set(value As String)
            AppDataFile = value
        End Set
    End Property
End Class
Class UsbWallListEntry
    Private UsbWallFile As String
    Private UsbWallName As String
    Private UsbWallSerial As String
    ''' <summary>
    ''' TimeStamp is kept as a raw string with no parsing or format check, so its format is whatever
    ''' the caller writes.
    ''' </summary>
    Private UsbWallTime As String
    Friend Property FileName() As String
        Get
            Return UsbWallFile
        End Get
        Set(value As String)
            UsbWallFile = value
        End Set
    End Property
    Friend Property UserName() As String
        Get
            Return UsbWallName
        End Get
        Set(value As String)
            UsbWallName = value
        End Set
    End Property
    Friend Property SerialNum() As String
        Get
            Return UsbWallSerial
        End Get
        Set(value As String)
            UsbWallSerial = value
        End Set
    End Property
    Friend Property TimeStamp() As String
        Get
            Return UsbWallTime
        End Get
        Set(value As String)
            UsbWallTime = value
        End Set
    End Property
End Class
''' <summary>
''' The host name, domain, channel and time are all stored as unchecked strings, in the same shape
''' as UsbWallListEntry.
''' </summary>
Class EventLogInfo
    Private TWUserName As String
    Private TWDomain As String
    Private TWChannel As String
    Private TWTimeStamp As String
    Friend Property EvUserName() As String
        Get
            Return TWUserName
        End Get
        Set(value As String)
            TWUserName = value
        End Set
    End Property
    Friend Property EvDomain() As String
        Get
            Return TWDomain
        End Get
        Set(value As String)
            TWDomain = value
        End Set
    End Property
    Friend Property EvChannel() As String
        Get
            Return TWChannel
        End Get
        Set(value As String)
            TWChannel = value
        End Set
    End Property
    Friend Property TimeStamp() As String
        Get
            Return TWTimeStamp
        End Get
        Set(value As String)
            TWTimeStamp = value
        End Set
    End Property
End Class
#End Region
