''' <summary>
''' Power broadcast message
''' </summary>
Public Class POWER_BROADCAST

    ''' <summary>
    ''' Raw power-broadcast buffer, read as an Int32 event type at offset 0, Int32 flags at 4, Int32
    ''' status length at 8, then that many status bytes from offset 12.
    ''' </summary>
    Private m_data() As Byte

    Public Sub New(ByVal size As Integer)
        ' A VB upper bound of size gives size + 1 bytes, so New(12) holds bytes 0–12.
        ReDim m_data(size)
    End Sub

    Public ReadOnly Property Data() As Byte()
        Get
            ' Hands out the same array rather than a copy, so bytes a caller writes into it are
            ' what the properties below decode.
            Return m_data
        End Get
    End Property

    ''' <summary>
    ''' Type of Event
    ''' </summary>
    Public ReadOnly Property Message() As TControls.TPlatform.PowerEventType
        Get
            ' BitConverter decodes in the machine's byte order, and the Int32 is converted to the
            ' enum type.
            Return BitConverter.ToInt32(m_data, 0)
        End Get
    End Property

    ''' <summary>
    ''' Power state flags
    ''' </summary>
    Public ReadOnly Property Flags() As TControls.TPlatform.PowerState
        Get
            Return BitConverter.ToInt32(m_data, 4)
        End Get
    End Property

    ''' <summary>
    ''' Length of SystemPowerState
    ''' </summary>
    Public ReadOnly Property Length() As Integer
        Get
            ' This value sets how many bytes SystemPowerState copies.
            Return BitConverter.ToInt32(m_data, 8)
        End Get
    End Property

    ''' <summary>
    ''' System Power status
    ''' </summary>
    Public ReadOnly Property SystemPowerState() As Byte()
        Get
            ' The Length bytes of status data. For example, Length 8 copies bytes 12–19 into an
            ' 8-byte array.
            Dim stateBuffer(Length - 1) As Byte
            ' BlockCopy throws if 12 + Length runs past the end of m_data.
            Buffer.BlockCopy(m_data, 12, stateBuffer, 0, Length)
            Return stateBuffer
        End Get
    End Property
End Class

Public Class LocalDateTime

    Private Structure SYSTEMTIME
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure

    Private Declare Function SetSystemTime Lib "coredll.dll" _
    Alias "SetSystemTime" (ByRef st As SYSTEMTIME) As Boolean

    Private Declare Sub GetSystemTime Lib "coredll.dll" _
    Alias "GetSystemTime" (ByRef sysTime As SYSTEMTIME)

    Public Shared Sub SetDateTime(ByVal [date] As DateTime)
        Dim st As New SYSTEMTIME()
        st.wYear = CShort([date].Year)
        ' wDayOfWeek is left at zero.
        st.wMonth = CShort([date].Month) 'set properties
        st.wDay = CShort([date].Day)
        st.wHour = CShort([date].Hour)
        st.wMinute = CShort([date].Minute)
        st.wSecond = CShort([date].Second)
        st.wMilliseconds = CShort([date].Millisecond)
        ' SetSystemTime reads the fields as UTC and Kind is never checked, so callers must pass a
        ' UTC value.
        SetSystemTime(st)
    End Sub

    Public Shared Function GetDateTime() As DateTime
        Dim st As New SYSTEMTIME()
        Dim [date] As DateTime
        GetSystemTime(st)
        ' GetSystemTime fills the fields in UTC, but the DateTime built here has Kind Unspecified.
        [date] = New DateTime(st.wYear, st.wMonth, st.wDay, st.wHour, st.wMinute, st.wSecond, st.wMilliseconds)
        Return [date]
    End Function
End Class
