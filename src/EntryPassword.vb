Public Enum passwordentryresult
    quit
End Enum
