Imports GTA

Namespace MobilePhone
''' <summary>
''' Keeps the handles for the current phone sound, movie end time and photo texture. A value of 0 or
''' less means nothing is loaded or playing. Changes are reported through MediaEvent.
''' </summary>
Public Class PhoneMedia
    Public Property TV_PLAYLIST_INDEX As Integer = 0
    Public Property MOVIE_DURATION As Single = 0
    Public Property FAKE_PHOTO As Integer = 0 'textures for the photos for the music and photo apps    
    Public Property FAKE_DICTIONARY As Integer = 0
    Public Property MOBILE_SOUND As Integer = 0
    ''' <summary>
    ''' Message is always text. LoadingMovie carries the end time, SettingWallpaper the texture
    ''' handle, LoadingPhoto "true" and UnloadingPhoto "-1", each converted to a string.
    ''' </summary>
    Public Event MediaEvent(ByVal EventType As MediaEventType, ByVal Sender As String, ByVal Message As String)
    Public Enum MediaEventType
        LoadingMovie = 1
        UnloadingMovie = 2
        LoadingPhoto = 3
        UnloadingPhoto = 4
        SettingWallpaper = 5
        FatalError = 100
    End Enum
    Private Sub sendEvents(ByVal EventType As MediaEventType, ByVal sender As String, ByVal Message As String) 'This is a private procedure meant to be called when an event is raised
       RaiseEvent MediaEvent(EventType, sender, Message)
    End Sub
    ''' <summary>
    ''' Returns False and plays nothing while the previous sound is still running. Value is written
    ''' to the new sound's "Number" variable.
    ''' </summary>
    Public Function KeyTone(ByVal Value As Single, Optional AllowMultipleSounds As Boolean = False) As Boolean
        'This function changes the tone on the analog virtual Keypad
        Dim Tone As Boolean = False 'the tone player
        ' This check also ends a sound that has finished, so it has a side effect and must run
        ' before MOBILE_SOUND is overwritten.
        If hasPreviousSoundFinished Then 'Check if the sound has already finished playing
            Me.MOBILE_SOUND = Globals.playSoundFromPed("PHONE_PRESS_KEY_SPEED", Game.LocalPlayer.Character, AllowMultipleSounds) 'play the sound and set the sound variable
            Native.Function.Call("SET_VARIABLE_ON_SOUND", Me.MOBILE_SOUND, "Number", Value) 'Set the Pitch!
            Tone = True 'return true if the sound was played
        End If
        Return Tone
    End Function


    Public Function PlaySound(SoundName As String) As Boolean
        'This function plays an audio from the GTA.Audio and returns true if it is played
        Dim returnValue As Boolean = False 'the tone player
        If hasPreviousSoundFinished Then 'Check if the sound has already finished playing
            Me.MOBILE_SOUND = Globals.playSoundFromPed(SoundName, Game.LocalPlayer.Character, True) 'play the sound and set the release variable
            returnValue = True 'return true if the sound was played
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' A handle of 0 or less counts as finished. A finished sound is ended here, but MOBILE_SOUND
    ''' keeps the old handle until the next sound replaces it.
    ''' </summary>
    Public Function hasPreviousSoundFinished() As Boolean
        'This function checks if the previous sound has already finished playing and if not, if it has been idle
        If Me.MOBILE_SOUND <= 0 Then
            Return True 'the previous sound hasn't been started so we go ahead and play the new one
        End If
        If Native.Function.Call(Of Boolean)("HAS_SOUND_FINISHED", Me.MOBILE_SOUND) Then
            Globals.EndSound(Me.MOBILE_SOUND, True) 'make sure the previous sound is dead if the above function returns true
            Return True
        End If
        Return False
    End Function

    Public Sub Ring(ByVal RingID As String)

        ' An empty RingID does nothing. RingID must not be Nothing, because .Length is read first.
        If RingID.Length <= 0 Then Exit Sub 'if the ringtone is not specified then do nothing
        ' The ringtone is skipped silently if another phone sound is still playing.
        If hasPreviousSoundFinished() Then Me.MOBILE_SOUND = Globals.playSoundFromPed(RingID, Game.LocalPlayer.Character, False)
    End Sub
    Public Sub EndRing()
        ' Ends whatever MOBILE_SOUND holds, including key tones, and does so without the > 0 check
        ' that endSounds makes.
        Globals.EndSound(Me.MOBILE_SOUND, True) 'end the mobile sound
    End Sub
    'this will attempt to load the movie from the arrays on XML.vb
    Public Sub loadMovie(ByVal Index As Integer)
        ' MovieFileNames and MovieDurations are read with the same index, so both lists must stay
        ' in step. An index past the end only logs a debug message and raises no event.
        If XML.MovieFileNames.Count > Index Then
            Native.Function.Call("SET_CURRENT_MOVIE", XML.MovieFileNames.Item(Index)) 'load the movie
            Native.Function.Call("PLAY_MOVIE") 'play the movie from the beginning
            Me.TV_PLAYLIST_INDEX = Index 'reset the index in case other events need to be raised
            ' The XML duration is scaled by 32. For example, a duration of 10 ends 320 past the
            ' current timer A value.
            Me.MOVIE_DURATION = Globals.getTimerA() + (XML.MovieDurations.Item(Index) * 32) 'set the time at which the movie will end
            sendEvents(MediaEventType.LoadingMovie, "media", Me.MOVIE_DURATION)
        Else
            Globals.debugThis("~r~Couldn't load moviet at " & Index & " of total " & XML.MovieFileNames.Count & " movies")
        End If
    End Sub
    ''' <summary>
    ''' MovieDuration is added unscaled, so pass it in timer units. TV_PLAYLIST_INDEX is left
    ''' unchanged.
    ''' </summary>
    Public Sub loadMovie(ByVal MovieName As String, ByVal MovieDuration As Integer)
        Native.Function.Call("SET_CURRENT_MOVIE", MovieName) 'load the movie
        Native.Function.Call("PLAY_MOVIE") 'play the movie from the beginning
        Me.MOVIE_DURATION = Globals.getTimerA() + (MovieDuration) 'set the time at which the movie will end
        sendEvents(MediaEventType.LoadingMovie, "media", Me.MOVIE_DURATION)
    End Sub
    
    Public Sub UnloadMovie()
        ' STOP_MOVIE runs only once an end time has been set, while RELEASE_MOVIE always runs.
        ' MOVIE_DURATION is not reset here.
        If Me.MOVIE_DURATION > 0 Then
            Native.Function.Call("STOP_MOVIE") 'stop the movie
        End If
        Native.Function.Call("RELEASE_MOVIE") 'release the movie
        sendEvents(MediaEventType.UnloadingMovie, "media", "")
    End Sub

    ''' <summary>
    ''' Returns the texture handle, or 0. The .wtd file is looked for in the base, TBOGT and TLAD
    ''' texture folders. Only a missing file raises FatalError. A failed dictionary or texture load
    ''' returns 0 silently.
    ''' </summary>
    Public Function LoadPhoto(ByVal TXDName As String, ByVal TextureName As String) As Integer
        'This function will attempt to load a photo into the virtual phone's screen given a txd file and a texture name
        Dim returnValue As Integer = 0
        If (IO.File.Exists(Game.InstallFolder + "\pc\textures\" + TXDName + ".wtd") Or IO.File.Exists(Game.InstallFolder & "\TBOGT\pc\textures\" & TXDName & ".wtd") Or IO.File.Exists(Game.InstallFolder & "\TLAD\pc\textures\" & TXDName & ".wtd")) Then
            Me.FAKE_DICTIONARY = Globals.PHONE_TEXTURES.LoadDictionary(TXDName)
            If Me.FAKE_DICTIONARY > 0 Then
                Me.FAKE_PHOTO = Globals.PHONE_TEXTURES.LoadTexture(Me.FAKE_DICTIONARY, TextureName)
                If Me.FAKE_PHOTO > 0 Then
                    returnValue = Me.FAKE_PHOTO
                    sendEvents(MediaEventType.LoadingPhoto, "media", "true")
                End If
            End If
        Else
            sendEvents(MediaEventType.FatalError, "media", "Photo does not exist")
        End If
        Return returnValue
    End Function
    ''' <summary>
    ''' The texture's position in LoadedTextures is used to index LoadedDictionaries, so the two
    ''' lists must stay aligned. An unknown handle gives -1 and changes nothing.
    ''' </summary>
    Public Sub setPhotoAsBackground(ByVal TextureHandle As Integer)
        'This sub will choose a specified texture as the background
        Dim txdIndex As Integer = Globals.PHONE_TEXTURES.LoadedTextures.IndexOf(TextureHandle)
        Globals.debugThis("XXXXX" & txdIndex)
        If ((Globals.PHONE_TEXTURES.LoadedTextures.Count > txdIndex) And (Globals.PHONE_TEXTURES.LoadedDictionaries.Count > txdIndex) And (txdIndex > -1)) Then
            Me.FAKE_PHOTO = Globals.PHONE_TEXTURES.LoadedTextures.Item(txdIndex)
            Me.FAKE_DICTIONARY = Globals.PHONE_TEXTURES.LoadedDictionaries.Item(txdIndex)
            sendEvents(MediaEventType.SettingWallpaper, "media", Me.FAKE_PHOTO)
        End If
    End Sub
    ''' <summary>
    ''' Both handles are zeroed so that later &gt; 0 checks see no photo.
    ''' </summary>
    Public Sub UnloadTextures()
        Me.FAKE_DICTIONARY = 0
        Me.FAKE_PHOTO = 0
        Globals.PHONE_TEXTURES.Release()
        sendEvents(MediaEventType.UnloadingPhoto, "media", "-1")
    End Sub
    Public Sub endSounds()
        If Me.MOBILE_SOUND > 0 Then
            Globals.EndSound(Me.MOBILE_SOUND, True)
        End If
    End Sub
End Class
End Namespace
