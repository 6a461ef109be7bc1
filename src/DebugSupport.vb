' Debug Mode, like debugging level for Running
' Normal and Maximum are VERY different things conceptually;
'   Maximum shows all details; Normal is closer to
'   what the eventual level for production should be
Public Enum DebugMode
    Off = 0
    Normal = 5
    Maximum = 10 ' Maximum means include everything
End Enum

Public Enum DebugIndent
    None ' no indent change, just format
    Indent ' indent next debug / trace information
    Outdent ' outdent this and succeeding debug / trace information
    ResetIndent ' indent is set to 0
End Enum

<Flags()> _
Public Enum TrimTimeParts
    Hundredths = &H1
    Secs = &H2
    Mins = &H4
    Hours = &H8
    MinsSecs = Mins Or Secs
    ''' <summary>
    ''' Composites are ORed bits; HoursMinsSecs is &amp;HE.
    ''' </summary>
    HoursMinsSecs = Hours Or MinsSecs
    HoursMinsSecsHundredths = HoursMinsSecs Or Hundredths
    ''' <summary>
    ''' Kept clear of the part bits so it combines with any of them; LMinsSecs is &amp;H1006.
    ''' </summary>
    LeadingZeroes = &H1000
    LHundredths = LeadingZeroes Or Hundredths
    LSecs = LeadingZeroes Or Secs
    LMinsSecs = LeadingZeroes Or MinsSecs
End Enum
