' Draws a phone screen by script each frame and turns mouse, keyboard, media, camera and contact
' activity into one PhoneEvents stream. Main is the per-frame entry: it calls drawFakePhone, which
' picks the drawing and input loop by PHONE_SUB_TASK. The nested PhoneMedia, PhoneCamera and
' PhoneContacts classes raise their own events; the handlers at the top of the class turn those
' into PHONE_SUB_TASK changes and HUD menu swaps, then re-raise them as PhoneEvents. Menus are
' MenuItem trees held by PhoneHUD, where DISPLAYING_MENU is the one drawn and navigated and
' PHONE_MENU is the root that ShowMainMenu returns to. Create must run before Main draws anything
' unless OverridePhoneState is passed, and PhoneHUD's menu properties must be assigned before any
' menu method runs, since they start with no value.
Imports GTA
Imports GTA.Native
Imports System.Collections.ObjectModel
Public Class MobilePhone


    ''' <summary>
    ''' drawFakePhone sets this to -1 and then clamps it to 0 at the end of every frame, so after
    ''' any drawn frame it holds 0.
    ''' </summary>
    Private FADEINTO As Int32 = 255
    Private VIEWPORT As Int32 = 0
    ''' <summary>
    ''' Text typed on the keyboard screen. loopKeyboard inserts "~n~" after every 12th letter;
    ''' showKeyboard and the Enter key empty it.
    ''' </summary>
    Private SMS_REPLY As String = ""
    ''' <summary>
    ''' Letters typed since the last "~n~" break in SMS_REPLY. Spaces are not added, so only letters
    ''' count toward the 12 that force a break.
    ''' </summary>
    Private MSG_BUFFER As String = ""
    ''' <summary>
    ''' Number being dialled. While it is non-empty, the call screen runs loopCallNumber each frame;
    ''' ShowMainMenu and the end of the call empty it.
    ''' </summary>
    Private OUT_NUMBER As String = ""
    ''' <summary>
    ''' Caller of the current incoming call. While it is non-empty, the call screen runs
    ''' loopRingTone each frame; the ring timeout and ShowMainMenu empty it.
    ''' </summary>
    Private IN_NUMBER As String = ""
    ''' <summary>
    ''' Maps contact events onto screen state. Setting IN_NUMBER or OUT_NUMBER together with
    ''' DRAW_CALL_SCREEN is what starts the ringing or dialling loops on the next drawn frames.
    ''' </summary>
    Private Sub Contacts_ContactEvent(ByVal EventType As PhoneContacts.ContactEventType, Sender As String, Message As String) Handles Contacts.ContactEvent
        Select Case EventType
            Case PhoneContacts.ContactEventType.IncomingCall
                Me.IN_NUMBER = Sender
                Me.PHONE_SUB_TASK = PhoneSubTask.DRAW_CALL_SCREEN
                RaiseEvent PhoneEvents(PhoneEventType.Calls, Sender, Message, 0)
            Case PhoneContacts.ContactEventType.IncomingSMS
                ' The receive tone is only started if no tracked sound is playing; the Messaging
                ' event is raised either way.
                If Me.Media.hasPreviousSoundFinished = True Then
                    Me.Media.MOBILE_SOUND = playSoundFromPed("MOBILE_PHONE_SMS_RECIEVE", Game.LocalPlayer.Character, True)
                End If

                RaiseEvent PhoneEvents(PhoneEventType.Messaging, Sender, Message, 0)
            Case PhoneContacts.ContactEventType.OutgoingCall

                ' The displayed menu becomes a single item holding the dialled number, so scroll
                ' and selection go back to the top. DISPLAYING_MENU_P points at the root menu as
                ' the back target.
                Me.SCREEN_OFFSET = 0
                Me.SelectedItem = 0
                Me.HUD.DISPLAYING_MENU_P = Me.HUD.PHONE_MENU
                Me.HUD.DISPLAYING_MENU.Clear()
                Me.HUD.addMenuItem(HUD.DISPLAYING_MENU, Message)
                'set to new menu
                EndSound(Media.MOBILE_SOUND, True)

                ' Message carries the dialled number (CallNumber sends "phone" as Sender), and
                ' this is what loopCallNumber later dials.
                Me.OUT_NUMBER = Message
                Me.PHONE_SUB_TASK = PhoneSubTask.DRAW_CALL_SCREEN
                RaiseEvent PhoneEvents(PhoneEventType.Calls, Sender, Message, 0)
            Case PhoneContacts.ContactEventType.OutgoingSMS
                RaiseEvent PhoneEvents(PhoneEventType.Messaging, Sender, Message, 0)
        End Select
    End Sub

    ''' <summary>
    ''' Maps media events onto screen state and HUD menus, then re-raises each one as a TV
    ''' PhoneEvent with the same Sender and Message.
    ''' </summary>
    Private Sub Media_MediaEvent(ByVal EventType As PhoneMedia.MediaEventType, Sender As String, Message As String) Handles Media.MediaEvent
        Select Case EventType
            Case PhoneMedia.MediaEventType.LoadingMovie
                ' The CLOSE menu is built locally; setDisplayMenu copies its item into
                ' DISPLAYING_MENU, so the local collection can go out of scope.
                Dim CloseMenu As New Collection(Of MenuItem)
                ' DISPLAYING_MENU_P ends up referring to the same collection object as
                ' DISPLAYING_MENU, so the Clear on the next line also empties what it sees.
                Me.HUD.DISPLAYING_MENU_P = Me.HUD.DISPLAYING_MENU
                Me.HUD.DISPLAYING_MENU.Clear()
                ' A click on CLOSE reaches subscribers as a Navigation event whose Message is
                ' "mediaclose".
                Me.HUD.addMenuItem(CloseMenu, "CLOSE", "mediaclose")
                Me.SelectedItem = 0
                Me.SCREEN_OFFSET = 0
                Me.HUD.setDisplayMenu(CloseMenu)
                ' DRAW_MOVIE makes drawFakePhone draw the movie and run drawTimer each frame.
                Me.PHONE_SUB_TASK = PhoneSubTask.DRAW_MOVIE
                RaiseEvent PhoneEvents(PhoneEventType.TV, Sender, Message, 0)
            Case PhoneMedia.MediaEventType.LoadingPhoto
                RaiseEvent PhoneEvents(PhoneEventType.TV, Sender, Message, 0)
            Case PhoneMedia.MediaEventType.UnloadingMovie
                Me.PHONE_SUB_TASK = PhoneSubTask.DRAW_MENU
                RaiseEvent PhoneEvents(PhoneEventType.TV, Sender, Message, 0)
            Case PhoneMedia.MediaEventType.UnloadingPhoto
                ' The wallpaper flag is turned off and both handles are zeroed, so every "> 0"
                ' check in ShowPhoto and drawFakePhone stops drawing the released texture.
                Me.DRAW_WALLPAPER = False
                PHONE_TEXTURES.Release()
                Me.Media.FAKE_DICTIONARY = 0
                Me.Media.FAKE_PHOTO = 0
                RaiseEvent PhoneEvents(PhoneEventType.TV, Sender, Message, 0)
            Case PhoneMedia.MediaEventType.SettingWallpaper
                ' Message is the FAKE_PHOTO handle sent as text. Only a positive number turns the
                ' wallpaper on; "0" or non-numeric text leaves DRAW_WALLPAPER as it was.
                If IsNumeric(Message) Then
                    If Integer.Parse(Message) > 0 Then
                        Me.DRAW_WALLPAPER = True
                    End If
                End If
                RaiseEvent PhoneEvents(PhoneEventType.TV, Sender, Message, 0)
            Case PhoneMedia.MediaEventType.FatalError
                debugThis("~r~ERROR")
                RaiseEvent PhoneEvents(PhoneEventType.TV, Sender, Message, 0)
        End Select
    End Sub

    ''' <summary>
    ''' Maps camera events onto screen state. CameraOn swaps the displayed menu for a single CLOSE
    ''' item whose Message is "camclose", and CameraOff returns to menu drawing.
    ''' </summary>
    Private Sub Camera_PhoneCameraEvent(ByVal EventType As PhoneCamera.PhoneCameraEventType, sender As String, Message As String) Handles Camera.PhoneCameraEvent
        Select Case EventType
            Case PhoneCamera.PhoneCameraEventType.CameraFullScreen
                RaiseEvent PhoneEvents(PhoneEventType.TV, "camera", "fullscreen", 0)
            Case PhoneCamera.PhoneCameraEventType.CameraOn
                Dim CloseMenu As New Collection(Of MenuItem)
                Me.HUD.DISPLAYING_MENU_P = Me.HUD.DISPLAYING_MENU
                Me.HUD.DISPLAYING_MENU.Clear()
                Me.HUD.addMenuItem(CloseMenu, "CLOSE", "camclose")
                Me.SelectedItem = 0
                Me.HUD.setDisplayMenu(CloseMenu)
                Me.PHONE_SUB_TASK = PhoneSubTask.DRAW_CAMERA
                RaiseEvent PhoneEvents(PhoneEventType.Camera, "camera", "on", 0)
            Case PhoneCamera.PhoneCameraEventType.CameraOff
                Me.PHONE_SUB_TASK = PhoneSubTask.DRAW_MENU
                RaiseEvent PhoneEvents(PhoneEventType.Camera, "camera", "off", 0)
        End Select
    End Sub
#Region "Media Events"
    ''' <summary>
    ''' Declared WithEvents so that Media_MediaEvent receives this instance's MediaEvent.
    ''' </summary>
    Public WithEvents Media As New PhoneMedia

    ''' <summary>
    ''' Tracks one sound id in MOBILE_SOUND that is shared by rings, key tones and the SMS tone,
    ''' along with the loaded movie deadline and photo handles. It reports changes through
    ''' MediaEvent and leaves screen switching to the outer handler.
    ''' </summary>
    Public Class PhoneMedia

        Public Enum MediaEventType As Int32
            LoadingMovie = 1
            UnloadingMovie = 2
            LoadingPhoto = 3
            UnloadingPhoto = 4
            SettingWallpaper = 5
            FatalError = 100
        End Enum


        Public Event MediaEvent(ByVal EventType As MediaEventType, Sender As String, Message As String)
        Private Sub sendEvents(ByVal EventType As MediaEventType, sender As String, Message As String)
            RaiseEvent MediaEvent(EventType, sender, Message)
        End Sub

        ''' <summary>
        ''' Movie end time in getTimerA units. A value above 0 tells UnloadMovie that a movie was
        ''' started. drawTimer sets it to Single.MaxValue once the end has been reported.
        ''' </summary>
        Public MOVIE_DURATION As Single = 0
        ''' <summary>
        ''' Texture handle from PHONE_TEXTURES.LoadTexture. 0 means no photo is loaded.
        ''' </summary>
        Public FAKE_PHOTO As Int32 = 0
        ''' <summary>
        ''' Dictionary handle from PHONE_TEXTURES.LoadDictionary. 0 means no dictionary is loaded.
        ''' </summary>
        Public FAKE_DICTIONARY As Int32 = 0
        ''' <summary>
        ''' Id of the last sound started through this class or the outer class. A value of 0 or less
        ''' is treated as no sound.
        ''' </summary>
        Public MOBILE_SOUND As Int32 = 0

        ''' <summary>
        ''' Starts one key-press tone with Value set as its "Number" variable. It returns False
        ''' without playing while the previous sound is still running, so loopCallNumber retries the
        ''' same digit on the next frame.
        ''' </summary>
        Public Function KeyTone(ByVal Value As Single) As Boolean
            KeyTone = False
            If hasPreviousSoundFinished() = True Then
                Me.MOBILE_SOUND = playSoundFromPed("PHONE_PRESS_KEY_SPEED", Game.LocalPlayer.Character, False)
                Native.Function.Call("SET_VARIABLE_ON_SOUND", Me.MOBILE_SOUND, "Number", Value)
                KeyTone = True
            End If
        End Function
        Public Function PlaySound(ByVal SoundName As String) As Boolean
            PlaySound = False
            If hasPreviousSoundFinished() = True Then
                Me.MOBILE_SOUND = playSoundFromPed(SoundName, Game.LocalPlayer.Character, True)
                PlaySound = True
            End If
        End Function

        ''' <summary>
        ''' Besides answering, this ends a finished sound through EndSound, so each caller that
        ''' tests it also frees the sound id it finds finished.
        ''' </summary>
        Public Function hasPreviousSoundFinished() As Boolean


            If Me.MOBILE_SOUND <= 0 Then
                Return True
            Else


                If Native.Function.Call(Of Boolean)("HAS_SOUND_FINISHED", Me.MOBILE_SOUND) = True Then
                    EndSound(Me.MOBILE_SOUND, True)
                    Return True
                Else
                    Return False
                End If
            End If
        End Function
        ''' <summary>
        ''' RingID must be exactly two characters: "07" plays MOBILE_PHONE_RING_07. Any other length
        ''' is ignored without notice, and nothing plays while an earlier sound is unfinished.
        ''' </summary>
        Public Sub Ring(ByVal RingID As String)
            If RingID.Length = 2 Then
                If Me.hasPreviousSoundFinished = True Then
                    Me.MOBILE_SOUND = playSoundFromPed("MOBILE_PHONE_RING_" & RingID, Game.LocalPlayer.Character, False)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Ends whatever sound MOBILE_SOUND holds, which may be a key tone or the SMS tone rather
        ''' than a ring.
        ''' </summary>
        Public Sub EndRing()

            EndSound(Me.MOBILE_SOUND, True)
        End Sub


        ''' <summary>
        ''' Index must be below XML.XML_String.Count. That entry is passed to SET_CURRENT_MOVIE, and
        ''' the matching XML_Single entry times 33 is added to getTimerA. For example, a timer of
        ''' 1000 and a value of 60 give 1000 + 1980 = 2980. The shared TV_PLAYLIST_INDEX follows the
        ''' index so drawTimer can step from it.
        ''' </summary>
        Public Sub loadMovie(ByVal Index As Int32)

            If XML.XML_String.Count > Index Then
                Native.Function.Call("SET_CURRENT_MOVIE", XML.XML_String.Item(Index))
                Native.Function.Call("PLAY_MOVIE")
                TV_PLAYLIST_INDEX = Index
                Me.MOVIE_DURATION = getTimerA() + (CSng(XML.XML_Single.Item(Index)) * 33)
                sendEvents(MediaEventType.LoadingMovie, "media", Me.MOVIE_DURATION)
            Else
                debugThis("~r~Couldn't load moviet at " & Index & " of total " & XML.XML_Titles.Count & " movies")
            End If
        End Sub
        ''' <summary>
        ''' The UnloadingMovie event is raised even when no movie was started, so the handler always
        ''' puts the screen back to DRAW_MENU.
        ''' </summary>
        Public Sub UnloadMovie()

            If Me.MOVIE_DURATION > 0 Then
                Native.Function.Call("STOP_MOVIE")
            End If
            sendEvents(MediaEventType.UnloadingMovie, "media", "")
        End Sub

        ''' <summary>
        ''' The .wtd file must exist in one of three folders under Game.InstallFolder, otherwise
        ''' FatalError is raised. LoadingPhoto "true" is raised whenever the file exists, even when
        ''' a handle comes back 0, so only the return value shows whether both handles loaded.
        ''' </summary>
        Public Function LoadPhoto(ByVal TXDName As String, ByVal TextureName As String) As Boolean
            LoadPhoto = False
            If System.IO.File.Exists(Game.InstallFolder & "\pc\textures\" & TXDName & ".wtd") _
                    Or System.IO.File.Exists(Game.InstallFolder & "\TBOGT\pc\textures\" & TXDName & ".wtd") _
                    Or System.IO.File.Exists(Game.InstallFolder & "\TLAD\pc\textures\" & TXDName & ".wtd") Then
                Me.FAKE_DICTIONARY = PHONE_TEXTURES.LoadDictionary(TXDName)
                If Me.FAKE_DICTIONARY > 0 Then
                    Me.FAKE_PHOTO = PHONE_TEXTURES.LoadTexture(Me.FAKE_DICTIONARY, TextureName)
                    If Me.FAKE_PHOTO > 0 Then
                        LoadPhoto = True
                    End If
                End If
                sendEvents(MediaEventType.LoadingPhoto, "media", "true")
            Else
                sendEvents(MediaEventType.FatalError, "media", "Photo does not exist")
            End If
        End Function
        ''' <summary>
        ''' The outer handler parses the handle sent here and turns the wallpaper on only when it is
        ''' positive.
        ''' </summary>
        Public Sub setLoadedPhotoAsBackground()
            sendEvents(MediaEventType.SettingWallpaper, "media", Me.FAKE_PHOTO)
        End Sub
        ''' <summary>
        ''' Only raises the event. The release itself and the zeroing of the handles happen in the
        ''' outer handler, which owns the shared PHONE_TEXTURES.
        ''' </summary>
        Public Sub UnloadTextures()

            sendEvents(MediaEventType.UnloadingPhoto, "media", "-1")
        End Sub
        ''' <summary>
        ''' Stops the tracked sound only when there is one; ids of 0 or less are skipped.
        ''' </summary>
        Public Sub endSounds()
            If Me.MOBILE_SOUND > 0 Then
                EndSound(Me.MOBILE_SOUND, True)
            End If

        End Sub
    End Class


#End Region


#Region "Camera Events"
    ''' <summary>
    ''' Declared WithEvents so that Camera_PhoneCameraEvent receives this instance's events.
    ''' </summary>
    Public WithEvents Camera As New PhoneCamera
    ''' <summary>
    ''' Switches the native phone camera on and off and reports each switch; the outer handler
    ''' changes the screen state.
    ''' </summary>
    Public Class PhoneCamera

        Public Enum PhoneCameraEventType As Int32
            CameraOn = 1
            CameraFullScreen = 2
            CameraOff = 3
        End Enum

        Public Event PhoneCameraEvent(ByVal EventType As PhoneCameraEventType, Sender As String, Message As String)
        Private Sub sendEvents(ByVal EventType As PhoneCameraEventType, sender As String, Message As String)
            RaiseEvent PhoneCameraEvent(EventType, sender, Message)
        End Sub

        ''' <summary>
        ''' The zoom is reset to 0.175 on every activation. The second CELL_CAM_ACTIVATE argument is
        ''' 1 only when FullScreen is set, and Message is the Boolean's text, "True" or "False".
        ''' </summary>
        Public Sub Activate(Optional ByVal FullScreen As Boolean = False)
            Native.Function.Call("CELL_CAM_SET_ZOOM", 0.175)
            If FullScreen = True Then
                Native.Function.Call("CELL_CAM_ACTIVATE", 1, 1)
            Else
                Native.Function.Call("CELL_CAM_ACTIVATE", 1, 0)
            End If

            sendEvents(PhoneCameraEventType.CameraOn, "camera", FullScreen.ToString)
        End Sub

        ''' <summary>
        ''' Both arguments are 0 to switch the camera off; the handler then goes back to DRAW_MENU.
        ''' </summary>
        Public Sub Deactivate()
            Native.Function.Call("CELL_CAM_ACTIVATE", 0, 0)
            sendEvents(PhoneCameraEventType.CameraOff, "camera", "false")
        End Sub
    End Class


#End Region


#Region "Contact Events"
    ''' <summary>
    ''' Declared WithEvents so that Contacts_ContactEvent receives this instance's events.
    ''' </summary>
    Public WithEvents Contacts As New PhoneContacts

    ''' <summary>
    ''' Holds the SMS inbox and the dialling state. The outer loopCallNumber reads NUMBER_ARRAY and
    ''' advances CALL_SUB_TASK one character at a time.
    ''' </summary>
    Public Class PhoneContacts
        Public Event ContactEvent(ByVal EventType As ContactEventType, Sender As String, Message As String)

        Private Sub sendEvents(ByVal EventType As ContactEventType, sender As String, Message As String)
            RaiseEvent ContactEvent(EventType, sender, Message)
        End Sub

        Public Enum ContactEventType As Int32
            IncomingCall = 1
            IncomingSMS = 2
            OutgoingCall = 3
            OutgoingSMS = 4
        End Enum
        ''' <summary>
        ''' Keypad form of the number being dialled, produced by mobilizeNumber. loopCallNumber sets
        ''' it to an empty array when the call ends.
        ''' </summary>
        Public Property NUMBER_ARRAY() As Char()
        ''' <summary>
        ''' Index of the next NUMBER_ARRAY character to dial. CallNumber sets it back to 0.
        ''' </summary>
        Public Property CALL_SUB_TASK As Int32 = 0
        ''' <summary>
        ''' Messages in arrival order. ShowMessages lists them in this order.
        ''' </summary>
        Public Inbox As New Collection(Of SMS)
        Dim PEER_NUMBER As String = ""

        ''' <summary>
        ''' Stores nothing here. The outer handler keeps Caller in IN_NUMBER, which starts the ring
        ''' loop.
        ''' </summary>
        Public Sub recieveCall(ByVal Caller As String)
            sendEvents(ContactEventType.IncomingCall, Caller, "")
        End Sub

        ''' <summary>
        ''' With ClearInbox set, the inbox is emptied first, so afterwards it holds only this
        ''' message.
        ''' </summary>
        Public Sub recieveMessage(ByVal Sender As String, ByVal Message As String, Optional ByVal ClearInbox As Boolean = False, Optional ByVal AutoLoadMessage As Boolean = False)
            If ClearInbox = True Then
                Inbox.Clear()
            End If
            Me.Inbox.Add(New SMS(Sender, Message))

            sendEvents(ContactEventType.IncomingSMS, Sender, Message)
        End Sub
        Public Sub inviteFriends()


        End Sub

        ''' <summary>
        ''' The index is reset before the event is raised, so dialling always starts at the first
        ''' character of the new number.
        ''' </summary>
        Public Sub CallNumber(ByVal CallingNumber As String)


            Me.CALL_SUB_TASK = 0
            Me.NUMBER_ARRAY = mobilizeNumber(CallingNumber)
            Me.PEER_NUMBER = CallingNumber
            sendEvents(ContactEventType.OutgoingCall, "phone", CallingNumber)
        End Sub
        ''' <summary>
        ''' Turns capital letters into phone keypad digits; digits and other characters stay as they
        ''' are. "CALL-5" becomes "2255-5". Lower-case letters (Asc 97 and above) and 'Z' (Asc 90)
        ''' are left unchanged.
        ''' </summary>
        Private Function mobilizeNumber(ByVal Number As String) As Char()

            Dim holdarray As Char() = Number.ToCharArray
            Dim Arrayindex As Int32 = 0
            For Each item As Char In holdarray
                If Not IsNumeric(item) Then


                    If Asc(item) >= 65 And Asc(item) <= 67 Then
                        'A,B,C => 2
                        holdarray.SetValue(Char.Parse("2"), Arrayindex)
                    ElseIf Asc(item) >= 68 And Asc(item) <= 70 Then
                        'D,E,F => 3
                        holdarray.SetValue(Char.Parse("3"), Arrayindex)
                    ElseIf Asc(item) >= 71 And Asc(item) <= 73 Then
                        'G,H,I => 4
                        holdarray.SetValue(Char.Parse("4"), Arrayindex)
                    ElseIf Asc(item) >= 74 And Asc(item) <= 76 Then
                        'J,K,L => 5
                        holdarray.SetValue(Char.Parse("5"), Arrayindex)
                    ElseIf Asc(item) >= 77 And Asc(item) <= 79 Then
                        'M,N,O => 6
                        holdarray.SetValue(Char.Parse("6"), Arrayindex)
                    ElseIf Asc(item) >= 80 And Asc(item) <= 83 Then
                        'P,Q,R,S => 7
                        holdarray.SetValue(Char.Parse("7"), Arrayindex)
                    ElseIf Asc(item) >= 84 And Asc(item) <= 86 Then
                        'T,U,V => 8
                        holdarray.SetValue(Char.Parse("8"), Arrayindex)
                    ElseIf Asc(item) >= 87 And Asc(item) <= 89 Then
                        'W,X,Y => 9
                        holdarray.SetValue(Char.Parse("9"), Arrayindex)
                    ElseIf Asc(item) >= 90 And Asc(item) <= 93 Then
                    End If

                End If
                ' For Each gives no position, so Arrayindex tracks it for SetValue. Writing into
                ' array elements while enumerating them is allowed.
                Arrayindex += 1
            Next
            Return holdarray
        End Function
    End Class

#End Region


    ''' <summary>
    ''' Dial deadline. loopCallNumber moves it 10000 ahead on every frame that still has characters
    ''' to dial.
    ''' </summary>
    Private RING_LOOP_TIME As Int32 = 0
    ''' <summary>
    ''' Shared by loopRingTone, where it is the unanswered-ring deadline, and loopCallTones, where
    ''' it is the time for the next calling tone 2000 ahead.
    ''' </summary>
    Private RING_LOOP_DELAY As Int32 = 0
    ''' <summary>
    ''' Size multiplier for photo sprites. loopImageViewer keeps it at 1 or more.
    ''' </summary>
    Private PHOTO_ZOOM As Int32 = 1
    ''' <summary>
    ''' Field of view given to the current camera. The wheel changes it in steps of 2, with a floor
    ''' of 20.
    ''' </summary>
    Private CELL_CAM_ZOOM As Single = 45.0F
    Public HUD As New PhoneHUD
    Private Property MenuList As Collection(Of Collection(Of MenuItem)) = New Collection(Of Collection(Of MenuItem))
    ''' <summary>
    ''' Menu depth. loopPhoneMain caps it at 2, and ShowMainMenu sets it back to 0.
    ''' </summary>
    Private MENU_LEVEL As Integer = 0
    Private ROOT_MENU As New Collection(Of MenuItem)
    ''' <summary>
    ''' Vertical shift added to each item's Y position, equal to -floor(SelectedItem / 5), so the
    ''' menu moves one page for every five items.
    ''' </summary>
    Private SCREEN_OFFSET As Double = 0F
    ''' <summary>
    ''' Index into DISPLAYING_MENU. drawFakePhone clamps it below the menu count each frame when the
    ''' menu is not empty.
    ''' </summary>
    Private Property SelectedItem() As Int32 = 0


    Private DRAW_WALLPAPER As Boolean = False
    ''' <summary>
    ''' Shared, so every MobilePhone instance reads and steps the same playlist position.
    ''' </summary>
    Private Shared TV_PLAYLIST_INDEX As Int32 = 0
    Private RING_LOOP_TIMES As Int32 = 0
    ''' <summary>
    ''' How long in ms an incoming ring lasts before the call is reported as ended.
    ''' SetRingMaxDuration changes it.
    ''' </summary>
    Private RING_MAX_TIME As Int32 = 10000
    Private SEL_OFFSET As Int32 = 0
    ''' <summary>
    ''' Guard for loopKeyboard. It is False while a key is being handled, and the method returns at
    ''' once when it finds it False.
    ''' </summary>
    Private LOOP_KEYBOARD_SAFE_ENTRY As Boolean = True

#Region "Simple Phone Functions"
    Public Enum PhoneEventType As Int32
        TurnedOff = -2
        Shutdown = -1
        Idle = 0
        Calls = 1
        Messaging = 2
        Keyboard = 4
        Navigation = 5
        TV = 6
        Camera = 7
        PhoneError = 100
    End Enum
    ''' <summary>
    ''' Selects the branch of drawFakePhone. DRAW_IDLE has no branch there, so in that state only
    ''' the background is drawn.
    ''' </summary>
    Private Enum PhoneSubTask As Int32
        DRAW_OFF = -1
        DRAW_MENU = 0
        DRAW_SCREEN = 1
        DRAW_IMAGE = 2
        DRAW_CAMERA = 3
        DRAW_KEYBOARD = 4
        DRAW_MOVIE = 5
        DRAW_CALL_SCREEN = 6
        DRAW_IDLE = 10
    End Enum
    Private PHONE_SUB_TASK As PhoneSubTask = PhoneSubTask.DRAW_OFF
    ''' <summary>
    ''' Hide stores here the state it replaces.
    ''' </summary>
    Private PHONE_SUB_TASK_P As PhoneSubTask = PhoneSubTask.DRAW_OFF


    ''' <summary>
    ''' Shared, so instances use one texture loader, and releasing it from one instance affects the
    ''' others.
    ''' </summary>
    Private Shared PHONE_TEXTURES As New Textures
    ''' <summary>
    ''' The single event subscribers see. ItemIndexInCurrentMenu carries the selected menu index or
    ''' the playlist index, and -1 for keyboard events.
    ''' </summary>
    Public Event PhoneEvents(ByVal EVENTID As PhoneEventType, Sender As String, Message As String, ItemIndexInCurrentMenu As Int32)

    ''' <summary>
    ''' The native writes the id through the Pointer, which is then read back as an Int32.
    ''' </summary>
    Private Function getPhoneRenderID() As Int32
        Dim RenderID As New Pointer(GetType(Int32))
        Native.Function.Call("GET_MOBILE_PHONE_RENDER_ID", RenderID)
        getPhoneRenderID = RenderID.Value
    End Function

    ''' <summary>
    ''' Returns the PhoneSubTask value as a number: -1 when off, 10 after Hide.
    ''' </summary>
    Public Function getState() As Int32
        getState = PHONE_SUB_TASK
    End Function
    ''' <summary>
    ''' Moves the phone off screen and switches to DRAW_IDLE, keeping the previous state in
    ''' PHONE_SUB_TASK_P.
    ''' </summary>
    Public Sub Hide()
        Native.Function.Call("SCRIPT_IS_MOVING_MOBILE_PHONE_OFFSCREEN", 1)
        PHONE_SUB_TASK_P = PHONE_SUB_TASK
        PHONE_SUB_TASK = PhoneSubTask.DRAW_IDLE
        RaiseEvent PhoneEvents(PhoneEventType.Idle, "sleep", "", 0)
    End Sub

    ''' <summary>
    ''' Returns at once if the phone already exists. A non-default model is applied only when
    ''' IS_MODEL_IN_CDIMAGE confirms it; otherwise only a debug message is shown and the phone is
    ''' still created with the model the player already has.
    ''' </summary>
    Public Sub Create(Optional ByVal PhoneModelHash As Int32 = -39973879)
        If MOBILE_CREATED = True Then Exit Sub
        Me.RESTORE_PENDING = False

        Me.SelectedItem = 0
        Me.SCREEN_OFFSET = 0.0F


        If PhoneModelHash <> -39973879 Then
            Dim Phone As New Model(PhoneModelHash)
            If Native.Function.Call(Of Boolean)("IS_MODEL_IN_CDIMAGE", Phone) = False Then
                debugThis("Please do not use models that are not available in CDIMAGE. Otherwise game will crash.")
            Else
                Native.Function.Call("CHANGE_PLAYER_PHONE_MODEL", Game.LocalPlayer.Index, PhoneModelHash)
            End If
        Else
            Native.Function.Call("CHANGE_PLAYER_PHONE_MODEL", Game.LocalPlayer.Index, -39973879)
        End If
        Native.Function.Call("SCRIPT_IS_USING_MOBILE_PHONE", True)
        Native.Function.Call("CREATE_MOBILE_PHONE", 1)
        Me.ENABLED = True
        MOBILE_CREATED = True
        PHONE_SUB_TASK = PhoneSubTask.DRAW_MENU
    End Sub

    ''' <summary>
    ''' Always lands on the main menu; PHONE_SUB_TASK_P is not read here.
    ''' </summary>
    Public Sub UnHide()
        Native.Function.Call("SCRIPT_IS_MOVING_MOBILE_PHONE_OFFSCREEN", 0)
        Me.ShowMainMenu()
        RaiseEvent PhoneEvents(PhoneEventType.Idle, "wake", "", 0)
    End Sub
    ''' <summary>
    ''' The unload calls raise events whose handlers set DRAW_MENU and release the textures.
    ''' DRAW_OFF is assigned after them, so the phone ends in the off state.
    ''' </summary>
    Public Sub Destroy()
        Media.endSounds()
        Me.Media.UnloadMovie()
        Me.Media.UnloadTextures()
        EndAllSounds()
        Native.Function.Call("DESTROY_MOBILE_PHONE")
        PHONE_SUB_TASK = PhoneSubTask.DRAW_OFF
        MOBILE_CREATED = False
        RaiseEvent PhoneEvents(PhoneEventType.TurnedOff, "phone", "off", 0)

    End Sub
    ''' <summary>
    ''' Hands the phone back to the game's SPcellphone and SPcellphoneMain scripts. The custom phone
    ''' is destroyed first only if Create had made it.
    ''' </summary>
    Public Sub RestoreDefaultMobile()

        If MOBILE_CREATED <> False Then
            Destroy()
        End If
        PHONE_SUB_TASK = PhoneSubTask.DRAW_OFF
        Native.Function.Call("REQUEST_SCRIPT", "SPcellphone")
        Native.Function.Call("REQUEST_SCRIPT", "SPcellphoneMain")
        ' The scripts are started only once both are loaded. Until then nothing starts, Main
        ' calls this again each frame, and TurnedOff "default" is raised on every call.
        Me.RESTORE_PENDING = True
        If Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphoneMain") = True And Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphone") = True Then
            Me.RESTORE_PENDING = False
            Native.Function.Call("START_NEW_SCRIPT", "SPcellphone", 16888)
            Native.Function.Call("MARK_SCRIPT_AS_NO_LONGER_NEEDED", "SPcellphone")
            Native.Function.Call("START_NEW_SCRIPT", "SPcellphoneMain", 16888)
            Native.Function.Call("MARK_SCRIPT_AS_NO_LONGER_NEEDED", "SPcellphoneMain")
        End If
        RaiseEvent PhoneEvents(PhoneEventType.TurnedOff, "default", "", 0)
    End Sub

    ''' <summary>
    ''' Set by Create and cleared by Destroy. Main draws only while it is True, unless
    ''' OverridePhoneState is passed.
    ''' </summary>
    Private MOBILE_CREATED As Boolean = False
    ''' <summary>
    ''' While True, Main calls RestoreDefaultMobile at the start of every frame.
    ''' </summary>
    Private RESTORE_PENDING As Boolean = False
    Private KEYBOARD_ON As Boolean = False
    ''' <summary>
    ''' drawFakePhone returns without drawing while this is False, except in DRAW_OFF, whose branch
    ''' sets it back to False.
    ''' </summary>
    Private ENABLED As Boolean = False

    ''' <summary>
    ''' When True, Main also draws to screen target 0 every frame, as if ProjectToAllScreens were
    ''' passed.
    ''' </summary>
    Public Property OutputToAllScreens As Boolean = False


    ''' <summary>
    ''' Each component is passed straight to DRAW_RECT or SET_TEXT_COLOUR.
    ''' </summary>
    Public Structure MobileHUDColor
        Public Property Red As Int32
        Public Property Green As Int32
        Public Property Blue As Int32
        Public Property Alpha As Int32
        Public Sub New(ByVal R As Int32, ByVal G As Int32, ByVal B As Int32, ByVal A As Int32)
            Red = R
            Green = G
            Blue = B
            Alpha = A
        End Sub
    End Structure
    ''' <summary>
    ''' The constructor never leaves SubMenu as Nothing, which loopPhoneMain needs when it reads
    ''' SubMenu.Count to decide between entering a sub menu and raising the item's event.
    ''' </summary>
    Public Class MenuItem
        Public Property Name As String
        Public Property Checked As Boolean
        Public Property Message As String
        Public Property SubMenu As Collection(Of MenuItem)
        Public Sub New(ByVal mName As String, ByVal mChecked As Boolean, Optional mSubMenu As Collection(Of MenuItem) = Nothing, Optional mMessage As String = "")
            Name = mName
            Message = mMessage
            Checked = mChecked
            If mSubMenu Is Nothing Then
                mSubMenu = New Collection(Of MenuItem)()
            End If
            SubMenu = mSubMenu
        End Sub
    End Class
    Public Class SMS
        Public Property Sender As String = ""
        Public Property Message As String = ""
        Public Property Attachment As String = ""
        Public Sub New(ByVal mSender As String, ByVal mMesagge As String, Optional ByVal mAttachment As String = "")
            Sender = mSender
            Message = mMesagge
            Attachment = mAttachment
        End Sub
    End Class

    ''' <summary>
    ''' Clears both call numbers and stops the tracked sound, so any ring or dialling loop stops.
    ''' setDisplayMenu then copies PHONE_MENU into the displayed menu.
    ''' </summary>
    Public Sub ShowMainMenu()
        Me.RING_LOOP_TIMES = 0
        Me.OUT_NUMBER = ""
        Me.IN_NUMBER = ""
        Me.Media.EndRing()

        Me.SelectedItem = 0
        PHONE_SUB_TASK = PhoneSubTask.DRAW_MENU
        Me.MENU_LEVEL = 0
        Me.HUD.setDisplayMenu(Me.HUD.PHONE_MENU)

    End Sub

    ''' <summary>
    ''' Resets the guard and both text buffers, so typing starts from an empty reply.
    ''' </summary>
    Public Sub showKeyboard()
        Me.LOOP_KEYBOARD_SAFE_ENTRY = True
        Me.SMS_REPLY = ""
        Me.MSG_BUFFER = ""
        PHONE_SUB_TASK = PhoneSubTask.DRAW_KEYBOARD
    End Sub

    ''' <summary>
    ''' Does nothing while the inbox is empty. Each SMS becomes an item named by its sender with
    ''' Message "msgenter", holding the text as one sub item with Message "endmessage". A menu
    ''' passed in is cleared and refilled, so the caller's collection is reused.
    ''' </summary>
    Public Sub ShowMessages(Optional ByVal MenuToHoldMessages As Collection(Of MenuItem) = Nothing)
        If Me.Contacts.Inbox.Count = 0 Then Exit Sub
        Me.HUD.DISPLAYING_MENU_P = Me.HUD.DISPLAYING_MENU
        Me.HUD.DISPLAYING_MENU.Clear()

        Dim MsgNumber As Int32 = 0
        If MenuToHoldMessages Is Nothing Then
            MenuToHoldMessages = New Collection(Of MenuItem)()
        End If
        MenuToHoldMessages.Clear()


        For Each item As SMS In Me.Contacts.Inbox
            Me.HUD.addMenuItem(MenuToHoldMessages, item.Sender, "msgenter")
            ' The menu was cleared before the loop, so MsgNumber is always the index of the item
            ' added just before.
            Me.HUD.addSubMenuItem(MenuToHoldMessages.Item(MsgNumber), item.Message, "endmessage")
            MsgNumber += 1
        Next

        Me.HUD.setDisplayMenu(MenuToHoldMessages)
        Me.PHONE_SUB_TASK = PhoneSubTask.DRAW_MENU
    End Sub


    ''' <summary>
    ''' The screen is switched only when both photo handles are positive.
    ''' </summary>
    Public Sub ShowPhoto()
        If Me.Media.FAKE_DICTIONARY > 0 And Me.Media.FAKE_PHOTO > 0 Then
            PHONE_SUB_TASK = PhoneSubTask.DRAW_IMAGE
        End If
    End Sub
    Public Sub ShowMovie()

        PHONE_SUB_TASK = PhoneSubTask.DRAW_MOVIE
    End Sub

    Public Sub ShowCamera()

        Me.PHONE_SUB_TASK = PhoneSubTask.DRAW_CAMERA
    End Sub

    Public Sub SetRingMaxDuration(ByVal MaxTimeInMs As Int32)
        RING_MAX_TIME = MaxTimeInMs
    End Sub
    ''' <summary>
    ''' On the first call (count 0) it plays ring "07" and sets the deadline to now + RING_MAX_TIME,
    ''' for example 2000 + 10000 = 12000. Once the deadline passes, it stops the ring, raises Calls
    ''' with the caller and "end", and clears IN_NUMBER so the call screen stops calling it.
    ''' </summary>
    Private Sub loopRingTone()
        If Me.RING_LOOP_TIMES = 0 Then
            Media.EndRing()
            Media.Ring("07")

            Me.RING_LOOP_DELAY = getTimerA() + Me.RING_MAX_TIME
            Me.RING_LOOP_TIMES += 1
        End If

        If Me.RING_LOOP_TIMES = 1 And Me.RING_LOOP_DELAY < getTimerA() Then
            Media.EndRing()
            Me.RING_LOOP_TIMES = 0
            RaiseEvent PhoneEvents(PhoneEventType.Calls, Me.IN_NUMBER, "end", 0)
            Me.IN_NUMBER = ""

        End If
    End Sub
    ''' <summary>
    ''' Plays the calling tone again whenever the last sound has finished and 2000 have passed since
    ''' the last tone.
    ''' </summary>
    Private Sub loopCallTones()
        If Me.Media.hasPreviousSoundFinished = True And Me.RING_LOOP_DELAY < getTimerA() Then
            Me.Media.MOBILE_SOUND = playSoundFromPed("CALLING_CELL_RING", Game.LocalPlayer.Character, False)
            Me.RING_LOOP_DELAY = getTimerA() + 2000
        End If
    End Sub
    Private Sub loopCallNumber(ByVal Number As String)

        ' At most one character is dialled per frame. CALL_SUB_TASK only advances once KeyTone
        ' actually starts a tone, so each digit waits for the previous tone to finish. Any other
        ' character is skipped.
        If Me.Contacts.NUMBER_ARRAY.Count > Me.Contacts.CALL_SUB_TASK Then
            ' IsNumeric and Single.Parse take the Char as text, so '7' is sent to KeyTone as 7.0.
            If IsNumeric(Me.Contacts.NUMBER_ARRAY(Me.Contacts.CALL_SUB_TASK)) Then
                If Me.Media.KeyTone(Single.Parse(Me.Contacts.NUMBER_ARRAY(Me.Contacts.CALL_SUB_TASK))) = True Then
                    Me.Contacts.CALL_SUB_TASK += 1

                End If
            Else
                Me.Contacts.CALL_SUB_TASK += 1
            End If

            ' Because the deadline moves on every dialling frame, the calling tones run for 10000
            ' after the last character. A last step at 3000 gives tones until 13000.
            Me.RING_LOOP_TIME = getTimerA() + 10000
        Else
            ' The end is reported only once the deadline has passed and the last tone has
            ' finished. Sender is "end" and Message the number. Clearing OUT_NUMBER stops the call
            ' screen from calling this again.
            If Me.RING_LOOP_TIME < getTimerA() And Me.Media.hasPreviousSoundFinished = True Then
                RaiseEvent PhoneEvents(PhoneEventType.Calls, "end", Me.OUT_NUMBER, 0)
                Me.OUT_NUMBER = ""
                Me.Contacts.NUMBER_ARRAY = New Char() {}
                Me.Contacts.CALL_SUB_TASK = 0
                EndSound(Me.Media.MOBILE_SOUND, True)
            Else
                loopCallTones()
            End If

        End If


    End Sub

    ''' <summary>
    ''' The wheel changes the field of view by 2 per frame in which it reports movement. Only the
    ''' lower limit of 20 is enforced.
    ''' </summary>
    Private Sub watchCellCamCommands()
        If getMouseWheel() > 0 Then
            Me.CELL_CAM_ZOOM += 2
            Game.CurrentCamera.FOV = Me.CELL_CAM_ZOOM
        ElseIf getMouseWheel() < 0 Then

            Me.CELL_CAM_ZOOM -= 2
            If Me.CELL_CAM_ZOOM <= 20 Then
                Me.CELL_CAM_ZOOM = 20
            End If
            Game.CurrentCamera.FOV = Me.CELL_CAM_ZOOM

        End If
    End Sub


    ''' <summary>
    ''' Returns at once while either the displayed or the root menu is empty. Otherwise it moves the
    ''' selection with the wheel, sets the page offset and handles the two mouse buttons.
    ''' </summary>
    Private Sub loopPhoneMain()


        If Me.HUD.DISPLAYING_MENU.Count = 0 Or Me.HUD.PHONE_MENU.Count = 0 Then
            Exit Sub
        End If
        'mouse wheel tasks:
        If getMouseWheel() > 0 Then
            Me.SelectedItem += 1
            If Me.SelectedItem >= Me.HUD.DISPLAYING_MENU.Count Then
                Me.SelectedItem = Me.HUD.DISPLAYING_MENU.Count - 1
            End If
            RaiseEvent PhoneEvents(PhoneEventType.Navigation, "mousewheel", "1", Me.SelectedItem)
        ElseIf getMouseWheel() < 0 Then

            Me.SelectedItem -= 1
            If Me.SelectedItem <= 0 Then
                Me.SelectedItem = 0
            End If
            RaiseEvent PhoneEvents(PhoneEventType.Navigation, "mousewheel", "-1", Me.SelectedItem)


        End If

        ' For SelectedItem 7, floor(7 / 5) = 1, so the offset is -1 and the item's Y of 0.05 + 7 *
        ' 0.2 = 1.45 becomes 0.45.
        Me.SCREEN_OFFSET = Math.Floor(Me.SelectedItem / 5) * -1


        If Me.HUD.DISPLAYING_MENU.Count > Me.SelectedItem Then
            'mouse key tasks:
            If isMouseJustPressed(1) Then

                ' The event is raised for the clicked item before the sub menu replaces it, so
                ' Sender and Message come from the parent item.
                If Me.HUD.DISPLAYING_MENU.Item(Me.SelectedItem).SubMenu.Count() > 0 Then
                    Me.HUD.DISPLAYING_MENU_P = Me.HUD.DISPLAYING_MENU

                    sendEvents(PhoneEventType.Navigation, Me.HUD.DISPLAYING_MENU, Me.SelectedItem)

                    Me.HUD.setDisplayMenu(Me.HUD.DISPLAYING_MENU.Item(Me.SelectedItem).SubMenu)
                    Me.SelectedItem = 0
                    Me.SCREEN_OFFSET = 0
                    Me.MENU_LEVEL += 1
                    If Me.MENU_LEVEL > 2 Then
                        Me.MENU_LEVEL = 2
                    End If
                Else
                    ' An item without a sub menu raises its Name and Message; subscribers act on
                    ' Message strings such as "mediaclose" or "msgenter".
                    sendEvents(PhoneEventType.Navigation, Me.HUD.DISPLAYING_MENU, Me.SelectedItem)
                End If
            ElseIf isMouseJustPressed(2) Then
                ' Button 2 goes back. ShowMainMenu sets MENU_LEVEL to 0, so every back press
                ' returns to the root menu rather than to the parent.
                MENU_LEVEL -= 1
                If MENU_LEVEL <= 0 Then
                    Me.SCREEN_OFFSET = 0
                    Me.MENU_LEVEL = 0
                    Me.ShowMainMenu()

                    Exit Sub
                ElseIf MENU_LEVEL > 0 Then
                    Me.SCREEN_OFFSET = 0
                    Me.SelectedItem = 0
                    Me.ShowMainMenu()
                    Me.HUD.DISPLAYING_MENU_P = Me.HUD.PHONE_MENU

                    sendEvents(PhoneEventType.Navigation, Me.HUD.DISPLAYING_MENU, Me.SelectedItem)
                Else
                    sendEvents(PhoneEventType.Navigation, Me.HUD.DISPLAYING_MENU, Me.SelectedItem)
                End If

                Me.SelectedItem = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' The zoom only changes while a photo is loaded and shown; it never goes below 1.
    ''' </summary>
    Private Sub loopImageViewer()
        If Me.Media.FAKE_DICTIONARY > 0 And Me.Media.FAKE_PHOTO > 0 And Me.PHONE_SUB_TASK = PhoneSubTask.DRAW_IMAGE Then
            If getMouseWheel() > 0 Then
                Me.PHOTO_ZOOM += 1
            ElseIf getMouseWheel() < 0 Then
                Me.PHOTO_ZOOM -= 1
                If Me.PHOTO_ZOOM <= 0 Then
                    Me.PHOTO_ZOOM = 1
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Handles at most one key per frame, checked in this order: space, backspace (8), Enter (13),
    ''' then A to Z.
    ''' </summary>
    Private Sub loopKeyboard()
        If Me.LOOP_KEYBOARD_SAFE_ENTRY = False Then Exit Sub
        Dim key As New Pointer(GetType(Int32))
        If Native.Function.Call(Of Int32)("GET_ASCII_JUST_PRESSED", 32, key) > 0 Then
            SMS_REPLY += " "
        ElseIf Native.Function.Call(Of Int32)("GET_ASCII_JUST_PRESSED", 8, key) > 0 Then
            Me.LOOP_KEYBOARD_SAFE_ENTRY = False
            If Me.SMS_REPLY.Length = 0 Then
                Me.LOOP_KEYBOARD_SAFE_ENTRY = True
                Exit Sub
            End If

            Dim LastBreakIndex As Int32 = Me.SMS_REPLY.LastIndexOf("~n~")
            ' When the reply ends with a "~n~" break, the break and the letter before it are
            ' removed. For example, "ABCDEFGHIJKL~n~" becomes "ABCDEFGHIJK", and MSG_BUFFER is
            ' rebuilt from that last line without spaces.
            If LastBreakIndex > -1 And LastBreakIndex = Me.SMS_REPLY.Length - 3 Then
                Me.SMS_REPLY = Me.SMS_REPLY.Remove(Me.SMS_REPLY.Length - 3)
                If Me.SMS_REPLY.Length > 0 Then
                    Me.SMS_REPLY = Me.SMS_REPLY.Remove(Me.SMS_REPLY.Length - 1)
                End If

                Me.MSG_BUFFER = Split(Me.SMS_REPLY, "~n~").Last().Replace(" ", "")
            Else
                If Me.MSG_BUFFER.Length > 0 Then
                    Me.MSG_BUFFER = Me.MSG_BUFFER.Remove(Me.MSG_BUFFER.Length - 1)
                End If
                Me.SMS_REPLY = Me.SMS_REPLY.Remove(Me.SMS_REPLY.Length - 1)
                'AS PROOF OF CONCEPT WE ONLY SUPPRESS LAST CHAR
            End If
            Me.LOOP_KEYBOARD_SAFE_ENTRY = True
        ElseIf Native.Function.Call(Of Int32)("GET_ASCII_JUST_PRESSED", 13, key) > 0 Then
            Me.SMS_REPLY = ""


            RaiseEvent PhoneEvents(PhoneEventType.Keyboard, "key", "enter", -1)
            RaiseEvent PhoneEvents(PhoneEventType.Messaging, "phone", "smsout", 0)
            Me.PHONE_SUB_TASK = PhoneSubTask.DRAW_MENU
        Else

            Dim newKey As String
            Me.LOOP_KEYBOARD_SAFE_ENTRY = False
            ' The first letter found pressed wins; Exit For leaves the others for later frames.
            ' Here the value written to the Pointer is tested, not the call's return value.
            For index As Int32 = 65 To 90
                Native.Function.Call(Of Int32)("GET_ASCII_JUST_PRESSED", index, key)
                If key.Value > 0 Then
                    newKey = AsciiToString(index)
                    Me.MSG_BUFFER += newKey
                    ' The 12th letter on a line gets "~n~" appended and the counter restarts, so
                    ' each line of SMS_REPLY holds 12 letters.
                    If Me.MSG_BUFFER.Length = 12 Then
                        Me.MSG_BUFFER = ""
                        newKey += "~n~"
                    End If
                    Me.SMS_REPLY += newKey
                    RaiseEvent PhoneEvents(PhoneEventType.Keyboard, "key", AsciiToString(index), -1)
                    Exit For

                End If

            Next


            Me.LOOP_KEYBOARD_SAFE_ENTRY = True
        End If
    End Sub

    ''' <summary>
    ''' Call once per frame. The first pass draws to the phone's own render target and runs input.
    ''' The optional second pass draws to target 0, and with PreventDoubleEvents it skips input so
    ''' nothing is handled twice in one frame.
    ''' </summary>
    Public Sub Main(Optional ByVal ProjectToAllScreens As Boolean = False, Optional PreventDoubleEvents As Boolean = True, Optional OverridePhoneState As Boolean = False)
        If Me.RESTORE_PENDING = True Then RestoreDefaultMobile()
        If OverridePhoneState = True Then

            drawFakePhone(-1, False)
            If ProjectToAllScreens Or OutputToAllScreens Then drawFakePhone(0, PreventDoubleEvents)
        Else
            If MOBILE_CREATED = True Then

                drawFakePhone(-1, False)
                If ProjectToAllScreens Or OutputToAllScreens Then drawFakePhone(0, PreventDoubleEvents)
            End If


        End If
    End Sub

    ''' <summary>
    ''' Raises the menu item's Name and Message with its index. A missing menu or an index outside 0
    ''' to Count - 1 gives a PhoneError "Menu error" instead.
    ''' </summary>
    Private Sub sendEvents(ByVal PhoneTaskID As PhoneEventType, ByVal Menu As Collection(Of MenuItem), Optional ByVal SelectedDefault As Int32 = 0)
        If Menu Is Nothing Then
            RaiseEvent PhoneEvents(PhoneEventType.PhoneError, "phone", "Menu error", SelectedDefault)
        ElseIf Menu.Count <= SelectedDefault Or SelectedDefault < 0 Then
            RaiseEvent PhoneEvents(PhoneEventType.PhoneError, "phone", "Menu error", SelectedDefault)
        Else
            RaiseEvent PhoneEvents(PhoneTaskID, Menu.Item(SelectedDefault).Name, Menu.Item(SelectedDefault).Message, SelectedDefault)
        End If
    End Sub

#End Region



#Region "New Screen functions"


#Region "HUD Property"

    ''' <summary>
    ''' Holds the colours, text sizes and font used by the drawing code, and the root and displayed
    ''' menus.
    ''' </summary>
    Public Class PhoneHUD
        Public HUD_BACKGROUND As MobileHUDColor
        Public HUD_FOREGROUND As MobileHUDColor
        Public HUD_TEXT_BACKGROUND As Boolean
        Public HUD_TEXT_SIZE_NORMAL As Single
        Public HUD_TEXT_SIZE_ZOOM As Single

        Public HUD_FONT As Int32


        ''' <summary>
        ''' Returns the index the new item gets, which is the count before adding: 0 for an empty
        ''' menu.
        ''' </summary>
        Public Function addMenuItem(ByVal Menu As Collection(Of MenuItem), ByVal Name As String, Optional ByVal Message As String = "") As Int32
            'returns menu index
            Dim Index As Int32 = Menu.Count
            Dim newItem As New MenuItem(Name, False, New Collection(Of MenuItem)(), Message)
            Menu.Add(newItem)
            Return Index
        End Function
        ''' <summary>
        ''' Appends under the given item's SubMenu; ShowMessages passes the item it has just added.
        ''' </summary>
        Public Function addSubMenuItem(ByVal Menu As MenuItem, ByVal Name As String, Optional ByVal Message As String = "") As Int32
            If Menu Is Nothing Then Return -1
            Dim newItem As New MenuItem(Name, False, New Collection(Of MenuItem)(), Message)
            'returns menu index
            Dim Index As Int32 = -1 'subitem index always is -1
            Menu.SubMenu.Add(newItem)
            Return Index
        End Function
        ''' <summary>
        ''' A font that CAN_FONT_BE_LOADED rejects leaves HUD_FONT unchanged.
        ''' </summary>
        Public Sub setFont(ByVal FontId As Int32)
            If Native.Function.Call(Of Boolean)("CAN_FONT_BE_LOADED", FontId) Then
                Native.Function.Call("LOAD_TEXT_FONT", FontId)
                Me.HUD_FONT = FontId
            End If
        End Sub

        ''' <summary>
        ''' Adds a third-level item under PHONE_MENU(MenuIndex).SubMenu(SubMenuIndex). If either
        ''' index is out of range, nothing is added and no error is raised.
        ''' </summary>
        Public Function addSubSubMenuItem(ByVal MenuIndex As Int32, ByVal SubMenuIndex As Int32, ByVal Name As String, Optional ByVal Message As String = "") As Int32
            Dim newItem As New MenuItem(Name, False, New Collection(Of MenuItem)(), Message)
            'returns menu index
            Dim Index As Int32 = -1 'subitem index always is -1

            If Me.PHONE_MENU.Count > MenuIndex And MenuIndex >= 0 Then
                If Me.PHONE_MENU.Item(MenuIndex).SubMenu.Count > SubMenuIndex And SubMenuIndex >= 0 Then
                    Me.PHONE_MENU.Item(MenuIndex).SubMenu.Item(SubMenuIndex).SubMenu.Add(newItem)
                End If
            End If
            Return Index
        End Function
        Public Property PHONE_MENU As Collection(Of MenuItem)
        Public Property DISPLAYING_MENU As Collection(Of MenuItem)
        Public Property DISPLAYING_MENU_P As Collection(Of MenuItem)

        ''' <summary>
        ''' Copies the items into the existing DISPLAYING_MENU object rather than replacing it, so
        ''' every reference to that object sees the new items.
        ''' </summary>
        Public Sub setDisplayMenu(ByVal MenuCol As Collection(Of MenuItem))


            Me.DISPLAYING_MENU.Clear()
            For Each Item As MenuItem In MenuCol
                Me.DISPLAYING_MENU.Add(Item)
            Next
        End Sub
        ''' <summary>
        ''' Copies the items into PHONE_MENU, then shows them at once.
        ''' </summary>
        Public Sub setMainMenu(ByVal MenuCol As Collection(Of MenuItem))
            Me.PHONE_MENU.Clear()
            For Each Item As MenuItem In MenuCol
                Me.PHONE_MENU.Add(Item)
            Next

            Me.setDisplayMenu(MenuCol)
        End Sub
        Public Sub ClearAllMenus()
            Me.PHONE_MENU.Clear()
            Me.DISPLAYING_MENU.Clear()
        End Sub
    End Class
#End Region
    ''' <summary>
    ''' Points text output at ScreenID and fills it with the background colour.
    ''' </summary>
    Private Sub clearScreen(ByVal ScreenID As Int32)

        Native.Function.Call("SET_TEXT_RENDER_ID", ScreenID)
        Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.HUD_BACKGROUND.Red, HUD.HUD_BACKGROUND.Green, HUD.HUD_BACKGROUND.Blue, HUD.HUD_BACKGROUND.Alpha)
    End Sub

    ''' <summary>
    ''' A targetID of 0 or more replaces the phone's render id. The native render target is set for
    ''' the frame and put back to 0 at the end.
    ''' </summary>
    Private Sub drawFakePhone(Optional targetID As Int32 = -1, Optional ByVal PreventEvents As Boolean = False)
        Dim phoneRenderID As Int32 = getPhoneRenderID()
        If targetID >= 0 Then
            phoneRenderID = targetID
        End If
        Dim SavedViewPort As New Pointer(GetType(Int32))
        ' While disabled, nothing is drawn except in DRAW_OFF, whose branch paints a blank screen.
        If Me.ENABLED = False And PHONE_SUB_TASK <> PhoneSubTask.DRAW_OFF Then
            Exit Sub
        End If

        Native.Function.Call("GET_SCREEN_VIEWPORT_ID", SavedViewPort)
        Native.Function.Call("SET_TEXT_RENDER_ID", phoneRenderID)


        Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.HUD_BACKGROUND.Red, HUD.HUD_BACKGROUND.Green, HUD.HUD_BACKGROUND.Blue, HUD.HUD_BACKGROUND.Alpha) 'DRAW FULL SCREEN BACKGROUND


        'Make "Selected item" always less then Menu Count
        If Me.SelectedItem >= Me.HUD.DISPLAYING_MENU.Count And Me.HUD.DISPLAYING_MENU.Count > 0 Then
            Me.SelectedItem = Me.HUD.DISPLAYING_MENU.Count - 1
        End If

        Select Case PHONE_SUB_TASK
            '##############################################################################.DRAW_OFF
            Case PhoneSubTask.DRAW_OFF

                Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.HUD_BACKGROUND.Red, HUD.HUD_BACKGROUND.Green, HUD.HUD_BACKGROUND.Blue, HUD.HUD_BACKGROUND.Alpha) 'DRAW FULL SCREEN BACKGROUND
                ENABLED = False
                '##############################################################################.DRAW_MENU
            Case PhoneSubTask.DRAW_MENU
                If PreventEvents = False Then
                    loopPhoneMain()
                End If

                Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.HUD_BACKGROUND.Red, HUD.HUD_BACKGROUND.Green, HUD.HUD_BACKGROUND.Blue, HUD.HUD_BACKGROUND.Alpha) 'DRAW FULL SCREEN BACKGROUND
                ' The wallpaper needs both the flag and two positive handles.
                If DRAW_WALLPAPER = True And Me.Media.FAKE_DICTIONARY > 0 And Me.Media.FAKE_PHOTO > 0 Then
                    Native.Function.Call("DRAW_SPRITE", Me.Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 1.0 * PHOTO_ZOOM, 0, 255, 255, 255, 255)
                End If
                Native.Function.Call("SET_TEXT_FONT", Me.HUD.HUD_FONT)
                Native.Function.Call("SET_TEXT_COLOUR", 255, 255, 255, 1)
                draw_fakePhoneMenu()

                '##############################################################################.DRAW_SCREEN
            Case PhoneSubTask.DRAW_SCREEN
                If PreventEvents = False Then
                    loopPhoneMain()
                End If

                Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.HUD_BACKGROUND.Red, HUD.HUD_BACKGROUND.Green, HUD.HUD_BACKGROUND.Blue, HUD.HUD_BACKGROUND.Alpha) 'DRAW FULL SCREEN BACKGROUND
                If DRAW_WALLPAPER = True And Me.Media.FAKE_DICTIONARY > 0 And Me.Media.FAKE_PHOTO > 0 Then
                    Native.Function.Call("DRAW_SPRITE", Me.Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 1.0 * PHOTO_ZOOM, 0, 255, 255, 255, 255)
                End If
                Native.Function.Call("SET_TEXT_FONT", Me.HUD.HUD_FONT)
                Native.Function.Call("SET_TEXT_COLOUR", 255, 255, 255, 1)
                draw_fakePhoneMenu()

                '##############################################################################.DRAW_IMAGE
            Case PhoneSubTask.DRAW_IMAGE
                If Me.Media.FAKE_DICTIONARY > 0 And Me.Media.FAKE_PHOTO > 0 Then
                    If PreventEvents = False Then
                        loopPhoneMain()
                    End If

                    If PreventEvents = False Then
                        loopImageViewer()
                    End If

                    ' On a phone render target (id above 0) the sprite height is halved: zoom 2
                    ' gives 2.0 by 1.0, and 2.0 by 2.0 otherwise.
                    If phoneRenderID > 0 Then
                        Native.Function.Call("DRAW_SPRITE", Me.Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 0.5 * PHOTO_ZOOM, 0, 255, 255, 255, 255)
                    Else
                        Native.Function.Call("DRAW_SPRITE", Me.Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 1.0 * PHOTO_ZOOM, 0, 255, 255, 255, 255)
                    End If

                End If


                '##############################################################################.DRAW_CAMERA
            Case PhoneSubTask.DRAW_CAMERA
                If PreventEvents = False Then
                    loopPhoneMain()
                End If


                ' Target 0 shows the camera image full screen. Otherwise it takes half the height,
                ' with the CLOSE menu drawn over it.
                If phoneRenderID = 0 Then
                    Native.Function.Call("DRAW_SPRITE_FRONT_BUFF", 0.5, 0.5, 1.0, 1.0, 0.0, 255, 255, 255, 255) 'DRAW FULL SCREEN BACKGROUND
                Else
                    Native.Function.Call("DRAW_SPRITE_FRONT_BUFF", 0.5, 0.5, 1.0, 0.5, 0.0, 255, 255, 255, 255) 'DRAW FULL SCREEN BACKGROUND
                    draw_fakePhoneMenu()
                End If


                If PreventEvents = False Then
                    watchCellCamCommands()
                End If
                '##############################################################################.DRAW_KEYBOARD
            Case PhoneSubTask.DRAW_KEYBOARD
                If PreventEvents = False Then
                    loopKeyboard()
                End If

                Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.HUD_BACKGROUND.Red, HUD.HUD_BACKGROUND.Green, HUD.HUD_BACKGROUND.Blue, HUD.HUD_BACKGROUND.Alpha) 'DRAW FULL SCREEN BACKGROUND
                If DRAW_WALLPAPER = True And Me.Media.FAKE_DICTIONARY > 0 And Me.Media.FAKE_PHOTO > 0 Then
                    Native.Function.Call("DRAW_SPRITE", Me.Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 1.0 * PHOTO_ZOOM, 0, 255, 255, 255, 255)
                End If
                Native.Function.Call("SET_TEXT_FONT", Me.HUD.HUD_FONT)

                Native.Function.Call("SET_TEXT_COLOUR", 255, 255, 255, 255)
                Native.Function.Call("SET_TEXT_SCALE", HUD.HUD_TEXT_SIZE_NORMAL, HUD.HUD_TEXT_SIZE_NORMAL)
                Native.Function.Call("SET_TEXT_CENTRE", True)
                Native.Function.Call("DISPLAY_TEXT_WITH_LITERAL_STRING", 0.5, 0.2, "STRING", Me.SMS_REPLY)

                '##############################################################################.DRAW_MOVIE
            Case PhoneSubTask.DRAW_MOVIE

                If PreventEvents = False Then
                    loopPhoneMain()
                End If

                Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.HUD_BACKGROUND.Red, HUD.HUD_BACKGROUND.Green, HUD.HUD_BACKGROUND.Blue, HUD.HUD_BACKGROUND.Alpha) 'DRAW FULL SCREEN BACKGROUND
                If DRAW_WALLPAPER = True And Me.Media.FAKE_DICTIONARY > 0 And Me.Media.FAKE_PHOTO > 0 Then
                    Native.Function.Call("DRAW_SPRITE", Me.Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 1.0 * PHOTO_ZOOM, 0, 255, 255, 255, 255)
                End If

                ' This tests targetID, not phoneRenderID, so the full-height movie is drawn only
                ' in Main's second pass to target 0.
                If targetID = 0 Then
                    Native.Function.Call("DRAW_MOVIE", 0.5, 0.5, 1.0, 1.0, 0.0, 100, 100, 100, 255)
                Else
                    Native.Function.Call("DRAW_MOVIE", 0.5, 0.5, 1.0, 0.5, 0.0, 100, 100, 100, 255)
                End If
                ' drawTimer runs only in the input pass, so playlist events are raised at most
                ' once per frame.
                If PreventEvents = False Then
                    drawTimer(Me.Media.MOVIE_DURATION)
                End If

                If PreventEvents = False Then
                    draw_fakePhoneMenu()
                End If


                '##############################################################################.DRAW_CALL_SCREEN
            Case PhoneSubTask.DRAW_CALL_SCREEN
                If PreventEvents = False Then
                    loopPhoneMain()
                End If


                ' Dialling and ringing are driven only by which number is set; both can run in the
                ' same frame.
                If Me.OUT_NUMBER.Length > 0 Then
                    loopCallNumber(Me.OUT_NUMBER)
                End If

                If Me.IN_NUMBER.Length > 0 Then

                    loopRingTone()
                End If

                draw_fakePhoneMenu()
        End Select

        FADEINTO = -1

        If FADEINTO <= 0 Then
            FADEINTO = 0
        End If

        ' Text output goes back to target 0 so later drawing in the frame is not sent to the
        ' phone.
        Native.Function.Call("SET_TEXT_RENDER_ID", 0)

    End Sub

    ''' <summary>
    ''' Reports the movie end and lets the wheel move the playlist index within 0 to Count - 1. It
    ''' only raises "advance"; loading the next movie is left to subscribers. With three movies, the
    ''' end of index 2 raises "movieend" for 2 and no "advance".
    ''' </summary>
    Private Sub drawTimer(ByVal EndTime As Single)

        ' Once the deadline has passed, "movieend" and "advance" are raised once: MOVIE_DURATION is
        ' then moved out of reach until a new movie is loaded.
        If (EndTime - getTimerA()) <= 0 Then
            RaiseEvent PhoneEvents(PhoneEventType.TV, "playlist", "movieend", TV_PLAYLIST_INDEX)
            TV_PLAYLIST_INDEX += 1
            If TV_PLAYLIST_INDEX < XML.XML_String.Count Then
                RaiseEvent PhoneEvents(PhoneEventType.TV, "playlist", "advance", TV_PLAYLIST_INDEX)
            End If
            Me.Media.MOVIE_DURATION = Single.MaxValue

        End If
        If getMouseWheel() > 0 Then
            TV_PLAYLIST_INDEX += 1
            If TV_PLAYLIST_INDEX >= XML.XML_String.Count Then
                TV_PLAYLIST_INDEX = XML.XML_String.Count - 1
            End If
            RaiseEvent PhoneEvents(PhoneEventType.TV, "playlist", "advance", TV_PLAYLIST_INDEX)
        ElseIf getMouseWheel() < 0 Then

            TV_PLAYLIST_INDEX -= 1
            If TV_PLAYLIST_INDEX <= 0 Then
                TV_PLAYLIST_INDEX = 0
            End If
            RaiseEvent PhoneEvents(PhoneEventType.TV, "playlist", "advance", TV_PLAYLIST_INDEX)
        End If
    End Sub
#End Region


    ''' <summary>
    ''' Each item is drawn at Y = 0.05 + 0.2 * index + SCREEN_OFFSET, centred. Its text state is set
    ''' just before it is drawn, and the selected item gets the zoom size, a drop shadow and an
    ''' optional background.
    ''' </summary>
    Private Sub draw_fakePhoneMenu()

        Dim ItemIndex As Int32 = 0
        Dim YPOSITION As Double = 0.05 'INCREMENT RESTRAINTS ON (Y) AXIS SCREEN
        'FONT POSITION
        For Each M As MenuItem In Me.HUD.DISPLAYING_MENU
            If ItemIndex = SelectedItem Then
                'SELECTED
                If HUD.HUD_TEXT_BACKGROUND = True Then
                    Native.Function.Call("SET_TEXT_BACKGROUND", True)
                End If
                Native.Function.Call("SET_TEXT_COLOUR", HUD.HUD_FOREGROUND.Red, HUD.HUD_FOREGROUND.Green, HUD.HUD_FOREGROUND.Blue, HUD.HUD_FOREGROUND.Alpha)
                Native.Function.Call("SET_TEXT_SCALE", HUD.HUD_TEXT_SIZE_ZOOM, HUD.HUD_TEXT_SIZE_ZOOM)
                Native.Function.Call("SET_TEXT_DROPSHADOW", 1, 45, 45, 45, 255)
            Else
                'NOT SELECTED
                Native.Function.Call("SET_TEXT_SCALE", HUD.HUD_TEXT_SIZE_NORMAL, HUD.HUD_TEXT_SIZE_NORMAL)
                Native.Function.Call("SET_TEXT_COLOUR", HUD.HUD_FOREGROUND.Red, HUD.HUD_FOREGROUND.Green, HUD.HUD_FOREGROUND.Blue, HUD.HUD_FOREGROUND.Alpha)
            End If
            Native.Function.Call("SET_TEXT_FONT", HUD.HUD_FONT)
            Native.Function.Call("SET_TEXT_CENTRE", True)
            Native.Function.Call("DISPLAY_TEXT_WITH_LITERAL_STRING", 0.5, YPOSITION + SCREEN_OFFSET, "STRING", M.Name)
            YPOSITION += 0.2
            ItemIndex += 1


        Next
    End Sub


    ''' <summary>
    ''' Stops both default phone scripts by name; RestoreDefaultMobile starts them again.
    ''' </summary>
    Public Sub DisableDefaultMobile()
        Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "spcellphonemain")
        Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "spcellphone")
    End Sub

End Class
