''' <summary>Where the licence stands, as LicenceManager.ValidateAsync reports it.</summary>
Public Enum LicenceState
    NotActivated
    Active
    Trial
    Warning
    Grace
    HardStop
End Enum
