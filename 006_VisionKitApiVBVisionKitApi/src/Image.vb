''' <summary>
''' Wraps a native image handle, a UInteger produced by Camera's frame and snap calls, and passes it
''' to VisionKitApi.dll functions for info, buffer address and buffer size. Only VkCpImageRelease
''' releases the handle, so the owner calls it when finished.
''' </summary>
Public Class Image
    Private Declare Sub VkImageRelease Lib "VisionKitApi.dll" (image As UInteger)

    Private Declare Function VkGetImageInfo Lib "VisionKitApi.dll" (image As UInteger, ByRef imageInfo As IMAGEINFO) As Integer

    Private Declare Function VkGetImageBuff Lib "VisionKitApi.dll" (image As UInteger) As IntPtr

    Private Declare Function VkGetBuffNeed Lib "VisionKitApi.dll" (image As UInteger) As Integer

    Private Declare Function VkUnpack2Image8 Lib "VisionKitApi.dll" (image As UInteger) As UInteger

    Private m_image As UInteger

    Sub New(image As UInteger)
        m_image = image
    End Sub

    Public Function VkCpGetImageInfo(ByRef imageInfo As IMAGEINFO) As Integer
        Return VkGetImageInfo(m_image, imageInfo)
    End Function

    Public Function VkCpGetImageBuff() As IntPtr
        Return VkGetImageBuff(m_image)
    End Function

    Public Function VkCpGetBuffNeed() As Integer
        Return VkGetBuffNeed(m_image)
    End Function

    Public Sub VkCpImageRelease()
        VkImageRelease(m_image)
    End Sub

    ''' <summary>
    ''' Returns the raw handle of a new native image, not an Image object; both a zero native result
    ''' and any exception give 0.
    ''' </summary>
    Public Function VkCpUnpack2Image8() As UInteger
        Try
            Dim imageTemp As UInteger = VkUnpack2Image8(m_image)
            If imageTemp = 0 Then
                Return 0
            End If
            Return imageTemp
        Catch ex As Exception
            Return 0
        End Try
    End Function
End Class
