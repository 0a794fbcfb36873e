''*******************************************************************************************
''
''	File:			STLINKCanProbeHWInterface.vb
'' 
''  The object file for STLINK_VSET CAN adapter
''*******************************************************************************************

Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Collections.Concurrent
Imports LongCanMsgLib
Imports System.Text


''' <summary>
''' Drives a USB CAN bridge through a native DLL and exposes it through the HDInterfaceClass
''' overrides for scanning, connecting, sending and disconnecting. The constructor loads the DLL and
''' turns six named exports into typed delegates. Each bridge operation fills an
''' STLink_DeviceRequestT with a 16-byte command block (byte 0 is STLINK_BRIDGE_COMMAND, byte 1 a
''' sub-command), passes it through SendRequestAndAnalyzeStatus, then reads the reply out of
''' unmanaged memory. Connecting opens the device, sets bit timing, starts reception and installs a
''' filter bank, then starts a receive thread that polls the bridge and pushes LongCanMsg objects
''' into the caller's BlockingCollection. The receive thread's polling, TransmitMsg and
''' DisconnectFromCANProbe share sendMutex, and nClientIDJ1939 and m_bStlinkConnected hold the
''' open-device state that the bridge calls check before sending.
''' </summary>
Public Class STLINKCanProbeHWInterface
    Inherits CANInterfaceLib.HDInterfaceClass


    Public Shared Event ReceiveCANMsgs(ByRef canMsg As LongCanMsgLib.LongCANMsg, ByVal probeKey As Object)
    ''' <summary>
    ''' Raised once per channel on each successful scan. The constructor attaches the owning
    ''' CANInterfaceClass handler and _disconnectProbe detaches it. Because the event is Shared, a
    ''' handler attached by any instance also receives scans raised by every other instance.
    ''' </summary>
    Public Shared Event RegisterCANProbes(ByVal newProbe As InterfaceInfoStruct)
    Public Overrides Property InterfaceType As InterfaceTypeEnum = InterfaceTypeEnum.STLINK_VSET_CAN_INTERFACE

    Private mRxEvent As AutoResetEvent = Nothing
    Private rxThread As Thread = Nothing

    Private changeEvent As New AutoResetEvent(True)
    ''' <summary>
    ''' No shown code starts this thread. DisconnectFromCANProbe and CloseAll abort and join it only
    ''' when it is set.
    ''' </summary>
    Private interfaceChangeThread As Thread = Nothing

    Private echoed As Boolean

    Private myDevice As String

    ''' <summary>
    ''' Held around each USB command issued by the receive thread, by TransmitMsg, and while
    ''' DisconnectFromCANProbe stops reception and ends the receive thread, so their requests to the
    ''' one device handle cannot interleave.
    ''' </summary>
    Private sendMutex As New Mutex
    ''' <summary>
    ''' Keys are strings of the form "&lt;interface type
    ''' value&gt;:&lt;instance&gt;.&lt;channel&gt;", and values are boxed ProbeTableValue
    ''' structures. The receive thread keeps looping only while its own key is present, and a key is
    ''' never removed here, so a later connect with the same handle finds it again.
    ''' </summary>
    Private probeTable As Hashtable

    ''' <summary>
    ''' Supplied by the owner and filled by the receive thread. CloseAll sets it to Nothing, which
    ''' also makes a still-running receive loop exit on its next pass.
    ''' </summary>
    Private msgRxCollection As BlockingCollection(Of LongCanMsgLib.LongCANMsg)   ' Incoming J1939 Msgs

    Private msgStatusCollection As BlockingCollection(Of StatusClass)

    ''' <summary>
    ''' SendCommand forwards requests only while this equals STLINK_BRIDGE; any other value makes
    ''' every send return STLINKIF_NOT_SUPPORTED.
    ''' </summary>
    Private m_interfaceId As Integer = STLink_EnumStlinkInterfaceT.STLINK_BRIDGE

    ''' <summary>
    ''' Set from the result of LoadDLLAndFunctions and cleared by FreeLibraryAndFunctions. Scanning,
    ''' connecting and SendCommand (through IsLibraryLoaded) do nothing with the device while it is
    ''' False.
    ''' </summary>
    Private m_bApiDllLoaded As Boolean = False
    Private mCanIntObj As CANInterfaceClass


    ''' <summary>
    ''' Bit-segment lengths in time quanta. InitCAN and GetCANbaudratePrescal accept 1 to 8 for the
    ''' three segments and 1 to 4 for SJW. One bit lasts 1 + PropSeg + PhaseSeg1 + PhaseSeg2 quanta,
    ''' so 2, 7 and 6 give 16 quanta.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, pack:=1)>
    Public Structure Brg_CanBitTimeConfT
        Public PropSegInTq As Byte
        Public PhaseSeg1InTq As Byte
        Public PhaseSeg2InTq As Byte
        Public SjwInTq As Byte
    End Structure

    '// ----
    Public Enum Brg_StatusT
        ''' <summary>
        ''' Members take consecutive values from 0 in declared order, and TransmitMsg prints the
        ''' value in hex. BRG_PARAM_ERR is 7 and shows as "0x7"; BRG_CAN_ERR is 19 and shows as
        ''' "0x13". Inserting or reordering members changes those reported codes.
        ''' </summary>
        BRG_NO_ERR = 0
        BRG_CONNECT_ERR
        BRG_DLL_ERR
        BRG_USB_COMM_ERR
        BRG_NO_DEVICE
        BRG_OLD_FIRMWARE_WARNING
        BRG_TARGET_CMD_ERR
        BRG_PARAM_ERR
        BRG_CMD_NOT_SUPPORTED
        BRG_GET_INFO_ERR
        BRG_STLINK_SN_NOT_FOUND
        BRG_NO_STLINK
        BRG_NOT_SUPPORTED
        BRG_PERMISSION_ERR
        BRG_ENUM_ERR
        BRG_COM_FREQ_MODIFIED
        BRG_COM_FREQ_NOT_SUPPORTED
        BRG_SPI_ERR
        BRG_I2C_ERR
        BRG_CAN_ERR
        BRG_TARGET_CMD_TIMEOUT '// Error from STM32 target when processing last command (GET_RWCMD_STATUS to know error type)
        BRG_COM_INIT_NOT_DONE '// Try to use a communication (SPI, I2C, CAN) or GPIO without having previously called init function 
        BRG_COM_CMD_ORDER_ERR '// I2C Incorrect command order in partial transfer (transaction aborted)
        BRG_BL_NACK_ERR
        BRG_VERIF_ERR
        BRG_MEM_ALLOC_ERR
        BRG_GPIO_ERR
        BRG_OVERRUN_ERR
        BRG_CMD_BUSY
        BRG_CLOSE_ERR
        BRG_INTERFACE_ERR
    End Enum

    Public Enum STLinkIf_StatusT
        ''' <summary>
        ''' Interface-layer result of a USB send. SendRequestAndAnalyzeStatus turns any value other
        ''' than STLINKIF_NO_ERR into BRG_USB_COMM_ERR, so callers above it never see these
        ''' individual codes.
        ''' </summary>
        STLINKIF_NO_ERR = 0
        STLINKIF_CONNECT_ERR
        STLINKIF_DLL_ERR
        STLINKIF_USB_COMM_ERR
        STLINKIF_PARAM_ERR
        STLINKIF_NO_STLINK
        STLINKIF_NOT_SUPPORTED
        STLINKIF_PERMISSION_ERR
        STLINKIF_ENUM_ERR
        STLINKIF_GET_INFO_ERR
        STLINKIF_STLINK_SN_NOT_FOUND
        STLINKIF_CLOSE_ERR
    End Enum

    Public Enum Brg_CanModeT
        ''' <summary>
        ''' InitCAN copies the numeric value straight into command byte 2, so the declared order
        ''' decides the value sent for each mode.
        ''' </summary>
        CAN_MODE_NORMAL = 0
        CAN_MODE_LOOPBACK
        CAN_MODE_SILENT
        CAN_MODE_SILENT_LOOPBACK
    End Enum
    '// Type of can frames
    Public Enum Brg_CanMsgIdT
        ''' <summary>
        ''' Filter formatting and WriteMsgCAN compare against CAN_ID_EXTENDED to set the IDE flag
        ''' and pick the ID range check: 0x1FFFFFFF for extended and 0x7FF for standard. GetRxMsgCAN
        ''' sets the value from bit 0 of each received flag byte.
        ''' </summary>
        CAN_ID_STANDARD = 0
        CAN_ID_EXTENDED
    End Enum
    '// Type of can Rtr
    Public Enum Brg_CanMsgRtrT
        ''' <summary>
        ''' A remote frame carries no data. WriteMsgCAN then sends the DLC taken from the message,
        ''' GetRxMsgCAN copies no data bytes for it, and the receive thread does not advance its
        ''' data offset.
        ''' </summary>
        CAN_DATA_FRAME = 0
        CAN_REMOTE_FRAME
    End Enum
    '// Rx FIFO
    Public Enum Brg_CanRxFifoT
        ''' <summary>
        ''' GetRxMsgCAN takes this from bit 2 of the received flag byte. InitFilterCAN sets option
        ''' bit 8 only for FIFO1.
        ''' </summary>
        CAN_MSG_RX_FIFO0 = 0
        CAN_MSG_RX_FIFO1
    End Enum
    '// Overrun status of a received can message
    Public Enum Brg_CanRxOverrunT
        ''' <summary>
        ''' Decoded from bits 3 and 4 of the received flag byte: 0 gives no overrun, 1 a FIFO
        ''' overrun, and 2 or 3 a buffer overrun. Either overrun makes GetRxMsgCAN return
        ''' BRG_OVERRUN_ERR.
        ''' </summary>
        CAN_RX_NO_OVERRUN = 0
        CAN_RX_FIFO_OVERRUN
        CAN_RX_BUFF_OVERRUN
    End Enum

    Public Enum Brg_CanFilterModeT
        ''' <summary>
        ''' CAN_FILTER_ID_LIST sets option bit 1 in InitFilterCAN. It also makes the second filter
        ''' word carry further IDs from Id() instead of masks from Mask().
        ''' </summary>
        CAN_FILTER_ID_MASK = 0
        CAN_FILTER_ID_LIST
    End Enum
    Public Enum Brg_CanFilterScaleT
        ''' <summary>
        ''' CAN_FILTER_32BIT sets option bit 2 in InitFilterCAN and selects FormatFilter32bitCAN.
        ''' The 16-bit scale packs two half-words per filter word with FormatFilter16bitCAN.
        ''' </summary>
        CAN_FILTER_16BIT = 0
        CAN_FILTER_32BIT
    End Enum
    '//  Init types
    Public Enum Brg_InitTypeT
        ''' <summary>
        ''' Sent as command byte 8 of the CAN init request. The connect path always uses
        ''' BRG_INIT_FULL.
        ''' </summary>
        BRG_INIT_FULL = 0
        BRG_REINIT
    End Enum


#Region "brg_version.h"
    '// ------
    '////////////////////////////////////////////////////////////////////////////////////////////////////
    ' brg_common.h
    '
    '//  ------
    Public Enum Brg_GpioMaskT
        ''' <summary>
        ''' One bit per GPIO pin. ReadGPIO, SetResetGPIO and InitGPIO reject a mask with no bit set
        ''' in the low nibble; 0x5, for example, selects pins 0 and 2.
        ''' </summary>
        BRG_GPIO_0 = 1
        BRG_GPIO_1 = 2
        BRG_GPIO_2 = 4
        BRG_GPIO_3 = 8
        BRG_GPIO_ALL = &HF
    End Enum
    Public Enum Brg_GpioModeT
        ''' <summary>
        ''' GpioConfField keeps only two bits for the mode, so values 0 to 3 fit. GPIO_MODE_ANALOG
        ''' is explicitly 3.
        ''' </summary>
        GPIO_MODE_INPUT = 0
        GPIO_MODE_OUTPUT
        GPIO_MODE_ANALOG = 3
    End Enum
    Public Enum Brg_GpioSpeedT
        ''' <summary>
        ''' Packed into bits 2 and 3 of a pin's configuration byte.
        ''' </summary>
        GPIO_SPEED_LOW = 0
        GPIO_SPEED_MEDIUM
        GPIO_SPEED_HIGH
        GPIO_SPEED_VERY_HIGH
    End Enum
    Public Enum Brg_GpioPullT
        ''' <summary>
        ''' Packed into bits 4 and 5 of a pin's configuration byte.
        ''' </summary>
        GPIO_NO_PULL = 0
        GPIO_PULL_UP
        GPIO_PULL_DOWN
    End Enum
    Public Enum Brg_GpioOutputT
        ''' <summary>
        ''' Packed into bit 6 of a pin's configuration byte.
        ''' </summary>
        GPIO_OUTPUT_PUSHPULL = 0
        GPIO_OUTPUT_OPENDRAIN
    End Enum

    Public Enum Brg_GpioValT
        ''' <summary>
        ''' GPIO_SET matches a 1 bit for that pin in byte 3 of a GPIO request or reply.
        ''' </summary>
        GPIO_RESET = 0
        GPIO_SET
    End Enum

    <StructLayout(LayoutKind.Sequential, pack:=1)> _
    Public Structure Brg_GpioConfT
        Public Mode As Brg_GpioModeT
        Public Speed As Brg_GpioSpeedT
        Public Pull As Brg_GpioPullT
        Public OutputType As Brg_GpioOutputT
    End Structure

    <StructLayout(LayoutKind.Sequential, pack:=1)> _
    Public Structure Brg_GpioInitT
        Public GpioMask As Byte
        Public ConfigNb As Byte
        Public pGpioConf As Brg_GpioConfT()
    End Structure


#End Region

#Region "API Constants"


    Public Const PROGRAM_ID As String = "Contoso VB.NET STLINK_VSET Source Code - Version 1.00"      ' max 80 chars.
    ''' <summary>
    ''' SendCommand uses this many milliseconds when the caller passes a timeout of 0, as
    ''' WriteMsgCAN and GetLastReadWriteStatus do.
    ''' </summary>
    Public Const DEFAULT_TIMEOUT As Integer = 5000
    ''' <summary>
    ''' IsCanSupport refuses CAN commands only when Major_Ver is 3 and Bridge_Ver is below this
    ''' value.
    ''' </summary>
    Public Const FIRMWARE_BRIDGE_MIN_VER_FOR_CAN As Integer = 2

    ''' <summary>
    ''' Number of GPIO pins. ReadGPIO and SetResetGPIO loop over exactly this many mask bits.
    ''' </summary>
    Public Const BRG_GPIO_MAX_NB As Integer = 4

    '// ---------
    Public Const CAN_MSG_FORMAT_V1 As Integer = 1
    ''' <summary>
    ''' Each frame occupies CAN_READ_MSG_SIZE_V1 = 16 bytes in a GET_RXMSG reply, so reading 20
    ''' frames makes GetRxMsgCAN allocate and read 20 * 16 = 320 bytes.
    ''' </summary>
    Public Const CAN_READ_MSG_HEADER_SIZE_V1 As Integer = 8
    Public Const CAN_READ_MSG_DATA_SIZE_V1 As Integer = 8
    Public Const CAN_READ_MSG_SIZE_V1 As Integer = (8 + 8)   ' 1 CAN msg = 1 Hdr + 1 Dlc + 2 Rsv + 4 Id + 8 Data
    ''' <summary>
    ''' Passed as the device instance to OpenDevice and GetDeviceInfo2, so the connect path always
    ''' addresses bridge instance 0.
    ''' </summary>
    Public Const NULL As Integer = 0
    Public Const ST_GETVERSION_EXT As Integer = 251
    Public Const BRIDGE_RW_STATUS_LEN_BYTE As Integer = 8     ' Fixed bridge status length 8 bytes if usb FS
    ''' <summary>
    ''' Size of the Sense array in every request. It must equal the SizeConst on
    ''' STLink_DeviceRequestT.Sense, so each sender creates that array with exactly this length.
    ''' </summary>
    Public Const DEFAULT_SENSE_LEN As Integer = 14

    ''' <summary>
    ''' Every request allocates a 16-byte CDBByte array and sets CDBLength to 16, matching the
    ''' SizeConst of 16 on STLink_DeviceRequestT.CDBByte.
    ''' </summary>
    Public Const STLINK_CMD_SIZE_16 As Integer = 16
    Public Const STLINK_BRIDGE_CMD_SIZE_16 As Integer = 16

    '// Commands                                      
    Public Const STLINK_BRIDGE_COMMAND As Integer = &HFC
    ''' <summary>
    ''' Each request built in this class puts STLINK_BRIDGE_COMMAND in command byte 0 and one of
    ''' these sub-command codes in byte 1.
    ''' </summary>
    Public Const STLINK_BRIDGE_CLOSE As Integer = &H1
    Public Const STLINK_BRIDGE_GET_RWCMD_STATUS As Integer = &H2     ' Get Read/Write command status 
    Public Const STLINK_BRIDGE_GET_CLOCK As Integer = &H3     ' Get SPI/I2C/CAN bridge clock in Hz

    '// Spi (brg_spi.h)
    Public Const STLINK_BRIDGE_INIT_SPI As Integer = &H20
    Public Const STLINK_BRIDGE_WRITE_SPI As Integer = &H21
    Public Const STLINK_BRIDGE_READ_SPI As Integer = &H22
    Public Const STLINK_BRIDGE_CS_SPI As Integer = &H23

    '// I2C (brg_i2c.h)
    Public Const STLINK_BRIDGE_INIT_I2C As Integer = &H30
    Public Const STLINK_BRIDGE_WRITE_I2C As Integer = &H31
    Public Const STLINK_BRIDGE_READ_I2C As Integer = &H32
    Public Const STLINK_BRIDGE_READ_NO_WAIT_I2C As Integer = &H33      ' // Start a read without waiting for data, 
    '// read is completed by GET_DATA_I2C function
    Public Const STLINK_BRIDGE_GET_READ_DATA_I2C As Integer = &H34     ' // Complete a previously started read 

    '// CAN (brg_can.h)
    Public Const STLINK_BRIDGE_INIT_CAN As Integer = &H40
    Public Const STLINK_BRIDGE_WRITE_MSG_CAN As Integer = &H41
    Public Const STLINK_BRIDGE_INIT_FILTER_CAN As Integer = &H43
    Public Const STLINK_BRIDGE_START_MSG_RECEPTION_CAN As Integer = &H44
    Public Const STLINK_BRIDGE_STOP_MSG_RECEPTION_CAN As Integer = &H45
    Public Const STLINK_BRIDGE_GET_NB_RXMSG_CAN As Integer = &H46
    Public Const STLINK_BRIDGE_GET_RXMSG_CAN As Integer = &H47

    '// GPIO (brg_gpio.h)
    Public Const STLINK_BRIDGE_INIT_GPIO As Integer = &H60
    Public Const STLINK_BRIDGE_SET_RESET_GPIO As Integer = &H61
    Public Const STLINK_BRIDGE_READ_GPIO As Integer = &H62

    '// Status of the command returned after a GET_RWCMD_STATUS request by the STM32 target
    Public Const STLINK_BRIDGE_OK As Integer = &H80        ' no error
    ''' <summary>
    ''' Status codes returned in the first reply byte. AnalyzeStatus maps each to a Brg_StatusT and
    ''' treats both STLINK_BRIDGE_OK and 0 as success.
    ''' </summary>
    Public Const STLINK_BRIDGE_SPI_ERROR As Integer = &H2     ' Spi issue
    Public Const STLINK_BRIDGE_I2C_ERROR As Integer = &H3     ' I2C issue
    Public Const STLINK_BRIDGE_CAN_ERROR As Integer = &H4     ' Can issue
    Public Const STLINK_BRIDGE_INIT_NOT_DONE As Integer = &H7     ' Communication init not done
    Public Const STLINK_BRIDGE_UNKNOWN_CMD As Integer = &H8     ' Command unknown
    Public Const STLINK_BRIDGE_BAD_PARAM As Integer = &H9     ' Bad command parameter
    Public Const STLINK_BRIDGE_TIMEOUT_ERR As Integer = &HA     ' Timeout waiting command execution
    Public Const STLINK_BRIDGE_ABORT_TRANS As Integer = &HB     ' Incorrect command order in transaction, abort current transaction
    Public Const STLINK_BRIDGE_INTERNAL_ERR As Integer = &HC     ' Bridge internal error
    Public Const STLINK_BRIDGE_CMD_BUSY As Integer = &HD     ' Bridge busy, a command is being executed, wait for its completion

    '// Optional com indexes for read/write bytes functions
    Public Const STLINK_SPI_COM As Integer = &H2
    ''' <summary>
    ''' GetClk accepts only the values 2, 3, 4 and 6 as the communication index and returns
    ''' BRG_PARAM_ERR for any other value.
    ''' </summary>
    Public Const STLINK_I2C_COM As Integer = &H3
    Public Const STLINK_CAN_COM As Integer = &H4
    Public Const STLINK_GPIO_COM As Integer = &H6     ' COM unused, GPIO only 
    Public Const COM_SPI As Integer = &H2
    Public Const COM_I2C As Integer = &H3
    Public Const COM_CAN As Integer = &H4
    Public Const COM_GPIO As Integer = &H6
    Public Const COM_UNDEF_ALL As Integer = &HFF

    ''' <summary>
    ''' Sentinel held in nClientIDJ1939 while no device is open. CloseAll calls CloseDevice only
    ''' when the handle differs from it.
    ''' </summary>
    Public Const NOT_CONNECTED As Integer = &H9999

    ''' <summary>
    ''' Success value of the native calls. SendCommand and the connect path treat any other return
    ''' value as failure.
    ''' </summary>
    Public Const SS_OK As Integer = 1
    Public Const SS_ERR As Integer = 4
    Public Const SS_NO_DEVICE As Integer = &H82
    Public Const SS_INVALID_HA As Integer = &H81
    Public Const SS_INVALID_SRB As Integer = &HE0
    Public Const SS_FAILED_INIT As Integer = &HE4
    Public Const SS_SKIP_STEP As Integer = &HF1

    Public Const SS_MEMORY_PROBLEM As Integer = &H1000
    Public Const SS_TIMEOUT As Integer = &H1001
    ''' <summary>
    ''' The scan treats this return from Reenumerate as a DLL error.
    ''' </summary>
    Public Const SS_BAD_PARAMETER As Integer = &H1002
    Public Const SS_OPEN_ERR As Integer = &H1003
    Public Const SS_TRANSFER_ERR As Integer = &H1004
    Public Const SS_NO_SUCH_INFO As Integer = &H1050
    Public Const SS_BAD_BUFFER_SIZE As Integer = &H1051
    Public Const SS_TRUNCATED_DATA As Integer = &H1052
    Public Const SS_CMD_NOT_AVAILABLE As Integer = &H1053
    Public Const SS_DEVICE_NOT_SUPPORTED As Integer = &H1054
    Public Const SS_PERMISSION_ERR As Integer = &H1055

    Public Const SS_FAILED As Integer = &H2000
    Public Const SS_TCP_ERROR As Integer = &H2001
    Public Const SS_TCP_CANT_CONNECT As Integer = &H2002

    Public Const SS_SCSI_ERROR As Integer = &H5000

    Public Const SS_WIN32_ERROR As Integer = &H10000

    Public Const REQUEST_WRITE As Integer = &H0
    Public Const REQUEST_READ_EP3 As Integer = &H3
    Public Const REQUEST_READ_EP1 As Integer = &H1
    Public Const REQUEST_READ_1ST_EPIN As Integer = 1
    Public Const REQUEST_WRITE_1ST_EPOUT As Integer = 0
    Public Const REQUEST_READ_DATA_2ND_EPIN As Integer = 3


#End Region

    '////////////////////////////////////////////////////////////////////////////////////////////////////////////
    '// Open, Close a STLink and check presence if already open
    '////////////////////////////////////////////////////////////////////////////////////////////////////////////
    Public pDLL As IntPtr = IntPtr.Zero
    Public StlinkInstId As Int16 = NULL

    ''' <summary>
    ''' Device handle written by OpenDevice through its ByRef argument and then passed to every
    ''' SendCommand and CloseDevice call. It is reset to NOT_CONNECTED after each close.
    ''' </summary>
    Public nClientIDJ1939 As Integer = NOT_CONNECTED

    Public szTemp As String = ""
    Public tsDiffInSeconds As System.TimeSpan

    Public NullByteArray As Byte()
    ''' <summary>
    ''' Data buffer of the receive thread, re-sized to 2001 bytes each time the thread starts.
    ''' GetRxMsgCAN packs the data bytes of a batch into it back to back.
    ''' </summary>
    Public ucTxRxMessage As Byte()
    Public abAPIVer As Byte()
    Public abDLLVer As Byte()
    Public abFWVer As Byte()
    Public szAPIVer As String = ""
    Public szDLLVer As String = ""
    Public szFWVer As String = ""

    ''' <summary>
    ''' Set only after OpenDevice and GetDeviceInfo2 both succeed, and cleared on every close path.
    ''' Each bridge command returns BRG_NO_STLINK or STLINKIF_NO_STLINK while it is False.
    ''' </summary>
    Public m_bStlinkConnected As Boolean = False
    ''' <summary>
    ''' Only VID, PID and two hard-coded version bytes are filled, during connect. IsCanSupport
    ''' reads Major_Ver and Bridge_Ver from here.
    ''' </summary>
    Public m_Version As Stlk_VersionExtT


    <StructLayout(LayoutKind.Sequential, pack:=1)>
    Public Structure Stlk_VersionExtT
        Public Major_Ver As Byte
        Public Swim_Ver As Byte
        Public Jtag_Ver As Byte
        Public Msc_Ver As Byte
        Public Bridge_Ver As Byte
        Public Power_Ver As Byte
        Public Res1_Ver As Byte
        Public Res2_Ver As Byte
        Public VID As Integer
        Public PID As Integer
    End Structure


    ''' <summary>
    ''' msgRxColl and stColl are kept only when not Nothing. If msgRxColl is Nothing,
    ''' msgRxCollection stays Nothing and the receive thread exits on its first pass. A failed DLL
    ''' load leaves m_bApiDllLoaded False, so later scans raise nothing and connects return
    ''' CH_NOT_CONNECTED.
    ''' </summary>
    Public Sub New(ByRef msgRxColl As BlockingCollection(Of LongCanMsgLib.LongCANMsg), ByRef canIntClass As CANInterfaceClass,
                   Optional ByRef stColl As BlockingCollection(Of StatusClass) = Nothing)
        ' The handler is detached in _disconnectProbe with the same method reference, which is
        ' needed for RemoveHandler to match it.
        AddHandler RegisterCANProbes, AddressOf canIntClass.RegisterCANProbes
        mCanIntObj = canIntClass
        ' The bare file name is resolved by the LoadLibrary search order, so the DLL must sit
        ' where the process can find it.
        m_bApiDllLoaded = LoadDLLAndFunctions("STLinkUSBDriver.dll")
        probeTable = New Hashtable
        If Not IsNothing(msgRxColl) Then
            msgRxCollection = msgRxColl
        End If
        If Not IsNothing(stColl) Then
            msgStatusCollection = stColl
        End If
    End Sub

    ''' <summary>
    ''' Treats the bytes as a zero-terminated string: copying stops at the first 0 byte, and Chr
    ''' maps each earlier byte to a character. For {&amp;H41, &amp;H42, 0, &amp;H43} the result is
    ''' "AB". The same string is returned and written to szString.
    ''' </summary>
    Public Function ByteArrayToString(ByVal baArray As Byte(), ByRef szString As String) As String
        szString = ""
        Dim idx As Integer
        For idx = 0 To baArray.Length - 1
            If baArray(idx) = 0 Then
                Exit For
            End If
            szString = szString & Chr(baArray(idx))
        Next
        Return szString
    End Function

    Public Function StringToByteArray(ByVal szString As String, ByRef baArray As Byte()) As Byte()
        ' Encoding.ASCII writes '?' for characters outside 0 to 127. The new array replaces
        ' whatever baArray referenced.
        baArray = Encoding.ASCII.GetBytes(szString)
        Return baArray
    End Function

    Public Function ClearByteArray(ByRef baArray As Byte()) As Byte()
        ' Zeroes the whole array in place and returns the same reference. A Nothing argument
        ' throws.
        Array.Clear(baArray, 0, baArray.Length)
        Return baArray
    End Function


#Region "Setup library functions"
#Region "DLL Functions"
    ''' <summary>
    ''' The ANSI entry point, so the path is marshalled as an ANSI string.
    ''' </summary>
    Public Declare Function LoadLibrary Lib "kernel32.dll" Alias "LoadLibraryA" (ByVal DllPath As String) As IntPtr
    Public Declare Function FreeLibrary Lib "kernel32.dll" Alias "FreeLibrary" (ByVal Handle As IntPtr) As Integer

    ''' <summary>
    ''' Export names are matched exactly and case-sensitively, as given to GetProcAddress.
    ''' </summary>
    Public Declare Function GetProcAddress Lib "kernel32.dll" Alias "GetProcAddress" (ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr

#End Region

#Region "CDECL Function Declarations"

#Region "Constants and Structures"


    Public Enum STLink_EnumStlinkInterfaceT
        ''' <summary>
        ''' The numeric value is passed to the native calls. Only STLINK_BRIDGE is used in this
        ''' class.
        ''' </summary>
        STLINK_DBG_INTERFACE = 0
        STLINK_RW_INTERFACE = 1
        STLINK_TCP = 2
        STLINK_BRIDGE = 3
        '// Number of USB enumeration types. Must not exceed the max number of bits defined in CW_USB_XXX (48 in cwusb_usbxchgconst.h)
        '// Not STLink enum
        STLINK_NB_INTERFACES = 4
    End Enum

    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1)> _
    Public Structure STLink_DeviceInfo2T
        Public StLinkUsbId As UInt32                                   'UsbId of the stlink
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=32)> _
        Public EnumUniqueId As String                           ' < UniqueId of the stlink as indicated by the _enumeration_
        Public VendorId As UInt16                                      'VendorId of stlink
        Public ProductId As UInt16                                     ' < ProductId of stlink
        Public DeviceUsed As Byte                                      ' < stlink used state
    End Structure


    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1)> _
    Public Structure STLink_DeviceRequestT
        Public CDBLength As Byte                                    ' < length of CDB command (10 bytes for DFU10 and 6 byte for DFU01)
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=16)> _
        Public CDBByte As Byte()               ' < CDB command byte array (10 in DFU10)
        Public InputRequest As Byte                                 ' < is request a data input (1) or a data output (0)
        Public Buffer As IntPtr                 ' < input/output buffer
        Public BufferLength As UInt32            ' < size of input/output buffer
        Public SenseLength As Byte                                  ' < sense size of DFU request (0 or 14)
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=DEFAULT_SENSE_LEN)> _
        Public Sense As Byte()                 ' < specific CDB Sense (14 in DFU10)
    End Structure

    ''' <summary>
    ''' These delegates are built directly from raw export addresses, so argument types and order
    ''' must match the native functions exactly.
    ''' </summary>
    Public Delegate Function STLink_Reenumerate(deviceType As STLink_EnumStlinkInterfaceT,
                                                  bClearList As Boolean) As UInt32

    Public Delegate Function STLink_GetNbDevices(deviceType As STLink_EnumStlinkInterfaceT) As UInt32

    Public Delegate Function STLink_GetDeviceInfo2(deviceType As STLink_EnumStlinkInterfaceT,
                                               stLinkInstId As Integer,
                                               ByRef pDevInfo As STLink_DeviceInfo2T,
                                               devInfoSize As UInt32) As UInt32

    Public Delegate Function STLink_OpenDevice(deviceType As STLink_EnumStlinkInterfaceT,
                                                 StlinkInstId As UInt32, openExclusive As Boolean,
                                               ByRef hWnd2 As Integer) As UInt32

    Public Delegate Function STLink_CloseDevice(ByVal hWnd As Integer) As UInt32

    Public Delegate Function STLink_SendCommand(ByVal hWnd As Integer,
                                                  ByRef pDevReq As STLink_DeviceRequestT,
                                                  ByVal UsbTimeoutMs As Integer) As UInt32


    ''' <summary>
    ''' Raw export addresses filled by LoadDLLAndFunctions. They are turned into the typed delegates
    ''' below only when all six are found.
    ''' </summary>
    Public fpSTLink_Reenumerate As IntPtr
    Public fpSTLink_GetNbDevices As IntPtr
    Public fpSTLink_GetDeviceInfo2 As IntPtr
    Public fpSTLink_OpenDevice As IntPtr
    Public fpSTLink_CloseDevice As IntPtr
    Public fpSTLink_SendCommand As IntPtr


    Public pSTLink_Reenumerate As STLink_Reenumerate
    Public pSTLink_GetNbDevices As STLink_GetNbDevices
    Public pSTLink_GetDeviceInfo2 As STLink_GetDeviceInfo2
    Public pSTLink_OpenDevice As STLink_OpenDevice
    Public pSTLink_CloseDevice As STLink_CloseDevice
    Public pSTLink_SendCommand As STLink_SendCommand




    ''' <summary>
    ''' Returns False if the DLL cannot be loaded or if any of the six exports is missing. Delegates
    ''' are created only when every address is non-zero, so on failure they keep their earlier
    ''' values, which are Nothing for a new instance.
    ''' </summary>
    Public Function LoadDLLAndFunctions(ByVal szDLLToLoad As String) As Boolean

        Dim bFailure As Boolean = False

        pDLL = LoadLibrary(szDLLToLoad)

        If (pDLL = IntPtr.Zero) Then
            Return False
        End If

        ' Cleared first so the checks below see zero for any export that GetProcAddress cannot
        ' find.
        fpSTLink_Reenumerate = IntPtr.Zero
        fpSTLink_GetNbDevices = IntPtr.Zero
        fpSTLink_GetDeviceInfo2 = IntPtr.Zero
        fpSTLink_OpenDevice = IntPtr.Zero
        fpSTLink_CloseDevice = IntPtr.Zero
        fpSTLink_SendCommand = IntPtr.Zero

        ''// Retrieve the address of the function(s) for use later
        fpSTLink_Reenumerate = GetProcAddress(pDLL, "STLink_Reenumerate")
        fpSTLink_GetNbDevices = GetProcAddress(pDLL, "STLink_GetNbDevices")
        fpSTLink_GetDeviceInfo2 = GetProcAddress(pDLL, "STLink_GetDeviceInfo2")
        fpSTLink_OpenDevice = GetProcAddress(pDLL, "STLink_OpenDevice")
        fpSTLink_CloseDevice = GetProcAddress(pDLL, "STLink_CloseDevice")
        fpSTLink_SendCommand = GetProcAddress(pDLL, "STLink_SendCommand")


        If (fpSTLink_Reenumerate = IntPtr.Zero) Then
            bFailure = True
        End If


        ''// Check that we got ALL function pointers
        If (fpSTLink_Reenumerate = IntPtr.Zero) Then
            bFailure = True
        End If

        If (fpSTLink_GetNbDevices = IntPtr.Zero) Then
            bFailure = True
        End If

        If (fpSTLink_GetDeviceInfo2 = IntPtr.Zero) Then
            bFailure = True
        End If

        If (fpSTLink_OpenDevice = IntPtr.Zero) Then
            bFailure = True
        End If

        If (fpSTLink_CloseDevice = IntPtr.Zero) Then
            bFailure = True
        End If
        If (fpSTLink_SendCommand = IntPtr.Zero) Then
            bFailure = True
        End If

        ' One missing export is enough to fail the whole load.
        If (bFailure = True) Then
            Return False
        End If


        ''// Cast each function pointer to its correct function signature
        pSTLink_Reenumerate = Marshal.GetDelegateForFunctionPointer(fpSTLink_Reenumerate, GetType(STLink_Reenumerate))
        pSTLink_GetNbDevices = Marshal.GetDelegateForFunctionPointer(fpSTLink_GetNbDevices, GetType(STLink_GetNbDevices))
        pSTLink_GetDeviceInfo2 = Marshal.GetDelegateForFunctionPointer(fpSTLink_GetDeviceInfo2, GetType(STLink_GetDeviceInfo2))
        pSTLink_OpenDevice = Marshal.GetDelegateForFunctionPointer(fpSTLink_OpenDevice, GetType(STLink_OpenDevice))
        pSTLink_CloseDevice = Marshal.GetDelegateForFunctionPointer(fpSTLink_CloseDevice, GetType(STLink_CloseDevice))
        pSTLink_SendCommand = Marshal.GetDelegateForFunctionPointer(fpSTLink_SendCommand, GetType(STLink_SendCommand))

        Return True

    End Function

    ''' <summary>
    ''' After this call the delegates are Nothing, so any STLink call throws; m_bApiDllLoaded is
    ''' cleared with them, so a later scan does not call them.
    ''' </summary>
    Public Function FreeLibraryAndFunctions() As Boolean

        FreeLibrary(pDLL)
        pDLL = IntPtr.Zero
        m_bApiDllLoaded = False

        pSTLink_Reenumerate = Nothing
        pSTLink_GetNbDevices = Nothing
        pSTLink_GetDeviceInfo2 = Nothing
        pSTLink_OpenDevice = Nothing
        pSTLink_CloseDevice = Nothing
        pSTLink_SendCommand = Nothing

        Return True

    End Function

#End Region
#End Region
#End Region
    ''' <summary>
    ''' Scan entry point called through the base class. It discards the status from
    ''' RegisterSTLINKCANProbes.
    ''' </summary>
    Public Overrides Sub _checkForCANProbes()
        RegisterSTLINKCANProbes()
    End Sub

    ''' <summary>
    ''' Registers at most one probe, "instance 1, channel 0", when one or more bridges are present,
    ''' whatever their count. Any failure status (DLL error, no device, exception) frees the DLL, so
    ''' m_bApiDllLoaded becomes False and later scans and connects on this instance return without
    ''' touching a device.
    ''' </summary>
    Private Function RegisterSTLINKCANProbes() As STLinkIf_StatusT

        Dim numOfFoundDevices As Integer = 0
        Dim myStatus As STLinkIf_StatusT = STLinkIf_StatusT.STLINKIF_NO_ERR

        If (m_bApiDllLoaded) Then
            ' bClearList False asks the driver to re-enumerate bridge devices without clearing its
            ' list first.
            Dim nRet As Integer = pSTLink_Reenumerate(STLink_EnumStlinkInterfaceT.STLINK_BRIDGE, False)

            If (nRet = SS_BAD_PARAMETER) Then
                myStatus = STLinkIf_StatusT.STLINKIF_DLL_ERR

            Else
                Dim nb_of_stlink_for_mode As Integer = pSTLink_GetNbDevices(STLink_EnumStlinkInterfaceT.STLINK_BRIDGE)      ' 0 if FAILED

                ' A failed count also returns 0, so a count failure and an empty bus both end up
                ' here.
                If (nb_of_stlink_for_mode = 0) Then
                    Console.WriteLine("No STLink device with ""STLINK_BRIDGE"" interface detected on the USB")
                    myStatus = STLinkIf_StatusT.STLINKIF_NO_STLINK

                Else

                    Try

#Region "Get info on all connected STLink"
                        Dim probeInfo As InterfaceInfoStruct = Nothing

                        probeInfo.serialNum = "STLINK "
                        probeInfo.localHandle = "STLINK_VSET_HW"
                        probeInfo.deviceInstance = "1"
                        probeInfo.interfaceType = InterfaceTypeEnum.STLINK_VSET_CAN_INTERFACE
                        probeInfo.isPhysicalHardware = True
                        ' Registered as not connected; _connectToCANprobe changes the connection
                        ' state.
                        probeInfo.connected = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
                        probeInfo.numOfChannels = 1
                        Dim ptKey As String

                        ' numOfChannels is 1, so this runs once with cIdx 0.
                        For cIdx As Integer = 0 To probeInfo.numOfChannels - 1
                            probeInfo.myChannel = cIdx

                            ' Builds "<type value>:1.0". The receive thread rebuilds the same
                            ' string as its Name to look itself up, so both must use the same
                            ' format.
                            ptKey = CStr(probeInfo.interfaceType) & ":" & probeInfo.deviceInstance & "." & CStr(cIdx)
                            ' An existing entry is kept, so a repeated scan does not wipe the
                            ' appHandle stored by an earlier connect.
                            If probeTable.ContainsKey(ptKey) Then
                            Else
                                Dim ptValue As ProbeTableValue = Nothing
                                ptValue.usbCANInstance = 1
                                ptValue.appHandle = Nothing
                                probeTable.Add(ptKey, ptValue)
                            End If

                            ' Raised on every successful scan, even for a key already in the
                            ' table, so the handler sees the same probe again on each scan.
                            RaiseEvent RegisterCANProbes(probeInfo)
                        Next

                        numOfFoundDevices = numOfFoundDevices + 1
#End Region

                    Catch ex As Exception
                        myStatus = STLinkIf_StatusT.STLINKIF_GET_INFO_ERR
                    End Try
                End If
            End If

        End If

        ' Any failure status frees the DLL here. nClientIDJ1939 is normally still NOT_CONNECTED at
        ' this point, and that is the value printed.
        If (myStatus <> STLinkIf_StatusT.STLINKIF_NO_ERR) Then
            Console.WriteLine("FAILURE - STLink_Reenumerate (USB) to DeviceID [{0}]", nClientIDJ1939)
            FreeLibraryAndFunctions()
        End If
        Return (myStatus)
    End Function

    ''' <summary>
    ''' myHandle must be a probeTable key of the form "type:instance.channel", or the method returns
    ''' CH_NOT_CONNECTED without touching the device. The numeric value of baud indexes {125000,
    ''' 250000, 500000, 1000000}, so a value of 1 asks for 250000 bit/s. Open, info, bit timing,
    ''' reception start and filter setup run in that order, and each step runs only if the previous
    ''' one succeeded.
    ''' </summary>
    Public Overrides Function _connectToCANprobe(ByVal myHandle As Object, Optional ByVal lAppHandle As Object = Nothing, Optional ByVal baud As BaudRateEnum = BaudRateEnum._250kbps) As ChannelConnectionStatusEnum
        Dim tmpVal As String = ""
        Dim calStatus As Brg_StatusT
        Dim nRet As Integer

        Dim result As ChannelConnectionStatusEnum = ChannelConnectionStatusEnum.CH_NOT_CONNECTED

        If (probeTable.ContainsKey(myHandle)) Then
            Dim x As Object = probeTable.Item(myHandle)
            Dim pt As ProbeTableValue

            ' ProbeTableValue is a Structure, so pt is a copy of the boxed value. Changes reach
            ' the table only through the write-back after appHandle is set.
            If x Is Nothing Then
                pt = New ProbeTableValue()
            Else
                pt = x
            End If

            ' For "K:1.0", Split(":")(1) gives "1.0", which yields instance 1 and channel 0. The
            ' string-to-number conversions throw on a malformed key, and the Catch below turns
            ' that into CH_NOT_CONNECTED.
            Dim myInstance As Long = myHandle.Split(":")(1).Split(".")(0)
            Dim myChannel As Byte = myHandle.Split(":")(1).Split(".")(1)
            tmpVal = ""
            Try
                If m_bApiDllLoaded Then
                    ' Only channel 0 opens the device. For any other channel nRet keeps its
                    ' initial 0, which differs from SS_OK, so control goes to the failure branch
                    ' that closes the device and frees the DLL.
                    If (myChannel = 0) Then

                        ' Opens bridge instance 0 exclusively and stores the returned handle in
                        ' nClientIDJ1939.
                        nRet = pSTLink_OpenDevice(STLink_EnumStlinkInterfaceT.STLINK_BRIDGE, NULL, True, nClientIDJ1939)

                    Else

                    End If

                    ' Get information about the opened STLink
                    If (nRet = SS_OK) Then
                        Dim devInfo As New STLink_DeviceInfo2T
                        ' 41 bytes, the packed size of STLink_DeviceInfo2T.
                        Dim devInfoSize As Integer = 32 + 9
                        '// ----

                        nRet = pSTLink_GetDeviceInfo2(STLink_EnumStlinkInterfaceT.STLINK_BRIDGE, NULL, devInfo, devInfoSize)

                        ' nRet now holds the GetDeviceInfo2 result, so a failed info query sends
                        ' this connect into the failure branch even though the device opened.
                        Console.WriteLine("Device unique ID: " + devInfo.EnumUniqueId)
                        Console.WriteLine("Device product ID: " + Hex(devInfo.ProductId))
                        Console.WriteLine("Device vendor ID: " + Hex(devInfo.VendorId))
                        Console.WriteLine("Device in use: " & devInfo.DeviceUsed)

                        m_Version.VID = CInt(devInfo.VendorId)
                        m_Version.PID = CInt(devInfo.ProductId)
                        ' These fixed values make IsCanSupport pass, because Major_Ver 4 is not 3.
                        m_Version.Major_Ver = 4
                        m_Version.Bridge_Ver = 3

                    End If

                    '// ----
                    If (nRet = SS_OK) Then
                        ' Set before any bridge command, because InitCAN, GetClk and the other
                        ' commands refuse to send while it is False.
                        m_bStlinkConnected = True

                        ' The baud argument gives the bitrate; 1 Mbit/s has no bit timing here and fails.
                        calStatus = InitializeBridgeCANBaud(nClientIDJ1939, {125000, 250000, 500000, 1000000}(baud))

                        ' Stored now so the receive thread, which copies the table entry when it
                        ' starts, tags each frame with this handle.
                        pt.appHandle = lAppHandle
                        probeTable.Item(myHandle) = pt
                        Console.WriteLine("SUCCESS - STLINK_OpenDevice( 0 ) exclusive with device handle [{0}]",
                                          Hex(nClientIDJ1939))

                        '// ----
                        If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
                            ' Reception starts only if bit timing was accepted; a failure at
                            ' either step leaves calStatus non-zero, so the filter and the receive
                            ' thread are skipped.
                            calStatus = StartMsgReceptionCAN()
                        End If
                        If (calStatus <> Brg_StatusT.BRG_NO_ERR) Then
                            Console.WriteLine("STLINK VSET CAN StartMsgReceptionCAN failed.")
                        End If
                        '// ----
                        Dim ifConf As Brg_CanFilterConfT = Nothing
                        ' Bank 0 in 32-bit mask mode: Id(0) is formatted as extended ID 0, giving
                        ' the bytes 04 00 00 00, and Mask(0) as standard ID 0, giving 00 00 00 00.
                        ' With the mask all zero, no ID bit is compared, which is why the success
                        ' message reports no filtering.
                        Dim FCnt As Integer

                        '/* Filter bank null */
                        ifConf.Id = New Brg_FilterBitsT(3) {}

                        ''// Set default values as enums are not initialized with zero
                        ifConf.Mask = New Brg_FilterBitsT(1) {}


                        ' Id has four entries and Mask has two because the 16-bit paths of
                        ' InitFilterCAN read up to Id(3) and Mask(1). The 32-bit path used here
                        ' reads only Id(0) and Mask(0).
                        ifConf.Id(0) = New Brg_FilterBitsT
                        ifConf.Id(1) = New Brg_FilterBitsT
                        ifConf.Id(2) = New Brg_FilterBitsT
                        ifConf.Id(3) = New Brg_FilterBitsT

                        ifConf.Mask(0) = New Brg_FilterBitsT
                        ifConf.Mask(1) = New Brg_FilterBitsT

                        ' FIFO0 leaves option bit 8 clear. Together with 32-bit scale (2), enabled
                        ' (4) and mask mode (0), the option byte sent is 6.
                        ifConf.AssignedFifo = Brg_CanRxFifoT.CAN_MSG_RX_FIFO0
                        ifConf.bIsFilterEn = True
                        ifConf.FilterBankNb = 0
                        ifConf.FilterMode = Brg_CanFilterModeT.CAN_FILTER_ID_MASK      ' any mode (this value is not used in this bank config)
                        ifConf.FilterScale = Brg_CanFilterScaleT.CAN_FILTER_32BIT

                        For FCnt = 0 To 3
                            ifConf.Id(FCnt).ID = 0
                            ifConf.Id(FCnt).IDE = Brg_CanMsgIdT.CAN_ID_EXTENDED
                            ifConf.Id(FCnt).RTR = Brg_CanMsgRtrT.CAN_DATA_FRAME
                        Next

                        For FCnt = 0 To 1
                            ifConf.Mask(FCnt).ID = 0
                            ifConf.Mask(FCnt).IDE = Brg_CanMsgIdT.CAN_ID_STANDARD
                            ifConf.Mask(FCnt).RTR = Brg_CanMsgRtrT.CAN_DATA_FRAME
                        Next
                        ' The filter is only sent if reception started, and the receive thread
                        ' only starts once the filter is accepted. On any failure the result stays
                        ' CH_NOT_CONNECTED and the device is closed again.
                        If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
                            '// ----
                            calStatus = InitFilterCAN(ifConf)

                            If (calStatus <> Brg_StatusT.BRG_NO_ERR) Then
                                Console.WriteLine("FAIL: STLINK_VSET_CAN filter setup init failed.")
                            Else
                                result = ChannelConnectionStatusEnum.CH_CONNECTED
                                Console.WriteLine("SUCCESS: STLINK VSET All CAN messages, no filtering")

                                ' The Name must be set before Start, because ReceiveThreadFunc
                                ' reads rxThread.Name to find its probeTable key. It matches
                                ' myHandle only while instance and channel format back to the same
                                ' text.
                                rxThread = New Thread(AddressOf ReceiveThreadFunc)

                                rxThread.Name = ((InterfaceTypeEnum.STLINK_VSET_CAN_INTERFACE) & ":" & (myInstance) & "." & (myChannel))
                                rxThread.Start()
                            End If
                        End If
                        ' Closes the device when bit timing, reception start or filter setup
                        ' failed, but keeps the DLL loaded, so a later connect can retry.
                        If (result <> ChannelConnectionStatusEnum.CH_CONNECTED) Then
                            pSTLink_CloseDevice(nClientIDJ1939)
                            nClientIDJ1939 = NOT_CONNECTED
                            m_bStlinkConnected = False
                        End If
                    Else

                        ' Reached when open or info failed. The DLL is also freed here, so this
                        ' instance cannot connect again until it is rebuilt.
                        Console.WriteLine("FAIL: STLink_Reenumerate( J1939 ) to DeviceID [{0}]", nClientIDJ1939.ToString)
                        pSTLink_CloseDevice(nClientIDJ1939)
                        m_bStlinkConnected = False
                        FreeLibraryAndFunctions()

                        result = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
                    End If

                Else
                    Console.WriteLine()
                    result = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
                End If
            Catch ex As Exception
                ' An exception at any step gets the same cleanup as an open failure, including
                ' freeing the DLL.
                Console.WriteLine("Failed with error " & ex.Message)
                pSTLink_CloseDevice(nClientIDJ1939)
                m_bStlinkConnected = False
                FreeLibraryAndFunctions()

                result = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
            End Try
        End If

        Return (result)
    End Function

#Region "Initialization"

    '/*---------------------------------------------------------------------------- */
    '/* To initialize CAN on STM32 bridge */
    Public Function InitializeBridgeCANBaud(ByRef m_pBrg As Integer, ByVal reqBaudrate As Integer) As Brg_StatusT
        ''// ----
        Dim calStatus As Brg_StatusT = Brg_StatusT.BRG_NO_ERR
        ' Chooses bit timing by rate, computes the prescaler from the bridge clock, and calls
        ' InitCAN only when that prescaler hits the rate exactly. The three listed rates all use 1
        ' + 2 + 7 + 6 = 16 quanta. Any other rate, 1000000 included, leaves BitTimeConf zero, so
        ' GetCANbaudratePrescal returns BRG_PARAM_ERR, which none of the branches below logs.
        Dim pInitParams As New Brg_CanInitT
        Dim pScaler As Integer

        Dim pFinalBaudrate As Integer = 0

        Select Case (reqBaudrate)

            Case 125000
                pInitParams.BitTimeConf.PropSegInTq = 2
                pInitParams.BitTimeConf.PhaseSeg1InTq = 7
                pInitParams.BitTimeConf.PhaseSeg2InTq = 6
                pInitParams.BitTimeConf.SjwInTq = 3

            Case 250000
                pInitParams.BitTimeConf.PropSegInTq = 2
                pInitParams.BitTimeConf.PhaseSeg1InTq = 7
                pInitParams.BitTimeConf.PhaseSeg2InTq = 6
                pInitParams.BitTimeConf.SjwInTq = 3

            Case 500000
                pInitParams.BitTimeConf.PropSegInTq = 2
                pInitParams.BitTimeConf.PhaseSeg1InTq = 7
                pInitParams.BitTimeConf.PhaseSeg2InTq = 6
                pInitParams.BitTimeConf.SjwInTq = 3

            Case Else

        End Select

        ' BRG_COM_FREQ_MODIFIED only logs the achieved rate and skips InitCAN. The status returned
        ' is then not BRG_NO_ERR, so the connect goes no further.
        calStatus = GetCANbaudratePrescal(pInitParams.BitTimeConf, reqBaudrate, pScaler, pFinalBaudrate)
        If (calStatus = Brg_StatusT.BRG_COM_FREQ_MODIFIED) Then
            Console.WriteLine("WARNING Bridge CAN init baudrate requested {0} bps but applied {1} bps",
                                reqBaudrate,
                                pFinalBaudrate)
        ElseIf (calStatus = Brg_StatusT.BRG_COM_FREQ_NOT_SUPPORTED) Then
            Console.WriteLine(
                "ERROR Bridge CAN init baudrate {0} bps not possible (invalid prescaler: {1}) change Bit Time or baudrate settings.",
                    reqBaudrate, pScaler)
        ElseIf (calStatus = Brg_StatusT.BRG_NO_ERR) Then
            ' All optional controller behaviours are left off; the 0 assignments convert to False.
            pInitParams.Prescaler = pScaler
            pInitParams.Mode = Brg_CanModeT.CAN_MODE_NORMAL
            pInitParams.bIsTxfpEn = 0
            pInitParams.bIsRflmEn = 0
            pInitParams.bIsNartEn = 0
            pInitParams.bIsAwumEn = 0
            pInitParams.bIsAbomEn = 0


            calStatus = InitCAN(pInitParams, Brg_InitTypeT.BRG_INIT_FULL)

        End If

        Return (calStatus)
    End Function


    <StructLayout(LayoutKind.Sequential, pack:=1)>
    Public Structure Brg_CanInitT
        Public BitTimeConf As Brg_CanBitTimeConfT
        Public Mode As Brg_CanModeT
        Public Prescaler As Integer
        Public bIsAbomEn As Boolean
        Public bIsAwumEn As Boolean
        Public bIsNartEn As Boolean
        Public bIsRflmEn As Boolean
        Public bIsTxfpEn As Boolean
    End Structure

    ''' <summary>
    ''' Checks ranges first: 1 to 8 for each segment, 1 to 4 for SJW and 1 to 1024 for the
    ''' prescaler. Segment lengths are sent minus one. For seg1 7 and prop 2, byte 3 is (6 And 7) Or
    ''' (1 &lt;&lt; 3) = 14. For seg2 6 and SJW 3, byte 4 is 5 Or (2 &lt;&lt; 3) = 21. A prescaler
    ''' of 300 becomes bytes 6 and 7 = 44 and 1.
    ''' </summary>
    Private Function InitCAN(pInitParams As Brg_CanInitT, InitType As Brg_InitTypeT) As Brg_StatusT
        Dim calStatus As Brg_StatusT
        ''// ----
        Dim rp As Integer
        Dim tBytes(4) As Byte

        If Not m_bStlinkConnected Then
            Return (Brg_StatusT.BRG_NO_STLINK)
        End If
        Dim bitTiming As Brg_CanBitTimeConfT
        Dim devRequest As STLink_DeviceRequestT

        If IsNothing(pInitParams) Then
            Return (Brg_StatusT.BRG_PARAM_ERR)
        End If
        ''// ----
        bitTiming = pInitParams.BitTimeConf
        If bitTiming.PropSegInTq < 1 Or bitTiming.PropSegInTq > 8 Or
        bitTiming.PhaseSeg1InTq < 1 Or bitTiming.PhaseSeg1InTq > 8 Or
        bitTiming.PhaseSeg2InTq < 1 Or bitTiming.PhaseSeg2InTq > 8 Or
        bitTiming.SjwInTq < 1 Or bitTiming.SjwInTq > 4 Then
            Return (Brg_StatusT.BRG_PARAM_ERR)

        End If
        ''// ----
        If pInitParams.Prescaler < 1 Or pInitParams.Prescaler > 1024 Then
            Return (Brg_StatusT.BRG_PARAM_ERR)
        End If

        Dim opt As Byte

        calStatus = Brg_StatusT.BRG_NO_ERR
        devRequest = New STLink_DeviceRequestT
        devRequest.CDBByte = Array.CreateInstance(GetType(Byte), STLINK_CMD_SIZE_16)
        devRequest.Sense = Array.CreateInstance(GetType(Byte), DEFAULT_SENSE_LEN)
        devRequest.CDBLength = STLINK_CMD_SIZE_16   ' length of CDB command (10 bytes for DFU10 and 6 byte for DFU01)
        devRequest.CDBByte(0) = STLINK_BRIDGE_COMMAND
        devRequest.CDBByte(1) = STLINK_BRIDGE_INIT_CAN

        devRequest.CDBByte(2) = pInitParams.Mode
        devRequest.CDBByte(3) = ((((bitTiming.PhaseSeg1InTq - 1) And 7)) Or
        ((((bitTiming.PropSegInTq - 1) << 3) And 56)))
        devRequest.CDBByte(4) = (((bitTiming.PhaseSeg2InTq - 1) And 7) Or
        (((bitTiming.SjwInTq - 1) << 3) And 24))
        ' Option bits: 2 auto bus-off, 4 auto wake-up, 8 no auto-retransmit, &H10 receive FIFO
        ' locked, &H20 transmit FIFO priority, as the field names give them. All are 0 in the
        ' connect path.
        opt = 0
        If (pInitParams.bIsAbomEn) Then
            opt = opt Or &H2
        End If
        If (pInitParams.bIsAwumEn) Then
            opt = opt Or &H4
        End If
        If (pInitParams.bIsNartEn) Then
            opt = opt Or &H8
        End If
        If (pInitParams.bIsRflmEn) Then
            opt = opt Or &H10
        End If
        If (pInitParams.bIsTxfpEn) Then
            opt = opt Or &H20
        End If
        devRequest.CDBByte(5) = opt
        devRequest.CDBByte(6) = (pInitParams.Prescaler And 255)
        devRequest.CDBByte(7) = ((pInitParams.Prescaler >> 8) And 255)
        devRequest.CDBByte(8) = InitType
        devRequest.InputRequest = 1              ' is request a data input (1) or a data output (0)
        ' 12-byte reply; only byte 0, the bridge status, is read from it.
        devRequest.Buffer = Marshal.AllocHGlobal(12)   ' Call to unmanaged DLL, need to use unmanaged memory
        devRequest.BufferLength = 12             ' size of input/output buffer
        devRequest.SenseLength = DEFAULT_SENSE_LEN   ' sense size of DFU request (0 or 14)
        ' Only a USB transfer failure comes back from this call. The device's own status is read
        ' from reply byte 0 and checked next.
        calStatus = SendRequestAndAnalyzeStatus(devRequest, rp, 100)
        rp = Runtime.InteropServices.Marshal.ReadByte(devRequest.Buffer, 0)   ' copy to managed mem. from unmanaged DLL
        ' The reply status is analysed only when the transfer succeeded, so a USB error is not
        ' overwritten.
        If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
            calStatus = AnalyzeStatus(rp)
        End If
        Marshal.FreeHGlobal(devRequest.Buffer)     ' free unmanaged memory
        Return (calStatus)
    End Function

#End Region

#Region "Filter and Message Receive Functions"

    ''' <summary>
    ''' Results are ORed into pOutConf, so the caller's four bytes must start at zero. Layout: byte
    ''' 0 holds bit 1 RTR, bit 2 IDE and ID bits 11-15 in bits 3-7; byte 1 holds ID bits 16-23; byte
    ''' 2 holds ID bits 24-28 low and ID bits 0-2 high; byte 3 holds ID bits 3-10. Standard ID 0x123
    ''' gives 00 00 60 24. An out-of-range ID is still formatted, but BRG_PARAM_ERR is returned.
    ''' </summary>
    Public Function FormatFilter32bitCAN(pInConf As Brg_FilterBitsT, ByRef pOutConf As Byte()) As Brg_StatusT


        Dim calStatus As Brg_StatusT
        ''// ----

        calStatus = Brg_StatusT.BRG_NO_ERR
        If (pInConf.RTR = Brg_CanMsgRtrT.CAN_REMOTE_FRAME) Then
            pOutConf(0) = pOutConf(0) Or 2
        End If
        If (pInConf.IDE = Brg_CanMsgIdT.CAN_ID_EXTENDED) Then
            pOutConf(0) = pOutConf(0) Or 4
            If (pInConf.ID > &H1FFFFFFF) Then
                calStatus = Brg_StatusT.BRG_PARAM_ERR
            End If
        Else

            If (pInConf.ID > &H7FF) Then
                calStatus = Brg_StatusT.BRG_PARAM_ERR
            End If
        End If
        pOutConf(0) = (pOutConf(0) Or (((pInConf.ID >> 11) << 3) And 248))
        pOutConf(1) = (pOutConf(1) Or (((pInConf.ID >> 16) And 255)))
        pOutConf(2) = (pOutConf(2) Or (((pInConf.ID >> 24) And 31)))
        pOutConf(2) = (pOutConf(2) Or (((pInConf.ID << 5) And &HE0)))
        pOutConf(3) = (pOutConf(3) Or (((pInConf.ID >> 3) And 255)))
        Return (calStatus)

    End Function

    ''' <summary>
    ''' Writes only bytes 0 and 1, ORed into their current values. Byte 0 holds bit 4 RTR, bit 3
    ''' IDE, ID bits 26-28 in bits 0-2 and ID bits 0-2 in bits 5-7; byte 1 holds ID bits 3-10.
    ''' Standard ID 0x123 gives 60 24.
    ''' </summary>
    Public Function FormatFilter16bitCAN(pInConf As Brg_FilterBitsT, ByRef pOutConf As Byte()) As Brg_StatusT
        Dim calStatus As Brg_StatusT
        ''// ----
        '/* Format one 16 bit filter */
        calStatus = Brg_StatusT.BRG_NO_ERR
        If (pInConf.RTR = Brg_CanMsgRtrT.CAN_REMOTE_FRAME) Then
            pOutConf(0) = pOutConf(0) Or &H10

        End If
        If (pInConf.IDE = Brg_CanMsgIdT.CAN_ID_EXTENDED) Then
            pOutConf(0) = pOutConf(0) Or &H8
            If (pInConf.ID > &H1FFFFFFF) Then
                calStatus = Brg_StatusT.BRG_PARAM_ERR
            End If
        Else

            If (pInConf.ID > &H7FF) Then
                calStatus = Brg_StatusT.BRG_PARAM_ERR
            End If
        End If
        pOutConf(0) = (pOutConf(0) Or (((pInConf.ID >> 26) And 7)))
        pOutConf(0) = (pOutConf(0) Or (((pInConf.ID << 5) And &HE0)))
        pOutConf(1) = (pOutConf(1) Or (((pInConf.ID >> 3) And 255)))
        Return (calStatus)
    End Function

    ''' <summary>
    ''' Builds the option byte and two 4-byte filter words, then sends them with the bank number,
    ''' which must be 0 to 13. In 32-bit scale the first word is Id(0) and the second is Mask(0) or
    ''' Id(1). In 16-bit scale each word holds two half-words: mask mode packs Id(1), Id(0) and then
    ''' Mask(1), Mask(0); list mode packs Id(1), Id(0) and then Id(3), Id(2). Formatting stops at
    ''' the first out-of-range ID.
    ''' </summary>
    Public Function InitFilterCAN(pInitParams As Brg_CanFilterConfT) As Brg_StatusT
        Dim calStatus As Brg_StatusT
        Dim rp As Integer
        Dim bOption As Byte = 0
        Dim itf(3) As Byte   ' IDx, IDx, MSKx, and MSKx (x = 1 or 2)
        Dim ito(3) As Byte
        Dim msk(1) As Byte
        Dim mso(1) As Byte

        If Not m_bStlinkConnected Then
            Return (Brg_StatusT.BRG_NO_STLINK)
        End If

        If IsNothing(pInitParams) Then
            Return (Brg_StatusT.BRG_PARAM_ERR)
        End If
        '// ----
        If (pInitParams.FilterBankNb > 13) Then
            Return (Brg_StatusT.BRG_PARAM_ERR)
        End If
        If (pInitParams.FilterMode = Brg_CanFilterModeT.CAN_FILTER_ID_LIST) Then
            bOption = (bOption Or 1)
        End If
        If (pInitParams.FilterScale = Brg_CanFilterScaleT.CAN_FILTER_32BIT) Then
            bOption = (bOption Or 2)
        End If
        If (pInitParams.bIsFilterEn) Then
            bOption = (bOption Or 4)
        End If
        If (pInitParams.AssignedFifo = Brg_CanRxFifoT.CAN_MSG_RX_FIFO1) Then
            bOption = (bOption Or 8)
        End If
        If (pInitParams.FilterScale = Brg_CanFilterScaleT.CAN_FILTER_32BIT) Then
            calStatus = FormatFilter32bitCAN(pInitParams.Id(0), itf)
            If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
                If (pInitParams.FilterMode = Brg_CanFilterModeT.CAN_FILTER_ID_MASK) Then
                    calStatus = FormatFilter32bitCAN(pInitParams.Mask(0), ito)
                Else
                    calStatus = FormatFilter32bitCAN(pInitParams.Id(1), ito)
                End If
            End If
        Else
            ' FormatFilter16bitCAN fills only the first two bytes, so each first half-word is
            ' formatted into a scratch array and copied to bytes 2 and 3. The following call then
            ' fills bytes 0 and 1 directly.
            calStatus = FormatFilter16bitCAN(pInitParams.Id(0), msk)
            itf(2) = msk(0)
            itf(3) = msk(1)
            If (pInitParams.FilterMode = Brg_CanFilterModeT.CAN_FILTER_ID_MASK) Then
                If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
                    calStatus = FormatFilter16bitCAN(pInitParams.Mask(0), mso)
                    ito(2) = mso(0)
                    ito(3) = mso(1)
                End If
                If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
                    calStatus = FormatFilter16bitCAN(pInitParams.Id(1), itf)

                End If
                If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
                    calStatus = FormatFilter16bitCAN(pInitParams.Mask(1), ito)
                End If

            Else
                If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
                    calStatus = FormatFilter16bitCAN(pInitParams.Id(1), itf)
                End If
                If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
                    calStatus = FormatFilter16bitCAN(pInitParams.Id(2), mso)
                    ito(2) = mso(0)
                    ito(3) = mso(1)

                End If
                If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
                    calStatus = FormatFilter16bitCAN(pInitParams.Id(3), ito)

                End If

            End If
        End If
        ' A formatting error is returned before anything is sent.
        If (calStatus <> Brg_StatusT.BRG_NO_ERR) Then
            Return (calStatus)
        End If

        '// ----
        Dim devRequest As New STLink_DeviceRequestT

        devRequest.CDBByte = Array.CreateInstance(GetType(Byte), STLINK_CMD_SIZE_16)
        devRequest.Sense = Array.CreateInstance(GetType(Byte), DEFAULT_SENSE_LEN)
        devRequest.CDBLength = STLINK_CMD_SIZE_16  ' length of CDB command (10 bytes for DFU10 and 6 byte for DFU01)
        devRequest.CDBByte(0) = STLINK_BRIDGE_COMMAND
        devRequest.CDBByte(1) = STLINK_BRIDGE_INIT_FILTER_CAN
        devRequest.CDBByte(2) = bOption
        devRequest.CDBByte(3) = itf(0)
        devRequest.CDBByte(4) = itf(1)
        devRequest.CDBByte(5) = itf(2)
        devRequest.CDBByte(6) = itf(3)
        devRequest.CDBByte(7) = ito(0)
        devRequest.CDBByte(8) = ito(1)
        devRequest.CDBByte(9) = ito(2)
        devRequest.CDBByte(10) = ito(3)

        devRequest.CDBByte(11) = pInitParams.FilterBankNb
        devRequest.InputRequest = 1              ' is request a data input (1) or a data output (0)
        devRequest.Buffer = Marshal.AllocHGlobal(2)   ' Call to unmanaged DLL, need to use unmanaged memory
        devRequest.BufferLength = 2              ' size of input/output buffer
        devRequest.SenseLength = DEFAULT_SENSE_LEN   ' sense size of DFU request (0 or 14)
        ' The returned status reflects only the USB transfer. AnalyzeStatus(rp) below has the
        ' console message as its only effect.
        calStatus = SendRequestAndAnalyzeStatus(devRequest, rp, 100)
        rp = Runtime.InteropServices.Marshal.ReadByte(devRequest.Buffer, 0)   ' copy to managed mem. from unmanaged DLL

        AnalyzeStatus(rp)
        Marshal.FreeHGlobal(devRequest.Buffer)     ' free unmanaged memory
        Return (calStatus)
    End Function

    ''' <summary>
    ''' Not passed to native code. Id needs at least two entries for 32-bit list mode and four for
    ''' 16-bit list mode; Mask needs one for 32-bit and two for 16-bit mask mode.
    ''' </summary>
    Public Structure Brg_CanFilterConfT
        Public FilterBankNb As Byte
        Public bIsFilterEn As Boolean
        Public FilterMode As Brg_CanFilterModeT
        Public FilterScale As Brg_CanFilterScaleT
        Public Id As Brg_FilterBitsT()
        Public Mask As Brg_FilterBitsT()
        Public AssignedFifo As Brg_CanRxFifoT
    End Structure

    Public Structure Brg_FilterBitsT
        Public RTR As Brg_CanMsgRtrT
        Public IDE As Brg_CanMsgIdT
        Public ID As Integer
    End Structure

    ''' <summary>
    ''' Filled by GetRxMsgCAN, which always sets TimeStamp to 0.
    ''' </summary>
    Public Structure Brg_CanRxMsgT
        Public IDE As Brg_CanMsgIdT
        Public ID As Integer
        Public RTR As Brg_CanMsgRtrT
        Public DLC As Byte
        Public Fifo As Brg_CanRxFifoT
        Public Overrun As Brg_CanRxOverrunT
        Public TimeStamp As Short
    End Structure

    Public Structure Brg_CanTxMsgT
        Public IDE As Brg_CanMsgIdT
        Public ID As Integer
        Public RTR As Brg_CanMsgRtrT
        Public DLC As Byte
    End Structure

    ''' <summary>
    ''' Boxed in probeTable, so reading an entry yields a copy that must be stored back to change
    ''' it. usbCANInstance receives 1 through implicit conversion to "1".
    ''' </summary>
    Private Structure ProbeTableValue
        Public usbCANInstance As String
        Public appHandle As Object
    End Structure

    ''' <summary>
    ''' prescal = clk * 1000 / (quanta * rate), converted to Integer with rounding, and raised by
    ''' one if the achieved rate would exceed the request. If GetClk reported 42000 with 16 quanta
    ''' at 250000, 10.5 rounds to 10, which gives 262500 and is too fast, so 11 is used and gives
    ''' 238636, reported as BRG_COM_FREQ_MODIFIED. clk * 1000 is Integer arithmetic, so a clock
    ''' above 2147483 throws OverflowException.
    ''' </summary>
    Private Function GetCANbaudratePrescal(bitTimeConf As Brg_CanBitTimeConfT, ReqBaudrate As Integer, ByRef pPrescal As Integer, ByRef pFinalBaudrate As Integer) As Integer
        Dim calStatus As Brg_StatusT
        Dim clk As Integer = 0, clkH As Integer = 0
        Dim quantaNb As Integer
        Dim prescal As Integer = 0

        If Not m_bStlinkConnected Then
            Return Brg_StatusT.BRG_NO_STLINK

        End If
        If IsNothing(bitTimeConf) Then
            Return Brg_StatusT.BRG_PARAM_ERR
        End If
        '// ----
        If (bitTimeConf.PropSegInTq < 1 Or bitTimeConf.PropSegInTq > 8 Or
        bitTimeConf.PhaseSeg1InTq < 1 Or bitTimeConf.PhaseSeg1InTq > 8 Or
        bitTimeConf.PhaseSeg2InTq < 1 Or bitTimeConf.PhaseSeg2InTq > 8 Or
        bitTimeConf.SjwInTq < 1 Or bitTimeConf.SjwInTq > 4) Then
            Return Brg_StatusT.BRG_PARAM_ERR
        End If
        '// ----
        If (ReqBaudrate < 1 Or ReqBaudrate > 1000000) Then
            Return Brg_StatusT.BRG_PARAM_ERR
        End If
        '// ----
        calStatus = GetClk(STLINK_CAN_COM, clk, clkH)
        Console.WriteLine("STLINK VSET CAN input clock: " & Hex(clk) & " HClock: " & Hex(clkH))
        If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
            quantaNb = (1 + bitTimeConf.PropSegInTq + bitTimeConf.PhaseSeg1InTq +
                        bitTimeConf.PhaseSeg2InTq)
            prescal = ((((clk * 1000) / (quantaNb * ReqBaudrate))))
            ' Integer assignment rounds the floating result. The compare below treats any achieved
            ' rate above the request as too fast.
            pFinalBaudrate = (((clk * 1000) / (quantaNb * prescal)))
            If (ReqBaudrate < pFinalBaudrate) Then
                prescal = prescal + 1
                pFinalBaudrate = (((clk * 1000) / (quantaNb * prescal)))
            End If

            ' The same 1 to 1024 limit as InitCAN, checked here so an impossible rate is reported
            ' with its prescaler before InitCAN is called.
            If (prescal < 1 Or prescal > 1024) Then
                calStatus = Brg_StatusT.BRG_COM_FREQ_NOT_SUPPORTED
            End If
        End If
        If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
            If (ReqBaudrate <> pFinalBaudrate) Then
                calStatus = Brg_StatusT.BRG_COM_FREQ_MODIFIED
            End If

        End If

        ' Written even on failure, so the caller can print the rejected prescaler.
        pPrescal = prescal
        Return (calStatus)
    End Function

#End Region

#Region "Status Analysis functions"

    ''' <summary>
    ''' Sends the request, then analyses pStatus as passed in; it does not read the reply. Every
    ''' caller in this class passes 0, which AnalyzeStatus reports as success, so in practice the
    ''' result is BRG_USB_COMM_ERR or BRG_NO_ERR. Callers read the status byte from the reply
    ''' themselves.
    ''' </summary>
    Public Function SendRequestAndAnalyzeStatus(ByRef pDevReq As STLink_DeviceRequestT, ByRef pStatus As Integer, ByVal UsbTimeoutMs As Integer) As Brg_StatusT
        Dim calStatus As Brg_StatusT
        Dim error1 As STLinkIf_StatusT

        error1 = SendRequest(pDevReq, UsbTimeoutMs)
        If (error1 <> STLinkIf_StatusT.STLINKIF_NO_ERR) Then
            Return Brg_StatusT.BRG_USB_COMM_ERR
        End If
        '// ------
        calStatus = AnalyzeStatus(pStatus)
        If (calStatus = Brg_StatusT.BRG_TARGET_CMD_ERR) Then
            Console.WriteLine("BRIDGE Error (0x{0}) after BRIDGE cmd {1} {2} {3} {4} {5} {6} {7} {8} {9} {10}", Hex(pStatus), Hex(pDevReq.CDBByte(0)), Hex(pDevReq.CDBByte(1)), Hex(pDevReq.CDBByte(2)), Hex(pDevReq.CDBByte(3)), Hex(pDevReq.CDBByte(4)), Hex(pDevReq.CDBByte(5)), Hex(pDevReq.CDBByte(6)), Hex(pDevReq.CDBByte(7)), Hex(pDevReq.CDBByte(8)), Hex(pDevReq.CDBByte(9)))
        End If
        Return calStatus
    End Function

    ''' <summary>
    ''' Maps a bridge status byte to Brg_StatusT and logs a line for each known error. 0 and
    ''' STLINK_BRIDGE_OK both mean success. Any unlisted value, such as 0x05, returns
    ''' BRG_TARGET_CMD_ERR without a message.
    ''' </summary>
    Public Function AnalyzeStatus(ByVal pStatus As Integer) As Brg_StatusT
        Dim calStatus As Brg_StatusT

        calStatus = Brg_StatusT.BRG_NO_ERR
        If (pStatus = 0) Then
            Return (calStatus)
        End If
        If (pStatus = STLINK_BRIDGE_OK) Then
            Return (calStatus)

        ElseIf (pStatus = STLINK_BRIDGE_UNKNOWN_CMD) Then
            Console.WriteLine("BRIDGE Command not supported")
            Return (Brg_StatusT.BRG_CMD_NOT_SUPPORTED)

        ElseIf (pStatus = STLINK_BRIDGE_BAD_PARAM) Then
            Console.WriteLine("BRIDGE Bad command parameter")
            Return (Brg_StatusT.BRG_PARAM_ERR)

        ElseIf (pStatus = STLINK_BRIDGE_SPI_ERROR) Then
            Console.WriteLine("BRIDGE SPI issue")
            Return (Brg_StatusT.BRG_SPI_ERR)

        ElseIf (pStatus = STLINK_BRIDGE_I2C_ERROR) Then
            Console.WriteLine("BRIDGE I2C issue")
            Return (Brg_StatusT.BRG_I2C_ERR)

        ElseIf (pStatus = STLINK_BRIDGE_CAN_ERROR) Then
            Console.WriteLine("BRIDGE CAN issue")
            Return (Brg_StatusT.BRG_CAN_ERR)


        ElseIf (pStatus = STLINK_BRIDGE_INIT_NOT_DONE) Then
            Console.WriteLine("This BRIDGE command requires comm to be initialized: call Init function")
            Return (Brg_StatusT.BRG_COM_INIT_NOT_DONE)

        ElseIf (pStatus = STLINK_BRIDGE_ABORT_TRANS) Then
            Console.WriteLine("BRIDGE Incorrect command order in partial (I2C) transaction, current transaction aborted")
            Return (Brg_StatusT.BRG_COM_CMD_ORDER_ERR)

        ElseIf (pStatus = STLINK_BRIDGE_TIMEOUT_ERR) Then
            Console.WriteLine("BRIDGE Timeout waiting for command execution")
            Return (Brg_StatusT.BRG_TARGET_CMD_TIMEOUT)

        ElseIf (pStatus = STLINK_BRIDGE_CMD_BUSY) Then
            Console.WriteLine("BRIDGE Command busy (only GET_RWCMD_STATUS allowed in this state)")
            Return (Brg_StatusT.BRG_CMD_BUSY)

        Else
            Return (Brg_StatusT.BRG_TARGET_CMD_ERR)

        End If
    End Function

    ''' <summary>
    ''' Refuses before sending when no device is open. Otherwise it sends on nClientIDJ1939 and
    ''' collapses every failure to STLINKIF_USB_COMM_ERR.
    ''' </summary>
    Public Function SendRequest(ByRef pDevReq As STLink_DeviceRequestT, ByVal UsbTimeoutMs As Integer) As STLinkIf_StatusT
        Dim calStatus As STLinkIf_StatusT


        If IsNothing(pDevReq) Then
            Return (STLinkIf_StatusT.STLINKIF_PARAM_ERR)
        End If
        If Not m_bStlinkConnected Then
            Return (STLinkIf_StatusT.STLINKIF_NO_STLINK)
        End If
        ' The 0 passed as StlinkIdTcp is not used by SendCommand.
        calStatus = SendCommand(nClientIDJ1939, 0, pDevReq, UsbTimeoutMs)
        If (calStatus <> STLinkIf_StatusT.STLINKIF_NO_ERR) Then
            calStatus = STLinkIf_StatusT.STLINKIF_USB_COMM_ERR
        Else
            calStatus = STLinkIf_StatusT.STLINKIF_NO_ERR
        End If
        Return (calStatus)
    End Function

    ''' <summary>
    ''' Requires the DLL to be loaded and m_interfaceId to be STLINK_BRIDGE. A timeout of 0 becomes
    ''' DEFAULT_TIMEOUT, so a 0 from WriteMsgCAN waits up to 5000 ms. Any return other than SS_OK is
    ''' logged with all 16 command bytes in hex.
    ''' </summary>
    Public Function SendCommand(ByRef pHandle As Integer, ByVal StlinkIdTcp As Integer,
                                ByRef pDevReq As STLink_DeviceRequestT, ByVal UsbTimeoutMs As Integer) As STLinkIf_StatusT
        Dim timeout As Integer = DEFAULT_TIMEOUT
        Dim calStatus As STLinkIf_StatusT = STLinkIf_StatusT.STLINKIF_PARAM_ERR
        Dim stat As Integer

        If (IsNothing(pDevReq)) Then
            Return (STLinkIf_StatusT.STLINKIF_PARAM_ERR)
        End If
        If (IsLibraryLoaded) Then
            If (m_interfaceId = STLink_EnumStlinkInterfaceT.STLINK_BRIDGE) Then
                If (UsbTimeoutMs <> 0) Then
                    timeout = UsbTimeoutMs
                End If
                stat = pSTLink_SendCommand(pHandle, pDevReq, timeout)
                If (stat <> SS_OK) Then
                    Console.WriteLine("{0} USB communication error (0x{1}) after target cmd {2} {3} {4} {5} {6} {7} {8} {9} {10} {11} {12} {13} {14} {15} {16} {17}", STLink_EnumStlinkInterfaceT.STLINK_BRIDGE, Hex(stat), Hex(pDevReq.CDBByte(0)), Hex(pDevReq.CDBByte(1)), Hex(pDevReq.CDBByte(2)), Hex(pDevReq.CDBByte(3)), Hex(pDevReq.CDBByte(4)), Hex(pDevReq.CDBByte(5)), Hex(pDevReq.CDBByte(6)), Hex(pDevReq.CDBByte(7)), Hex(pDevReq.CDBByte(8)), Hex(pDevReq.CDBByte(9)), Hex(pDevReq.CDBByte(10)), Hex(pDevReq.CDBByte(11)), Hex(pDevReq.CDBByte(12)), Hex(pDevReq.CDBByte(13)), Hex(pDevReq.CDBByte(14)), Hex(pDevReq.CDBByte(15)))
                    calStatus = STLinkIf_StatusT.STLINKIF_USB_COMM_ERR
                Else

                    calStatus = STLinkIf_StatusT.STLINKIF_NO_ERR
                End If
            Else

                calStatus = STLinkIf_StatusT.STLINKIF_NOT_SUPPORTED
            End If
        Else

            calStatus = STLinkIf_StatusT.STLINKIF_DLL_ERR
        End If

        Return (calStatus)
    End Function

    Public Function IsLibraryLoaded() As Boolean
        Return m_bApiDllLoaded
    End Function

    ''' <summary>
    ''' Fetches a 12-byte reply: byte 0 is the status, bytes 4-7 the bridge input clock and bytes
    ''' 8-11 the system clock, each little-endian. Bytes 80 BB 00 00 at offset 4 give &amp;HBB80 =
    ''' 48000. The two clock values are written whatever the transfer result.
    ''' </summary>
    Public Function GetClk(ByVal BrgCom As Byte, ByRef brgInputClk As Integer, ByRef stlHClk As Integer) As Brg_StatusT

        Dim calStatus As Brg_StatusT

        Dim inputData(11) As Integer
        ' // ----
        Dim rp As Integer, st As Integer = 0

        ' The index must be one of the four bridge communication values; it is checked before the
        ' connection state.
        If (BrgCom <> STLINK_SPI_COM) And (BrgCom <> STLINK_I2C_COM) And (BrgCom <> STLINK_CAN_COM) And
        (BrgCom <> STLINK_GPIO_COM) Then
            Return (Brg_StatusT.BRG_PARAM_ERR)
        End If

        If Not m_bStlinkConnected Then
            Return (Brg_StatusT.BRG_NO_STLINK)
        End If

        Dim devRequest As New STLink_DeviceRequestT
        devRequest.CDBByte = Array.CreateInstance(GetType(Byte), STLINK_CMD_SIZE_16)
        devRequest.Sense = Array.CreateInstance(GetType(Byte), DEFAULT_SENSE_LEN)
        devRequest.CDBLength = STLINK_CMD_SIZE_16  ' length of CDB command (10 bytes for DFU10 and 6 byte for DFU01)
        devRequest.CDBByte(0) = STLINK_BRIDGE_COMMAND
        devRequest.CDBByte(1) = STLINK_BRIDGE_GET_CLOCK
        devRequest.CDBByte(2) = BrgCom
        devRequest.InputRequest = 1              ' is request a data input (1) or a data output (0)
        devRequest.Buffer = Marshal.AllocHGlobal(12)   ' Call to unmanaged DLL, need to use unmanaged memory
        devRequest.BufferLength = 12             ' size of input/output buffer
        devRequest.SenseLength = DEFAULT_SENSE_LEN   ' sense size of DFU request (0 or 14)
        calStatus = SendRequestAndAnalyzeStatus(devRequest, st, 100)

        Dim stride As Integer = 1
        For I = 0 To 12 - 1     ' Reading status + 3 dwords)

            inputData(I) = Runtime.InteropServices.Marshal.ReadByte(devRequest.Buffer, I * stride)   ' copy to managed mem. from unmanaged DLL
        Next
        rp = inputData(0)

        ' The status byte is only logged; the returned value comes from the transfer.
        AnalyzeStatus(rp)
        brgInputClk = (inputData(4) Or (inputData(5) << 8) Or (inputData(6) << 16) Or (inputData(7) << 24))
        stlHClk = (inputData(8) Or (inputData(9) << 8) Or (inputData(10) << 16) Or (inputData(11) << 24))

        Console.WriteLine("Bridge input clock: " + CStr(brgInputClk))
        Console.WriteLine("System HClock: " + CStr(stlHClk))

        Marshal.FreeHGlobal(devRequest.Buffer)    ' free unmanaged memory

        Return calStatus
    End Function

    ''' <summary>
    ''' True unless Major_Ver is 3 with a Bridge_Ver below FIRMWARE_BRIDGE_MIN_VER_FOR_CAN. With the
    ''' versions set at connect it returns True.
    ''' </summary>
    Public Function IsCanSupport() As Boolean

        If (m_Version.Major_Ver = 3) And (m_Version.Bridge_Ver < FIRMWARE_BRIDGE_MIN_VER_FOR_CAN) Then
            Return (False)
        End If
        Return (True)

    End Function


    ''' <summary>
    ''' Asks the bridge to start queuing frames in message format 1. The 4-byte reply carries the
    ''' status in byte 0 and the firmware's format in byte 2. If the transfer succeeded but the
    ''' formats differ, reception is stopped again and BRG_PARAM_ERR is returned, because
    ''' GetRxMsgCAN decodes only format 1.
    ''' </summary>
    Public Function StartMsgReceptionCAN() As Brg_StatusT
        Dim calStatus As Brg_StatusT
        Dim uiCanRxMsgHdrFormat(4) As Byte
        Dim rp As Integer = 0


        If Not m_bStlinkConnected Then
            Return (Brg_StatusT.BRG_NO_STLINK)
        End If
        If Not IsCanSupport() Then
            Return (Brg_StatusT.BRG_CMD_NOT_SUPPORTED)
        End If
        Dim devRequest As New STLink_DeviceRequestT
        devRequest.CDBByte = Array.CreateInstance(GetType(Byte), STLINK_CMD_SIZE_16)
        devRequest.Sense = Array.CreateInstance(GetType(Byte), DEFAULT_SENSE_LEN)
        devRequest.CDBByte(0) = STLINK_BRIDGE_COMMAND
        devRequest.CDBByte(1) = STLINK_BRIDGE_START_MSG_RECEPTION_CAN
        devRequest.CDBByte(2) = CAN_MSG_FORMAT_V1   ' CAN msg format
        devRequest.CDBLength = STLINK_CMD_SIZE_16  ' length of CDB command (10 bytes for DFU10 and 6 byte for DFU01)

        devRequest.InputRequest = 1              ' is request a data input (1) or a data output (0)
        devRequest.Buffer = Marshal.AllocHGlobal(4)   ' Call to unmanaged DLL, need to use unmanaged memory
        devRequest.BufferLength = 4              ' size of input/output buffer
        devRequest.SenseLength = DEFAULT_SENSE_LEN   ' sense size of DFU request (0 or 14)
        calStatus = SendRequestAndAnalyzeStatus(devRequest, rp, 100)
        For I = 0 To 4 - 1
            uiCanRxMsgHdrFormat(I) = Runtime.InteropServices.Marshal.ReadByte(devRequest.Buffer, I * 1)     ' copy to managed mem. from unmanaged DLL
        Next

        Marshal.FreeHGlobal(devRequest.Buffer)

        rp = uiCanRxMsgHdrFormat(0)
        AnalyzeStatus(rp)
        If ((uiCanRxMsgHdrFormat(2) <> CAN_MSG_FORMAT_V1) And (calStatus = Brg_StatusT.BRG_NO_ERR)) Then
            StopMsgReceptionCAN()
            calStatus = Brg_StatusT.BRG_PARAM_ERR
        End If
        If (calStatus <> Brg_StatusT.BRG_NO_ERR) Then
            Console.WriteLine("STLINK VSET CAN Error ({0}) in StartMsgReceptionCAN (firmware msg format: {1}, host format: {2})",
                               calStatus, uiCanRxMsgHdrFormat(2),
                                CAN_MSG_FORMAT_V1)
        End If

        Return (calStatus)
    End Function

    ''' <summary>
    ''' Asks the bridge to stop queuing frames. The 2-byte reply's status byte is only logged, so
    ''' the result reflects the USB transfer alone.
    ''' </summary>
    Public Function StopMsgReceptionCAN() As Brg_StatusT

        Dim calStatus As Brg_StatusT
        Dim st As Integer
        Dim rp As Integer

        If Not m_bStlinkConnected Then
            Return (Brg_StatusT.BRG_NO_STLINK)
        End If
        If Not IsCanSupport() Then
            Return (Brg_StatusT.BRG_CMD_NOT_SUPPORTED)
        End If
        Dim devRequest As New STLink_DeviceRequestT
        devRequest.CDBByte = Array.CreateInstance(GetType(Byte), STLINK_CMD_SIZE_16)
        devRequest.Sense = Array.CreateInstance(GetType(Byte), DEFAULT_SENSE_LEN)
        devRequest.CDBByte(0) = STLINK_BRIDGE_COMMAND
        devRequest.CDBByte(1) = STLINK_BRIDGE_STOP_MSG_RECEPTION_CAN

        devRequest.CDBLength = STLINK_CMD_SIZE_16  ' length of CDB command (10 bytes for DFU10 and 6 byte for DFU01)
        devRequest.Buffer = Marshal.AllocHGlobal(2)   ' Call to unmanaged DLL, need to use unmanaged memory
        devRequest.BufferLength = 2              ' size of input/output buffer
        devRequest.InputRequest = 1              ' is request a data input (1) or a data output (0)
        devRequest.SenseLength = DEFAULT_SENSE_LEN   ' sense size of DFU request (0 or 14)
        calStatus = SendRequestAndAnalyzeStatus(devRequest, st, 100)
        rp = Runtime.InteropServices.Marshal.ReadByte(devRequest.Buffer, 0)   ' copy to managed mem. from unmanaged DLL
        AnalyzeStatus(rp)

        Marshal.FreeHGlobal(devRequest.Buffer)    ' free unmanaged memory

        Return calStatus
    End Function

    ''' <summary>
    ''' Stops reception, ends the receive thread, closes the device and clears the connection state,
    ''' always reporting CH_NOT_CONNECTED. The DLL stays loaded and the probeTable key stays, so the
    ''' same handle can connect again.
    ''' </summary>
    Friend Function DisconnectFromCANProbe(myHandle As String, ByVal lAppHandle As Object) As ChannelConnectionStatusEnum

        Dim x As Object = probeTable.Item(myHandle)
        Dim pt As ProbeTableValue

        If x Is Nothing Then
            pt = New ProbeTableValue()
        Else
            pt = x
        End If

        ' The mutex is taken first, so the receive thread is not aborted while it holds it.
        sendMutex.WaitOne()
        ' Sent before the receive thread ends, so the bridge stops queuing frames while nothing is
        ' left to read them.
        StopMsgReceptionCAN()
        If (rxThread IsNot Nothing) Then
            rxThread.Abort()
            rxThread.Join()
            rxThread = Nothing
        End If
        sendMutex.ReleaseMutex()

        If (interfaceChangeThread IsNot Nothing) Then
            interfaceChangeThread.Abort()
            interfaceChangeThread.Join()
            interfaceChangeThread = Nothing
        End If

        ' Closed only after the receive thread has been joined, so that thread cannot send on the
        ' handle being released.
        pSTLink_CloseDevice(nClientIDJ1939)
        nClientIDJ1939 = NOT_CONNECTED
        m_bStlinkConnected = False

        Return (ChannelConnectionStatusEnum.CH_NOT_CONNECTED)
    End Function

    ''' <summary>
    ''' Full teardown: stops reception and both threads, closes any open handle, frees the DLL and
    ''' drops both collections. After it, this instance cannot scan or connect again.
    ''' </summary>
    Private Sub CloseAll()

        ' Returns BRG_NO_STLINK without sending if no device is open.
        StopMsgReceptionCAN()
        If (rxThread IsNot Nothing) Then
            rxThread.Abort()
            rxThread.Join()
            rxThread = Nothing
        End If

        If (interfaceChangeThread IsNot Nothing) Then
            interfaceChangeThread.Abort()
            interfaceChangeThread.Join()
            interfaceChangeThread = Nothing
        End If

        ' Skipped when DisconnectFromCANProbe has already closed the handle and reset it to
        ' NOT_CONNECTED.
        If (nClientIDJ1939 <> NOT_CONNECTED) Then
            pSTLink_CloseDevice(nClientIDJ1939)

            nClientIDJ1939 = NOT_CONNECTED
        End If

        If (m_bApiDllLoaded) Then
            FreeLibraryAndFunctions()
            m_bApiDllLoaded = False
        End If


        ' Dropping the collection also makes a receive loop that is still running exit on its next
        ' pass.
        msgRxCollection = Nothing
        msgStatusCollection = Nothing
    End Sub

    ''' <summary>
    ''' Polls the bridge with a 1 ms pause between rounds. Every USB command is taken under
    ''' sendMutex so that a TransmitMsg call cannot interleave with a count or read. The loop ends
    ''' only when the key leaves probeTable or msgRxCollection becomes Nothing.
    ''' </summary>
    Private Sub ReceiveThreadFunc()
        Dim lMsg As LongCanMsg
        Dim tString As String
        Dim succeeded As Boolean
        ' The key is this thread's Name, as set by _connectToCANprobe before Start.
        Dim key As String = rxThread.Name
        ' pt is a copy taken once at start, so an appHandle changed in the table later is not seen
        ' by this thread.
        Dim x As Object = probeTable.Item(key)
        Dim pt As ProbeTableValue

        If x Is Nothing Then
            pt = New ProbeTableValue()
        Else
            pt = x
        End If

        ReDim ucTxRxMessage(2000)

        ' 101 slots; each read below asks for at most 99 frames.
        Dim canRxMsg(100) As Brg_CanRxMsgT
        Dim calStatus As Brg_StatusT
        Dim cnt As Integer
        Dim msCnt As Integer
        Dim indx As Integer
        Dim msgNB As Integer
        Dim rdNb As Integer

        While True
            If probeTable.ContainsKey(key) AndAlso Not IsNothing(msgRxCollection) Then

                sendMutex.WaitOne()
                ' Counting and each read take the mutex separately, so a TransmitMsg can run
                ' between them.
                calStatus = GetRxMsgNbCAN(msgNB)
                sendMutex.ReleaseMutex()
                If ((calStatus = Brg_StatusT.BRG_NO_ERR) And (msgNB > 0)) Then

                    cnt = msgNB
                    While (cnt > 0)
                        msCnt = 0
                        rdNb = 0
                        ' Cleared before each read so the hex dump and the copies do not pick up
                        ' bytes from the previous batch.
                        ClearByteArray(ucTxRxMessage)
                        ' Below 100 queued frames everything is read in one call; otherwise it is
                        ' read in chunks of 20. For msgNB 130 that is six reads of 20, leaving cnt
                        ' at 10, then one read of 10. The byte limits (800, 160 or cnt * 8) allow
                        ' 8 data bytes per frame.
                        If (msgNB < 100) Then
                            '// Can read all rx messages
                            sendMutex.WaitOne()
                            calStatus = GetRxMsgCAN(canRxMsg, msgNB, ucTxRxMessage, (8 * 100), msCnt)
                            sendMutex.ReleaseMutex()
                            rdNb = msgNB
                            cnt = 0
                        ElseIf (cnt > 20) Then
                            '// Read the oldest 20 rx messages
                            sendMutex.WaitOne()
                            calStatus = GetRxMsgCAN(canRxMsg, 20, ucTxRxMessage, (8 * 20), msCnt)
                            sendMutex.ReleaseMutex()
                            rdNb = 20
                            cnt = cnt - 20
                        ElseIf (cnt > 0) Then
                            '// Read the oldest remaining rx messages
                            sendMutex.WaitOne()
                            calStatus = GetRxMsgCAN(canRxMsg, cnt, ucTxRxMessage, (cnt * 8), msCnt)
                            sendMutex.ReleaseMutex()
                            rdNb = cnt
                            cnt = 0
                        End If


                        tString = ""


                        ' Dumps only the msCnt packed data bytes actually returned for this batch.
                        For indx = 0 To msCnt - 1
                            tString = tString + Hex(ucTxRxMessage(indx)) + " "
                        Next


                        Console.WriteLine(tString)

                        ' A batch with a non-zero status, an overrun flag included, is logged and
                        ' not queued, and none of its frames reach the collection.
                        If (calStatus = Brg_StatusT.BRG_NO_ERR) Then


                            indx = 0
                            ' The data offset starts at 0 for each batch because GetRxMsgCAN packs
                            ' each batch from the start of the buffer.
                            For msgIdx As Integer = 0 To (rdNb - 1)
                                Dim sLen As Byte = canRxMsg(msgIdx).DLC
                                ' Every received frame is created as Extended, whatever its
                                ' IDE bit.
                                lMsg = New LongCanMsg(sLen, Nothing, LongCanMsg.IDTypeEnum.Extended)
                                ConvertToLongCanMsg(lMsg, canRxMsg(msgIdx), indx, ucTxRxMessage)
                                ' Data for successive frames is packed back to back in
                                ' ucTxRxMessage, so the offset advances by each data frame's DLC
                                ' (GetRxMsgCAN packs none for a remote frame).
                                If (canRxMsg(msgIdx).RTR = Brg_CanMsgRtrT.CAN_DATA_FRAME) Then
                                    indx = indx + canRxMsg(msgIdx).DLC
                                End If
                                ' Tags each frame with the application handle stored at connect
                                ' time.
                                lMsg.m_Network = pt.appHandle
                                If Not IsNothing(msgRxCollection) Then
                                    If Not msgRxCollection.IsAddingCompleted Then
                                        ' Waits up to 500 ms for room; a False result drops that
                                        ' frame and the loop goes on with the next.
                                        succeeded = msgRxCollection.TryAdd(lMsg, 500)
                                    End If
                                End If

                            Next
                        Else
                            ' Just log error, can read on the next loop
                            Console.WriteLine("STLINK CAN Read Message error: {0} (Number of Rx msg available: {1})", calStatus, msgNB)
                        End If

                    End While
                    ' Reset so the next pass starts from a fresh count.
                    msgNB = 0
                ElseIf (calStatus <> Brg_StatusT.BRG_NO_ERR) Then
                    Console.WriteLine("STLINK CAN Get Message Count error: {0} (Number of Rx msg available: {1})", calStatus, msgNB)
                End If
                ' Mono does not hand a released mutex to a waiting thread, so this pause is what lets
                ' a TransmitMsg or a disconnect waiting on sendMutex take it.
                Thread.Sleep(1)
            Else
                Console.WriteLine("STLINK Rx thread failed due to setup error, Rx thread shutdown")
                Exit While
            End If
        End While
        Console.WriteLine("STLINK VSET Receive thread has STOPPED!!!")
    End Sub
    ''' <summary>
    ''' Reads an 8-byte reply: byte 0 is the status, bytes 2-3 the queued frame count little-endian,
    ''' byte 4 the message format. Bytes 2C 01 at offset 2 give 0x012C = 300. MsgNb is written even
    ''' when the transfer failed. A format other than 1 after a good transfer returns BRG_PARAM_ERR.
    ''' </summary>
    Public Function GetRxMsgNbCAN(ByRef MsgNb As Integer) As Brg_StatusT
        Dim calStatus As Brg_StatusT
        Dim inputData(7) As Byte
        Dim st As Integer
        Dim rp As Integer


        If Not m_bStlinkConnected Then
            Return (Brg_StatusT.BRG_NO_STLINK)
        End If
        If Not IsCanSupport() Then
            Return (Brg_StatusT.BRG_CMD_NOT_SUPPORTED)
        End If
        Dim devRequest As New STLink_DeviceRequestT

        devRequest.CDBByte = Array.CreateInstance(GetType(Byte), STLINK_CMD_SIZE_16)
        devRequest.Sense = Array.CreateInstance(GetType(Byte), DEFAULT_SENSE_LEN)

        devRequest.CDBByte(0) = STLINK_BRIDGE_COMMAND
        devRequest.CDBByte(1) = STLINK_BRIDGE_GET_NB_RXMSG_CAN

        devRequest.CDBLength = STLINK_CMD_SIZE_16  ' length of CDB command (10 bytes for DFU10 and 6 byte for DFU01)
        devRequest.InputRequest = 1              ' is request a data input (1) or a data output (0)
        devRequest.Buffer = Marshal.AllocHGlobal(8)   ' Call to unmanaged DLL, need to use unmanaged memory
        devRequest.BufferLength = 8              ' size of input/output buffer
        devRequest.SenseLength = DEFAULT_SENSE_LEN   ' sense size of DFU request (0 or 14)
        calStatus = SendRequestAndAnalyzeStatus(devRequest, st, 100)
        For I = 0 To 8 - 1
            inputData(I) = Runtime.InteropServices.Marshal.ReadByte(devRequest.Buffer, I)     ' copy to managed mem. from unmanaged DLL
        Next

        Marshal.FreeHGlobal(devRequest.Buffer)    ' free unmanaged memory
        rp = inputData(0)
        AnalyzeStatus(rp)
        MsgNb = (inputData(2) Or ((CInt(inputData(3)) << 8) And &HFF00))
        If (MsgNb > 0) Then
            Console.WriteLine("STLINK VSET Message Count: {0}", MsgNb)
        End If

        If ((inputData(4) <> CAN_MSG_FORMAT_V1) And (calStatus = Brg_StatusT.BRG_NO_ERR)) Then
            calStatus = Brg_StatusT.BRG_PARAM_ERR
        End If

        Return (calStatus)
    End Function


    ''' <summary>
    ''' Reads MsgNb frames of 16 bytes each. In each record, bytes 0-3 are the ID little-endian,
    ''' byte 4 flags (bit 0 IDE, bit 1 RTR, bit 2 FIFO, bits 3-4 overrun), byte 5 the DLC and bytes
    ''' 8 onward the data. Data of data frames is packed back to back into pBuffer up to
    ''' BufSizeInBytes, so frames with DLC 8 and 3 fill bytes 0-10 and set pDataSizeInBytes to 11.
    ''' </summary>
    Public Function GetRxMsgCAN(ByRef pCanMsg As Brg_CanRxMsgT(), ByVal MsgNb As Integer, ByRef pBuffer As Byte(),
                                ByVal BufSizeInBytes As Integer, ByRef pDataSizeInBytes As Integer) As Brg_StatusT


        Dim useDlc As Short
        Dim bufSz As Short


        If Not m_bStlinkConnected Then
            Return (Brg_StatusT.BRG_NO_STLINK)
        End If
        If Not IsCanSupport() Then
            Return (Brg_StatusT.BRG_CMD_NOT_SUPPORTED)
        End If
        If (IsNothing(pCanMsg) Or IsNothing(pBuffer) Or (BufSizeInBytes = 0) Or (MsgNb < 1)) Then
            Return (Brg_StatusT.BRG_PARAM_ERR)
        End If

        pDataSizeInBytes = 0
        Dim rpEnd As Integer = (MsgNb * CAN_READ_MSG_SIZE_V1)
        Dim calStatus As Brg_StatusT

        Dim devRequest As New STLink_DeviceRequestT
        devRequest.CDBByte = Array.CreateInstance(GetType(Byte), STLINK_CMD_SIZE_16)
        devRequest.Sense = Array.CreateInstance(GetType(Byte), DEFAULT_SENSE_LEN)

        devRequest.CDBByte(0) = STLINK_BRIDGE_COMMAND
        devRequest.CDBByte(1) = STLINK_BRIDGE_GET_RXMSG_CAN
        ' Assigning MsgNb to a Byte throws above 255. The receive thread asks for at most 99.
        devRequest.CDBByte(2) = MsgNb
        devRequest.CDBByte(3) = ((MsgNb >> 8) And 255)
        devRequest.CDBLength = STLINK_CMD_SIZE_16  ' length of CDB command (10 bytes for DFU10 and 6 byte for DFU01)
        devRequest.InputRequest = 1              ' is request a data input (1) or a data output (0)
        devRequest.Buffer = Marshal.AllocHGlobal(MsgNb * CAN_READ_MSG_SIZE_V1)   ' Call to unmanaged DLL, need to use unmanaged memory
        devRequest.BufferLength = MsgNb * CAN_READ_MSG_SIZE_V1      ' size of input/output buffer
        devRequest.SenseLength = DEFAULT_SENSE_LEN   ' sense size of DFU request (0 or 14)
        Dim rp As Integer

        Dim directTarget As Integer = 0
        calStatus = SendRequestAndAnalyzeStatus(devRequest, directTarget, 100)

        Dim inputData(MsgNb * CAN_READ_MSG_SIZE_V1) As Byte

        Dim stride As Integer = 1
        For i = 0 To ((MsgNb * CAN_READ_MSG_SIZE_V1) - 1)
            inputData(i) = Runtime.InteropServices.Marshal.ReadByte(devRequest.Buffer, i * stride)
        Next
        rp = Runtime.InteropServices.Marshal.ReadByte(devRequest.Buffer, 0)   ' copy to managed mem. from unmanaged DLL

        AnalyzeStatus(rp)
        Marshal.FreeHGlobal(devRequest.Buffer)    ' free unmanaged memory

        ' Records are decoded only after a good transfer. An overrun flag or a too-small buffer
        ' sets the status once, on the first occurrence, and decoding carries on for the remaining
        ' records.
        If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
            bufSz = BufSizeInBytes

            Dim os As Short = 0
            Dim dp As Integer = 0
            Dim il As Integer

            For il = 0 To MsgNb - 1
                pCanMsg(il).ID = (CInt(inputData(dp + 0)) Or (CInt(inputData(dp + 1)) << 8) Or (CInt(inputData(dp + 2)) << 16) Or
                    (CInt(inputData(dp + 3)) << 24))
                If ((inputData(dp + 4) And 1) = 0) Then
                    pCanMsg(il).IDE = Brg_CanMsgIdT.CAN_ID_STANDARD
                Else
                    pCanMsg(il).IDE = Brg_CanMsgIdT.CAN_ID_EXTENDED
                End If
                If ((inputData(dp + 4) And 4) = 0) Then
                    pCanMsg(il).Fifo = Brg_CanRxFifoT.CAN_MSG_RX_FIFO0
                Else
                    pCanMsg(il).Fifo = Brg_CanRxFifoT.CAN_MSG_RX_FIFO1
                End If
                Select Case (((inputData(dp + 4) >> 3) And 3))
                    Case 0
                        pCanMsg(il).Overrun = Brg_CanRxOverrunT.CAN_RX_NO_OVERRUN
                        Exit Select
                    Case 1
                        pCanMsg(il).Overrun = Brg_CanRxOverrunT.CAN_RX_FIFO_OVERRUN
                        If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
                            calStatus = Brg_StatusT.BRG_OVERRUN_ERR
                            Console.WriteLine("CAN Overrun Error in GetRxMsgCAN (first error {0} at {1}/{2} msg)",
                            ((inputData(dp + 4) >> 3) And 3), il, MsgNb)

                        End If

                    Case Else
                        pCanMsg(il).Overrun = Brg_CanRxOverrunT.CAN_RX_BUFF_OVERRUN
                        If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
                            calStatus = Brg_StatusT.BRG_OVERRUN_ERR
                            Console.WriteLine("CAN Overrun Error in GetRxMsgCAN (first error {0} at {1}/{2} msg)",
                                ((inputData(dp + 4) >> 3) And 3),
                        il, MsgNb)
                        End If

                        Exit Select

                End Select

                pCanMsg(il).DLC = inputData(dp + 5)
                If ((inputData(dp + 4) And 2) = 0) Then
                    pCanMsg(il).RTR = Brg_CanMsgRtrT.CAN_DATA_FRAME
                    ' When the remaining space is smaller than the DLC, only as many bytes as fit
                    ' are copied, and bufSz reaches 0 for the later frames.
                    If (bufSz >= pCanMsg(il).DLC) Then
                        useDlc = pCanMsg(il).DLC
                    Else

                        useDlc = bufSz
                        If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
                            calStatus = Brg_StatusT.BRG_OVERRUN_ERR
                            Console.WriteLine("CAN Data Error in GetRxMsgCAN: BufSizeInBytes too small (error at {0}/{1} msg)", il, MsgNb)
                        End If

                    End If
                Else

                    pCanMsg(il).RTR = Brg_CanMsgRtrT.CAN_REMOTE_FRAME
                    useDlc = 0
                End If

                ' here are the timeStamp values
                pCanMsg(il).TimeStamp = 0

                For ir = 0 To useDlc - 1

                    pBuffer(os + ir) = inputData(dp + 8 + ir)

                Next
                ' Each record is 16 bytes, whatever its DLC.
                dp = (dp + CAN_READ_MSG_SIZE_V1)
                bufSz -= useDlc
                os = os + useDlc

            Next

            pDataSizeInBytes = os
        End If

        If (calStatus <> Brg_StatusT.BRG_NO_ERR) Then
            Console.WriteLine("CAN Error ({0}) in GetRxMsgCAN (max {1} bytes, {2} msg)", calStatus, BufSizeInBytes, MsgNb)
        End If
        Return calStatus
    End Function

    Private Sub USBCan_StatusEvent(deviceNumber As Byte, channel As Byte)



    End Sub

    ''' <summary>
    ''' Copies the message's DLC data bytes and sends them as a data frame under sendMutex. An ID
    ''' type other than Standard or Extended leaves IDE at its default, CAN_ID_STANDARD. The result
    ''' is a string: a DLC of 9, for example, is refused by WriteMsgCAN with BRG_PARAM_ERR and gives
    ''' "FAIL: ... transmit 0x7".
    ''' </summary>
    Public Overrides Function TransmitMsg(ByRef lMsg As LongCanMsg, ByVal probeKey As Object) As String
        Dim calStatus As Brg_StatusT
        Dim txMsg As New Brg_CanTxMsgT
        Dim tString As String = ""

        If (m_bStlinkConnected = False) Then
            tString = "FAIL: STLINK VSET BRIDGE message no connection."
            Return tString
        End If

        If Not IsCanSupport() Then
            tString = "FAIL: STLINK VSET BRIDGE message no CAN bridge support."
            Return tString
        End If

        ' With m_bDLC 0 this creates an empty array and the copy loop does nothing.
        Dim myData(lMsg.m_bDLC - 1) As Byte
        Dim mlen As Byte = lMsg.m_bDLC
        Dim indx As Integer

        Dim hexStr As String = ""

        For indx = 0 To lMsg.m_bDLC - 1
            myData(indx) = lMsg.m_bData(indx)
            hexStr = hexStr & "0x" & Hex(lMsg.m_bData(indx)) & " "
        Next


        If lMsg.m_idType = LongCanMsg.IDTypeEnum.Standard Then
            txMsg.IDE = Brg_CanMsgIdT.CAN_ID_STANDARD
        ElseIf lMsg.m_idType = LongCanMsg.IDTypeEnum.Extended Then
            txMsg.IDE = Brg_CanMsgIdT.CAN_ID_EXTENDED
        End If

        txMsg.DLC = lMsg.m_bDLC
        txMsg.ID = lMsg.m_dwID
        txMsg.RTR = Brg_CanMsgRtrT.CAN_DATA_FRAME

        Console.WriteLine("STLINK VSET Transmitting: 0x" & Hex(lMsg.m_dwID) & " DLC:" & lMsg.m_bDLC & " " & hexStr)

        ' Use threadsafe mutex to send the message to the device
        sendMutex.WaitOne()
        calStatus = WriteMsgCAN(txMsg, myData, mlen)
        sendMutex.ReleaseMutex()

        If (calStatus <> Brg_StatusT.BRG_NO_ERR) Then
            tString = "FAIL: STLINK VSET BRIDGE message transmit 0x" & Hex(calStatus)
        Else
            tString = "SUCCESS: STLINK VSET BRIDGE message transmit 0x" & Hex(calStatus)
        End If

        Return tString

    End Function
    ''' <summary>
    ''' Command bytes 2-5 hold the ID little-endian, byte 6 the flags (1 extended, 2 remote) and
    ''' byte 7 the DLC. Up to four data bytes travel in bytes 8-11, and the rest go in an output
    ''' buffer. Extended ID 0x18FEF100 becomes 00 F1 FE 18. After a good transfer,
    ''' GetLastReadWriteStatus supplies the device's result.
    ''' </summary>
    Public Function WriteMsgCAN(ByRef pCanMsg As Brg_CanTxMsgT, ByRef pBuffer As Byte(), ByVal SizeInBytes As Byte) _
        As Brg_StatusT


        If Not m_bStlinkConnected Then
            Return (Brg_StatusT.BRG_NO_STLINK)
        End If

        If (IsNothing(pCanMsg) Or IsNothing(pBuffer)) Then
            Return (Brg_StatusT.BRG_PARAM_ERR)
        End If

        If (pCanMsg.DLC > 8 Or SizeInBytes > 8) Then
            Return (Brg_StatusT.BRG_PARAM_ERR)
        End If

        Dim ui As Byte = 0

        Console.WriteLine("STLINK VSET Transmitting: 0x" & Hex(pCanMsg.ID) & " Length: " & SizeInBytes)

        If (pCanMsg.IDE = Brg_CanMsgIdT.CAN_ID_EXTENDED) Then
            ui = (ui Or 1)

            If (pCanMsg.ID > &H1FFFFFFF) Then
                Return (Brg_StatusT.BRG_PARAM_ERR)
            End If
        ElseIf (pCanMsg.IDE = Brg_CanMsgIdT.CAN_ID_STANDARD) AndAlso (pCanMsg.ID > &H7FF) Then
            Return (Brg_StatusT.BRG_PARAM_ERR)
        End If

        Dim dlc As Byte
        ' A remote frame sends the DLC taken from the message; a data frame sends the actual byte
        ' count.
        If (pCanMsg.RTR = Brg_CanMsgRtrT.CAN_REMOTE_FRAME) Then
            ui = (ui Or 2)
            dlc = pCanMsg.DLC
        Else
            dlc = SizeInBytes
        End If

        Dim devRequest As New STLink_DeviceRequestT

        devRequest.CDBByte = Array.CreateInstance(GetType(Byte), STLINK_CMD_SIZE_16)
        devRequest.Sense = Array.CreateInstance(GetType(Byte), DEFAULT_SENSE_LEN)

        devRequest.CDBLength = STLINK_CMD_SIZE_16  ' length of CDB command (10 bytes for DFU10 and 6 byte for DFU01)
        devRequest.CDBByte(0) = STLINK_BRIDGE_COMMAND
        devRequest.CDBByte(1) = STLINK_BRIDGE_WRITE_MSG_CAN

        devRequest.CDBByte(2) = (pCanMsg.ID And 255)
        devRequest.CDBByte(3) = (((pCanMsg.ID >> 8) And 255))
        devRequest.CDBByte(4) = (((pCanMsg.ID >> 16) And 255))
        devRequest.CDBByte(5) = (((pCanMsg.ID >> 24) And 255))
        devRequest.CDBByte(6) = ui
        devRequest.CDBByte(7) = dlc

        ' For 8 data bytes, bytes 0-3 go in the command block and bytes 4-7 in a 4-byte unmanaged
        ' buffer sent with InputRequest 0.
        If (SizeInBytes > 4) Then
            For i = 0 To 3

                devRequest.CDBByte(8 + i) = pBuffer(i)
            Next

            devRequest.BufferLength = SizeInBytes - 4 ' size of input/output buffer

            devRequest.InputRequest = 0              ' is request a data input (1) or a data output (0)
            devRequest.Buffer = Marshal.AllocHGlobal(SizeInBytes - 4)   ' Call to unmanaged DLL, need to use unmanaged memory
            For i = 0 To SizeInBytes - 5

                Marshal.WriteByte(devRequest.Buffer, i, (pBuffer(4 + i)))
            Next

        Else

            For i = 0 To SizeInBytes - 1

                devRequest.CDBByte(8 + i) = pBuffer(i)
            Next

            devRequest.BufferLength = 0              ' size of input/output buffer
            devRequest.InputRequest = 0              ' is request a data input (1) or a data output (0)
            ' No buffer for four data bytes or fewer; Nothing becomes IntPtr.Zero and BufferLength
            ' is 0.
            devRequest.Buffer = Nothing

        End If


        Dim rp As Integer
        devRequest.SenseLength = DEFAULT_SENSE_LEN   ' sense size of DFU request (0 or 14)
        Dim calStatus As Brg_StatusT

        calStatus = SendRequestAndAnalyzeStatus(devRequest, rp, 0)
        ' Freed only in the branch that allocated it.
        If (SizeInBytes > 4) Then
            Marshal.FreeHGlobal(devRequest.Buffer)    ' free unmanaged memory
        End If
        If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
            Dim bytesWithoutError = 0
            Dim errorInfo = 0
            calStatus = GetLastReadWriteStatus(bytesWithoutError, errorInfo)
        End If
        If (calStatus <> Brg_StatusT.BRG_NO_ERR) Then
            Console.WriteLine("CAN Error ({0}) in WriteMsgCAN ({1} bytes)", calStatus, SizeInBytes)
        End If

        Return (calStatus)
    End Function

    ''' <summary>
    ''' Reads an 8-byte reply: byte 0 is the status, bytes 2-3 the count of bytes moved without
    ''' error and bytes 4-7 error details. Each output is written only when the caller passed a
    ''' non-zero value and the status is an error. WriteMsgCAN passes zeros, so there only the
    ''' returned status matters.
    ''' </summary>
    Public Function GetLastReadWriteStatus(ByRef pBytesWithoutError As Integer, ByRef pErrorInfo As Integer) _
        As Brg_StatusT

        Dim calStatus As Brg_StatusT
        Dim statusString As String

        Dim rp As Integer
        statusString = ""

        If Not m_bStlinkConnected Then
            Return (Brg_StatusT.BRG_NO_STLINK)
        End If
        Dim inputData(7) As Byte
        Dim devRequest As New STLink_DeviceRequestT

        devRequest.CDBByte = Array.CreateInstance(GetType(Byte), STLINK_CMD_SIZE_16)
        devRequest.Sense = Array.CreateInstance(GetType(Byte), DEFAULT_SENSE_LEN)


        devRequest.CDBLength = STLINK_CMD_SIZE_16  ' length of CDB command (10 bytes for DFU10 and 6 byte for DFU01)
        devRequest.CDBByte(0) = STLINK_BRIDGE_COMMAND
        devRequest.CDBByte(1) = STLINK_BRIDGE_GET_RWCMD_STATUS
        devRequest.BufferLength = 8              ' size of input/output buffer
        devRequest.InputRequest = 1              ' is request a data input (1) or a data output (0)
        devRequest.Buffer = Marshal.AllocHGlobal(8)   ' Call to unmanaged DLL, need to use unmanaged memory
        devRequest.SenseLength = DEFAULT_SENSE_LEN   ' sense size of DFU request (0 or 14)

        calStatus = SendRequestAndAnalyzeStatus(devRequest, rp, 0)

        statusString = "STLINK VSET Last Read/Write Status: "
        For i = 0 To 8 - 1

            inputData(i) = Runtime.InteropServices.Marshal.ReadByte(devRequest.Buffer, i)     ' copy to managed mem. from unmanaged DLL

            statusString = statusString + "0x" + Hex(inputData(i)) & " "
        Next

        Console.WriteLine(statusString)
        ' The device's status byte is analysed only when the USB transfer itself succeeded.
        If (calStatus = Brg_StatusT.BRG_NO_ERR) Then
            calStatus = AnalyzeStatus(inputData(0))
        End If

        Marshal.FreeHGlobal(devRequest.Buffer)   ' free unmanaged memory

        '// ----
        If (pBytesWithoutError <> 0) Then
            If (calStatus <> Brg_StatusT.BRG_NO_ERR) Then
                pBytesWithoutError = (CInt(inputData(2)) Or (CInt(inputData(3)) << 8))
            End If
        End If

        '// ----
        If (pErrorInfo <> 0) Then
            If (calStatus <> Brg_StatusT.BRG_NO_ERR) Then
                pErrorInfo = (CInt(inputData(4)) Or (CInt(inputData(5)) << 8) Or (CInt(inputData(6)) << 16) Or (CInt(inputData(7)) << 24))
            End If
        End If

        Return calStatus

    End Function

    ''' <summary>
    ''' Packs one pin's settings into a byte: mode in bits 0-1, speed in 2-3, pull in 4-5 and output
    ''' type in bit 6. Output, high speed, pull-up and open-drain give 1 Or 8 Or 16 Or 64 = 89
    ''' (0x59).
    ''' </summary>
    Private Function GpioConfField(GpioConfParam As Brg_GpioConfT) As Byte
        Return ((((((((GpioConfParam.Mode) And 3)) Or
            ((((GpioConfParam.Speed) << 2) And &HC))) Or
            ((((GpioConfParam.Pull) << 4) And &H30))) Or
            ((((GpioConfParam.OutputType) << 6) And &H40)))))
    End Function

    ''' <summary>
    ''' Sends the pin mask in command byte 2 and one configuration byte per pin in bytes 3-6,
    ''' repeating pGpioConf(0) when ConfigNb is 1. The returned status reflects only the USB
    ''' transfer; the reply bytes are read but not examined.
    ''' </summary>
    Public Function InitGPIO(ByRef pInitParams As Brg_GpioInitT) As Brg_StatusT
        Dim calStatus As Brg_StatusT
        Dim rp As Integer
        Dim GpioConf As Byte


        If Not m_bStlinkConnected Then
            Return (Brg_StatusT.BRG_NO_STLINK)
        End If

        If (IsNothing(pInitParams) Or IsNothing(pInitParams.pGpioConf)) Then
            Return (Brg_StatusT.BRG_PARAM_ERR)
        End If
        ' // ----
        If (Not (pInitParams.ConfigNb = 1) And Not (pInitParams.ConfigNb = BRG_GPIO_MAX_NB)) Or
        ((((pInitParams.GpioMask) And &HF)) = 0) Then
            Return (Brg_StatusT.BRG_PARAM_ERR)
        End If

        Dim devRequest As New STLink_DeviceRequestT

        devRequest.CDBByte = Array.CreateInstance(GetType(Byte), STLINK_CMD_SIZE_16)
        devRequest.Sense = Array.CreateInstance(GetType(Byte), DEFAULT_SENSE_LEN)

        devRequest.CDBLength = STLINK_CMD_SIZE_16  ' length of CDB command (10 bytes for DFU10 and 6 byte for DFU01)
        devRequest.CDBByte(0) = STLINK_BRIDGE_COMMAND
        devRequest.CDBByte(1) = STLINK_BRIDGE_INIT_GPIO

        devRequest.CDBByte(2) = pInitParams.GpioMask
        If (pInitParams.ConfigNb = 1) Then
            GpioConf = GpioConfField(pInitParams.pGpioConf(0))
            For i = 0 To 3


                devRequest.CDBByte(3 + i) = GpioConf
            Next
        Else
            For i = 0 To 3
                GpioConf = GpioConfField(pInitParams.pGpioConf(i))

                devRequest.CDBByte(3 + i) = GpioConf
            Next

        End If

        devRequest.InputRequest = 1              ' is request a data input (1) or a data output (0)
        devRequest.Buffer = Marshal.AllocHGlobal(2)   ' Call to unmanaged DLL, need to use unmanaged memory
        devRequest.BufferLength = 2              ' size of input/output buffer
        devRequest.SenseLength = DEFAULT_SENSE_LEN   ' sense size of DFU request (0 or 14)

        calStatus = SendRequestAndAnalyzeStatus(devRequest, rp, 100)
        Dim stride As Integer

        Dim inputData(7) As Byte

        stride = 1

        For i = 0 To 8 - 1


            inputData(i) = Runtime.InteropServices.Marshal.ReadByte(devRequest.Buffer, i * stride)
        Next

        Marshal.FreeHGlobal(devRequest.Buffer)
        Return calStatus
    End Function

    ''' <summary>
    ''' Byte 2 of the reply is the per-pin error mask and byte 3 the pin levels. Only pins in
    ''' GpioMask are written to pGpioVal, so the array needs an entry for the highest requested pin.
    ''' Mask 0x5 with levels 0x4 gives pin 0 GPIO_RESET and pin 2 GPIO_SET.
    ''' </summary>
    Public Function ReadGPIO(GpioMask As Byte, pGpioVal As Brg_GpioValT(), ByRef pGpioErrorMask As Byte) _
        As Brg_StatusT
        Dim calStatus As Brg_StatusT
        Dim rp As Integer

        If (IsNothing(pGpioVal) Or (((GpioMask) And &HF) = 0)) Then
            Return (Brg_StatusT.BRG_PARAM_ERR)
        End If
        ' // ----
        If Not m_bStlinkConnected Then
            Return (Brg_StatusT.BRG_NO_STLINK)
        End If
        Dim devRequest As New STLink_DeviceRequestT


        devRequest.CDBByte = Array.CreateInstance(GetType(Byte), STLINK_CMD_SIZE_16)

        devRequest.Sense = Array.CreateInstance(GetType(Byte), DEFAULT_SENSE_LEN)

        devRequest.CDBLength = STLINK_CMD_SIZE_16  ' length of CDB command (10 bytes for DFU10 and 6 byte for DFU01)
        devRequest.CDBByte(0) = STLINK_BRIDGE_COMMAND
        devRequest.CDBByte(1) = STLINK_BRIDGE_READ_GPIO

        devRequest.CDBByte(2) = GpioMask

        devRequest.InputRequest = 1              ' is request a data input (1) or a data output (0)
        devRequest.Buffer = Marshal.AllocHGlobal(8)   ' Call to unmanaged DLL, need to use unmanaged memory
        devRequest.BufferLength = 8              ' size of input/output buffer
        devRequest.SenseLength = DEFAULT_SENSE_LEN   ' sense size of DFU request (0 or 14)

        calStatus = SendRequestAndAnalyzeStatus(devRequest, rp, 100)
        Dim stride As Integer
        Dim inputData(7) As Byte

        stride = 1

        For i = 0 To 8 - 1
            inputData(i) = Runtime.InteropServices.Marshal.ReadByte(devRequest.Buffer, i * stride)
        Next

        Marshal.FreeHGlobal(devRequest.Buffer)
        pGpioErrorMask = inputData(2)
        ' A requested pin flagged in the error mask turns a good transfer into BRG_GPIO_ERR. Pin
        ' values are still filled in after that.
        If (calStatus = Brg_StatusT.BRG_NO_ERR And (((pGpioErrorMask) And GpioMask)) <> 0) Then
            calStatus = Brg_StatusT.BRG_GPIO_ERR
        End If
        For i = 0 To BRG_GPIO_MAX_NB - 1
            If ((((GpioMask) And (1 << i)))) Then
                If ((((inputData(3)) And (1 << i)))) Then
                    pGpioVal(i) = Brg_GpioValT.GPIO_SET
                Else
                    pGpioVal(i) = Brg_GpioValT.GPIO_RESET
                End If

            End If
        Next

        Return calStatus
    End Function

    ''' <summary>
    ''' Builds command byte 3 from the requested pins set to GPIO_SET. Mask 0x3 with GPIO_SET on pin
    ''' 0 and GPIO_RESET on pin 1 sends 0x01. Error handling follows ReadGPIO, through byte 2 of the
    ''' reply.
    ''' </summary>
    Public Function SetResetGPIO(ByVal GpioMask As Byte, ByRef pGpioVal As Brg_GpioValT(),
                                 ByRef pGpioErrorMask As Byte) _
        As Brg_StatusT
        Dim calStatus As Brg_StatusT
        Dim rp As Integer
        If (IsNothing(pGpioVal) Or (((GpioMask) And &HF) = 0)) Then
            Return (Brg_StatusT.BRG_PARAM_ERR)
        End If
        ' // ----
        If Not m_bStlinkConnected Then
            Return (Brg_StatusT.BRG_NO_STLINK)
        End If

        Dim devRequest As New STLink_DeviceRequestT


        devRequest.CDBByte = Array.CreateInstance(GetType(Byte), STLINK_CMD_SIZE_16)

        devRequest.Sense = Array.CreateInstance(GetType(Byte), DEFAULT_SENSE_LEN)

        devRequest.CDBLength = STLINK_CMD_SIZE_16  ' length of CDB command (10 bytes for DFU10 and 6 byte for DFU01)
        devRequest.CDBByte(0) = STLINK_BRIDGE_COMMAND
        devRequest.CDBByte(1) = STLINK_BRIDGE_SET_RESET_GPIO

        devRequest.CDBByte(2) = GpioMask
        For i = 0 To (BRG_GPIO_MAX_NB - 1)
            If ((((GpioMask) And (1 << i)))) Then
                If ((pGpioVal(i) = Brg_GpioValT.GPIO_SET)) Then
                    devRequest.CDBByte(3) = devRequest.CDBByte(3) Or (1 << i)
                End If

            End If
        Next
        devRequest.InputRequest = 1              ' is request a data input (1) or a data output (0)
        devRequest.Buffer = Marshal.AllocHGlobal(8)   ' Call to unmanaged DLL, need to use unmanaged memory
        devRequest.BufferLength = 8              ' size of input/output buffer
        devRequest.SenseLength = DEFAULT_SENSE_LEN   ' sense size of DFU request (0 or 14)

        calStatus = SendRequestAndAnalyzeStatus(devRequest, rp, 100)


        Dim stride As Integer
        Dim inputData(7) As Byte

        stride = 1

        For i = 0 To 8 - 1
            inputData(i) = Runtime.InteropServices.Marshal.ReadByte(devRequest.Buffer, i * stride)
        Next

        Marshal.FreeHGlobal(devRequest.Buffer)
        pGpioErrorMask = inputData(2)
        If (calStatus = Brg_StatusT.BRG_NO_ERR And (((pGpioErrorMask) And GpioMask)) <> 0) Then
            calStatus = Brg_StatusT.BRG_GPIO_ERR
        End If
        Return calStatus
    End Function

    ''' <summary>
    ''' Copies DLC data bytes from dataRx starting at offset dp and divides the timestamp by 1000,
    ''' which gives 0 since GetRxMsgCAN sets TimeStamp to 0. After the loop j equals the DLC, e.g. 8
    ''' for an 8-byte frame, a count relative to dp. The receive thread ignores this return value
    ''' and advances its own offset.
    ''' </summary>
    Private Function ConvertToLongCanMsg(ByRef lMsg As LongCanMsg, ByVal CANMsg As Brg_CanRxMsgT, ByVal dp As Integer, dataRx As Byte()) As Integer

        lMsg.m_bDLC = CANMsg.DLC
        lMsg.m_TxMsg = False
        lMsg.m_dwID = CANMsg.ID
        lMsg.m_dblTime = CANMsg.TimeStamp / 1000.0

        Dim j As Integer
        For j = 0 To CANMsg.DLC - 1             ' could just do a memcpy to move the buffers at once
            lMsg.m_bData(j) = dataRx(dp + j)
        Next
        ' Return the "j" value which is the position of the next message
        Return (j)
    End Function

    ''' <summary>
    ''' Converts the handle to the string key that probeTable and the receive thread's Name use.
    ''' </summary>
    Public Overrides Function _disconnectFromCANProbe(myHandle As Object, lAppHandle As Object) As ChannelConnectionStatusEnum
        Return DisconnectFromCANProbe(CStr(myHandle), lAppHandle)
    End Function

    ''' <summary>
    ''' Tears down everything through CloseAll, then detaches the scan handler that the constructor
    ''' attached.
    ''' </summary>
    Public Overrides Function _disconnectProbe() As Boolean
        CloseAll()
        RemoveHandler RegisterCANProbes, AddressOf mCanIntObj.RegisterCANProbes

        Return True
    End Function
#End Region
End Class
