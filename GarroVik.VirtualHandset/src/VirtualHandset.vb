' Drives a control box as a virtual handset over one serial port: Connect opens an XCP session,
' picks the handset protocol from the firmware version and starts a background thread, and
' Disconnect stops that thread before closing anything. Public move, memo and SKey methods only
' add ThreadInterface commands to a queue under ThreadCommandLock. The thread takes one command
' per cycle, resends held manual moves every cycle, polls position, error and state, and raises
' OnUpdateDisplay with the text a handset would show. All port traffic runs under
' CommunicationLock, and settings calls bracket their reads and writes with SettingsConnect and
' SettingsDisconnect.
Imports Garrovik.Communication
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Text
Imports System.Globalization

Public Class VirtualHandset
    Implements IDisposable
    'Constants
    Public Const MAX_MF_MOTOR_CHANNELS As Integer = 5
    ''' <summary>
    ''' Sizes every per-group array in this class (positions, limits, memos, move counts, currents,
    ''' stop settings, display data) and bounds every MotorGroup check, so valid group indices run
    ''' from 0 to 4. Changing it also changes byte counts requested in several reads, such as 5 *
    ''' MAX_MF_MOTOR_GROUPS for the stop settings.
    ''' </summary>
    Public Const MAX_MF_MOTOR_GROUPS As Integer = 5
    ''' <summary>
    ''' Memo slots per group. Memo reads ask for MAX_MEMO_POSITIONS * 2 bytes because each slot is
    ''' decoded as a 16-bit value, so six slots mean 12 bytes per group, and each MemoNumber check
    ''' rejects values of 6 or more.
    ''' </summary>
    Public Const MAX_MEMO_POSITIONS As Integer = 6
    ''' <summary>
    ''' Number of safety-stop bytes read in GetAllSettings, one per channel; each byte is reported
    ''' as active unless it is 0 or 255.
    ''' </summary>
    Public Const MAX_SAFETY_STOP_CHANNELS As Integer = 2
    ''' <summary>
    ''' Exact length WriteOEMInformation demands, any other length failing, and the number of bytes
    ''' GetAllSettings copies into OEMInformation.
    ''' </summary>
    Public Const OEM_INFORMATION_LENGTH As Integer = 4
    ''' <summary>
    ''' SLT and SLTB are concatenated with a branding number and "!" before hashing, both for the
    ''' two branding fields below and in IsConnectionAllowed; changing either string changes every
    ''' expected hash, including the BrandingHash callers must pass.
    ''' </summary>
    Private Const SLTB As String = "_CUSTID="
    Private Const SLT As String = "GARROVIK"
    ''' <summary>
    ''' After an SKey press, UpdateHandsetDisplay skips its reads for this long while bDoSKeySave is
    ''' set; once it has passed, the save state ends and the display text saved before the press is
    ''' shown again once.
    ''' </summary>
    Private Const DISPLAY_TIMETOUT_LDP As Integer = 4000 'ms
    Private Const DISPLAY_TIMEOUT_AFTERDRIVE As Integer = 4500 'ms
    ''' <summary>
    ''' Per-cycle budget for sending the move command plus reading display data over XCP.
    ''' UpdateHandsetDisplay compares command and read times against it, keeping 40 ms of headroom,
    ''' to decide how many reads to do per cycle and when to skip them during a move.
    ''' </summary>
    Private Const MAX_TIME_COMMAND_AND_DISPLAYUPDATE As Integer = 125 'ms
    ''' <summary>
    ''' Limit for a whole moving cycle over XCP, measured from dtOldRunTime; exceeding it blanks the
    ''' display and sets bPerformanceImprovment so later cycles skip display reads.
    ''' </summary>
    Private Const MAX_TIME_OVER_ALL As Integer = 130 'ms
    ''' <summary>
    ''' Used when a StopMovement command arrives during an auto move: if the last display update is
    ''' older than this limit for the active protocol (250 ms for LDP, 400 ms for XCP), another
    ''' StopMovement is queued.
    ''' </summary>
    Private Const SECURITY_STOP_TIME_LDP As Integer = 250 'ms
    Private Const SECURITY_STOP_TIME_XCP As Integer = 400 'ms
    'Defining my variables
    Private Comm As Communication.Communication
    ''' <summary>
    ''' Set by XcpConnectImpl only after the connect and the branding check pass, and cleared by
    ''' XcpDisconnect, so Nothing means no XCP session; several settings methods test it before
    ''' reading.
    ''' </summary>
    Private ControlBox As UnknownXCPControlbox
    'Define the privates
    Private sComPort As String = "COM1"
    ''' <summary>
    ''' Kept apart from the real port state: the background loop only talks to the box while this is
    ''' True, and the LDP setup sets it True right after closing Comm's port so the loop keeps
    ''' running while the LDP sender owns the port.
    ''' </summary>
    Private ComPortIsOpen As Boolean = False
    ''' <summary>
    ''' XcpConnect makes one attempt plus this many retries, so 2 allows three attempts; a negative
    ''' value makes it fail with -10 without trying.
    ''' </summary>
    Private iConnectRetries As Integer = 2
    ''' <summary>
    ''' Milliseconds without commands after which the background loop stops polling and ends its
    ''' handset session, unless KeepControlBoxAwake holds it open on XCP.
    ''' </summary>
    Private iAutoDisconnectTimeout As Integer = 5000
    ''' <summary>
    ''' Serializes every use of Comm and ControlBox between callers and the background thread. The
    ''' *Impl helpers and the DisplaySettings overload of GetDisplaySettings take no lock, so their
    ''' callers must already hold it.
    ''' </summary>
    Private ReadOnly CommunicationLock As New Object()
    ''' <summary>
    ''' Set only at the end of a successful Connect and cleared by Disconnect; IsConnected returns
    ''' it, and most public methods refuse to work while it is False.
    ''' </summary>
    Private VirtualHandsetConnected As Boolean = False
    ''' <summary>
    ''' Fixed by Connect from the firmware version and used to pick the branch in connect,
    ''' disconnect, settings and display code. ProtocolType answers a similar question from
    ''' LDPProtocolSender instead, so the two can differ before the first sender exists.
    ''' </summary>
    Private UsedVirtualHandset As VirtualHandsetProtocol = VirtualHandsetProtocol.None
    'Display Data
    Private LastDisplaySettings As InternalDisplaySetting
    ''' <summary>
    ''' Last display handed to listeners; IsAliveImp sends it again after a successful wake-up, and
    ''' the XCP display path blanks its text when it starts skipping reads.
    ''' </summary>
    Private LastHandsetDisplay As New HandsetDisplay With {.DisplayText = "----", .IsBlinking = False}
    ''' <summary>
    ''' Decides whether placeholder, clamp and SKey texts use three or four characters, for example
    ''' "---" versus "----" or "S -" versus "S  -".
    ''' </summary>
    Private enDisplayDigits As HandsetDigits = HandsetDigits._3Digits
    'Branding information: Allow CBs with the branding "null" (LD) and "FFFF" (LDF)
    Private BrandingLD As String = GetMD5Hash(SLT & SLTB & "255!")
    Private BrandingLDF As String = GetMD5Hash(SLT & SLTB & "65535!")
    'Misc Properties
    Private bForceUseLDP As Boolean = False
    ''' <summary>
    ''' When not Nothing, OnUpdateDisplayLDPVirtualHandset ignores every display callback and
    ''' OnWaitForReceive signals it for each non-empty text instead.
    ''' </summary>
    Private oAutoReset As AutoResetEvent
    ''' <summary>
    ''' With the XCP protocol this makes the background loop connect and poll even when no command
    ''' is queued, and each answered poll moves AutoDisconnectTime forward, so the session does not
    ''' time out.
    ''' </summary>
    Private bKeepControlBoxAwake As Boolean = False
    ''' <summary>
    ''' Set by every SetHandsetDisplay call and by successful wake-ups; cleared after three failed
    ''' polls, when the deadline ends a session, while the loop is not connected and on Disconnect.
    ''' </summary>
    Private bIsAwake As Boolean = False
    ''' <summary>
    ''' Set by the first SendSKey press to open the save state; a second press,
    ''' BeginMove(MemoNumber) over XCP or the DISPLAY_TIMETOUT_LDP timeout clears it. While set, the
    ''' XCP branch of the loop treats cycles as not updating the display and the LDP branch holds
    ''' back forced updates.
    ''' </summary>
    Private bDoSKeySave As Boolean = False
    ''' <summary>
    ''' Set by a second SendSKey press; UpdateHandsetDisplay then restores the saved text once over
    ''' XCP and clears it.
    ''' </summary>
    Private bSKeyAbort As Boolean = False
    ''' <summary>
    ''' True after an auto-move command; only then does a StopMovement command run the timing checks
    ''' that may queue another StopMovement.
    ''' </summary>
    Private bAutomoveRequested As Boolean = False
    ''' <summary>
    ''' Times of the last display change per protocol. The LDP value feeds the 1500 ms liveness
    ''' check and the LDP security stop; the XCP value moves only when the computed text or blinking
    ''' changes.
    ''' </summary>
    Private dtLastLDPDisplayUpdate As DateTime
    Private dtLastXCPDisplayUpdate As DateTime
    ''' <summary>
    ''' A StopMovement command within 800 ms of this time queues another StopMovement at once.
    ''' </summary>
    Private dtLastAutoMoveCommand As DateTime
    ''' <summary>
    ''' Set by ConnectVirtualHandset and cleared by DisconnectVirtualHandset; the post-drive sync
    ''' only redraws the display while it is True.
    ''' </summary>
    Private bVirtualHandsetIsConnected As Boolean
    ''' <summary>
    ''' Start of the SKey display window; the LDP branch also holds back forced display updates for
    ''' 6000 ms after it.
    ''' </summary>
    Private dtSKeyTime As DateTime = Now()
    ''' <summary>
    ''' Set on each background (re)connect so the first UpdateHandsetDisplay pushes its result to
    ''' listeners even when the text equals the previous one.
    ''' </summary>
    Private bForceFirstDisplayUpdate As Boolean = False
    ''' <summary>
    ''' Set while SKey suppresses display reads; lets UpdateHandsetDisplay restore the saved text
    ''' exactly once, after the window or after an abort.
    ''' </summary>
    Private bShowOldTextOnce As Boolean = False
    'LCL-Properties
    Private LDPProtocolSender As IVirtualHandset = Nothing
    ''' <summary>
    ''' SendSKey drops presses that come within 750 ms of this time.
    ''' </summary>
    Private dtLastSKey As DateTime = Now()
    'Thread for automatic display updates
    Private BackgroundThread As System.Threading.Thread
    ''' <summary>
    ''' ThreadStopping is the stop request the loop polls through ThreadShouldStop; ThreadStopped is
    ''' set when a stop has finished. Both are read and written only under ThreadStopLock.
    ''' </summary>
    Private ThreadStopLock As New Object
    Private ThreadStopping As Boolean = False
    Private ThreadStopped As Boolean = False
    ''' <summary>
    ''' Sleep after an idle cycle; a cycle that updates the display sleeps 1 ms instead, so polling
    ''' runs far more often during moves.
    ''' </summary>
    Private ThreadSleepTime As Integer = 10 'ms
    ''' <summary>
    ''' BackgroundThreadStopWait waits this long for the loop to end, and the same time again after
    ''' aborting it.
    ''' </summary>
    Private ThreadAbortTimeout As Integer = 3000 'ms
    Private ReadOnly ThreadCommandLock As New Object
    ''' <summary>
    ''' First-in first-out queue fed by the public methods; the loop removes one item per cycle.
    ''' EndMove and StopMovement clear it before adding, so they run next, and OpenPortImpl clears
    ''' it on every open, including the reopen inside SettingsConnect for LDP.
    ''' </summary>
    Private ThreadCommandList As New List(Of ThreadInterface)
    ''' <summary>
    ''' Deadline for polling; pushed forward by each dequeued command, each resend of a held
    ''' command, each LDP cycle and, with KeepControlBoxAwake, each answered XCP poll.
    ''' </summary>
    Private AutoDisconnectTime As Date
    ''' <summary>
    ''' True only in a cycle that resent a held SKeyLong; the XCP display branch then shows a
    ''' placeholder instead of computed text.
    ''' </summary>
    Private bIgnoreDisplayUpdateForSKeyLong As Boolean = False
    ''' <summary>
    ''' Set when the LDP handset reports an empty text or the LDP liveness check fails; the next LDP
    ''' cycle then sets AutoDisconnectTime to now and clears it.
    ''' </summary>
    Private bShutDownDisplayUpdates As Boolean = False
    'Branding checks
    Private Property BrandingHash As String = ""
    Private Property AllowNotBrandedCBs As Boolean = True
    'Events
    Public Event OnUpdateDisplay As OnUpdateDisplayDelegate
    ''' <summary>
    ''' Raised by the background loop after three failed connects or unanswered polls in a row, or
    ''' when the LDP liveness check finds no display update within 1500 ms.
    ''' </summary>
    Public Event OnConnectionLost As OnConnectionFailedDelegate
    ''' <summary>
    ''' Raised outside CommunicationLock when the sync message is found on the XCP port while the
    ''' loop is not connected.
    ''' </summary>
    Public Event OnSynchronizeAfterDriving As OnSynchronizeAfterDrivingDelegate
    'Performance Improvement
    Private ThreadDisplaySettings As New DisplaySettings
    ''' <summary>
    ''' While True the XCP branch skips UpdateHandsetDisplay and counts the cycle as answered. It is
    ''' set when a cycle blanks the display for being too slow, dropped after a cycle that was not
    ''' counted as answered, and cleared once no move is held or queued.
    ''' </summary>
    Private bPerformanceImprovment As Boolean = False
    ''' <summary>
    ''' Start of an LDP forced-update window: a refresh is requested within its first 500 ms, and
    ''' after 1500 ms the time of the last display update decides between going on and raising
    ''' OnConnectionLost.
    ''' </summary>
    Private dtForceUpdateTime As Date = Now()
    Private dtOldRunTime As DateTime = Date.Now
    Private dtTmpDateTimeForCommand As Date = Now()
    ''' <summary>
    ''' Longest command send time since the last fast cycle; a send under 10 ms resets it to 0. It
    ''' is passed to UpdateHandsetDisplay as iCommandTime.
    ''' </summary>
    Private iMaxTimeCommand As Integer = 0
    ''' <summary>
    ''' Counts failed connects or unanswered polls in a row; on the third the loop raises
    ''' OnConnectionLost and starts again from 0.
    ''' </summary>
    Private iIsAliveFail As Integer = 0
    ''' <summary>
    ''' Remembers that the SKeyLong blinking placeholder was shown, so the "S -" placeholder is not
    ''' drawn over it; cleared once the box leaves MSCST_RSTCAL and no SKeyLong is sent.
    ''' </summary>
    Private bWasBlinking As Boolean = False
    ''' <summary>
    ''' Lets UpdateHandsetDisplay make its start-of-move time estimate once per move; a cycle that
    ''' is not moving resets it.
    ''' </summary>
    Private bFirstMove As Boolean = False

    '--- MEMBERS - DELEGATES ---
    Public Delegate Sub OnConnectionFailedDelegate()
    Public Delegate Sub OnSynchronizeAfterDrivingDelegate()
    ''' <summary>
    ''' Listeners receive the display struct by value, one call per push, including pushes whose
    ''' text did not change.
    ''' </summary>
    Public Delegate Sub OnUpdateDisplayDelegate(ByVal HandsetDisplay As HandsetDisplay)

    '--- MEMBERS - ENUMS ---
    Private Enum PerformanceImprovement As Integer
        FULL = 1
        HALF = 2
        NONE = 3
    End Enum

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Friend Enum VirtualHandsetProtocol As Integer
        None = 0
        LDHandsetProtocolOverXCP = 1
        LDPVirtualHandset = 2
    End Enum

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Private Enum ThreadCommand As Integer
        None = 0
        ManualMoveUp = 1
        ManualMoveDown = 2
        ManualMoveMemo = 3
        ManualMoveToPosition = 4
        ManualMoveEnd = 5
        AutoMoveMemoPos = 6
        AutoMoveToPosition = 7
        SaveMemoPos = 8
        SKey = 9
        SKeyLong = 10
        SetContainerOrShelfStop = 11
        StopMovement = 12
    End Enum

    'Not changeable as this is the spec from LD-Protocol
    'They determine which buttons should be set in the button-array-element
    <Flags()>
    Public Enum KeyValue As Integer
        NOBUTTON = 0        '= 0x0000
        UP1 = &H1           '= 0x0001
        UP2 = &H2           '= 0x0002
        DOWN1 = &H4         '= 0x0004
        DOWN2 = &H8         '= 0x0008
        MEM1 = &H10         '= 0x0010
        MEM2 = &H20         '= 0x0020
        MEM3 = &H40         '= 0x0040
        MEM4 = &H80         '= 0x0080
        MEM5 = &H100        '= 0x0100
        MEM6 = &H200        '= 0x0200
        SKEY = &H400        '= 0x0400
    End Enum

    ''' <summary>
    ''' Shifted left by 11 into the button word in SendButtons, so MaybeDoubleClick (4) adds
    ''' &amp;H2000 and LongClick (3) adds &amp;H1800.
    ''' </summary>
    Private Enum ClickState As Integer
        SingleClick = 0
        DoubleClick = 1
        TrippleClick = 2
        LongClick = 3
        MaybeDoubleClick = 4
        MaybeTrippleClick = 5
    End Enum

    Public Enum DisplayUnit As Integer
        CM = 0
        Inch = 1
    End Enum

    Public Enum HandsetDigits As Integer
        _3Digits = 3
        _4Digits = 4
    End Enum

    ''' <summary>
    ''' GetAllSettings maps a feature byte of 0 to ProtocolSupportsLegacyHandset and 1 to
    ''' ProtocolSupportsLegacyAndLDPHandset; any other byte leaves the default value 0.
    ''' </summary>
    Public Enum HandsetProtocolFeatures As Integer
        ProtocolSupportsLegacyHandset = 0
        ProtocolSupportsLDPHandset = 1
        ProtocolSupportsLegacyAndLDPHandset = 2
    End Enum

    Public Enum HandsetType As Integer
        HANDSETDRV_HSTYPE_4M2 = 0
        HANDSETDRV_HSTYPE_4M4 = 1
        HANDSETDRV_HSTYPE_6M2 = 2
        HANDSETDRV_HSTYPE_6M4 = 3
        HANDSETDRV_HSTYPE_HSF_4M2 = 4
        HANDSETDRV_HSTYPE_HSF_4M4 = 5
        HANDSETDRV_HSTYPE_HSCW_4M2 = 6
        HANDSETDRV_HSTYPE_HSCW_4M4 = 7
        HANDSETDRV_HSTYPE_HSC_LAZ = 8
        HANDSETDRV_HSTYPE_PROTOUCH_RF = 9
        HANDSETDRV_HSTYPE_PROTOUCH_CABLE = 10
        HANDSETDRV_HSTYPE_HSCKB_KI = 11
    End Enum

    ''' <summary>
    ''' Zero-based: Memo1 is 0, so the SKey text "S 1" is built from MemoNumber + 1, and the checks
    ''' reject values from MAX_MEMO_POSITIONS (6) upwards.
    ''' </summary>
    Public Enum MemoNumber As Integer
        Memo1 = 0
        Memo2 = 1
        Memo3 = 2
        Memo4 = 3
        Memo5 = 4
        Memo6 = 5
    End Enum

    ''' <summary>
    ''' Zero-based index into every per-group array; MotorGroup1 is index 0.
    ''' </summary>
    Public Enum MotorGroup As Integer
        MotorGroup1 = 0
        MotorGroup2 = 1
        MotorGroup3 = 2
        MotorGroup4 = 3
        MotorGroup5 = 4
    End Enum

    Public Enum MovingDirection As Integer
        Upwards = 1
        Downwards = 2
    End Enum

    ''' <summary>
    ''' Read as a single byte at configuration location 48. MSCST_RSTCAL makes the handset show a
    ''' blinking zero; a failed read in UpdateHandsetDisplay is treated as MSCST_SYSSTARTUP.
    ''' </summary>
    Public Enum SystemState As Byte
        MSCST_SYSSTARTUP = 0
        MSCST_PARAM = 1
        MSCST_NORMOP = 2
        MSCST_DISABLING_TASKS = 3
        MSCST_HALTING_SYSTEM = 4
        MSCST_RSTCAL = 5
        MSCST_SAFESTATE = 6
        MSCST_GOTOSAFESTATE = 7
        MSCST_GOTOSLEEPMODE = 8
        MSCST_SLEEPMODE = 9
        MSCST_EMERGENCY_POWER = 10
        MSCST_GOTOPARAMTST = 11
        MSCST_PARAMTST = 12
    End Enum

    ''' <summary>
    ''' The high byte of a code is the number the handset shows: FLT_RELAY_STICKS_ON_M2 (256) gives
    ''' "E1", FLT_OVERTEMP_MOSFET (25600, high byte 100) gives "hot", and FLT_SYNC_G6 (32768, high
    ''' byte 128) gives an empty text. The code maps the raw value 65535 to NONE (-1).
    ''' </summary>
    Public Enum Faults As Integer
        NONE = -1
        FLT_RELAY_STICKS_ON_M1 = 0
        FLT_MOSFET_DEFECT_M1 = 1
        FLT_RELAY_STICKS_OFF_OR_NO_CONT_ON_M1 = 2
        FLT_RELAY_OFF_OR_MOSFET_NO_CONT_M1 = 3
        FLT_RELAY_STICKS_ON_M2 = 256
        FLT_MOSFET_DEFECT_M2 = 257
        FLT_RELAY_STICKS_OFF_OR_NO_CONT_ON_M2 = 258
        FLT_RELAY_OFF_OR_MOSFET_NO_CONT_M2 = 259
        FLT_RELAY_STICKS_ON_M3 = 512
        FLT_MOSFET_DEFECT_M3 = 513
        FLT_RELAY_STICKS_OFF_OR_NO_CONT_ON_M3 = 514
        FLT_RELAY_OFF_OR_MOSFET_NO_CONT_M3 = 515
        FLT_RELAY_STICKS_ON_M4 = 768
        FLT_MOSFET_DEFECT_M4 = 769
        FLT_RELAY_STICKS_OFF_OR_NO_CONT_ON_M4 = 770
        FLT_RELAY_OFF_OR_MOSFET_NO_CONT_M4 = 771
        FLT_RELAY_STICKS_ON_M5 = 1024
        FLT_MOSFET_DEFECT_M5 = 1025
        FLT_RELAY_STICKS_OFF_OR_NO_CONT_ON_M5 = 1026
        FLT_RELAY_OFF_OR_MOSFET_NO_CONT_M5 = 1027
        FLT_RELAY_STICKS_ON_M6 = 1280
        FLT_MOSFET_DEFECT_M6 = 1281
        FLT_RELAY_STICKS_OFF_OR_NO_CONT_ON_M6 = 1282
        FLT_RELAY_OFF_OR_MOSFET_NO_CONT_M6 = 1283
        FLT_RELAY_STICKS_ON_M7 = 1536
        FLT_MOSFET_DEFECT_M7 = 1537
        FLT_RELAY_STICKS_OFF_OR_NO_CONT_ON_M7 = 1538
        FLT_RELAY_OFF_OR_MOSFET_NO_CONT_M7 = 1539
        FLT_RELAY_STICKS_ON_M8 = 1792
        FLT_MOSFET_DEFECT_M8 = 1793
        FLT_RELAY_STICKS_OFF_OR_NO_CONT_ON_M8 = 1794
        FLT_RELAY_OFF_OR_MOSFET_NO_CONT_M8 = 1795
        FLT_RELAY_STICKS_ON_M9 = 2048
        FLT_MOSFET_DEFECT_M9 = 2049
        FLT_RELAY_STICKS_OFF_OR_NO_CONT_ON_M9 = 2050
        FLT_RELAY_OFF_OR_MOSFET_NO_CONT_M9 = 2051
        FLT_RELAY_STICKS_ON_M10 = 2304
        FLT_MOSFET_DEFECT_M10 = 2305
        FLT_RELAY_STICKS_OFF_OR_NO_CONT_ON_M10 = 2306
        FLT_RELAY_OFF_OR_MOSFET_NO_CONT_M10 = 2307
        FLT_RELAY_STICKS_ON_M11 = 2560
        FLT_MOSFET_DEFECT_M11 = 2561
        FLT_RELAY_STICKS_OFF_OR_NO_CONT_ON_M11 = 2562
        FLT_RELAY_OFF_OR_MOSFET_NO_CONT_M11 = 2563
        FLT_RELAY_STICKS_ON_M12 = 2816
        FLT_MOSFET_DEFECT_M12 = 2817
        FLT_RELAY_STICKS_OFF_OR_NO_CONT_ON_M12 = 2818
        FLT_RELAY_OFF_OR_MOSFET_NO_CONT_M12 = 2819
        FLT_SC_CH_M1 = 3072
        FLT_IMP_TIMEOUT_M1 = 3073
        FLT_SC_CH_M2 = 3328
        FLT_IMP_TIMEOUT_M2 = 3329
        FLT_SC_CH_M3 = 3584
        FLT_IMP_TIMEOUT_M3 = 3585
        FLT_SC_CH_M4 = 3840
        FLT_IMP_TIMEOUT_M4 = 3841
        FLT_SC_CH_M5 = 4096
        FLT_IMP_TIMEOUT_M5 = 4097
        FLT_SC_CH_M6 = 4352
        FLT_IMP_TIMEOUT_M6 = 4353
        FLT_SC_CH_M7 = 4608
        FLT_IMP_TIMEOUT_M7 = 4609
        FLT_SC_CH_M8 = 4864
        FLT_IMP_TIMEOUT_M8 = 4865
        FLT_SC_CH_M9 = 5120
        FLT_IMP_TIMEOUT_M9 = 5121
        FLT_SC_CH_M10 = 5376
        FLT_IMP_TIMEOUT_M10 = 5377
        FLT_SC_CH_M11 = 5632
        FLT_IMP_TIMEOUT_M11 = 5633
        FLT_SC_CH_M12 = 5888
        FLT_IMP_TIMEOUT_M12 = 5889
        FLT_OVERCURRENT_M1 = 6144
        FLT_OVERCURRENT_M2 = 6400
        FLT_OVERCURRENT_M3 = 6656
        FLT_OVERCURRENT_M4 = 6912
        FLT_OVERCURRENT_M5 = 7168
        FLT_OVERCURRENT_M6 = 7424
        FLT_OVERCURRENT_M7 = 7680
        FLT_OVERCURRENT_M8 = 7936
        FLT_OVERCURRENT_M9 = 8192
        FLT_OVERCURRENT_M10 = 8448
        FLT_OVERCURRENT_M11 = 8704
        FLT_OVERCURRENT_M12 = 8960
        FLT_NC_M1 = 9216
        FLT_NC_M2 = 9472
        FLT_NC_M3 = 9728
        FLT_NC_M4 = 9984
        FLT_NC_M5 = 10240
        FLT_NC_M6 = 10496
        FLT_NC_M7 = 10752
        FLT_NC_M8 = 11008
        FLT_NC_M9 = 11264
        FLT_NC_M10 = 11520
        FLT_NC_M11 = 11776
        FLT_NC_M12 = 12032
        FLT_OVERCURRENT_G1 = 12288
        FLT_OVERCURRENT_G2 = 12544
        FLT_OVERCURRENT_G3 = 12800
        FLT_OVERCURRENT_G4 = 13056
        FLT_OVERCURRENT_G5 = 13312
        FLT_OVERCURRENT_G6 = 13568
        FLT_OVERCURRENT_G7 = 13824
        FLT_SYNC_G1 = 14080
        FLT_SYNC_G2 = 14336
        FLT_SYNC_G3 = 14592
        FLT_SYNC_G4 = 14848
        FLT_SYNC_G5 = 15104
        FLT_ISP_CUTOFF_M1 = 15360
        FLT_ISP_CUTOFF_M2 = 15361
        FLT_ISP_CUTOFF_M3 = 15362
        FLT_ISP_CUTOFF_M4 = 15363
        FLT_ISP_CUTOFF_M5 = 15364
        FLT_ISP_CUTOFF_M6 = 15365
        FLT_ISP_CUTOFF_M7 = 15366
        FLT_ISP_CUTOFF_M8 = 15367
        FLT_ISP_CUTOFF_M9 = 15368
        FLT_ISP_CUTOFF_M10 = 15369
        FLT_ISP_CUTOFF_M11 = 15370
        FLT_ISP_CUTOFF_M12 = 15371
        FLT_ISP_CUTOFF_G1 = 15372
        FLT_ISP_CUTOFF_G2 = 15373
        FLT_ISP_CUTOFF_G3 = 15374
        FLT_ISP_CUTOFF_G4 = 15375
        FLT_ISP_CUTOFF_G5 = 15376
        FLT_ISP_CUTOFF_G6 = 15377
        FLT_ISP_CUTOFF_G7 = 15378
        FLT_ISP_CUTOFF_G8 = 15379
        FLT_ISP_CUTOFF_G9 = 15380
        FLT_ISP_CUTOFF_G10 = 15381
        FLT_ISP_CUTOFF_G11 = 15382
        FLT_ISP_CUTOFF_G12 = 15383
        FLT_ISP_CUTOFF_LCDATA_AN1 = 15384
        FLT_ISP_CUTOFF_LCDATA_AN2 = 15385
        FLT_SFTYSWITCH_LOWER_M1 = 15386
        FLT_SFTYSWITCH_LOWER_M2 = 15387
        FLT_SFTYSWITCH_LOWER_M3 = 15388
        FLT_SFTYSWITCH_LOWER_M4 = 15389
        FLT_SFTYSWITCH_LOWER_M5 = 15390
        FLT_SFTYSWITCH_LOWER_M6 = 15391
        FLT_SFTYSWITCH_LOWER_M7 = 15392
        FLT_SFTYSWITCH_LOWER_M8 = 15393
        FLT_SFTYSWITCH_LOWER_M9 = 15394
        FLT_SFTYSWITCH_LOWER_M10 = 15395
        FLT_SFTYSWITCH_LOWER_M11 = 15396
        FLT_SFTYSWITCH_LOWER_M12 = 15397
        FLT_RESDET_M1 = 15616
        FLT_RESDET_M2 = 15617
        FLT_RESDET_M3 = 15618
        FLT_RESDET_M4 = 15619
        FLT_RESDET_M5 = 15620
        FLT_RESDET_M6 = 15621
        FLT_RESDET_M7 = 15622
        FLT_RESDET_M8 = 15623
        FLT_RESDET_M9 = 15624
        FLT_RESDET_M10 = 15625
        FLT_RESDET_M11 = 15626
        FLT_RESDET_M12 = 15627
        FLT_TOTCURRENT_CUTOFF = 15872
        FLT_OVERCURRENT_G8 = 15873
        FLT_OVERCURRENT_G9 = 15874
        FLT_OVERCURRENT_G10 = 15875
        FLT_OVERCURRENT_G11 = 15876
        FLT_OVERCURRENT_G12 = 15877
        FLT_MOTMGMT_POCTL = 15878
        FLT_SQUEEZELINE = 16128
        FLT_DEVICE_NC_LOGIC_CONNECTOR_DATA = 16129
        FLT_AUTHENTICATION = 16384
        FLT_OCSC_DRIVING_ANY = 16640
        FLT_VOLTAGE_TOO_LOW = 16896
        FLT_SELV = 17152
        FLT_BATTERY_LOW = 17408
        FLT_BATTERY_NC = 17664
        FLT_ACTUATOR_CONFIG_CHANGED_G1 = 17920
        FLT_ACTUATOR_CONFIG_CHANGED_G2 = 17921
        FLT_ACTUATOR_CONFIG_CHANGED_G3 = 17922
        FLT_ACTUATOR_CONFIG_CHANGED_G4 = 17923
        FLT_ACTUATOR_CONFIG_CHANGED_G5 = 17924
        FLT_ACTUATOR_CONFIG_CHANGED_G6 = 17925
        FLT_ACTUATOR_CONFIG_CHANGED_G7 = 17926
        FLT_ACTUATOR_CONFIG_CHANGED_G8 = 17927
        FLT_ACTUATOR_CONFIG_CHANGED_G9 = 17928
        FLT_ACTUATOR_CONFIG_CHANGED_G10 = 17929
        FLT_ACTUATOR_CONFIG_CHANGED_G11 = 17930
        FLT_ACTUATOR_CONFIG_CHANGED_G12 = 17931
        FLT_ISP_CONFIG_M1 = 18176
        FLT_ISP_CONFIG_M2 = 18177
        FLT_ISP_CONFIG_M3 = 18178
        FLT_ISP_CONFIG_M4 = 18179
        FLT_ISP_CONFIG_M5 = 18180
        FLT_ISP_CONFIG_M6 = 18181
        FLT_ISP_CONFIG_M7 = 18182
        FLT_ISP_CONFIG_M8 = 18183
        FLT_ISP_CONFIG_M9 = 18184
        FLT_ISP_CONFIG_M10 = 18185
        FLT_ISP_CONFIG_M11 = 18186
        FLT_ISP_CONFIG_M12 = 18187
        FLT_ISP_CONFIG_G1 = 18188
        FLT_ISP_CONFIG_G2 = 18189
        FLT_ISP_CONFIG_G3 = 18190
        FLT_ISP_CONFIG_G4 = 18191
        FLT_ISP_CONFIG_G5 = 18192
        FLT_ISP_CONFIG_G6 = 18193
        FLT_ISP_CONFIG_G7 = 18194
        FLT_ISP_CONFIG_G8 = 18195
        FLT_ISP_CONFIG_G9 = 18196
        FLT_ISP_CONFIG_G10 = 18197
        FLT_ISP_CONFIG_G11 = 18198
        FLT_ISP_CONFIG_G12 = 18199
        FLT_ISP_CONFIG_LCDATA_AN1 = 18200
        FLT_ISP_CONFIG_LCDATA_AN2 = 18201
        FLT_CRC_FLASH = 20736
        FLT_CRC_EEPROM = 20737
        FLT_POWERFAIL_SAVEDATA_ERR = 20738
        FLT_HWINIT = 20739
        FLT_HANDSETDRV_HWINIT = 20740
        FLT_IMPDETDRV_HWINIT = 20741
        FLT_MOTDRV_HWINIT = 20742
        FLT_DEFECT_CB2 = 23040
        FLT_DEFECT_CB3 = 23296
        FLT_DEFECT_CB4 = 23552
        FLT_TOO_MANY_SLAVES = 23808
        FLT_COMLOST = 23809
        FLT_OVERTEMP_MOSFET = 25600
        FLT_OVERTEMP_RECTIFIER = 25601
        FLT_OVERTEMP_MOTOR = 25602
        FLT_OVERTEMP_POWERSUPPLY = 25603
        FLT_DUTYCYCLE = 25604
        FLT_DUTYCYCLE_DRIVING = 25605
        FLT_DUTYCYCLE_WELLNESS = 25606
        FLT_SYNC_G6 = 32768
        FLT_SYNC_G7 = 32769
        FLT_SYNC_G8 = 32770
        FLT_SYNC_G9 = 32771
        FLT_SYNC_G10 = 32772
        FLT_SYNC_G11 = 32773
        FLT_SYNC_G12 = 32774
        FLT_ENDSWTCH_LOWER_M1 = 33024
        FLT_ENDSWTCH_LOWER_M2 = 33025
        FLT_ENDSWTCH_LOWER_M3 = 33026
        FLT_ENDSWTCH_LOWER_M4 = 33027
        FLT_ENDSWTCH_LOWER_M5 = 33028
        FLT_ENDSWTCH_LOWER_M6 = 33029
        FLT_ENDSWTCH_LOWER_M7 = 33030
        FLT_ENDSWTCH_LOWER_M8 = 33031
        FLT_ENDSWTCH_LOWER_M9 = 33032
        FLT_ENDSWTCH_LOWER_M10 = 33033
        FLT_ENDSWTCH_LOWER_M11 = 33034
        FLT_ENDSWTCH_LOWER_M12 = 33035
        FLT_ENDSWTCH_UPPER_M1 = 33036
        FLT_ENDSWTCH_UPPER_M2 = 33037
        FLT_ENDSWTCH_UPPER_M3 = 33038
        FLT_ENDSWTCH_UPPER_M4 = 33039
        FLT_ENDSWTCH_UPPER_M5 = 33040
        FLT_ENDSWTCH_UPPER_M6 = 33041
        FLT_ENDSWTCH_UPPER_M7 = 33042
        FLT_ENDSWTCH_UPPER_M8 = 33043
        FLT_ENDSWTCH_UPPER_M9 = 33044
        FLT_ENDSWTCH_UPPER_M10 = 33045
        FLT_ENDSWTCH_UPPER_M11 = 33046
        FLT_ENDSWTCH_UPPER_M12 = 33047
        FLT_UNDERCURRENT_M1 = 33048
        FLT_UNDERCURRENT_M2 = 33049
        FLT_UNDERCURRENT_M3 = 33050
        FLT_UNDERCURRENT_M4 = 33051
        FLT_UNDERCURRENT_M5 = 33052
        FLT_UNDERCURRENT_M6 = 33053
        FLT_UNDERCURRENT_M7 = 33054
        FLT_UNDERCURRENT_M8 = 33055
        FLT_UNDERCURRENT_M9 = 33056
        FLT_UNDERCURRENT_M10 = 33057
        FLT_UNDERCURRENT_M11 = 33058
        FLT_UNDERCURRENT_M12 = 33059
    End Enum

    '--- MEMBERS - STRUCTURES ---
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Private Structure ThreadInterface
        Dim ThreadCommand As ThreadCommand
        Dim MotorGroup As MotorGroup
        Dim MemoNumber As MemoNumber
        Dim DesiredPosition As Int32
        Dim ActivateContainerOrShelfStop As Boolean
    End Structure

    ''' <summary>
    ''' Two-point calibration for one motor group: a position equal to ImpulsesForLowerDisplay shows
    ''' LowerDisplayValue, one equal to ImpulsesForUpperDisplay shows UpperDisplayValue, with linear
    ''' interpolation in between. -1 marks values the box reports as unset.
    ''' </summary>
    Public Structure DisplayData
        Dim ImpulsesForLowerDisplay As Integer
        Dim ImpulsesForUpperDisplay As Integer
        Dim LowerDisplayValue As Double
        Dim UpperDisplayValue As Double
        Dim UseDecimalPoint As Boolean
    End Structure

    ''' <summary>
    ''' DisplayData holds one entry per motor group, filled by GetDisplaySettings, and is indexed
    ''' directly by MotorGroup in CalculateHandsetDisplay.
    ''' </summary>
    Public Structure DisplaySettings
        Dim DisplayUnit As DisplayUnit
        Dim DisplayData() As DisplayData
    End Structure

    Public Structure Moves
        Dim MovesDownwards As Int32
        Dim MovesUpwards As Int32
    End Structure

    Public Structure CurrentLog
        Dim AverageDownwards As Double
        Dim MaxDownwards As Double
        Dim AverageUpwards As Double
        Dim MaxUpwards As Double
    End Structure

    Public Structure HandsetDisplay
        Dim DisplayText As String
        Dim IsBlinking As Boolean
    End Structure

    Public Structure ContainerShelfStopSettings
        Dim ContainerStopPosition As Integer
        Dim ShelfStopPosition As Integer
        Dim ContainerStopActive As Boolean
        Dim ShelfStopActive As Boolean
    End Structure

    ''' <summary>
    ''' Filled by GetAllSettings. Per-group arrays have MAX_MF_MOTOR_GROUPS entries, MemoryPositions
    ''' is indexed by group and then memo, and raw values of 65535 or 255 are reported as -1 or
    ''' Faults.NONE.
    ''' </summary>
    Public Structure ControlUnitSettings
        Dim ControlUnitName As String
        Dim FirmwareVersion As Version
        Dim HandsetProtocolVersion As Version
        Dim HandsetProtocolFeatures As HandsetProtocolFeatures
        Dim MotorGroupAssignment() As Integer
        Dim CurrentPosition() As Integer
        Dim LowerLimit() As Integer
        Dim UpperLimit() As Integer
        Dim ContainerAndShelfStopFunctionAvailable() As Boolean
        Dim ContainerAndShelfStop() As ContainerShelfStopSettings
        Dim MemoryPositions()() As Integer
        Dim HandsetType As HandsetType
        Dim DisplaySettings As DisplaySettings
        Dim SystemState As SystemState
        Dim CurrentDisplayedError As String
        Dim CurrentErrorCode As Faults
        Dim LastLoggedErrorCode As Faults
        Dim SafetyStopActive() As Boolean
        Dim NumberOfMoves() As Moves
        Dim LoggedCurrents() As CurrentLog
        Dim OEMInformation() As Byte
        Dim CurrentHandsetDisplay() As HandsetDisplay
    End Structure

    ''' <summary>
    ''' Snapshot of calibration plus current positions; GetMovingMotGrp compares a new snapshot with
    ''' LastDisplaySettings to find the group that moved.
    ''' </summary>
    Private Structure InternalDisplaySetting
        Dim DisplaySettings As DisplaySettings
        Dim CurrentPosition() As Integer
    End Structure

    '--- PUBLIC PROPERTIES
    '''<summary>This property gets or sets the timeout when the system will automatically disconnect from the VirtualHandset, after there was no communication for a configured time (=ms).</summary>
    Public Property AutoDisconnectTimeout() As Integer
        Get
            Return iAutoDisconnectTimeout
        End Get
        Set(value As Integer)
            ' The loop reads the property each time it extends AutoDisconnectTime, so a new value
            ' applies from the next command.
            iAutoDisconnectTimeout = value
        End Set
    End Property
    ''' <summary>This property gets or sets the ComPort, which should be used for communication of the active VirtualHandset.</summary>
    Public Property ComPort() As String
        Get
            Return sComPort
        End Get
        Set(ByVal value As String)
            ' Only stored; it takes effect at the next OpenPortImpl, and Connect overwrites it
            ' with its own argument.
            sComPort = value
        End Set
    End Property
    ''' <summary>This property gets or sets the digits, which the handset should use.</summary>
    Public Property DisplayDigits() As HandsetDigits
        Get
            Return enDisplayDigits
        End Get
        Set(ByVal value As HandsetDigits)
            ' Read wherever placeholder texts are built; the LDP sender receives the value only
            ' once, in Connect.
            enDisplayDigits = value
        End Set
    End Property
    ''' <summary>This property gets or sets the value, whether the the Control Box is kept awake.</summary>
    Public Property KeepControlBoxAwake() As Boolean
        Get
            Return bKeepControlBoxAwake
        End Get
        Set(ByVal value As Boolean)
            bKeepControlBoxAwake = value
        End Set
    End Property
    ''' <summary>This property returns, which protocol type is currently used in a connected virtual handset.</summary>
    Private ReadOnly Property ProtocolType() As VirtualHandsetProtocol
        Get
            ' Derived from the sender rather than UsedVirtualHandset, so with XCP it stays None
            ' until the loop's first ConnectVirtualHandset or an IsAliveImp call has created a
            ' sender.
            If LDPProtocolSender IsNot Nothing Then
                'Return type of connected virtual handset
                If LDPProtocolSender.ProtocolSerial = True Then
                    Return VirtualHandsetProtocol.LDPVirtualHandset
                Else
                    Return VirtualHandsetProtocol.LDHandsetProtocolOverXCP
                End If
            End If
            Return VirtualHandsetProtocol.None
        End Get
    End Property
    ''' <summary>This property returns, if the control box is awake.</summary>
    Public ReadOnly Property IsAwake() As Boolean
        Get
            Return bIsAwake
        End Get
    End Property

    '--- PUBLIC METHODS ---
    Public Sub New()
        ' Comm owns the serial port and the control box object reached as Comm.ControlBox; the
        ' ControlBox field is the same object cast after a successful connect.
        Comm = New Communication.Communication()
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Stops the background thread and closes the port of a connected handset.
        Disconnect()
    End Sub

    Public Function GetAvailableComPorts() As String()
        ' Lists the port names known to the system without opening any port.
        Return Comm.SerialPort.GetPortNames()
    End Function

    ''' <summary>
    ''' Returns Nothing while connected so the live port is left alone; otherwise it closes any port
    ''' this instance opened and lets Comm scan for a port with an XCP control box.
    ''' </summary>
    Public Function GetPortOfFirstFoundControlUnit() As String
        If IsConnected() Then
            Return Nothing
        End If
        Dim sReturn As String = ""
        SyncLock CommunicationLock
            If ComPortIsOpen Then ClosePortImpl()
            sReturn = Comm.GetComPortOfConnectedXCPControlbox(New IControlBox.StructVersionInfo(), Communication.Communication.EnumDeviceClass.ControlBox_XCP)
        End SyncLock
        Return sReturn
    End Function

    ''' <summary>
    ''' Stores the branding rules before connecting because XcpConnectImpl checks them during the
    ''' connect; they stay in effect for every later XCP connect.
    ''' </summary>
    Public Overloads Function Connect(ByVal ComPort As String, ByVal BrandingHash As String, ByVal AllowNotBranded As Boolean) As Integer
        Me.BrandingHash = BrandingHash
        AllowNotBrandedCBs = AllowNotBranded
        Return Connect(ComPort)
    End Function
    ''' <summary>
    ''' Returns 0 or a negative code: -10 already connected, -15 empty port, -20 port open failed,
    ''' -30 XCP connect failed (a branding reject included), -40 or -50 read failed, -100 firmware
    ''' major below 2. Each failure after opening closes the port again.
    ''' </summary>
    Public Overloads Function Connect(ByVal ComPort As String) As Integer
        Dim FirmwareVersion As New Version
        Dim bUseLDP As Boolean = False

        If VirtualHandsetConnected Then Return -10
        If ComPort = "" Then
            Return -15
        End If

        SyncLock CommunicationLock
            Dim readBuffer(100) As Byte
            'Connect
            If PortIsOpen() Then ClosePortImpl()
            Me.ComPort = ComPort
            'Connect
            If OpenPortImpl() < 0 Then ClosePortImpl() : Return -20
            If XcpConnect() < 0 Then
                ClosePortImpl()
                Return -30
            End If
            'Read firmware-version
            If ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data, readBuffer, 7, 2) < 0 Then
                ClosePortImpl()
                Return -40
            End If
            ' The two bytes become major and minor, so bytes 2 and 5 give version 2.5, which
            ' selects the XCP protocol below, while 1 and 9 give 1.9 and end in -100.
            FirmwareVersion = New Version(readBuffer(0), readBuffer(1))
            'Check, if LDP is supported
            If ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data, readBuffer, 111, 1) < 0 Then
                ClosePortImpl()
                Return -50
            End If
            bUseLDP = False
        End SyncLock

        'Determine handset protocol
        If FirmwareVersion.Major >= 2 And FirmwareVersion.Minor >= 0 And Not bUseLDP Then
            UsedVirtualHandset = VirtualHandsetProtocol.LDHandsetProtocolOverXCP
            'Create Background thread
            BackgroundThreadStart()
        ElseIf FirmwareVersion.Major >= 2 And FirmwareVersion.Minor >= 0 And bUseLDP Then
            UsedVirtualHandset = VirtualHandsetProtocol.LDPVirtualHandset
            '--- Initialize the used classes ---
            'Reconection to LDPVirtualhandset
            XcpDisconnect()
            ClosePortImpl()
            ComPortIsOpen = True
            'Init LDP-Virtualhandset
            LDPProtocolSender = New clsLDPVirtualHandset()
            LDPProtocolSender.DisplayDigits = enDisplayDigits
            AddHandler DirectCast(LDPProtocolSender, clsLDPVirtualHandset).OnUpdateDisplay, AddressOf OnUpdateDisplayLDPVirtualHandset
            If LDPProtocolSender.Connect(ComPort) < 0 Then
                ClosePortImpl()
                Return -20
            End If
            'Update display when IsAlive is not called 
            LDPProtocolSender.SendForceDisplayUpdate()
            'Create Background thread
            BackgroundThreadStart()
        Else
            UsedVirtualHandset = VirtualHandsetProtocol.None
            ClosePortImpl()
            Return -100
        End If
        ' Must come before GetDisplaySettings, which returns -10 while not connected; its result
        ' is not checked, so Connect still returns 0 when that read fails.
        VirtualHandsetConnected = True
        ' Read the settings of the display and store them
        If GetDisplaySettings(LastDisplaySettings) >= 0 Then
        End If
        bIsAwake = True
        Return 0
    End Function

    ''' <summary>
    ''' Signals oAutoReset for each non-empty display text; empty texts and a missing event object
    ''' are ignored.
    ''' </summary>
    Private Sub OnWaitForReceive(ByVal LDPHandsetDisplay As clsLDPVirtualHandset.HandsetDisplay)
        If oAutoReset Is Nothing Then
            Exit Sub
        Else
            If Not LDPHandsetDisplay.DisplayText.Equals("") Then
                oAutoReset.Set()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stops the thread before closing anything, so the loop cannot use the port or the sender
    ''' during the teardown. Returns -5 when not connected; with no protocol chosen it returns -100
    ''' and leaves the connected flag set.
    ''' </summary>
    Public Function Disconnect() As Integer
        If Not VirtualHandsetConnected Then
            Return -5
        End If

        'Stop the background thread
        BackgroundThreadStopWait()
        'Disconnection
        SyncLock CommunicationLock
            If UsedVirtualHandset = VirtualHandsetProtocol.LDHandsetProtocolOverXCP Then
                XcpDisconnect()
            ElseIf UsedVirtualHandset = VirtualHandsetProtocol.LDPVirtualHandset Then
                LDPProtocolSender.Disconnect()
                ' Removing the handler keeps a later LDP Connect, which adds it again, from
                ' getting two calls per display update.
                RemoveHandler DirectCast(LDPProtocolSender, clsLDPVirtualHandset).OnUpdateDisplay, AddressOf OnUpdateDisplayLDPVirtualHandset
            Else
                Return -100
            End If

            If PortIsOpen() Then ClosePortImpl()
        End SyncLock
        VirtualHandsetConnected = False
        bIsAwake = False
        Return 0
    End Function

    Public Function IsConnected() As Boolean
        Return VirtualHandsetConnected
    End Function

    ''' <summary>
    ''' Ends the XCP session under CommunicationLock; with LDP it does nothing, and it returns 0 in
    ''' both cases.
    ''' </summary>
    Public Function SynchronizeAfterDrivingFinished() As Integer
        SyncLock CommunicationLock
            If Me.UsedVirtualHandset = VirtualHandsetProtocol.LDHandsetProtocolOverXCP Then
                XcpDisconnect()
            End If
        End SyncLock
        Return 0
    End Function

    ''' <summary>
    ''' Asks Comm directly instead of reading ComPortIsOpen, which the LDP setup sets True right
    ''' after closing Comm's port.
    ''' </summary>
    Public Function checkComport() As Boolean
        Return Comm.PortIsOpen
    End Function

    ''' <summary>
    ''' Opens an XCP session for a settings call. For LDP the sender is disconnected first to free
    ''' the shared port, then the port is reopened (clearing the command queue) and XCP connected;
    ''' SettingsDisconnect undoes this. Codes: -15 sender or XCP failure, -20 port open failed, -30
    ''' XCP failed after reopen, -100 no protocol.
    ''' </summary>
    Private Function SettingsConnect() As Integer
        If UsedVirtualHandset = VirtualHandsetProtocol.LDHandsetProtocolOverXCP Then
            If XcpConnect() < 0 Then
                Return -15
            End If
        ElseIf UsedVirtualHandset = VirtualHandsetProtocol.LDPVirtualHandset Then
            'Disable the virtual handset
            'Needed because the virtual handset can have the same Port open.
            If LDPProtocolSender.Disconnect() < 0 Then
                Return -15
            End If
            'Connect
            If OpenPortImpl() < 0 Then
                Return -20
            End If
            If XcpConnect() < 0 Then
                Return -30
            End If
        Else
            Return -100
        End If
        Return 0
    End Function

    ''' <summary>
    ''' With the XCP protocol it returns 0 without closing anything, so the session stays open. With
    ''' LDP it closes XCP and the port, marks the port open for the loop and reconnects the sender,
    ''' returning -20 if that fails; with no protocol it returns -100.
    ''' </summary>
    Private Function SettingsDisconnect() As Integer
        If UsedVirtualHandset <> VirtualHandsetProtocol.LDHandsetProtocolOverXCP Then
            If UsedVirtualHandset = VirtualHandsetProtocol.LDPVirtualHandset Then
                ' Reenable the virtual handset
                ' Needed because the virtual handset can have the same Port open.
                ' Reconection to LDPVirtualhandset
                XcpDisconnect()
                ClosePortImpl()
                ComPortIsOpen = True
                If LDPProtocolSender.Connect(ComPort) < 0 Then
                    Return -20
                End If
                ' Update display when IsAlive is not called 
                LDPProtocolSender.SendForceDisplayUpdate()
            Else
                Return -100
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Reads positions and calibration inside one settings session. Every failure, the inner read
    ''' included, is turned into an exception so the Catch calls SettingsDisconnect and the method
    ''' returns -100; -10 means not connected and 0 success.
    ''' </summary>
    Private Function GetDisplaySettings(ByRef CurrentDisplaySettings As InternalDisplaySetting) As Integer
        If Not IsConnected() Then
            Return -10
        End If
        SyncLock CommunicationLock
            Dim readBuffer(100) As Byte
            Try
                If SettingsConnect() < 0 Then Throw New Exception("Return -15")

                CurrentDisplaySettings = New InternalDisplaySetting()

                If ControlBox Is Nothing Then
                    Throw New Exception("Return -16")
                End If

                ' Read current positions
                ReDim CurrentDisplaySettings.CurrentPosition(MAX_MF_MOTOR_GROUPS - 1)

                ' Ten bytes hold five signed 16-bit positions, decoded with BitConverter.ToInt16,
                ' so group i uses offset i * 2 (0, 2, 4, 6, 8).
                If Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data, readBuffer, 69, 10) < 0 Then
                    Throw New Exception("Return -30")
                End If

                For i As Integer = 0 To CurrentDisplaySettings.CurrentPosition.Length - 1
                    CurrentDisplaySettings.CurrentPosition(i) = BitConverter.ToInt16(readBuffer, i * 2)
                Next i

                ' Calls the DisplaySettings overload, which opens no session or lock of its own
                ' and reuses this one.
                If GetDisplaySettings(CurrentDisplaySettings.DisplaySettings) < 0 Then Throw New Exception("Return -30")
                If SettingsDisconnect() < 0 Then Throw New Exception("Return -30")
                Return 0
            Catch ex As Exception
                SettingsDisconnect()
                Return -100
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads every setting in one XCP session under CommunicationLock. Each failed step throws, so
    ''' the Catch calls SettingsDisconnect and -100 is returned; the exception texts are not passed
    ''' on. The ByRef structure is replaced at the start, so a failure leaves it partly filled.
    ''' </summary>
    Public Function GetAllSettings(ByRef SControlUnitSettings As ControlUnitSettings) As Integer
        If Not IsConnected() Then
            Return -10
        End If
        SyncLock CommunicationLock
            Dim readBuffer(100) As Byte
            Try
                If SettingsConnect() < 0 Then
                    Throw New Exception("Return -15")
                End If
                SControlUnitSettings = New ControlUnitSettings()

                If ControlBox Is Nothing Then Throw New Exception("Return -16")
                Dim VersionInfo As New IControlBox.StructVersionInfo()
                If ControlBox.GetVersion(VersionInfo) < 0 Then
                    Throw New Exception("Return -20")
                End If
                SControlUnitSettings.FirmwareVersion = VersionInfo.FirmwareVersion
                SControlUnitSettings.ControlUnitName = VersionInfo.DisplayName

                'Reading of States
                'Get system state
                If ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data,
                                   readBuffer,
                                   48,
                                   1) < 0 Then Throw New Exception("Return -30")
                ' The raw byte is stored unchanged, so a value above 12 has no named SystemState
                ' member.
                SControlUnitSettings.SystemState = readBuffer(0)

                'Get the handset protocol version
                If ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data,
                                   readBuffer,
                                   7,
                                   2) < 0 Then
                    Throw New Exception("Return -30")
                End If
                SControlUnitSettings.HandsetProtocolVersion = New Version(readBuffer(0), readBuffer(1))

                'Get the handset protocol features
                If ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data,
                                   readBuffer,
                                   111,
                                   1) < 0 Then
                    Throw New Exception("Return -30")
                End If
                If readBuffer(0) = 0 Then
                    SControlUnitSettings.HandsetProtocolFeatures = HandsetProtocolFeatures.ProtocolSupportsLegacyHandset
                ElseIf readBuffer(0) = 1 Then
                    SControlUnitSettings.HandsetProtocolFeatures = HandsetProtocolFeatures.ProtocolSupportsLegacyAndLDPHandset
                End If

                'Get the current position of the motor groups
                ReDim SControlUnitSettings.CurrentPosition(MAX_MF_MOTOR_GROUPS - 1)

                If Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data,
                                        readBuffer,
                                        69,
                                        10) < 0 Then
                    Throw New Exception("Return -30")
                End If

                For i As Integer = 0 To SControlUnitSettings.CurrentPosition.Length - 1
                    SControlUnitSettings.CurrentPosition(i) = BitConverter.ToInt16(readBuffer, i * 2)
                Next i

                ' Get the lower limit of the motor groups
                ReDim SControlUnitSettings.LowerLimit(MAX_MF_MOTOR_GROUPS - 1)

                If Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data,
                                        readBuffer,
                                        96,
                                        10) < 0 Then
                    Throw New Exception("Return -30")
                End If

                For i As Integer = 0 To SControlUnitSettings.LowerLimit.Length - 1
                    SControlUnitSettings.LowerLimit(i) = BitConverter.ToInt16(readBuffer, i * 2)
                Next i

                ' Get the upper limit of the motor groups
                ReDim SControlUnitSettings.UpperLimit(MAX_MF_MOTOR_GROUPS - 1)

                If Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data,
                                        readBuffer,
                                        97,
                                        10) < 0 Then
                    Throw New Exception("Return -30")
                End If

                For i As Integer = 0 To SControlUnitSettings.UpperLimit.Length - 1
                    SControlUnitSettings.UpperLimit(i) = BitConverter.ToInt16(readBuffer, i * 2)
                Next i

                ' Get the memory positions
                ReDim SControlUnitSettings.MemoryPositions(MAX_MF_MOTOR_GROUPS - 1)

                ' One read per group at location 99 plus the group index, each returning six
                ' 16-bit memo values at offsets 0 to 10, so memo 3 of a group sits at offset 4.
                For index As Integer = 0 To SControlUnitSettings.MemoryPositions.Length - 1
                    SControlUnitSettings.MemoryPositions(index) = New Integer(MAX_MEMO_POSITIONS - 1) {}
                    If Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data,
                                            readBuffer,
                                            99 + index,
                                            MAX_MEMO_POSITIONS * 2) < 0 Then
                        Throw New Exception("Return -30")
                    End If

                    For j As Integer = 0 To SControlUnitSettings.MemoryPositions(index).Length - 1
                        SControlUnitSettings.MemoryPositions(index)(j) = BitConverter.ToInt16(readBuffer, j * 2)
                    Next j
                Next index

                ' Get the number of moves
                ReDim SControlUnitSettings.NumberOfMoves(MAX_MF_MOTOR_GROUPS - 1)

                If Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data,
                                        readBuffer,
                                        67,
                                        (4 * 2) * MAX_MF_MOTOR_GROUPS) < 0 Then
                    Throw New Exception("Return -30")
                End If

                ' Each group uses a 4-byte step: the downward count at i * 4 and the upward count
                ' at i * 4 + 2, both unsigned; 65535 means no count and becomes -1. Group 2 (index
                ' 1) reads offsets 4 and 6.
                For i As Integer = 0 To SControlUnitSettings.NumberOfMoves.Length - 1
                    SControlUnitSettings.NumberOfMoves(i).MovesDownwards = IIf(BitConverter.ToUInt16(readBuffer, (i * 4)) <> 65535, BitConverter.ToUInt16(readBuffer, (i * 4)), -1)
                    SControlUnitSettings.NumberOfMoves(i).MovesUpwards = IIf(BitConverter.ToUInt16(readBuffer, (i * 4) + 2) <> 65535, BitConverter.ToUInt16(readBuffer, (i * 4) + 2), -1)
                Next

                'Get measured currents
                ReDim SControlUnitSettings.LoggedCurrents(MAX_MF_MOTOR_GROUPS - 1)

                If Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data,
                                        readBuffer,
                                        39,
                                        (8 * 2) * MAX_MF_MOTOR_GROUPS) < 0 Then
                    Throw New Exception("Return -30")
                End If

                ' Each group uses 8 bytes: average and maximum down, then average and maximum up.
                ' Values are read signed and scaled by 0.0009765625 (1/1024), so 1536 gives 1.5;
                ' the unsigned value 65535 marks an empty entry and becomes -1.
                For i As Integer = 0 To SControlUnitSettings.LoggedCurrents.Length - 1
                    SControlUnitSettings.LoggedCurrents(i).AverageDownwards = IIf(BitConverter.ToUInt16(readBuffer, (i * 8)) <> 65535, BitConverter.ToInt16(readBuffer, (i * 8)) * 0.0009765625, -1)
                    SControlUnitSettings.LoggedCurrents(i).MaxDownwards = IIf(BitConverter.ToUInt16(readBuffer, (i * 8) + 2) <> 65535, BitConverter.ToInt16(readBuffer, (i * 8) + 2) * 0.0009765625, -1)
                    SControlUnitSettings.LoggedCurrents(i).AverageUpwards = IIf(BitConverter.ToUInt16(readBuffer, (i * 8) + 4) <> 65535, BitConverter.ToInt16(readBuffer, (i * 8) + 4) * 0.0009765625, -1)
                    SControlUnitSettings.LoggedCurrents(i).MaxUpwards = IIf(BitConverter.ToUInt16(readBuffer, (i * 8) + 6) <> 65535, BitConverter.ToInt16(readBuffer, (i * 8) + 6) * 0.0009765625, -1)
                Next

                'Get Safety Stop Function
                ReDim SControlUnitSettings.ContainerAndShelfStopFunctionAvailable(MAX_MF_MOTOR_GROUPS - 1)
                ReDim SControlUnitSettings.ContainerAndShelfStop(SControlUnitSettings.ContainerAndShelfStopFunctionAvailable.Length - 1)
                If Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data, readBuffer, 98, 5 * MAX_MF_MOTOR_GROUPS) < 0 Then
                    Throw New Exception("Return -30")
                End If

                ' Each group uses 5 bytes: container stop position at i * 5, shelf stop position
                ' at i * 5 + 2 and a flag byte at i * 5 + 4 whose bit 0 means available, bit 1
                ' container active and bit 2 shelf active. Flags &H3 with a valid position give
                ' available and container active.
                For i As Integer = 0 To SControlUnitSettings.ContainerAndShelfStop.Length - 1
                    SControlUnitSettings.ContainerAndShelfStop(i).ContainerStopPosition = BitConverter.ToInt16(readBuffer, (i * 5))
                    SControlUnitSettings.ContainerAndShelfStop(i).ShelfStopPosition = BitConverter.ToInt16(readBuffer, (i * 5) + 2)
                    ' bValidPos is False only when both stop positions are -1, and then all
                    ' three flags are reported False.
                    Dim bValidPos As Boolean = IIf((SControlUnitSettings.ContainerAndShelfStop(i).ContainerStopPosition = -1) And (SControlUnitSettings.ContainerAndShelfStop(i).ShelfStopPosition = -1), False, True)
                    SControlUnitSettings.ContainerAndShelfStopFunctionAvailable(i) = IIf(bValidPos And (readBuffer(i * 5 + 4) And &H1) = 1, True, False)
                    SControlUnitSettings.ContainerAndShelfStop(i).ContainerStopActive = IIf(bValidPos And (readBuffer(i * 5 + 4) And &H2) = 2, True, False)
                    SControlUnitSettings.ContainerAndShelfStop(i).ShelfStopActive = IIf(bValidPos And (readBuffer(i * 5 + 4) And &H4) = 4, True, False)
                Next

                'Get the motor group assignment in the control box
                ReDim SControlUnitSettings.MotorGroupAssignment(MAX_MF_MOTOR_GROUPS - 1)

                If Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data,
                                        readBuffer,
                                        109,
                                        2 * MAX_MF_MOTOR_GROUPS) < 0 Then
                    Throw New Exception("Return -30")
                End If

                ' One byte per group; 255 becomes -1 and any other byte is the assignment number.
                For i As Integer = 0 To SControlUnitSettings.MotorGroupAssignment.Length - 1
                    SControlUnitSettings.MotorGroupAssignment(i) = IIf(readBuffer(i) <> 255, readBuffer(i), -1)
                Next

                ' Get last logged fault
                Dim ErrorEntry As New IControlBox.StructFaultEntry()
                ' A return of 0 is reported as Faults.NONE, a positive return takes the entry's
                ' CurrentFaultEntryNumber, and a negative return aborts the call.
                Dim errorcode As Int32 = ControlBox.ReadNewestFaultEntry(ErrorEntry)
                If errorcode < 0 Then Throw New Exception("Return -30")

                If errorcode = 0 Then
                    ' Last log entry
                    SControlUnitSettings.LastLoggedErrorCode = Faults.NONE
                Else
                    SControlUnitSettings.LastLoggedErrorCode = ErrorEntry.CurrentFaultEntryNumber
                End If

                If Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data,
                                        readBuffer,
                                        107,
                                        2) < 0 Then Throw New Exception("Return -30")

                ' 65535 means no active fault; any other value, such as 513 (high byte 2), is
                ' stored and turned into the handset text "E2".
                SControlUnitSettings.CurrentErrorCode = IIf(BitConverter.ToUInt16(readBuffer, 0) <> 65535, BitConverter.ToUInt16(readBuffer, 0), Faults.NONE)
                SControlUnitSettings.CurrentDisplayedError = CalculateDisplayedErrorForHandsetDisplay(SControlUnitSettings.CurrentErrorCode)

                'Read OEM Data
                ReDim SControlUnitSettings.OEMInformation(OEM_INFORMATION_LENGTH - 1)
                If Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data,
                                        readBuffer,
                                        110,
                                        OEM_INFORMATION_LENGTH) < 0 Then
                    Throw New Exception("Return -30")
                End If

                Array.Copy(readBuffer, 0, SControlUnitSettings.OEMInformation, 0, OEM_INFORMATION_LENGTH)

                'Read handset type
                If Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data,
                                        readBuffer,
                                        104,
                                        1) < 0 Then Throw New Exception("Return -30")

                ' 255 becomes -1, which matches no HandsetType member.
                SControlUnitSettings.HandsetType = IIf(readBuffer(0) <> 255, readBuffer(0), -1)

                'Get safety stop state
                ReDim SControlUnitSettings.SafetyStopActive(MAX_SAFETY_STOP_CHANNELS - 1)  ' It's only possible to have two safety stop switches
                If Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data,
                                        readBuffer,
                                        108,
                                        MAX_SAFETY_STOP_CHANNELS) < 0 Then Throw New Exception("Return -30")

                ' A byte other than 0 or 255, such as 1, counts as an active safety stop.
                For i As Integer = 0 To SControlUnitSettings.SafetyStopActive.Length - 1
                    ' 0 = Safety-Stop not active
                    ' 255 = Safety-Stop not connected

                    SControlUnitSettings.SafetyStopActive(i) = IIf((readBuffer(i) <> 255) And (readBuffer(i) <> 0), True, False)
                Next i

                ' The inner read fills DisplaySettings from this same session before the display
                ' texts below are computed from it.
                If GetDisplaySettings(SControlUnitSettings.DisplaySettings) < 0 Then Throw New Exception("Return -30")

                'Calculate handset display
                ReDim SControlUnitSettings.CurrentHandsetDisplay(MAX_MF_MOTOR_GROUPS - 1)

                For i As Integer = 0 To SControlUnitSettings.CurrentHandsetDisplay.Length - 1
                    ' Every group gets the same system state and fault code, so an active fault
                    ' shows on all five texts. CalculateHandsetDisplay keeps a static error flag
                    ' shared with the background loop.
                    SControlUnitSettings.CurrentHandsetDisplay(i) = CalculateHandsetDisplay(SControlUnitSettings.DisplaySettings, i, SControlUnitSettings.SystemState, SControlUnitSettings.CurrentErrorCode, SControlUnitSettings.CurrentPosition(i))
                Next i

                If SettingsDisconnect() < 0 Then
                    Throw New Exception("Return -30")
                End If
                Return 0
            Catch ex As Exception
                SettingsDisconnect()
                Return -100
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' The argument checks run after SettingsConnect, so a bad argument still opens and closes a
    ''' settings session; every failure returns -100, and exactly OEM_INFORMATION_LENGTH bytes are
    ''' required.
    ''' </summary>
    Public Function WriteOEMInformation(ByVal aOEMInfo() As Byte) As Integer
        If Not IsConnected() Then
            Return -10
        End If
        SyncLock CommunicationLock
            Try
                If SettingsConnect() < 0 Then
                    Throw New Exception("Return -15")
                End If

                If ControlBox Is Nothing Then
                    Throw New Exception("Return -16")
                End If

                If aOEMInfo Is Nothing Then
                    Throw New Exception("Return -20")
                End If

                If aOEMInfo.Length <> OEM_INFORMATION_LENGTH Then
                    Throw New Exception("Return -30")
                End If

                'Write OEM Data
                If Comm.ControlBox.Write(IControlBox.EnumDataLocation.Configuration_Data,
                                         aOEMInfo,
                                         110,
                                         OEM_INFORMATION_LENGTH) < 0 Then
                    Throw New Exception("Return -40")
                End If

                If SettingsDisconnect() < 0 Then
                    Throw New Exception("Return -40")
                End If

            Catch ex As Exception
                SettingsDisconnect()
                Return -100
            End Try
            Return 0

        End SyncLock
    End Function
    ''' <summary>
    ''' Argument checks run before any session: -20 bad group, -30 bad memo, -40 position outside
    ''' Int16. The value is sent with SendSetMemoPosition through a temporary
    ''' clsLDHandsetProtocolOverXCP bound to the current ControlBox; a later failure returns -100.
    ''' </summary>
    Public Function WriteMemoryPosition(ByVal MotorGroup As MotorGroup, ByVal MemoNumber As MemoNumber, ByVal Position As Integer) As Integer
        If Not IsConnected() Then
            Return -10
        End If
        SyncLock CommunicationLock
            If (CInt(MotorGroup) < 0) Or (CInt(MotorGroup) >= MAX_MF_MOTOR_GROUPS) Then Return -20
            If (CInt(MemoNumber) < 0) Or (CInt(MemoNumber) >= MAX_MEMO_POSITIONS) Then Return -30
            If (Position < Int16.MinValue) Or (Position > Int16.MaxValue) Then Return -40
            Try
                If SettingsConnect() < 0 Then Throw New Exception("Return -15")

                If ControlBox Is Nothing Then Throw New Exception("Return -16")

                Dim LDPOverXCP As New clsLDHandsetProtocolOverXCP(ControlBox, False)

                If LDPOverXCP.SendSetMemoPosition(Position, MemoNumber, MotorGroup) < 0 Then Throw New Exception("Return -30")

                If SettingsDisconnect() < 0 Then Throw New Exception("Return -40")

                Return 0
            Catch ex As Exception
                SettingsDisconnect()
                Return -100
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Checks the shape before any session: Nothing gives -20, not five groups -30, a group without
    ''' six memos -40. A row that is Nothing raises NullReferenceException here, outside the Try.
    ''' </summary>
    Public Function WriteMemoryPosition(ByVal MemoryPositions()() As Integer) As Integer
        If Not IsConnected() Then
            Return -10
        End If
        SyncLock CommunicationLock
            Dim x As Integer                ' Row
            Dim y As Integer                ' Column

            If MemoryPositions Is Nothing Then
                Return -20
            End If

            If MemoryPositions.Length <> MAX_MF_MOTOR_GROUPS Then
                Return -30
            End If

            For x = 0 To MemoryPositions.Length - 1
                If MemoryPositions(x).Length <> MAX_MEMO_POSITIONS Then
                    Return -40
                End If
            Next x

            Try
                If SettingsConnect() < 0 Then Throw New Exception("Return -15")

                If ControlBox Is Nothing Then Throw New Exception("Return -16")

                'Write memory positions
                Dim LDPOverXCP As New clsLDHandsetProtocolOverXCP(ControlBox, False)
                For x = 0 To MemoryPositions.Length - 1
                    For y = 0 To MemoryPositions(x).Length - 1
                        ' Negative entries are skipped, so a row of {100, -1, -1, -1, -1, -1}
                        ' writes only memo 1 of that group; the first failed write stops the loop
                        ' and returns -100, leaving earlier writes done.
                        If MemoryPositions(x)(y) >= 0 Then
                            If LDPOverXCP.SendSetMemoPosition(MemoryPositions(x)(y), y, x) < 0 Then Throw New Exception("Return -50")
                        End If
                    Next y
                Next x

                If SettingsDisconnect() < 0 Then Throw New Exception("Return -60")
            Catch ex As Exception
                SettingsDisconnect()
                Return -100
            End Try

            Return 0
        End SyncLock
    End Function

    ''' <summary>
    ''' Wraps WriteContainerStopSettingImpl in a settings session; any failure, a bad group or
    ''' position included, returns -100.
    ''' </summary>
    Public Function WriteContainerStopSetting(ByVal MotorGroup As MotorGroup, ByVal ContainerStopPosition As Integer, ByVal SetContainerStopActive As Boolean) As Integer
        If Not IsConnected() Then
            Return -10
        End If
        SyncLock CommunicationLock
            Try
                If SettingsConnect() < 0 Then Throw New Exception("Return -15")

                If WriteContainerStopSettingImpl(MotorGroup, ContainerStopPosition, SetContainerStopActive) < 0 Then Throw New Exception("Return -20")

                If SettingsDisconnect() < 0 Then Throw New Exception("Return -30")

                Return 0
            Catch ex As Exception
                SettingsDisconnect()
                Return -100
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Expects CommunicationLock held and an XCP session open. A disabled stop is sent with
    ''' position 0 in place of the caller's value; -20 marks a bad group or a position outside Int16
    ''' and -30 a failed send.
    ''' </summary>
    Private Function WriteContainerStopSettingImpl(ByVal MotorGroup As MotorGroup, ByVal ContainerStopPosition As Integer, ByVal SetContainerStopActive As Boolean) As Integer
        If Not IsConnected() Then
            Return -10
        End If
        If (CInt(MotorGroup) < 0) Or (CInt(MotorGroup) >= MAX_MF_MOTOR_GROUPS) Or
            (ContainerStopPosition < Int16.MinValue) Or (ContainerStopPosition > Int16.MaxValue) Then
            Return -20
        End If

        If SetContainerStopActive = False Then
            ContainerStopPosition = 0
        End If

        Dim LDPOverXCP As New clsLDHandsetProtocolOverXCP(ControlBox, False)
        If LDPOverXCP.SendSetContainerShelfStopToPosition(ContainerStopPosition, SetContainerStopActive, MotorGroup) < 0 Then
            Return -30
        End If
        Return 0
    End Function

    Public Function WriteShelfStopSetting(ByVal MotorGroup As MotorGroup, ByVal ShelfStopPosition As Integer, ByVal SetShelfStopActive As Boolean) As Integer
        If Not IsConnected() Then
            Return -10
        End If
        SyncLock CommunicationLock
            Try
                If SettingsConnect() < 0 Then Throw New Exception("Return -15")

                If WriteShelfStopSettingImpl(MotorGroup, ShelfStopPosition, SetShelfStopActive) < 0 Then Throw New Exception("Return -20")

                If SettingsDisconnect() < 0 Then Throw New Exception("Return -30")

                Return 0
            Catch ex As Exception
                SettingsDisconnect()
                Return -100
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Same contract as WriteContainerStopSettingImpl and the same send call; a disabled shelf stop
    ''' is sent with Int16.MaxValue (32767) in place of the caller's value instead of 0.
    ''' </summary>
    Private Function WriteShelfStopSettingImpl(ByVal MotorGroup As MotorGroup, ByVal ShelfStopPosition As Integer, ByVal SetShelfStopActive As Boolean) As Integer
        If Not IsConnected() Then
            Return -10
        End If
        If (CInt(MotorGroup) < 0) Or (CInt(MotorGroup) >= MAX_MF_MOTOR_GROUPS) Or
            (ShelfStopPosition < Int16.MinValue) Or (ShelfStopPosition > Int16.MaxValue) Then
            Return -20
        End If

        If SetShelfStopActive = False Then
            ShelfStopPosition = Int16.MaxValue
        End If

        Dim LDPOverXCP As New clsLDHandsetProtocolOverXCP(ControlBox, False)
        If LDPOverXCP.SendSetContainerShelfStopToPosition(ShelfStopPosition, SetShelfStopActive, MotorGroup) < 0 Then
            Return -30
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Writes the container stop, then the shelf stop for one group; if the container write fails,
    ''' the shelf write is not attempted and -100 is returned.
    ''' </summary>
    Public Function WriteContainerAndShelfStopSetting(ByVal MotorGroup As MotorGroup, ByVal ContainerAndShelfStop As ContainerShelfStopSettings) As Integer
        If Not IsConnected() Then
            Return -10
        End If
        SyncLock CommunicationLock
            If (CInt(MotorGroup) < 0) Or (CInt(MotorGroup) >= MAX_MF_MOTOR_GROUPS) Then
                Return -20
            End If

            Try
                If SettingsConnect() < 0 Then Throw New Exception("Return -15")

                If ControlBox Is Nothing Then Throw New Exception("Return -16")

                If WriteContainerStopSettingImpl(MotorGroup, ContainerAndShelfStop.ContainerStopPosition, ContainerAndShelfStop.ContainerStopActive) < 0 Then Throw New Exception("Return -30")
                If WriteShelfStopSettingImpl(MotorGroup, ContainerAndShelfStop.ShelfStopPosition, ContainerAndShelfStop.ShelfStopActive) < 0 Then Throw New Exception("Return -40")

                If SettingsDisconnect() < 0 Then Throw New Exception("Return -50")

                Return 0
            Catch ex As Exception
                SettingsDisconnect()
                Return -100
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Lock-free form of the group writer for callers that already opened a session; -30 and -40
    ''' tell which half failed.
    ''' </summary>
    Private Function WriteContainerAndShelfStopSettingImpl(ByVal MotorGroup As MotorGroup, ByVal ContainerAndShelfStop As ContainerShelfStopSettings) As Integer
        If Not IsConnected() Then
            Return -10
        End If
        If (CInt(MotorGroup) < 0) Or (CInt(MotorGroup) >= MAX_MF_MOTOR_GROUPS) Then
            Return -20
        End If

        If WriteContainerStopSettingImpl(MotorGroup, ContainerAndShelfStop.ContainerStopPosition, ContainerAndShelfStop.ContainerStopActive) < 0 Then
            Return -30
        End If

        If WriteShelfStopSettingImpl(MotorGroup, ContainerAndShelfStop.ShelfStopPosition, ContainerAndShelfStop.ShelfStopActive) < 0 Then
            Return -40
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Requires exactly five entries, and index i becomes the motor group, so entry 0 configures
    ''' MotorGroup1. The first failing group stops the loop and returns -100, leaving earlier groups
    ''' written.
    ''' </summary>
    Public Function WriteContainerAndShelfStopSetting(ByVal ContainerAndShelfStop() As ContainerShelfStopSettings) As Integer
        If Not IsConnected() Then
            Return -10
        End If
        SyncLock CommunicationLock
            If ContainerAndShelfStop Is Nothing Then
                Return -20
            End If

            If ContainerAndShelfStop.Length <> MAX_MF_MOTOR_GROUPS Then
                Return -30
            End If

            Try
                If SettingsConnect() < 0 Then Throw New Exception("Return -15")
                If ControlBox Is Nothing Then Throw New Exception("Return -16")

                For i As Integer = 0 To ContainerAndShelfStop.Length - 1
                    If WriteContainerAndShelfStopSettingImpl(i, ContainerAndShelfStop(i)) < 0 Then Throw New Exception("Return -40")
                Next i

                If SettingsDisconnect() < 0 Then Throw New Exception("Return -50")

                Return 0
            Catch ex As Exception
                SettingsDisconnect()
                Return -100
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads the current fault word and converts it like GetAllSettings; DisplayedError is only set
    ''' after a successful read, so a failure leaves the caller's value as it was.
    ''' </summary>
    Public Function GetDisplayedError(ByRef DisplayedError As String) As Integer
        If Not IsConnected() Then
            Return -10
        End If
        SyncLock CommunicationLock
            Dim readBuffer(100) As Byte
            Dim iErrorCode As Integer

            Try
                If SettingsConnect() < 0 Then Throw New Exception("Return -15")
                If ControlBox Is Nothing Then Throw New Exception("Return -16")

                ' Read current error
                If Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data,
                                        readBuffer,
                                        107,
                                        2) < 0 Then Throw New Exception("Return -30")
                iErrorCode = IIf(BitConverter.ToUInt16(readBuffer, 0) <> 65535, BitConverter.ToUInt16(readBuffer, 0), Faults.NONE)

                DisplayedError = CalculateDisplayedErrorForHandsetDisplay(iErrorCode)

                If SettingsDisconnect() < 0 Then Throw New Exception("Return -40")

                Return 0
            Catch ex As Exception
                SettingsDisconnect()
                Return -100
            End Try
        End SyncLock
    End Function

    '--- PRIVATE METHODS ---
    '''<Summary>Starts the Background thread</Summary>
    Private Sub BackgroundThreadStart()
        ' Called from Connect and from the thread's own Finally after an unexpected error. The
        ' stop flags are cleared first so the new loop does not exit at once; IsBackground lets
        ' the process end without joining it.
        SyncLock ThreadStopLock
            ThreadStopping = False
            ThreadStopped = False
        End SyncLock

        BackgroundThread = New System.Threading.Thread(AddressOf BackgroundThreadFunc)
        BackgroundThread.Name = "BackgroundThread"
        BackgroundThread.IsBackground = True
        BackgroundThread.Priority = System.Threading.ThreadPriority.AboveNormal
        BackgroundThread.Start()
    End Sub

    '''<Summary>Waits for the Background thread to stop</Summary>
    Private Sub BackgroundThreadStopWait()
        ' Asks the loop to stop, waits up to ThreadAbortTimeout, then aborts it if it still runs.
        ' The caller must not hold CommunicationLock, because the loop takes that lock each cycle
        ' and could not reach its stop check.
        SyncLock ThreadStopLock
            ThreadStopping = True
        End SyncLock

        If BackgroundThread IsNot Nothing AndAlso BackgroundThread.Join(ThreadAbortTimeout) Then
            BackgroundThread = Nothing
        ElseIf BackgroundThread IsNot Nothing AndAlso BackgroundThread.IsAlive Then
            ' Stop the thread the hard way
            BackgroundThread.Abort()
            ' The abort raises ThreadAbortException inside the loop, whose Catch ends it without a
            ' restart.
            BackgroundThread.Join(ThreadAbortTimeout)
            BackgroundThread = Nothing
        End If

        SyncLock ThreadStopLock
            ThreadStopping = False
            ThreadStopped = True
        End SyncLock
    End Sub

    '''<Summary>Checks if we should stop the Background thread</Summary>
    Private Function ThreadShouldStop() As Boolean
        ' Read under ThreadStopLock so a stop request set on another thread is seen at the next
        ' cycle start.
        Dim shouldStop As Boolean

        SyncLock ThreadStopLock
            shouldStop = ThreadStopping
        End SyncLock

        Return shouldStop
    End Function

    '''<Summary>Main function for the Background thread</Summary>
    Private Sub BackgroundThreadFunc()
        ' NOTE! All exception should be caught before entering finally | otherwise it's hard to debug
        Dim restartThread As Boolean = False

        ' Each cycle takes at most one queued command, then under CommunicationLock connects if
        ' needed, handles the new command, resends the held one and refreshes the display for the
        ' active protocol. Once the deadline passes it ends the session; while not connected over
        ' XCP it watches for the sync message. An unexpected exception ends the loop and Finally
        ' starts a new thread with fresh local state.
        Try
            Dim bWaitForSynchronization As Boolean = False

            Dim ThreadCmd As New ThreadInterface()
            ' Survives across cycles until ManualMoveEnd or StopMovement replaces it, so a single
            ' BeginMove call keeps the move command going every cycle.
            Dim HeldThreadCmd As New ThreadInterface() With {.ThreadCommand = ThreadCommand.None}
            Dim bCmdAvailable As Boolean = False
            ' Whether this thread has a handset session; set by a successful ConnectVirtualHandset
            ' and cleared by the third unanswered poll, by the deadline or when ComPortIsOpen is
            ' False.
            Dim bConnected As Boolean = False
            Dim ActiveMotorGroup As MotorGroup = MotorGroup.MotorGroup1
            Dim bForceUpdate As Boolean = False
            Dim bForceMoveUpdate As Boolean = False
            Dim bUpdateDisplay As Boolean = False
            Dim bForceLDPDisplayUpdate As Boolean = False
            Dim bLDPForceSend As Boolean = False
            Dim bLDPDisplayUpdateRequested As Boolean = False
            Dim bAutomove As Boolean = False
            Dim bModeChange As Boolean = False
            'Start first run
            dtOldRunTime = Date.Now
            Do While Not ThreadShouldStop()
                Dim bSyncAfterDriving As Boolean = False

                ' Keeping the box awake only applies to the XCP protocol; there it forces
                ' connecting, polling and display updates even with an empty queue.
                If (KeepControlBoxAwake AndAlso (ProtocolType = VirtualHandsetProtocol.LDHandsetProtocolOverXCP)) Then
                    bWaitForSynchronization = True
                Else
                    bWaitForSynchronization = False
                End If

                'Check if we have a command to handle
                SyncLock ThreadCommandLock
                    ' One command per cycle, so three queued commands need three cycles with a
                    ' sleep between each.
                    If ThreadCommandList.Count > 0 Then
                        ThreadCmd = ThreadCommandList(0)
                        ThreadCommandList.RemoveAt(0)
                        bCmdAvailable = True
                    Else
                        ThreadCmd = New ThreadInterface() With {.ThreadCommand = ThreadCommand.None}
                        bCmdAvailable = False
                    End If
                End SyncLock

                ' Tells the runtime that an abort or unhandled exception in this span may affect
                ' other work; EndCriticalRegion closes it after the post-drive sync.
                Thread.BeginCriticalRegion()

                SyncLock CommunicationLock
                    If ComPortIsOpen Then
                        ' Connects when there is a command other than a lone ManualMoveEnd, or
                        ' when kept awake, so an EndMove alone does not wake a sleeping box. Three
                        ' failed attempts in a row clear bIsAwake and raise OnConnectionLost.
                        If (bCmdAvailable Or bWaitForSynchronization) AndAlso (Not ThreadCmd.ThreadCommand = ThreadCommand.ManualMoveEnd Or bWaitForSynchronization) AndAlso Not bConnected Then
                            If ConnectVirtualHandset(LDPProtocolSender) < 0 Then
                                iIsAliveFail += 1
                                If iIsAliveFail >= 3 Then
                                    bIsAwake = False
                                    iIsAliveFail = 0
                                    RaiseEvent OnConnectionLost()
                                End If
                            Else
                                ' A fresh session also restarts the cycle timer and forces the
                                ' next display push.
                                bConnected = True
                                dtOldRunTime = Date.Now
                                bForceFirstDisplayUpdate = True

                            End If
                        End If

                        If bConnected Then
                            dtTmpDateTimeForCommand = Now()
                            If Not ThreadCmd.ThreadCommand = ThreadCommand.None Then
                                ' A command is available
                                AutoDisconnectTime = Now.AddMilliseconds(AutoDisconnectTimeout)

                                ' Each dequeued command has just extended the deadline to
                                ' AutoDisconnectTimeout from now, e.g. 5000 ms ahead.
                                Select Case ThreadCmd.ThreadCommand
                                    Case ThreadCommand.ManualMoveUp, ThreadCommand.ManualMoveDown, ThreadCommand.ManualMoveMemo, ThreadCommand.ManualMoveToPosition
                                        bModeChange = True
                                        ' Manual moves are kept in HeldThreadCmd and
                                        ' resent every cycle below until ManualMoveEnd or
                                        ' StopMovement clears it.
                                        HeldThreadCmd = ThreadCmd
                                        ActiveMotorGroup = ThreadCmd.MotorGroup
                                    Case ThreadCommand.SKeyLong
                                        bModeChange = True
                                        HeldThreadCmd = New ThreadInterface() With {.ThreadCommand = ThreadCommand.None}
                                        HeldThreadCmd = ThreadCmd
                                    Case ThreadCommand.SKey

                                        bModeChange = True
                                        HeldThreadCmd = ThreadCmd
                                    Case ThreadCommand.ManualMoveEnd
                                        bModeChange = True
                                        HeldThreadCmd = New ThreadInterface() With {.ThreadCommand = ThreadCommand.None}
                                    ' The held command is dropped, so no move is resent. If an
                                    ' auto move was sent less than 800 ms ago, StopMovement is
                                    ' queued again at once; otherwise it is queued again only when
                                    ' the last display update is older than SECURITY_STOP_TIME_LDP
                                    ' or SECURITY_STOP_TIME_XCP for the active protocol.
                                    Case ThreadCommand.StopMovement
                                        bModeChange = True
                                        HeldThreadCmd = New ThreadInterface() With {.ThreadCommand = ThreadCommand.None}
                                        If bAutomoveRequested = True Then
                                            If (Now - dtLastAutoMoveCommand).TotalMilliseconds < 800 Then
                                                StopMovement()
                                                bAutomoveRequested = False
                                            End If
                                        End If
                                        If (bAutomoveRequested = True) Then
                                            If (ProtocolType = VirtualHandsetProtocol.LDPVirtualHandset AndAlso (Now - dtLastLDPDisplayUpdate).TotalMilliseconds > SECURITY_STOP_TIME_LDP) Or
                                               (ProtocolType = VirtualHandsetProtocol.LDHandsetProtocolOverXCP AndAlso (Now - dtLastXCPDisplayUpdate).TotalMilliseconds > SECURITY_STOP_TIME_XCP) Then
                                                StopMovement()
                                                bAutomoveRequested = False

                                            End If
                                        End If
                                    ' Auto moves are sent once and not held; bAutomove changes how
                                    ' the LDP branch handles refreshes until a later mode change
                                    ' is seen, and dtLastAutoMoveCommand starts the 800 ms stop
                                    ' window.
                                    Case ThreadCommand.AutoMoveMemoPos
                                        bAutomoveRequested = True
                                        bAutomove = True 'AUTOMOVE
                                        LDPProtocolSender.SendMoveToMemoPosDoubleClick(ThreadCmd.MemoNumber)
                                        dtLastAutoMoveCommand = Now
                                    Case ThreadCommand.AutoMoveToPosition

                                        bAutomove = True 'AUTOMOVE
                                        bAutomoveRequested = True
                                        LDPProtocolSender.SendMoveToPositionDoubleClick(ThreadCmd.DesiredPosition, ThreadCmd.MotorGroup)
                                        ActiveMotorGroup = ThreadCmd.MotorGroup
                                        dtLastAutoMoveCommand = Now
                                    Case ThreadCommand.SaveMemoPos
                                        bModeChange = True
                                        bModeChange = True
                                        LDPProtocolSender.SendSaveMemoCmd(ThreadCmd.MemoNumber)
                                    ' Sent once with the group and the activate flag; that group
                                    ' becomes the one whose position is shown.
                                    Case ThreadCommand.SetContainerOrShelfStop
                                        LDPProtocolSender.SendSetContainerShelfStop(ThreadCmd.ActivateContainerOrShelfStop, ThreadCmd.MotorGroup)
                                        ActiveMotorGroup = ThreadCmd.MotorGroup
                                End Select
                            End If

                            ' Reset each cycle so only a cycle that really resends SKeyLong shows
                            ' the SKeyLong placeholder.
                            bIgnoreDisplayUpdateForSKeyLong = False
                            ' The held command is resent every cycle and each resend extends the
                            ' deadline, so polling goes on for as long as a move is held.
                            If Not HeldThreadCmd.ThreadCommand = ThreadCommand.None Then
                                AutoDisconnectTime = Now.AddMilliseconds(AutoDisconnectTimeout)
                                Select Case HeldThreadCmd.ThreadCommand
                                    Case ThreadCommand.ManualMoveDown
                                        bModeChange = True
                                        LDPProtocolSender.SendMoveDownCmd(HeldThreadCmd.MotorGroup)
                                        ActiveMotorGroup = HeldThreadCmd.MotorGroup
                                    Case ThreadCommand.ManualMoveUp
                                        bModeChange = True
                                        LDPProtocolSender.SendMoveUpCmd(HeldThreadCmd.MotorGroup)
                                        ActiveMotorGroup = HeldThreadCmd.MotorGroup
                                    Case ThreadCommand.ManualMoveMemo
                                        bModeChange = True
                                        LDPProtocolSender.SendMoveToMemoPos(HeldThreadCmd.MemoNumber)
                                    Case ThreadCommand.ManualMoveToPosition
                                        bModeChange = True
                                        LDPProtocolSender.SendMoveToPosition(HeldThreadCmd.DesiredPosition, HeldThreadCmd.MotorGroup)
                                        ActiveMotorGroup = HeldThreadCmd.MotorGroup
                                    Case ThreadCommand.SKey
                                        bModeChange = True
                                        LDPProtocolSender.SendSKey()
                                    Case ThreadCommand.SKeyLong
                                        bModeChange = True
                                        LDPProtocolSender.SendSKeyLong()
                                        bIgnoreDisplayUpdateForSKeyLong = True
                                    Case Else
                                        ' Only the command kinds stored into
                                        ' HeldThreadCmd above can reach this Select. A
                                        ' new kind stored there without a matching case throws,
                                        ' which ends the loop and restarts the thread.
                                        Throw New Exception("Unknown manual move-command! Check source!")
                                End Select
                            End If

                            'Calculate read/write time 
                            Dim tsTmpTimeSpan As TimeSpan
                            ' Measures how long this cycle's sends took. Under 10 ms resets the
                            ' maximum to 0; otherwise the largest is kept, so sends of 30 ms then
                            ' 20 ms leave 30.
                            tsTmpTimeSpan = Now() - dtTmpDateTimeForCommand
                            'determine the most time need command for since the last display -update
                            If tsTmpTimeSpan.TotalMilliseconds < 10 Then
                                iMaxTimeCommand = 0
                            Else
                                If iMaxTimeCommand < CInt(tsTmpTimeSpan.TotalMilliseconds) Then iMaxTimeCommand = CInt(tsTmpTimeSpan.TotalMilliseconds)
                            End If

                            ' Update the display only if the auto-disconnect timeout hasn't expired or
                            ' the Control Box is kept awake
                            If Now <= AutoDisconnectTime Or bWaitForSynchronization Then
                                ' The following loops are used to support auto reconnect to the Control Box
                                ' and also makes it possible to abort a running operation especially the
                                ' version and display information, so we can start a new operation

                                If ProtocolType = VirtualHandsetProtocol.LDHandsetProtocolOverXCP Then
                                    Dim HandsetDisplay As New HandsetDisplay()
                                    Dim bMultiTimeUpdate As Boolean = False
                                    ' Reads the system state only to learn whether the box is in
                                    ' MSCST_RSTCAL; a failed read counts as not.
                                    If bIgnoreDisplayUpdateForSKeyLong Then
                                        bMultiTimeUpdate = UpdateOnlyBlinkingState()
                                    End If
                                    ' We can skipping update the display for a while for save manual move. We ignoring update the
                                    ' display for the long SKey function because we don't want to show "S -/--"
                                    If (bIgnoreDisplayUpdateForSKeyLong) And (bMultiTimeUpdate <> False) Then
                                        ' Show a dot on the display
                                        If DisplayDigits = HandsetDigits._3Digits Then
                                            HandsetDisplay.DisplayText = "  0"
                                        ElseIf DisplayDigits = HandsetDigits._4Digits Then
                                            HandsetDisplay.DisplayText = "   0"
                                        End If
                                        bForceUpdate = True
                                        HandsetDisplay.IsBlinking = True
                                        bWasBlinking = True
                                        SetHandsetDisplay(HandsetDisplay)
                                    ElseIf (bIgnoreDisplayUpdateForSKeyLong) And (bWasBlinking = False) And (bMultiTimeUpdate = False) Then
                                        ' The display is ignoring the display for the SKey long function, but we not forced to 
                                        ' stop the blinking of the display. This is for the display, before the "SKeyLong" function
                                        ' started.
                                        If DisplayDigits = HandsetDigits._3Digits Then
                                            HandsetDisplay.DisplayText = "S -"
                                        ElseIf DisplayDigits = HandsetDigits._4Digits Then
                                            HandsetDisplay.DisplayText = "S  -"
                                        End If
                                        bForceUpdate = True
                                        HandsetDisplay.IsBlinking = False
                                        SetHandsetDisplay(HandsetDisplay)
                                    Else
                                        ' Forgets the blinking placeholder once no SKeyLong was
                                        ' sent this cycle and the box has left MSCST_RSTCAL.
                                        If (bWasBlinking) And (bMultiTimeUpdate = False) And (bIgnoreDisplayUpdateForSKeyLong = False) Then bWasBlinking = False

                                        ' A cycle counts as not moving when nothing is held and
                                        ' the command was None, StopMovement or ManualMoveEnd, or
                                        ' while an SKey save is open; then the run timer restarts.
                                        If (HeldThreadCmd.ThreadCommand = ThreadCommand.None AndAlso ((ThreadCmd.ThreadCommand = ThreadCommand.None) Or (ThreadCmd.ThreadCommand = ThreadCommand.StopMovement) Or (ThreadCmd.ThreadCommand = ThreadCommand.ManualMoveEnd))) Or (bDoSKeySave = True) Then
                                            bUpdateDisplay = False
                                            dtOldRunTime = Now()
                                        Else
                                            bUpdateDisplay = True

                                        End If
                                        ' bPerformanceImprovment survives only when the previous
                                        ' cycle was counted as answered (bForceUpdate True).
                                        If Not bForceUpdate Then
                                            bPerformanceImprovment = False
                                        End If

                                        bForceUpdate = False
                                        If bPerformanceImprovment = False Then
                                            ' bForceUpdate returns whether the box answered, and
                                            ' bForceMoveUpdate returns whether display reads
                                            ' should pause for this move.
                                            UpdateHandsetDisplay(ThreadDisplaySettings, ActiveMotorGroup, bForceUpdate, bUpdateDisplay, iMaxTimeCommand, bForceMoveUpdate)

                                            If bUpdateDisplay Then
                                                If Not (bDoSKeySave) Then
                                                    ' On a pause request the display is blanked and
                                                    ' bPerformanceImprovment set, so the following
                                                    ' moving cycles skip UpdateHandsetDisplay.
                                                    If bForceMoveUpdate Then
                                                        bPerformanceImprovment = True
                                                        HandsetDisplay = New HandsetDisplay()
                                                        HandsetDisplay.DisplayText = "  "
                                                        LastHandsetDisplay.DisplayText = "  "
                                                        SetHandsetDisplay(HandsetDisplay)
                                                    End If
                                                End If
                                            End If
                                        Else
                                            ' A skipped cycle counts as answered, so skipping
                                            ' cannot build up the failure count.
                                            bForceUpdate = True
                                        End If
                                    End If

                                    ' Reset the autodisconnect timer, if we got any reply from the Control Unit
                                    If bForceUpdate Then
                                        If KeepControlBoxAwake Then
                                            AutoDisconnectTime = Now.AddMilliseconds(AutoDisconnectTimeout)
                                        End If

                                        bIsAwake = True
                                        iIsAliveFail = 0
                                    Else
                                        ' Three unanswered cycles in a row drop the session and
                                        ' raise OnConnectionLost; the next command reconnects.
                                        iIsAliveFail += 1
                                        If iIsAliveFail = 3 Then
                                            bIsAwake = False
                                            bConnected = False
                                            iIsAliveFail = 0
                                            RaiseEvent OnConnectionLost()
                                        End If
                                    End If
                                    If HeldThreadCmd.ThreadCommand = ThreadCommand.None AndAlso ((ThreadCmd.ThreadCommand = ThreadCommand.None) Or (ThreadCmd.ThreadCommand = ThreadCommand.StopMovement) Or (ThreadCmd.ThreadCommand = ThreadCommand.ManualMoveEnd)) Then
                                        If bPerformanceImprovment = True Then bPerformanceImprovment = False
                                    Else
                                        ' A moving cycle whose time since dtOldRunTime exceeds
                                        ' MAX_TIME_OVER_ALL, e.g. 140 ms against 130 ms, blanks
                                        ' the display and switches to skipping reads.
                                        tsTmpTimeSpan = Date.Now - dtOldRunTime
                                        If ((bUpdateDisplay = True AndAlso tsTmpTimeSpan.TotalMilliseconds > MAX_TIME_OVER_ALL) AndAlso Not bPerformanceImprovment) Then
                                            bPerformanceImprovment = True
                                            HandsetDisplay = New HandsetDisplay()
                                            HandsetDisplay.DisplayText = "  "
                                            LastHandsetDisplay.DisplayText = "   "
                                            SetHandsetDisplay(HandsetDisplay)
                                        End If
                                    End If
                                    dtOldRunTime = Now()
                                ElseIf ProtocolType = VirtualHandsetProtocol.LDPVirtualHandset Then
                                    ' Setting bUpdateDisplay
                                    If HeldThreadCmd.ThreadCommand = ThreadCommand.None AndAlso ((ThreadCmd.ThreadCommand = ThreadCommand.None) Or (ThreadCmd.ThreadCommand = ThreadCommand.StopMovement) Or (ThreadCmd.ThreadCommand = ThreadCommand.ManualMoveEnd)) Then
                                        bUpdateDisplay = False
                                        bForceLDPDisplayUpdate = False
                                    Else
                                        If bUpdateDisplay = False Then
                                            If bLDPForceSend = False Then
                                                dtForceUpdateTime = Now
                                                bLDPForceSend = True And Not bAutomove
                                            End If
                                        End If

                                        bUpdateDisplay = True
                                    End If

                                    If bUpdateDisplay Or bLDPForceSend Then
                                        If bForceLDPDisplayUpdate = False Then
                                            If bAutomove = False Then
                                                ' Outside the 6000 ms after an SKey press and with
                                                ' no save open, one forced update is requested in
                                                ' the window's first 500 ms. After 1500 ms the
                                                ' window closes: a display update in the last 1500
                                                ' ms lets updates go on, otherwise updates shut down
                                                ' and OnConnectionLost is raised.
                                                If (Now - dtSKeyTime).TotalMilliseconds > 6000 AndAlso Not bDoSKeySave Then

                                                    If (Now - dtForceUpdateTime).TotalMilliseconds < 500 AndAlso Not bLDPDisplayUpdateRequested Then
                                                        bLDPDisplayUpdateRequested = True
                                                        LDPProtocolSender.SendForceDisplayUpdate()
                                                    End If

                                                    If (Now - dtForceUpdateTime).TotalMilliseconds > 1500 Then

                                                        If (Now - dtLastLDPDisplayUpdate).TotalMilliseconds < 1500 Then
                                                            bForceLDPDisplayUpdate = True
                                                        Else
                                                            bShutDownDisplayUpdates = True
                                                            RaiseEvent OnConnectionLost()
                                                        End If

                                                        bLDPForceSend = False
                                                        bLDPDisplayUpdateRequested = False
                                                    End If
                                                Else
                                                    ' During the SKey period the display time is
                                                    ' refreshed so the liveness check does not fire
                                                    ' afterwards.
                                                    dtLastLDPDisplayUpdate = Now
                                                End If
                                            Else
                                                ' Auto moves skip the liveness check: the time is
                                                ' refreshed and no forced update is requested.
                                                dtLastLDPDisplayUpdate = Now
                                                bForceLDPDisplayUpdate = True
                                            End If
                                        End If
                                    End If

                                    ' An empty LDP display or a failed liveness check ends polling
                                    ' now; otherwise the deadline moves forward each LDP cycle.
                                    ' The flag is then cleared, so only one cycle is affected.
                                    If bShutDownDisplayUpdates = True Then
                                        AutoDisconnectTime = Now()
                                    Else
                                        AutoDisconnectTime = Now.AddMilliseconds(AutoDisconnectTimeout)
                                    End If

                                    bShutDownDisplayUpdates = False

                                    ' The triangle in the display is updated when sending "SKey" without driving. If the display has received the status
                                    ' of movement, the triangle is correct.
                                    If bAutomove Then
                                        ' bAutomove ends at the first cycle with a held command
                                        ' that also saw a mode change, such as a later manual or
                                        ' SKey command.
                                        If bUpdateDisplay Then
                                            If bModeChange Then
                                                bAutomove = False
                                                dtLastLDPDisplayUpdate = Now
                                            End If
                                        End If
                                    End If

                                    bModeChange = False

                                Else
                                    ' This should not happen
                                End If
                            Else
                                ' The deadline has passed: after a 500 ms pause, still holding
                                ' CommunicationLock, the handset session is closed; the next
                                ' command reconnects it.
                                If bConnected Then
                                    System.Threading.Thread.Sleep(500)
                                    DisconnectVirtualHandset(LDPProtocolSender)
                                    bConnected = False
                                    bIsAwake = False
                                End If
                            End If
                        Else
                            ' While not connected, the XCP port is scanned for the sync message;
                            ' the reaction runs after the lock is released, and GetDisplaySettings
                            ' there takes the lock again itself.
                            bIsAwake = False
                            ' Check, if VH can be connected and some information was updated
                            If CheckForSynchronizationAfterDriving() Then
                                bSyncAfterDriving = True
                            End If
                        End If
                    Else
                        bConnected = False
                    End If
                End SyncLock

                If bSyncAfterDriving Then
                    ' Send an event to force the user to connect again.
                    RaiseEvent OnSynchronizeAfterDriving()
                    Dim InternalCurrentDisplaySettings As New InternalDisplaySetting()
                    If GetDisplaySettings(InternalCurrentDisplaySettings) >= 0 Then
                        ' Only with a handset session does the redraw run: the group whose
                        ' position changed since LastDisplaySettings is shown, and the new
                        ' snapshot replaces LastDisplaySettings.
                        If bVirtualHandsetIsConnected = True Then
                            ' Check for the new moving Motor
                            Dim newActiveMotorGroup As MotorGroup = GetMovingMotGrp(InternalCurrentDisplaySettings)
                            ' Update Display
                            UpdateHandsetDisplay(InternalCurrentDisplaySettings.DisplaySettings, newActiveMotorGroup, bForceUpdate, False, 0, False)

                            ' Save settings to current object
                            LastDisplaySettings = InternalCurrentDisplaySettings
                        End If
                    End If
                End If

                ' Remember to close all CRITICIAL region
                Thread.EndCriticalRegion()

                dtOldRunTime = Date.Now
                ' 1 ms while a move updates the display, ThreadSleepTime (10 ms) otherwise.
                Thread.Sleep(If(bUpdateDisplay, 1, ThreadSleepTime))
            Loop
        Catch ex As Threading.ThreadAbortException
            ' Thread is aborting
        Catch ex As Exception
            ' Only unexpected exceptions restart; the new thread starts without the held command,
            ' so a manual move in progress stops being resent.
            restartThread = True
        Finally
            SyncLock ThreadStopLock
                ThreadStopping = False
                ThreadStopped = True
            End SyncLock

            If restartThread Then
                ' The thread stopped because of an unexpected error
                BackgroundThreadStart()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first group whose position differs from LastDisplaySettings, so positions {0,
    ''' 120, 0, 0, 0} against {0, 100, 0, 0, 0} give MotorGroup2; no difference, or a missing array
    ''' raising an exception, gives MotorGroup1.
    ''' </summary>
    Private Function GetMovingMotGrp(ByVal CurrentDisplaySettings As InternalDisplaySetting) As MotorGroup
        Dim ActiveMotorGroup As MotorGroup = MotorGroup.MotorGroup1

        Try
            For i As Integer = 0 To MAX_MF_MOTOR_GROUPS - 1
                If CurrentDisplaySettings.CurrentPosition(i) <> LastDisplaySettings.CurrentPosition(i) Then
                    ActiveMotorGroup = i
                    Exit For
                End If
            Next i
        Catch ex As Exception
            ActiveMotorGroup = MotorGroup.MotorGroup1
        End Try
        Return ActiveMotorGroup
    End Function

    ''' <summary>
    ''' For XCP connects, replaces the ByRef sender with one bound to the new ControlBox and reloads
    ''' ThreadDisplaySettings; for LDP it only wakes the box. Returns -10 on failure and -100 with
    ''' no protocol; callers hold CommunicationLock.
    ''' </summary>
    Private Function ConnectVirtualHandset(ByRef LDPProtocolSender As IVirtualHandset) As Integer
        If UsedVirtualHandset = VirtualHandsetProtocol.LDHandsetProtocolOverXCP Then
            If XcpConnect() < 0 Then
                Return -10
            End If
            LDPProtocolSender = New clsLDHandsetProtocolOverXCP(Me.ControlBox, False)
            If GetDisplaySettings(ThreadDisplaySettings) < 0 Then
                Return -10
            End If
        ElseIf UsedVirtualHandset = VirtualHandsetProtocol.LDPVirtualHandset Then
            If DirectCast(LDPProtocolSender, clsLDPVirtualHandset).WakeupControlUnit(True) < 0 Then
                Return -10
            End If
        Else
            Return -100
        End If
        bVirtualHandsetIsConnected = True
        Return 0
    End Function

    ''' <summary>
    ''' For XCP ends the session and sends an empty text, which SetHandsetDisplay raises because it
    ''' is not Nothing; for LDP only the flag changes, and -100 means no protocol.
    ''' </summary>
    Private Function DisconnectVirtualHandset(ByRef LDPProtocolSender As IVirtualHandset) As Integer
        If UsedVirtualHandset = VirtualHandsetProtocol.LDHandsetProtocolOverXCP Then
            XcpDisconnect()
            ' Clear display
            Dim HandsetDisplay As New HandsetDisplay()
            HandsetDisplay.DisplayText = ""
            SetHandsetDisplay(HandsetDisplay)
        ElseIf UsedVirtualHandset = VirtualHandsetProtocol.LDPVirtualHandset Then
        Else
            Return -100
        End If
        bVirtualHandsetIsConnected = False
        Return 0
    End Function

    ''' <summary>
    ''' While oAutoReset exists every callback is dropped here. Otherwise the sender's display is
    ''' copied into this class's struct, its time feeds the LDP liveness checks, and an empty text
    ''' asks the loop to stop polling.
    ''' </summary>
    Private Sub OnUpdateDisplayLDPVirtualHandset(ByVal LDPHandsetDisplay As clsLDPVirtualHandset.HandsetDisplay)
        ' The callback "OnUpdateDisplayLDPVirtualHandset" is addressed from two functions. The first is from the LDP handset
        ' when their changes the display and the second when "waitForReceive()" is used in the LDPVirtualHandset class.
        ' The "waitForReceive()" is running with the thread "ReadThread" in the LDPVirtualHandset class.
        If oAutoReset IsNot Nothing Then Exit Sub

        Dim HandsetDisplay As New HandsetDisplay()
        HandsetDisplay.DisplayText = LDPHandsetDisplay.DisplayText
        HandsetDisplay.IsBlinking = LDPHandsetDisplay.IsBlinking
        dtLastLDPDisplayUpdate = Now

        If HandsetDisplay.DisplayText.Equals("") Then
            bShutDownDisplayUpdates = True
        Else
            bShutDownDisplayUpdates = False
        End If

        LastHandsetDisplay = HandsetDisplay
        SetHandsetDisplay(HandsetDisplay)
    End Sub

    '''<Summary>Begins a manual move in the specified direction for the specified motor.</Summary>
    '''<param name="MovingDirection">Must be UP or DOWN</param>
    '''<param name="MotorGroup">Specifies a motor group (1-5)</param>
    '''<returns>0 if the operation was successful, a negative error code otherwise</returns>
    Public Function BeginMove(ByVal MovingDirection As MovingDirection, Optional ByVal MotorGroup As MotorGroup = MotorGroup.MotorGroup1) As Integer
        If Not IsConnected() Then
            Return -10
        End If
        ' Only validates and queues; the background thread sends the move and resends it each
        ' cycle until EndMove or StopMovement, so 0 means queued, not sent.
        If Not ((MovingDirection = MovingDirection.Downwards) Or
                MovingDirection = MovingDirection.Upwards) Or
                ((CInt(MotorGroup) < 0) Or (CInt(MotorGroup) >= MAX_MF_MOTOR_GROUPS)) Then
            Return -20
        End If

        Dim ThreadCmd As New ThreadInterface()
        If MovingDirection = MovingDirection.Downwards Then
            ThreadCmd.ThreadCommand = ThreadCommand.ManualMoveDown
        Else
            ThreadCmd.ThreadCommand = ThreadCommand.ManualMoveUp
        End If

        ' Save MotorGroup with the command
        ThreadCmd.MotorGroup = MotorGroup

        SyncLock ThreadCommandLock
            ThreadCommandList.Add(ThreadCmd)
        End SyncLock

        Return 0
    End Function
    '''<Summary>Begins a single move to the specified memory position.
    '''<para>The control unit will move to the specified position until the VirtualHandset has confirmed, that 
    '''the reached position is the same as the requested. After that the control unit will move on to the next position specified by the next call.</para>
    '''</Summary>
    '''<param name="MemoNumber">Specifies a memory position (1-6)</param>
    '''<returns>0 if the operation was successful, a negative error code otherwise</returns>
    Public Function BeginMove(ByVal MemoNumber As MemoNumber) As Integer
        If Not IsConnected() Then
            Return -10
        End If
        ' MemoNumber is zero-based, so 0 to 5 pass.
        If (CInt(MemoNumber) < 0) Or (MemoNumber >= MAX_MEMO_POSITIONS) Then
            Return -20
        End If
        Dim dsplyDisplay As New HandsetDisplay()
        Dim ThreadCmd As New ThreadInterface() With {.ThreadCommand = ThreadCommand.ManualMoveMemo, .MemoNumber = MemoNumber}
        SyncLock ThreadCommandLock
            ThreadCommandList.Add(ThreadCmd)
        End SyncLock

        ' While an SKey save is open, picking a memo restarts the SKey window and over XCP shows
        ' "S n" with n one-based, e.g. Memo3 shows "S 3", then closes the save; with LDP
        ' bDoSKeySave stays set.
        If bDoSKeySave Then
            ' Store the current time
            dtSKeyTime = Now
            ' Set display
            If ProtocolType = VirtualHandsetProtocol.LDHandsetProtocolOverXCP Then
                dsplyDisplay = New HandsetDisplay()
                If DisplayDigits = HandsetDigits._3Digits Then
                    dsplyDisplay.DisplayText = "S " + CStr(MemoNumber + 1)
                ElseIf DisplayDigits = HandsetDigits._4Digits Then
                    dsplyDisplay.DisplayText = "S  " + CStr(MemoNumber + 1)
                Else
                    dsplyDisplay.DisplayText = ""
                End If
                dsplyDisplay.IsBlinking = False
                SetHandsetDisplay(dsplyDisplay)
                bDoSKeySave = False
            Else
                'do nothing, leave display in current state
            End If
        End If

        Return 0
    End Function
    '''<Summary>Begin a manual move to the specified position for the specified motor.</Summary>
    '''<param name="Position">Specifies the desired position</param>
    '''<param name="MotorGroup">Specifies the motor group (1-5)</param>
    '''<returns>0 if the operation was successful, a negative error code otherwise</returns>
    Public Function BeginMoveToPosition(ByVal Position As Integer, Optional ByVal MotorGroup As MotorGroup = MotorGroup.MotorGroup1) As Integer
        If Not IsConnected() Then
            Return -10
        End If
        ' Position must fit in Int16, -32768 to 32767; the queued command is held and resent each
        ' cycle like BeginMove.
        If (Position < Int16.MinValue) Or (Position > Int16.MaxValue) Or ((CInt(MotorGroup) < 0) Or (CInt(MotorGroup) >= MAX_MF_MOTOR_GROUPS)) Then
            Return -20
        End If

        Dim ThreadCmd As New ThreadInterface() With {.ThreadCommand = ThreadCommand.ManualMoveToPosition, .MotorGroup = MotorGroup, .DesiredPosition = Position}
        SyncLock ThreadCommandLock
            ThreadCommandList.Add(ThreadCmd)
        End SyncLock
        Return 0
    End Function
    '''<Summary>Ends a manual move.
    '''<para>The VirtualHandset will tell the Control Box to stop moving.</para>
    '''</Summary>
    '''<returns>0 if the operation was successful, a negative error code otherwise</returns>
    Public Function EndMove() As Integer
        If Not IsConnected() Then
            Return -10
        End If
        Dim ThreadCmd As New ThreadInterface() With {.ThreadCommand = ThreadCommand.ManualMoveEnd}
        SyncLock ThreadCommandLock
            ' Clearing first drops any queued commands so the end is handled in the next cycle.
            ThreadCommandList.Clear()
            ThreadCommandList.Add(ThreadCmd)
        End SyncLock
        Return 0
    End Function
    '''<Summary>Saves the current position as memory position.
    '''<para>WARNING: This function shall only be used during calibration.</para>
    '''</Summary>
    '''<returns>0 if the operation was successful, a negative error code otherwise</returns>
    Public Function SaveMemoryPosition(ByVal MemoNumber As MemoNumber) As Integer
        If Not IsConnected() Then
            Return -10
        End If
        ' Same zero-based range as BeginMove(MemoNumber); the loop sends the save once.
        If (MemoNumber < 0) Or (MemoNumber >= MAX_MEMO_POSITIONS) Then
            Return -20
        End If
        Dim ThreadCmd As New ThreadInterface() With {.ThreadCommand = ThreadCommand.SaveMemoPos, .MemoNumber = MemoNumber}
        SyncLock ThreadCommandLock
            ThreadCommandList.Add(ThreadCmd)
        End SyncLock
        Return 0
    End Function
    '''<Summary>Sends the command SKey.
    '''<para>The first call will put the Control Box into an "SKey"-state-machine.</para>
    '''<para>The second call will jump out of the state-machine</para>
    '''</Summary>
    '''<returns>0 if the operation was successful, a negative error code otherwise</returns>
    Public Function SendSKey() As Integer
        ' Not gated by IsConnected. Presses within 750 ms of the last accepted one are dropped but
        ' still return 0. The first press opens the save state and over XCP shows "S -"; the next
        ' accepted press sets bSKeyAbort and closes the state, so the old text returns.
        Dim ThreadCmd As New ThreadInterface()
        Dim displayContent As New HandsetDisplay()
        Dim tsDiff As TimeSpan = Now() - dtLastSKey

        If tsDiff.TotalMilliseconds < 750 Then
            'Sending to often is not good!
            Return 0
        End If

        ThreadCmd.ThreadCommand = ThreadCommand.SKey
        SyncLock ThreadCommandLock
            ThreadCommandList.Add(ThreadCmd)
        End SyncLock
        dtLastSKey = Now
        If Not bDoSKeySave Then
            bDoSKeySave = True
            ' Store the current time
            dtSKeyTime = Now
            ' Set display
            If ProtocolType = VirtualHandsetProtocol.LDHandsetProtocolOverXCP Then
                If DisplayDigits = HandsetDigits._3Digits Then
                    displayContent.DisplayText = "S -"
                ElseIf DisplayDigits = HandsetDigits._4Digits Then
                    displayContent.DisplayText = "S  -"
                Else
                    displayContent.DisplayText = ""
                End If
                displayContent.IsBlinking = False
                SetHandsetDisplay(displayContent)
            Else
                'do nothing, leave display in current state
            End If
        Else
            bSKeyAbort = True
            If ProtocolType = VirtualHandsetProtocol.LDHandsetProtocolOverXCP Then
                displayContent.DisplayText = ""
            End If
            bDoSKeySave = False
        End If
        Return 0
    End Function

    '''<Summary>Sends the command SKey Long.
    '''<para>The call will put the virtualHandset into the state-machine of SK long depending on the mode.</para>
    '''</Summary>
    '''<returns>0 if the operation was successful, a negative error code otherwise</returns>
    Public Function SendSKeyLong() As Integer
        Dim ThreadCmd As New ThreadInterface()

        ' Not gated by IsConnected; queued and then held and resent each cycle like SKey.
        ThreadCmd.ThreadCommand = ThreadCommand.SKeyLong
        SyncLock ThreadCommandLock
            ThreadCommandList.Add(ThreadCmd)
        End SyncLock
        Return 0
    End Function

    Public Function StopMovement() As Integer
        Dim ThreadCmd As New ThreadInterface()
        ThreadCmd.ThreadCommand = ThreadCommand.StopMovement

        ' Replaces the whole queue; the loop also calls this method to queue a repeated stop.
        ' While not connected nothing is queued and 0 is still returned.
        If IsConnected() Then
            SyncLock ThreadCommandLock
                ThreadCommandList.Clear()
                ThreadCommandList.Add(ThreadCmd)
            End SyncLock
        End If
        Return 0
    End Function

    '''<Summary>Moves the user to the specified memory position.
    '''<para>The preperation time will be ~4 sec</para>
    '''</Summary>
    '''<returns>0 if the operation was successful, a negative error code otherwise</returns>
    Public Function AutoMoveToMemoryPosition(ByVal MemoNumber As MemoNumber) As Integer
        If Not IsConnected() Then
            Return -10
        End If

        ' MemoNumber is zero-based; the loop sends the double-click memo command once and records
        ' its time for the 800 ms stop window.
        If (MemoNumber < 0) Or (MemoNumber >= MAX_MEMO_POSITIONS) Then
            Return -20
        End If

        Dim ThreadCmd As New ThreadInterface() With {.ThreadCommand = ThreadCommand.AutoMoveMemoPos, .MemoNumber = MemoNumber}
        SyncLock ThreadCommandLock
            ThreadCommandList.Add(ThreadCmd)
        End SyncLock
        Return 0
    End Function

    '''<Summary>Moves the user to the specified position on the desired motor group.
    '''<para>The preperation time will be ~10 sec</para>
    '''</Summary>
    '''<returns>0 if the operation was successful, a negative error code otherwise</returns>
    Public Function AutoMoveToPosition(ByVal Position As Integer, Optional ByVal MotorGroup As MotorGroup = MotorGroup.MotorGroup1) As Integer
        If Not IsConnected() Then
            Return -10
        End If

        ' Accepts up to Int16.MaxValue - 1 (32766), one less than BeginMoveToPosition.
        If (Position < Int16.MinValue) Or (Position >= Int16.MaxValue) Or ((CInt(MotorGroup) < 0) Or (CInt(MotorGroup) >= MAX_MF_MOTOR_GROUPS)) Then
            Return -20
        End If

        Dim ThreadCmd As New ThreadInterface() With {.ThreadCommand = ThreadCommand.AutoMoveToPosition, .MotorGroup = MotorGroup, .DesiredPosition = Position}
        SyncLock ThreadCommandLock
            ThreadCommandList.Add(ThreadCmd)
        End SyncLock
        Return 0
    End Function

    Public Function SetContainerOrShelfStop(ByVal MotorGroup As MotorGroup, ByVal ActivateStop As Boolean) As Integer
        If Not IsConnected() Then
            Return -10
        End If

        ' The loop sends the request once and makes this group the displayed one.
        If (CInt(MotorGroup) < 0) Or (CInt(MotorGroup) >= MAX_MF_MOTOR_GROUPS) Then
            Return -20
        End If

        Dim ThreadCmd As New ThreadInterface() With {.ThreadCommand = ThreadCommand.SetContainerOrShelfStop, .MotorGroup = MotorGroup, .ActivateContainerOrShelfStop = ActivateStop}
        SyncLock ThreadCommandLock
            ThreadCommandList.Add(ThreadCmd)
        End SyncLock
        Return 0
    End Function

    Private Function OpenPortDEPRECATED(ByVal ComPortName As String) As Integer
        sComPort = ComPortName
        Return OpenPort()
    End Function

    '''<Summary>Opens the com port.</Summary>
    '''<returns>0 if the operation was successful, a negative error code otherwise</returns>
    Private Function OpenPort() As Integer
        ' Locking wrapper for callers that do not already hold CommunicationLock.
        SyncLock CommunicationLock
            Return OpenPortImpl()
        End SyncLock
    End Function

    ''' <summary>
    ''' Opens sComPort and runs InitSerialInterface through a temporary UnknownXCPControlbox on the
    ''' same port. Only on success is the port marked open and the command queue cleared, so
    ''' commands queued before an open are lost; -10 and -20 tell which step failed.
    ''' </summary>
    Private Function OpenPortImpl() As Integer
        ' Open the port
        If Comm.Open(sComPort) < 0 Then
            Return -10
        End If

        Dim ComDevice As New UnknownXCPControlbox(Comm.SerialPort)
        ' Toggle DTR
        If ComDevice.InitSerialInterface() < 0 Then
            Return -20
        End If

        ComPortIsOpen = True
        SyncLock ThreadCommandLock
            ThreadCommandList.Clear()
        End SyncLock
        Return 0
    End Function

    ''' <summary>
    ''' Asks the serial port itself, which can disagree with ComPortIsOpen.
    ''' </summary>
    Private Function PortIsOpen() As Boolean
        Return Comm.SerialPort.IsOpen
    End Function

    Private Function ClosePort() As Integer
        SyncLock CommunicationLock
            Return ClosePortImpl()
        End SyncLock
    End Function

    ''' <summary>
    ''' ComPortIsOpen is cleared even when Close throws, so the loop stops using the port either
    ''' way; -10 reports the exception.
    ''' </summary>
    Private Function ClosePortImpl() As Integer
        Dim ReturnValue As Integer = 0

        Try
            Comm.Close()
        Catch ex As Exception
            ' Port could not be closed
            ReturnValue = -10
        End Try

        ComPortIsOpen = False
        Return ReturnValue
    End Function

    <Obsolete()>
    Private Function XcpConnectDEPRECATED(ByVal ComPortName As String) As Integer
        Dim RetriesLeft As Integer = iConnectRetries

        If iConnectRetries < 0 Then
            Return -10
        End If
        sComPort = ComPortName
        Do
            If XcpConnectImpl(sComPort) >= 0 Then Exit Do
            RetriesLeft -= 1
            '  1 and more retries
            If RetriesLeft < 0 Then Return -20
        Loop
        Return 0
    End Function
    ''' <summary>
    ''' With iConnectRetries = 2, RetriesLeft goes 2, 1, 0, -1 over failed attempts, so three
    ''' attempts are made before -20 is returned.
    ''' </summary>
    Private Function XcpConnect() As Integer
        Dim RetriesLeft As Integer = iConnectRetries

        If iConnectRetries < 0 Then
            Return -10
        End If

        Do
            If XcpConnectImpl() >= 0 Then Exit Do
            RetriesLeft -= 1
            '  1 and more retries
            If RetriesLeft < 0 Then Return -20
        Loop
        Return 0
    End Function

    Public Function SendButtons(ByVal enButtons As KeyValue) As Integer
        ' The public entry always uses MaybeDoubleClick.
        Return SendButtons(enButtons, ClickState.MaybeDoubleClick)
    End Function

    ''' <summary>
    ''' Only the LDP protocol supports it; others return -1. Keys fill bits 0 to 10 and the click
    ''' state starts at bit 11, so MEM2 (&amp;H20) with MaybeDoubleClick gives &amp;H2020, sent as
    ''' the two bytes from BitConverter.GetBytes. With no sender nothing is sent and 0 is returned.
    ''' </summary>
    Private Function SendButtons(ByVal enButtons As KeyValue, ByVal enClickState As ClickState) As Integer
        If ProtocolType = VirtualHandsetProtocol.LDPVirtualHandset Then
            'this is the only protocol, which supports this function
            Dim btSend() As Byte = {0, 0}
            Dim newButtons As Int16 = 0
            newButtons = newButtons Or enButtons
            newButtons = newButtons Or (enClickState << 11)
            btSend = BitConverter.GetBytes(newButtons)
            If LDPProtocolSender IsNot Nothing Then
                LDPProtocolSender.SendMultiButtons(btSend)
            End If
            Return 0
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' An empty BrandingHash disables the check. Otherwise the box's branding number is hashed like
    ''' BrandingHash; a match passes, and a mismatch passes only while AllowNotBrandedCBs is True
    ''' and the number hashes like 255 or 65535.
    ''' </summary>
    Private Function IsConnectionAllowed(ByVal iBranding As Integer) As Boolean
        If BrandingHash.Equals("") Or BrandingHash.Equals(String.Empty) Then Return True
        Dim sCheck As String = GetMD5Hash(SLT & SLTB & CStr(iBranding) & "!")
        If Not BrandingHash.Equals(sCheck) Then
            If Not AllowNotBrandedCBs OrElse Not (sCheck.Equals(BrandingLD) Or sCheck.Equals(BrandingLDF)) Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' ASCII bytes, then MD5, then Base64, so each result is 24 characters long.
    ''' </summary>
    Private Shared Function GetMD5Hash(ByVal strSource As String) As String
        Dim md5Hasher As MD5CryptoServiceProvider
        md5Hasher = MD5.Create()
        Dim hashedBytes() As Byte
        hashedBytes = md5Hasher.ComputeHash(Encoding.ASCII.GetBytes(strSource))
        Return Convert.ToBase64String(hashedBytes, 0, hashedBytes.Length)
    End Function

    ''' <summary>
    ''' For XCP replaces the sender with one on the current ControlBox and, on success, sends
    ''' LastHandsetDisplay again so listeners see the text; for LDP it wakes the box. Either way
    ''' success sets bIsAwake.
    ''' </summary>
    Private Function IsAliveImp(ByVal SendWakeUpBurst As Boolean) As Boolean
        Dim bReturnValue As Boolean = False
        SyncLock CommunicationLock
            If Me.UsedVirtualHandset = VirtualHandsetProtocol.LDHandsetProtocolOverXCP Then
                LDPProtocolSender = New clsLDHandsetProtocolOverXCP(ControlBox, False)

                bReturnValue = DirectCast(LDPProtocolSender, clsLDHandsetProtocolOverXCP).IsAlive(SendWakeUpBurst)

                If bReturnValue Then
                    ' This will force this display setting because we fake that the display text is changed
                    SetHandsetDisplay(LastHandsetDisplay)
                    bIsAwake = True
                End If

                Return bReturnValue
            ElseIf Me.UsedVirtualHandset = VirtualHandsetProtocol.LDPVirtualHandset Then
                Dim retVal As Integer = DirectCast(LDPProtocolSender, clsLDPVirtualHandset).WakeupControlUnit(SendWakeUpBurst)
                If retVal = 0 Then
                    bIsAwake = True
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' ControlBox is cleared first and set only after the connect and the branding check pass. The
    ''' port is opened, and closed on failure, here only when a name is given; XcpConnect passes
    ''' none and relies on the open port. -255 marks a branding reject, any exception -100.
    ''' </summary>
    Private Function XcpConnectImpl(Optional ByVal sComPort As String = "") As Integer
        Try
            ControlBox = Nothing

            If Not sComPort = "" Then
                If Not Comm.PortIsOpen Then
                    If Comm.Open(sComPort) < 0 Then
                        Return -10
                    End If
                End If
            End If

            If Comm.GetConnectedDevice(Communication.Communication.EnumDeviceClass.ControlBox_XCP, False) = 0 Then
                If Not sComPort = "" Then
                    Comm.Close()
                End If
                Return -20
            End If

            ' Initialize the Control Box
            If Comm.ControlBox.Connect() < 0 Then
                If Not sComPort = "" Then
                    Comm.Close()
                End If
                Return -30
            End If

            'Check, if dongle is available
            If Not IsConnectionAllowed(Comm.ControlBox.ControlboxVersionInfo.Branding) Then
                Return -255
            End If

            ControlBox = DirectCast(Comm.ControlBox, UnknownXCPControlbox)

            Return 0
        Catch ex As Exception
            Return -100
        End Try
    End Function

    ''' <summary>
    ''' ControlBox is cleared even when the disconnect throws; -10 reports the exception.
    ''' </summary>
    Private Function XcpDisconnect() As Integer
        Dim ReturnValue As Integer = 0

        Try
            Comm.ControlBox.Disconnect()
        Catch ex As Exception
            ' Control Box could not be disconnected
            ReturnValue = -10
        End Try

        ControlBox = Nothing
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Priority: an active fault shows its code, then MSCST_RSTCAL shows a blinking zero, then the
    ''' position is mapped between the two calibration points. All four values at -1, equal impulse
    ''' counts or any exception give dashes. bPosUpdate is left unchanged for a fault or
    ''' MSCST_RSTCAL result and is False for the first position result after a fault; the static
    ''' flag is shared by every caller.
    ''' </summary>
    Private Function CalculateHandsetDisplay(ByVal DisplaySettings As DisplaySettings, ByVal MotorGroup As MotorGroup, ByVal SystemState As SystemState, ByVal ErrorCode As Faults, ByVal CurrentPosition As Integer, Optional ByRef bPosUpdate As Boolean = False) As HandsetDisplay
        Static LastIsErrorDisplay As Boolean = False
        Dim HandsetDisplay As New HandsetDisplay()
        Dim lowerDisplayValue, upperDisplayValue As Double
        Dim impulsesForLowerDisplay, impulsesForUpperDisplay As Int32
        Dim DisplayText As String = ""

        Try
            If ErrorCode <> Faults.NONE Then
                HandsetDisplay.DisplayText = CalculateDisplayedErrorForHandsetDisplay(ErrorCode)
                HandsetDisplay.IsBlinking = False
                LastIsErrorDisplay = True
                Return HandsetDisplay
            End If

            If SystemState = SystemState.MSCST_RSTCAL Then
                HandsetDisplay.DisplayText = "  0"
                HandsetDisplay.IsBlinking = True
                Return HandsetDisplay
            End If

            upperDisplayValue = DisplaySettings.DisplayData(MotorGroup).UpperDisplayValue
            lowerDisplayValue = DisplaySettings.DisplayData(MotorGroup).LowerDisplayValue
            impulsesForUpperDisplay = DisplaySettings.DisplayData(MotorGroup).ImpulsesForUpperDisplay
            impulsesForLowerDisplay = DisplaySettings.DisplayData(MotorGroup).ImpulsesForLowerDisplay

            If (upperDisplayValue = -1.0) And (lowerDisplayValue = -1.0) And (impulsesForUpperDisplay = -1) And (impulsesForLowerDisplay = -1) Then
                ' This indicates that no limits are set for the lower and upper value and no impulses are set for the lower and upper display 
                If DisplayDigits = HandsetDigits._3Digits Then
                    DisplayText = "---"
                ElseIf DisplayDigits = HandsetDigits._4Digits Then
                    DisplayText = "----"
                Else
                    DisplayText = ""
                End If
            Else

                If (impulsesForUpperDisplay - impulsesForLowerDisplay) = 0 Then
                    ' Don't divide with zero!
                    ' This is actually a very bad calibration of the handset, but this could happen, because during manufacture, 
                    ' the calibration is writen to the control box before the control box is attached to the control unit
                    If DisplayDigits = HandsetDigits._3Digits Then
                        DisplayText = "---"
                    ElseIf DisplayDigits = HandsetDigits._4Digits Then
                        DisplayText = "----"
                    Else
                        DisplayText = ""
                    End If
                Else
                    ' E.g. lower 65.0 at 0 impulses and upper 125.0 at 6000: position 3000 gives
                    ' 65 + 60 * 3000 / 6000 = 95.0.
                    Dim OutputValue As Double = lowerDisplayValue + ((upperDisplayValue - lowerDisplayValue) * (CurrentPosition - impulsesForLowerDisplay) / (impulsesForUpperDisplay - impulsesForLowerDisplay))

                    ' Results above 999 show all nines and results below 0 a right-aligned zero,
                    ' for either digit setting.
                    If OutputValue > 999.0 Then
                        If DisplayDigits = HandsetDigits._3Digits Then
                            DisplayText = "999"
                        ElseIf DisplayDigits = HandsetDigits._4Digits Then
                            DisplayText = "9999"
                        Else
                            DisplayText = ""
                        End If
                    ElseIf OutputValue < 0.0 Then
                        If DisplayDigits = HandsetDigits._3Digits Then
                            DisplayText = "  0"
                        ElseIf DisplayDigits = HandsetDigits._4Digits Then
                            DisplayText = "   0"
                        Else
                            DisplayText = ""
                        End If
                    Else
                        ' With the decimal point and a value under 100, the "F2" text is cut to
                        ' four characters: 95.0 gives "95.00" and then "95.0", while 7.25 stays
                        ' "7.25". Otherwise the value is rounded to whole units, so 95.6 shows
                        ' "96".
                        If (DisplaySettings.DisplayData(MotorGroup).UseDecimalPoint = True) And (OutputValue < 100.0) Then
                            DisplayText = OutputValue.ToString("F2", CultureInfo.InvariantCulture).Substring(0, 4)
                        Else
                            DisplayText = OutputValue.ToString("0", CultureInfo.InvariantCulture)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            If DisplayDigits = HandsetDigits._3Digits Then
                DisplayText = "---"
            ElseIf DisplayDigits = HandsetDigits._4Digits Then
                DisplayText = "----"
            Else
                DisplayText = ""
            End If
        End Try

        HandsetDisplay.DisplayText = DisplayText
        HandsetDisplay.IsBlinking = False

        If LastIsErrorDisplay = True Then
            LastIsErrorDisplay = False
            bPosUpdate = False
        Else
            bPosUpdate = True
        End If

        Return HandsetDisplay
    End Function

    ''' <summary>
    ''' Marks the box awake on every call, even when nothing is raised because DisplayText is
    ''' Nothing.
    ''' </summary>
    Private Sub SetHandsetDisplay(ByVal HandsetDisplay As HandsetDisplay)
        bIsAwake = True
        If HandsetDisplay.DisplayText IsNot Nothing Then
            RaiseEvent OnUpdateDisplay(HandsetDisplay)
        End If
    End Sub

    ''' <summary>
    ''' True only when the one-byte state read succeeds and equals MSCST_RSTCAL.
    ''' </summary>
    Private Function UpdateOnlyBlinkingState() As Boolean
        Dim readBuffer(10) As Byte
        Dim currentState As SystemState

        ' Read the current system state
        If ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data, readBuffer, 48, 1) < 0 Then
            currentState = SystemState.MSCST_SYSSTARTUP
            Return False
        Else
            currentState = readBuffer(0)
        End If

        If currentState = SystemState.MSCST_RSTCAL Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Polls the box over XCP and pushes the computed display. isAlive returns whether the box
    ''' answered, bStopDisplayUpdate asks the caller to pause reads for this move, and the result is
    ''' whether text or blinking changed. Static locals keep timing and mode across calls from both
    ''' the loop and the post-drive sync. A failed read returns False with isAlive False; with LDP
    ''' it returns False at once.
    ''' </summary>
    Private Function UpdateHandsetDisplay(ByVal DisplaySettings As DisplaySettings, ByVal MotorGroup As MotorGroup, ByRef isAlive As Boolean, ByVal bIsMoving As Boolean, ByVal iCommandTime As Integer, ByRef bStopDisplayUpdate As Boolean) As Boolean
        Static currentHandsetDisplay As New HandsetDisplay()
        Static bMustUpdateEvalTime_To_50 As Boolean = False
        Static PerfImprovement As PerformanceImprovement = PerformanceImprovement.NONE
        Static LastPerfImprovement As PerformanceImprovement = PerformanceImprovement.NONE
        Static TotalCounter As Integer = 0
        Static lastSystemState As SystemState = SystemState.MSCST_NORMOP
        Static lastError As Faults = Faults.NONE
        Static maxCycleTime As Integer = 0 'msec
        Static tsState As TimeSpan
        Static tsError As TimeSpan
        Static tsDisplay As TimeSpan

        Dim SetLowDisplayUpDate As Boolean = False
        Dim SetHighDisplayUpDate As Boolean = False
        Dim SetLowStateUpdate As Boolean = False
        Dim iReturnValue As Integer
        Dim dtOldTimeValue As Date
        Dim dtStartTime As Date
        dtStartTime = Now()
        SetLowDisplayUpDate = False
        SetHighDisplayUpDate = False
        SetLowStateUpdate = False

        If currentHandsetDisplay.DisplayText Is Nothing Then currentHandsetDisplay.DisplayText = ""

        isAlive = False

        ' During an SKey save the first DISPLAY_TIMETOUT_LDP milliseconds count as answered
        ' without any read; after that the save ends and normal polling resumes.
        If bDoSKeySave Then
            If (Now - dtSKeyTime).TotalMilliseconds < DISPLAY_TIMETOUT_LDP Then
                ' Ignore the display updates for a while.
                isAlive = True
                bShowOldTextOnce = True
                Return True
            Else
                bDoSKeySave = False
            End If

        ElseIf (ProtocolType = VirtualHandsetProtocol.LDHandsetProtocolOverXCP) Then
            ' Do display updates and shows the previous display text after a while
            If Not bSKeyAbort Then
                If (Now - dtSKeyTime).TotalMilliseconds > DISPLAY_TIMETOUT_LDP Then
                    ' Show the previous display text
                    If (bShowOldTextOnce = True) Then
                        bShowOldTextOnce = False
                        SetHandsetDisplay(currentHandsetDisplay)
                    End If
                End If
            ElseIf (bSKeyAbort) Then
                If bShowOldTextOnce Then
                    ' Demand to fall uot of the SKey function is given. Show the previous Display Text
                    bShowOldTextOnce = False
                    bSKeyAbort = False

                    SetHandsetDisplay(currentHandsetDisplay)
                End If

            End If
        End If


        If UsedVirtualHandset = VirtualHandsetProtocol.LDHandsetProtocolOverXCP Then

            ' Store the display values, if we got a reply from the Control Box
            Static iCurrentPositions(MAX_MF_MOTOR_GROUPS - 1) As Integer

            Dim bPositionChanged As Boolean = False
            Dim SetupValue As Integer
            Dim movingMotorGroup As MotorGroup


            bStopDisplayUpdate = False


            ' On the first moving cycle the average of the stored timings tsDisplay, tsError and
            ' tsState estimates one read; if command time plus that plus 40 ms exceeds 125 ms,
            ' this cycle skips its reads. E.g. command 70 ms and an average of 15 ms give 125,
            ' which is not over, so the reads go on.
            If bIsMoving Then
                If bFirstMove = False Then
                    bFirstMove = True
                    'Anfangsmittelung, welche nur beim ersten Mal gebraucht wird
                    SetupValue = ((tsDisplay.TotalMilliseconds + tsError.TotalMilliseconds + tsState.TotalMilliseconds) / 3)
                    If (iCommandTime + SetupValue + 40) > MAX_TIME_COMMAND_AND_DISPLAYUPDATE Then
                        bStopDisplayUpdate = True
                        isAlive = True
                        Return True
                    End If
                End If
            Else
                bFirstMove = False
            End If


            ' maxCycleTime holds the longest cycle seen during this move. In FULL mode
            ' an over-budget cycle skips the display so the move command keeps its cadence.
            If (iCommandTime + maxCycleTime > MAX_TIME_COMMAND_AND_DISPLAYUPDATE) Then
                ' Only FULL mode skips here, and only while moving.
                If PerfImprovement = PerformanceImprovement.FULL Then
                    If bIsMoving Then
                        bStopDisplayUpdate = True
                        isAlive = True
                        Return True
                    End If
                End If
            End If

            Dim dtDuration As DateTime

            'GetAll entscheidet beim LT Mode alle werde zu ermitteln.
            'Secondary erlaubt nur jeden zweiten Wert abzufragen.
            'Opt braucht  20ms für jeden Wert, dazwischen bleiben 10ms frei um Anzeige zu updaten x=0
            dtDuration = Date.Now
            ' In HALF the error and state reads alternate, so each is refreshed every second
            ' cycle; in FULL TotalCounter runs 0, 1, 2 so each read comes every third cycle.
            Select Case PerfImprovement
                Case PerformanceImprovement.NONE
                    'Default Behaviour
                    SetLowDisplayUpDate = True
                    SetHighDisplayUpDate = True
                    SetLowStateUpdate = True
                Case PerformanceImprovement.HALF
                    'Damit Register 5/6 bei dieser Geschwindigkeit nicht gestört wird.
                    SetLowDisplayUpDate = True
                    If (bMustUpdateEvalTime_To_50 = True) Then
                        SetHighDisplayUpDate = True
                        SetLowStateUpdate = False
                    Else
                        SetHighDisplayUpDate = False
                        SetLowStateUpdate = True
                    End If
                    bMustUpdateEvalTime_To_50 = Not bMustUpdateEvalTime_To_50
                Case PerformanceImprovement.FULL
                    'Damit Register 5/6 bei dieser Geschwindigkeit nicht gestört wird.
                    Select Case TotalCounter
                        Case 0
                            SetLowDisplayUpDate = True
                            SetHighDisplayUpDate = False
                            SetLowStateUpdate = False
                        Case 1
                            SetLowDisplayUpDate = False
                            SetHighDisplayUpDate = True
                            SetLowStateUpdate = False
                        Case 2
                            SetLowDisplayUpDate = False
                            SetHighDisplayUpDate = False
                            SetLowStateUpdate = True
                    End Select

                    TotalCounter = TotalCounter + 1

                    If TotalCounter = 3 Then
                        TotalCounter = 0
                    End If

            End Select

            Dim readBuffer(20) As Byte
            Dim TempPositions(MAX_MF_MOTOR_GROUPS - 1) As Integer

            ' Get position
            If SetLowDisplayUpDate Then
                ' iReadTime below is measured from the start of this call, so it covers this read
                ' and the checks before it; while moving it picks the next mode.
                iReturnValue = Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data, readBuffer, 69, 10)
                dtOldTimeValue = Now()

                If iReturnValue < 0 Then
                    Return False
                End If

                For i As Integer = 0 To TempPositions.Length - 1
                    TempPositions(i) = BitConverter.ToInt16(readBuffer, i * 2)
                    ' Only the first differing group is taken. bPositionChanged then forces
                    ' the display push below, even if the text did not change.
                    If (iCurrentPositions(i) <> TempPositions(i)) And Not bPositionChanged Then
                        movingMotorGroup = i
                        bPositionChanged = True
                    End If
                    If Not bPositionChanged Then
                        movingMotorGroup = MotorGroup
                    End If
                Next i

                ' The static array now refers to this call's local array, which is new on each
                ' call, so it keeps these positions as the previous ones for the next call.
                iCurrentPositions = TempPositions

                ' Mode from this read time: FULL if 125 - 2 * read - command < 40, else HALF if
                ' 125 - 3 * read - command < 40, else relax one step. E.g. command 30 ms and read
                ' 30 ms give 125 - 60 - 30 = 35, so FULL; a 20 ms read gives 55 and then 35, so
                ' HALF.
                Dim iReadTime As Integer = CInt((Now() - dtStartTime).TotalMilliseconds)
                If bIsMoving Then
                    If (MAX_TIME_COMMAND_AND_DISPLAYUPDATE - iReadTime * 2 - iCommandTime) < 40 Then
                        PerfImprovement = PerformanceImprovement.FULL
                    ElseIf (MAX_TIME_COMMAND_AND_DISPLAYUPDATE - iReadTime * 3 - iCommandTime) < 40 Then
                        PerfImprovement = PerformanceImprovement.HALF
                    Else
                        PerfImprovement = PerfImprovement + IIf(PerfImprovement <> PerformanceImprovement.NONE, 1, 0)
                    End If

                    Dim bPerfChanged As Boolean = PerfImprovement <> LastPerfImprovement
                    LastPerfImprovement = PerfImprovement
                    ' A mode change ends the cycle at once, resets maxCycleTime and counts as
                    ' answered.
                    If bPerfChanged Then
                        maxCycleTime = 0
                        isAlive = True
                        Return True
                    End If
                Else
                    ' A cycle that is not moving returns to NONE.
                    PerfImprovement = PerformanceImprovement.NONE
                    LastPerfImprovement = PerfImprovement
                End If

                tsDisplay = Now() - dtOldTimeValue
            End If

            ' System state variables
            Dim currentSystemState As SystemState = lastSystemState
            ' Values not read this cycle fall back to the last ones kept in the statics.
            Dim currentError As Faults = lastError

            ' Get error
            If SetHighDisplayUpDate Then
                ' A failed error read returns False, so the loop counts an unanswered cycle.
                dtOldTimeValue = Now()
                iReturnValue = Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data, readBuffer, 107, 2)

                If iReturnValue < 0 Then
                    currentError = Faults.NONE
                    Return False
                Else
                    currentError = IIf(BitConverter.ToUInt16(readBuffer, 0) <> 65535, BitConverter.ToUInt16(readBuffer, 0), Faults.NONE)
                    lastError = currentError
                End If

                tsError = Now() - dtOldTimeValue
            End If

            ' Get state
            If SetLowStateUpdate Then
                dtOldTimeValue = Now()
                iReturnValue = ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data, readBuffer, 48, 1)

                If iReturnValue < 0 Then
                    currentSystemState = SystemState.MSCST_SYSSTARTUP
                    Return False
                Else
                    currentSystemState = readBuffer(0)
                    lastSystemState = currentSystemState
                End If

                tsState = Now() - dtOldTimeValue
            End If

            Dim HandsetDisplay As New HandsetDisplay()
            Dim bUpdateHD As Boolean = False
            ' Calculate handset display
            If PerfImprovement = PerformanceImprovement.FULL Then
                ' In FULL the position may not have been read this cycle, so the stored positions
                ' and the last error and state are used.
                HandsetDisplay = CalculateHandsetDisplay(DisplaySettings, MotorGroup, lastSystemState, lastError, iCurrentPositions(MotorGroup), bUpdateHD)
            Else
                If (PerfImprovement = PerformanceImprovement.HALF) Then
                    If (SetHighDisplayUpDate = True) Then
                        currentSystemState = lastSystemState
                    ElseIf (SetLowStateUpdate = True) Then
                        currentError = lastError
                    End If
                End If

                ' In NONE and HALF the position is read every cycle, so TempPositions holds fresh
                ' values here.
                HandsetDisplay = CalculateHandsetDisplay(DisplaySettings, MotorGroup, currentSystemState, currentError, TempPositions(MotorGroup), bUpdateHD)
            End If


            ' The result is pushed when bUpdateHD is False (a fault, MSCST_RSTCAL, or the first
            ' result after a fault), a position changed, the box is not marked awake or a first
            ' update is forced. dtLastXCPDisplayUpdate moves only when text or blinking changed.
            Dim bMustUpdateDisplay As Boolean = False
            ' Does the last reply contain a current position
            If Not bUpdateHD OrElse bPositionChanged OrElse Not bIsAwake OrElse bForceFirstDisplayUpdate Then
                ' Check if the display text is changed
                If (HandsetDisplay.DisplayText <> currentHandsetDisplay.DisplayText) Or (HandsetDisplay.IsBlinking <> currentHandsetDisplay.IsBlinking) Then
                    bMustUpdateDisplay = True
                    dtLastXCPDisplayUpdate = Now
                End If

                currentHandsetDisplay = HandsetDisplay
                SetHandsetDisplay(HandsetDisplay)
                bForceFirstDisplayUpdate = False
                LastHandsetDisplay = HandsetDisplay
            End If

            isAlive = True

            Dim tsTimeSpan As TimeSpan = Date.Now - dtDuration

            ' maxCycleTime keeps the longest cycle of a move; cycles under 10 ms and idle cycles
            ' reset it to 0.
            If tsTimeSpan.TotalMilliseconds < 10 Or Not bIsMoving Then
                maxCycleTime = 0
            Else
                If maxCycleTime < CInt(tsTimeSpan.TotalMilliseconds) Then
                    maxCycleTime = CInt(tsTimeSpan.TotalMilliseconds)
                End If
            End If

            Return bMustUpdateDisplay

        ElseIf UsedVirtualHandset = VirtualHandsetProtocol.LDPVirtualHandset Then
            Return False
        End If
    End Function

    ''' <summary>
    ''' Needs an open XCP session and, from its callers, CommunicationLock. Each group uses 8 bytes:
    ''' lower and upper impulse counts, then lower and upper display values in tenths, so raw 655
    ''' gives 65.5; 65535 marks an unset value and becomes -1.
    ''' </summary>
    Private Function GetDisplaySettings(ByRef DisplaySettings As DisplaySettings) As Integer
        If ControlBox Is Nothing Then
            Return -10
        End If
        Dim ReturnValue As Integer = -30
        Dim readBuffer(100) As Byte

        DisplaySettings = New DisplaySettings()
        ReDim DisplaySettings.DisplayData(MAX_MF_MOTOR_GROUPS - 1)

        If Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data, readBuffer, 105, (2 * 2 + 2 * 2) * MAX_MF_MOTOR_GROUPS) < 0 Then
            Return ReturnValue
        End If

        For i As Integer = 0 To DisplaySettings.DisplayData.Length - 1
            DisplaySettings.DisplayData(i).ImpulsesForLowerDisplay = BitConverter.ToInt16(readBuffer, (i * 8))
            DisplaySettings.DisplayData(i).ImpulsesForUpperDisplay = BitConverter.ToInt16(readBuffer, (i * 8) + 2)
            DisplaySettings.DisplayData(i).LowerDisplayValue = IIf(BitConverter.ToUInt16(readBuffer, (i * 8) + 4) <> 65535, BitConverter.ToInt16(readBuffer, (i * 8) + 4) / 10.0, -1)
            DisplaySettings.DisplayData(i).UpperDisplayValue = IIf(BitConverter.ToUInt16(readBuffer, (i * 8) + 6) <> 65535, BitConverter.ToInt16(readBuffer, (i * 8) + 6) / 10.0, -1)
        Next i

        ' Bytes 1 and 2 of this read form a mask where bit i enables the decimal point for group
        ' i, so mask 5 enables MotorGroup1 and MotorGroup3.
        If Comm.ControlBox.Read(IControlBox.EnumDataLocation.Configuration_Data, readBuffer, 106, 3) < 0 Then
            Return ReturnValue
        End If

        DisplaySettings.DisplayUnit = readBuffer(0) '  0 = CM | 1 = Inch

        For i As Integer = 0 To DisplaySettings.DisplayData.Length - 1
            DisplaySettings.DisplayData(i).UseDecimalPoint = IIf((BitConverter.ToUInt16(readBuffer, 1) And (1 << i)) <> 0, True, False)
        Next i

        Return 0
    End Function

    Private Function CalculateDisplayedErrorDEPRECATED(ByVal ErrorCode As Faults) As Integer
        Dim iReturnValue As Integer

        If ErrorCode <> Faults.NONE Then
            iReturnValue = (ErrorCode And &HFF00) >> 8
            If iReturnValue >= 100 Then iReturnValue = -1
        Else
            iReturnValue = -1
        End If
        Return iReturnValue
    End Function

    ''' <summary>
    ''' Uses only the high byte: 0 to 99 give "E" plus the number, so 769 (high byte 3) gives "E3";
    ''' 100 gives "hot"; larger values and Faults.NONE give an empty string.
    ''' </summary>
    Private Function CalculateDisplayedErrorForHandsetDisplay(ByVal ErrorCode As Faults) As String
        Dim tmpDisplayedError As Integer
        Dim sDisplayedError As String = ""

        If ErrorCode <> Faults.NONE Then
            tmpDisplayedError = (ErrorCode And &HFF00) >> 8
            If (tmpDisplayedError >= 0) And (tmpDisplayedError <= 99) Then
                sDisplayedError = "E" + tmpDisplayedError.ToString("0")
            ElseIf tmpDisplayedError = 100 Then
                sDisplayedError = "hot"
            Else
                sDisplayedError = ""
            End If
        Else
            sDisplayedError = ""
        End If
        Return sDisplayedError
    End Function

    ''' <summary>
    ''' For XCP only: drains every waiting byte from the open port and scans it for the four bytes
    ''' in bufSearch; a match returns True. Bytes are consumed whether or not they match. Other
    ''' exceptions are swallowed and count as no match, while an abort is rethrown so the loop can
    ''' end.
    ''' </summary>
    Private Function CheckForSynchronizationAfterDriving() As Boolean
        Dim ReadBuffer() As Byte
        Dim bGotData As Boolean = False
        Dim iLastIndex As Integer
        Dim bufSearch() As Byte = {2, 254, 72, 72}
        Dim i As Integer

        If UsedVirtualHandset = VirtualHandsetProtocol.LDHandsetProtocolOverXCP Then
            Try
                ' Open communication
                If (Comm.SerialPort.IsOpen) Then
                    iLastIndex = Comm.SerialPort.BytesToRead
                    ' With fewer than four waiting bytes nothing is read, leaving them for a later
                    ' call.
                    If iLastIndex >= bufSearch.Length Then
                        ReDim ReadBuffer(iLastIndex - 1)
                        ' Start positions then run from 0 to the count minus 4, so 10 waiting
                        ' bytes are checked at starts 0 to 6.
                        Comm.SerialPort.Read(ReadBuffer, 0, iLastIndex)
                        ' Search buffer for trigger string
                        For i = 0 To iLastIndex - bufSearch.Length
                            If bufSearch.Length <> 4 Then
                                Throw New Exception("CMD_SYNC_PC_AFTER_DRIVING length is invalid --> change source-code!!!")
                            End If
                            If (ReadBuffer(i) = bufSearch(0)) And (ReadBuffer(i + 1) = bufSearch(1)) And (ReadBuffer(i + 2) = bufSearch(2)) And (ReadBuffer(i + 3) = bufSearch(3)) Then
                                bGotData = True
                                Exit For
                            End If
                        Next
                    End If
                End If
            Catch ex As Threading.ThreadAbortException
                Throw ex
            Catch ex As Exception

            End Try
        Else
            bGotData = False
        End If
        Return bGotData
    End Function

End Class
