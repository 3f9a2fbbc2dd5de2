Imports GTA.StandIn

''' <summary>Game frames for the tests of all three parts: the input of each tick, and what one tick draws.</summary>
Module Frames
    Sub Ticks(ByVal Count As Integer, Optional ByVal Wheel As Integer = 0, Optional ByVal Click As Integer = 0)
        For I As Integer = 1 To Count
            Host.Wheel = Wheel
            If Click > 0 Then Host.Clicks.Add(Click)
            Host.Tick()
        Next
    End Sub

    ''' <summary>The texts drawn in one fresh tick, on the handset and then on any other screen.</summary>
    Function DrawnNow() As List(Of String)
        Host.Calls.Clear()
        Host.Tick()
        Return Host.CallsOf("DISPLAY_TEXT_WITH_LITERAL_STRING").Select(Function(C) CStr(C.Arguments(3))).ToList()
    End Function
End Module
