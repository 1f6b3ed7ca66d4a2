Namespace User
    ''' <summary>
    ''' A contact's presence as the user list shows it. None (-1) stands for "no status given".
    ''' </summary>
    Public Enum UserStatus
        None = -1
        Online = 0
        Offline
        Mobile
        Mobile2
        Available
        Away
        Busy
        DoNotDisturb
        Idle
        Invisible
        Hidden
        OnThePhone
        OnPhone
        InMeeting
        InAnotherLocation
        OnDuty
        AwayFromMobile
        Online_Mobile
        MobileOnline
        OnlineFromMobile
        OMMobile
        OnMobile
        MobileDevice
        MobileOffline
        OfflineMobile
        Online_Mobile_Offline
        OFFLINE_MODE
        GoneOffline
        Chatroom
        Deleted
        DENY
        UnKnown
        Logoff
        DisConnected
        NotActivate
        Block
        ND
        [Set]
        Inactive
        Unavailable
        M
        ActiveOnClientBrowser
        ActiveOnMobileBrowser
        SteppedOut
        Lunch
        Meeting
    End Enum
End Namespace
