Imports System.Runtime.InteropServices

''' <summary>
''' The scheduled starts (CeRunAppAtTime) that the device OS holds, read from its notification
''' database.
''' </summary>
Public Class TNotifications

    ''' <summary>
    ''' One scheduled start of a program.
    ''' </summary>
    Public Class Notification
        Dim dt As DateTime

        Public Sub New(ByVal value As DateTime)
            dt = value
        End Sub

        Public ReadOnly Property DateTime() As DateTime
            Get
                Return dt
            End Get
        End Property
    End Class

    Private Structure CE_NOTIFICATION_INFO_HEADER
        Public hNotification As Integer
        Public dwStatus As Integer
        Public pcent As IntPtr
        Public pceun As IntPtr
    End Structure

    Private Structure CE_NOTIFICATION_TRIGGER
        Public dwSize As Integer
        Public dwType As Integer
        Public dwEvent As Integer
        Public lpszApplication As IntPtr
        Public lpszArguments As IntPtr
        Public stStartTime As TPlatform.SYSTEM_TIME
        Public stEndTime As TPlatform.SYSTEM_TIME
    End Structure

    Private Declare Unicode Function CeGetUserNotificationHandles Lib "coredll.dll" (ByVal rghNotifications() As Integer, ByVal cHandles As Integer, ByRef pcHandlesNeeded As Integer) As Boolean
    Private Declare Unicode Function CeGetUserNotification Lib "coredll.dll" (ByVal hNotification As Integer, ByVal cBufferSize As Integer, ByRef pcBytesNeeded As Integer, ByVal pBuffer As IntPtr) As Boolean

    ''' <summary>
    ''' The start times scheduled for the program whose file name (without extension) is appName,
    ''' or Nothing when there are none.
    ''' </summary>
    Public Shared Function GetNotifications(ByVal appName As String) As Notification()
        Dim count As Integer
        Dim found As New List(Of Notification)

        CeGetUserNotificationHandles(Nothing, 0, count)
        Dim ids(count) As Integer
        CeGetUserNotificationHandles(ids, count, count)
        For i As Integer = 0 To count - 1
            Dim size As Integer
            CeGetUserNotification(ids(i), 0, size, IntPtr.Zero)
            Dim buf As IntPtr = Marshal.AllocHGlobal(size)
            If CeGetUserNotification(ids(i), size, size, buf) Then
                Dim header As CE_NOTIFICATION_INFO_HEADER = Marshal.PtrToStructure(buf, GetType(CE_NOTIFICATION_INFO_HEADER))
                Dim trigger As CE_NOTIFICATION_TRIGGER = Marshal.PtrToStructure(header.pcent, GetType(CE_NOTIFICATION_TRIGGER))
                Dim app As String = Marshal.PtrToStringUni(trigger.lpszApplication)
                app = app.Substring(Math.Max(app.LastIndexOf("/"c), app.LastIndexOf("\"c)) + 1)
                If String.Compare(IO.Path.GetFileNameWithoutExtension(app), appName, True) = 0 Then
                    With trigger.stStartTime
                        found.Add(New Notification(New DateTime(.wYear, .wMonth, .wDay, .wHour, .wMinute, .wSecond)))
                    End With
                End If
            End If
            Marshal.FreeHGlobal(buf)
        Next

        If found.Count = 0 Then Return Nothing
        Return found.ToArray()
    End Function

End Class
