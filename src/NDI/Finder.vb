Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Threading

Namespace NDI
''' <summary>
''' Finds the NDI sources on the network and keeps Sources in step with them, so the control
''' window's list, bound to Sources, follows sources as they come and go. A background thread waits
''' on the library; a source that stays keeps its object, so a selection on it survives.
''' </summary>
<SuppressUnmanagedCodeSecurity()> Public Class Finder
    Implements IDisposable

    <DllImportAttribute("Processing.NDI.Lib.x86.dll", EntryPoint:="NDIlib_find_create_v2", ExactSpelling:=True, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function NDIlib_find_create_v2_x86(ByRef p_create_settings As find_create_t) As IntPtr
    End Function

    <DllImportAttribute("Processing.NDI.Lib.x64.dll", EntryPoint:="NDIlib_find_create_v2", ExactSpelling:=True, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function NDIlib_find_create_v2_x64(ByRef p_create_settings As find_create_t) As IntPtr
    End Function

    <DllImportAttribute("Processing.NDI.Lib.x86.dll", EntryPoint:="NDIlib_find_wait_for_sources", ExactSpelling:=True, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function NDIlib_find_wait_for_sources_x86(p_instance As IntPtr, timeout_in_ms As UInteger) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImportAttribute("Processing.NDI.Lib.x64.dll", EntryPoint:="NDIlib_find_wait_for_sources", ExactSpelling:=True, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function NDIlib_find_wait_for_sources_x64(p_instance As IntPtr, timeout_in_ms As UInteger) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImportAttribute("Processing.NDI.Lib.x86.dll", EntryPoint:="NDIlib_find_get_current_sources", ExactSpelling:=True, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function NDIlib_find_get_current_sources_x86(p_instance As IntPtr, ByRef p_no_sources As UInteger) As IntPtr
    End Function

    <DllImportAttribute("Processing.NDI.Lib.x64.dll", EntryPoint:="NDIlib_find_get_current_sources", ExactSpelling:=True, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function NDIlib_find_get_current_sources_x64(p_instance As IntPtr, ByRef p_no_sources As UInteger) As IntPtr
    End Function

    <DllImportAttribute("Processing.NDI.Lib.x86.dll", EntryPoint:="NDIlib_find_destroy", ExactSpelling:=True, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub NDIlib_find_destroy_x86(p_instance As IntPtr)
    End Sub

    <DllImportAttribute("Processing.NDI.Lib.x64.dll", EntryPoint:="NDIlib_find_destroy", ExactSpelling:=True, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub NDIlib_find_destroy_x64(p_instance As IntPtr)
    End Sub

    Private findInstance As IntPtr
    Private findThread As Thread
    Private isStopping As Boolean = False
    ''' <summary>
    ''' WPF accepts changes to a bound collection only on its own thread, so the changes are posted
    ''' to the context of the thread that made the Finder; without one they are made directly.
    ''' </summary>
    Private ReadOnly ownerContext As SynchronizationContext

    Public ReadOnly Property Sources As New ObservableCollection(Of Source)

    ''' <summary>
    ''' Nothing for groups or extraIps leaves them to the library's defaults.
    ''' </summary>
    Public Sub New(showLocalSources As Boolean, groups As String, extraIps As String)
        ownerContext = SynchronizationContext.Current
        Dim settings As New find_create_t With {.show_local_sources = showLocalSources,
            .p_groups = If(groups Is Nothing, IntPtr.Zero, Common.StringToUtf8(groups)),
            .p_extra_ips = If(extraIps Is Nothing, IntPtr.Zero, Common.StringToUtf8(extraIps))}
        If IntPtr.Size = 8 Then
            findInstance = NDIlib_find_create_v2_x64(settings)
        Else
            findInstance = NDIlib_find_create_v2_x86(settings)
        End If
        ' The library copies the texts, and freeing IntPtr.Zero does nothing.
        Marshal.FreeHGlobal(settings.p_groups)
        Marshal.FreeHGlobal(settings.p_extra_ips)

        findThread = New Thread(AddressOf FindLoop) With {.IsBackground = True, .Name = "NdiFindThread"}
        findThread.Start()
    End Sub

    ''' <summary>
    ''' Each wait lasts at most 500 ms, so Dispose ends the thread within that time.
    ''' </summary>
    Private Sub FindLoop()
        Do While Not isStopping
            Dim hasChanged As Boolean
            If IntPtr.Size = 8 Then
                hasChanged = NDIlib_find_wait_for_sources_x64(findInstance, 500)
            Else
                hasChanged = NDIlib_find_wait_for_sources_x86(findInstance, 500)
            End If
            If hasChanged Then
                Dim sourceCount As UInteger = 0
                Dim sourceArray As IntPtr
                If IntPtr.Size = 8 Then
                    sourceArray = NDIlib_find_get_current_sources_x64(findInstance, sourceCount)
                Else
                    sourceArray = NDIlib_find_get_current_sources_x86(findInstance, sourceCount)
                End If
                ' The array stays valid only until the next call, so the names are read now.
                Dim names As New List(Of String)
                For i As Integer = 0 To CInt(sourceCount) - 1
                    Dim item As NDIlib_source_t = Marshal.PtrToStructure(Of NDIlib_source_t)(IntPtr.Add(sourceArray, i * Marshal.SizeOf(GetType(NDIlib_source_t))))
                    names.Add(Common.Utf8ToString(item.p_ndi_name))
                Next
                If ownerContext Is Nothing Then
                    UpdateSources(names)
                Else
                    ownerContext.Post(Sub(state) UpdateSources(names), Nothing)
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Removes the sources that are gone and adds the new ones at the end; the others stay as they
    ''' are.
    ''' </summary>
    Private Sub UpdateSources(names As List(Of String))
        For Each item As Source In Sources.Where(Function(s) Not names.Contains(s.Name)).ToList()
            Sources.Remove(item)
        Next
        For Each name As String In names
            If Not Sources.Any(Function(s) s.Name = name) Then Sources.Add(New Source(name))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If findThread Is Nothing Then Exit Sub
        isStopping = True
        findThread.Join()
        findThread = Nothing
        If IntPtr.Size = 8 Then
            NDIlib_find_destroy_x64(findInstance)
        Else
            NDIlib_find_destroy_x86(findInstance)
        End If
        findInstance = IntPtr.Zero
    End Sub

End Class
End Namespace
