' Wraps the native CELL_CAM functions. Activate resets zoom and turns the camera on in normal or
' full-screen mode, and Deactivate turns it off. Each call then raises PhoneCameraEvent so
' listeners learn the new state. The object keeps no state of its own between calls.
Imports GTA
Imports GTA.Native

Namespace MobilePhone
    Public Class PhoneCamera
        ''' <summary>
        ''' 摄像头事件
        ''' </summary>
        ''' <param name="EventType">事件类型</param>
        ''' <param name="Sender">发送者</param>
        ''' <param name="Message">相关信息</param>
        Public Event PhoneCameraEvent(ByVal EventType As PhoneCameraEventType, ByVal Sender As String, ByVal Message As String)

        ''' <summary>
        ''' RaiseEvent runs the handlers synchronously on the calling thread and does nothing when
        ''' none are attached.
        ''' </summary>
        Private Sub sendEvents(ByVal EventType As PhoneCameraEventType, ByVal sender As String, ByVal Message As String)
            RaiseEvent PhoneCameraEvent(EventType, sender, Message)
        End Sub
        ''' <summary>
        ''' 摄像头相关事件
        ''' </summary>
        Public Enum PhoneCameraEventType As Integer
            CameraOn = 1            '打开摄像头
            CameraFullScreen = 2    '全屏状态
            CameraOff = 3           '关闭摄像头
        End Enum
        ''' <summary>
        ''' 激活摄像头
        ''' </summary>
        ''' <param name="FullScreen">是否激活全屏模式</param>
        Public Sub Activate(Optional ByVal FullScreen As Boolean = False)
            ' Zoom is reset to 1.0 on every activation, so a zoom set during an earlier activation
            ' does not carry over.
            Native.Function.Call("CELL_CAM_SET_ZOOM", 1.0)
            If FullScreen = True Then
                Native.Function.Call("CELL_CAM_ACTIVATE", False, True)
            Else
                Native.Function.Call("CELL_CAM_ACTIVATE", True, False)
            End If
            ' The event is raised only after the native call, and its message is "True" or "False"
            ' so handlers can tell the mode from the text.
            sendEvents(PhoneCameraEventType.CameraOn, "camera", FullScreen.ToString)
        End Sub
        ''' <summary>
        ''' 取消激活
        ''' </summary>
        Public Sub Deactivate()
            Native.Function.Call("CELL_CAM_ACTIVATE", False, False)
            sendEvents(PhoneCameraEventType.CameraOff, "camera", "false")
        End Sub
    End Class
End Namespace
