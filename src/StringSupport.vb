Public Module StringSupport

    ''' <summary>
    ''' Returns the value of the Name pair in a list of Name=value pairs such as
    ''' "Action=AddFeed ScreenName=@alice", or "" when there is none. A name matches only at the
    ''' start of a pair. With Quoted, a value in double quotes runs to its closing quote and comes
    ''' back without the quotes.
    ''' </summary>
    Public Function GetStringSection2(ByVal Source As String, ByVal Name As String, ByVal Assign As String, ByVal CaseSensitive As Boolean, ByVal Terminator As String, ByVal Quoted As Boolean) As String
        Dim pos As Integer = 0
        Do While pos < Source.Length
            Dim assignPos As Integer = Source.IndexOf(Assign, pos)
            If assignPos < 0 Then Exit Do

            Dim key As String = Source.Substring(pos, assignPos - pos).Trim
            Dim valueStart As Integer = assignPos + Assign.Length
            Dim valueEnd As Integer
            Dim value As String
            If Quoted AndAlso valueStart < Source.Length AndAlso Source(valueStart) = ControlChars.Quote Then
                valueEnd = Source.IndexOf(ControlChars.Quote, valueStart + 1)
                If valueEnd < 0 Then valueEnd = Source.Length
                value = Source.Substring(valueStart + 1, valueEnd - valueStart - 1)
                valueEnd += 1
            Else
                valueEnd = Source.IndexOf(Terminator, valueStart)
                If valueEnd < 0 Then valueEnd = Source.Length
                value = Source.Substring(valueStart, valueEnd - valueStart)
            End If

            If String.Compare(key, Name, Not CaseSensitive) = 0 Then Return value
            pos = valueEnd + Terminator.Length
        Loop
        Return ""
    End Function
End Module
