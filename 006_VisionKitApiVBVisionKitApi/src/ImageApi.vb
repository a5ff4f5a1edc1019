Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic

Public Delegate Sub ImageCallBack(ByVal image As Image, ByVal context As IntPtr)
''' <summary>
''' The image arrives as a UInteger rather than an Image object.
''' </summary>
Public Delegate Sub ImgHandleCallBack(ByVal image As UInteger, ByVal context As IntPtr)
Public Enum GRABMODE As UInteger
    GRAB_MODE_CALLBACK = &H0
    GRAB_MODE_MANUAL = &H1
End Enum

Public Enum POOLTYPE As UInteger
    FIXSIZE_RING = &H0
    '/// dynamic alloc and release memory from system memory
    FIXSIZE_DENYMIC = &H1
End Enum
''' <summary>
''' Statistics info of Image.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Public Structure STATISTICS
#Region "SG card"
    ''' <summary>
    ''' All seven fields are 64-bit and sequential, making a 56-byte record whose order must match
    ''' the native layout.
    ''' </summary>
    Public imagesCount As ULong

#End Region

    ' //Only GEV use these.
    Public imagesLostCount As ULong

    ''' <summary>
    ''' Resend segments count of current instance construction start from asynchronous or stream grab begin. greater than or equal to zero
    ''' </summary>
    Public segmentsResendCount As ULong

    ''' <summary>
    ''' the device Source segments count of the current instance construction start from asynchronous  grab or stream grab begin. greater than or equal to zero
    ''' </summary>
    Public segmentsLostCount As ULong

    ''' <summary>
    ''' Host system timestamp of  last receive frame end. greater than or equal to zero
    ''' </summary>
    Public lastTimestamp As ULong

    ''' <summary>
    ''' Error images count to image processing, current instance construction start from asynchronous or stream grab begin. greater than or equal to zero
    ''' </summary>
    Public imagesErrCount As ULong

    ''' <summary>
    ''' the last blockId number of last image+1.
    ''' </summary>
    Public nextBlockId As ULong
End Structure

''' <summary>
''' Sequential with no gaps. The first thirteen fields fill 48 bytes, so blockId lands 8-byte
''' aligned at offset 48 and the whole record is 64 bytes. Field order and widths must match the
''' native record. The timestamp halves combine as high * 2^32 + low.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Public Structure IMAGEINFO
    ''' <summary>
    ''' 偶数行为0x01 ，奇数行为0x02，若是一帧图像，为0x00
    ''' </summary>
    Public fieldInfo As UShort
    ''' <summary>
    ''' GevSCDTYPEImage = 0x0001
    ''' GevSCDTYPERawData = 0x0002
    ''' GevSCDTYPEFile = 0x0003
    ''' GevSCDTYPEChunkData = 0x0004
    ''' GevSCDTYPEJPEG = 0x0006
    ''' GevSCDTYPEJPEG2000 = 0x0007
    ''' GevSCDTYPEH264 = 0x0008
    ''' GevSCDTYPEMultiZoneImage = 0x0009
    ''' GevSCDTYPEMultiPartImage = 0x0010
    ''' GevSCDTYPEDevSpecific1 = 0x8001
    ''' </summary>
    Public imageType As UShort
    ''' <summary>
    ''' 高位时间戳
    ''' </summary>
    Public timeStampHigh As UInt32
    ''' <summary>
    ''' 低位时间戳
    ''' </summary>
    Public timeStampLow As UInt32

    ''' <summary>
    ''' PFNC像素格式,参见PFNC文档
    ''' </summary>
    Public format As UInt32


    ''' <summary>
    ''' 图像宽
    ''' </summary>
    Public width As UInt32

    ''' <summary>
    ''' 图像高
    ''' </summary>
    Public height As UInt32

    ''' <summary>
    ''' 起始 X 坐标 
    ''' </summary>
    Public startX As UInt32
    ''' <summary>
    ''' 起始 Y 坐标
    ''' </summary>
    Public startY As UInt32
    ''' <summary>
    ''' 图像数据填充高度，网口相机图像不存在padding
    ''' </summary>
    Public padding As UInt32
    ''' <summary>
    ''' 图像实际高度
    ''' </summary>
    Public actualHeight As UInt32
    ''' <summary>
    ''' 图像丢包数
    ''' </summary>
    Public packetsLost As UInt32

    ''' <summary>
    ''' Ends at offset 48, so blockId needs no padding before it.
    ''' </summary>
    Public packetsResend As UInt32
    ''' <summary>
    ''' 块ID
    ''' </summary>
    Public blockId As ULong
    ''' <summary>
    ''' 预留
    ''' </summary>
    Public channel As UShort
    ''' <summary>
    ''' 预留
    ''' </summary>
    Public flagExt As UShort
    ''' <summary>
    ''' 预留
    ''' </summary>
    Public reserved1 As UInt32
End Structure

''' <summary>
''' Values match the imageType list on IMAGEINFO. There is no &amp;H5, and MULTIPART is &amp;H10
''' (16), not the next number after &amp;H9.
''' </summary>
Public Enum IMAGETYPE As UShort
    IMAGE_TYPE_IMAGE = &H1
    IMAGE_TYPE_RAWDATA = &H2
    IMAGE_TYPE_FILE = &H3
    IMAGE_TYPE_CHUNK = &H4
    IMAGE_TYPE_JPEG = &H6
    IMAGE_TYPE_JPEG2000 = &H7
    IMAGE_TYPE_H264 = &H8
    IMAGE_TYPE_MULTIZONE = &H9
    IMAGE_TYPE_MULTIPART = &H10
    IMAGE_TYPE_DEVSPECISIC1 = &H8001
End Enum

''' <summary>
''' Following PFNC, bits 16 to 23 hold bits per pixel: &amp;H1080001 carries &amp;H08 (8) and
''' &amp;H2180014 carries &amp;H18 (24). Unpadded buffer bytes are width * height * bits / 8, so 640
''' x 480 Mono8 is 307200.
''' </summary>
Public Enum PIXELFORMAT As Integer
    PIXEL_FORMAT_MONO8 = &H1080001 '/// Monochrome 8-bit.
    PIXEL_FORMAT_MONO10 = &H1100003 ''/// Monochrome 10-bit, 2 byte per pixel, little-endian.
    PIXEL_FORMAT_MONO10_PACKED = &H10C0004 ''/// Monochrome 10-bit packed format  little-endian 4 Pixel/5 Bytes
    PIXEL_FORMAT_MONO12 = &H1100005 '/// Monochrome 12-bit, 2 byte per pixel, little-endian.
    PIXEL_FORMAT_MONO12_PACKED = &H10C0006 ''/// Monochrome 12-bit packed format  little-endian 4 Pixel/6 Byte
    PIXEL_FORMAT_MONO14 = &H1100025 ''/// Monochrome 14-bit, 2 byte per pixel, little-endian.
    PIXEL_FORMAT_MONO16 = &H1100007 '/// Monochrome 16-bit, 2 byte per pixel, little-endian.
    PIXEL_FORMAT_RGB8 = &H2180014 ''/// Red-green-blue 8-bit, 3 byte per pixel.
    PIXEL_FORMAT_BGR8 = &H2180015 ''/// Blue-green-red 8-bit, 3 byte per pixel.
    PIXEL_FORMAT_RGB10PACKED32 = &H220001D '/*组装成32bits 大端排序，最高两位置0都是最低位是蓝色*/
    PIXEL_FORMAT_RGB10 = &H2300018 ''/// Red-green-blue 10-bit, 2 byte per pixel, little-endian.
    PIXEL_FORMAT_BGR10 = &H2300019
    PIXEL_FORMAT_RGB12 = &H230001A ''/// Red-green-blue 12-bit, 2 byte per pixel, little-endian.
    PIXEL_FORMAT_BGR12 = &H230001B
    PIXEL_FORMAT_RGB10p32 = &H230001D ''3 Pixel/ 4Bytes
    PIXEL_FORMAT_BAYER_GR8 = &H1080008 ''/// Bayer pattern GR, 8-bit, 1 byte per pixel.
    PIXEL_FORMAT_BAYER_RG8 = &H1080009 ''/// Bayer pattern RG, 8-bit, 1 byte per pixel.
    PIXEL_FORMAT_RGBa8 = &H2200016
    PIXEL_FORMAT_BAYER_GB8 = &H108000A ''/// Bayer pattern GB, 8-bit, 1 byte per pixel.
    PIXEL_FORMAT_BAYER_BG8 = &H108000B ''/// Bayer pattern BG, 8-bit, 1 byte per pixel.
    PIXEL_FORMAT_BAYER_GR10 = &H110000C ''/// Bayer pattern GR, 10-bit, 2 byte per pixel, little-endian.
    PIXEL_FORMAT_BAYER_RG10 = &H110000D ''/// Bayer pattern RG, 10-bit, 2 byte per pixel, little-endian.
    PIXEL_FORMAT_BAYER_GB10 = &H110000E ''/// Bayer pattern GB, 10-bit, 2 byte per pixel, little-endian.
    PIXEL_FORMAT_BAYER_BG10 = &H110000F ''/// Bayer pattern BG, 10-bit, 2 byte per pixel, little-endian.
    PIXEL_FORMAT_BAYER_GR12 = &H1100010 ''/// Bayer pattern GR, 12-bit, 2 byte per pixel, little-endian.
    PIXEL_FORMAT_BAYER_RG12 = &H1100011 ''/// Bayer pattern RG, 12-bit, 2 byte per pixel, little-endian.
    PIXEL_FORMAT_BAYER_GB12 = &H1100012 ''/// Bayer pattern GB, 12-bit, 2 byte per pixel, little-endian.
    PIXEL_FORMAT_BAYER_BG12 = &H1100013 ''/// Bayer pattern BG, 12-bit, 2 byte per pixel, little-endian.
    PIXEL_FORMAT_BAYER_GR10_PACKED = &H10C0026 ''/// Bayer pattern GR, 10-bit packed format  little-endian 4 Pixel/5 Bytes
    PIXEL_FORMAT_BAYER_RG10_PACKED = &H10C0027 ''/// Bayer pattern RG, 10-bit packed format  little-endian 4 Pixel/5 Bytes
    PIXEL_FORMAT_BAYER_GB10_PACKED = &H10C0028 ''/// Bayer pattern GB, 10-bit packed format  little-endian 4 Pixel/5 Bytes
    PIXEL_FORMAT_BAYER_BG10_PACKED = &H10C0029 ''/// Bayer pattern BG, 10-bit packed format  little-endian 4 Pixel/5 Bytes
    PIXEL_FORMAT_BAYER_GR12_PACKED = &H10C002A ''/// Bayer pattern GR, 12-bit packed format  little-endian 4 Pixel/6 Bytes
    PIXEL_FORMAT_BAYER_RG12_PACKED = &H10C002B ''/// Bayer pattern RG, 12-bit packed format  little-endian 4 Pixel/6 Bytes
    PIXEL_FORMAT_BAYER_GB12_PACKED = &H10C002C ''/// Bayer pattern GB, 12-bit packed format  little-endian 4 Pixel/6 Bytes
    PIXEL_FORMAT_BAYER_BG12_PACKED = &H10C002D ''/// Bayer pattern BG, 12-bit packed format  little-endian 4 Pixel/6 Bytes
    '///Tap Output
    ''''/////////////////8城域数据单色模式///////////////////////////////////////
    PIXEL_FORMAT_MONO8_64TAP = &H81080001 ''''/// Monochrome 8-bit. 8城域数据解析
    ''' <summary>
    ''' Members with the top bit set, like this one, are negative Integers. IMAGEINFO.format is
    ''' UInt32, and CInt on a value above &amp;H7FFFFFFF throws OverflowException, so compare the
    ''' bit patterns rather than converting with CInt.
    ''' </summary>
    PIXEL_FORMAT_MONO1_64TAP = &H81010001 '''/// Monochrome 1-bit;64个bit拼接成一个像素，以便和灰度图走一样的处理流程
    IXEL_FORMAT_MONO8_48TAP = &H81080030 ''''/// Monochrome 8-bit. 8城域数据解析
    PIXEL_FORMAT_MONO1_48TAP = &H81010030 '''/// Monochrome 1-bit
    PIXEL_FORMAT_MONO8_32TAP = &H81080020 ''''/// Monochrome 8-bit. 8城域数据解析
    PIXEL_FORMAT_MONO1_32TAP = &H81010020 '''/// Monochrome 1-bit
    PIXEL_FORMAT_MONO8_16TAP = &H81080010 ''''/// Monochrome 8-bit. 8城域数据解析
    PIXEL_FORMAT_MONO1_16TAP = &H81010010 '''/// Monochrome 1-bit
    ''''//////////////////////////////////////////////////////////////////////
    ''/*packing*/
    PIXEL_FORMAT_MONO10P = &H10A0046 ''4 Pixel/5 Byte
    PIXEL_FORMAT_MONO12P = &H10C0047 ''4 Pixel/6 Byte
    PIXEL_FORMAT_MONO14P = &H10E0104 ''4 Pixel/7 Byte
    ''' <summary>
    ''' &amp;H1E is 30 bits per pixel, so 4 pixels fill 120 bits = 15 bytes.
    ''' </summary>
    PIXEL_FORMAT_RGB10P = &H21E005C ''4 Pixel/15 Byte
    ''' <summary>
    ''' &amp;H24 is 36 bits per pixel, so 4 pixels fill 144 bits = 18 bytes.
    ''' </summary>
    PIXEL_FORMAT_RGB12P = &H224005D ''4 Pixel/18 Byte
End Enum
