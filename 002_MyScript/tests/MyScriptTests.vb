Imports System.Reflection
Imports System.Windows.Forms
Imports GTA.StandIn
Imports MyScript.MobilePhone
Imports Xunit

''' <summary>002's MyScript as the host creates it, and the phone library it drives.</summary>
Public Class MyScriptTests
    ''' <summary>
    ''' Eight names in menu order; with every screen on, the tests expect them drawn twice.
    ''' </summary>
    Private Shared ReadOnly MainItems As String() = {"Phonebook", "Messages", "Camera", "Internet", "Change Me", "About", "Melodies", "Media"}
    Private ReadOnly Script As Global.MyScript.MyScript
    ''' <summary>
    ''' The script keeps its phone in a non-public instance property named Mobile, read by
    ''' reflection below.
    ''' </summary>
    Private ReadOnly Phone As MobilePhone.MobilePhone
    Private ReadOnly Events As New List(Of String)

    Public Sub New()
        Host.Reset()
        ' Load creates each public, non-abstract Script subclass of the assembly; Reset ran first,
        ' so Single finds just this script.
        Runner.Load(GetType(Global.MyScript.MyScript).Assembly.Location)
        Script = Host.Scripts.OfType(Of Global.MyScript.MyScript)().Single()
        Phone = CType(GetType(Global.MyScript.MyScript).GetProperty("Mobile", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Script), MobilePhone.MobilePhone)
        AddHandler Phone.PhoneEvents, Sub(Kind As PhoneEventType, Sender As String, Message As String, Index As Integer) Events.Add(Kind.ToString() & " " & Sender & " " & Message & " " & Index)
    End Sub

    ''' <summary>F1 and one tick, then the record starts afresh.</summary>
    Private Sub Open()
        Host.KeyDown(Keys.F1)
        Host.Tick()
        ' Clearing after the tick leaves each test with only what its own steps record.
        Host.Calls.Clear()
        Events.Clear()
    End Sub

    Private Shared Function Sounds(ByVal Name As String) As Integer
        ' Names are compared raw, without the quotes Host.Format would add.
        Return Host.CallsOf("PLAY_SOUND_FROM_PED").Where(Function(C) CStr(C.Arguments(1)) = Name).Count()
    End Function

    <Fact>
    Public Sub LoadBuildsTheMenusAndTurnsTheGamePhoneOff()
        ' The script's constructor alone builds these menus and ends the game's own phone scripts;
        ' no key or tick is needed.
        Dim Menu = Phone.HUD.getMainMenu()
        Assert.Equal(MainItems, Menu.Select(Function(M) M.Name))
        Assert.Equal({"CONTACT 1", "CONTACT 2", "CONTACT 3"}, Menu(0).SubMenu.Select(Function(M) M.Name))
        Assert.Equal(16, Menu(6).SubMenu.Count)
        Assert.Equal({"intro", "news", "cartoon"}, Menu(7).SubMenu.Select(Function(M) M.Name))
        Assert.Equal({"spcellphonemain", "spcellphone"}, Host.CallsOf("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME").Select(Function(C) CStr(C.Arguments(0))))
    End Sub

    <Fact>
    Public Sub F1ShowsTheMainMenuOnTheHandsetAndTheScreen()
        Host.KeyDown(Keys.F1)
        ' F1 alone, before any tick, creates the phone and sets a hint camera.
        Assert.Single(Host.CallsOf("CREATE_MOBILE_PHONE"))
        Assert.Single(Host.CallsOf("HINT_CAM"))
        Assert.Equal(MainItems.Concat(MainItems), DrawnNow())
        Assert.Equal(1, Host.CallsOf("SET_TEXT_RENDER_ID")(0).Arguments(0))
    End Sub

    <Fact>
    Public Sub TheWheelClicksAndRightClickMoveThroughTheMenus()
        Open()
        Ticks(6, Wheel:=1)
        ' Each wheel step plays one key-press sound, six for six steps, and the selection lands on
        ' Melodies at index 6.
        Assert.Equal(6, Sounds("PHONE_PRESS_KEY_SPEED"))
        Ticks(1, Click:=1)
        Assert.Equal("Navigation Melodies tones 6", Events.Last())
        Assert.Equal("SPY_PATTERN_0", DrawnNow()(0))

        ' Twelve steps down at an item height of 0.1 move the list up one page.
        Ticks(12, Wheel:=1)
        DrawnNow()
        Assert.Equal(0.05 - 1, CDbl(Host.CallsOf("DISPLAY_TEXT_WITH_LITERAL_STRING")(0).Arguments(1)), 5)

        Ticks(1, Click:=2)
        Assert.Equal("Phonebook", DrawnNow()(0))
    End Sub

    <Fact>
    Public Sub Contact1DialsItsNumberThenTheCallEnds()
        Open()
        ' The first click opens Phonebook and the second calls CONTACT 1; 400 ticks, 20000 ms, let
        ' that call run to its end.
        Ticks(1, Click:=1)
        Ticks(1, Click:=1)
        Ticks(400)
        Assert.True(Sounds("CALLING_CELL_RING") > 0)
        Assert.Equal("Calls end 4201289391 0", Events.Last())

        ' S is on the 7 key, and a character that is no digit is skipped.
        Phone.Contacts.CallNumber("PQRS-1")
        Ticks(300)
        ' The record was not cleared since Open, so the ten digits of the first call come first;
        ' P, Q and R share the 7 key with S.
        Dim Digits = Host.CallsOf("SET_VARIABLE_ON_SOUND").Where(Function(C) CStr(C.Arguments(1)) = "Number").Select(Function(C) CInt(C.Arguments(2)))
        Assert.Equal({4, 2, 0, 1, 2, 8, 9, 3, 9, 1, 7, 7, 7, 7, 1}, Digits)
        Assert.Equal("Calls end PQRS-1 0", Events.Last())
    End Sub

    <Fact>
    Public Sub PauseHidesThePhoneAndF1ShowsItAgain()
        Open()
        Host.KeyDown(Keys.Pause)
        Assert.Equal(1, Host.CallsOf("SCRIPT_IS_MOVING_MOBILE_PHONE_OFFSCREEN").Single().Arguments(0))
        Assert.Empty(DrawnNow())
        Host.KeyDown(Keys.F1)
        ' DrawnNow cleared the record, so this single call is the one F1 made to bring the phone
        ' back.
        Assert.Equal(0, Host.CallsOf("SCRIPT_IS_MOVING_MOBILE_PHONE_OFFSCREEN").Single().Arguments(0))
        Assert.Equal(MainItems.Concat(MainItems), DrawnNow())
    End Sub

    <Fact>
    Public Sub F12DestroysThePhoneAndEndGivesBackTheGamePhone()
        Open()
        Host.KeyDown(Keys.F12)
        Assert.Single(Host.CallsOf("DESTROY_MOBILE_PHONE"))
        Assert.Empty(DrawnNow())
        ' The game's phone scripts take more than a frame to load.
        Host.Answers("HAS_SCRIPT_LOADED") = False
        Host.KeyDown(Keys.End)
        Host.Answers.Remove("HAS_SCRIPT_LOADED")
        Host.Tick()
        Assert.Equal({"SPcellphone", "SPcellphoneMain"}, Host.CallsOf("START_NEW_SCRIPT").Select(Function(C) CStr(C.Arguments(0))))
    End Sub

    <Fact>
    Public Sub AReceivedMessageIsListedInTheInbox()
        Open()
        Phone.Contacts.recieveMessage("Bob", "Hello")
        ' A received message raises Messaging with sender and text in place and index 0, and plays
        ' one sound.
        Assert.Equal({"Messaging Bob Hello 0"}, Events)
        Assert.Equal(1, Sounds("MOBILE_PHONE_SMS_RECIEVE"))
        Phone.ShowMessages()
        Assert.Equal({"Bob", "Bob"}, DrawnNow())
        Ticks(1, Click:=1)
        Assert.Equal("Hello", DrawnNow()(0))
    End Sub

    <Fact>
    Public Sub AnIncomingCallRingsItsLoopsThenEnds()
        Open()
        ' The test expects two plays of this tone within 60 ticks, 3000 ms, and then an end event.
        Phone.setDefaultRingTone(Phone.addRingTone("MOBILE_PHONE_RING_01"), 1000, 2)
        Phone.Contacts.recieveCall("Roman")
        ' For an incoming call the sender is the caller and end arrives as the message, while an
        ' outgoing call reports end as the sender and the number as the message.
        Assert.Equal({"Calls Roman  0"}, Events)
        Assert.Equal("Roman", DrawnNow()(0))
        Ticks(60)
        Assert.Equal(2, Sounds("MOBILE_PHONE_RING_01"))
        Assert.Equal("Calls Roman end 0", Events.Last())
    End Sub

    <Fact>
    Public Sub TheCameraTurnsOnZoomsWithTheWheelAndTurnsOff()
        Open()
        Phone.Camera.Activate()
        Assert.Equal({"Camera camera on 0"}, Events)
        ' Wheel up brings CELL_CAM_SET_ZOOM below 0.1 and wheel down raises it again.
        Ticks(1, Wheel:=1)
        Assert.NotEmpty(Host.CallsOf("DRAW_SPRITE_PHOTO"))
        Dim ZoomedIn As Double = CDbl(Host.CallsOf("CELL_CAM_SET_ZOOM").Last().Arguments(0))
        Assert.True(ZoomedIn < 0.1)
        Ticks(1, Wheel:=-1)
        Assert.True(CDbl(Host.CallsOf("CELL_CAM_SET_ZOOM").Last().Arguments(0)) > ZoomedIn)

        Phone.Camera.Deactivate()
        Assert.Equal("Camera camera off 0", Events.Last())
        DrawnNow()
        Assert.Empty(Host.CallsOf("DRAW_SPRITE_PHOTO"))
    End Sub

    <Fact>
    Public Sub APlaylistMovieRunsToItsEndAndTheWheelStepsThePlaylist()
        Open()
        Phone.Media.loadMovie(0)
        Assert.Equal("intro", Host.CallsOf("SET_CURRENT_MOVIE").Single().Arguments(0))
        Assert.Equal({"close"}, DrawnNow())
        Assert.NotEmpty(Host.CallsOf("DRAW_MOVIE"))
        Ticks(1, Wheel:=1)
        Ticks(1, Wheel:=-1)
        ' Other events are filtered out; wheel up then down steps the playlist to 1 and back to 0.
        Assert.Equal({"TV playlist advance 1", "TV playlist advance 0"}, Events.Where(Function(E) E.StartsWith("TV playlist")))

        ' 100 in the playlist lasts 3200 ms, 64 ticks.
        Events.Clear()
        ' Sixty ticks stay short of the movie's length and six more pass it.
        Ticks(60)
        Assert.Empty(Events)
        Ticks(6)
        Assert.Equal({"TV playlist movieend 0", "TV playlist advance 1"}, Events.Take(2))

        ' The record was cleared by the DrawnNow above, so this Empty also says no playlist step
        ' set a movie, besides index 3, past the three items.
        Phone.Media.loadMovie(3)
        Assert.Empty(Host.CallsOf("SET_CURRENT_MOVIE"))
        Phone.Media.UnloadMovie()
        DrawnNow()
        Assert.Empty(Host.CallsOf("DRAW_MOVIE"))
    End Sub

    <Fact>
    Public Sub APhotoIsShownZoomedSetAsWallpaperAndUnloaded()
        Open()
        ' Here LoadPhoto gives the texture handle, above 0, or 0 when the file is missing; it
        ' needs photo.wtd in the game folder.
        Dim Photo As Integer = Phone.Media.LoadPhoto("photo", "tex")
        Assert.True(Photo > 0)
        Phone.ShowPhoto()
        Ticks(1, Wheel:=1)
        ' The first DRAW_SPRITE since Open is the photo; arguments 3 and 4, width and height, are
        ' 2 and 1 after one wheel step.
        Dim Sprite = Host.CallsOf("DRAW_SPRITE")(0).Arguments
        Assert.Equal(Photo, Sprite(0))
        Assert.Equal({2.0, 1.0}, {CDbl(Sprite(3)), CDbl(Sprite(4))})

        Phone.Media.setPhotoAsBackground(Photo)
        Assert.Equal("TV media " & Photo & " 0", Events.Last())
        Phone.ShowMainMenu()
        DrawnNow()
        Assert.Contains(Host.CallsOf("DRAW_SPRITE"), Function(C) C.Arguments(0) = Photo)

        Phone.Media.UnloadTextures()
        ' Unloading releases just that handle, once, and removes the dictionary once; nothing is
        ' drawn from it afterwards.
        Assert.Equal(Photo, Host.CallsOf("RELEASE_TEXTURE").Single().Arguments(0))
        Assert.Single(Host.CallsOf("REMOVE_TXD"))
        DrawnNow()
        Assert.Empty(Host.CallsOf("DRAW_SPRITE"))

        Assert.Equal(0, Phone.Media.LoadPhoto("missing", "tex"))
        Assert.Equal("PhoneError media Photo does not exist 0", Events.Last())
    End Sub

    <Fact>
    Public Sub TheKeyboardTypesAReply()
        Open()
        Phone.showKeyboard()
        For Each Letter As Char In "ABCDEFGHIJKL"
            Host.AsciiKeys.Add(AscW(Letter))
            Host.Tick()
        Next
        ' After twelve letters the text ends in ~n~, a line break in the game's text; backspace
        ' removes the L together with it.
        Assert.Equal("ABCDEFGHIJKL~n~", DrawnNow().Last())
        Assert.Equal("Keyboard key L -1", Events.Last())
        Host.AsciiKeys.Add(8)
        Assert.Equal("ABCDEFGHIJK", DrawnNow().Last())
        Host.AsciiKeys.Add(32)
        Assert.Equal("ABCDEFGHIJK ", DrawnNow().Last())
        Host.AsciiKeys.Add(13)
        Host.Tick()
        ' Skip(12) passes the twelve letter events; space and backspace add none, so enter and
        ' smsout follow.
        Assert.Equal({"Keyboard key enter -1", "Messaging phone smsout 0"}, Events.Skip(12))
    End Sub
End Class
