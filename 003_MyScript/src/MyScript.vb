' Sets up a phone menu of four items, gives the phone a media handler, and reacts to its events.
' Navigation events show a text, and key presses reported by the phone call Create on F1 and
' Destroy on F12.
Imports System.Collections.ObjectModel
Imports System.Windows.Forms
Imports GTA
Imports Microsoft.VisualBasic

Public Class MyScript
    Inherits Script
    WithEvents Mobile As MobilePhone
    Public Sub New()
        Mobile = New MobilePhone()
        Dim myPhoneMenu As New Collection(Of MobilePhone.MenuItem)
        ' All four items go into one collection, and only then is that collection handed to
        ' setMainMenu.
        Mobile.HUD.addMenuItem(myPhoneMenu, "MyMod", "~w~Welcome")
        Mobile.HUD.addMenuItem(myPhoneMenu, "Menu1", "~r~Welcome")
        Mobile.HUD.addMenuItem(myPhoneMenu, "Menu2", "~g~Welcome")
        Mobile.HUD.addMenuItem(myPhoneMenu, "Menu3", "~b~Welcome")
        Mobile.HUD.setMainMenu(myPhoneMenu)
        Mobile.Media = New MyMedia()
    End Sub
    ''' <summary>
    ''' Only Navigation events are handled, and every other event type does nothing.
    ''' </summary>
    Public Sub MobileEvents(EventType As MobilePhone.PhoneEventType, Sender As String, Message As String, Index As Integer) Handles Mobile.PhoneEvents
        Select Case EventType
            Case MobilePhone.PhoneEventType.Navigation
                GTA.Game.DisplayText("Heyy")
        End Select
    End Sub
    ''' <summary>
    ''' This handles the phone's KeyDown event, not the script's, and keys other than F1 and F12 are
    ''' ignored.
    ''' </summary>
    Public Sub KeyWatch(sender As Object, e As GTA.KeyEventArgs) Handles Mobile.KeyDown
        Select Case e.Key
            Case Keys.F1
                Mobile.Create()
            Case Keys.F12
                Mobile.Destroy()
        End Select
    End Sub
    Public Class MyMedia
        Inherits MobilePhone.PhoneMedia
        Public Sub New()

        End Sub
        ''' <summary>
        ''' LoadingPhoto leaves at once, just like any type that is not listed, so only LoadingMovie
        ''' shows a text.
        ''' </summary>
        Private Sub MyMedia_MediaEvent(EventType As MobilePhone.PhoneMedia.MediaEventType, Sender As String, Message As String) Handles Me.MediaEvent
            Select Case EventType
                Case MobilePhone.PhoneMedia.MediaEventType.LoadingPhoto
                    Exit Sub
                Case MobilePhone.PhoneMedia.MediaEventType.LoadingMovie
                    GTA.Game.DisplayText("Loading Movie")
            End Select
        End Sub
    End Class
End Class
