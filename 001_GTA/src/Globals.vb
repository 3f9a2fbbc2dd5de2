' Wraps game native calls for sound playback and cleanup, converting a character code to text, and
' mouse input. A sound played from a ped gets an ID from GET_SOUND_ID, and the caller either has
' it released at once or keeps the ID for EndSound. EndAllSounds stops and releases each ID held
' in the shared SoundPool, empties it, and then ends stream, script audio and movie playback.
Imports GTA.Native
Imports System.Runtime.InteropServices

Module Globals
    Public SoundPool As New System.Collections.ObjectModel.Collection(Of Integer)()

    ''' <summary>
    ''' Returns -1 when no ped is given or when the sound is released at once, so only a kept sound
    ''' yields a usable ID.
    ''' </summary>
    Public Function playSoundFromPed(ByVal soundName As String, ByVal targetPed As Ped, Optional ByVal ReleaseSoundImmediately As Boolean = True) As Integer
        If targetPed = Nothing Then Return -1


        Dim SoundID As Integer = GTA.Native.Function.Call(Of Integer)("GET_SOUND_ID")
        GTA.Native.Function.Call("PLAY_SOUND_FROM_PED", SoundID, soundName, targetPed)
        ' Speed and Loudness are set after playback starts, on the same ID.
        GTA.Native.Function.Call("SET_VARIABLE_ON_SOUND", SoundID, "Speed", 0.2F)
        GTA.Native.Function.Call("SET_VARIABLE_ON_SOUND", SoundID, "Loudness", 1.2F)
        If ReleaseSoundImmediately Then
            GTA.Native.Function.Call("RELEASE_SOUND_ID", SoundID)
            Return -1
        End If
        Return SoundID


    End Function
    Public Sub EndAllSounds()
        For Each SoundID As Integer In SoundPool
            GTA.Native.Function.Call("STOP_SOUND", SoundID)
            GTA.Native.Function.Call("RELEASE_SOUND_ID", SoundID)
        Next
        ' Clearing after the loop means a later call issues no stop or release for IDs already
        ' handled.
        SoundPool.Clear()

        GTA.Native.Function.Call("STOP_STREAM")
        GTA.Native.Function.Call("UNREGISTER_SCRIPT_WITH_AUDIO")
        GTA.Native.Function.Call("MUTE_POSITIONED_RADIO", 0) 'unmute positioned radio
        GTA.Native.Function.Call("STOP_MOVIE")
        GTA.Native.Function.Call("RELEASE_MOVIE")

    End Sub

    ''' <summary>
    ''' With StopSound False the ID is only released, without a stop call.
    ''' </summary>
    Public Sub EndSound(ByVal SoundID As Integer, Optional ByVal StopSound As Boolean = True)
        If StopSound Then
            GTA.Native.Function.Call("STOP_SOUND", SoundID)
        End If
        GTA.Native.Function.Call("RELEASE_SOUND_ID", SoundID)
    End Sub

    Public Function AsciiToString(ByVal AsciiCode As Integer) As String
        Return GTA.Native.Function.Call(Of String)("ASCII_INT_TO_STRING", AsciiCode)
    End Function


    Public Function getMouseWheel() As Integer
        ' The native writes the wheel value into this pointer, and the call's own return value is
        ' ignored.
        Dim resultPointer As New GTA.Native.Pointer(GetType(Integer))
        GTA.Native.Function.Call(Of Integer)("GET_MOUSE_WHEEL", resultPointer)
        Return resultPointer.Value
    End Function

    Public Function getMouseInput() As Vector2
        ' Both pointers are filled by GET_MOUSE_INPUT and become the X and Y of the returned
        ' vector.
        Dim resultPointerX As New GTA.Native.Pointer(GetType(Integer))
        Dim resultPointerY As New GTA.Native.Pointer(GetType(Integer))
        GTA.Native.Function.Call("GET_MOUSE_INPUT", resultPointerX, resultPointerY)
        Return New Vector2(resultPointerX.Value, resultPointerY.Value)
    End Function

    Public Function isMouseJustPressed(ByVal ButtonID As Integer) As Boolean
        Return GTA.Native.Function.Call(Of Boolean)("IS_MOUSE_BUTTON_JUST_PRESSED", ButtonID)
    End Function

End Module
