''' <summary>
''' Holds the kernel32 CreateFile declaration and the access, sharing, creation and flag constants
''' passed to it. CreateFile hands back a SafeFileHandle, which reports IsInvalid when the open
''' fails.
''' </summary>
Public Module SafeNativeMethods
    Public Const FILE_SHARE_READ As UInteger = 1
    Public Const FILE_SHARE_WRITE As UInteger = 2
    Public Const OPEN_EXISTING As UInteger = 3
    Public Const GENERIC_READ As UInteger = &H80000000UI
    Public Const GENERIC_WRITE As UInteger = &H40000000
    Public Const FILE_FLAG_OVERLAPPED As UInteger = &H40000000

    Public Declare Auto Function CreateFile Lib "kernel32.dll" (lpFileName As String, dwDesiredAccess As UInteger, dwShareMode As UInteger, lpSecurityAttributes As IntPtr, dwCreationDisposition As UInteger, dwFlagsAndAttributes As UInteger, hTemplateFile As IntPtr) As SafeFileHandle
End Module
