Imports System.Runtime.InteropServices

''' <summary>
''' 设备索引列表
''' </summary>
Public Enum DeviceType As Integer
    '/** GenICam Reomte Device(GigEVision/USB3Vision/....) */
    DeviceTypeGencp = &H1
    '/** USB3Vision Device */
    DeviceTypeU3V = &H2
    '/** Microscan frame grabber Device */
    DeviceTypeDalsaCard = &H4
    ';/** Gige Card */
    DeviceTypeGigE = &H8
    ';/** SG card **/
    DeviceTypeSG = &H10
    '/** GBox  Cameralink card */
    GBoxCameraLinkCard = &H20 '//GBox
    ';/** GBox  GigE card (六软6固件图像粘连、丢行)*/
    GBoxGigeCard = &H40
    DeviceTypeLuster = &H80
    ';/** All */
    DeviceTypeAll = &HFFFF
End Enum

''' <summary>
''' The same rule applies here: keep the delegate referenced while it is registered with native
''' code.
''' </summary>
Public Delegate Sub DisConnCallBack(ByVal eventId As UInteger, ByVal context As IntPtr)

Public Enum ERRORCODE As Integer
    OK = 0
    ''' <summary>
    ''' Hex literals above &amp;H7FFFFFFF become negative Integers, so every failure code in this
    ''' enum is negative and only OK is zero.
    ''' </summary>
    ERROR_INVALIED_HANDLE = &HFA000000
    ERROR_INVALIED_DEVICE_TYPE = &HFA000001
    ERROR_INVALIED_ORDER = &HFA000002
    ERROR_INVALIED_INDEX = &HFA000003
    ERROR_ALREADY_DISCONNECTED = &HFA000004
    ERROR_ALREDY_CONNECTED = &HFA000005
    ERROR_INVALIED_PARA = &HFA000006
    ''' <summary>
    ''' No member has &amp;HFA000007. An undefined code still converts to this enum, and ToString
    ''' then gives the number.
    ''' </summary>
    ERROR_NOT_FEATURE = &HFA000008
    ERROR_NOT_STREAM = &HFA000009
    ERROR_DEVICE_NOT_SUPPORT_FEATURE = &HFA00000A
    ERROR_FEATURE_NOT_ACCESS = &HFA00000B
    ERROR_CATCHED_GENI = &HFA00000C
    ERROR_INVALIED_FEATURE_TYPE = &HFA00000D

    ''' <summary>
    ''' -2147483647 is &amp;H80000001. The later groups start at &amp;H80000081, &amp;H80000101,
    ''' &amp;H80000200, &amp;H80010001, &amp;H80020001 and &amp;H80040001.
    ''' </summary>
    ERR_BUFFER_OVERFLOW = -2147483647
    ERR_INVALID_INDEX = -2147483646
    ERR_OUT_RANGE = -2147483645
    ERR_NOT_IMPLEMENTED = -2147483644
    ERR_FUNCTION_NOT_SUPPORTED = -2147483643
    ERR_POINTER_IS_NULL = -2147483642
    ''' <summary>
    ''' 导出Xml文件不存在
    ''' </summary>
    ''' <remarks></remarks>
    ERR_EXLOAD_FILE_NOT_EXIST = -2147483641
    ERR_INVALID_CALLBACK = -2147483640
    ERR_GENICAM_INODE_NOT_FOUND = -2147483639

    '/* 从加密锁上读取网络相机固定的XML失败*/
    ERR_CARD_XML_NOT_SUPPORTED = -2147483519
    ERR_CARD_XML_DATA_ERROR = -2147483518

    '/*gige*/
    ERR_CAMERA_NOT_CONNECTED = -2147483391
    ERR_CAMERA_ALREADY_CONNECTED = -2147483390
    ERR_CAEMRA_CONNECT_ERROR = -2147483389
    ERR_CAMERA_NOT_STREAMING = -2147483388
    ERR_CAMERA_ALREADY_STREAMING = -2147483387
    ERR_CAMERA_MESSAGE_NOT_SUPPORTED = -2147483386
    ERR_CAMERA_MESSAGE_NOT_MONITORING = -2147483385
    ERR_CAMERA_MESSAGE_ALREADY_MONITORING = -2147483384
    ERR_CAMERA_POLLING_NOT_SUPPORTED = -2147483383
    ERR_CAMERA_POLLING_NOT_RUNING = -2147483382
    ERR_CAMERA_POLLING_ALREADY_RUNNING = -2147483381
    ERR_CAMERA_STREAM_CHANNEL_NOT_SUPPORTED = -2147483380
    ERR_CAMERA_HEART_BEAT_ERROR = -2147483379
    ERR_CAMERA_HEART_BEAT_DISABLE_NOT_SUPPORTED = -2147483378
    ERR_CAMERA_XML_DATA_ERROR = -2147483377
    ERR_CAMERA_XML_NOT_SUPPORTED = -2147483376


    '/* gige 从网络上收到非事先预料的数据*/
    ERR_INVALID_DATA_RECEIVED = -2147483375
    ERR_CAMERA_URL_INVALID = -2147483374
    ERR_TIME_OUT = -2147483373
    '/* 采集参数错误 */
    ERR_INVALID_GRAB_MODE = -2147483372

    '/*gige nic*/
    ERR_SOCKET_API_ERROR = -2147483370
    ERR_SOCKET_ALREADY_USED = -2147483369
    ERR_SOCKET_PORT_NOT_OPENED = -2147483368
    'Image
    ERR_IMAGE_INVALID_DATA = -2147483136
    ERR_IMAGE_IS_NULL = -2147483135
    ERR_IMAGE_FORMAT_NOT_SUPPORT = -2147483134

    '//EX device

    '/* EX card */
    '/* gvcp header check failed*/
    ERR_GEV_ERR_GVCP_HEADER = -2147418111
    '/* U3V device */
    '/* u3v recenve error*/
    ERR_U3V_RECEIVE_ERROR = -2147352575
    ERR_U3V_INVALIED_DATA = -2147352574
    ERR_GENCP_XML_NOT_SUPPORT = -2147221503

    ''' <summary>
    ''' Equals &amp;H80080000.
    ''' </summary>
    ERR_EX_DEVICE_STATUS_ERR_BASE = -2146959360

End Enum


''' <summary>
''' Six 32-bit fields make 24 bytes, kept in native order. Block ID and timestamp are split in
''' halves: high 1 and low 5 give 1 * 2^32 + 5 = 4294967301.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Public Structure EVENTITEM
    Public eventId As UInteger
    Public channelIndex As UInteger
    Public blockIdHigh As UInteger
    Public blockIdLow As UInteger
    Public timeStampHigh As UInteger
    Public timeStampLow As UInteger
End Structure

Public Delegate Sub EventCallBack(ByRef eventItem As EVENTITEM, ByVal data As String, ByVal dataLength As UInteger, ByVal context As IntPtr)


<StructLayout(LayoutKind.Sequential)> _
Public Structure contextP
    Public camera As IntPtr
    Public channel As UInteger
    Public context As IntPtr
    ''' <summary>
    ''' A delegate field is marshalled as a function pointer. The delegate must stay referenced
    ''' while native code may call it, or the garbage collector can reclaim it.
    ''' </summary>
    Public callback As ImageCallBack
End Structure

''' <summary>
''' Numbering must match the native library, which writes it through VkCpGetNodeType.
''' </summary>
Public Enum FeatureType As UInteger
    ' /** Basic elements interface, base of all interfaces in XML file */
    fIValue = &H0
    '/** Basic elements interface, base of all interfaces in XML file **/
    fIBase = &H1
    '/** Integer interface, value is a 64-bit integer */
    fIInteger = &H2
    ';/** Boolean interface, value is a bool */
    fIBoolean = &H3
    ';/** Command interface, value is a bool */
    fICommand = &H4
    ';/** Float interface, value is a double */
    fIFloat = &H5
    ';/** String interface, value is a std::string */
    fIString = &H6
    ';/** Register interface, value is a std::string */
    fIRegister = &H7
    ';/** Category interface, value is a std::string */
    fICategory = &H8
    ';/** Enumeration interface, value is a std::string */
    fIEnumeration = &H9
    ';/** EnumEntry interface, value is a std::string */
    fIEnumEntry = &HA
    '/** Port interface */
    fIPort = &HB
End Enum

''' <summary>
''' Only RO and RW allow reads, and only WO and RW allow writes. NI and NA allow neither.
''' </summary>
Public Enum EnumFeatureAccessMode As UInteger
    ACCESS_NI = &H0 '/// Not implemented: Not implemented feature.
    ACCESS_NA = &H1 '/// Not available: A feature currently not available. May be available at a later stage.
    ACCESS_WO = &H2 '/// Write only.
    ACCESS_RO = &H3 '/// Read only.
    ACCESS_RW = &H4 '/// Read and write.
    ACCESS_UndefinedAccesMode = &H5
    ACCESS_CycleDetectAccesMode = &H6
End Enum

Public Enum EnumFeatureVisibility As UInteger
    Visible_Beginner = &H0 '/// Feature visible in Beginner, Expert and Guru mode
    Visible_Expert = &H1 '/// Feature visible in Expert and Guru mode
    Visible_Guru = &H2 '/// feature visible in Guru mode
    Visible_Invisible = &H3 '/// not visible feature (error in GX_Visibility_t or nature of feature)
    ''' <summary>
    ''' &amp;H63 is 99, not the next value after 3.
    ''' </summary>
    Visible_UndefinedVisibility = &H63
End Enum
