Imports System.Runtime.InteropServices

''' <summary>
''' Holds the delegates handed to the native library. The shared image and disconnect delegates
''' stay in fields so they are never collected while native code can still call them; frames are
''' routed to the ImageCallBack registered for their camera handle.
''' </summary>
Public Class StaticCallbacks
    Private Shared ReadOnly m_imageCallbacks As New Dictionary(Of IntPtr, ImageCallBack)
    Private Shared ReadOnly m_disconnectCallbacks As New Dictionary(Of IntPtr, DisConnCallBack)
    Private Shared ReadOnly m_imageCallback As ImgHandleCallBack = AddressOf OnImage
    Private Shared ReadOnly m_disconnectCallback As DisConnCallBack = AddressOf OnDisconnect

    Public Shared Sub RegisterCallback(camera As IntPtr, callback As ImageCallBack)
        SyncLock m_imageCallbacks
            m_imageCallbacks(camera) = callback
        End SyncLock
    End Sub

    Public Shared Sub UnregisterCallback(camera As IntPtr)
        SyncLock m_imageCallbacks
            m_imageCallbacks.Remove(camera)
        End SyncLock
    End Sub

    Public Shared Function GetImageCallback() As ImgHandleCallBack
        Return m_imageCallback
    End Function

    ''' <summary>
    ''' The caller's disconnect callback, keyed by the context it passed to VkCpConnect, since the
    ''' native side hands back only the event and that context.
    ''' </summary>
    Public Shared Sub RegisterDisconnectCallback(context As IntPtr, callback As DisConnCallBack)
        SyncLock m_disconnectCallbacks
            m_disconnectCallbacks(context) = callback
        End SyncLock
    End Sub

    Public Shared Function GetDisconnectCallback() As DisConnCallBack
        Return m_disconnectCallback
    End Function

    ' The context is the contextP block that VkCpStartGrab allocated.
    Private Shared Sub OnImage(image As UInteger, context As IntPtr)
        Dim ctx As contextP = CType(Marshal.PtrToStructure(context, GetType(contextP)), contextP)
        Dim callback As ImageCallBack = Nothing
        SyncLock m_imageCallbacks
            m_imageCallbacks.TryGetValue(ctx.camera, callback)
        End SyncLock
        If callback Is Nothing Then
            Call New Image(image).VkCpImageRelease()
            Return
        End If
        callback(New Image(image), ctx.context)
    End Sub

    Private Shared Sub OnDisconnect(eventId As UInteger, context As IntPtr)
        Dim callback As DisConnCallBack = Nothing
        SyncLock m_disconnectCallbacks
            m_disconnectCallbacks.TryGetValue(context, callback)
        End SyncLock
        If callback IsNot Nothing Then
            callback(eventId, context)
        End If
    End Sub
End Class
