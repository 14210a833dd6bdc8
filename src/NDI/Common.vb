' Wraps the NDI runtime's initialize, destroy and CPU-support functions by declaring each native
' entry point twice, once per x86 and x64 library, and choosing between them by pointer size at
' call time. Also converts strings to and from null-terminated UTF-8 in unmanaged memory for
' native calls. The class has only shared members and a private constructor, so it is never
' instantiated.
Imports System.Runtime.InteropServices
Imports System.Security

Namespace NDI
''' <summary>
''' SuppressUnmanagedCodeSecurity skips the runtime's per-call security stack walk for these native
''' calls.
''' </summary>
<SuppressUnmanagedCodeSecurity()> Public NotInheritable Class Common
    <DllImportAttribute("Processing.NDI.Lib.x86.dll", EntryPoint:="NDIlib_initialize", ExactSpelling:=True, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function NDIlib_initialize_x86() As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImportAttribute("Processing.NDI.Lib.x64.dll", EntryPoint:="NDIlib_initialize", ExactSpelling:=True, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function NDIlib_initialize_x64() As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImportAttribute("Processing.NDI.Lib.x86.dll", EntryPoint:="NDIlib_destroy", ExactSpelling:=True, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub NDIlib_destroy_x86()
    End Sub

    <DllImportAttribute("Processing.NDI.Lib.x64.dll", EntryPoint:="NDIlib_destroy", ExactSpelling:=True, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub NDIlib_destroy_x64()
    End Sub

    <DllImportAttribute("Processing.NDI.Lib.x86.dll", EntryPoint:="NDIlib_is_supported_CPU", ExactSpelling:=True, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function NDIlib_is_supported_CPU_x86() As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImportAttribute("Processing.NDI.Lib.x64.dll", EntryPoint:="NDIlib_is_supported_CPU", ExactSpelling:=True, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function NDIlib_is_supported_CPU_x64() As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    Private Sub New()
    End Sub


    ''' <summary>
    ''' Each starts at Long.MaxValue and is a writable shared field.
    ''' </summary>
    Public Shared NDIlib_send_timecode_synthesize As Long = Long.MaxValue
    Public Shared send_timecode_synthesize As Long = Long.MaxValue
    Public Shared recv_timestamp_undefined As Long = Long.MaxValue

    Public Shared Function NDIlib_initialize() As Boolean
        ' IntPtr.Size is 8 in a 64-bit process; native DLLs are bound on first call, so only the
        ' library matching the process bitness is loaded.
        If IntPtr.Size = 8 Then
            Return NDIlib_initialize_x64()
        Else
            Return NDIlib_initialize_x86()
        End If
    End Function

    Public Shared Sub NDIlib_destroy()
        If IntPtr.Size = 8 Then
            NDIlib_destroy_x64()
        Else
            NDIlib_destroy_x86()
        End If
    End Sub

    Public Shared Function NDIlib_is_supported_CPU() As Boolean
        If IntPtr.Size = 8 Then
            Return NDIlib_is_supported_CPU_x64()
        Else
            Return NDIlib_is_supported_CPU_x86()
        End If
    End Function

    Public Shared Function StringToUtf8(managedString As String) As IntPtr
        Dim len As Integer = System.Text.Encoding.UTF8.GetByteCount(managedString)
        ' New Byte(len) has len + 1 elements, leaving a zero terminator at the end: "é" encodes to
        ' 2 bytes, so 3 bytes are allocated.
        Dim buffer As Byte() = New Byte(len) {}
        System.Text.Encoding.UTF8.GetBytes(managedString, 0, managedString.Length, buffer, 0)
        ' The caller owns this block and must release it with Marshal.FreeHGlobal.
        Dim nativeUtf8 As IntPtr = Marshal.AllocHGlobal(buffer.Length)
        Marshal.Copy(buffer, 0, nativeUtf8, buffer.Length)
        Return nativeUtf8
    End Function

    Public Shared Function StringToUtf8(managedString As String, ByRef utf8Length As Integer) As IntPtr
        ' utf8Length reports the byte count without the terminator, while the allocated block is
        ' one byte longer.
        utf8Length = System.Text.Encoding.UTF8.GetByteCount(managedString)
        Dim buffer As Byte() = New Byte(utf8Length) {}
        System.Text.Encoding.UTF8.GetBytes(managedString, 0, managedString.Length, buffer, 0)
        Dim nativeUtf8 As IntPtr = Marshal.AllocHGlobal(buffer.Length)
        Marshal.Copy(buffer, 0, nativeUtf8, buffer.Length)
        Return nativeUtf8
    End Function

    Public Shared Function Utf8ToString(nativeUtf8 As IntPtr, Optional length? As UInteger = Nothing) As String
        Dim len As UInteger = 0
        If length.HasValue Then
            len = length.Value
        Else
            ' Without a length, scans forward to the first zero byte; the terminator is not
            ' counted.
            While Marshal.ReadByte(nativeUtf8, CInt(len)) <> 0
                len = len + 1
            End While
        End If

        ' New Byte(len - 1) has exactly len elements; a length of zero yields an empty array and
        ' so an empty string.
        Dim buffer As Byte() = New Byte(len - 1) {}
        Marshal.Copy(nativeUtf8, buffer, 0, buffer.Length)
        Return System.Text.Encoding.UTF8.GetString(buffer)
    End Function

End Class
End Namespace
