Public Enum enGetWindowLongFlags
    GWL_STYLE = -16
End Enum

''' <summary>
''' The user32 calls that reach other programs' windows.
''' </summary>
Public Module WindowsAPI
    Private Const WM_COPYDATA As Integer = &H4A

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    ''' <summary>
    ''' 0 when the window does not exist.
    ''' </summary>
    Public Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As enGetWindowLongFlags) As Integer

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As COPYDATASTRUCT) As Integer

    ''' <summary>
    ''' Sends the text in ANSI, without a terminator, as a WM_COPYDATA message.
    ''' </summary>
    Public Sub SendStringToWindow(ByVal hwnd As Integer, ByVal text As String)
        Dim bytes() As Byte = System.Text.Encoding.Default.GetBytes(text)
        Dim cds As COPYDATASTRUCT
        cds.dwData = IntPtr.Zero
        cds.cbData = bytes.Length
        cds.lpData = Marshal.AllocHGlobal(Math.Max(1, bytes.Length))
        Try
            Marshal.Copy(bytes, 0, cds.lpData, bytes.Length)
            SendMessage(hwnd, WM_COPYDATA, 0, cds)
        Finally
            Marshal.FreeHGlobal(cds.lpData)
        End Try
    End Sub
End Module
