Imports System.Collections.ObjectModel

''' <summary>
''' PHONE_SUB_TASK acts as a small state machine for drawFakePhone: -1 shut down, 0 and 1 menu
''' desktop, 2 image viewer, 3 camera, 4 keyboard, 5 TV, 6 calling. Hide sets 10, which has no
''' branch, so only the background rectangle is drawn.
''' </summary>
Public Class MobilePhone

    Inherits Script

#Region "Variables & Enums"


    ''' <summary>
    ''' Shared so the nested PhoneMedia class can load textures through it and OnMediaEvent can
    ''' release them.
    ''' </summary>
    Private Shared PHONE_TEXTURES As New Textures
    Private FADEINTO As Integer = 255
    Private VIEWPORT As Integer = 0
    ''' <summary>
    ''' Index of the highlighted row in HUD.DISPLAYING_MENU; it is reset to 0 whenever a different
    ''' menu is put on screen.
    ''' </summary>
    Private Property SelectedItem As Integer = 0
    ''' <summary>
    ''' Stays -1 until Create runs; drawFakePhone selects its drawing branch from this value.
    ''' </summary>
    Private PHONE_SUB_TASK As Integer = -1
    ''' <summary>
    ''' Stack of copies of parent menus, pushed on each drill-down; going back reads the entry at
    ''' index MENU_LEVEL.
    ''' </summary>
    Private Property MenuList As New Collection(Of Collection(Of MenuItem))
    ''' <summary>
    ''' Current menu depth, kept between 0 and 2 by loopPhoneMain.
    ''' </summary>
    Private MENU_LEVEL As Integer = 0
    Private ROOT_MENU As New Collection(Of MenuItem)
    ''' <summary>
    ''' Vertical shift of the menu in whole screen heights. Rows are 0.2 apart, so each page holds
    ''' five rows, and an offset of -1 brings rows 5 to 9 into view.
    ''' </summary>
    Private SCREEN_OFFSET As Single = 0.0F
    Private KEYBOARD_ON As Boolean = False
    ''' <summary>
    ''' Text typed in keyboard mode and drawn by the Keyboard branch; loopKeyboard clears it when
    ''' Enter is pressed.
    ''' </summary>
    Private SMS_REPLY As String = ""
    ''' <summary>
    ''' Counts letters since the last inserted line break; when it reaches 12 it is emptied and
    ''' "~n~" is appended to SMS_REPLY.
    ''' </summary>
    Private MSG_BUFFER As String = ""
    ''' <summary>
    ''' Number being dialled. While it is non-empty, state 6 keeps calling loopCallNumber; when the
    ''' call ends it is cleared.
    ''' </summary>
    Private PHONE_NUMBER As String = ""
    Private Property ENABLED As Boolean = False
    ''' <summary>
    ''' Shared so PhoneMedia.loadMovie can record the playing index, which drawTimer then moves.
    ''' </summary>
    Private Shared TV_PLAYLIST_INDEX As Integer = 0

    ''' <summary>
    ''' Raised toward the host; Sender and Message carry the selected item's Name and Message, or
    ''' fixed tags such as "key", "playlist" or "end".
    ''' </summary>
    Event PhoneEvents(ByVal EVENTID As PhoneEventType, ByVal Sender As String, ByVal Message As String, ByVal ItemIndexInCurrentMenu As Integer)
    ''' <summary>
    ''' Some values match PHONE_SUB_TASK states (Shutdown, Idle, Keyboard), while others serve only
    ''' as event identifiers.
    ''' </summary>
    Enum PhoneEventType
        TurnedOff = -2
        Shutdown = -1
        Idle = 0
        Calls = 1
        Messaging = 2
        Keyboard = 4
        Navigation = 5
        TV = 6
        PhoneError = 100
    End Enum

    ''' <summary>
    ''' Declared WithEvents so OnMediaEvent receives its MediaEvent.
    ''' </summary>
    Public WithEvents Media As New PhoneMedia
    Class PhoneMedia
        ''' <summary>
        ''' Holds the timer-A value at which the playing movie ends, not a length. 0 means no movie
        ''' has been loaded; drawTimer sets Integer.MaxValue after the end has been reported.
        ''' </summary>
        Public MOVIE_DURATION As Integer = 0
        ''' <summary>
        ''' Texture handle of the loaded photo; 0 means none, and every drawing branch checks it
        ''' together with FAKE_DICTIONARY.
        ''' </summary>
        Public FAKE_PHOTO As Integer = 0
        Public FAKE_DICTIONARY As Integer = 0
        ''' <summary>
        ''' Identifier of the last sound started; a value of 0 or below means none has been played.
        ''' </summary>
        Public MOBILE_SOUND As Integer = 0

        Event MediaEvent(ByVal EventType As MediaEventType, ByVal Sender As String, ByVal Message As String)
        Enum MediaEventType
            LoadingMovie = 1
            UnloadingMovie = 2
            LoadingPhoto = 3
            UnloadingPhoto = 4
            SettingWallpaper = 5
            FatalError = 100
        End Enum

        ''' <summary>
        ''' Message is a String, so callers that pass a Boolean or Integer have it converted to
        ''' text, for example "True" or "-1".
        ''' </summary>
        Private Sub sendEvents(ByVal EventType As MediaEventType, ByVal sender As String, ByVal Message As String)
            RaiseEvent MediaEvent(EventType, sender, Message)
        End Sub

        ''' <summary>
        ''' Plays a keypad press sound with its "Number" variable set to Value. It returns False
        ''' without playing anything while the previous sound is still going, so loopCallNumber
        ''' retries on the next tick.
        ''' </summary>
        Public Function KeyTone(Value As Single) As Boolean
            KeyTone = False
            If hasPreviousSoundFinished() Then
                MOBILE_SOUND = playSoundFromPed("PHONE_PRESS_KEY_SPEED", Game.LocalPlayer.Character, False)
                Native.Function.Call("SET_VARIABLE_ON_SOUND", MOBILE_SOUND, "Number", Value)
                KeyTone = True
            End If
        End Function
        ''' <summary>
        ''' Returns True only if the sound was started, which happens only after the previous sound
        ''' has finished.
        ''' </summary>
        Public Function PlaySound(ByVal SoundName As String) As Boolean
            PlaySound = False
            If hasPreviousSoundFinished() Then
                MOBILE_SOUND = playSoundFromPed(SoundName, Game.LocalPlayer.Character, True)
                PlaySound = True
            End If
        End Function
        ''' <summary>
        ''' True when no sound has been started, or when the last one has finished, in which case it
        ''' is ended first. If the sound is still playing, control reaches End Function and the
        ''' function returns its default, False.
        ''' </summary>
        Public Function hasPreviousSoundFinished() As Boolean
            'If no previous sound, then ok
            If MOBILE_SOUND <= 0 Then Return True
            'If sound still used, wait
            If Native.Function.Call(Of Boolean)("HAS_SOUND_FINISHED", MOBILE_SOUND) Then EndSound(MOBILE_SOUND, True) : Return True
        End Function
        ''' <summary>
        ''' RingID must be exactly two characters and is appended to the ring sound name; "01" plays
        ''' MOBILE_PHONE_RING_01. Any other length, or a sound still playing, does nothing.
        ''' </summary>
        Public Sub Ring(ByVal RingID As String)
            If RingID.Length = 2 Then If hasPreviousSoundFinished() Then MOBILE_SOUND = playSoundFromPed("MOBILE_PHONE_RING_" & RingID, Game.LocalPlayer.Character, False)
        End Sub
        Public Sub EndRing()
            EndSound(MOBILE_SOUND, True)
            Exit Sub
        End Sub

        ''' <summary>
        ''' Reads the playlist file only when XML_String is empty, then plays entry Index if it
        ''' exists. An out-of-range Index does nothing. The end time is timer A plus
        ''' XML_Single(Index) times 33, so a value of 300 ends 9900 later. The LoadingMovie event
        ''' switches the phone into TV state.
        ''' </summary>
        Sub loadMovie(ByVal Index As Integer)
            'Find XML
            If XML_String.Count = 0 Then ReadFile(Game.InstallFolder & "\TV\tvplaylists.xml")
            If XML_String.Count > Index Then
                Native.Function.Call("SET_CURRENT_MOVIE", XML_String(Index))
                Native.Function.Call("PLAY_MOVIE")
                TV_PLAYLIST_INDEX = Index
                MOVIE_DURATION = CInt(getTimerA() + XML_Single(Index) * 33)
                sendEvents(MediaEventType.LoadingMovie, "media", MOVIE_DURATION)
            End If
        End Sub
        ''' <summary>
        ''' STOP_MOVIE is called only if a movie was ever loaded; MOVIE_DURATION itself is left
        ''' unchanged.
        ''' </summary>
        Sub UnloadMovie()
            If MOVIE_DURATION > 0 Then Native.Function.Call("STOP_MOVIE")
            sendEvents(MediaEventType.UnloadingMovie, "media", "")
        End Sub

        ''' <summary>
        ''' Accepts the dictionary only if a .wtd file of that name exists in one of the three
        ''' texture folders. The result is reported as "True" or "False" through LoadingPhoto, and a
        ''' missing file is reported as FatalError.
        ''' </summary>
        Function LoadPhoto(ByVal TXDName As String, ByVal TextureName As String) As Boolean
            LoadPhoto = False
            If System.IO.File.Exists(Game.InstallFolder & "\pc\textures\" & TXDName & ".wtd") Or System.IO.File.Exists(Game.InstallFolder & "\TBOGT\pc\textures\" & TXDName & ".wtd") Or System.IO.File.Exists(Game.InstallFolder & "\TLAD\pc\textures\" & TXDName & ".wtd") Then
                FAKE_DICTIONARY = PHONE_TEXTURES.LoadDictionary(TXDName)
                If FAKE_DICTIONARY > 0 Then
                    FAKE_PHOTO = PHONE_TEXTURES.LoadTexture(FAKE_DICTIONARY, TextureName)
                    If FAKE_PHOTO > 0 Then LoadPhoto = True
                End If
                sendEvents(MediaEventType.LoadingPhoto, "media", LoadPhoto)
            Else
                sendEvents(MediaEventType.FatalError, "media", "Photo does not exist")
            End If
            Exit Function
        End Function
        ''' <summary>
        ''' Sends the photo handle as text; OnMediaEvent turns the wallpaper on only when that text
        ''' is a number greater than 0.
        ''' </summary>
        Sub setLoadedPhotoAsBackground()
            sendEvents(MediaEventType.SettingWallpaper, "media", FAKE_PHOTO)
            Exit Sub
        End Sub
        ''' <summary>
        ''' The real work happens in OnMediaEvent, which releases all phone textures and zeroes both
        ''' handles before this call returns.
        ''' </summary>
        Sub UnloadTextures()
            sendEvents(MediaEventType.UnloadingPhoto, "media", -1)
            Exit Sub
        End Sub

        Sub endSounds()
            If MOBILE_SOUND > 0 Then EndSound(MOBILE_SOUND, True)
        End Sub

    End Class

    ''' <summary>
    ''' Declared without a type, so it is an Object holding a Boolean. It guards Create against
    ''' running twice and gates drawing in Main.
    ''' </summary>
    Private MOBILE_CREATED = False
    ''' <summary>
    ''' True while RestoreDefaultMobile waits for the game's phone scripts to load; Main keeps
    ''' calling it until it becomes False.
    ''' </summary>
    Private RESTORE_PENDING As Boolean = False
    ''' <summary>
    ''' Hide saves the previous state here; UnHide does not read it and returns to the main menu
    ''' instead.
    ''' </summary>
    Private PHONE_SUB_TASK_P As Integer = 0
    ''' <summary>
    ''' Set only by the SettingWallpaper event and cleared when textures are unloaded; draws the
    ''' photo behind the menus.
    ''' </summary>
    Private DRAW_WALLPAPER As Boolean = False

    Public WithEvents Contacts As New PhoneContacts
    Class PhoneContacts
        Enum ContactEventType
            IncomingCall = 1
            IncomingSMS = 2
            OutgoingCall = 3
            OutgoingSMS = 4
        End Enum
        Event ContactEvent(ByVal EventType As ContactEventType, ByVal Sender As String, ByVal Message As String)
        ''' <summary>
        ''' Keypad characters of the number being dialled; CALL_SUB_TASK is the index of the next
        ''' character loopCallNumber will tone.
        ''' </summary>
        Public Property NUMBER_ARRAY As Char()
        Public Property CALL_SUB_TASK As Integer = 0
        Public Inbox As New Collection(Of SMS)
        Private PEER_NUMBER As String = ""

        Private Sub sendEvents(ByVal EventType As ContactEventType, ByVal sender As String, ByVal Message As String)
            RaiseEvent ContactEvent(EventType, sender, Message)
        End Sub

        ''' <summary>
        ''' Appends the message, optionally after emptying the inbox, then raises IncomingSMS. The
        ''' outer handler rebuilds the second root menu item's submenu from the inbox.
        ''' </summary>
        Sub recieveMessage(ByVal Sender As String, ByVal Message As String, Optional ByVal ClearInbox As Boolean = False, Optional ByVal AutoLoadMessage As Boolean = False)
            If ClearInbox Then Inbox.Clear()
            Inbox.Add(New SMS(Sender, Message))

            sendEvents(ContactEventType.IncomingSMS, Sender, Message)
        End Sub

        Sub inviteFriends()
        End Sub

        ''' <summary>
        ''' Resets the dialling cursor before the event, because the handler switches the phone to
        ''' state 6, where loopCallNumber starts reading NUMBER_ARRAY.
        ''' </summary>
        Sub CallNumber(ByVal CallingNumber As String)
            CALL_SUB_TASK = 0
            NUMBER_ARRAY = mobilizeNumber(CallingNumber)
            PEER_NUMBER = CallingNumber
            sendEvents(ContactEventType.OutgoingCall, "phone", CallingNumber)
        End Sub
        ''' <summary>
        ''' NumberChars refers to the same array as the return value, so letters are replaced in
        ''' place. Uppercase A to Z become phone keypad digits; digits, lowercase letters and
        ''' punctuation stay unchanged. For example, "1-800-CAB" becomes "1-800-222".
        ''' </summary>
        Private Function mobilizeNumber(ByVal Number As String) As Char()
            mobilizeNumber = Number.ToCharArray()
            Dim countN As Integer = 0
            Dim NumberChars As Char() = mobilizeNumber
            For Each Ch As Char In mobilizeNumber
                If Not IsNumeric(Ch) Then
                    If Asc(Ch) >= 65 And Asc(Ch) <= 67 Then
                        NumberChars(countN) = "2"
                    ElseIf Asc(Ch) >= 68 And Asc(Ch) <= 70 Then
                        NumberChars(countN) = "3"
                    ElseIf Asc(Ch) >= 71 And Asc(Ch) <= 73 Then
                        NumberChars(countN) = "4"
                    ElseIf Asc(Ch) >= 74 And Asc(Ch) <= 76 Then
                        NumberChars(countN) = "5"
                    ElseIf Asc(Ch) >= 77 And Asc(Ch) <= 79 Then
                        NumberChars(countN) = "6"
                    ElseIf Asc(Ch) >= 80 And Asc(Ch) <= 83 Then
                        NumberChars(countN) = "7"
                    ElseIf Asc(Ch) >= 84 And Asc(Ch) <= 86 Then
                        NumberChars(countN) = "8"
                    ElseIf Asc(Ch) >= 87 And Asc(Ch) <= 90 Then
                        NumberChars(countN) = "9"
                    End If
                End If
                countN += 1
            Next

            Return mobilizeNumber
        End Function

    End Class
    Public WithEvents Camera As New PhoneCamera
    Class PhoneCamera
        Enum PhoneCameraEventType
            CameraOn = 1
            CameraFullScreen = 2
            CameraOff = 3
        End Enum
        Event PhoneCameraEvent(ByVal EventType As PhoneCameraEventType, ByVal Sender As String, ByVal Message As String)

        Private Sub sendEvents(ByVal EventType As PhoneCameraEventType, ByVal sender As String, ByVal Message As String)
            RaiseEvent PhoneCameraEvent(EventType, sender, Message)
        End Sub

        ''' <summary>
        ''' The zoom is set before activation. The second argument is 1 for full screen and 0
        ''' otherwise, and the FullScreen flag is reported as "True" or "False".
        ''' </summary>
        Sub Activate(Optional ByVal FullScreen As Boolean = False)

            Native.Function.Call("CELL_CAM_SET_ZOOM", 0.175)
            If FullScreen Then
                Native.Function.Call("CELL_CAM_ACTIVATE", 1, 1)
            Else
                Native.Function.Call("CELL_CAM_ACTIVATE", 1, 0)
            End If
            sendEvents(PhoneCameraEventType.CameraOn, "camera", FullScreen)
        End Sub
        ''' <summary>
        ''' Raises CameraOff, which puts the phone back to Idle.
        ''' </summary>
        Sub Deactivate()
            Native.Function.Call("CELL_CAM_ACTIVATE", 0, 0)
            sendEvents(PhoneCameraEventType.CameraOff, "camera", -1)
        End Sub

    End Class

    Structure MobileHUDColor
        Property Red As Integer
        Property Green As Integer
        Property Blue As Integer
        Property Alpha As Integer
        Sub New(ByVal R As Integer, ByVal G As Integer, ByVal B As Integer, ByVal A As Integer)
            Red = R
            Green = G
            Blue = B
            Alpha = A
        End Sub
    End Structure

    ''' <summary>
    ''' HUD_BACKGROUND fills each render target before drawing, HUD_FOREGROUND colours the menu
    ''' text, and HUD_TEXT_BACKGROUND adds a background box behind the selected row.
    ''' </summary>
    Class PhoneHUD
        'Colors
        Public HUD_BACKGROUND As MobileHUDColor
        Public HUD_FOREGROUND As MobileHUDColor
        Public HUD_TEXT_BACKGROUND As Boolean

        ''' <summary>
        ''' The main and displayed menus are created with the class, empty.
        ''' </summary>
        Property PHONE_MENU As New Collection(Of MenuItem)
        Property DISPLAYING_MENU As New Collection(Of MenuItem)
        ''' <summary>
        ''' Holds a reference, not a copy. When it is set to DISPLAYING_MENU it follows that
        ''' collection's later contents, and setDisplayMenu always points it back at
        ''' DISPLAYING_MENU.
        ''' </summary>
        Property DISPLAYING_MENU_P As Collection(Of MenuItem)
        ''' <summary>
        ''' Returns the index the new item will have, which is the count before adding; an empty
        ''' menu returns 0.
        ''' </summary>
        Public Function addMenuItem(ByVal Menu As Collection(Of MenuItem), ByVal Name As String, Optional ByVal Message As String = "") As Integer
            addMenuItem = Menu.Count
            Dim TheMenuItem As New MenuItem(Name, False, New Collection(Of MenuItem), Message)
            Menu.Add(TheMenuItem)
        End Function
        ''' <summary>
        ''' Appends to the given item's submenu and always returns -1.
        ''' </summary>
        Public Function addSubMenuItem(ByVal Menu As MenuItem, ByVal Name As String, Optional ByVal Message As String = "") As Integer
            Dim TheMenuItem As New MenuItem(Name, False, New Collection(Of MenuItem), Message)
            Dim Result As Integer = -1
            Menu.SubMenu.Add(TheMenuItem)
            Return Result
        End Function
        ''' <summary>
        ''' Adds a third-level item under PHONE_MENU(MenuIndex).SubMenu(SubMenuIndex); indexes out
        ''' of range are ignored silently, and the result is always -1.
        ''' </summary>
        Public Function addSubSubMenuItem(ByVal MenuIndex As Integer, ByVal SubMenuIndex As Integer, ByVal Name As String, Optional ByVal Message As String = "") As Integer
            Dim TheMenuItem As New MenuItem(Name, False, New Collection(Of MenuItem), Message)
            Dim Result As Integer = -1
            If PHONE_MENU.Count > MenuIndex And MenuIndex >= 0 Then
                If PHONE_MENU(MenuIndex).SubMenu.Count > SubMenuIndex And SubMenuIndex >= 0 Then
                    PHONE_MENU(MenuIndex).SubMenu(SubMenuIndex).SubMenu.Add(TheMenuItem)
                End If
            End If
            Return Result
        End Function

        ''' <summary>
        ''' Refills the existing DISPLAYING_MENU instead of replacing it, so anything holding that
        ''' object sees the new rows. Because it clears first, DISPLAYING_MENU itself must not be
        ''' passed in, or the menu ends up empty.
        ''' </summary>
        Sub setDisplayMenu(ByVal MenuCol As Collection(Of MenuItem))
            DISPLAYING_MENU.Clear()
            For Each MenuItem As MenuItem In MenuCol
                DISPLAYING_MENU.Add(MenuItem)
            Next
            DISPLAYING_MENU_P = DISPLAYING_MENU
        End Sub
        ''' <summary>
        ''' Copies item references into PHONE_MENU and shows the same items, so both menus share
        ''' MenuItem objects.
        ''' </summary>
        Sub setMainMenu(ByVal MenuCol As Collection(Of MenuItem))
            PHONE_MENU.Clear()
            For Each MenuItem As MenuItem In MenuCol
                PHONE_MENU.Add(MenuItem)
            Next
            setDisplayMenu(MenuCol)
        End Sub

        Sub ClearAllMenus()
            PHONE_MENU.Clear()
            DISPLAYING_MENU.Clear()
        End Sub

    End Class
    Public HUD As New PhoneHUD
    ''' <summary>
    ''' Message serves as an action tag, such as "camclose" or "msgenter", that PhoneEvents hands to
    ''' the host when the item is clicked. The constructor guarantees SubMenu is never Nothing.
    ''' </summary>
    Public Class MenuItem
        Property Name As String
        Property [Checked] As Boolean
        Property Message As String
        Property SubMenu As Collection(Of MenuItem)
        Sub New(ByVal mName As String, ByVal mChecked As Boolean, Optional ByVal mSubMenu As Collection(Of MenuItem) = Nothing, Optional ByVal mMessage As String = "")
            Name = mName
            Message = mMessage
            [Checked] = mChecked
            If mSubMenu Is Nothing Then mSubMenu = New Collection(Of MenuItem)
            SubMenu = mSubMenu
        End Sub
    End Class

    Class SMS
        Property Sender As String = ""
        Property Message As String = ""
        Property Attachment As String = ""
        Sub New(ByVal mSender As String, ByVal mMesagge As String, Optional ByVal mAttachment As String = "")
            Sender = mSender
            Message = mMesagge
            Attachment = mAttachment
        End Sub
    End Class
#End Region

#Region "Mobile 1.0 Control Functions"
    ''' <summary>
    ''' The native writes the render target of the phone screen into the pointer; drawFakePhone
    ''' draws into this target by default.
    ''' </summary>
    Private Function getPhoneRenderID() As Integer
        Dim TheResult As New GTA.Native.Pointer(GetType(Integer))
        Native.Function.Call("GET_MOBILE_PHONE_RENDER_ID", TheResult)
        Return TheResult.Value
    End Function
    Public Function getState() As Integer
        Return PHONE_SUB_TASK
    End Function
    ''' <summary>
    ''' Returns at once if the phone already exists. It swaps the player's phone model, tells the
    ''' game a script is using the phone, and creates it in state Idle. Menus are not touched:
    ''' loopPhoneMain does nothing until the host fills PHONE_MENU.
    ''' </summary>
    Public Sub Create()
        If MOBILE_CREATED Then Exit Sub
        RESTORE_PENDING = False
        SelectedItem = 0
        SCREEN_OFFSET = 0.0F

        Native.Function.Call("CHANGE_PLAYER_PHONE_MODEL", Game.LocalPlayer.Index, -39973879)
        Native.Function.Call("SCRIPT_IS_USING_MOBILE_PHONE", True)
        Native.Function.Call("CREATE_MOBILE_PHONE", 1)

        ENABLED = True
        MOBILE_CREATED = True
        PHONE_SUB_TASK = PhoneEventType.Idle
    End Sub
    ''' <summary>
    ''' Moves the phone off screen and parks it in state 10, where only the background is drawn.
    ''' </summary>
    Sub Hide()
        Native.Function.Call("SCRIPT_IS_MOVING_MOBILE_PHONE_OFFSCREEN", 1)
        PHONE_SUB_TASK_P = PHONE_SUB_TASK
        PHONE_SUB_TASK = 10
    End Sub
    ''' <summary>
    ''' Brings the phone back and resets to the root menu in state Idle.
    ''' </summary>
    Sub UnHide()
        Native.Function.Call("SCRIPT_IS_MOVING_MOBILE_PHONE_OFFSCREEN", 0)
        ShowMainMenu()
    End Sub
    ''' <summary>
    ''' Sounds, movie and textures are released while the phone still exists, then it is destroyed
    ''' and set to Shutdown. Clearing MOBILE_CREATED stops Main drawing on the phone; the Shutdown
    ''' branch then runs only in the mirror pass.
    ''' </summary>
    Sub Destroy()
        Media.endSounds()
        Media.UnloadMovie()
        Media.UnloadTextures()
        Native.Function.Call("DESTROY_MOBILE_PHONE")
        PHONE_SUB_TASK = PhoneEventType.Shutdown

        MOBILE_CREATED = False
        RaiseEvent PhoneEvents(PhoneEventType.TurnedOff, "phone", "off", 0)
    End Sub
    Sub RestoreDefaultMobile()
        If MOBILE_CREATED Then Destroy()
        Native.Function.Call("REQUEST_SCRIPT", "SPcellphone")
        Native.Function.Call("REQUEST_SCRIPT", "SPcellphoneMain")
        ' Until both scripts have loaded, nothing is started and Main calls this again each tick.
        RESTORE_PENDING = True
        If Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphoneMain") And Native.Function.Call(Of Boolean)("HAS_SCRIPT_LOADED", "SPcellphone") Then
            RESTORE_PENDING = False
            Native.Function.Call("START_NEW_SCRIPT", "SPcellphone", 16888)
            Native.Function.Call("MARK_SCRIPT_AS_NO_LONGER_NEEDED", "SPcellphone")
            Native.Function.Call("START_NEW_SCRIPT", "SPcellphoneMain", 16888)
            Native.Function.Call("MARK_SCRIPT_AS_NO_LONGER_NEEDED", "SPcellphoneMain")
        End If
    End Sub
    ''' <summary>
    ''' Stops the game's own phone scripts by name so they no longer run alongside this one.
    ''' </summary>
    Public Sub DisableDefaultMobile()
        Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "spcellphonemain")
        Native.Function.Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "spcellphone")
    End Sub
#End Region

#Region "Contacts Events"
    Private Sub OnContactEvent(EventType As PhoneContacts.ContactEventType, Sender As String, Message As String) Handles Contacts.ContactEvent
        Select Case EventType
            Case PhoneContacts.ContactEventType.IncomingCall
            Case PhoneContacts.ContactEventType.IncomingSMS
                ' PHONE_MENU must have at least two items, because the inbox is rebuilt into the
                ' submenu of item 1.
                ShowMessages(HUD.PHONE_MENU(1).SubMenu)
                ' The receive sound plays only if nothing else is playing; otherwise the alert is
                ' silent.
                If Media.hasPreviousSoundFinished Then Media.MOBILE_SOUND = playSoundFromPed("MOBILE_PHONE_SMS_RECIEVE", Game.LocalPlayer.Character, True)
            Case PhoneContacts.ContactEventType.OutgoingCall
                ' The number becomes the only visible row, and state 6 with a non-empty
                ' PHONE_NUMBER starts the dialling tones on the next tick.
                HUD.DISPLAYING_MENU_P = HUD.PHONE_MENU
                HUD.DISPLAYING_MENU.Clear()
                HUD.addMenuItem(HUD.DISPLAYING_MENU, Message)
                PHONE_NUMBER = Message
                PHONE_SUB_TASK = 6
            Case PhoneContacts.ContactEventType.OutgoingSMS

        End Select
    End Sub
#End Region

#Region "Media Events"
    Private Sub OnMediaEvent(EventType As PhoneMedia.MediaEventType, Sender As String, Message As String) Handles Media.MediaEvent
        Dim MenuPresets As Collection(Of MenuItem)
        Select Case EventType
            Case PhoneMedia.MediaEventType.LoadingMovie
                'Pre-Set menu for TV
                MenuPresets = New Collection(Of MenuItem)

                ' DISPLAYING_MENU_P ends up as the same object as DISPLAYING_MENU, so clearing one
                ' empties the other before the CLOSE preset is shown.
                HUD.DISPLAYING_MENU_P = HUD.DISPLAYING_MENU
                HUD.DISPLAYING_MENU.Clear()
                HUD.addMenuItem(MenuPresets, "CLOSE", "mediaclose")
                SelectedItem = 0
                SCREEN_OFFSET = 0.0F

                HUD.setDisplayMenu(MenuPresets)
                ' State 5 draws the movie, runs drawTimer and shows the CLOSE row, whose
                ' "mediaclose" tag reaches the host when clicked.
                PHONE_SUB_TASK = 5
            Case PhoneMedia.MediaEventType.UnloadingMovie
            Case PhoneMedia.MediaEventType.LoadingPhoto
            Case PhoneMedia.MediaEventType.UnloadingPhoto
                DRAW_WALLPAPER = False
                ' Releases every texture held by PHONE_TEXTURES, not only the photo, then zeroes
                ' the handles so no branch draws a stale sprite.
                PHONE_TEXTURES.Release()
                Media.FAKE_DICTIONARY = 0
                Media.FAKE_PHOTO = 0
            Case PhoneMedia.MediaEventType.SettingWallpaper
                ' Message holds FAKE_PHOTO as text; non-numeric or zero values leave the wallpaper
                ' setting unchanged.
                If IsNumeric(Message) Then If Message > 0 Then DRAW_WALLPAPER = True
        End Select
    End Sub
#End Region

#Region "Keypad functions"
    Sub Reply(ByVal ToWho As String, ByVal Message As String)

    End Sub
    ''' <summary>
    ''' Switches to the Keyboard state, where loopKeyboard reads typed keys on every tick.
    ''' </summary>
    Sub Reply()
        PHONE_SUB_TASK = PhoneEventType.Keyboard
    End Sub
    ''' <summary>
    ''' Scans the codes for A to Z and takes only the first letter pressed, so at most one letter is
    ''' added per tick. After every 12 letters a "~n~" break follows the letter. Space, Backspace
    ''' and Enter are then tested in that priority. Enter empties the text before raising "enter"
    ''' and "smsout", so the handlers receive no text, and then moves to state 1.
    ''' </summary>
    Private Sub loopKeyboard()
        Dim key As New GTA.Native.Pointer(GetType(Integer))
        Dim KeyTemp As String
        'Capture letters
        For index As Integer = &H41 To &H5A
            Native.Function.Call(Of Integer)("GET_ASCII_JUST_PRESSED", index, key)
            If key.Value > 0 Then
                KeyTemp = AsciiToString(index)
                MSG_BUFFER &= KeyTemp
                If MSG_BUFFER.Length = 12 Then
                    MSG_BUFFER = ""
                    KeyTemp &= "~n~"
                End If
                SMS_REPLY &= KeyTemp
                RaiseEvent PhoneEvents(PhoneEventType.Keyboard, "key", AsciiToString(index), -1)
                Exit For
            End If
        Next
        ' The Integer result is used as a condition, so any non-zero return counts as pressed.
        If Native.Function.Call(Of Integer)("GET_ASCII_JUST_PRESSED", &H20, key) Then
            SMS_REPLY &= " "
        ElseIf Native.Function.Call(Of Integer)("GET_ASCII_JUST_PRESSED", &H8, key) Then
            If (SMS_REPLY.Length - 1) >= 0 Then
                SMS_REPLY = SMS_REPLY.Remove(SMS_REPLY.Length - 1)
            Else
                SMS_REPLY = ""
            End If
        ElseIf Native.Function.Call(Of Integer)("GET_ASCII_JUST_PRESSED", &HD, key) Then 'On enter-released
            SMS_REPLY = ""
            RaiseEvent PhoneEvents(PhoneEventType.Keyboard, "key", "enter", -1)
            RaiseEvent PhoneEvents(PhoneEventType.Messaging, "phone", "smsout", 0)
            PHONE_SUB_TASK = 1
        End If
    End Sub

#End Region

#Region "Menu Functions"
    ''' <summary>
    ''' Callers pass SelectedItem as SelectedDefault, so the range check on SelectedItem covers the
    ''' index actually read. An empty or out-of-range menu produces a PhoneError event instead.
    ''' </summary>
    Private Sub sendEvents(ByVal PhoneTaskID As PhoneEventType, ByVal Menu As Collection(Of MenuItem), Optional ByVal SelectedDefault As Integer = 0)
        If Menu Is Nothing Then
            RaiseEvent PhoneEvents(PhoneEventType.PhoneError, "phone", "Menu error", SelectedDefault)
        ElseIf Menu.Count <= SelectedItem Then
            RaiseEvent PhoneEvents(PhoneEventType.PhoneError, "phone", "Menu error", SelectedDefault)
        Else
            RaiseEvent PhoneEvents(PhoneTaskID, Menu(SelectedDefault).Name, Menu(SelectedDefault).Message, SelectedDefault)
        End If
    End Sub
    ''' <summary>
    ''' Resets selection, scroll, depth and the parent stack, then shows the root menu in state
    ''' Idle.
    ''' </summary>
    Public Sub ShowMainMenu()
        SelectedItem = 0
        SCREEN_OFFSET = 0.0F
        PHONE_SUB_TASK = PhoneEventType.Idle
        MENU_LEVEL = 0
        MenuList.Clear()
        HUD.setDisplayMenu(HUD.PHONE_MENU)
    End Sub
    ''' <summary>
    ''' Does nothing when the inbox is empty. Otherwise it rebuilds the target with one row per SMS,
    ''' named by the sender and tagged "msgenter", each holding one child row with the text tagged
    ''' "endmessage".
    ''' </summary>
    Sub ShowMessages(Optional ByVal MenuToHoldMessages As Collection(Of MenuItem) = Nothing)
        If Contacts.Inbox.Count = 0 Then Exit Sub
        Dim count = 0
        If MenuToHoldMessages Is Nothing Then MenuToHoldMessages = New Collection(Of MenuItem)
        MenuToHoldMessages.Clear()
        For Each I As SMS In Contacts.Inbox
            HUD.addMenuItem(MenuToHoldMessages, I.Sender, "msgenter")
            HUD.addSubMenuItem(MenuToHoldMessages(count), I.Message, "endmessage")
            count += 1
        Next
    End Sub
    ''' <summary>
    ''' Enters the image viewer only when both photo handles are loaded; otherwise the state is
    ''' unchanged.
    ''' </summary>
    Public Sub ShowPhoto()
        If Media.FAKE_DICTIONARY > 0 And Media.FAKE_PHOTO > 0 Then
            PHONE_SUB_TASK = 2
        End If
    End Sub
    ''' <summary>
    ''' CameraOn replaces the visible menu with a single CLOSE row tagged "camclose" and enters
    ''' state 3. CameraOff only changes the state, so the displayed menu stays as it was.
    ''' </summary>
    Private Sub OnCameraEvent(ByVal EventType As PhoneCamera.PhoneCameraEventType, ByVal sender As String, ByVal Message As String) Handles Camera.PhoneCameraEvent
        Select Case EventType
            Case PhoneCamera.PhoneCameraEventType.CameraOn
                Dim MenuPresets As New Collection(Of MenuItem)
                HUD.DISPLAYING_MENU_P = HUD.DISPLAYING_MENU
                HUD.DISPLAYING_MENU.Clear()
                HUD.addMenuItem(MenuPresets, "CLOSE", "camclose")
                SelectedItem = 0

                HUD.setDisplayMenu(MenuPresets)
                PHONE_SUB_TASK = 3
            Case PhoneCamera.PhoneCameraEventType.CameraFullScreen

            Case PhoneCamera.PhoneCameraEventType.CameraOff
                PHONE_SUB_TASK = PhoneEventType.Idle
        End Select
    End Sub
    ''' <summary>
    ''' RING_LOOP_TIME is the timer-A deadline after the last digit; RING_LOOP_DELAY is the earliest
    ''' time the ring may repeat.
    ''' </summary>
    Private RING_LOOP_TIME As Integer = 0
    Private RING_LOOP_DELAY As Integer = 0
    ''' <summary>
    ''' Replays the ring sound at most once per 2000 units of timer A, and only after the previous
    ''' sound has finished.
    ''' </summary>
    Private Sub loopCallTones()
        If Media.hasPreviousSoundFinished And RING_LOOP_DELAY < getTimerA() Then
            Media.MOBILE_SOUND = Globals.playSoundFromPed("CALLING_CELL_RING", Game.LocalPlayer.Character, False)
            RING_LOOP_DELAY = getTimerA() + 2000
        End If
    End Sub
    Private Sub loopCallNumber(ByVal Number As String)
        ' At most one digit tone plays per tick. The cursor advances only when KeyTone actually
        ' played the tone, so each digit waits for the previous one; other characters are skipped.
        ' While digits remain, the ring deadline keeps moving 10000 ahead on timer A.
        If Contacts.NUMBER_ARRAY.Count > Contacts.CALL_SUB_TASK Then
            If IsNumeric(Contacts.NUMBER_ARRAY(Contacts.CALL_SUB_TASK)) Then
                If Media.KeyTone(Single.Parse(Contacts.NUMBER_ARRAY(Contacts.CALL_SUB_TASK))) Then
                    Contacts.CALL_SUB_TASK += 1
                End If
            Else
                Contacts.CALL_SUB_TASK += 1
            End If
            RING_LOOP_TIME = getTimerA() + 10000
        Else
            ' Once the deadline has passed and no tone is playing, the host gets a Calls "end"
            ' event with the number. Clearing PHONE_NUMBER stops state 6 from calling this method
            ' again, although the state itself stays 6.
            If RING_LOOP_TIME < getTimerA() And Media.hasPreviousSoundFinished Then
                'If time runs out...
                RaiseEvent PhoneEvents(PhoneEventType.Calls, "end", PHONE_NUMBER, 0)
                PHONE_NUMBER = ""
                Contacts.NUMBER_ARRAY = {}
                Contacts.CALL_SUB_TASK = 0
                EndSound(Media.MOBILE_SOUND, True)
            Else
                loopCallTones()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Camera field of view. Each wheel notch changes it by 2.05, with no upper limit and a floor
    ''' of 20; one notch down from 45 gives 42.95.
    ''' </summary>
    Private CELL_CAM_ZOOM As Single = 45.0F
    ''' <summary>
    ''' Multiplier for photo sprite size, kept at 1 or above by loopImageViewer.
    ''' </summary>
    Private PHOTO_ZOOM As Integer = 1

    Private Sub watchCellCamCommands()
        If getMouseWheel() > 0 Then
            CELL_CAM_ZOOM += 2.05
            Game.CurrentCamera.FOV = CELL_CAM_ZOOM
        ElseIf getMouseWheel() < 0 Then
            CELL_CAM_ZOOM -= 2.05
            If CELL_CAM_ZOOM <= 20.0F Then CELL_CAM_ZOOM = 20
            Game.CurrentCamera.FOV = CELL_CAM_ZOOM
        End If
    End Sub
    ''' <summary>
    ''' Does nothing unless both the root menu and the visible menu have items. Wheel up moves the
    ''' selection down the list, clamped to the last row. The scroll offset steps one page each time
    ''' the index crosses a multiple of five: reaching item 5 from offset 0 gives -(5/5) = -1, and
    ''' item 10 at -1 gives -2.
    ''' </summary>
    Private Sub loopPhoneMain()
        If HUD.DISPLAYING_MENU.Count = 0 Or HUD.PHONE_MENU.Count = 0 Then Exit Sub
        If getMouseWheel() > 0 Then
            SelectedItem += 1
            If SelectedItem >= HUD.DISPLAYING_MENU.Count Then
                SelectedItem = HUD.DISPLAYING_MENU.Count - 1
            End If
            If (SelectedItem >= 5 And SCREEN_OFFSET >= 0.0F And SelectedItem < 10) Then
                SCREEN_OFFSET = -(SelectedItem / 5)
            ElseIf (SelectedItem >= 10 And SCREEN_OFFSET = -1.0F) Then
                SCREEN_OFFSET = -2.0F
            ElseIf (SelectedItem >= 15 And SCREEN_OFFSET = -2.0F) Then
                SCREEN_OFFSET = -3.0F
            ElseIf (SelectedItem >= 20 And SCREEN_OFFSET = -3.0F) Then
                SCREEN_OFFSET = -4.0F
            ElseIf (SelectedItem >= 25 And SCREEN_OFFSET = -4.0F) Then
                SCREEN_OFFSET = -5
            End If


        ElseIf getMouseWheel() < 0 Then
            SelectedItem -= 1
            If SelectedItem <= 0 Then
                SelectedItem = 0
            End If
            If (SelectedItem < 5) Then
                SCREEN_OFFSET = 0.0F
            ElseIf (SelectedItem < 10) Then
                SCREEN_OFFSET = -1.0F
            ElseIf (SelectedItem < 15) Then
                SCREEN_OFFSET = -2.0F
            ElseIf (SelectedItem < 20) Then
                SCREEN_OFFSET = -3.0F
            ElseIf (SelectedItem < 25) Then
                SCREEN_OFFSET = -4.0F
            End If

        End If
        ' Clicks are handled only when the selected index is inside the visible menu.
        If HUD.DISPLAYING_MENU.Count > SelectedItem Then
            If isMouseJustPressed(1) Then
                ' A left click on a row with children pushes a copy of the current menu, reports
                ' the clicked row, then shows its children. A left click on a leaf row only
                ' reports it, and the host acts on its Message tag.
                If HUD.DISPLAYING_MENU(SelectedItem).SubMenu.Count > 0 Then
                    HUD.DISPLAYING_MENU_P = HUD.DISPLAYING_MENU
                    MenuList.Add(New Collection(Of MenuItem)(HUD.DISPLAYING_MENU.ToList()))
                    sendEvents(PhoneEventType.Navigation, HUD.DISPLAYING_MENU, SelectedItem)

                    HUD.setDisplayMenu(HUD.DISPLAYING_MENU(SelectedItem).SubMenu)
                    SelectedItem = 0
                    SCREEN_OFFSET = 0.0F
                    MENU_LEVEL += 1
                    If MENU_LEVEL > 2 Then MENU_LEVEL = 2
                Else
                    HUD.DISPLAYING_MENU_P = HUD.DISPLAYING_MENU
                    sendEvents(PhoneEventType.Navigation, HUD.DISPLAYING_MENU, SelectedItem)
                End If
            ElseIf isMouseJustPressed(2) Then
                ' A right click goes up one level. At depth 0 or below it returns to the root
                ' menu; otherwise it shows the copy saved at the new depth, so going from depth 2
                ' back to 1 reshows MenuList(1).
                MENU_LEVEL -= 1
                If MENU_LEVEL <= 0 Then
                    SCREEN_OFFSET = 0.0F
                    MENU_LEVEL = 0
                    ShowMainMenu()
                    Exit Sub
                ElseIf MENU_LEVEL = 0 Then
                    SCREEN_OFFSET = 0.0F
                    SelectedItem = 0
                    ShowMainMenu()

                    HUD.DISPLAYING_MENU_P = HUD.PHONE_MENU
                    sendEvents(PhoneEventType.Navigation, HUD.DISPLAYING_MENU, SelectedItem)
                Else
                    sendEvents(PhoneEventType.Navigation, HUD.DISPLAYING_MENU, SelectedItem)
                    HUD.setDisplayMenu(MenuList(MENU_LEVEL))
                    SCREEN_OFFSET = 0.0F
                End If
                SelectedItem = 0
            End If
            Exit Sub
        Else

            Exit Sub
        End If
    End Sub

#End Region

#Region "Image Viewer Control"
    ''' <summary>
    ''' Active only in state 2 with a photo loaded; each wheel notch changes the zoom by 1, never
    ''' below 1.
    ''' </summary>
    Private Sub loopImageViewer()
        If Media.FAKE_DICTIONARY > 0 And Media.FAKE_PHOTO > 0 And PHONE_SUB_TASK = 2 Then
            If getMouseWheel() > 0 Then
                PHOTO_ZOOM += 1
            ElseIf getMouseWheel() < 0 Then
                PHOTO_ZOOM -= 1
                If PHOTO_ZOOM <= 0 Then PHOTO_ZOOM = 1
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Divides world X and Y by 4096, then scales by 10; (2048, -1024) becomes (5, -2.5).
    ''' </summary>
    Private Function getTextureCoordFromGameCoord(Coord As Vector2) As Vector2
        Dim Coordinate As New Vector2(Coord.X / (4096), Coord.Y / (4096))
        Return Coordinate * 10.0F
    End Function
    Private Function ScreenCoordToPercent(ByVal X As Integer, ByVal Y As Integer) As Vector2

    End Function
    ''' <summary>
    ''' When True, every Main call also draws the phone onto render target 0.
    ''' </summary>
    Property OutputToAllScreens As Boolean
    ''' <summary>
    ''' Keeps retrying a pending restore, then draws onto the phone's own target if the phone
    ''' exists. The optional second pass targets 0 with events suppressed by default, so input is
    ''' read only once per tick.
    ''' </summary>
    Sub Main(Optional ByVal ProjectToAllScreens As Boolean = False, Optional PreventDoubleEvents As Boolean = True)
        If RESTORE_PENDING Then RestoreDefaultMobile()
        If MOBILE_CREATED Then
            drawFakePhone(-1, False)
        End If
        If ProjectToAllScreens Or OutputToAllScreens Then
            drawFakePhone(0, PreventDoubleEvents)
        End If
    End Sub
    Private Sub MainLoop(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Tick
        Main()
    End Sub

    ''' <summary>
    ''' A targetID of -1 uses the phone's render target, and any other value overrides it. Text and
    ''' rectangles go to that target until the render ID is set back to 0 at the end, and the
    ''' background is filled before any state draws.
    ''' </summary>
    Private Sub drawFakePhone(Optional ByVal targetID As Integer = -1, Optional ByVal PreventEvents As Boolean = False)
        Dim RenderID As Integer = getPhoneRenderID()
        If targetID >= 0 Then RenderID = targetID
        Dim SavedViewPort As New GTA.Native.Pointer(GetType(Integer))
        Native.Function.Call("GET_SCREEN_VIEWPORT_ID", SavedViewPort)
        Native.Function.Call("SET_TEXT_RENDER_ID", RenderID)

        Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.HUD_BACKGROUND.Red, HUD.HUD_BACKGROUND.Green, HUD.HUD_BACKGROUND.Blue, HUD.HUD_BACKGROUND.Alpha)

        Select Case PHONE_SUB_TASK
            Case PhoneEventType.Shutdown
                Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.HUD_BACKGROUND.Red, HUD.HUD_BACKGROUND.Green, HUD.HUD_BACKGROUND.Blue, HUD.HUD_BACKGROUND.Alpha)
                ENABLED = False
            Case PhoneEventType.Idle    'Desktop
                If Not PreventEvents Then loopPhoneMain()
                Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.HUD_BACKGROUND.Red, HUD.HUD_BACKGROUND.Green, HUD.HUD_BACKGROUND.Blue, HUD.HUD_BACKGROUND.Alpha)
                If DRAW_WALLPAPER And Media.FAKE_DICTIONARY > 0 And Media.FAKE_PHOTO > 0 Then
                    Native.Function.Call("DRAW_SPRITE", Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 1.0 * PHOTO_ZOOM, 0, 255, 255, 255, 255)
                End If
                Native.Function.Call("SET_TEXT_FONT", 1)
                Native.Function.Call("SET_TEXT_COLOUR", 255, 255, 255, 1)
                draw_fakePhoneMenu()
            ' State 1, entered after sending an SMS, behaves exactly like the Idle desktop.
            Case 1
                If Not PreventEvents Then loopPhoneMain()
                Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.HUD_BACKGROUND.Red, HUD.HUD_BACKGROUND.Green, HUD.HUD_BACKGROUND.Blue, HUD.HUD_BACKGROUND.Alpha)
                If DRAW_WALLPAPER And Media.FAKE_DICTIONARY > 0 And Media.FAKE_PHOTO > 0 Then
                    Native.Function.Call("DRAW_SPRITE", Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 1.0 * PHOTO_ZOOM, 0, 255, 255, 255, 255)
                End If
                Native.Function.Call("SET_TEXT_FONT", 1)
                Native.Function.Call("SET_TEXT_COLOUR", 255, 255, 255, 1)
                draw_fakePhoneMenu()
            ' Draws nothing unless a photo is loaded. On a positive render target the sprite is
            ' drawn at half height; on the main screen it is drawn at full height.
            Case 2     'Images
                If Media.FAKE_DICTIONARY > 0 And Media.FAKE_PHOTO > 0 Then
                    If Not PreventEvents Then loopPhoneMain()
                    If Not PreventEvents Then loopImageViewer()
                    Dim CoordInTexture = getTextureCoordFromGameCoord(New Vector2(Game.LocalPlayer.Character.Position.X, Game.LocalPlayer.Character.Position.Y))
                    If RenderID > 0 Then
                        Native.Function.Call("DRAW_SPRITE", Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 0.5 * PHOTO_ZOOM, 0, 255, 255, 255, 255)
                    Else
                        Native.Function.Call("DRAW_SPRITE", Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 1.0 * PHOTO_ZOOM, 0, 255, 255, 255, 255)
                    End If
                End If


            ' Shows the front buffer. On the main screen it fills the view with no menu; on the
            ' phone it is drawn at half height with the CLOSE menu on top.
            Case 3
                If Not PreventEvents Then loopPhoneMain()
                If RenderID = 0 Then
                    Native.Function.Call("DRAW_SPRITE_FRONT_BUFF", 0.5, 0.5, 1.0, 1.0, 0.0, 255, 255, 255, 255)
                Else
                    Native.Function.Call("DRAW_SPRITE_FRONT_BUFF", 0.5, 0.5, 1.0, 0.5, 0.0, 255, 255, 255, 255)
                    draw_fakePhoneMenu()
                End If
                If Not PreventEvents Then watchCellCamCommands()
            ' Draws the typed text large and centred near the top, over the background and any
            ' wallpaper.
            Case PhoneEventType.Keyboard
                If Not PreventEvents Then loopKeyboard()
                Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.HUD_BACKGROUND.Red, HUD.HUD_BACKGROUND.Green, HUD.HUD_BACKGROUND.Blue, HUD.HUD_BACKGROUND.Alpha)
                If DRAW_WALLPAPER And Media.FAKE_DICTIONARY > 0 And Media.FAKE_PHOTO > 0 Then
                    Native.Function.Call("DRAW_SPRITE", Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 1.0 * PHOTO_ZOOM, 0, 255, 255, 255, 255)
                End If
                Native.Function.Call("SET_TEXT_FONT", 1)
                Native.Function.Call("SET_TEXT_COLOUR", 255, 255, 255, 255)
                Native.Function.Call("SET_TEXT_SCALE", 1.25, 1.25)
                Native.Function.Call("SET_TEXT_CENTRE", True)
                Native.Function.Call("DISPLAY_TEXT_WITH_LITERAL_STRING", 0.5, 0.2, "STRING", SMS_REPLY)
            ' The mirror pass with targetID 0 draws the movie at full height. When events are
            ' suppressed, the end-time check and menu drawing are skipped.
            Case 5
                If Not PreventEvents Then loopPhoneMain()
                Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.HUD_BACKGROUND.Red, HUD.HUD_BACKGROUND.Green, HUD.HUD_BACKGROUND.Blue, HUD.HUD_BACKGROUND.Alpha)
                If DRAW_WALLPAPER And Media.FAKE_DICTIONARY > 0 And Media.FAKE_PHOTO > 0 Then
                    Native.Function.Call("DRAW_SPRITE", Media.FAKE_PHOTO, 0.5, 0.5, 1.0 * PHOTO_ZOOM, 1.0 * PHOTO_ZOOM, 0, 255, 255, 255, 255)
                End If
                If targetID = 0 Then
                    Native.Function.Call("DRAW_MOVIE", 0.5, 0.5, 1.0, 1.0, 0.0, 100, 100, 100, 255)
                Else
                    Native.Function.Call("DRAW_MOVIE", 0.5, 0.5, 1.0, 0.5, 0.0, 100, 100, 100, 255)
                End If
                If Not PreventEvents Then drawTimer(Media.MOVIE_DURATION)
                If Not PreventEvents Then draw_fakePhoneMenu()
            ' Tones are dialled only in the event-handling pass and only while a number is
            ' pending; the menu shows the number being called.
            Case 6
                If Not PreventEvents Then loopPhoneMain()
                If Not PreventEvents And PHONE_NUMBER.Length > 0 Then loopCallNumber(PHONE_NUMBER)
                draw_fakePhoneMenu()
        End Select
        FADEINTO = -1
        If FADEINTO <= 0 Then FADEINTO = 0
        ' Sets the render ID back to 0 so later drawing in this frame goes to the main screen.
        Native.Function.Call("SET_TEXT_RENDER_ID", 0)
    End Sub
    Private Sub drawTimer(ByVal EndTime As Integer)
        ' The remaining time is the end time minus timer A. At zero or below, the host is told once
        ' that the movie ended and, if another title exists, which index to advance to. The wheel
        ' moves the index by one, clamped to 0 and the last title, and raises "advance" even at the
        ' ends.
        If EndTime - getTimerA() <= 0 Then
            ' With an end time of 9900 and timer A at 10000, the remainder is -100, so "movieend"
            ' is raised for the current index.
            RaiseEvent PhoneEvents(PhoneEventType.TV, "playlist", "movieend", TV_PLAYLIST_INDEX)
            TV_PLAYLIST_INDEX += 1
            If TV_PLAYLIST_INDEX < XML_String.Count Then RaiseEvent PhoneEvents(PhoneEventType.TV, "playlist", "advance", TV_PLAYLIST_INDEX)
            ' Moves the end time out of reach so "movieend" is not raised again until loadMovie
            ' sets a new one.
            Media.MOVIE_DURATION = Integer.MaxValue
        End If
        If getMouseWheel() > 0 Then
            TV_PLAYLIST_INDEX += 1
            If TV_PLAYLIST_INDEX >= XML_String.Count Then TV_PLAYLIST_INDEX = XML_String.Count - 1
            RaiseEvent PhoneEvents(PhoneEventType.TV, "playlist", "advance", TV_PLAYLIST_INDEX)
        ElseIf getMouseWheel() < 0 Then
            TV_PLAYLIST_INDEX -= 1
            If TV_PLAYLIST_INDEX <= 0 Then TV_PLAYLIST_INDEX = 0
            RaiseEvent PhoneEvents(PhoneEventType.TV, "playlist", "advance", TV_PLAYLIST_INDEX)
        End If
    End Sub

    ''' <summary>
    ''' Row n is drawn at y = 0.05 + 0.2 × n + SCREEN_OFFSET, so row 6 at offset -1 lands at 0.25.
    ''' The selected row uses scale 1.7 with a drop shadow, and other rows use 0.9. Text settings
    ''' apply only to the next text call, which is why they are set again for every row.
    ''' </summary>
    Private Sub draw_fakePhoneMenu()
        Dim yStart As Single = 0.05
        Dim count As Integer = 0
        For Each menu_t As MenuItem In HUD.DISPLAYING_MENU
            If count = SelectedItem Then
                If HUD.HUD_TEXT_BACKGROUND Then Native.Function.Call("SET_TEXT_BACKGROUND", True)
                Native.Function.Call("SET_TEXT_COLOUR", HUD.HUD_FOREGROUND.Red, HUD.HUD_FOREGROUND.Green, HUD.HUD_FOREGROUND.Blue, HUD.HUD_FOREGROUND.Alpha)
                Native.Function.Call("SET_TEXT_SCALE", 1.7, 1.7)
                Native.Function.Call("SET_TEXT_DROPSHADOW", 1, 45, 45, 45, 255)
            Else
                Native.Function.Call("SET_TEXT_SCALE", 0.9, 0.9)
                Native.Function.Call("SET_TEXT_COLOUR", HUD.HUD_FOREGROUND.Red, HUD.HUD_FOREGROUND.Green, HUD.HUD_FOREGROUND.Blue, HUD.HUD_FOREGROUND.Alpha)
            End If
            Native.Function.Call("SET_TEXT_FONT", 1)
            Native.Function.Call("SET_TEXT_CENTRE", True)
            Native.Function.Call("DISPLAY_TEXT_WITH_LITERAL_STRING", 0.5, yStart + SCREEN_OFFSET, "STRING", menu_t.Name)
            yStart += 0.2
            count += 1
        Next
    End Sub
    ''' <summary>
    ''' Leaves the render target set to ScreenID; the caller must set it back to 0 afterward.
    ''' </summary>
    Private Sub clearScreen(ByVal ScreenID As Integer)
        Native.Function.Call("SET_TEXT_RENDER_ID", ScreenID)
        Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, HUD.HUD_BACKGROUND.Red, HUD.HUD_BACKGROUND.Green, HUD.HUD_BACKGROUND.Blue, HUD.HUD_BACKGROUND.Alpha)
    End Sub

End Class
