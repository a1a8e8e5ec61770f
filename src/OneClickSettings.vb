''' <summary>
''' Keeps seven URL strings, a manual-load flag and two error message texts together in one value
''' type, which is copied on assignment like any structure.
''' </summary>
Friend Structure OneClickSettings
    Friend helpUrl As String
    Friend postUrl As String
    Friend commitUrl As String
    Friend loginUrl As String
    Friend getUrl As String
    Friend errorUrl As String
    Friend failedLoginUrl As String
    Friend noLicenseUrl As String
    Friend loadManually As Boolean
    Friend errorMessage As String
    Friend errorMessageLogin As String
    Friend materialDetailsUrl As String
End Structure
