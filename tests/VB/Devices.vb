Imports VisionKitApiVB.VisionKitApi
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Camera handles of the device stand-in: the VB library has no enumeration, so the tests declare
''' the lookup they need, as a host program does.
''' </summary>
Public Module Devices
    Private Declare Function VkGetCameraByName Lib "VisionKitApi.dll" (ByVal name As String) As IntPtr

    Public Function Open(Optional name As String = "GigE camera 0", Optional connect As Boolean = True) As Camera
        Dim cam As New Camera(VkGetCameraByName(name))
        If connect Then
            Assert.Equal(0, cam.VkCpConnect(Nothing, IntPtr.Zero))
        End If
        Return cam
    End Function

    Public Function WaitFor(condition As Func(Of Boolean), Optional milliseconds As Integer = 5000) As Boolean
        Dim limit As DateTime = DateTime.Now.AddMilliseconds(milliseconds)
        While Not condition()
            If DateTime.Now > limit Then Return False
            Threading.Thread.Sleep(10)
        End While
        Return True
    End Function
End Module
