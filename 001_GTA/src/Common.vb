''' <summary>
''' Wraps the game's TIMERA native call, returning that script timer's value.
''' </summary>
Public Class Common
    Public Shared Function getTimerA() As Integer
        Return GTA.Native.Function.Call(Of Integer)("TIMERA")
    End Function
End Class
