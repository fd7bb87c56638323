' Drives a light-measuring device through the SkCommIo native library: it opens the device, sends
' short ASCII commands and decodes the binary replies into the public enums and string-based
' result structures. Every command goes through CommandCtr_String, which sends the text, expects a
' two-byte ACK or NAK, then reads the response into the shared ReceiveBuffer and copies its three
' status bytes into SDKStatus. The Chg_ decoders read fields straight out of that buffer, so they
' must run before the next command overwrites it. SK_Connect must succeed first, because it checks
' the model name and stores the two-digit hexadecimal firmware version that later methods compare
' with EXTEND_FEATURE. SK_GetMeasConfig or SK_SetMeasConfig records NowConfig, which
' SK_GetMeasuringResult uses to pick ambient or flash limits. Option Compare Text makes every
' string = comparison in the class case-insensitive, including the checks for the "Under" and
' "Over" markers and the model name.
Option Compare Text

Public Class SDK

    ''' <summary>
    ''' Bit masks for SDKStatus.STA_1, response byte 2. SK_GetDeviceInfo tests ERROR, then BUSY,
    ''' then WARNING in that priority, and tests REMODE for the remote flag. Bits &amp;H20 and
    ''' &amp;H80 have no name here and are not tested.
    ''' </summary>
    Private Enum F_STATUS_1 As Byte

        '' /* SK_Status 上位バイト */
        STA1_BUSY = &H1
        STA1_REMODE = &H2
        STA1_ADJUST = &H4
        STA1_WARNING = &H8
        STA1_ERROR = &H10
        STA1_IDLE = &H40

    End Enum

    ''' <summary>
    ''' Bit masks for SDKStatus.STA_2, response byte 3, consulted only while STA1_BUSY is set.
    ''' STA2_COMMAND is not tested anywhere in this class.
    ''' </summary>
    Private Enum F_STATUS_2 As Byte

        '' /* SK_Status 下位バイト */
        STA2_INIT = &H1
        STA2_COMMAND = &H2
        STA2_DARK = &H4
        STA2_MEAS = &H8
        STA2_CORDLESS_WAIT = &H10
    End Enum


    ''' <summary>
    ''' The numeric values of these configuration enums are sent as digits in the write commands and
    ''' read back with CInt, so their order must match the codes the device uses.
    ''' </summary>
    Public Enum SKF_EXPOSURE_TIME As Integer
        AUTO
        _100MSEC
        _1SEC
    End Enum

    Public Enum SKF_FIELD_OF_VIEW As Integer
        _2DEG
        _10DEG
    End Enum

    Public Enum SKF_MEASURING_METHOD As Integer
        SINGLE_MODE
        CONTINUOUS_MODE
    End Enum

    Public Enum SKF_MEASURING_MODE As Integer
        AMBIENT
        CORDLESS_FLASH
        CORD_FLASH
    End Enum

    ''' <summary>
    ''' Set in SK_GetDeviceInfo from the STA1_REMODE bit, and sent as the digit after "RT" by
    ''' SK_SetRemoteMode.
    ''' </summary>
    Public Enum SKF_REMOTE As Byte
        REMOTE_OFF
        REMOTE_ON
    End Enum

    ''' <summary>
    ''' ResultFlag stays VALUE_NONE unless a full-length NR reply arrives. This lets callers tell a
    ''' filled result from an unfilled one.
    ''' </summary>
    Public Enum SKF_RESULT_VALUE As SByte
        VALUE_NONE
        VALUE_ON
    End Enum

    ''' <summary>
    ''' SK_SetMeasConfig sends value + 1 as two digits, and SK_GetMeasConfig subtracts 1. So _1SEC
    ''' travels as "01" and _1_500SEC as "10".
    ''' </summary>
    Public Enum SKF_SHUTTER_SPEED As Integer
        _1SEC
        _1_2SEC
        _1_4SEC
        _1_8SEC
        _1_15SEC
        _1_30SEC
        _1_60SEC
        _1_125SEC
        _1_250SEC
        _1_500SEC
    End Enum

    ''' <summary>
    ''' These flags match the low five bits of the KEY status byte, and several can be set at once.
    ''' For KEY = &amp;H45, masking with &amp;H1F gives &amp;H05, which is POWER Or MEMORY.
    ''' </summary>
    Public Enum SKF_STATUS_BUTTON As Byte
        POWER = 1
        MEASURING = 2
        MEMORY = 4
        MENU = 8
        PANEL = 16
    End Enum

    ''' <summary>
    ''' Return codes of the public methods. Values from SkCommIo pass through unchanged. The NAK_
    ''' values are built by AckNakReceiveCtrl as ACK_NAK_ERR Or the digit the device sends after the
    ''' NAK, so a second byte of "2" yields NAK_PARAM.
    ''' </summary>
    Public Enum SKF_STATUS_COM As Long
        SUCCESS = 0
        EXECUTE_ERR = &H20210001
        NO_DEVICE = &H20210002
        HANDLE_ERR = &H20210003
        PARAM_ERR = &H20210004
        MEM_ALLOC_ERR = &H20210005
        CREATE_EVENT_ERR = &H20210006
        WAIT_TIMEOUT = &H2021000F
        ACK_NAK_ERR = &H80000000
        NAK_COMMAND = &H80000001
        NAK_PARAM = &H80000002
        NAK_UNSUPPORTED_MODEL = &H80000003
        NAK_UNSUPPORTED_COMMAND = &H80000004
    End Enum

    ''' <summary>
    ''' SK_GetDeviceInfo derives this from the status bytes. IDLE_OUT_MEAS corresponds to the
    ''' warning bit with neither the error bit nor the busy bit set.
    ''' </summary>
    Public Enum SKF_STATUS_DEVICE As Byte
        IDLE
        IDLE_OUT_MEAS
        BUSY_FLASH_STANDBY
        BUSY_MEASURING
        BUSY_INITIALIZING
        BUSY_DARK_CALIBRATION
        ERROR_HW
    End Enum

    ''' <summary>
    ''' Taken from bits 5 and 6 of the KEY byte, so the values 0 to 3 cover every two-bit pattern.
    ''' SK_GetMeasuringResult treats 2 (LOW) as the low range when choosing flash lux limits.
    ''' </summary>
    Public Enum SKF_STATUS_RING As Byte
        UNPOSITIONED
        CAL
        LOW
        HIGH
    End Enum

    Public Structure SKS_CIE1931
        Public x_Value As String
        Public y_Value As String
        Public z_Value As String
    End Structure

    Public Structure SKS_CIE1976
        Public ud_Value As String
        Public vd_Value As String
    End Structure

    Public Structure SKS_COLOR_RENDERING_INDEX
        Public Ra As String
        Public Ri As String()
    End Structure

    Public Structure SKS_COLOR_TEMPERATURE
        Public Tcp As String
        Public Delta_uv As String
    End Structure

    Public Structure SKS_DEVICE_INFO
        Public Status As SKF_STATUS_DEVICE
        Public Remote As SKF_REMOTE
        Public Button As SKF_STATUS_BUTTON
        Public Ring As SKF_STATUS_RING
    End Structure

    Public Structure SKS_DOMINANT_WAVELENGTH
        Public WAVELENGTH As String
        Public EXCITATION_PURITY As String
    End Structure

    Public Structure SKS_ILLUMINANCE
        Public LUX As String
        Public FOOT_CANDLE As String
    End Structure

    ''' <summary>
    ''' Mirrors the device settings and is stored in NowConfig. MeasuringMethod is read from or
    ''' written to the device only when the firmware supports the extended feature set.
    ''' </summary>
    Public Structure SKS_MEAS_CONFIG
        Public MeasuringMode As SKF_MEASURING_MODE
        Public FieldOfView As SKF_FIELD_OF_VIEW
        Public ExposureTime As SKF_EXPOSURE_TIME
        Public ShutterSpeed As SKF_SHUTTER_SPEED
        Public MeasuringMethod As SKF_MEASURING_METHOD
    End Structure

    ''' <summary>
    ''' SK_GetMeasuringResult writes into Ri, SpectralData_1nm, SpectralData_5nm and TM30.HueBins by
    ''' index without allocating them. The caller must size them to at least SKF_CRI_COUNT,
    ''' SKF_WAVELENGTH_1NM_COUNT, SKF_WAVELENGTH_5NM_COUNT and SKF_TM30_BINS_COUNT elements. Most
    ''' values are strings so they can carry "Under", "Over", "N/A" or "---" instead of a number.
    ''' </summary>
    Public Structure SKS_MEAS_RESULT
        Public ResultFlag As SKF_RESULT_VALUE
        Public Tristimulus As SKS_TRISTIMULUS_VALUE
        Public CIE1931 As SKS_CIE1931
        Public CIE1976 As SKS_CIE1976
        Public ColorTemperature As SKS_COLOR_TEMPERATURE
        Public ColorRenditionIndexes As SKS_COLOR_RENDERING_INDEX

        ' for C-7000FY
        Public TM30 As SKS_TM30
        Public SSI As SKS_SSI
        Public TLCI As SKS_TLCI

        Public Illuminance As SKS_ILLUMINANCE
        Public DWL As SKS_DOMINANT_WAVELENGTH
        Public PPFD As String
        Public PeakWavelength As String
        Public SpectralData_1nm As Single()
        Public SpectralData_5nm As Single()
    End Structure

    Public Structure SKS_SSI
        Public SSIt As String
        Public SSId As String
        Public SSI1 As String
        Public SSI2 As String
    End Structure

    Public Structure SKS_TLCI
        Public TLCI As String
        Public TLMF As String
    End Structure

    Public Structure SKS_TM30
        Public Rf As String
        Public Rg As String
        Public HueBins As SKS_TM30_HUE_BIN_VECTOR()
    End Structure

    Public Structure SKS_TM30_HUE_BIN_VECTOR
        Public Test_X As Single
        Public Test_Y As Single
        Public Refer_X As Single
        Public Refer_Y As Single
    End Structure

    Public Structure SKS_TRISTIMULUS_VALUE
        Public X_Value As String
        Public Y_Value As String
        Public Z_Value As String
    End Structure

    ''' <summary>
    ''' Length is used in both directions. Before a receive it holds the capacity, and
    ''' SkCommIo_RecvData updates it by reference to the count received. The drain loop, the length
    ''' checks and Chg_Bin2Str all rely on that count.
    ''' </summary>
    Private Structure SK_COMM_BUFF
        Public Buffer As Byte()
        Public Length As Integer
    End Structure

    ''' <summary>
    ''' Copies of response bytes 2, 3 and 4 from the most recent command. CommandCtr_String
    ''' refreshes them after every response read.
    ''' </summary>
    Private Structure STATUS_CODE
        Public STA_1 As Byte
        Public STA_2 As Byte
        Public KEY As Byte
    End Structure

    ''' <summary>
    ''' Compared with the model name the device returns to "MN", after null characters are stripped.
    ''' Under Option Compare Text the comparison ignores case.
    ''' </summary>
    Private Const CONNECT_MODEL As String = "C-7000"

    '' /* 測定サイズ */
    Private Const MEAS_RESULT_LENGTH As Integer = 2380  ' /* 結果応答数値長 */

    ''' <summary>
    ''' A full "NE" reply must be exactly this many bytes (385), just as "NR" must match
    ''' MEAS_RESULT_LENGTH (2380). Otherwise GetExtendResult leaves the extended fields unfilled.
    ''' </summary>
    Private Const MEAS_EXTEND_RESULT_LENGTH As Integer = &H181S

    '' /* 測定波長 */
    Private Const WAVELENGTH_MIN As Integer = 380                        '' /* 波長最小値 */
    Private Const WAVELENGTH_MAX As Integer = 780                        '' /* 波長最大値 */
    Private Const WAVELENGTH_1NM_STEP As Integer = 1                     '' /* 波長ステップ１nm */
    Private Const WAVELENGTH_5NM_STEP As Integer = 5                     '' /* 波長ステップ5nm */
    ''' <summary>
    ''' With the 380 to 780 range these give 401 one-nanometre points and 81 five-nanometre points.
    ''' Index i maps to 380 + i or 380 + 5 * i nanometres.
    ''' </summary>
    Public Const SKF_WAVELENGTH_1NM_COUNT As Integer =                  ((WAVELENGTH_MAX - WAVELENGTH_MIN) \ WAVELENGTH_1NM_STEP) + 1
    Public Const SKF_WAVELENGTH_5NM_COUNT As Integer =                  ((WAVELENGTH_MAX - WAVELENGTH_MIN) \ WAVELENGTH_5NM_STEP) + 1

    '' /* 演色評価数 */
    Public Const SKF_CRI_COUNT As Integer = &HF

    '' /* TM-30 Hue bin section count */
    Public Const SKF_TM30_BINS_COUNT As Integer = 16

    ''' <summary>
    ''' AckNakReceiveCtrl compares byte 0 of the two-byte reply with ACK_CODE. Any other first byte
    ''' is treated as a NAK.
    ''' </summary>
    Private Const ACK_CODE As Byte = &H6 's '' /* ACKコード */

    Private Const NAK_CODE As Byte = &H15S '' /* NAKコード */

    ''' <summary>
    ''' As an Integer literal, &amp;HFFFFFFFF is -1. DeviceID holds it whenever no device is open.
    ''' </summary>
    Private Const NONE_DEVICE As Integer = &HFFFFFFFF    '' /* NONEデバイス */

    ''' <summary>
    ''' Passed by reference to SkCommIo_OpenDevice on every connect.
    ''' </summary>
    Private Const TERGET_DRIVER As Integer = 13             '' /* 20 *//* ターゲットドライバー */

    '' /* コマンドバッファ最大長 */
    Private Const MAX_CMDBUF_SIZE As Integer = 64

    '' /* 受信バッファサイズ */
    Private Const MAX_RESBUF_SIZE As Integer = 4160

    '' /* タイムアウト時間 */
    Private Const TIME_OUT As Long = 5000

    '' /* 拡張機能サポート */
    Private Const EXTEND_FEATURE As String = "25"


    ''' <summary>
    ''' These are lower and upper bounds for Chg_Sng2Str, Chg_Dbl2Str and Chg_Sng2Lux. A reading
    ''' strictly outside a pair becomes "Under" or "Over", while a value equal to a bound still
    ''' prints as a number. The ambient CCT lower bound also gates TM-30 and SSI in GetExtendResult,
    ''' even in flash mode.
    ''' </summary>
    Private Const LIMITO_LOW_CCT_AMBIENT As Single = 1563.0!
    Private Const LIMITO_HIGH_CCT_AMBIENT As Single = 100000.0!

    Private Const LIMITO_LOW_CCT_FLASH As Single = 2500.0!
    Private Const LIMITO_HIGH_CCT_FLASH As Single = 100000.0!

    Private Const LIMIT_LOW_CCT_TLCI As Single = 1600.0!
    Private Const LIMIT_HIGH_CCT_TLCI As Single = 16000.0!

    Private Const LIMIT_HIGH_CCT_TM30 As Single = 20000.0!

    Private Const LIMITO_LOW_DUV As Single = -0.1!
    Private Const LIMITO_HIGH_DUV As Single = 0.1!

    Private Const LIMITO_LOW_LX As Single = 1.0!
    Private Const LIMITO_HIGH_LX As Single = 200000.0!

    Private Const LIMITO_LOW_FC As Single = 0.093!
    Private Const LIMITO_HIGH_FC As Single = 18580.607!

    ''' <summary>
    ''' Flash-mode illuminance limits. The L_ pairs apply when the ring field reads 2 and the H_
    ''' pairs apply otherwise; the two lux ranges overlap between 580 and 640.
    ''' </summary>
    Private Const LIMITO_LOW_L_LXS As Single = 20.0!
    Private Const LIMITO_HIGH_L_LXS As Single = 640.0!

    Private Const LIMITO_LOW_L_FCS As Single = 1.858!
    Private Const LIMITO_HIGH_L_FCS As Single = 59.458!

    Private Const LIMITO_LOW_H_LXS As Single = 580.0!
    Private Const LIMITO_HIGH_H_LXS As Single = 20500.0!

    Private Const LIMITO_LOW_H_FCS As Single = 53.884!
    Private Const LIMITO_HIGH_H_FCS As Single = 1904.512!

    Private Const LIMITO_LOW_CRI As Single = -100!
    Private Const LIMITO_HIGH_CRI As Single = 100.0!

    Private Const LIMITO_LOW_DWL As Single = -780.0!
    Private Const LIMITO_HIGH_DWL As Single = 780.0!

    Private Const LIMITO_LOW_PE As Single = 0.0!
    Private Const LIMITO_HIGH_PE As Single = 100.0!

    Private Const LIMITO_LOW_PEAKWL As Single = 380.0!
    Private Const LIMITO_HIGH_PEAKWL As Single = 780.0!

    Private Const LIMITO_LOW_CIE As Single = 0.0!
    Private Const LIMITO_HIGH_CIE As Single = 1.0!

    Private Const LIMITO_LOW_TRIST As Double = 0.0#
    Private Const LIMITO_HIGH_TRIST As Double = 1000000.0#

    Private Const LIMITO_LOW_PPFD As Double = 0.0#
    Private Const LIMITO_HIGH_PPFD As Double = 9999.9!

    Private Const LIMIT_LOW_TM30_RF As Single = 0.0!
    Private Const LIMIT_HIGH_TM30_RF As Single = 100.0!

    Private Const LIMIT_LOW_TM30_RG As Single = 0.0!
    Private Const LIMIT_HIGH_TM30_RG As Single = 200.0!

    Private Const LIMIT_LOW_SSI As Single = 0.0!
    Private Const LIMIT_HIGH_SSI As Single = 100.0!

    Private Const LIMIT_LOW_TLCI As Single = 0.0!
    Private Const LIMIT_HIGH_TLCI As Single = 100.0!

    Private Const LIMIT_LOW_TLMF As Single = 0.0!
    Private Const LIMIT_HIGH_TLMF As Single = 100.0!

    Private Const CALCUL_LIMITO_1960_U As Double = 0.3333
    ''' <summary>
    ''' When the formatted lux is numeric and below this value, SK_GetMeasuringResult replaces all
    ''' colour results with "Under".
    ''' </summary>
    Private Const CALCUL_LIMITO_LX As Double = 5.0#

    ''' <summary>
    ''' The same strings are compared later to detect out-of-range fields, so changing them also
    ''' changes those checks.
    ''' </summary>
    Private Const LIMITO_LOW_MESSAGE As String = "Under"
    Private Const LIMITO_HIGH_MESSAGE As String = "Over"

    ''' <summary>
    ''' "N/A" marks extended results on firmware older than EXTEND_FEATURE. "---" marks SSI1, SSI2
    ''' or TLMF when the device flags them as empty with an ASCII '0'.
    ''' </summary>
    Private Const NOT_AVAILABLE_MESSAGE As String = "N/A"
    Private Const NONE_DATA_MESSAGE As String = "---"

    Private Const FW_MAIN_VERSION As Integer = &HD

#Region "MS-DOS API(Lib)"
    ''' <summary>
    ''' OpenDevice fills the handle by reference. SendData and RecvData take the first array element
    ''' by reference, so the library works on the array from that element on, and the length is
    ''' passed by reference.
    ''' </summary>
    Private Declare Function SkCommIo_OpenDevice Lib "SkCommIo" (ByRef hSkDevice As Integer, ByRef iTergetDriver As Integer) As Integer
    Private Declare Function SkCommIo_CloseDevice Lib "SkCommIo" (ByVal hSkDevice As Integer) As Integer
    Private Declare Function SkCommIo_SendData Lib "SkCommIo" (ByVal hSkDevice As Integer, ByRef pBuffer As Byte, ByRef pLen As Integer, ByVal dwTimeout As Integer) As Integer
    Private Declare Function SkCommIo_RecvData Lib "SkCommIo" (ByVal hSkDevice As Integer, ByRef pBuffer As Byte, ByRef pLen As Integer, ByVal dwTimeout As Integer) As Integer
#End Region

#Region "Win32 API(Kernel)"
    ''' <summary>
    ''' RtlMoveMemory copies raw bytes into a Single or Double, reinterpreting the bit pattern
    ''' without any numeric conversion.
    ''' </summary>
    Private Declare Sub Byte2Single Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination As Single, ByRef Source As Byte, ByVal Length As Short)
    Private Declare Sub Byte2Double Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination As Double, ByRef Source As Byte, ByVal Length As Short)
#End Region

#Region "変数定義"

    Private DeviceID As Integer = NONE_DEVICE
    Private TergetDriver As Integer = TERGET_DRIVER

    ''' <summary>
    ''' Set by SK_GetMeasConfig and SK_SetMeasConfig. Before either runs it is all zero, which
    ''' SK_GetMeasuringResult reads as AMBIENT mode.
    ''' </summary>
    Private NowConfig As SKS_MEAS_CONFIG    '' /* Now Configuration */
    ''' <summary>
    ''' Shared by every command. Responses land here, and all Chg_ decoders read from it, so a
    ''' decoded value is valid only until the next command runs.
    ''' </summary>
    Private ReceiveBuffer As SK_COMM_BUFF
    Private SDKStatus As STATUS_CODE
    Private ReceiveTimeout As Integer = TIME_OUT
    Private SendTimeout As Integer = TIME_OUT

    ''' <summary>
    ''' Holds two hexadecimal digits from the "FV" reply, and is empty until SK_Connect passes the
    ''' model check. The CInt("&amp;H" &amp; FW_Version) comparisons elsewhere need those digits, so
    ''' a successful SK_Connect must come first.
    ''' </summary>
    Private FW_Version As String = ""

#End Region

#Region " PUBLIC Function "

    ''' <summary>
    ''' VB array bounds are inclusive, so this allocates MAX_RESBUF_SIZE + 1 bytes. Receives still
    ''' advertise only MAX_RESBUF_SIZE as the capacity.
    ''' </summary>
    Public Sub New()
        ReceiveBuffer.Buffer = New Byte(MAX_RESBUF_SIZE) {} '' 受信データ格納バッファ
    End Sub

    ''' <summary>
    ''' Closes any handle already open, opens the device, discards stale input, then checks the
    ''' model and firmware. Returns SUCCESS or the first failing status.
    ''' </summary>
    Public Function SK_Connect() As Long
        Dim CommResult As Long
        If (Not (DeviceID = NONE_DEVICE)) Then '
            CommResult = SkCommIo_CloseDevice(DeviceID)
        End If
        CommResult = SkCommIo_OpenDevice(DeviceID, TergetDriver)
        If (CommResult = SDK.SKF_STATUS_COM.SUCCESS) Then
            ' Drains bytes left in the device by reading with a short timeout of 10. It stops when
            ' a read returns no data, or fails with anything other than SUCCESS or WAIT_TIMEOUT.
            ' This keeps leftover output from being read as the ACK of the first real command.
            Do
                ReceiveBuffer.Length = MAX_RESBUF_SIZE
                CommResult = SkCommIo_RecvData(DeviceID, ReceiveBuffer.Buffer(0), ReceiveBuffer.Length, 10)
            Loop While (((CommResult = SDK.SKF_STATUS_COM.SUCCESS) Or (CommResult = SDK.SKF_STATUS_COM.WAIT_TIMEOUT)) AndAlso
                                                                                    (Not (ReceiveBuffer.Length = 0)))
            CommResult = C7000_CheckConnectModelName()
            ' A device that fails the model or firmware check is closed again, so no handle stays
            ' recorded for a failed connect.
            If (Not (CommResult = SDK.SKF_STATUS_COM.SUCCESS)) Then
                SK_Disconnect()
            End If
        End If
        Return CommResult
    End Function

    ''' <summary>
    ''' Closes the handle even when DeviceID is already NONE_DEVICE, and always resets it so a later
    ''' SK_Connect does not close it again.
    ''' </summary>
    Public Function SK_Disconnect() As Long
        Dim ReturnStatus As Long
        ReturnStatus = SkCommIo_CloseDevice(DeviceID)
        DeviceID = NONE_DEVICE
        Return ReturnStatus
    End Function

    ''' <summary>
    ''' Sends "ST" and derives the result from the bytes CommandCtr_String copied into SDKStatus.
    ''' DeviceInfo is changed only when the command succeeds.
    ''' </summary>
    Public Function SK_GetDeviceInfo(ByRef DeviceInfo As SKS_DEVICE_INFO) As Long
        Dim ReturnStatus As Long

        ReturnStatus = CommandCtr_String("ST", ReceiveBuffer)
        If (ReturnStatus = SDK.SKF_STATUS_COM.SUCCESS) Then

            '' /* Check STA_1 */
            If ((SDKStatus.STA_1 And F_STATUS_1.STA1_ERROR) <> 0) Then
                ' The error bit wins over every other bit. With BUSY set, the STA_2 bits are
                ' checked in the order init, dark, cordless wait, measuring. If none of them is
                ' set, Status keeps whatever value the caller passed in.
                DeviceInfo.Status = SKF_STATUS_DEVICE.ERROR_HW
            ElseIf ((SDKStatus.STA_1 And F_STATUS_1.STA1_BUSY) <> 0) Then

                '' /* Check STA_2 */
                If ((SDKStatus.STA_2 And F_STATUS_2.STA2_INIT) <> 0) Then
                    DeviceInfo.Status = SKF_STATUS_DEVICE.BUSY_INITIALIZING
                ElseIf ((SDKStatus.STA_2 And F_STATUS_2.STA2_DARK) <> 0) Then
                    DeviceInfo.Status = SKF_STATUS_DEVICE.BUSY_DARK_CALIBRATION
                ElseIf ((SDKStatus.STA_2 And F_STATUS_2.STA2_CORDLESS_WAIT) <> 0) Then
                    DeviceInfo.Status = SKF_STATUS_DEVICE.BUSY_FLASH_STANDBY
                ElseIf ((SDKStatus.STA_2 And F_STATUS_2.STA2_MEAS) <> 0) Then
                    DeviceInfo.Status = SKF_STATUS_DEVICE.BUSY_MEASURING
                End If
            ElseIf ((SDKStatus.STA_1 And F_STATUS_1.STA1_WARNING) <> 0) Then
                DeviceInfo.Status = SKF_STATUS_DEVICE.IDLE_OUT_MEAS
            Else
                DeviceInfo.Status = SKF_STATUS_DEVICE.IDLE
            End If
            ' IIf evaluates both branches and returns Object, which is converted back to
            ' SKF_REMOTE on assignment.
            DeviceInfo.Remote = IIf(((SDKStatus.STA_1 And F_STATUS_1.STA1_REMODE) = 0), SKF_REMOTE.REMOTE_OFF, SKF_REMOTE.REMOTE_ON)
            ' For KEY = &H45, Button becomes &H05 and Ring becomes (&H40 >> 5) = 2, which is LOW.
            DeviceInfo.Button = (SDKStatus.KEY And &H1F&)
            DeviceInfo.Ring = (CByte((SDKStatus.KEY And &H60&) >> 5))

        End If
        Return ReturnStatus

    End Function

    ''' <summary>
    ''' Sends "RT0" or "RT1", built from the numeric value of the enum.
    ''' </summary>
    Public Function SK_SetRemoteMode(ByVal RemoteMode As SKF_REMOTE) As Long

        Return CommandCtr_String("RT" & CInt(RemoteMode).ToString(), ReceiveBuffer)

    End Function

    ''' <summary>
    ''' Reads the settings one command per step, with RetryCount serving as the step index, not a
    ''' retry count. Steps 0 to 3 always run, and step 4 runs only when FW_Version is at least
    ''' hexadecimal 25. The loop stops at the first failure and leaves the later fields of
    ''' MeasConfig untouched, but NowConfig is updated either way.
    ''' </summary>
    Public Function SK_GetMeasConfig(ByRef MeasConfig As SKS_MEAS_CONFIG) As Long
        Dim RetryCount As Integer = 0
        Dim CommResult As Long
        Dim FuncMax As Integer = 3
        ' Both sides parse as hexadecimal, so firmware "25" compares as 37 and "2A" as 42.
        If CInt("&H" & FW_Version) >= CInt("&H" & EXTEND_FEATURE) Then
            FuncMax = 4
        End If

        Do
            Select Case RetryCount
                Case 0
                    ' View of Angle
                    CommResult = CommandCtr_String("AGr", ReceiveBuffer)
                    If CommResult = SDK.SKF_STATUS_COM.SUCCESS Then
                        ' Chg_Bin2Str returns the reply payload from byte 5 on, and CInt turns
                        ' that digit text into the enum value.
                        MeasConfig.FieldOfView = CInt(Chg_Bin2Str())
                    End If

                Case 1
                    ' Measuring mode
                    CommResult = CommandCtr_String("MMr", ReceiveBuffer)
                    If CommResult = SDK.SKF_STATUS_COM.SUCCESS Then
                        MeasConfig.MeasuringMode = CInt(Chg_Bin2Str())
                    End If

                Case 2
                    ' Measuring time
                    CommResult = CommandCtr_String("AMr", ReceiveBuffer)
                    If CommResult = SDK.SKF_STATUS_COM.SUCCESS Then
                        MeasConfig.ExposureTime = CInt(Chg_Bin2Str())
                    End If

                Case 3
                    ' Shutter Speed
                    CommResult = CommandCtr_String("SSr", ReceiveBuffer)
                    If CommResult = SDK.SKF_STATUS_COM.SUCCESS Then
                        ' For reply text such as "0,05", characters 2 and 3 give "05", and
                        ' subtracting 1 gives 4, which is _1_15SEC. MeasuringMethod is set to
                        ' SINGLE_MODE here so older firmware still gets a value; step 4 overwrites
                        ' it when supported.
                        MeasConfig.ShutterSpeed = (CInt(Chg_Bin2Str().Substring(2, 2)) - 1)
                        MeasConfig.MeasuringMethod = SKF_MEASURING_METHOD.SINGLE_MODE
                    End If

                Case 4
                    ' Measuring method Function
                    CommResult = CommandCtr_String("SCr", ReceiveBuffer)
                    If CommResult = SDK.SKF_STATUS_COM.SUCCESS Then
                        ' Only the first character of the reply is used as the method digit.
                        MeasConfig.MeasuringMethod = CInt(Chg_Bin2Str().Substring(0, 1))
                    End If
            End Select
            RetryCount += 1
        Loop Until ((Not CommResult = SDK.SKF_STATUS_COM.SUCCESS) Or (RetryCount > FuncMax))

        NowConfig = MeasConfig
        Return CommResult
    End Function

    ''' <summary>
    ''' Writes the settings in the same step order, with the same stop-on-failure rule, as
    ''' SK_GetMeasConfig. NowConfig takes the requested values even if a step failed.
    ''' </summary>
    Public Function SK_SetMeasConfig(ByVal MeasConfig As SKS_MEAS_CONFIG) As Long
        Dim RetryCount As Integer = 0
        Dim CommResult As Long
        Dim FuncMax As Integer = 3
        If CInt("&H" & FW_Version) >= CInt("&H" & EXTEND_FEATURE) Then
            FuncMax = 4
        End If
        Do
            Select Case RetryCount
                Case 0
                    ' View of Angle
                    CommResult = CommandCtr_String("AGw," & CInt(MeasConfig.FieldOfView).ToString(), ReceiveBuffer)

                Case 1
                    ' Measuring mode function
                    CommResult = CommandCtr_String("MMw," & CInt(MeasConfig.MeasuringMode).ToString(), ReceiveBuffer)

                Case 2
                    ' Measuring time
                    CommResult = CommandCtr_String("AMw," & CInt(MeasConfig.ExposureTime).ToString(), ReceiveBuffer)

                Case 3
                    ' Shutter speed
                    CommResult = CommandCtr_String("SSw,0," & (MeasConfig.ShutterSpeed + 1).ToString("00"), ReceiveBuffer)

                Case 4
                    ' Single/Continued Mode Function
                    CommResult = CommandCtr_String(String.Format("SCw,{0},00000", CInt(MeasConfig.MeasuringMethod).ToString("0")), ReceiveBuffer)
            End Select
            RetryCount += 1
        Loop Until ((Not CommResult = SDK.SKF_STATUS_COM.SUCCESS) Or (RetryCount > FuncMax))
        NowConfig = MeasConfig
        Return CommResult
    End Function

    ''' <summary>
    ''' Sends an "RM" command and returns only its status. The measured values are fetched with a
    ''' separate "NR" command in SK_GetMeasuringResult.
    ''' </summary>
    Public Function SK_StartMeasuring() As Long
        Return CommandCtr_String("RM0", ReceiveBuffer)
    End Function

    Public Function SK_StopStandby() As Long
        Return CommandCtr_String("RM1", ReceiveBuffer)
    End Function

    ''' <summary>
    ''' Sends "NR" and fills MeasResult only when the reply is exactly MEAS_RESULT_LENGTH bytes. On
    ''' any other status or length, ResultFlag is VALUE_NONE and the other fields keep their
    ''' previous contents. Fields are read as big-endian numbers at fixed offsets and range-checked
    ''' into strings. Several override passes then replace dependent fields with "Under" or "Over"
    ''' before the extended results are added.
    ''' </summary>
    Public Function SK_GetMeasuringResult(ByRef MeasResult As SKS_MEAS_RESULT) As Long
        Dim ReturnStatus As Long
        Dim PeakValue As Single = 0.0!
        Dim lim_flag As Integer = 0

        ReturnStatus = CommandCtr_String("NR", ReceiveBuffer)
        MeasResult.ResultFlag = SKF_RESULT_VALUE.VALUE_NONE

        If ((ReturnStatus = SDK.SKF_STATUS_COM.SUCCESS) AndAlso (MEAS_RESULT_LENGTH = ReceiveBuffer.Length)) Then
            MeasResult.ResultFlag = SKF_RESULT_VALUE.VALUE_ON

            ' NowConfig decides the CCT and lux limits. It reflects the device mode only after
            ' SK_GetMeasConfig or SK_SetMeasConfig has run.
            If (NowConfig.MeasuringMode = SDK.SKF_MEASURING_MODE.AMBIENT) Then
                MeasResult.ColorTemperature.Tcp = Chg_Sng2Str(Chg_Bin2Sng(&H32S), LIMITO_LOW_CCT_AMBIENT, LIMITO_HIGH_CCT_AMBIENT, 0) ' 0
                MeasResult.ColorTemperature.Delta_uv = Chg_Sng2Str(Chg_Bin2Sng(&H37S), LIMITO_LOW_DUV, LIMITO_HIGH_DUV, 4) '4
                MeasResult.Illuminance.LUX = Chg_Sng2Lux(Chg_Bin2Sng(&H10FS), LIMITO_LOW_LX, LIMITO_HIGH_LX) '1
                MeasResult.Illuminance.FOOT_CANDLE = Chg_Sng2Lux(Chg_Bin2Sng(&H114S), LIMITO_LOW_FC, LIMITO_HIGH_FC) '2
            Else
                MeasResult.ColorTemperature.Tcp = Chg_Sng2Str(Chg_Bin2Sng(&H32S), LIMITO_LOW_CCT_FLASH, LIMITO_HIGH_CCT_FLASH, 0) ' 0
                MeasResult.ColorTemperature.Delta_uv = Chg_Sng2Str(Chg_Bin2Sng(&H37S), LIMITO_LOW_DUV, LIMITO_HIGH_DUV, 4) '4
                ' calc lux limito flash
                If (2 = CByte(((SDKStatus.KEY And &H60&) >> 5))) Then
                    MeasResult.Illuminance.LUX = Chg_Sng2Lux(Chg_Bin2Sng(&H10FS), LIMITO_LOW_L_LXS, LIMITO_HIGH_L_LXS)
                    MeasResult.Illuminance.FOOT_CANDLE = Chg_Sng2Lux(Chg_Bin2Sng(&H114S), LIMITO_LOW_L_FCS, LIMITO_HIGH_L_FCS)
                Else
                    MeasResult.Illuminance.LUX = Chg_Sng2Lux(Chg_Bin2Sng(&H10FS), LIMITO_LOW_H_LXS, LIMITO_HIGH_H_LXS)
                    MeasResult.Illuminance.FOOT_CANDLE = Chg_Sng2Lux(Chg_Bin2Sng(&H114S), LIMITO_LOW_H_FCS, LIMITO_HIGH_H_FCS)
                End If

            End If
            ' Tristimulus values are 8-byte doubles read with Chg_Bin2Dbl and spaced 9 bytes
            ' apart. The neighbouring fields are 4-byte singles spaced 5 bytes apart.
            MeasResult.Tristimulus.X_Value = Chg_Dbl2Str(Chg_Bin2Dbl(&H119S), LIMITO_LOW_TRIST, LIMITO_HIGH_TRIST, 4)  '3
            MeasResult.Tristimulus.Y_Value = Chg_Dbl2Str(Chg_Bin2Dbl(&H122S), LIMITO_LOW_TRIST, LIMITO_HIGH_TRIST, 4)   '4>3>2
            MeasResult.Tristimulus.Z_Value = Chg_Dbl2Str(Chg_Bin2Dbl(&H12BS), LIMITO_LOW_TRIST, LIMITO_HIGH_TRIST, 4)   '3

            MeasResult.CIE1931.x_Value = Chg_Sng2Str(Chg_Bin2Sng(&H134S), LIMITO_LOW_CIE, LIMITO_HIGH_CIE, 4) '4
            MeasResult.CIE1931.y_Value = Chg_Sng2Str(Chg_Bin2Sng(&H139S), LIMITO_LOW_CIE, LIMITO_HIGH_CIE, 4) '4
            ' z is derived, not read. For x = 0.3127 and y = 0.3290, it is 1 - 0.3127 - 0.3290 =
            ' 0.3583. If either input is a marker, the marker is copied instead, with Under taking
            ' precedence over Over.
            If (MeasResult.CIE1931.x_Value = LIMITO_LOW_MESSAGE) Or (MeasResult.CIE1931.y_Value = LIMITO_LOW_MESSAGE) Then
                MeasResult.CIE1931.z_Value = LIMITO_LOW_MESSAGE
            ElseIf (MeasResult.CIE1931.x_Value = LIMITO_HIGH_MESSAGE) Or (MeasResult.CIE1931.y_Value = LIMITO_HIGH_MESSAGE) Then
                MeasResult.CIE1931.z_Value = LIMITO_HIGH_MESSAGE
            Else
                MeasResult.CIE1931.z_Value = (1.0! - CType(MeasResult.CIE1931.x_Value, Single) - CType(MeasResult.CIE1931.y_Value, Single)).ToString("F4")   '4
            End If
            MeasResult.CIE1976.ud_Value = Chg_Sng2Str(Chg_Bin2Sng(&H148S), LIMITO_LOW_CIE, LIMITO_HIGH_CIE, 4) '4
            MeasResult.CIE1976.vd_Value = Chg_Sng2Str(Chg_Bin2Sng(&H14DS), LIMITO_LOW_CIE, LIMITO_HIGH_CIE, 4) '4

            MeasResult.DWL.WAVELENGTH = Chg_Sng2Str(Chg_Bin2Sng(&H152S), LIMITO_LOW_DWL, LIMITO_HIGH_DWL, 0) '0
            MeasResult.DWL.EXCITATION_PURITY = Chg_Sng2Str(Chg_Bin2Sng(&H157S), LIMITO_LOW_PE, LIMITO_HIGH_PE, 1)

            MeasResult.ColorRenditionIndexes.Ra = Chg_Sng2Str(Chg_Bin2Sng(&H15CS), LIMITO_LOW_CRI, LIMITO_HIGH_CRI, 1) ' 1
            For iCnt As Integer = 0 To 14
                ' The 15 special rendering indexes sit 5 bytes apart from &H161, so Ri(14) is read
                ' at &H161 + 70 = &H1A7.
                MeasResult.ColorRenditionIndexes.Ri(iCnt) = Chg_Sng2Str(Chg_Bin2Sng(&H161S + iCnt * 5), LIMITO_LOW_CRI, LIMITO_HIGH_CRI, 1) ' 1
            Next

            ' lim_flag records the lux state for later steps: 0 in range, 1 below, 2 above. It
            ' becomes 3 later if lux is numeric but under CALCUL_LIMITO_LX.
            If (MeasResult.Illuminance.LUX = LIMITO_LOW_MESSAGE) Then
                lim_flag = 1
            ElseIf (MeasResult.Illuminance.LUX = LIMITO_HIGH_MESSAGE) Then
                lim_flag = 2
            End If

            ' Spectral points are packed 4 bytes apart with no gap. When lux is out of range,
            ' every point is forced to 0 (Under) or 9999.9 (Over).
            For iCnt As Integer = 0 To SKF_WAVELENGTH_5NM_COUNT - 1
                MeasResult.SpectralData_5nm(iCnt) = Chg_Bin2Sng(&H1ACS + iCnt * 4)
                If (lim_flag = 1) Then
                    MeasResult.SpectralData_5nm(iCnt) = 0.0!
                ElseIf (lim_flag = 2) Then
                    MeasResult.SpectralData_5nm(iCnt) = 9999.9!
                End If
            Next

            For iCnt As Integer = 0 To SKF_WAVELENGTH_1NM_COUNT - 1
                MeasResult.SpectralData_1nm(iCnt) = Chg_Bin2Sng(&H2F1S + iCnt * 4)
                If (lim_flag = 1) Then
                    MeasResult.SpectralData_1nm(iCnt) = 0.0!
                ElseIf (lim_flag = 2) Then
                    MeasResult.SpectralData_1nm(iCnt) = 9999.9!
                End If

                ' The peak search keeps the first strictly larger value, so ties resolve to the
                ' shorter wavelength. If no value exceeds 0, PeakWavelength is not assigned and
                ' keeps its previous content. In the Over case every point equals 9999.9, so the
                ' peak becomes 380.
                If (PeakValue < MeasResult.SpectralData_1nm(iCnt)) Then
                    PeakValue = MeasResult.SpectralData_1nm(iCnt)
                    MeasResult.PeakWavelength = (WAVELENGTH_MIN + iCnt).ToString()
                End If
            Next

            MeasResult.PPFD = Chg_Sng2Str(Chg_Bin2Sng(&H948S), LIMITO_LOW_PPFD, LIMITO_HIGH_PPFD, 1)

            ' IsNumeric guards the conversion because LUX may hold a marker string. A numeric
            ' reading below 5, such as "4.8", sets all colour fields to Under and sets lim_flag to
            ' 3, which then also governs the extended results.
            If (IsNumeric(MeasResult.Illuminance.LUX) = True) Then
                If (CALCUL_LIMITO_LX > CType(MeasResult.Illuminance.LUX, Double)) Then
                    MeasResult.ColorTemperature.Tcp = LIMITO_LOW_MESSAGE
                    MeasResult.ColorTemperature.Delta_uv = LIMITO_LOW_MESSAGE
                    MeasResult.CIE1931.x_Value = LIMITO_LOW_MESSAGE
                    MeasResult.CIE1931.y_Value = LIMITO_LOW_MESSAGE
                    MeasResult.CIE1931.z_Value = LIMITO_LOW_MESSAGE
                    MeasResult.CIE1976.ud_Value = LIMITO_LOW_MESSAGE
                    MeasResult.CIE1976.vd_Value = LIMITO_LOW_MESSAGE
                    MeasResult.DWL.WAVELENGTH = LIMITO_LOW_MESSAGE
                    MeasResult.DWL.EXCITATION_PURITY = LIMITO_LOW_MESSAGE
                    MeasResult.ColorRenditionIndexes.Ra = LIMITO_LOW_MESSAGE
                    For iCnt As Integer = 0 To 14
                        MeasResult.ColorRenditionIndexes.Ri(iCnt) = LIMITO_LOW_MESSAGE
                    Next
                    lim_flag = 3
                End If
            End If

            ' A CCT marker is copied into Delta_uv, Ra and every Ri, overriding any numbers
            ' already read for them.
            If ((LIMITO_LOW_MESSAGE = MeasResult.ColorTemperature.Tcp) Or (LIMITO_HIGH_MESSAGE = MeasResult.ColorTemperature.Tcp)) Then
                MeasResult.ColorTemperature.Delta_uv = MeasResult.ColorTemperature.Tcp
                MeasResult.ColorRenditionIndexes.Ra = MeasResult.ColorTemperature.Tcp
                For iCnt As Integer = 0 To 14
                    MeasResult.ColorRenditionIndexes.Ri(iCnt) = MeasResult.ColorTemperature.Tcp
                Next
            End If

            ' An out-of-range X tristimulus value replaces PeakWavelength with the same marker.
            If ((LIMITO_LOW_MESSAGE = MeasResult.Tristimulus.X_Value) Or (LIMITO_HIGH_MESSAGE = MeasResult.Tristimulus.X_Value)) Then
                MeasResult.PeakWavelength = MeasResult.Tristimulus.X_Value
            End If
            '' /** SSI,TLCI,TM-30

            ReturnStatus = GetExtendResult(MeasResult, lim_flag)

        End If

        ' The returned status is that of the extended query, not the NR status. On firmware
        ' without the extension it is 0 (SUCCESS), because the local CommResult in GetExtendResult
        ' starts at zero.
        Return ReturnStatus
    End Function
    ''' <summary>
    ''' Fetches the TM-30, SSI and TLCI values with "NE" when FW_Version is at least hexadecimal 25.
    ''' Otherwise it marks them "N/A" and zeroes the hue bins without contacting the device. The
    ''' lim_flag from SK_GetMeasuringResult selects parsing (0), all Under (1 or 3) or all Over (2).
    ''' It runs last because "NE" overwrites ReceiveBuffer, after which the NR fields can no longer
    ''' be decoded. If "NE" fails or its reply is not 385 bytes, the extended fields are left
    ''' unchanged.
    ''' </summary>
    Private Function GetExtendResult(ByRef MeasResult As SKS_MEAS_RESULT, ByVal lim_flag As Integer) As Long
        Dim CommResult As Long

        If CInt("&H" & FW_Version) >= CInt("&H" & EXTEND_FEATURE) Then

            CommResult = CommandCtr_String("NE", ReceiveBuffer)

            If ((CommResult = SKF_STATUS_COM.SUCCESS) And (ReceiveBuffer.Length = MEAS_EXTEND_RESULT_LENGTH)) Then

                ' An ASCII '0' (&H30) at these offsets flags the value as absent. The resulting
                ' flag is 0 for empty and 1 for present.
                Dim SSI1_EMP As Integer = If((ReceiveBuffer.Buffer(&H159) = &H30S), 0, 1)
                Dim SSI2_EMP As Integer = If((ReceiveBuffer.Buffer(&H160) = &H30S), 0, 1)
                Dim TLMF_EMP As Integer = If((ReceiveBuffer.Buffer(&H16C) = &H30S), 0, 1)
                Dim cct_val As Single = 0.0

                If (lim_flag = 0) Then

                    ' The Tcp markers become sentinel numbers so one comparison chain can handle
                    ' them. Under maps to -1 and Over to 999999.9, and each falls outside every
                    ' window below.
                    If (MeasResult.ColorTemperature.Tcp = LIMITO_LOW_MESSAGE) Then
                        cct_val = -1.0
                    ElseIf (MeasResult.ColorTemperature.Tcp = LIMITO_HIGH_MESSAGE) Then
                        cct_val = 999999.9
                    Else
                        cct_val = CType(MeasResult.ColorTemperature.Tcp, Single)
                    End If

                    '' check lower limit
                    If (cct_val < LIMITO_LOW_CCT_AMBIENT) Then
                        ' Each metric has its own CCT window: TM-30 uses 1563 to 20000, SSI 1563
                        ' to 100000, and TLCI 1600 to 16000. For a Tcp of 18000, TM-30 and SSI are
                        ' parsed while TLCI reports Over.
                        SetTM30Warn(MeasResult, 0)
                    ElseIf (cct_val > LIMIT_HIGH_CCT_TM30) Then
                        SetTM30Warn(MeasResult, 1)
                    Else
                        MeasResult.TM30.Rf = Chg_Sng2Str(Chg_Bin2Sng(&H5), LIMIT_LOW_TM30_RF, LIMIT_HIGH_TM30_RF, 0) ' Rf
                        MeasResult.TM30.Rg = Chg_Sng2Str(Chg_Bin2Sng(&HA), LIMIT_LOW_TM30_RG, LIMIT_HIGH_TM30_RG, 0) ' Rg
                        ' The 16 hue bins take 20 bytes each, starting at &HF. Within a bin,
                        ' reference x, reference y, test x and test y follow 5 bytes apart, so
                        ' Test_Y of bin 1 is at 20 + &H1E = &H32.
                        For iCnt As Integer = 0 To 15
                            MeasResult.TM30.HueBins(iCnt).Refer_X = Chg_Bin2Sng(iCnt * &H14S + &HFS)
                            MeasResult.TM30.HueBins(iCnt).Refer_Y = Chg_Bin2Sng(iCnt * &H14S + &H14S)
                            MeasResult.TM30.HueBins(iCnt).Test_X = Chg_Bin2Sng(iCnt * &H14S + &H19S)
                            MeasResult.TM30.HueBins(iCnt).Test_Y = Chg_Bin2Sng(iCnt * &H14S + &H1ES)
                        Next
                    End If

                    If (cct_val < LIMITO_LOW_CCT_AMBIENT) Then
                        SetSSIWarn(MeasResult, 0)
                    ElseIf (cct_val > LIMITO_HIGH_CCT_AMBIENT) Then
                        SetSSIWarn(MeasResult, 1)
                    Else
                        MeasResult.SSI.SSIt = Chg_Sng2Str(Chg_Bin2Sng(&H14FS), LIMIT_LOW_SSI, LIMIT_HIGH_SSI, 0) ' SSit
                        MeasResult.SSI.SSId = Chg_Sng2Str(Chg_Bin2Sng(&H154S), LIMIT_LOW_SSI, LIMIT_HIGH_SSI, 0) ' SSId
                    End If

                    ' SSI1, SSI2 and TLMF ignore the CCT window and depend only on their empty
                    ' flags.
                    MeasResult.SSI.SSI1 = If(SSI1_EMP = 0, NONE_DATA_MESSAGE, Chg_Sng2Str(Chg_Bin2Sng(&H15BS), LIMIT_LOW_SSI, LIMIT_HIGH_SSI, 0)) ' SSI1
                    MeasResult.SSI.SSI2 = If(SSI2_EMP = 0, NONE_DATA_MESSAGE, Chg_Sng2Str(Chg_Bin2Sng(&H162S), LIMIT_LOW_SSI, LIMIT_HIGH_SSI, 0)) ' SSI2

                    If (cct_val < LIMIT_LOW_CCT_TLCI) Then
                        SetTLCIWarn(MeasResult, 0)
                    ElseIf (cct_val > LIMIT_HIGH_CCT_TLCI) Then
                        SetTLCIWarn(MeasResult, 1)
                    Else
                        MeasResult.TLCI.TLCI = Chg_Sng2Str(Chg_Bin2Sng(&H167S), LIMIT_LOW_TLCI, LIMIT_HIGH_TLCI, 0) ' TLCI
                    End If

                    MeasResult.TLCI.TLMF = If(TLMF_EMP = 0, NONE_DATA_MESSAGE, Chg_Sng2Str(Chg_Bin2Sng(&H16ES), LIMIT_LOW_TLMF, LIMIT_HIGH_TLMF, 0)) ' TLMF

                ElseIf ((lim_flag = 1) Or (lim_flag = 3)) Then

                    ' When lux is out of range or too low, every extended field gets the matching
                    ' marker, except that values flagged as empty still show "---".
                    SetTM30Warn(MeasResult, 0)
                    SetSSIWarn(MeasResult, 0, SSI1_EMP, SSI2_EMP)
                    SetTLCIWarn(MeasResult, 0, TLMF_EMP)

                Else

                    SetTM30Warn(MeasResult, 1)
                    SetSSIWarn(MeasResult, 1, SSI1_EMP, SSI2_EMP)
                    SetTLCIWarn(MeasResult, 1, TLMF_EMP)
                End If
            End If
        Else

            MeasResult.TM30.Rf = NOT_AVAILABLE_MESSAGE
            MeasResult.TM30.Rg = NOT_AVAILABLE_MESSAGE
            MeasResult.SSI.SSIt = NOT_AVAILABLE_MESSAGE
            MeasResult.SSI.SSId = NOT_AVAILABLE_MESSAGE
            MeasResult.SSI.SSI1 = NOT_AVAILABLE_MESSAGE
            MeasResult.SSI.SSI2 = NOT_AVAILABLE_MESSAGE
            MeasResult.TLCI.TLCI = NOT_AVAILABLE_MESSAGE
            MeasResult.TLCI.TLMF = NOT_AVAILABLE_MESSAGE
            For iCnt As Integer = 0 To 15
                MeasResult.TM30.HueBins(iCnt).Test_X = 0.0
                MeasResult.TM30.HueBins(iCnt).Test_Y = 0.0
                MeasResult.TM30.HueBins(iCnt).Refer_X = 0.0
                MeasResult.TM30.HueBins(iCnt).Refer_Y = 0.0
            Next

        End If

        Return CommResult
    End Function



    ''' <summary>
    ''' Sets Rf and Rg to Under for op 0 and to Over for any other op, and zeroes all 16 hue bin
    ''' coordinates.
    ''' </summary>
    Private Sub SetTM30Warn(ByRef MeasResult As SKS_MEAS_RESULT, ByVal op As Integer)
        With MeasResult.TM30
            .Rf = If(op = 0, LIMITO_LOW_MESSAGE, LIMITO_HIGH_MESSAGE)
            .Rg = If(op = 0, LIMITO_LOW_MESSAGE, LIMITO_HIGH_MESSAGE)
            For iCnt As Integer = 0 To 15
                .HueBins(iCnt).Refer_X = 0.0
                .HueBins(iCnt).Refer_Y = 0.0
                .HueBins(iCnt).Test_X = 0.0
                .HueBins(iCnt).Test_Y = 0.0
            Next
        End With
    End Sub

    ''' <summary>
    ''' SSIt and SSId always get the marker. SSI1 and SSI2 are written only when both empty flags
    ''' are passed; otherwise they are left for the caller, as the lim_flag 0 path in
    ''' GetExtendResult does.
    ''' </summary>
    Private Sub SetSSIWarn(ByRef MeasResult As SKS_MEAS_RESULT, ByVal op As Integer, Optional ByVal ssi1e As Integer = -1, Optional ByVal ssi2e As Integer = -1)
        With MeasResult.SSI
            Dim line As String = If(op = 0, LIMITO_LOW_MESSAGE, LIMITO_HIGH_MESSAGE)
            .SSIt = line
            .SSId = line
            If (ssi1e >= 0) And (ssi2e >= 0) Then
                .SSI1 = If((ssi1e = 0), NONE_DATA_MESSAGE, line)
                .SSI2 = If((ssi2e = 0), NONE_DATA_MESSAGE, line)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Follows the same rule as SetSSIWarn: TLMF is written only when its empty flag is supplied.
    ''' </summary>
    Private Sub SetTLCIWarn(ByRef MeasResult As SKS_MEAS_RESULT, ByVal op As Integer, Optional ByVal tlmfe As Integer = -1)
        With MeasResult.TLCI
            Dim line As String = If(op = 0, LIMITO_LOW_MESSAGE, LIMITO_HIGH_MESSAGE)
            .TLCI = line
            If (tlmfe >= 0) Then
                .TLMF = If(tlmfe = 0, NONE_DATA_MESSAGE, line)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Runs at connect time. The "MN" payload, with null characters removed, must equal
    ''' CONNECT_MODEL, and then "FV" must succeed. Every failure, including a transport error, is
    ''' reported as NO_DEVICE.
    ''' </summary>
    Private Function C7000_CheckConnectModelName() As Long

        '' /* Check MODEL NAME */
        Dim ReturnStatus As Long
        ReturnStatus = CommandCtr_String("MN", ReceiveBuffer)
        If (ReturnStatus = SDK.SKF_STATUS_COM.SUCCESS) Then
            If (Not (Chg_Bin2Str.Replace(vbNullChar, "") = CONNECT_MODEL)) Then
                ReturnStatus = SDK.SKF_STATUS_COM.NO_DEVICE
            Else

                ReturnStatus = CommandCtr_String("FV", ReceiveBuffer)
                If (ReturnStatus = SDK.SKF_STATUS_COM.SUCCESS) Then
                    ' The firmware version is the two characters at bytes 13 and 14 of the FV
                    ' reply, later parsed as a hexadecimal number.
                    FW_Version = Chr(ReceiveBuffer.Buffer(13)) & Chr(ReceiveBuffer.Buffer(14))
                Else
                    ReturnStatus = SDK.SKF_STATUS_COM.NO_DEVICE
                End If
            End If
        Else
            ReturnStatus = SDK.SKF_STATUS_COM.NO_DEVICE
        End If
        Return ReturnStatus
    End Function

#End Region

#Region " PRIVATE Function "

    ''' <summary>
    ''' Runs one command exchange as a three-state machine: send the ASCII text, read a two-byte ACK
    ''' or NAK, then read the response. A failure in any state jumps CTR_STAT to 3 and returns that
    ''' status, so the later states are skipped.
    ''' </summary>
    Private Function CommandCtr_String(ByVal Command As String, ByRef Response As SK_COMM_BUFF) As Long
        Dim ReturnStatus As Long
        Dim WorkBuffer As SK_COMM_BUFF
        WorkBuffer.Buffer = New Byte(MAX_CMDBUF_SIZE) {}
        ' Asc turns each character into one byte. The buffer holds MAX_CMDBUF_SIZE + 1 = 65 bytes,
        ' which bounds the command length.
        WorkBuffer.Length = Command.Length
        For iCnt As Integer = 0 To Command.Length - 1
            WorkBuffer.Buffer(iCnt) = Asc(Command.Substring(iCnt, 1))
        Next

        Dim CTR_STAT As Integer = 0
        ReturnStatus = SKF_STATUS_COM.SUCCESS
        Do
            Select Case CTR_STAT
                Case 0
                    ReturnStatus = CommandSendCtrl(WorkBuffer)
                Case 1
                    ReturnStatus = AckNakReceiveCtrl()
                Case 2
                    ReturnStatus = ResponseReceiveCtrl(Response)
                    ' The status bytes come from the shared ReceiveBuffer field, which every
                    ' caller passes as Response. They are copied whether or not the response read
                    ' succeeded.
                    SDKStatus.STA_1 = ReceiveBuffer.Buffer(2)
                    SDKStatus.STA_2 = ReceiveBuffer.Buffer(3)
                    SDKStatus.KEY = ReceiveBuffer.Buffer(4)
            End Select
            CTR_STAT += 1
            If (Not (ReturnStatus = SKF_STATUS_COM.SUCCESS)) Then
                CTR_STAT = &H3S    '' /* ReadState */
            End If
        Loop While (CTR_STAT < &H3S)    '' /* ReadState */
        Return ReturnStatus
    End Function

    Private Function CommandSendCtrl(ByVal SendBuffer As SK_COMM_BUFF) As Long
        Dim ReturnStatus As Long

        ReturnStatus = SkCommIo_SendData(DeviceID, SendBuffer.Buffer(0), SendBuffer.Length, SendTimeout)
        Return ReturnStatus
    End Function

    ''' <summary>
    ''' Reads into ReceiveBuffer with the full capacity advertised, and the reply must be exactly 2
    ''' bytes. If byte 0 is not ACK, the status is ACK_NAK_ERR Or (byte 1 - &amp;H30), so a NAK
    ''' followed by '3' gives NAK_UNSUPPORTED_MODEL.
    ''' </summary>
    Private Function AckNakReceiveCtrl() As Long
        Dim ReturnStatus As Long

        ReceiveBuffer.Length = MAX_RESBUF_SIZE
        ReturnStatus = SkCommIo_RecvData(DeviceID, ReceiveBuffer.Buffer(0), ReceiveBuffer.Length, ReceiveTimeout)

        If (ReturnStatus = SKF_STATUS_COM.SUCCESS) Then
            If (2 <> ReceiveBuffer.Length) Then
                ReturnStatus = SKF_STATUS_COM.ACK_NAK_ERR
            Else

                If (ACK_CODE <> ReceiveBuffer.Buffer(0)) Then
                    ReturnStatus = SKF_STATUS_COM.ACK_NAK_ERR Or (CType(ReceiveBuffer.Buffer(1), Integer) - &H30I)
                End If

            End If

        End If

        Return ReturnStatus
    End Function

    ''' <summary>
    ''' The parameter shadows the field of the same name, but callers pass that field by reference,
    ''' so the response still lands in the shared buffer. ReceiveTimeout is reset to TIME_OUT before
    ''' every read.
    ''' </summary>
    Private Function ResponseReceiveCtrl(ByRef ReceiveBuffer As SK_COMM_BUFF) As Long
        Dim ReturnStatus As Long

        ReceiveTimeout = TIME_OUT
        ReceiveBuffer.Length = MAX_RESBUF_SIZE
        ReturnStatus = SkCommIo_RecvData(DeviceID, ReceiveBuffer.Buffer(0), ReceiveBuffer.Length, ReceiveTimeout)

        Return ReturnStatus

    End Function

    ''' <summary>
    ''' Returns the response payload as text, one character per byte from offset 5 up to the
    ''' received length. The first five bytes hold the header and status. A reply of 5 bytes or
    ''' fewer gives an empty string.
    ''' </summary>
    Private Function Chg_Bin2Str() As String
        Dim Work As String = ""

        For iCnt As Integer = &H5S To ReceiveBuffer.Length - 1
            Work &= Chr(ReceiveBuffer.Buffer(iCnt))
        Next
        Return Work
    End Function

    ''' <summary>
    ''' Reads 4 bytes from Start and stores them reversed, turning the big-endian wire order into
    ''' the little-endian layout that RtlMoveMemory copies into a Single. The fifth array element is
    ''' not used.
    ''' </summary>
    Private Function Chg_Bin2Sng(ByVal Start As Integer) As Single

        Dim SngBuff As Byte() = New Byte(4) {}
        Dim ReturnValue As Single = 0.0!
        For iCnt As Integer = 3 To 0 Step -1
            SngBuff(iCnt) = ReceiveBuffer.Buffer(Start)
            Start += 1
        Next
        Byte2Single(ReturnValue, SngBuff(0), 4)

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Applies the same byte reversal to an 8-byte value copied into a Double.
    ''' </summary>
    Private Function Chg_Bin2Dbl(ByVal Start As Integer) As Double

        Dim DblBuff As Byte() = New Byte(8) {}
        Dim ReturnValue As Double = 0.0!
        For iCnt As Integer = 7 To 0 Step -1
            DblBuff(iCnt) = ReceiveBuffer.Buffer(Start)
            Start += 1
        Next
        Byte2Double(ReturnValue, DblBuff(0), 8)

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Values strictly outside the limits become "Under" or "Over". Otherwise the result is
    ''' fixed-point text with DigitLeng decimals, so 4567.8 with 0 digits gives "4568".
    ''' </summary>
    Private Function Chg_Sng2Str(ByVal Value As Single, ByVal LowLimito As Single, ByVal HighLimito As Single, ByVal DigitLeng As Integer) As String

        If (Value < LowLimito) Then
            Return LIMITO_LOW_MESSAGE
        ElseIf (Value > HighLimito) Then
            Return LIMITO_HIGH_MESSAGE
        Else
            Return Value.ToString("F" & DigitLeng.ToString())
        End If

    End Function

    ''' <summary>
    ''' The Double counterpart used for the tristimulus values, with the same limit rule.
    ''' </summary>
    Private Function Chg_Dbl2Str(ByVal Value As Double, ByVal LowLimito As Double, ByVal HighLimito As Double, ByVal DigitLeng As Integer) As String

        If (Value < LowLimito) Then
            Return LIMITO_LOW_MESSAGE
        ElseIf (Value > HighLimito) Then
            Return LIMITO_HIGH_MESSAGE
        Else
            Return Value.ToString("F" & DigitLeng.ToString())
        End If

    End Function

    ''' <summary>
    ''' Rounds to about three significant figures before the limit check. For example, 5.678 becomes
    ''' 5.68 and prints "5.7", 12.345 becomes 12.3, 1234 becomes Round(123.4) * 10 = 1230, and
    ''' 123456 becomes 123000. Math.Round uses banker's rounding by default, so an exact .5 goes to
    ''' the even neighbour. Because rounding comes first, a raw value just below a limit can round
    ''' onto or past it.
    ''' </summary>
    Private Function Chg_Sng2Lux(ByVal Value As Double, ByVal LowLimito As Double, ByVal HighLimito As Double) As String

        If (Value < 9.95!) Then
            Value = Math.Round(Value, 2)
        ElseIf (Value < 99.95!) Then
            Value = Math.Round(Value, 1)
        ElseIf (Value < 999.5!) Then
            Value = Math.Round(Value, 0)
        ElseIf (Value < 9995) Then
            Value = Math.Round(Value / 10, 0) * 10
        ElseIf (Value < 99950) Then
            Value = Math.Round(Value / 100, 0) * 100
        Else
            Value = Math.Round(Value / 1000, 0) * 1000
        End If

        If (Value < LowLimito) Then
            Return LIMITO_LOW_MESSAGE
        ElseIf (Value > HighLimito) Then
            Return LIMITO_HIGH_MESSAGE
        ElseIf (Value < 100) Then
            Return Value.ToString("F1")
        Else
            Return Value.ToString("F0")
        End If

    End Function

#End Region

End Class
