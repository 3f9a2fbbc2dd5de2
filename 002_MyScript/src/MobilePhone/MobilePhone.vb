' Drives a phone that is drawn by script, one frame per call. Main calls drawFakePhone, which
' picks a render target and then branches on PHONE_SUB_TASK to draw one screen and run that
' screen's input loop. PHONE_SUB_TASK is the shared state for the whole class. The public Show,
' Create, Hide and Destroy methods change it, and so do the handlers for Contacts, Media and
' Camera events, which also rebuild the HUD display menu. Mouse wheel and button input moves
' SelectedItem and raises PhoneEvents with the chosen item's Name and Message. Nothing is drawn
' until Create has run, unless Main is called with OverridePhoneState. RestoreDefaultMobile hands
' control back to the game's own phone scripts and is retried from Main until they load.
Imports System.Collections.ObjectModel
Imports GTA
Namespace MobilePhone


    ''' <summary>
    ''' One instance holds all phone state. The host must call Main once per frame, because drawing,
    ''' ring timing, dialling and input polling all happen only inside that call.
    ''' </summary>
    Public Class MobilePhone

#Region "Members"

        Private FADEINTO As Integer = 255

        Private VIEWPORT As Integer = 0

        ''' <summary>
        ''' The text typed on the keyboard screen, with "~n~" tokens added as line breaks. It is
        ''' drawn centred on the DRAW_KEYBOARD screen and emptied when Enter is pressed.
        ''' </summary>
        Private SMS_REPLY As String = ""
        ''' <summary>
        ''' Holds the letters on the current line of SMS_REPLY, without spaces. When it reaches 12
        ''' letters it is emptied and a line break is added after the letter that filled it.
        ''' </summary>
        Private MSG_BUFFER As String = ""
        ''' <summary>
        ''' The number being dialled. While it is not empty, the call screen plays key tones and
        ''' then calling tones through loopCallNumber. It is emptied when the call ends and by
        ''' ShowMainMenu.
        ''' </summary>
        Private OUT_NUMBER As String = ""
        ''' <summary>
        ''' The caller of an incoming call. While it is not empty, the call screen loops the ring
        ''' tone. loopRingTone empties it when the last ring has run out, and ShowMainMenu empties
        ''' it too.
        ''' </summary>
        Private IN_NUMBER As String = ""
        ''' <summary>
        ''' True between Create and Destroy. Create checks it so that a second call only unhides the
        ''' phone, and Main draws when either this or Enabled is set.
        ''' </summary>
        Private MOBILE_CREATED As Boolean = False
        ''' <summary>
        ''' Set while the game's phone scripts are still loading. Main then calls
        ''' RestoreDefaultMobile again at the start of each frame until both scripts have started.
        ''' </summary>
        Private RESTORE_PENDING As Boolean = False

        Private KEYBOARD_ON As Boolean = False

        ''' <summary>
        ''' Create sets this and Destroy clears it, and so does drawing the DRAW_OFF screen.
        ''' drawFakePhone returns early while it is False, unless the state is DRAW_OFF.
        ''' </summary>
        Public Property Enabled() As Boolean = False

        ''' <summary>
        ''' When True, Main draws a second pass to render target 0 with events suppressed, in the
        ''' same way as the ProjectToAllScreens argument.
        ''' </summary>
        Public Property OutputToAllScreens As Boolean = False

        ''' <summary>
        ''' Chooses which screen drawFakePhone draws and which input loop runs. getState returns it
        ''' as an Integer.
        ''' </summary>
        Private PHONE_SUB_TASK As PhoneSubTask = PhoneSubTask.DRAW_OFF

        ''' <summary>
        ''' Hide stores the screen that was showing here before it switches to DRAW_IDLE.
        ''' </summary>
        Private PHONE_SUB_TASK_P As PhoneSubTask = PhoneSubTask.DRAW_OFF

        ''' <summary>
        ''' One event carries every kind of notice. Sender and Message change meaning with the type:
        ''' item Name and Message, a source word such as "camera" or "playlist", or a caller's
        ''' number. The index is the selected item, or -1 for keystrokes.
        ''' </summary>
        Public Event PhoneEvents(ByVal EVENTID As PhoneEventType, ByVal Sender As String, ByVal Message As String, ByVal ItemIndexInCurrentMenu As Integer)

        ''' <summary>
        ''' The WithEvents fields feed mediaEventHandler, cameraEventHandler and contactEventHandler
        ''' below, which switch screens in reaction.
        ''' </summary>
        Public WithEvents Media As New PhoneMedia
        Public WithEvents Camera As New PhoneCamera
        Public WithEvents Contacts As New PhoneContacts

        ' =========== {Misc} ================

        Private RING_LOOP_TIME As Integer = 0

        ''' <summary>
        ''' A deadline on timer A, shared by loopRingTone (when the next ring restarts) and
        ''' loopCallTones (when the next calling tone may play).
        ''' </summary>
        Private RING_LOOP_TIME_UNTIL_END As Integer = 0

        ''' <summary>
        ''' Counts the rings played for the current incoming call. For example, with 10 loops and a
        ''' 2000 ms delay, rings restart every 2 s, and the "end" event fires 2 s after the tenth
        ''' ring, about 20 s after the first.
        ''' </summary>
        Private RING_DONE_LOOPS As Integer = 0
        Private RING_LOOPS_MAX As Integer = 10
        Private RING_MAX_TIME As Integer = 10000
        ''' <summary>
        ''' The milliseconds between ring restarts. setDefaultRingTone overwrites it with its
        ''' Interval argument.
        ''' </summary>
        Private RING_DEFAULT_DELAY As Integer = 2000

        ''' <summary>
        ''' Multiplies the width and height of photo sprites. The wheel changes it in the image
        ''' viewer, and it is held at 1 or more.
        ''' </summary>
        Private PHOTO_ZOOM As Integer = 1

        ''' <summary>
        ''' Moves by 0.1 per wheel step on the camera screen, with a floor of 0.
        ''' </summary>
        Private CELL_CAM_ZOOM As Double = 0.1F

        ''' <summary>
        ''' Owns the main menu, the current and previous display menus, fonts, colours and layout
        ''' sizes. Every draw and navigation step reads from it.
        ''' </summary>
        Public HUD As New PhoneHUD

        ' =================================

        ' =========== {Menus} ==============

        Private Property MenuList As New Collection(Of Collection(Of MenuItem))

        ''' <summary>
        ''' The submenu depth, held between 0 and 2. The back button lowers it.
        ''' </summary>
        Private MENU_LEVEL As Integer = 0

        Private ROOT_MENU As New Collection(Of MenuItem)

        ''' <summary>
        ''' A vertical shift added to the y of every text item, so the page holding SelectedItem is
        ''' the one on screen. loopPhoneMain sets it.
        ''' </summary>
        Private SCREEN_OFFSET As Double = 0
        Private SEL_OFFSET As Integer = 0

        ' =================================

        ' =========== {Keyboard} ===========

        Private LOOP_KEYBOARD_SAFE_ENTRY As Boolean = True

        ' =================================

        Private Property SelectedItem As Integer = 0

        ''' <summary>
        ''' When True, screens draw Media.FAKE_PHOTO behind their content, but only while both
        ''' texture handles are positive. SettingWallpaper with a positive number sets it, and
        ''' UnloadingPhoto and Destroy clear it.
        ''' </summary>
        Private DRAW_WALLPAPER As Boolean = False

        ''' <summary>
        ''' DestroyMobilePhone releases and deletes this game object when it exists.
        ''' </summary>
        Private PHONE_OBJECT As GTA.Object = Nothing


#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Moves the mobile phone offscreen (puts it back into the user's pocket)
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Hide()
            ' Only the screen changes to DRAW_IDLE, which draws the background and wallpaper.
            ' MOBILE_CREATED stays True, so Main keeps drawing while the phone is hidden.
            Native.Function.Call("SCRIPT_IS_MOVING_MOBILE_PHONE_OFFSCREEN", 1)
            Me.PHONE_SUB_TASK_P = Me.PHONE_SUB_TASK
            Me.PHONE_SUB_TASK = PhoneSubTask.DRAW_IDLE
            RaiseEvent PhoneEvents(PhoneEventType.Idle, "sleep", "", 0)
        End Sub

        ''' <summary>
        ''' Creates the actual phone object, unhiding it in the process. The original GTA:IV model is the default
        ''' unless you pass an integer hash containg any custom phone model like the iFruit
        ''' </summary>
        ''' <param name="PhoneModelHash">CRC32 hash of pedmodel. Please use double\quad minusses in front of numbers.</param>
        ''' <remarks></remarks>
        Public Sub Create(Optional ByVal PhoneModelHash As Integer = -39973879)
            ' This is sent on both paths, so a repeated Create also marks the phone as in use
            ' before it unhides.
            Native.Function.Call("SCRIPT_IS_USING_MOBILE_PHONE", True)
            If MOBILE_CREATED = True Then
                UnHide()
            Else
                ' A first creation starts with no pending restore and the first menu row selected
                ' at the top of the screen.
                RESTORE_PENDING = False
                SelectedItem = 0
                SCREEN_OFFSET = 0
                ' The model is changed only for a hash other than the default argument, and only
                ' after a check that it is in CDIMAGE. A missing model just gives a debug message,
                ' and the phone is still created with the player's current model.
                If PhoneModelHash <> -39973879 Then
                    If Native.Function.Call(Of Boolean)("IS_MODEL_IN_CDIMAGE", New Model(PhoneModelHash)) = False Then
                        debugThis("Please do not use models that are not available in CDIMAGE. Otherwise game will crash.")
                    Else
                        Native.Function.Call("CHANGE_PLAYER_PHONE_MODEL", Game.LocalPlayer.Index, PhoneModelHash)
                    End If
                Else
                End If
                ' Once the phone is created, both flags are set and the state is DRAW_MENU, so the
                ' next Main draws the menu.
                Native.Function.Call("CREATE_MOBILE_PHONE", 1)
                Me.Enabled = True
                Me.MOBILE_CREATED = True
                PHONE_SUB_TASK = PhoneSubTask.DRAW_MENU
            End If
        End Sub

        Private Sub CreateMobilePhone()

        End Sub


        ''' <summary>
        ''' Makes the already created mobile phone object visible (pick it up from the user's pocket)
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub UnHide()
            ' ShowMainMenu also clears call numbers, unloads any movie and resets the selection.
            ' Unhiding therefore lands on the main menu, not on the screen Hide saved.
            Native.Function.Call("SCRIPT_IS_MOVING_MOBILE_PHONE_OFFSCREEN", 0)
            PHONE_SUB_TASK = PhoneSubTask.DRAW_MENU
            ShowMainMenu()
            RaiseEvent PhoneEvents(PhoneEventType.Idle, "wake", "", 0)
        End Sub

        ''' <summary>
        ''' Destroys the mobile phone object as well as the main loop
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Destroy()

            ' The steps run in order: drop the wallpaper, forget the added ring tones, release
            ' this instance's sounds, movie and textures, stop all sounds, and then remove the
            ' game phone. DefaultRingTone keeps its last value, so getRingTone still returns it
            ' afterwards.
            Me.DRAW_WALLPAPER = False

            Me.RING_TONES.Clear()

            Me.Media.endSounds()
            Me.Media.UnloadMovie()
            Me.Media.UnloadTextures()

            Globals.EndAllSounds()

            Native.Function.Call("DESTROY_MOBILE_PHONE")
            DestroyMobilePhone()

            ' With both flags False, Main without OverridePhoneState draws nothing more. With the
            ' override, the DRAW_OFF screen is drawn.
            PHONE_SUB_TASK = PhoneSubTask.DRAW_OFF
            MOBILE_CREATED = False

            Me.Enabled = False

            Native.Function.Call("SCRIPT_IS_USING_MOBILE_PHONE", False)

            RaiseEvent PhoneEvents(PhoneEventType.TurnedOff, "phone", "off", 0)

        End Sub

        Private Sub DestroyMobilePhone()
            ' The object is marked as no longer needed before it is deleted. The reference is then
            ' cleared, so a later call finds nothing to delete.
            If Game.Exists(PHONE_OBJECT) Then
                PHONE_OBJECT.NoLongerNeeded()
                PHONE_OBJECT.Delete()
            End If
            PHONE_OBJECT = Nothing
        End Sub

        ''' <summary>
        ''' Restores the phone scripts and restarts everything, such as contacts, inbox, etc. Does not clear your native scripts
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub RestoreDefaultMobile()
            ' When the phone exists, Destroy also raises TurnedOff ("phone", "off"), so that call
            ' produces two TurnedOff events.
            If MOBILE_CREATED Then
                Destroy()
            End If
            PHONE_SUB_TASK = PhoneSubTask.DRAW_OFF

            Native.Function.Call("REQUEST_SCRIPT", "SPcellphone")
            Native.Function.Call("REQUEST_SCRIPT", "SPcellphoneMain")
            ' Until both scripts have loaded, neither is started and Main calls this again each
            ' frame. The TurnedOff event is raised on every call.
            RESTORE_PENDING = True
            If Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphoneMain") And _
                    Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphone") Then
                RESTORE_PENDING = False
                Native.Function.Call("START_NEW_SCRIPT", "SPcellphone", 16888)
                Native.Function.Call("MARK_SCRIPT_AS_NO_LONGER_NEEDED", "SPcellphone")
                Native.Function.Call("START_NEW_SCRIPT", "SPcellphoneMain", 16888)
                Native.Function.Call("MARK_SCRIPT_AS_NO_LONGER_NEEDED", "SPcellphoneMain")
            End If
            RaiseEvent PhoneEvents(PhoneEventType.TurnedOff, "default", "", 0)

        End Sub

        ''' <summary>
        ''' Forces the terminator of the standard Rockstar mobile phone. Use it at the beginning of your scripts.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub DisableDefaultMobile()
            ' Ends every running instance of both scripts, named here in lower case. It does not
            ' start any replacement.
            Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "spcellphonemain")
            Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "spcellphone")
        End Sub

        ''' <summary>
        ''' Returns the state of which current Phone class member being displayed as a screen (Drawing)
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getState() As Integer
            ' The PhoneSubTask value is returned as its underlying Integer.
            Return PHONE_SUB_TASK
        End Function

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Checks the menu and index before any item is read. A null menu or an index outside 0 to
        ''' Count-1 raises PhoneError "Menu error" with that index. For example, index 3 in a menu
        ''' of three items gives the error, and index 2 sends the third item's Name and Message.
        ''' </summary>
        Private Sub sendEvents(ByVal PhoneTaskID As PhoneEventType, ByVal Menu As Collection(Of MenuItem), Optional ByVal SelectedDefault As Integer = 0)
            If Menu Is Nothing Then
                RaiseEvent PhoneEvents(PhoneEventType.PhoneError, "phone", "Menu error", SelectedDefault)
                Exit Sub
            End If
            If Menu.Count <= SelectedDefault Or SelectedDefault < 0 Then
                RaiseEvent PhoneEvents(PhoneEventType.PhoneError, "phone", "Menu error", SelectedDefault)
            Else
                RaiseEvent PhoneEvents(PhoneTaskID, Menu.Item(SelectedDefault).Name, Menu.Item(SelectedDefault).Message, SelectedDefault)
            End If
        End Sub

        ''' <summary>
        ''' Bridges contact events into screen changes and PhoneEvents. The call cases rebuild the
        ''' display as a single entry on the call screen and stop the current phone sound. Their
        ''' previous menu is set to the main menu.
        ''' </summary>
        Private Sub contactEventHandler(ByVal EventType As PhoneContacts.ContactEventType, ByVal Sender As String, ByVal Message As String) Handles Contacts.ContactEvent
            Select Case EventType
                Case PhoneContacts.ContactEventType.IncomingCall
                    SCREEN_OFFSET = 0
                    SelectedItem = 0
                    HUD.setPreviousDisplayMenu(HUD.getMainMenu)
                    HUD.getDisplayMenu.Clear()
                    HUD.addMenuItem(HUD.getDisplayMenu, Sender, "")
                    Globals.EndSound(Media.MOBILE_SOUND, True)
                    ' A non-empty IN_NUMBER is what makes the DRAW_CALL_SCREEN branch run
                    ' loopRingTone.
                    IN_NUMBER = Sender
                    PHONE_SUB_TASK = PhoneSubTask.DRAW_CALL_SCREEN
                    RaiseEvent PhoneEvents(PhoneEventType.Calls, Sender, Message, 0)
                Case PhoneContacts.ContactEventType.IncomingSMS
                    ' The SMS sound plays only when the previous phone sound has finished, so
                    ' sounds do not overlap. The event is raised either way.
                    If Media.hasPreviousSoundFinished Then
                        Media.MOBILE_SOUND = Globals.playSoundFromPed("MOBILE_PHONE_SMS_RECIEVE", Game.LocalPlayer.Character, True)
                    End If
                    RaiseEvent PhoneEvents(PhoneEventType.Messaging, Sender, Message, 0)
                Case PhoneContacts.ContactEventType.OutgoingCall
                    SCREEN_OFFSET = 0
                    SelectedItem = 0
                    HUD.setPreviousDisplayMenu(HUD.getMainMenu)
                    HUD.getDisplayMenu.Clear()
                    ' For an outgoing call the number arrives in Message. It is shown as the only
                    ' entry and stored in OUT_NUMBER, which starts the key-tone dialling in
                    ' loopCallNumber.
                    HUD.addMenuItem(HUD.getDisplayMenu, Message, "")
                    Globals.EndSound(Media.MOBILE_SOUND, True)
                    OUT_NUMBER = Message
                    PHONE_SUB_TASK = PhoneSubTask.DRAW_CALL_SCREEN
                    RaiseEvent PhoneEvents(PhoneEventType.Calls, Sender, Message, 0)
                Case PhoneContacts.ContactEventType.OutgoingSMS
                    RaiseEvent PhoneEvents(PhoneEventType.Messaging, Sender, Message, 0)
            End Select
        End Sub

        ''' <summary>
        ''' Turns media events into screen changes and re-raises most of them as TV events.
        ''' FatalError becomes PhoneError.
        ''' </summary>
        Private Sub mediaEventHandler(ByVal EventType As PhoneMedia.MediaEventType, ByVal Sender As String, ByVal Message As String) Handles Media.MediaEvent
            Select Case EventType
                Case PhoneMedia.MediaEventType.LoadingMovie
                    Dim mList As New Collection(Of MenuItem)
                    HUD.setPreviousDisplayMenu(HUD.getDisplayMenu)
                    HUD.getDisplayMenu.Clear()
                    ' A movie gets a new one-item menu ("close" / "mediaclose") as its display
                    ' menu, so the only selectable row during playback is the close item.
                    HUD.addMenuItem(mList, "close", "mediaclose")
                    SelectedItem = 0
                    SCREEN_OFFSET = 0
                    HUD.setDisplayMenu(mList)
                    PHONE_SUB_TASK = PhoneSubTask.DRAW_MOVIE
                    RaiseEvent PhoneEvents(PhoneEventType.TV, Sender, Message, 0)
                Case PhoneMedia.MediaEventType.LoadingPhoto
                    RaiseEvent PhoneEvents(PhoneEventType.TV, Sender, Message, 0)
                Case PhoneMedia.MediaEventType.UnloadingMovie
                    ' When the movie unloads, the state goes back to the menu screen, whatever
                    ' display menu is current.
                    PHONE_SUB_TASK = PhoneSubTask.DRAW_MENU
                    RaiseEvent PhoneEvents(PhoneEventType.TV, Sender, Message, 0)
                Case PhoneMedia.MediaEventType.UnloadingPhoto
                    DRAW_WALLPAPER = False
                    RaiseEvent PhoneEvents(PhoneEventType.TV, Sender, Message, 0)
                Case PhoneMedia.MediaEventType.SettingWallpaper
                    ' The wallpaper turns on only when Message is numeric and greater than 0. For
                    ' example, "3" turns it on, while "0" or text leaves the flag as it was. The
                    ' event is raised in every case.
                    If IsNumeric(Message) Then
                        If Integer.Parse(Message) > 0 Then
                            Me.DRAW_WALLPAPER = True
                        End If
                    End If
                    RaiseEvent PhoneEvents(PhoneEventType.TV, Sender, Message, 0)
                Case PhoneMedia.MediaEventType.FatalError
                    debugThis("~r~ERROR")
                    RaiseEvent PhoneEvents(PhoneEventType.PhoneError, Sender, Message, 0)
            End Select
        End Sub

        ''' <summary>
        ''' Turns camera events into screen changes and Camera or TV PhoneEvents.
        ''' </summary>
        Private Sub cameraEventHandler(ByVal EventType As PhoneCamera.PhoneCameraEventType, ByVal sender As String, ByVal Message As String) Handles Camera.PhoneCameraEvent
            Select Case EventType
                Case PhoneCamera.PhoneCameraEventType.CameraFullScreen
                    RaiseEvent PhoneEvents(PhoneEventType.TV, "camera", "fullscreen", 0)
                Case PhoneCamera.PhoneCameraEventType.CameraOn
                    ' Camera mode gets a one-item menu ("CLOSE" / "camclose") and the DRAW_CAMERA
                    ' state. SCREEN_OFFSET is not reset here, unlike the movie case.
                    Dim mList As New Collection(Of MenuItem)
                    HUD.setPreviousDisplayMenu(HUD.getDisplayMenu)
                    HUD.getDisplayMenu.Clear()
                    HUD.addMenuItem(mList, "CLOSE", "camclose")
                    SelectedItem = 0
                    HUD.setDisplayMenu(mList)
                    PHONE_SUB_TASK = PhoneSubTask.DRAW_CAMERA
                    RaiseEvent PhoneEvents(PhoneEventType.Camera, "camera", "on", 0)
                Case PhoneCamera.PhoneCameraEventType.CameraOff
                    PHONE_SUB_TASK = PhoneSubTask.DRAW_MENU
                    RaiseEvent PhoneEvents(PhoneEventType.Camera, "camera", "off", 0)
            End Select
        End Sub

        Public Sub ShowMainMenu()
            ' Puts the phone back to the top level: call and ring state cleared, any movie
            ' unloaded, the ring stopped, depth 0 and the main menu shown. UnHide and the back
            ' button both end here.
            RING_DONE_LOOPS = 0
            OUT_NUMBER = ""
            IN_NUMBER = ""
            SCREEN_OFFSET = 0
            Media.UnloadMovie()
            Media.EndRing()
            SelectedItem = 0
            PHONE_SUB_TASK = PhoneSubTask.DRAW_MENU
            MENU_LEVEL = 0
            HUD.setDisplayMenu(HUD.getMainMenu)
        End Sub

        Public Sub showKeyboard()
            ' Starts a new message with an empty text and line buffer, and reopens the keyboard
            ' guard so loopKeyboard accepts keys.
            LOOP_KEYBOARD_SAFE_ENTRY = True
            SMS_REPLY = ""
            MSG_BUFFER = ""
            PHONE_SUB_TASK = PhoneSubTask.DRAW_KEYBOARD
        End Sub

        Public Sub ShowMessages(Optional ByVal MenuToHoldMessages As Collection(Of MenuItem) = Nothing)
            ' When the inbox is empty, nothing changes, not even the screen.
            If Contacts.Inbox.Count = 0 Then Exit Sub
            HUD.setPreviousDisplayMenu(HUD.getDisplayMenu)
            HUD.getDisplayMenu.Clear()
            SCREEN_OFFSET = 0
            SelectedItem = 0
            Dim i As Integer = 0
            ' A caller-supplied collection is cleared and filled in place, so the caller keeps a
            ' reference to the shown list.
            If MenuToHoldMessages Is Nothing Then MenuToHoldMessages = New Collection(Of MenuItem)
            MenuToHoldMessages.Clear()

            ' Each SMS becomes a sender entry ("msgenter") with one sub item holding the text
            ' ("endmessage"). i follows the entry just added, and because loopPhoneMain enters
            ' submenus on button 1, clicking a sender opens its text.
            For Each m As SMS In Contacts.Inbox
                HUD.addMenuItem(MenuToHoldMessages, m.Sender, "msgenter")
                HUD.addSubMenuItem(MenuToHoldMessages.Item(i), m.Message, "endmessage")
                i += 1
            Next
            HUD.setDisplayMenu(MenuToHoldMessages)
            PHONE_SUB_TASK = PhoneSubTask.DRAW_MENU
        End Sub

        Public Sub ShowPhoto(Optional ByVal DictionaryIndex As Integer = 0, Optional ByVal PhotoIndex As Integer = 0)
            ' The two indexes are checked against their own lists separately. The screen switches
            ' to DRAW_IMAGE only when both chosen handles are positive, but the FAKE fields are
            ' assigned even when it does not switch.
            If PHONE_TEXTURES.LoadedDictionaries.Count > DictionaryIndex And PHONE_TEXTURES.LoadedTextures.Count > PhotoIndex Then
                Media.FAKE_DICTIONARY = PHONE_TEXTURES.LoadedDictionaries.Item(DictionaryIndex)
                Media.FAKE_PHOTO = PHONE_TEXTURES.LoadedTextures.Item(PhotoIndex)
                If Media.FAKE_DICTIONARY > 0 And Media.FAKE_PHOTO > 0 Then PHONE_SUB_TASK = PhoneSubTask.DRAW_IMAGE
            End If
        End Sub

        Public Sub ShowMovie()
            ' ShowMovie and ShowCamera only change the state. Unlike the media and camera event
            ' handlers, they build no close menu.
            PHONE_SUB_TASK = PhoneSubTask.DRAW_MOVIE
        End Sub

        Public Sub ShowCamera()
            PHONE_SUB_TASK = PhoneSubTask.DRAW_CAMERA
        End Sub

        ''' <summary>
        ''' Performs the main loop tasks. It works only if the mobile is already created and visible, unless the 3rd parameter is true
        ''' </summary>
        ''' <param name="ProjectToAllScreens">Renders the mobile to every cell cam screen</param>
        ''' <param name="PreventDoubleEvents">As the phone will cross threads (view screens), it will duplicate actions. This prevents it</param>
        ''' <param name="OverridePhoneState">If set to true, it will force render\broadcast</param>
        ''' <remarks></remarks>
        Public Sub Main(Optional ByVal ProjectToAllScreens As Boolean = False, Optional ByVal PreventDoubleEvents As Boolean = True, _
                        Optional ByVal OverridePhoneState As Boolean = False, Optional ByVal BroadcastToGameScreen As Boolean = False)
            ' A pending restore is retried before anything is drawn. Each draw call uses target
            ' -1, the phone's own render ID, first. The optional second pass to target 0 gets
            ' PreventDoubleEvents as PreventEvents, so input loops do not run twice in one frame.
            If RESTORE_PENDING Then RestoreDefaultMobile()
            If OverridePhoneState Then
                drawFakePhone(-1, BroadcastToGameScreen:=BroadcastToGameScreen)
                If ProjectToAllScreens Or Me.OutputToAllScreens Then drawFakePhone(0, PreventDoubleEvents)
            Else
                ' Either flag is enough to draw. OverridePhoneState skips this test, so a
                ' destroyed phone can still be drawn.
                If MOBILE_CREATED Or Me.Enabled Then
                    drawFakePhone(-1, BroadcastToGameScreen:=BroadcastToGameScreen)
                    If ProjectToAllScreens Or Me.OutputToAllScreens Then drawFakePhone(0, PreventDoubleEvents)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Specifies the max time how long a ring tone is allowed to play. Default is 10 seconds
        ''' </summary>
        ''' <param name="MaxTimeInMs">Amount of milliseconds</param>
        ''' <remarks></remarks>
        Public Sub SetRingMaxDuration(ByVal MaxTimeInMs As Integer)
            RING_MAX_TIME = MaxTimeInMs
        End Sub
#End Region

#Region "Ring tone stuff"

        Private Property RING_TONES As New Collection(Of String)

        Private Property DefaultRingTone As String = "PAYPHONE_RING_MT"

        Private Property RING_IS_ONE_TIME_ONLY As Boolean = False

        ''' <summary>
        ''' Adds another ring tone\#x5F\audio to the collection
        ''' </summary>
        ''' <param name="AudioName">The name of the audio as string</param>
        ''' <returns>Returns it's index</returns>
        ''' <remarks>Please note that Avast Antivirus will correctly report a false-positive for this method as "suspicious". Do not panick.</remarks>
        Public Function addRingTone(ByVal AudioName As String, Optional ByVal SetAsDefault As Boolean = True) As Integer
            ' The index is the count before the add, so the first tone gets 0. SetAsDefault is
            ' True by default, so each new tone replaces the default unless False is passed.
            Dim Index As Integer = RING_TONES.Count
            RING_TONES.Add(AudioName)
            If SetAsDefault Then DefaultRingTone = AudioName
            Return Index
        End Function

        ''' <summary>
        ''' Set up an existing ring tone as the default one. Its behaviour can be modified as well
        ''' </summary>
        ''' <param name="Index">Must exist, otherwise default will be used</param>
        ''' <param name="Interval">Delay between each loop</param>
        ''' <param name="HowManyTimesToPlay">Will loop X amount of times before stopping and sending the "call end" events</param>
        ''' <remarks>The Interval\quad s baseline is 1000</remarks>
        Public Sub setDefaultRingTone(ByVal Index As Integer, Optional ByVal Interval As Integer = 5000, Optional ByVal HowManyTimesToPlay As Integer = 1)
            ' An index outside the list changes nothing, not even Interval or the loop count. For
            ' example, Interval 5000 with one play gives one ring and an "end" event 5 s later.
            If RING_TONES.Count > Index And Index > -1 Then
                DefaultRingTone = RING_TONES.Item(Index)
                RING_DEFAULT_DELAY = Interval
                RING_LOOPS_MAX = HowManyTimesToPlay
            End If
        End Sub

        ''' <summary>
        ''' Returns the ring tone string based on it's index. Will return the default one if index is not found, or no tones are loaded yet
        ''' </summary>
        ''' <param name="Index"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getRingTone(ByVal Index As Integer) As String
            ' An index that is negative or past the end falls back to DefaultRingTone. This
            ' includes every index once Destroy has emptied the list.
            If RING_TONES.Count > Index And Index > -1 Then
                Return RING_TONES.Item(Index)
            Else
                Return DefaultRingTone
            End If
        End Function

        Public Sub Clear()
            Destroy()
        End Sub

#End Region

#Region "Loops"

        ''' <summary>
        ''' Runs each frame on the call screen while IN_NUMBER is set. When the deadline has passed
        ''' and rings remain, it restarts the tone and moves the deadline on by RING_DEFAULT_DELAY.
        ''' </summary>
        Private Sub loopRingTone()
            If RING_LOOP_TIME_UNTIL_END < getTimerA() And RING_DONE_LOOPS < RING_LOOPS_MAX Then
                Media.EndRing()
                Media.Ring(DefaultRingTone)
                RING_LOOP_TIME_UNTIL_END = getTimerA() + RING_DEFAULT_DELAY
                RING_DONE_LOOPS += 1
            End If
            ' After the last ring the deadline lies in the future, so this can only fire on a
            ' later frame. The "end" event carries the caller, and clearing IN_NUMBER stops
            ' further rings while the call screen stays up.
            If RING_DONE_LOOPS = RING_LOOPS_MAX And RING_LOOP_TIME_UNTIL_END < getTimerA() Then
                Media.EndRing()
                RING_DONE_LOOPS = 0
                RaiseEvent PhoneEvents(PhoneEventType.Calls, IN_NUMBER, "end", 0)
                IN_NUMBER = ""
            End If
        End Sub

        Private Sub loopCallTones()
            ' Plays the calling tone again only when the previous sound has finished and 2000 ms
            ' have passed since the last one.
            If Media.hasPreviousSoundFinished And RING_LOOP_TIME_UNTIL_END < getTimerA() Then
                Media.MOBILE_SOUND = Globals.playSoundFromPed("CALLING_CELL_RING", Game.LocalPlayer.Character, False)
                RING_LOOP_TIME_UNTIL_END = getTimerA() + 2000
            End If
        End Sub

        Private Sub loopCallNumber(ByVal Number As String)
            ' Each key tone plays one digit. CALL_SUB_TASK moves on only when KeyTone reports
            ' True, so a digit is retried on later frames until its tone is accepted. Any other
            ' character is skipped.
            If Contacts.NUMBER_ARRAY.Count > Contacts.CALL_SUB_TASK Then
                If IsNumeric(Contacts.NUMBER_ARRAY(Contacts.CALL_SUB_TASK)) Then
                    If Media.KeyTone(Single.Parse(Contacts.NUMBER_ARRAY(Contacts.CALL_SUB_TASK)), False) = True Then
                        Contacts.CALL_SUB_TASK += 1
                    End If
                Else
                    Contacts.CALL_SUB_TASK += 1
                End If
                ' Each frame spent on digits pushes the end time 10 s ahead. After the last digit,
                ' calling tones play for about 10 s before the call ends.
                RING_LOOP_TIME = getTimerA() + 10000
            Else
                If RING_LOOP_TIME < getTimerA() And Media.hasPreviousSoundFinished Then
                    ' Here the event has "end" as Sender and the number as Message, the reverse of
                    ' the order used for the end of an incoming call. Clearing NUMBER_ARRAY and
                    ' CALL_SUB_TASK readies Contacts for the next call.
                    RaiseEvent PhoneEvents(PhoneEventType.Calls, "end", OUT_NUMBER, 0)
                    OUT_NUMBER = ""
                    Contacts.NUMBER_ARRAY = New Char() {}
                    Contacts.CALL_SUB_TASK = 0
                    Globals.EndSound(Media.MOBILE_SOUND, True)
                Else
                    loopCallTones()
                End If
            End If
        End Sub

        Private Sub watchCellCamCommands()
            ' The wheel turned one way lowers the zoom by 0.1, held at 0 or above. For example,
            ' from 0.1 one step gives 0. The other way raises it by 0.1, and the native is given
            ' the new value each time.
            If getMouseWheel() > 0 Then
                CELL_CAM_ZOOM -= 0.1

                If CELL_CAM_ZOOM <= 0 Then CELL_CAM_ZOOM = 0

                Native.Function.Call("CELL_CAM_SET_ZOOM", CELL_CAM_ZOOM)

            ElseIf getMouseWheel() < 0 Then
                CELL_CAM_ZOOM += 0.1
                Native.Function.Call("CELL_CAM_SET_ZOOM", CELL_CAM_ZOOM)
            End If
        End Sub

        Private Sub loopPhoneMain()
            ' Nothing happens while the display menu or the main menu is empty, so the index
            ' checks below always have rows to work with.
            If HUD.getDisplayMenu.Count = 0 Or HUD.getMainMenu.Count = 0 Then Exit Sub
            If getMouseWheel() > 0 Then
                ' A positive wheel value moves the selection down the list and stops at the last
                ' item. A negative value moves it up and stops at 0. Each step raises a Navigation
                ' event with the new index.
                SelectedItem += 1
                If SelectedItem >= HUD.getDisplayMenu.Count Then SelectedItem = HUD.getDisplayMenu.Count - 1
                RaiseEvent PhoneEvents(PhoneEventType.Navigation, "mousewheel", "down", SelectedItem)

            ElseIf getMouseWheel() < 0 Then

                SelectedItem -= 1
                If SelectedItem <= 0 Then SelectedItem = 0
                RaiseEvent PhoneEvents(PhoneEventType.Navigation, "mousewheel", "up", SelectedItem)
            End If

            ' The offset is minus the page number, where one page holds 1/itemHeight rows. For
            ' example, with an item height of 0.1 and item 12 selected, Floor(12/10) = 1, so the
            ' text moves up by one whole screen height.
            SCREEN_OFFSET = Math.Floor(SelectedItem / (1.0F / HUD.getMenuItemHeight)) * -1

            If HUD.getDisplayMenu.Count > SelectedItem Then
                ' Button 1 on an item with a submenu saves the current menu as previous, reports
                ' the item, and then descends with selection and scroll reset. Depth is capped at
                ' 2. On a leaf item it only reports the item.
                If isMouseJustPressed(1) Then
                    If HUD.getDisplayMenu.Item(SelectedItem).SubMenu.Count > 0 Then
                        HUD.setPreviousDisplayMenu(HUD.getDisplayMenu)
                        sendEvents(PhoneEventType.Navigation, HUD.getDisplayMenu, SelectedItem)
                        HUD.setDisplayMenu(HUD.getDisplayMenu.Item(SelectedItem).SubMenu)
                        SelectedItem = 0
                        SCREEN_OFFSET = 0
                        MENU_LEVEL += 1
                        If MENU_LEVEL > 2 Then MENU_LEVEL = 2
                    Else
                        sendEvents(PhoneEventType.Navigation, HUD.getDisplayMenu, SelectedItem)
                    End If
                    Exit Sub
                ElseIf isMouseJustPressed(2) Then
                    MENU_LEVEL -= 1
                    If MENU_LEVEL <= 0 Then
                        SCREEN_OFFSET = 0
                        MENU_LEVEL = 0
                        ShowMainMenu()
                        Exit Sub
                    ElseIf MENU_LEVEL > 0 Then
                        SCREEN_OFFSET = 0
                        SelectedItem = 0
                        ShowMainMenu()
                        HUD.setPreviousDisplayMenu(HUD.getMainMenu)
                    End If
                    SelectedItem = 0
                End If
            Else
                Exit Sub
            End If
        End Sub

        Private Sub loopImageViewer()
            ' Runs only while both texture handles are positive and the image screen is active.
            ' The wheel zooms in without a limit and zooms out down to 1.
            If Media.FAKE_DICTIONARY > 0 And Media.FAKE_PHOTO > 0 And Me.PHONE_SUB_TASK = PhoneSubTask.DRAW_IMAGE Then
                If getMouseWheel() > 0 Then
                    PHOTO_ZOOM += 1
                Else
                    If getMouseWheel() < 0 Then
                        PHOTO_ZOOM -= 1
                        If PHOTO_ZOOM <= 0 Then PHOTO_ZOOM = 1
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Handles at most one key per frame, in this order: space, backspace, Enter, then the
        ''' first letter from A to Z that was just pressed. The guard flag blocks other calls while
        ''' SMS_REPLY is being edited.
        ''' </summary>
        Private Sub loopKeyboard()
            Dim key As New Native.Pointer(GetType(Integer))
            If Me.LOOP_KEYBOARD_SAFE_ENTRY = False Then Exit Sub

            ' The codes 32, 8 and 13 are the ASCII values for space, backspace and carriage
            ' return. A space goes into SMS_REPLY only, so it never counts towards the 12-letter
            ' line.
            If Native.Function.Call(Of Integer)("GET_ASCII_JUST_PRESSED", 32, key) > 0 Then
                SMS_REPLY += " "
            ElseIf Native.Function.Call(Of Integer)("GET_ASCII_JUST_PRESSED", 8, key) > 0 Then
                Me.LOOP_KEYBOARD_SAFE_ENTRY = False
                If SMS_REPLY.Length = 0 Then
                    Me.LOOP_KEYBOARD_SAFE_ENTRY = True
                    Exit Sub
                End If
                Dim LastBreakIndex As Integer = SMS_REPLY.LastIndexOf("~n~")
                ' When the reply ends in a line break, the token and the letter before it are
                ' removed together. One press then undoes the wrap: "ABCDEFGHIJKL~n~" becomes
                ' "ABCDEFGHIJK", and the letters of that line count again towards the next break.
                If LastBreakIndex > -1 And LastBreakIndex = SMS_REPLY.Length - 3 Then
                    SMS_REPLY = SMS_REPLY.Remove(SMS_REPLY.Length - 3)
                    If SMS_REPLY.Length > 0 Then SMS_REPLY = SMS_REPLY.Remove(SMS_REPLY.Length - 1)
                    Me.MSG_BUFFER = Split(SMS_REPLY, "~n~").Last().Replace(" ", "")
                Else
                    If MSG_BUFFER.Length > 0 Then MSG_BUFFER = MSG_BUFFER.Remove(MSG_BUFFER.Length - 1)
                    ' Without a trailing break, one character is removed from the reply and one
                    ' from the line buffer.
                    SMS_REPLY = SMS_REPLY.Remove(SMS_REPLY.Length - 1)
                End If
                Me.LOOP_KEYBOARD_SAFE_ENTRY = True

            ElseIf Native.Function.Call(Of Integer)("GET_ASCII_JUST_PRESSED", 13, key) > 0 Then
                ' The reply is emptied before the events are raised, and the screen then goes back
                ' to the menu.
                SMS_REPLY = ""
                RaiseEvent PhoneEvents(PhoneEventType.Keyboard, "key", "enter", -1)
                RaiseEvent PhoneEvents(PhoneEventType.Messaging, "phone", "smsout", 0)
                Me.PHONE_SUB_TASK = PhoneSubTask.DRAW_MENU
            Else
                Me.LOOP_KEYBOARD_SAFE_ENTRY = False

                ' A-Z
                For i As Integer = 65 To 90
                    Native.Function.Call(Of Integer)("GET_ASCII_JUST_PRESSED", i, key)
                    If key.Value > 0 Then
                        Dim c As String = Globals.AsciiToString(i)
                        Me.MSG_BUFFER &= c
                        ' On the 12th letter of a line the break is added after that letter, and
                        ' the buffer starts over for the next line.
                        If Me.MSG_BUFFER.Length = 12 Then
                            Me.MSG_BUFFER = ""
                            c &= "~n~"
                        End If
                        Me.SMS_REPLY &= c

                        RaiseEvent PhoneEvents(PhoneEventType.Keyboard, "key", Globals.AsciiToString(i), -1)
                        Exit For
                    End If

                Next

                Me.LOOP_KEYBOARD_SAFE_ENTRY = True

            End If
        End Sub

#End Region

#Region "Draw screen"

        ''' <summary>
        ''' A targetID of -1 draws to the phone's own render ID, and 0 or more draws to that target.
        ''' PreventEvents skips the input loops, so the second pass draws only. The function returns
        ''' early while Enabled is False, unless the screen is DRAW_OFF.
        ''' </summary>
        Private Sub drawFakePhone(Optional ByVal targetID As Integer = -1, Optional ByVal PreventEvents As Boolean = False, Optional ByVal BroadcastToGameScreen As Boolean = False)
            Dim RenderID As Integer = getPhoneRenderID()
            If targetID >= 0 Then
                RenderID = targetID
            End If
            Dim SavedViewPort As New Native.Pointer(GetType(Integer))

            If Not Enabled And PHONE_SUB_TASK <> PhoneSubTask.DRAW_OFF Then
                Exit Sub
            End If

            Native.Function.Call("GET_SCREEN_VIEWPORT_ID", SavedViewPort)

            ' When BroadcastToGameScreen is True, the render target is not set here. The
            ' clearScreen calls in the branches below still set it.
            If BroadcastToGameScreen = False Then Native.Function.Call("SET_TEXT_RENDER_ID", RenderID)

            ' Pulls the selection back to the last row if the display menu has shrunk. An empty
            ' menu leaves it as it is.
            If SelectedItem >= HUD.getDisplayMenu.Count And HUD.getDisplayMenu.Count > 0 Then
                SelectedItem = HUD.getDisplayMenu.Count - 1
            End If

            Native.Function.Call("SET_TEXT_FONT", HUD.getFont)
            Native.Function.Call("SET_TEXT_SCALE", HUD.getFontSize, HUD.getFontSize)

            Select Case PHONE_SUB_TASK
                Case PhoneSubTask.DRAW_OFF
                    clearScreen(RenderID)
                    ' The off screen is an opaque background. Clearing Enabled here leaves
                    ' DRAW_OFF as the only state that later frames still draw.
                    Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.getBackgroundColor.Red, HUD.getBackgroundColor.Green, HUD.getBackgroundColor.Blue, 255)
                    Me.Enabled = False

                Case PhoneSubTask.DRAW_MENU
                    clearScreen(RenderID)
                    If PreventEvents = False Then loopPhoneMain()
                    ' DRAW_MENU draws its background fully opaque, while DRAW_SCREEN below uses
                    ' the HUD background alpha.
                    Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.getBackgroundColor.Red, HUD.getBackgroundColor.Green, HUD.getBackgroundColor.Blue, 255)
                    drawfakePhoneMenu()

                Case PhoneSubTask.DRAW_SCREEN
                    clearScreen(RenderID)
                    If PreventEvents = False Then loopPhoneMain()
                    Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.getBackgroundColor.Red, HUD.getBackgroundColor.Green, HUD.getBackgroundColor.Blue, HUD.getBackgroundColor.Alpha)
                    drawfakePhoneMenu()


                Case PhoneSubTask.DRAW_IMAGE
                    clearScreen(RenderID)
                    If Media.FAKE_DICTIONARY > 0 And Media.FAKE_PHOTO > 0 Then
                        If PreventEvents = False Then loopPhoneMain()
                        If PreventEvents = False Then loopImageViewer()
                        ' On the phone's own target the photo sprite is half as tall as it is
                        ' wide. On target 0 it fills the height, and both are scaled by
                        ' PHOTO_ZOOM.
                        If RenderID > 0 Then
                            Native.Function.Call("DRAW_SPRITE", Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 0.5 * PHOTO_ZOOM, _
                                                    0, 255, 255, 255, 255)
                        Else
                            Native.Function.Call("DRAW_SPRITE", Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 1.0 * PHOTO_ZOOM, _
                                                   0, 255, 255, 255, 255)
                        End If
                    End If
                Case PhoneSubTask.DRAW_CAMERA
                    clearScreen(RenderID)
                    If PreventEvents = False Then watchCellCamCommands()
                    If PreventEvents = False Then loopPhoneMain()

                    ' On target 0 the camera view fills the frame and no menu is drawn. On other
                    ' targets the view is half height with the CLOSE menu drawn over it.
                    If RenderID = 0 Then
                        Native.Function.Call("DRAW_SPRITE_PHOTO", 0.5, 0.5, 1.0, 1.0, 0.0, 255, 255, 255, 255)
                    Else
                        Native.Function.Call("DRAW_SPRITE_PHOTO", 0.5, 0.5, 1.0, 0.5, 0.0, 255, 255, 255, 255)
                        drawfakePhoneMenu()
                    End If

                Case PhoneSubTask.DRAW_KEYBOARD
                    clearScreen(RenderID)
                    If PreventEvents = False Then loopKeyboard()
                    Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.getBackgroundColor.Red, HUD.getBackgroundColor.Green, _
                                         HUD.getBackgroundColor.Blue, HUD.getBackgroundColor.Alpha)

                    If Me.DRAW_WALLPAPER And Media.FAKE_DICTIONARY > 0 And Media.FAKE_PHOTO > 0 Then

                        Native.Function.Call("DRAW_SPRITE", Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 1.0 * PHOTO_ZOOM, _
                                      0, 255, 255, 255, 255)

                    End If

                    Native.Function.Call("SET_TEXT_FONT", HUD.getFont)
                    Native.Function.Call("SET_TEXT_COLOUR", HUD.getForegroundColor.Red, HUD.getForegroundColor.Green, HUD.getForegroundColor.Blue, HUD.getForegroundColor.Alpha)
                    Native.Function.Call("SET_TEXT_SCALE", HUD.getFontSize, HUD.getFontSize)
                    Native.Function.Call("SET_TEXT_CENTRE", True)
                    Native.Function.Call("DISPLAY_TEXT_WITH_LITERAL_STRING", 0.5, 0.2, "STRING", SMS_REPLY)

                Case PhoneSubTask.DRAW_MOVIE

                    ' The movie screen skips clearScreen. Playlist timing and the menu run only in
                    ' the pass that handles events.
                    If PreventEvents = False Then loopPhoneMain()

                    Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.getBackgroundColor.Red, HUD.getBackgroundColor.Green, HUD.getBackgroundColor.Blue, HUD.getBackgroundColor.Alpha)
                    If Me.DRAW_WALLPAPER And Media.FAKE_DICTIONARY > 0 And Media.FAKE_PHOTO > 0 Then
                        Native.Function.Call("DRAW_SPRITE", Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 1.0 * PHOTO_ZOOM, _
                                                0, 255, 255, 255, 255)

                    End If
                    If targetID = 0 Then
                        Native.Function.Call("DRAW_MOVIE", 0.5, 0.5, 1.0, 1.0, 0.0, 100, 100, 100, 100)
                    Else
                        Native.Function.Call("DRAW_MOVIE", 0.5, 0.5, 1.0, 1.0, 0.0, 100, 100, 100, 100)
                    End If

                    If PreventEvents = False Then drawTimer(Media.MOVIE_DURATION)

                    If PreventEvents = False Then drawfakePhoneMenu()
                Case PhoneSubTask.DRAW_CALL_SCREEN
                    ' On the call screen, dialling and ringing run whenever their numbers are set,
                    ' apart from the PreventEvents check that applies to navigation.
                    Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.getBackgroundColor.Red, HUD.getBackgroundColor.Green, HUD.getBackgroundColor.Blue, HUD.getBackgroundColor.Alpha)
                    If Me.DRAW_WALLPAPER And Media.FAKE_DICTIONARY > 0 And Media.FAKE_PHOTO > 0 Then
                        Native.Function.Call("DRAW_SPRITE", Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 1.0 * PHOTO_ZOOM, _
                                                0, 255, 255, 255, 255)
                    End If
                    If PreventEvents = False Then loopPhoneMain()

                    If OUT_NUMBER.Length > 0 Then loopCallNumber(OUT_NUMBER)

                    If IN_NUMBER.Length > 0 Then loopRingTone()

                    drawfakePhoneMenu()

                Case PhoneSubTask.DRAW_IDLE
                    clearScreen(RenderID)
                    Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.getBackgroundColor.Red, HUD.getBackgroundColor.Green, HUD.getBackgroundColor.Blue, 255)

                    ' The idle screen draws the wallpaper at the HUD photo opacity over an opaque
                    ' background.
                    If Me.DRAW_WALLPAPER And Media.FAKE_DICTIONARY > 0 And Media.FAKE_PHOTO > 0 Then
                        Native.Function.Call("DRAW_SPRITE", Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 1.0 * PHOTO_ZOOM, _
                                                0, 255, 255, 255, HUD.getPhotoOpacity)

                    End If

            End Select


            FADEINTO = -1

            If FADEINTO <= 0 Then
                FADEINTO = 0
            End If

            ' The text render target is reset to 0 at the end, so anything else drawn later in the
            ' frame goes to the main screen.
            Native.Function.Call("SET_TEXT_RENDER_ID", 0)

        End Sub

        Private Sub drawTimer(ByVal EndTime As Single)

            ' EndTime is the movie's end time on timer A. "movieend" fires once, as the end time is
            ' then moved out of reach. "advance" fires only while the next index is still within
            ' XML.MovieFileNames.
            If EndTime - getTimerA() <= 0 Then
                RaiseEvent PhoneEvents(PhoneEventType.TV, "playlist", "movieend", Media.TV_PLAYLIST_INDEX)
                Media.TV_PLAYLIST_INDEX += 1
                If Media.TV_PLAYLIST_INDEX < XML.MovieFileNames.Count Then
                    RaiseEvent PhoneEvents(PhoneEventType.TV, "playlist", "advance", Media.TV_PLAYLIST_INDEX)
                End If
                Media.MOVIE_DURATION = Single.MaxValue
            End If

            ' A positive wheel value moves to the next playlist entry, capped at the last index. A
            ' negative value moves back, held at 0. The "advance" event is raised even when the
            ' index did not move. For example, with three movies at index 2, wheel down raises
            ' "advance" with 2.
            If getMouseWheel() > 0 Then
                Media.TV_PLAYLIST_INDEX += 1
                If Media.TV_PLAYLIST_INDEX >= XML.MovieFileNames.Count Then
                    Media.TV_PLAYLIST_INDEX = XML.MovieFileNames.Count - 1
                End If
                RaiseEvent PhoneEvents(PhoneEventType.TV, "playlist", "advance", Media.TV_PLAYLIST_INDEX)
            ElseIf getMouseWheel() < 0 Then
                Media.TV_PLAYLIST_INDEX -= 1
                If Media.TV_PLAYLIST_INDEX <= 0 Then Media.TV_PLAYLIST_INDEX = 0
                RaiseEvent PhoneEvents(PhoneEventType.TV, "playlist", "advance", Media.TV_PLAYLIST_INDEX)
            End If

        End Sub

        ''' <summary>
        ''' Draws the display menu. Items with an Image are sprites at their own X, Y and size,
        ''' drawn at full alpha when selected and alpha 100 otherwise. Text items are stacked from
        ''' the HUD top offset, one item height apart, shifted by SCREEN_OFFSET.
        ''' </summary>
        Private Sub drawfakePhoneMenu()

            Dim FONT_TEMP As Integer = HUD.getFont
            Dim MenuTop As Double = HUD.getMenuOffsetTop
            ' Only the DRAW_MENU screen gets a background here. The other screens that call this
            ' draw their own background first.
            If PHONE_SUB_TASK = PhoneSubTask.DRAW_MENU Then
                Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.getBackgroundColor.Red, HUD.getBackgroundColor.Green, HUD.getBackgroundColor.Blue, HUD.getBackgroundColor.Alpha)
            End If

            If Me.DRAW_WALLPAPER And Media.FAKE_DICTIONARY > 0 And Media.FAKE_PHOTO > 0 Then
                Native.Function.Call("DRAW_SPRITE", Media.FAKE_PHOTO, 0.5, 0.5, 1.0, 1.0, _
                                                    0, 255, 255, 255, HUD.getPhotoOpacity)

            End If

            Dim i As Integer = 0

            For Each m As MenuItem In HUD.getDisplayMenu

                If m.Image > 0 Then

                    If i = SelectedItem Then
                        Native.Function.Call("DRAW_SPRITE", m.Image, m.X, m.Y, m.Width, m.Height, _
                                                         0, 255, 255, 255, 255)
                    Else
                        Native.Function.Call("DRAW_SPRITE", m.Image, m.X, m.Y, m.Width, m.Height, _
                                                      0, 255, 255, 255, 100)
                    End If
                Else


                    ' The strip for each text row is drawn at MenuTop minus the top offset. The
                    ' first row's strip sits at 0 and each later one is one item height lower,
                    ' without SCREEN_OFFSET. It is drawn only on the plain menu screen without a
                    ' wallpaper.
                    If PHONE_SUB_TASK = PhoneSubTask.DRAW_MENU And DRAW_WALLPAPER = False Then Native.Function.Call("DRAW_RECT", 0.5, MenuTop - HUD.getMenuOffsetTop, 1.0, HUD.getFontSize / 4, HUD.getSelectedTextBackground.Red, HUD.getSelectedTextBackground.Green, HUD.getSelectedTextBackground.Blue, HUD.getSelectedTextBackground.Alpha)

                    ' The selected text row gets the selected colour and size, plus a text
                    ' background when the HUD asks for one. Other rows get the normal colour and
                    ' size.
                    If i = SelectedItem Then

                        If HUD.getTextHasBackground Then
                            Native.Function.Call("SET_TEXT_BACKGROUND", True)
                        End If

                        Native.Function.Call("SET_TEXT_COLOUR", HUD.getSelectedTextColor.Red, HUD.getSelectedTextColor.Green, HUD.getSelectedTextColor.Blue, HUD.getSelectedTextColor.Alpha)
                        Native.Function.Call("SET_TEXT_SCALE", HUD.getSelectedTextSize, HUD.getSelectedTextSize)

                        Native.Function.Call("SET_TEXT_DROPSHADOW", 0, 45, 45, 45, 0)
                    Else

                        Native.Function.Call("SET_TEXT_SCALE", HUD.getFontSize, HUD.getFontSize)
                        Native.Function.Call("SET_TEXT_COLOUR", HUD.getForegroundColor.Red, HUD.getForegroundColor.Green, HUD.getForegroundColor.Blue, HUD.getForegroundColor.Alpha)

                    End If


                    Native.Function.Call("SET_TEXT_DROPSHADOW", 1, 45, 45, 45, 0)

                    Native.Function.Call("SET_TEXT_FONT", FONT_TEMP)
                    Native.Function.Call("SET_TEXT_CENTRE", True)
                    Native.Function.Call("SET_TEXT_EDGE", True, 255, 0, 0, 255)


                    Native.Function.Call("DISPLAY_TEXT_WITH_LITERAL_STRING", 0.5, MenuTop + SCREEN_OFFSET, "STRING", m.Name)

                    ' Only text rows move MenuTop on, so sprite items take no vertical space in
                    ' the stack.
                    MenuTop += HUD.getMenuItemHeight

                End If
                i += 1
            Next
        End Sub

        ''' <summary>
        ''' Sets the render target and then draws a rectangle with alpha 0 over the whole target.
        ''' Most branches of drawFakePhone start with this.
        ''' </summary>
        Private Sub clearScreen(ByVal ScreenID As Integer)
            Native.Function.Call("SET_TEXT_RENDER_ID", ScreenID)
            Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.getBackgroundColor.Red, _
                                 HUD.getBackgroundColor.Green, HUD.getBackgroundColor.Blue, 0)
        End Sub


#End Region

        Public Sub New()
            ' Runs once for each instance, when it is constructed.
            Native.Function.Call("REGISTER_SCRIPT_WITH_AUDIO", 1)
        End Sub

    End Class

End Namespace
