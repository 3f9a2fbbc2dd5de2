' Drawing modes for the phone: DRAW_OFF is -1, the next six count up from 0 to 6, and DRAW_IDLE is
' fixed at 10.
Imports GTA

Namespace MobilePhone

    Public Enum PhoneSubTask As Integer

        DRAW_OFF = -1

        DRAW_MENU

        DRAW_SCREEN

        DRAW_IMAGE

        DRAW_CAMERA

        DRAW_KEYBOARD

        DRAW_MOVIE

        DRAW_CALL_SCREEN

        DRAW_IDLE = 10

    End Enum

End Namespace
