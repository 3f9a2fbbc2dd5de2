' Builds a custom phone menu when the script starts, and drives that phone from key presses,
' script ticks and the phone's own events. The constructor styles the HUD and fills the main menu,
' then appends Melodies and a Media list read from the game's TV playlist file, and only then
' turns off the default mobile. Keys create and show, hide, destroy or hand control back to the
' default phone. Each tick calls Mobile.Main. MobileEvents reacts to what the phone reports.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms

Public Class MyScript
    Inherits Script

    Private WithEvents Mobile As MobilePhone.MobilePhone
    Sub New()

        ' Assigning the WithEvents field is what connects MobileEvents to PhoneEvents. The menu is
        ' built before the default mobile is disabled.
        Mobile = New MobilePhone.MobilePhone
        InitializeMyPhone(Mobile)
        Mobile.DisableDefaultMobile()

    End Sub
    Sub InitializeMyPhone(TargetPhone As MobilePhone.MobilePhone)

        ' INITIALIZE THE MY PHONE MENUS AND MENUITEMS
        Dim myPhoneMenu As Collections.ObjectModel.Collection(Of MobilePhone.MenuItem) = New Collections.ObjectModel.Collection(Of MobilePhone.MenuItem)

        TargetPhone.HUD.setFont(1)
        TargetPhone.HUD.setFontSize(1.0)
        TargetPhone.HUD.setSelectedTextSize(1.0F)
        TargetPhone.HUD.setSelectedTextColor(255, 255, 255, 255)
        TargetPhone.HUD.setForegroundColor(255, 255, 255, 255)
        TargetPhone.HUD.setBackgroundColor(0, 0, 0, 0)
        TargetPhone.HUD.setMenuItemHeight(0.1F)
        TargetPhone.HUD.setTextHasBackground(True)

        ' The code treats the third argument as a tag. MobileEvents matches the same lowercase
        ' string "call1" that is given to CONTACT 1 here.
        TargetPhone.HUD.addMenuItem(myPhoneMenu, "Phonebook", "bookopen")
        TargetPhone.HUD.addSubMenuItem(myPhoneMenu(0), "CONTACT 1", "call1")
        TargetPhone.HUD.addSubMenuItem(myPhoneMenu(0), "CONTACT 2", "call2")
        TargetPhone.HUD.addSubMenuItem(myPhoneMenu(0), "CONTACT 3", "call3")
        TargetPhone.HUD.addMenuItem(myPhoneMenu, "Messages", "")
        TargetPhone.HUD.addMenuItem(myPhoneMenu, "Camera", "caminit")
        TargetPhone.HUD.addMenuItem(myPhoneMenu, "Internet", "web")
        TargetPhone.HUD.addMenuItem(myPhoneMenu, "Change Me", "changme")
        TargetPhone.HUD.addMenuItem(myPhoneMenu, "About", "")
        ' Submenus are attached by position, so the order of the addMenuItem calls matters.
        ' Phonebook is 0, Messages 1, Camera 2, Internet 3, Change Me 4 and About 5. Inserting a
        ' menu item earlier would move these entries to the wrong parent. The text uses the game's
        ' ~b~ and ~w~ colour tokens and its ~n~ line-break token.
        TargetPhone.HUD.addSubMenuItem(myPhoneMenu(5), "CORE: ~b~OK~n~~w~RAM: ~b~OK~n~~w~ROM: ~b~OK~n~~w~________________~n~~w~Made by ~n~~b~TALBELIO23", "")


        ' addMelodies and addMedia append through getMainMenu, so they must run after this call.
        ' The Integer that addMenuItem returns is then used as the new item's position.
        TargetPhone.HUD.setMainMenu(myPhoneMenu)

        addMelodies(TargetPhone)
        addMedia(TargetPhone)
    End Sub

    Sub addMedia(TargetPhone As MobilePhone.MobilePhone)


        ' The playlist is read only while no file names are loaded, so a later call reuses the
        ' names already collected. If the file is absent, ReadFile returns without changing
        ' anything.
        If XML.MovieFileNames.Count = 0 Then
            XML.ReadFile(GTA.Game.InstallFolder & "\TV\tvplaylists.xml")
        End If

        ' The Media entry is added even when no movies were found, in which case it has no submenu
        ' entries.
        Dim MediaMenu As Integer = TargetPhone.HUD.addMenuItem(TargetPhone.HUD.getMainMenu, "Media", "")

        If XML.MovieFileNames.Count > 0 Then
            For Each item In XML.MovieFileNames
                TargetPhone.HUD.addSubMenuItem(TargetPhone.HUD.getMainMenu(MediaMenu), item, "movie")
            Next
        End If
    End Sub
    Sub addMelodies(TargetPhone As MobilePhone.MobilePhone)

        ' Every entry is tagged "pattern" except PED_RINGTONE_LOOP, which is tagged "ringtone".
        Dim PhoneTonesMenu As Integer = TargetPhone.HUD.addMenuItem(TargetPhone.HUD.getMainMenu, "Melodies", "tones")

        TargetPhone.HUD.addSubMenuItem(TargetPhone.HUD.getMainMenu(PhoneTonesMenu), "SPY_PATTERN_0", "pattern")
        TargetPhone.HUD.addSubMenuItem(TargetPhone.HUD.getMainMenu(PhoneTonesMenu), "SONATAC_PATTERN_0", "pattern")
        TargetPhone.HUD.addSubMenuItem(TargetPhone.HUD.getMainMenu(PhoneTonesMenu), "STTHOMAS_PATTERN_0", "pattern")
        TargetPhone.HUD.addSubMenuItem(TargetPhone.HUD.getMainMenu(PhoneTonesMenu), "STORY_PATTERN_0", "pattern")
        TargetPhone.HUD.addSubMenuItem(TargetPhone.HUD.getMainMenu(PhoneTonesMenu), "SUGARPLUM_PATTERN_0", "pattern")
        TargetPhone.HUD.addSubMenuItem(TargetPhone.HUD.getMainMenu(PhoneTonesMenu), "SWINGIT_PATTERN_0", "pattern")
        TargetPhone.HUD.addSubMenuItem(TargetPhone.HUD.getMainMenu(PhoneTonesMenu), "SUMMERRAIN_PATTERN_0", "pattern")
        TargetPhone.HUD.addSubMenuItem(TargetPhone.HUD.getMainMenu(PhoneTonesMenu), "TEEKER_PATTERN_0", "pattern")
        TargetPhone.HUD.addSubMenuItem(TargetPhone.HUD.getMainMenu(PhoneTonesMenu), "THEONEFORME_PATTERN_0", "pattern")
        TargetPhone.HUD.addSubMenuItem(TargetPhone.HUD.getMainMenu(PhoneTonesMenu), "THIEF_PATTERN_0", "pattern")
        TargetPhone.HUD.addSubMenuItem(TargetPhone.HUD.getMainMenu(PhoneTonesMenu), "TONIGHT_PATTERN_0", "pattern")
        TargetPhone.HUD.addSubMenuItem(TargetPhone.HUD.getMainMenu(PhoneTonesMenu), "TURCA_PATTERN_0", "pattern")
        TargetPhone.HUD.addSubMenuItem(TargetPhone.HUD.getMainMenu(PhoneTonesMenu), "WAKEUP_PATTERN_0", "pattern")
        TargetPhone.HUD.addSubMenuItem(TargetPhone.HUD.getMainMenu(PhoneTonesMenu), "WINNER_PATTERN_0", "pattern")
        TargetPhone.HUD.addSubMenuItem(TargetPhone.HUD.getMainMenu(PhoneTonesMenu), "PED_RINGTONE_LOOP", "ringtone")
        TargetPhone.HUD.addSubMenuItem(TargetPhone.HUD.getMainMenu(PhoneTonesMenu), "TIPTOE_PATTERN_0", "pattern")

    End Sub

    ''' <summary>
    ''' Sender and Message are lowercased before matching, so matching ignores case, but both must
    ''' be non-Nothing or ToLower throws. Only Navigation does any work. The other listed cases have
    ''' empty bodies and VB cases never fall through, so they do nothing. Shutdown is not listed and
    ''' also does nothing.
    ''' </summary>
    Sub MobileEvents(EventType As MobilePhone.PhoneEventType, Sender As String, Message As String, Index As Integer) Handles Mobile.PhoneEvents

        With Mobile
            Select Case EventType
                Case MobilePhone.PhoneEventType.Navigation
                    Select Case Sender.ToLower
                        Case "mousewheel"
                            ' Scrolling with the mouse wheel plays a key tone.
                            .Media.KeyTone(1.0F, True)

                    End Select
                    Select Case Message.ToLower
                        Case "call1"
                            ' Only the "call1" tag is handled here, and it dials a fixed number.
                            .Contacts.CallNumber("4201289391")
                    End Select
                Case MobilePhone.PhoneEventType.Messaging
                Case MobilePhone.PhoneEventType.Idle
                Case MobilePhone.PhoneEventType.Calls
                Case MobilePhone.PhoneEventType.TV
                Case MobilePhone.PhoneEventType.Camera
                Case MobilePhone.PhoneEventType.TurnedOff
                Case MobilePhone.PhoneEventType.Keyboard
                Case MobilePhone.PhoneEventType.PhoneError
                    ' This Exit Sub sits under PhoneError alone and has the same effect as
                    ' reaching the end of the handler.
                    Exit Sub
            End Select
        End With

    End Sub

    Sub KeyWatch(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles Me.KeyDown

        Select Case e.Key
            Case Keys.F1
                ' The phone is created before the main menu is shown and the camera is zoomed. The
                ' numeric argument is passed through as it stands.
                Mobile.Create(-39973879)
                Mobile.ShowMainMenu()
                ZoomCamToPhone(15.0F)

            Case Keys.Pause
                Mobile.Hide()

            Case Keys.F12
                ' Destroy is followed by a HintCam call with zeroed arguments.
                Mobile.Destroy()
                HintCam(0.0F, 0.0F, 0.0F, 0, -1.0F)
            Case Keys.End
                ' This hands control back to the default mobile that the constructor disabled.
                Mobile.RestoreDefaultMobile()

        End Select

    End Sub

    Private Sub MyScript_Tick(sender As Object, e As EventArgs) Handles Me.Tick
        ' This runs on every script tick, passing the same four flags each time.
        Mobile.Main(True, True, False, False)
    End Sub
End Class
