' Event categories the phone reports, with the off and shutdown states negative and PhoneError set
' apart at 100.
Namespace MobilePhone

    Public Enum PhoneEventType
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

End Namespace
