' Shared helpers for a script on the GTA scripting library, mostly thin wrappers over native game
' functions for the hint camera, sounds, mouse input, on-screen debug text and random numbers.
' Natives that return values through out-parameters are given a Pointer, and its Value is read
' after the call. Sound IDs that callers keep alive can be collected in SoundPool so that
' EndAllSounds stops and releases them all at once.
Imports System.Collections.ObjectModel
Imports GTA
Imports GTA.Native
Module Globals
    ''' <summary>
    ''' Nothing in this module adds to SoundPool, so callers must add the IDs that playSoundFromPed
    ''' returns when ReleaseSoundImmediately is False.
    ''' </summary>
    Public SoundPool As New Collection(Of Integer)

    Public PHONE_TEXTURES As New Textures


    ''' <summary>
    ''' Aims the hint camera at the given world point for timeToDisplay milliseconds, then applies
    ''' FOV; defaults are 5000 and 50.
    ''' </summary>
    Sub HintCam(X As Single, Y As Single, Z As Single, Optional ByVal timeToDisplay As Integer = 5000, Optional ByVal FOV As Single = 50)
        [Function].Call("HINT_CAM", X, Y, Z, 0, 0, 0, timeToDisplay)
        [Function].Call("SET_HINT_FOV", FOV)
    End Sub

    Function getTimerA() As Integer
        Return [Function].Call(Of Integer)("TIMERA")
    End Function

    Function getPhoneRenderID() As Integer
        Dim id As New Pointer(GetType(Integer))
        [Function].Call("GET_MOBILE_PHONE_RENDER_ID", id)
        Return id.Value
    End Function

    Public Sub ZoomCamToPhone(ByVal FOV As Single)
        Dim o As GTA.Object = [Function].Call(Of GTA.Object)("GET_OBJECT_PED_IS_HOLDING", Game.LocalPlayer.Character)
        If Game.Exists(o) Then

            ' The offset is relative to the character's own axes. The very long hint duration
            ' keeps the camera on the held object until something else replaces the hint.
            Game.DefaultCamera.Position = Game.LocalPlayer.Character.GetOffsetPosition(New Vector3(-0.7, -0.1, 1.5))
            Dim p = o.Position
            HintCam(p.X, p.Y, p.Z, 100000000, FOV)

        End If
    End Sub

    Public Function playSoundFromPed(ByVal soundName As String, ByVal targetPed As Ped, Optional ByVal ReleaseSoundImmediately As Boolean = True) As Integer
        ' -1 means there is no ID for the caller to manage, both here and after an immediate
        ' release.
        If targetPed = Nothing Then Return -1
        Dim soundId As Integer = [Function].Call(Of Integer)("GET_SOUND_ID")
        [Function].Call("PLAY_SOUND_FROM_PED", soundId, soundName, targetPed)
        [Function].Call("SET_VARIABLE_ON_SOUND", soundId, "Speed", 0.2)
        [Function].Call("SET_VARIABLE_ON_SOUND", soundId, "Loudness", 1.2)
        ' Releasing the ID lets the sound play out untracked. Otherwise the caller owns the ID and
        ' must end it through EndSound or SoundPool.
        If ReleaseSoundImmediately Then
            [Function].Call("RELEASE_SOUND_ID", soundId)
            Return -1
        End If

        Return soundId
    End Function

    Public Sub EndAllSounds()
        For Each soundId In SoundPool
            [Function].Call("STOP_SOUND", soundId)
            [Function].Call("RELEASE_SOUND_ID", soundId)
        Next
        ' Cleared after the loop because changing a collection during For Each throws.
        SoundPool.Clear()
        [Function].Call("STOP_STREAM")
        [Function].Call("UNREGISTER_SCRIPT_WITH_AUDIO")
        [Function].Call("MUTE_POSITIONED_RADIO", 0)
        [Function].Call("STOP_MOVIE")
        [Function].Call("RELEASE_MOVIE")
    End Sub

    ''' <summary>
    ''' With StopSound False, only the ID is released, so the sound finishes on its own.
    ''' </summary>
    Public Sub EndSound(ByVal SoundID As Integer, Optional ByVal StopSound As Boolean = True)
        If StopSound Then [Function].Call("STOP_SOUND", SoundID)
        [Function].Call("RELEASE_SOUND_ID", SoundID)
    End Sub


    Public Function AsciiToString(ByVal AsciiCode As Integer) As String
        Return [Function].Call(Of String)("ASCII_INT_TO_STRING", AsciiCode)
    End Function

    Public Function getMouseWheel() As Integer
        Dim resultPointer As New Pointer(GetType(Integer))
        [Function].Call(Of Integer)("GET_MOUSE_WHEEL", resultPointer)
        Return resultPointer.Value
    End Function
    Public Function getMouseInput() As Vector2
        Dim resultPointerX As New Pointer(GetType(Integer))
        Dim resultPointerY As New Pointer(GetType(Integer))
        [Function].Call("GET_MOUSE_INPUT", resultPointerX, resultPointerY)
        Return New Vector2(resultPointerX.Value, resultPointerY.Value)
    End Function


    Public Function isMouseJustPressed(ByVal ButtonID As Integer) As Boolean
        Return [Function].Call(Of Boolean)("IS_MOUSE_BUTTON_JUST_PRESSED", ButtonID)
    End Function



    Public Sub debugThis(ByVal strx As String)
        [Function].Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", strx, 10000, 1)
    End Sub


    Public Function getRandomIntegerInRange(ByVal Low As Integer, ByVal High As Integer) As Integer
        Dim RandomNumber = New Pointer(GetType(Integer))
        ' The pointer is seeded with Low, so Low is returned if the native writes nothing.
        RandomNumber.SetValue(Low)
        [Function].Call("GENERATE_RANDOM_INT_IN_RANGE", Low, High, RandomNumber)
        Return RandomNumber.Value
    End Function


End Module
