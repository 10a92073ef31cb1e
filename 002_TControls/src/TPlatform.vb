Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Holds only shared declarations for coredll.dll and aygshell.dll plus the enums and structures
''' they marshal. It keeps no state, so callers use the members through the type name.
''' </summary>
Public Class TPlatform

#Region "PowerAPI"

#Region "Enumerations"

#Region "PowerEventType"
    ''' <summary>
    ''' Each value is a separate bit, so several can be Or-ed together into the flags argument of
    ''' RequestPowerNotifications to choose which broadcasts arrive in the message queue.
    ''' </summary>
    Public Enum PowerEventType As Integer
        ' The constant PBT_TRANSITION indicates that the system is
        ' transitioning into a new power state.
        ' Specifically, for the Pocket PC and Windows CE operating systems,
        ' this constant is returned when the user removes the battery
        ' after having plugged the device into an AC power source.
        ' When the user removes the battery, the state is transitioned
        ' from Battery to AC. The LParam member of the MSGQUEUEMSG
        ' structure points to a POWER_BROADCAST structure and the Flags
        ' member will contain POWER_STATE_ON, indicating that the
        ' system returned to the ON state.
        PBT_TRANSITION = &H1

        ' PBT_RESUME is sent after the system resumes from a
        ' suspended state or returns to the ON state.
        PBT_RESUME = &H2

        ' PBT_POWERSTATUSCHANGE indicates that there has been a
        ' change in the power status of the device. This could occur
        ' when the battery voltage changes or switches from AC to Battery.
        ' The LParam member of the MSGQUEUEMSG structure points
        ' to a POWER_BROADCAST structure. The Flags member will
        ' contain POWER_STATUS_BATTERY or POWER_STATUS_AC.
        PBT_POWERSTATUSCHANGE = &H4

        ' PBT_POWERINFOCHANGE is sent when there has been a change
        ' in the power information that does not affect the power status
        ' change. For example, this change might occur when the
        ' main battery capacity in a power pack device decreases.
        ' The LParam member of the MSGQUEUEMSG structure points
        ' to a POWER_BROADCAST_POWER_INFO structure.
        ' The Flags member of POWER_BROADCAST_POWER_INFO contains
        ' POWER_SOURCE_AC or POWER_SOURCE_BATTERY, depending on the
        ' current power source.
        PBT_POWERINFOCHANGE = &H8
    End Enum
#End Region

#Region "PowerState"
    ''' <summary>
    ''' The values are distinct bits above the low 16, so a returned pFlags can carry several states
    ''' at once. Test each one with And rather than comparing with =.
    ''' </summary>
    <Flags()> _
    Public Enum PowerState As Integer
        ' Device on
        POWER_STATE_ON = &H10000

        ' Device is off, but RAM is on and refreshed.
        POWER_STATE_OFF = &H20000

        ' Low power mode: everything off except refresh circuitry
        ' and possibly self refresh RAM. A wakeup event of some
        ' sort is required to restore the system to the POWER_STATE_ON
        ' or POWER_STATE_USERIDLE states.
        POWER_STATE_CRITICAL = &H40000

        ' Effectively sets the system to a cold start state. On wakeup,
        ' the system boots into bootloader.
        POWER_STATE_BOOT = &H80000

        ' Identical to the POWER_STATE_USERIDLE state
        ' Display is off
        POWER_STATE_IDLE = &H100000


        ' Indicates hibernating or suspend state.
        POWER_STATE_SUSPEND = &H200000


        ' Same as POWER_STATE_ON, except set to an unattended mode.
        ' Power manager notifications:
        ' On resume from suspend, the PBT_RESUME notification code is broadcast
        ' with all applications if the system success-fully resumed automatically after the power
        ' button is pressed. For the user-initiated resume case, PBT_TRANSITION is sent
        ' with the POWER_STATE_UNATTENDED flag.
        POWER_STATE_UNATTENDED = &H400000

        ' Power has been forcefully removed from the system. A wakeup
        ' event of some sort is required to restore the system to the POWER_STATE_UNATTENDED
        ' state. All devices are notified with the PBT_POWERSTATEN
        ' constant when entering POWER_STATE_RESET and after
        ' resuming from POWER_STATE_RESET.
        POWER_STATE_RESET = &H800000

        ' Not used in the Microsoft Windows CE operating systems.
        ' IN MSDN its said :
        '       System is on, but turns off particular devices, such as the
        '       display and disk, to conserve power.
        ' but in fact this constant is identical to POWER_STATE_IDLE (see this constants
        ' for more see next paragraph).
        ' In Microsoft Windows CE .NET 4.1 and Pocket PC 2003 the POWER_STATE_IDLE
        ' 0x00100000 meaning the display is dimmed and
        '       the system is idle because there has been no keyboard, mouse,
        '       or touch screen activity for an extended period of time ,   
        ' so setting the POWER_STATE_USERIDLE can be equivalent to setting the POWER_STATE_IDLE
        POWER_STATE_USERIDLE = &H1000000

        ' Backlight is on (the normal state). 
        ' The user brought the device out of backlight off and into backlight on, which
        ' caused both the PBT_TRANSITION and PBT_RESUME notifications to be triggered.
        ' On Pocket PC 2003 the PBT_RESUME notifications is followed with the PBT_POWERINFOCHANGE.
        POWER_STATE_BACKLIGHTON = &H2000000

        ' Device requires password to turn it on
        POWER_STATE_PASSWORD = &H10000000

    End Enum
#End Region

#Region "ACLineStatus"
    ''' <summary>
    ''' Declared As Byte so that, used as a field type, it keeps the one-byte width of the native AC
    ''' line status member and the following fields stay at their offsets.
    ''' </summary>
    Public Enum ACLineStatus As Byte
        ' Not connected to AC.
        ' On Pocket PC it means:
        '       The mobile device is not connected to an external power source; it is operating 
        '       on battery power.
        Offline = 0
        ' Connected to AC.
        ' On Pocket PC it means :
        '       The mobile device is connected to an external power supply.
        '       Using AC power may automatically charge the battery, depending on the user-interface design.
        Online = 1
        ' On Pocket PC BackUp Power means:
        ' The main battery is low or the system is running on backup power.
        BackUp = 2
        ''' <summary>
        ''' 255 is the largest value a Byte can hold, so any widening of this enum's base type would
        ''' shift the layout of SYSTEM_POWER_STATUS_EX2.
        ''' </summary>
        Unknown = 255
        ' The only clue about exacly meaning of this parameter is here
        ' "Windows Mobile 2003 SDK / SDK Componets Tools and Functionality /
        ' Smartphone and Pocket PC Authentication Runtime / Use the PowerManager Namespace in Managed Code"
        'etc.
        ' Here is written:
        ' Value    Meaning 
        ' 0        AC power source connected; 
        ' 1        AC power source not connected; 
        ' 2        Unknown power source.

    End Enum
#End Region

#End Region

#Region "Structures"

#Region "SYSTEM_TIME"
    ''' <summary>
    ''' Field order and the 16-bit Short width must match the native time structure: 8 fields x 2
    ''' bytes = 16 bytes. It is passed by reference to CeRunAppAtTime and embedded twice in
    ''' CE_NOTIFICATION_TRIGGER.
    ''' </summary>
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
#End Region

#Region "SYSTEM_POWER_STATUS_EX"
    ''' <summary>
    ''' Sequential layout must mirror the native structure exactly. Four bytes, two Integers, four
    ''' bytes and two Integers give 24 bytes with every Integer on a 4-byte boundary. Reordering or
    ''' resizing a field corrupts every value read after it.
    ''' </summary>
    Public Structure SYSTEM_POWER_STATUS_EX

        ' AC power status. This member can be ACOnline,
        ' ACOffline, or ACUnknown.
        Public ACLineStatus As Byte

        ' Battery charge status. This member can be any combination
        ' of the following values:
        ' Battery Flag Description
        ' High Battery power is high(66 percent to 100 percent).
        ' Low Battery power is low (33 percent or less of full).
        ' Critical Battery power is critically low.
        ' Charging Battery is charging.
        ' No Battery No battery is present.
        ' Unknown Battery The state is Unknown.
        Public BatteryFlag As Byte

        ' Percentage of full battery charge remaining. This member
        ' can be a value in the range 0 to 100, or 255 if the status
        ' is unknown. All other values are reserved.
        Public BatteryLifePercent As Byte

        ' Reserved; set to 0.
        Public Reserved1 As Byte

        ' Number of seconds of battery life remaining, or
        ' UNKNOWN_BATTERY_LIFE if not known.
        Public BatteryLifeTime As Integer

        ' Number of seconds of battery life when at full charge, or
        ' UNKNOWN_BATTERY_LIFE if not known.
        Public BatteryFullLifeTime As Integer

        ' Reserved; set to 0.
        Public Reserved2 As Byte

        ' Backup power status. This member can be any combination
        ' of the following values.
        ' Backup Power Flag Description
        ' High Level power is high (66 percent to 100 percent).
        ' Low Level power is low (33 percent or less of full).
        ' Critic Level power is critically low.
        ' Charging Power is charging.
        ' No Battery No power source is present.
        ' Unknown Status The state is unknown.
        ' Value is based on BATTERY_FLAG_xxx constants.
        Public BatteryBackupFlag As Byte

        ' Percentage of full power remaining. This member can be
        ' a value in the range 0 to 100, or 255 if the status is
        ' unknown. All other values are reserved. Value is based
        ' on BATTERY_PERCETAGE_UNKNOWN.
        Public BackupBatteryLifePercent As Byte

        ' Reserved; set to 0.
        Public Reserved3 As Byte

        ' Number of seconds of backup power remaining, or
        ' UNKNOWN_BATTERY_LIFE if not known.
        Public BackupBatteryLifeTime As Integer

        ' Number of seconds of backup power when at full charge,
        ' or UNKNOWN_BATTERY_LIFE if not known.
        Public BackupBatteryFullLifeTime As Integer
    End Structure
#End Region

#Region "SYSTEM_POWER_STATUS_EX2"
    ''' <summary>
    ''' Starts with the same 24-byte layout as SYSTEM_POWER_STATUS_EX and appends seven Integers and
    ''' one Byte. The trailing Byte is padded, so Marshal.SizeOf reports 56 bytes, which is the
    ''' length to pass as dwLen.
    ''' </summary>
    Public Structure SYSTEM_POWER_STATUS_EX2

        ' AC power status. This member can be ACOnline,
        ' ACOffline, or ACUnknown.
        Public ACLineStatus As ACLineStatus

        ' Battery charge status. This member can be any combination
        ' of the following values:
        ' Battery Flag Description
        ' High Battery power is high (66 percent to 100 percent).
        ' Low: Battery power is low (33 percent or less of full).
        ' Critical Battery power is critically low.
        ' Charging Battery is charging.
        ' No Battery No battery is present.
        ' Unknown Battery The status is unknown.
        ' Value is based on BATTERY_FLAG_xxx constants.
        Public BatteryFlag As Byte

        ' Percentage of full battery charge remaining. This member
        ' can be a value in the range 0 to 100, or 255 if the status
        ' is unknown. All other values are reserved.
        Public BatteryLifePercent As Byte

        ' Reserved; set to 0.
        Public Reserved1 As Byte

        ' Number of seconds of battery life remaining, or
        ' UNKNOWN_BATTERY_LIFE if not known.
        Public BatteryLifeTime As Integer

        ' Number of seconds of battery life when at full charge, or
        ' UNKNOWN_BATTERY_LIFE if not known.
        Public BatteryFullLifeTime As Integer

        ' Reserved; set to 0.
        Public Reserved2 As Byte

        ' Backup power status. This member can be any combination
        ' of the following values.
        ' Backup Power Flag Description
        ' High Level power is high (66 percent to 100 percent).
        ' Low Level power is low (33 percent or less of full).
        ' Critic Level power is critically low.
        ' Charging Power is charging.
        ' No Battery No power source is present.
        ' Unknown Status The status is unknown.
        ' Value based on BATTERY_FLAG_xxx constants.
        Public BackupBatteryFlag As Byte

        ' Percentage of full power remaining. This member can be
        ' a value in the range 0 to 100, or 255 if this status is
        ' unknown. All other values are reserved.
        Public BackupBatteryLifePercent As Byte

        ' Reserved; set to 0.
        Public Reserved3 As Byte

        ' Number of seconds of backup power remaining, or
        ' UNKNOWN_BATTERY_LIFE if not known.
        Public BackupBatteryLifeTime As Integer

        ' Number of seconds of backup power when at full charge,
        ' or UNKNOWN_BATTERY_LIFE if not known.
        Public BackupBatteryFullLifeTime As Integer

        ' Voltage of the main battery pack, in millivolts.
        ' A value of 1 means the battery voltage is small; 0 means
        ' voltage is unknown; and 255 indicates an error condition.
        Public BatteryVoltage As Integer

        ' Average current of the main battery pack. Units are milliamperes,
        ' with negative numbers representing discharge current.
        ' A value of 1 means the average current is small; 0 means
        ' average current is unknown; and -2,000,000,000 indicates
        ' an error condition.
        Public BatteryCurrent As Integer

        ' Average current since the last call to GetSystemPowerStatusEx2
        ' with fUpdate set to TRUE. A positive number indicates
        ' charging and a negative number indicates discharging.
        ' A value of 1 means the average current is small; 0
        ' means average current is unknown; and -2,000,000,000
        ' indicates an error condition.
        Public BatteryAverageCurrent As Integer

        ' Time between recording BatteryAverageCurrent values,
        ' in milliseconds. A value of 0 means the average value
        ' interval is unknown.
        Public BatteryAverageInterval As Integer

        ' Average of the battery life percentage values. This number
        ' is the same as BatteryLifePercent when fUpdate is set
        ' to TRUE.
        ' A value of 1 means the average percent is low; 0 means
        ' the capacity was not read; and -2000000000 indicates
        ' an error condition.
        Public BatterymAHourConsumed As Integer

        ' Temperature of the main battery pack in 10ths of a degree
        ' Celsius.
        ' The range is -2000000000 to 2000000000. 0 means the
        ' temperature is unknown.
        Public BatteryTemperature As Integer

        ' Voltage of the backup battery pack, in millivolts.
        ' A value of 1 means the battery voltage is small; 0 means
        ' voltage is unknown.
        Public BackupBatteryVoltage As Integer

        ' Type of main battery pack. Values are
        ' BATTERY_CHEMISTRY_xxx constants.
        Public BatteryChemistry As Byte
    End Structure
#End Region

#Region "CE_USER_NOTIFICATION"
    ''' <summary>
    ''' The strings are marshalled as pointers to platform strings (Unicode on Windows CE), so the
    ''' managed layout holds pointers in place of characters.
    ''' </summary>
    Public Structure CE_USER_NOTIFICATION
        ' Services the APIs access flags, some of which are mutually exclusive.
        Public ActionFlags As UInt32
        ' Title and text to display in the dialog box.
        <MarshalAs(UnmanagedType.LPTStr)> Public pwszDialogTitle As String
        <MarshalAs(UnmanagedType.LPTStr)> Public pwszDialogText As String
        ' Pointer to the sound to be played.
        <MarshalAs(UnmanagedType.LPTStr)> Public pwszSound As String
        ' Length of the pwszSound string. 
        Public nMaxSound As UInt32
        ' Reserved fields
        Public dwReserved As UInt32
    End Structure
#End Region

#Region "Event API functions"
    ''' <summary>
    ''' Values are consecutive: EVENT_PULSE = 1, then EVENT_RESET = 2 and EVENT_SET = 3 by implicit
    ''' increment. Inserting or reordering a member changes the number passed to EventModify.
    ''' </summary>
    Public Enum EventFlags As Integer
        EVENT_PULSE = 1
        EVENT_RESET
        EVENT_SET
    End Enum
#End Region
#Region "CE_NOTIFICATION_TRIGGER"
    ''' <summary>
    ''' dwSize has to be set to the marshalled size of this structure before it is handed to the
    ''' native side. With two embedded 16-byte times that is 52 bytes on a 32-bit device.
    ''' </summary>
    Public Structure CE_NOTIFICATION_TRIGGER
        ' The size of the structure.
        Public dwSize As UInt32

        ' The type of notification. This value can be one of the following: 
        ' CE_NOTIFICATION_TYPE_EVENT 
        ' CE_NOTIFICATION_TYPE_TIME 
        Public dwType As UInt32

        ' The type of system event for which to notify. This member can be one of the following values: 
        ' EVENT_DRIVE_CHANGE 
        '       Specifies either a USB (Universal Serial Bus) or SD/MMC memory card being inserted or
        '       removed from storage. A USB storage device is built using a memory card and a card reader,
        '       as in a digital camera. The USB storage device is a logical device recognized by the operating
        '       system as a device directly attached or mapped as a drive. 
        ' EVENT_RS232_DETECTED 
        '       Cradle detected on RS232 serial port. 
        ' EVENT_RESTORE_END 
        '       The restore process is completed, either from a cold boot or the restore application. 
        '       For a cold boot, note that when the application starts, the following events occur: 
        '       EVENT_RESTORE_BEGIN, EVENT_RESTORE_END, CE_EVENT_USER_NOTIFICATION. 
        ' EVENT_DEVICE_CHANGE 
        '       A block device is connected or disconnected. This notification is sent during initialization
        '       for any storage device present at boot and whenever a new storage device is attached, 
        '       for example in response to a user plugging in a CF card. 
        ' EVENT_TIME_CHANGE 
        '       Triggers when the system time is changed by the user or by a network time update. 
        ' EVENT_TIMEZONE_CHANGE 
        '       Triggers when the timezone is changed. 
        ' EVENT_SYNCHRONIZE_START 
        '       Triggers when synchronization with a desktop computer starts. Active synchronization occurs when
        '       the mobile device is in the cradle or connected to the desktop computer. 
        ' If the dwType member is CE_NOTIFICATION_TYPE_TIME, dwEvent can be set to 0. 
        Public dwEvent As UInt32

        ' The string pointer to the application to start. This member can be NULL. 
        <MarshalAs(UnmanagedType.LPTStr)> Public lpszApplication As String

        ' The string pointer to the command-line parameters. This member can be NULL. 
        <MarshalAs(UnmanagedType.LPTStr)> Public lpszArguments As String

        ' The time relative to the current local time of day to start the application. 
        ' The wDayOfWeek field of the SYSTEM_TIME structure is ignored, if set. 
        ' If dwType is CE_NOTIFICATION_TYPE_EVENT, this member can be NULL. 
        Public stStartTime As SYSTEM_TIME

        ' The time relative to the current local time of day at which the notification should be discarded. 
        ' If dwType is CE_NOTIFICATION_TYPE_EVENT or the appropriate value has no valid value, this member can be NULL. 
        Public stEndTime As SYSTEM_TIME
    End Structure
#End Region
#Region "CE_NOTIFICATION_INFO_HEADER"
    Public Structure CE_NOTIFICATION_INFO_HEADER
        ' The handle to the Notification request file. 
        ' You must use this member when calling CloseHandle to close the Notification request file read from the registry.
        Public hNotification As IntPtr
        ' Reserved; do not use.
        Public dwStatus As UInt32
        ' Reserved; do not use.
        Public pcent As IntPtr
        ' Reserved; do not use.
        Public pceun As IntPtr
    End Structure
#End Region


#End Region

#End Region

    ''' <summary>
    ''' Returns the number of fonts added, or 0 when the file could not be loaded. A font added this
    ''' way should be removed with RemoveFontResource using the same file name.
    ''' </summary>
    Public Declare Function AddFontResource Lib "coredll.dll" (ByVal lpszFilename As String) As Integer

    Public Declare Function RemoveFontResource Lib "coredll.dll" (ByVal lpszFilename As String) As Integer

    ''' <summary>
    ''' dwFlag takes SIPF_OFF or SIPF_ON from SIPINFO_STATE to hide or show the input panel.
    ''' </summary>
    Public Declare Function SipShowIM Lib "coredll.dll" (ByVal dwFlag As Integer) As Integer

    ''' <summary>
    ''' cbSize must be set to Marshal.SizeOf(SIPINFO) before this call. To change one setting
    ''' through SipSetInfo, read the current values here first, so the other fields are written back
    ''' unchanged.
    ''' </summary>
    Public Declare Function SipGetInfo Lib "coredll.dll" (ByRef pSipInfo As SIPINFO) As Integer

    Public Declare Function SipSetInfo Lib "coredll.dll" (ByRef pSipInfo As SIPINFO) As Integer

    ''' <summary>
    ''' Four 32-bit Integers in left, top, right, bottom order (16 bytes), matching the native
    ''' rectangle.
    ''' </summary>
    Public Structure RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    ''' <summary>
    ''' Layout must stay 4 + 4 + 16 + 16 + 4 + 4 = 48 bytes. cbSize carries that size to the native
    ''' calls.
    ''' </summary>
    Public Structure SIPINFO
        Public cbSize As Integer
        Public fdwFlags As Integer
        Public rcVisibleDesktop As RECT
        Public rcSipRect As RECT
        Public dwImDataSize As Integer
        Public pvImData As Integer
    End Structure

    ''' <summary>
    ''' SIPF_OFF is 0, so it cannot be detected with And; test for the absence of SIPF_ON instead.
    ''' </summary>
    Public Enum SIPINFO_STATE
        SIPF_OFF = &H0
        SIPF_ON = &H1
        SIPF_DOCKED = &H2
        SIPF_LOCKED = &H4
    End Enum

    ''' <summary>
    ''' hMsgQ is a queue from CreateMsgQueue and flags is an Or of PowerEventType bits. A zero
    ''' return means the request failed.
    ''' </summary>
    Public Declare Function RequestPowerNotifications Lib "coredll.dll" (ByVal hMsgQ As IntPtr, ByVal flags As Integer) As IntPtr

    ''' <summary>
    ''' Returns WAIT_OBJECT_0 when the handle is signalled before dwMilliseconds elapse.
    ''' </summary>
    Public Declare Function WaitForSingleObject Lib "coredll.dll" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer

    'First call RequestPowerNotifications then Create Event
    Public Declare Function CreateEvent Lib "coredll.dll" (ByVal lpEventAttributes As IntPtr, _
                                               ByVal bManualReset As Boolean, _
                                               ByVal bInitialState As Boolean, _
                                               ByVal lpname As String) As IntPtr

    ''' <summary>
    ''' Releases handles obtained from CreateEvent, CreateMsgQueue and
    ''' CE_NOTIFICATION_INFO_HEADER.hNotification. Each handle should be closed exactly once.
    ''' </summary>
    Public Declare Function CloseHandle Lib "coredll.dll" (ByVal hObject As IntPtr) As Integer

    ''' <summary>
    ''' As a Long this literal is -1. Narrowed to Integer for dwMilliseconds it stays -1, whose
    ''' 32-bit pattern is &amp;HFFFFFFFF.
    ''' </summary>
    Const INFINITE As Long = &HFFFFFFFFFFFFFFFF

#Region "Message Queue API"

    ''' <summary>
    ''' lpBuffer must be at least cbBufferSize bytes and should hold the queue's largest message
    ''' (cbMaxMessage, 100 after Initialize). lpNumberOfBytesRead receives the length actually read.
    ''' A False result means no message was read within dwTimeout.
    ''' </summary>
    Public Declare Function ReadMsgQueue Lib "coredll.dll" (ByVal hMsgQ As Integer, _
                                     ByVal lpBuffer As Byte(), _
                                     ByVal cbBufferSize As Integer, _
                                     ByRef lpNumberOfBytesRead As Integer, _
                                     ByVal dwTimeout As Integer, _
                                     ByRef pdwFlags As Integer) As Boolean

    ''' <summary>
    ''' Returns the queue handle, or 0 on failure. Options must be filled, including dwSize, before
    ''' the call.
    ''' </summary>
    Public Declare Function CreateMsgQueue Lib "coredll.dll" (ByVal Name As String, _
                ByRef Options As MSGQUEUEOPTIONS) As Integer

    ''' <summary>
    ''' Five Int32 fields in native order give a 20-byte structure.
    ''' </summary>
    Public Structure MSGQUEUEOPTIONS
        Public dwSize As Int32
        Public dwFlags As Int32
        Public dwMaxMessages As Int32
        Public cbMaxMessage As Int32
        Public bReadAccess As Int32

        ''' <summary>
        ''' dwSize is taken from Marshal.SizeOf(Me), so it follows the field list: 5 x 4 = 20 bytes.
        ''' The queue holds up to 20 messages of at most 100 bytes each, so reader buffers should be
        ''' at least 100 bytes. bReadAccess 1 makes the handle a reader's, as a notification queue
        ''' needs.
        ''' </summary>
        Public Sub Initialize()
            dwSize = Marshal.SizeOf(Me)
            dwFlags = 0
            dwMaxMessages = 20
            cbMaxMessage = 100
            bReadAccess = 1
        End Sub
    End Structure
#End Region

#Region "Event API"
    ' Returns 0 on Success
    ' Use only with events created via CreateEvent(NULL,bManualReset,bInitialState,lpname)

    Public Declare Function EventModify Lib "coredll.dll" (ByVal hEvent As Integer, ByVal [function] As Integer) As Integer

#End Region

    ' GetSystemPowerState retrieves information about the current device
    ' power state as well as the last known requested state prior to a
    ' power state notification.
    ' Return value If the function succeeds, the return value is
    ' ERROR_SUCCESS. If the function fails, the return value is
    ' ERROR_BADLENGTH and the system sets the length of the
    ' buffer pointed to by psState to the required value. Other failure
    ' codes may be returned by the underlying device driver.
    Public Declare Function GetSystemPowerState Lib "coredll.dll" ( _
    ByVal pBuffer As StringBuilder, _
    ByVal Length As Integer, _
    ByRef pFlags As PowerState) As Integer

    ' SetSystemPowerState sets the device power state as indicated by the
    ' psState string
    Public Declare Function SetSystemPowerState Lib "coredll.dll" ( _
    ByVal psState As String, _
    ByVal StateFlags As PowerState, _
    ByVal Options As Integer) As Integer

    ''' <summary>
    ''' WaitForSingleObject returns this value when the waited handle became signalled rather than
    ''' timing out.
    ''' </summary>
    Public Const WAIT_OBJECT_0 As Integer = &H0

#Region "PM dshow API"
    ''' <summary>
    ''' dwState is an Or of the SHFS_ constants below. Each show/hide pair targets one element, so
    ''' pick at most one constant from each pair.
    ''' </summary>
    Public Declare Function SHFullScreen Lib "aygshell.dll" (ByVal hWnd As Integer, ByVal dwState As Integer) As Integer

    Public Const SHFS_SHOWTASKBAR As Integer = &H1
    Public Const SHFS_HIDETASKBAR As Integer = &H2
    Public Const SHFS_SHOWSIPBUTTON As Integer = &H4
    Public Const SHFS_HIDESIPBUTTON As Integer = &H8
    Public Const SHFS_SHOWSTARTICON As Integer = &H10
    Public Const SHFS_HIDESTARTICON As Integer = &H20

    ''' <summary>
    ''' CSIDL_ values are the nFolder argument of SHGetSpecialFolderPath.
    ''' </summary>
    Public Const CSIDL_DESKTOP As Integer = &H0
    Public Const CSIDL_FONTS As Integer = &H14
    Public Const CSIDL_STARTUP As Integer = &H7
    Public Const CSIDL_PROGRAMS As Integer = &H2
    Public Const CSIDL_PERSONAL As Integer = &H5
    Public Const CSIDL_FAVORITES As Integer = &H6
    Public Const CSIDL_WINDOWS As Integer = &H24
    Public Const CSIDL_PROGRAM_FILES As Integer = &H26

    ''' <summary>
    ''' The native side writes the path without receiving a buffer length, so lpszPath needs a
    ''' capacity of at least 260 characters. A nonzero fCreate asks for the folder to be created if
    ''' it is missing. Zero return means failure.
    ''' </summary>
    Public Declare Function SHGetSpecialFolderPath Lib "coredll.dll" (ByVal hwndOwner As IntPtr, ByVal lpszPath As StringBuilder, _
    ByVal nFolder As Integer, ByVal fCreate As Integer) As Integer

#End Region


#Region "CeRunAppAtTime"
    ''' <summary>
    ''' ExecTime is read as local time. False means the run request was not registered.
    ''' </summary>
    Public Declare Function CeRunAppAtTime Lib "coredll.dll" (ByVal appname As String, ByRef ExecTime As SYSTEM_TIME) As Boolean
#End Region

#Region "Power Changes Notification"

    ''' <summary>
    ''' fUpdate = True asks for values read fresh from the battery driver rather than cached ones.
    ''' </summary>
    Public Declare Function GetSystemPowerStatusEx Lib "coredll.dll" ( _
        <Out()> ByRef pStatus As SYSTEM_POWER_STATUS_EX, ByVal fUpdate As [Boolean] _
    ) As [Boolean]

    ''' <summary>
    ''' dwLen is passed by value and should be Marshal.SizeOf of SYSTEM_POWER_STATUS_EX2 (56).
    ''' </summary>
    Public Declare Function GetSystemPowerStatusEx2 Lib "coredll.dll" ( _
            <Out()> ByRef pStatus As SYSTEM_POWER_STATUS_EX2, _
            ByVal dwLen As Int32, ByVal fUpdate As [Boolean] _
    ) As [Boolean]

#End Region

#Region "Window API"
    ''' <summary>
    ''' The Point is passed by value as two 32-bit screen coordinates, X then Y. The result is
    ''' IntPtr.Zero when no window lies at that point.
    ''' </summary>
    Public Declare Function WindowFromPoint Lib "coredll.dll" (ByVal xyPoint As System.Drawing.Point) As IntPtr
#End Region
End Class
