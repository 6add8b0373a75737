Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Interop with the device OS (coredll.dll, aygshell.dll): power, input panel, shell, fonts,
''' events, message queues, clock and scheduled starts.
''' </summary>
Public Class TPlatform

    ''' <summary>
    ''' System power state flags (POWER_STATE_*).
    ''' </summary>
    <Flags()> _
    Public Enum PowerState
        [On] = &H10000
        Idle = &H100000
        Suspend = &H200000
    End Enum

    ''' <summary>
    ''' Message of a POWER_BROADCAST.
    ''' </summary>
    Public Enum PowerEventType
        PBT_TRANSITION = 1
    End Enum

    ''' <summary>
    ''' Input panel flags for SIPINFO.fdwFlags.
    ''' </summary>
    Public Enum SIPINFO_STATE
        SIPF_OFF = 0
        SIPSTATE_VISIBLE = 1
        SIP_STATE_INACTIVE = 0
    End Enum

    Public Const EVENT_SET As Integer = 3

    Public Structure SYSTEM_POWER_STATUS_EX
        Public ACLineStatus As Byte
        Public BatteryFlag As Byte
        Public BatteryLifePercent As Byte
        Public Reserved1 As Byte
        Public BatteryLifeTime As Integer
        Public BatteryFullLifeTime As Integer
        Public Reserved2 As Byte
        Public BackupBatteryFlag As Byte
        Public BackupBatteryLifePercent As Byte
        Public Reserved3 As Byte
        Public BackupBatteryLifeTime As Integer
        Public BackupBatteryFullLifeTime As Integer
    End Structure

    Public Structure SYSTEM_POWER_STATUS_EX2
        Public ACLineStatus As Byte
        Public BatteryFlag As Byte
        Public BatteryLifePercent As Byte
        Public Reserved1 As Byte
        Public BatteryLifeTime As Integer
        Public BatteryFullLifeTime As Integer
        Public Reserved2 As Byte
        Public BackupBatteryFlag As Byte
        Public BackupBatteryLifePercent As Byte
        Public Reserved3 As Byte
        Public BackupBatteryLifeTime As Integer
        Public BackupBatteryFullLifeTime As Integer
        ''' <summary>Millivolts.</summary>
        Public BatteryVoltage As Integer
        ''' <summary>Milliamperes, negative while discharging.</summary>
        Public BatteryCurrent As Integer
        Public BatteryAverageCurrent As Integer
        Public BatteryAverageInterval As Integer
        Public BatterymAHourConsumed As Integer
        ''' <summary>Tenths of a degree Celsius.</summary>
        Public BatteryTemperature As Integer
        Public BackupBatteryVoltage As Integer
        Public BatteryChemistry As Byte
    End Structure

    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' cbSize must hold Marshal.SizeOf(SIPINFO) before SipGetInfo and SipSetInfo.
    ''' </summary>
    Public Structure SIPINFO
        Public cbSize As Integer
        Public fdwFlags As Integer
        Public rcVisibleDesktop As RECT
        Public rcSipRect As RECT
        Public dwImDataSize As Integer
        Public pvImData As IntPtr
    End Structure

    Public Structure SYSTEM_TIME
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure

    Public Structure MSGQUEUEOPTIONS
        Public dwSize As Integer
        Public dwFlags As Integer
        Public dwMaxMessages As Integer
        Public cbMaxMessage As Integer
        Public bReadAccess As Integer

        ''' <summary>
        ''' A write queue without a message limit, for messages of up to 1024 bytes.
        ''' </summary>
        Public Sub Initialize()
            dwSize = Marshal.SizeOf(GetType(MSGQUEUEOPTIONS))
            dwFlags = 0
            dwMaxMessages = 0
            cbMaxMessage = 1024
            bReadAccess = 0
        End Sub
    End Structure

    Public Declare Unicode Function SipShowIM Lib "coredll.dll" (ByVal dwFlag As Integer) As Boolean
    Public Declare Unicode Function SipGetInfo Lib "coredll.dll" (ByRef pSipInfo As SIPINFO) As Boolean
    Public Declare Unicode Function SipSetInfo Lib "coredll.dll" (ByRef pSipInfo As SIPINFO) As Boolean
    Public Declare Unicode Function SHFullScreen Lib "aygshell.dll" (ByVal hwndRequester As IntPtr, ByVal dwState As Integer) As Boolean
    Public Declare Unicode Function SHGetSpecialFolderPath Lib "coredll.dll" (ByVal hwndOwner As IntPtr, ByVal lpszPath As StringBuilder, ByVal nFolder As Integer, ByVal fCreate As Boolean) As Boolean
    Public Declare Unicode Function GetSystemPowerState Lib "coredll.dll" (ByVal pBuffer As StringBuilder, ByVal dwBufChars As Integer, ByRef pdwFlags As PowerState) As Integer
    Public Declare Unicode Function SetSystemPowerState Lib "coredll.dll" (<MarshalAs(UnmanagedType.LPWStr)> ByVal psState As String, ByVal StateFlags As Integer, ByVal Options As Integer) As Integer
    Public Declare Unicode Function GetSystemPowerStatusEx2 Lib "coredll.dll" (ByRef pSystemPowerStatusEx2 As SYSTEM_POWER_STATUS_EX2, ByVal dwLen As Integer, ByVal fUpdate As Boolean) As Integer
    Public Declare Unicode Function AddFontResource Lib "coredll.dll" (<MarshalAs(UnmanagedType.LPWStr)> ByVal lpszFilename As String) As Integer
    Public Declare Unicode Function RemoveFontResource Lib "coredll.dll" (<MarshalAs(UnmanagedType.LPWStr)> ByVal lpFileName As String) As Boolean
    Public Declare Unicode Function CreateEvent Lib "coredll.dll" (ByVal lpEventAttributes As Integer, ByVal bManualReset As Boolean, ByVal bInitialState As Boolean, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpName As String) As Integer
    Public Declare Unicode Function EventModify Lib "coredll.dll" (ByVal hEvent As Integer, ByVal func As Integer) As Boolean
    Public Declare Unicode Function WaitForSingleObject Lib "coredll.dll" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    Public Declare Unicode Function CreateMsgQueue Lib "coredll.dll" (<MarshalAs(UnmanagedType.LPWStr)> ByVal lpszName As String, ByRef lpOptions As MSGQUEUEOPTIONS) As Integer
    Public Declare Unicode Function ReadMsgQueue Lib "coredll.dll" (ByVal hMsgQ As Integer, ByVal lpBuffer() As Byte, ByVal cbBufferSize As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal dwTimeout As Integer, ByRef pdwFlags As Integer) As Boolean
    Public Declare Unicode Function RequestPowerNotifications Lib "coredll.dll" (ByVal hMsgQ As Integer, ByVal Flags As Integer) As Integer
    Public Declare Unicode Function CeRunAppAtTime Lib "coredll.dll" (<MarshalAs(UnmanagedType.LPWStr)> ByVal pwszAppName As String, ByRef lpTime As SYSTEM_TIME) As Boolean
    Public Declare Unicode Function WindowFromPoint Lib "coredll.dll" (ByVal Point As Point) As IntPtr

End Class
