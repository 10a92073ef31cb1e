' Declares coredll entry points that list user notification handles and read one notification into
' a caller's buffer, along with a Notification structure that pairs a date with a handle.
Imports System
Imports System.Runtime.InteropServices
Public Class TNotifications
    <StructLayout(LayoutKind.Sequential)> Public Structure Notification
        Public DateTime As Date
        Public OShandle As IntPtr
    End Structure

    Private Declare Function CeGetUserNotificationHandles Lib "coredll.dll" (ByVal rghNotifications() As IntPtr, ByVal cHandles As UInt32, ByRef pcHandlesNeeded As UInt32) As Boolean
    Private Declare Function CeGetUserNotification Lib "coredll" (ByVal hNotification As IntPtr, ByVal cBufferSize As UInteger, ByRef pcBytesNeeded As Integer, ByVal pBuffer As IntPtr) As Boolean
End Class
