' Custom entry point that starts only if the x86 NDI DLL sits beside the executable and NDI
' initializes. Otherwise it shows a message and returns without a window. Command-line pairs go
' into NdiMonClass.ArgDic before Run, so the startup window can read them. InitializeComponent
' sets the NdiMon.xaml start page and may force en-US culture, and OnStartup routes unhandled
' dispatcher exceptions to a message and shutdown.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading

Public Class Application
    Inherits System.Windows.Application

    <STAThread()> Public Shared Sub Main()
        If Not IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\Processing.NDI.Lib.x86.dll") Then
            MessageBox.Show("Application must exit!" & vbCrLf & "File not found: Processing.NDI.Lib.x86.dll", "Error", MessageBoxButton.OK)
            Exit Sub
        End If

        If Not NDI.Common.NDIlib_initialize() Then
            MsgBox("Application must exit!" & vbCrLf & "Insufficient computer performance to run NDI.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Dim app = New Application()
        app.InitializeComponent()
        Dim args As String() = Environment.GetCommandLineArgs()
        ' args(0) is the executable path, so pairs start at index 1; with args exe -a 1 -b, only
        ' -a maps to 1 and the unpaired -b is ignored.
        For i = 1 To args.Length - 2 Step 2
            NdiMonClass.ArgDic(args(i)) = args(i + 1)
        Next
        app.Run()
    End Sub

    Public Overloads Sub InitializeComponent()
        StartupUri = New System.Uri("NdiMon.xaml", System.UriKind.Relative)
        SetCurrentCulture()
    End Sub

    Private Shared Sub SetCurrentCulture()
        Dim nfi = System.Globalization.CultureInfo.CurrentCulture.NumberFormat
        If nfi.NumberDecimalSeparator <> "." OrElse nfi.NumberGroupSeparator <> "," Then
            Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("en-US")
            Thread.CurrentThread.CurrentUICulture = Globalization.CultureInfo.GetCultureInfo("en-US")
        End If
    End Sub

    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        AddHandler Application.Current.DispatcherUnhandledException, AddressOf App_UnhandledException
        MyBase.OnStartup(e)
    End Sub

    Private Sub App_UnhandledException(ByVal sender As Object, ByVal e As DispatcherUnhandledExceptionEventArgs)
        MessageBox.Show("Application must exit!" & vbCrLf & "Error message:" & vbCrLf & e.Exception.Message, "Error", MessageBoxButton.OK)
        Shutdown(-1)
        ' Marking the exception handled keeps the dispatcher from raising it further, while
        ' Shutdown(-1) still ends the application with exit code -1.
        e.Handled = True
    End Sub

End Class
