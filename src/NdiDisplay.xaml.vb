Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Interop

''' <summary>
''' The output window that plays the chosen source. The control window sizes, places and styles it,
''' and drives its media elements and framing guides.
''' </summary>
Partial Public Class NdiDisplayClass

    Private Const GWL_EXSTYLE As Integer = -20, WS_EX_TOOLWINDOW As Integer = &H80, WM_EXITSIZEMOVE As Integer = &H232

    ''' <summary>
    ''' A tool window stays out of Alt+Tab as it stays out of the taskbar. The control window calls
    ''' this again, with e Nothing, after each screen change; only the real event adds the message
    ''' hook, so it is added once.
    ''' </summary>
    Public Sub DisplayWindow_SourceInitialized(ByVal sender As Object, ByVal e As EventArgs)
        '= = = = = = = = = = = = = = = = = = =
        Dim handle As IntPtr = New WindowInteropHelper(Me).Handle
        NdiMonClass.SetWindowLong(handle, GWL_EXSTYLE, NdiMonClass.GetWindowLong(handle, GWL_EXSTYLE) Or WS_EX_TOOLWINDOW)
        If e IsNot Nothing Then HwndSource.FromHwnd(handle).AddHook(AddressOf DisplayWindow_WndProc)
    End Sub
    ''' <summary>
    ''' The control window offers the resize grip only on an unlocked custom screen with the cursor
    ''' shown, and only then may the window be dragged.
    ''' </summary>
    Private Sub DisplayWindow_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        '= = = = = = = = = = = = = = = = = = =
        If ResizeMode = ResizeMode.CanResizeWithGrip Then DragMove()
    End Sub
    ''' <summary>
    ''' Windows sends WM_EXITSIZEMOVE when the user ends a drag or a grip resize, never for the
    ''' control window's own changes. The new geometry goes into the custom boxes under
    ''' isResizeLocked, then one ScreenDataRefresh keeps the custom row that closing saves.
    ''' </summary>
    Private Function DisplayWindow_WndProc(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        '= = = = = = = = = = = = = = = = = = =
        If msg = WM_EXITSIZEMOVE And ResizeMode = ResizeMode.CanResizeWithGrip Then
            Dim controlWindow As NdiMonClass = Application.Current.MainWindow
            controlWindow.isResizeLocked = True
            controlWindow.DspWidthBox.Text = Width
            controlWindow.DspHeightBox.Text = Height
            controlWindow.DspHorPosBox.Text = Left
            controlWindow.DspVertPosBox.Text = Top
            controlWindow.isResizeLocked = False
            controlWindow.ScreenDataRefresh()
        End If
        Return IntPtr.Zero
    End Function

End Class
