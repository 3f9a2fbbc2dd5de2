Imports System.Collections.ObjectModel
Imports GTA.StandIn
Imports Xunit

''' <summary>GTA.MobilePhone as a script that uses it joins it: created, given a menu, ticked by the host.</summary>
Public Class MobilePhoneTests
    ''' <summary>
    ''' The last name, Settings, gets the submenu, and several tests compare what is drawn with this
    ''' whole array in this order.
    ''' </summary>
    Private Shared ReadOnly Items As String() = {"Contacts", "Messages", "Camera", "TV", "Photos", "Notes", "Settings"}
    Private ReadOnly Phone As MobilePhone
    Private ReadOnly Events As New List(Of String)

    Public Sub New()
        ' Host keeps its record in shared fields, so it is emptied first; emptied after the phone
        ' is made, it would also drop the phone from the scripts the host ticks.
        Host.Reset()
        Phone = New MobilePhone()
        Dim Menu As New Collection(Of MobilePhone.MenuItem)
        Dim Index As Integer
        ' Index ends as what addMenuItem gave for Settings, which the Navigation event later
        ' reports as 6.
        For Each Name As String In Items
            Index = Phone.HUD.addMenuItem(Menu, Name, Name.ToLower())
        Next
        Phone.HUD.addSubMenuItem(Menu(Index), "Ringtone", "ring")
        Phone.HUD.addSubMenuItem(Menu(Index).SubMenu(0), "Volume", "volume")
        Phone.HUD.setMainMenu(Menu)
        ' Each event becomes kind, sender, message and index joined by spaces, so an empty message
        ' shows as two spaces.
        AddHandler Phone.PhoneEvents, Sub(Kind As MobilePhone.PhoneEventType, Sender As String, Message As String, ItemIndex As Integer) Events.Add(Kind.ToString() & " " & Sender & " " & Message & " " & ItemIndex)
        AddHandler Phone.Media.MediaEvent, Sub(Kind As MobilePhone.PhoneMedia.MediaEventType, Sender As String, Message As String) Events.Add(Kind.ToString() & " " & Sender & " " & Message)
    End Sub

    ''' <summary>
    ''' Host.Format quotes strings and writes numbers invariantly, hence the quoted names expected
    ''' below.
    ''' </summary>
    Private Shared Function Arguments(ByVal Name As String, ByVal Position As Integer) As List(Of String)
        Return Host.CallsOf(Name).Select(Function(C) Host.Format(C.Arguments(Position))).ToList()
    End Function

    <Fact>
    Public Sub CreateShowsTheMainMenuOnce()
        Phone.Create()
        Phone.Create()
        Assert.Single(Host.CallsOf("CREATE_MOBILE_PHONE"))
        Assert.Equal(Items, DrawnNow())
        ' Host gives render id 1 only while a phone object exists, so this shows the text went to
        ' the handset.
        Assert.Equal(1, Host.CallsOf("SET_TEXT_RENDER_ID")(0).Arguments(0))
    End Sub

    <Fact>
    Public Sub TheWheelPagesAClickOpensASubmenuAndARightClickGoesBack()
        Phone.Create()
        ' One wheel step per tick moves the selection down one item, so six steps from the first
        ' item land on Settings.
        Ticks(6, Wheel:=1)
        DrawnNow()
        ' Five items fill a page: the sixth and seventh are drawn at the top of the second.
        Assert.Equal({0.05, 0.25}, Host.CallsOf("DISPLAY_TEXT_WITH_LITERAL_STRING").Skip(5).Select(Function(C) Math.Round(CDbl(C.Arguments(1)), 2)))

        ' Button 1 opens the selected item and reports its name, lowercased tag and index; button
        ' 2 goes back one level each time.
        Ticks(1, Click:=1)
        Assert.Equal({"Navigation Settings settings 6"}, Events)
        Assert.Equal({"Ringtone"}, DrawnNow())
        Ticks(1, Click:=1)
        Assert.Equal({"Volume"}, DrawnNow())
        Ticks(1, Click:=2)
        Assert.Equal({"Ringtone"}, DrawnNow())
        Ticks(1, Click:=2)
        Assert.Equal(Items, DrawnNow())
    End Sub

    <Fact>
    Public Sub AReceivedMessageFillsTheMessagesMenu()
        Phone.Create()
        Phone.Contacts.recieveMessage("Bob", "Hello")
        Assert.Equal({"""MOBILE_PHONE_SMS_RECIEVE"""}, Arguments("PLAY_SOUND_FROM_PED", 1))
        Ticks(1, Wheel:=1)
        Ticks(1, Click:=1)
        Assert.Equal({"Bob"}, DrawnNow())
        Ticks(1, Click:=1)
        Assert.Equal({"Hello"}, DrawnNow())
    End Sub

    <Fact>
    Public Sub CallNumberDialsEachDigitThenTheCallEnds()
        Phone.Create()
        ' Each text is now drawn on the handset and again on the screen.
        Phone.OutputToAllScreens = True
        Phone.Contacts.CallNumber("555-HELP")
        Assert.Equal({"555-HELP", "555-HELP"}, DrawnNow())
        Ticks(1, Click:=1)
        ' 300 ticks are 15000 ms, and a sound in Host counts as finished 300 ms after it starts,
        ' so dialling and ringing run out.
        Ticks(300)
        ' Letters give their keypad digit, H 4, E 3, L 5, P 7, and the hyphen gives no tone.
        Assert.Equal({"5", "5", "5", "4", "3", "5", "7"}, Host.CallsOf("SET_VARIABLE_ON_SOUND").Where(Function(C) CStr(C.Arguments(1)) = "Number").Select(Function(C) Host.Format(C.Arguments(2))))
        Assert.Contains("""CALLING_CELL_RING""", Arguments("PLAY_SOUND_FROM_PED", 1))
        Assert.Equal({"Navigation 555-HELP  0", "Calls end 555-HELP 0"}, Events)
    End Sub

    Private Shared Function CameraActivations() As IEnumerable(Of String)
        Return Host.CallsOf("CELL_CAM_ACTIVATE").Select(Function(C) String.Join(", ", C.Arguments))
    End Function

    <Fact>
    Public Sub TheCameraZoomsWithTheWheelDownToTwenty()
        Phone.Create()
        Phone.Camera.Activate()
        Assert.Equal({"1, 0"}, CameraActivations())
        Assert.Equal({"CLOSE"}, DrawnNow())
        Assert.NotEmpty(Host.CallsOf("DRAW_SPRITE_FRONT_BUFF"))
        ' After fifteen steps down the field of view stands at 20; one step up then gives 22.05,
        ' checked to three places.
        Ticks(15, Wheel:=-1)
        Assert.Equal(20.0F, Game.CurrentCamera.FOV)
        Ticks(1, Wheel:=1)
        Assert.Equal(22.05F, Game.CurrentCamera.FOV, 3)
        Phone.Camera.Deactivate()
        Assert.Equal({"0, 0"}, CameraActivations())
        Assert.Equal(0, Phone.getState())
    End Sub

    <Fact>
    Public Sub APlaylistMovieRunsToItsEnd()
        Phone.Create()
        Phone.Media.loadMovie(0)
        Assert.Equal({"""intro"""}, Arguments("SET_CURRENT_MOVIE", 0))
        Assert.Equal({"CLOSE"}, DrawnNow())
        Assert.NotEmpty(Host.CallsOf("DRAW_MOVIE"))
        ' Wheel up advances the playlist and wheel down steps back; Skip(1) drops the event that
        ' loadMovie itself raised.
        Ticks(1, Wheel:=1)
        Ticks(1, Wheel:=-1)
        Assert.Equal({"TV playlist advance 1", "TV playlist advance 0"}, Events.Skip(1))

        ' 100 in the playlist lasts 3300 ms, 66 ticks.
        Events.Clear()
        ' Sixty ticks stay short of the movie's length and ten more pass it.
        Ticks(60)
        Assert.Empty(Events)
        Ticks(10)
        Assert.Equal({"TV playlist movieend 0", "TV playlist advance 1"}, Events.Take(2))

        Host.Calls.Clear()
        Events.Clear()
        Phone.Media.loadMovie(9)
        Assert.Empty(Host.CallsOf("SET_CURRENT_MOVIE"))
        Assert.Empty(Events)
    End Sub

    <Fact>
    Public Sub APhotoBecomesTheWallpaperIsShownZoomedAndUnloaded()
        Phone.Create()
        ' LOAD_TXD in Host looks for photo.wtd under the game folder's textures, so this needs
        ' that file there and no missing.wtd.
        Assert.True(Phone.Media.LoadPhoto("photo", "tex"))
        ' The test expects FAKE_PHOTO, read after the load, to be the handle later drawn and
        ' released.
        Dim Photo As Integer = Phone.Media.FAKE_PHOTO
        Phone.Media.setLoadedPhotoAsBackground()
        Assert.Equal({"LoadingPhoto media True", "SettingWallpaper media " & Photo}, Events)
        DrawnNow()
        Assert.Equal(Photo, Host.CallsOf("DRAW_SPRITE").Single().Arguments(0))

        Phone.ShowPhoto()
        Ticks(1, Wheel:=1)
        ' Last() skips the wallpaper sprite still in the record; arguments 3 and 4 are width and
        ' height.
        Dim Sprite = Host.CallsOf("DRAW_SPRITE").Last().Arguments
        Assert.Equal({2.0, 1.0}, {CDbl(Sprite(3)), CDbl(Sprite(4))})

        Phone.Media.UnloadTextures()
        Assert.Equal({Host.Format(Photo)}, Arguments("RELEASE_TEXTURE", 0))
        Assert.Single(Host.CallsOf("REMOVE_TXD"))
        Phone.ShowMainMenu()
        Phone.ShowPhoto()
        DrawnNow()
        Assert.Empty(Host.CallsOf("DRAW_SPRITE"))

        Assert.False(Phone.Media.LoadPhoto("missing", "tex"))
        Assert.Equal("FatalError media Photo does not exist", Events.Last())
    End Sub

    <Fact>
    Public Sub ReplyTypesWithSpaceBackspaceAndEnter()
        Phone.Create()
        Phone.OutputToAllScreens = True
        ' Typed keys last one tick, so each character gets its own tick; 32 is a space, 8 a
        ' backspace, 13 enter.
        Phone.Reply()
        For Each Key As Integer In {AscW("H"c), AscW("I"c), 32}
            Host.AsciiKeys.Add(Key)
            Host.Tick()
        Next
        Assert.Equal("HI ", DrawnNow().Last())
        Host.AsciiKeys.Add(8)
        Assert.Equal("HI", DrawnNow().Last())
        Host.AsciiKeys.Add(13)
        Host.Tick()
        ' Space and backspace raise no Keyboard event; enter raises one and then sends the text as
        ' smsout.
        Assert.Equal({"Keyboard key H -1", "Keyboard key I -1", "Keyboard key enter -1", "Messaging phone smsout 0"}, Events)
        Assert.Equal(1, Phone.getState())
    End Sub

    <Fact>
    Public Sub HideAndUnHide()
        Phone.Create()
        ' After UnHide the first item is back at 0.05, so the list returns from the second page to
        ' the first.
        Ticks(6, Wheel:=1)
        Phone.Hide()
        Assert.Equal({"1"}, Arguments("SCRIPT_IS_MOVING_MOBILE_PHONE_OFFSCREEN", 0))
        Assert.Empty(DrawnNow())
        Phone.UnHide()
        Assert.Equal({"0"}, Arguments("SCRIPT_IS_MOVING_MOBILE_PHONE_OFFSCREEN", 0))
        Assert.Equal(Items, DrawnNow())
        Assert.Equal(0.05, CDbl(Host.CallsOf("DISPLAY_TEXT_WITH_LITERAL_STRING")(0).Arguments(1)), 5)
    End Sub

    <Fact>
    Public Sub DestroyThenTheGamePhoneIsRestoredOrDisabled()
        Phone.Create()
        Phone.Destroy()
        Assert.Single(Host.CallsOf("DESTROY_MOBILE_PHONE"))
        Assert.Equal("TurnedOff phone off 0", Events.Last())
        Assert.Empty(DrawnNow())
        Assert.Empty(Host.CallsOf("GET_MOBILE_PHONE_RENDER_ID"))

        ' The override keeps the game scripts unloaded during the call; without it Host reports
        ' requested scripts loaded, and the next tick starts both.
        Host.Answers("HAS_SCRIPT_LOADED") = False
        Phone.RestoreDefaultMobile()
        Host.Answers.Remove("HAS_SCRIPT_LOADED")
        Ticks(1)
        Assert.Equal({"""SPcellphone""", """SPcellphoneMain"""}, Arguments("START_NEW_SCRIPT", 0))
        Phone.DisableDefaultMobile()
        Assert.Equal({"""spcellphonemain""", """spcellphone"""}, Arguments("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", 0))
    End Sub

    <Fact>
    Public Sub OutputToAllScreensAlsoDrawsOnTheScreen()
        Phone.Create()
        Phone.OutputToAllScreens = True
        Assert.Equal(Items.Concat(Items), DrawnNow())
        ' The first text call targets the handset, id 1, and the rest the screen, id 0.
        Assert.Equal({"1", "0", "0", "0"}, Arguments("SET_TEXT_RENDER_ID", 0))
    End Sub
End Class
