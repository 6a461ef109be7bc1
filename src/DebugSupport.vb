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

''' <summary>
''' The debug log. Nothing is written until InitDebug enables it; the poll thread writes too, so
''' each line is written under a lock.
''' </summary>
Public Module ___PSDebug
    Private _LogFile As String = ""
    Private _Level As DebugMode = DebugMode.Off
    Private _Indent As Integer = 0
    Private ReadOnly _Lock As New Object

    ''' <summary>
    ''' "" names the default log file, AlriFen.log in the temporary folder.
    ''' </summary>
    Public Sub InitDebug(ByVal LogFile As String, ByVal Enabled As Boolean)
        If LogFile = "" Then LogFile = IO.Path.Combine(IO.Path.GetTempPath(), "AlriFen.log")
        _LogFile = LogFile
        _Level = If(Enabled, DebugMode.Maximum, DebugMode.Off)
        _Indent = 0
    End Sub

    Public Sub Append(ByVal Text As String, Optional ByVal Mode As DebugMode = DebugMode.Normal, Optional ByVal Indent As DebugIndent = DebugIndent.None)
        SyncLock _Lock
            If Indent = DebugIndent.Outdent Then _Indent = Math.Max(0, _Indent - 1)
            If Indent = DebugIndent.ResetIndent Then _Indent = 0
            If _Level <> DebugMode.Off AndAlso Mode <= _Level Then
                IO.File.AppendAllText(_LogFile, Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & New String(" "c, _Indent * 2) & Text & Environment.NewLine)
            End If
            If Indent = DebugIndent.Indent Then _Indent += 1
        End SyncLock
    End Sub

    Public Sub EnterMethod(Optional ByVal Text As String = "", <Runtime.CompilerServices.CallerMemberName()> Optional ByVal Method As String = "")
        Append("Start " & Method & " " & Text, DebugMode.Normal, DebugIndent.Indent)
    End Sub

    Public Sub ExitMethod(Optional ByVal Text As String = "", <Runtime.CompilerServices.CallerMemberName()> Optional ByVal Method As String = "")
        Append("Finish " & Method & " " & Text, DebugMode.Normal, DebugIndent.Outdent)
    End Sub
End Module
