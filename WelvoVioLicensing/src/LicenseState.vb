''' <summary>Result of the license evaluation.</summary>
Public Enum LicenseState
    ''' <summary>No token/unrecognized file.</summary>
    None
    ''' <summary>Trial active.</summary>
    Trial
    ''' <summary>Trial expired.</summary>
    TrialExpired
    ''' <summary>Full license valid.</summary>
    Valid
    ''' <summary>Valid, but expiring soon.</summary>
    ExpiringSoon
    ''' <summary>Expired, within the grace period.</summary>
    [Grace]
    ''' <summary>Beyond grace.</summary>
    Expired
    ''' <summary>Loaded key is for a different device.</summary>
    WrongDevice
    ''' <summary>Token unknown/invalid/not signed by the provider.</summary>
    Invalid
    ''' <summary>Clock rolled back.</summary>
    ClockTampered
End Enum
