''' <summary>
''' Material result status
''' </summary>
Friend Enum MaterialResultStatus
    ''' <summary>
    ''' Being first, Unknown is zero and the default of any unassigned status.
    ''' </summary>
    Unknown 'a.k.a. not set
    Success
    Unidentified
    Ignored
End Enum
