' The settings Main reads from the INI file and Setup edits, shared by the forms and Port.
Public Module Globals

    Public Enum BufferType
        Line = 1
        Word
        Character
    End Enum

    Public objINIFile As New INIFile(Application.StartupPath & "\IxteDex.ini")
    Public strLog As String = Application.StartupPath & "\Logs\IxteDex.log"

    Public strIPAddress As String
    Public intIPPort As Integer
    Public strSerialPort As String
    Public intBaudRate As Integer
    Public intDataBits As Integer
    Public intStopBits As Integer
    Public intParity As Integer
    Public intHandshake As Integer
    Public intWriteTimeout As Integer
    Public blnRTSEnabled As Boolean
    Public blnDTREnabled As Boolean
    Public blnLocalEcho As Boolean
    Public blnWordWrap As Boolean
    Public blnUseTCP As Boolean
    Public enmBufferType As BufferType

End Module
