' Runs the control window of a video monitor: it lists NDI sources, connects a separate display
' window (ndiViewer) to the chosen one, and lets the user place, size and decorate that window on
' a monitor or a custom area. Settings come from ArgDic first and the INI file beside the
' executable second. NdiMon_Loaded applies them by calling the change handlers directly with
' Nothing arguments, and NdiMon_Closing writes them back. A background thread wakes every 500 ms
' and runs on the UI thread to pick a source and show a status text. Option Compare Text makes
' every string = and <> here case-insensitive, including the language, source-name and combo-item
' checks.
Option Compare Text

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Win32

Partial Public Class NdiMonClass

    ''' <summary>
    ''' Unicode declarations bind to the W entry points of the Windows profile-string API that
    ''' ReadIniData and WriteIniData use.
    ''' </summary>
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    <DllImport("user32.dll")> Friend Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Int32
    End Function
    <DllImport("user32.dll")> Friend Shared Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Int32) As Int32
    End Function

    ''' <summary>
    ''' progressDots starts as Nothing; the refresh loop appends to it, and VB treats Nothing as an
    ''' empty string in the concatenation.
    ''' </summary>
    Private iniPath As String, ndiSourceName As String, appLanguage As String, progressDots As String
    Private ndiViewer As New NdiDisplayClass
    ''' <summary>
    ''' isNdiSourceLocked starts True, so a list selection is kept only after some path clears it
    ''' first (see NdiSourcesList_SelectionChanged). isResizeLocked makes ScreenDataRefresh return
    ''' early while several geometry values are set together. isAppLoaded stays False until
    ''' NdiMon_Loaded has read the stored settings.
    ''' </summary>
    Public isResizeLocked As Boolean = False, isDisconnected As Boolean = False, isNdiSourceLocked As Boolean = True, isAppLoaded As Boolean = False
    ''' <summary>
    ''' MonTab rows: 1 is the primary monitor, the following rows are the other monitors in
    ''' AllScreens order, and row MaxMon is the custom geometry. Row 0 is unused. Columns 0 to 3
    ''' hold width, height, left and top. ConnectingTicks counts refresh ticks spent connecting and
    ''' becomes -1 once video has appeared.
    ''' </summary>
    Public MonTab(10, 3) As Double, MaxMon As Integer, ConnectingTicks As Integer
    ''' <summary>
    ''' Opened writable so AutoRunChk_CheckedUnchecked can add or delete the startup value.
    ''' </summary>
    Private autoRunKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
    Private isClosing As Boolean = False
    Private sourceFinder As NDI.Finder = New NDI.Finder(True, Nothing, Nothing)
    Private refreshThread As System.Threading.Thread = Nothing

    ''' <summary>
    ''' Any key found here overrides the same key in the INI Settings section. The INI is read only
    ''' when TryGetValue fails, so a key present with an empty value still wins.
    ''' </summary>
    Public Shared ArgDic As New Dictionary(Of String, String)

    Public ReadOnly Property FindInstance As NDI.Finder
        Get
            Return sourceFinder
        End Get
    End Property

    Public Sub New()
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Reads into a 1024-character buffer and keeps only the characters the API reports as copied.
    ''' A missing file, section or key returns the empty default, so the count is 0 and the result
    ''' is "". Longer values come back truncated to the buffer.
    ''' </summary>
    Public Function ReadIniData(ByVal FileName As String, ByVal Section As String, ByVal Key As String) As String
        Dim RetVal As String, nCopied As Integer, sBuffer As String = Space$(1024)

        nCopied = GetPrivateProfileString(Section, Key, "", sBuffer, sBuffer.Length, FileName)
        If nCopied > 0 Then
            RetVal = sBuffer.Substring(0, nCopied)
        Else
            RetVal = ""
        End If
        Return RetVal
    End Function
    ''' <summary>
    ''' When the file is missing, it is first created empty with UTF-16 encoding. The profile API
    ''' keeps writing Unicode to a file that already starts as Unicode, so the values written later
    ''' stay Unicode.
    ''' </summary>
    Public Sub WriteIniData(ByVal FileName As String, ByVal Section As String, ByVal Key As String, ByVal Value As String)
        If System.IO.File.Exists(FileName) = False Then
            Dim objWriter As New System.IO.StreamWriter(FileName, False, System.Text.Encoding.Unicode)
            objWriter.Close()
        End If
        WritePrivateProfileString(Section, Key, Value, FileName)
    End Sub
    ''' <summary>
    ''' Forces a new measure pass after each minimize, maximize or restore, once the base class has
    ''' updated the state.
    ''' </summary>
    Protected Overrides Sub OnStateChanged(ByVal e As EventArgs)
        MyBase.OnStateChanged(e)
        Me.InvalidateMeasure()
    End Sub

    ''' <summary>
    ''' Builds the INI path and fills both combos before NdiMon_Loaded sets their selections from
    ''' stored text.
    ''' </summary>
    Private Sub NdiMonWindow_Initialized(ByVal sender As Object, ByVal e As System.EventArgs)
        '= = = = = = = = = = = = = = = = = = =
        iniPath = AppDomain.CurrentDomain.BaseDirectory & "\NdiMon.ini"

        'settings window load
        DspStretchCombo.Items.Add("None")
        DspStretchCombo.Items.Add("Fill")
        DspStretchCombo.Items.Add("Uniform")
        DspStretchCombo.Items.Add("UniformToFill")

        ' GuidelinesCombo_SelectionChanged and ScreenDataRefresh test SelectedIndex, so this order
        ' must stay: 0 none, 1 cross, 2 safe area, 3 to 5 the rectangles.
        GuidelinesCombo.Items.Add("None")
        GuidelinesCombo.Items.Add("Center Cross")
        GuidelinesCombo.Items.Add("Safe area")
        GuidelinesCombo.Items.Add("16:9 Rectangle")
        GuidelinesCombo.Items.Add("4:3 Rectangle")
        GuidelinesCombo.Items.Add("1:1 Square")
        ''===========================================================
        NdiRegBut.Visibility = Visibility.Collapsed
        ConnectingTicks = 0

    End Sub
    ''' <summary>
    ''' The order matters here: VideoInit and the viewer come first, then isAppLoaded is set, then
    ''' each handler is called directly so the loaded values take effect. The refresh thread starts
    ''' last, after ndiSourceName and appLanguage are set.
    ''' </summary>
    Private Sub NdiMon_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        '= = = = = = = = = = = = = = = = = = =
        AddHandler SystemEvents.DisplaySettingsChanged, AddressOf SystemEvents_DisplaySettingsChanged
        'retrieving args from dictionary
        If Not ArgDic.TryGetValue("Language", appLanguage) Then appLanguage = ReadIniData(iniPath, "Settings", "Language")
        ' Any value other than Romanian (in any letter case) keeps the labels defined in XAML.
        If appLanguage = "Romanian" Then
            NdiTitle.Text = "Intrarea NDI"
            DisplayTitle.Text = "Fereastra de afişare"
            NdiSourceLbl.Text = "Sursa:"
            NdiVolLbl.Text = "Volum:"
            DisconnectBut.Content = "Deconectare"
            NdiRegBut.Content = "Înregistrare Plugin NDI"
            NdiLowBandChk.Content = "Lăţime de bandă redusă"

            DspScrLbl.Text = "Ecranul:"
            DspWidthLbl.Text = "Rezoluţia pe orizontală:"
            DspHeightLbl.Text = "Rezoluţia pe verticală:"
            DspHorPosLbl.Text = "Poziţia pe orizontală:"
            DspVertPosLbl.Text = "Poziţia pe verticală:"
            DspStretchLbl.Text = "Extindere:"
            LockSizePosChk.Content = "Mărime şi poziţie blocată"
            GuidelinesLbl.Text = "Încadrare:"
            DspOnTopChk.Content = "Totdeauna deasupra"
            HideMouseChk.Content = "Cursor mouse ascuns"
            AutoRunChk.Content = "Lansare cu Windows"
        End If

        'appleft & Top load
        Dim argAppLeft As String = "", argAppTop As String = ""
        If Not ArgDic.TryGetValue("AppLeft", argAppLeft) Then argAppLeft = ReadIniData(iniPath, "Settings", "AppLeft")
        If Not ArgDic.TryGetValue("AppTop", argAppTop) Then argAppTop = ReadIniData(iniPath, "Settings", "AppTop")
        Dim appPosition As New Point(Val(argAppLeft), Val(argAppTop))
        'check appleft & top
        Dim isOnScreen As Boolean = False
        For Each s As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
            If appPosition.X + 100 > s.WorkingArea.Left And appPosition.X + 100 < s.WorkingArea.Right _
            And appPosition.Y >= s.WorkingArea.Top And appPosition.Y + 100 < s.WorkingArea.Bottom Then
                isOnScreen = True
            End If
        Next
        If isOnScreen Then
            ControlWindow.Left = appPosition.X
            ControlWindow.Top = appPosition.Y
        Else
            ControlWindow.Left = 0
            ControlWindow.Top = 0
        End If

        ' VideoInit selects a screen while isAppLoaded is still False, so that selection does not
        ' resize the viewer yet; the explicit DspScrCombo_SelectionChanged call below does it.
        VideoInit()

        ndiViewer.Show()

        'NDI source
        If Not ArgDic.TryGetValue("NdiSource", ndiSourceName) Then ndiSourceName = ReadIniData(iniPath, "Settings", "NdiSource")

        'guidelines
        Dim argDisplayGuidelines As String = ""
        If Not ArgDic.TryGetValue("DisplayGuidelines", argDisplayGuidelines) Then argDisplayGuidelines = ReadIniData(iniPath, "Settings", "DisplayGuidelines")
        ' The combo only selects an item equal to this string. A missing or unmatched value leaves
        ' index -1, which GuidelinesCombo_SelectionChanged treats as none.
        GuidelinesCombo.SelectedItem = argDisplayGuidelines

        isResizeLocked = False
        ' From here on, DspScrCombo_SelectionChanged and ScreenDataRefresh act instead of
        ' returning early.
        isAppLoaded = True

        'hide mouse
        Dim argHideMouse As String = ""
        If Not ArgDic.TryGetValue("HideMouse", argHideMouse) Then argHideMouse = ReadIniData(iniPath, "Settings", "HideMouse")
        HideMouseChk.IsChecked = Val(argHideMouse) <> 0

        'lock size & pos
        Dim argLockSizePosition As String = ""
        If Not ArgDic.TryGetValue("LockSizePosition", argLockSizePosition) Then argLockSizePosition = ReadIniData(iniPath, "Settings", "LockSizePosition")
        LockSizePosChk.IsChecked = Val(argLockSizePosition) <> 0
        ' Applies the selected screen's MonTab row to the text boxes and viewer, then updates the
        ' lock, cursor and resize controls.
        DspScrCombo_SelectionChanged(Nothing, Nothing)

        'display On top
        Dim argDisplayOnTop As String = ""
        If Not ArgDic.TryGetValue("DisplayOnTop", argDisplayOnTop) Then argDisplayOnTop = ReadIniData(iniPath, "Settings", "DisplayOnTop")
        DspOnTopChk.IsChecked = Val(argDisplayOnTop) <> 0
        NdiMon_OnTop_Management(Nothing, Nothing)

        'bandwidth
        Dim argBandWidth As String = ""
        If Not ArgDic.TryGetValue("NdiBandwidth", argBandWidth) Then argBandWidth = ReadIniData(iniPath, "Settings", "NdiBandwidth")
        NdiLowBandChk.IsChecked = Val(argBandWidth) <> 0
        ' No source is selected yet, so this takes the index -1 branch and hides the viewer until
        ' the refresh loop selects a source.
        NdiLowBandChk_Checked(Nothing, Nothing)

        'volume
        Dim argNdiVolume As String = ""
        If Not ArgDic.TryGetValue("NdiVolume", argNdiVolume) Then argNdiVolume = ReadIniData(iniPath, "Settings", "NdiVolume")
        NdiVolSld.Value = Val(argNdiVolume)
        NdiVolSld_ValueChanged(Nothing, Nothing)

        'display stretch combo
        Dim argDisplayStretch As String = ""
        If Not ArgDic.TryGetValue("DisplayStretch", argDisplayStretch) Then argDisplayStretch = ReadIniData(iniPath, "Settings", "DisplayStretch")
        DspStretchCombo.SelectedItem = argDisplayStretch
        DspStretchCombo_SelectionChanged(Nothing, Nothing)

        'system autorun checkbox and appMinimize
        GuidelinesCombo_SelectionChanged(Nothing, Nothing)
        ' The autorun flag is read only from the INI, never from ArgDic.
        AutoRunChk.IsChecked = Val(ReadIniData(iniPath, "Settings", "AppAutoRun")) <> 0
        Dim argAppMinimized As String = ""
        If Not ArgDic.TryGetValue("AppMinimized", argAppMinimized) Then argAppMinimized = ReadIniData(iniPath, "Settings", "AppMinimized")

        ' Any nonzero AppMinimized value, such as the -1 written into the Run entry, starts the
        ' control window minimized.
        If Val(argAppMinimized) <> 0 Then ControlWindow.WindowState = WindowState.Minimized
        'http://stackoverflow.com/questions/1106943/how-can-i-hide-the-form-when-it-starts-in-c

        refreshThread = New System.Threading.Thread(AddressOf SourceRefreshLoop) With {.IsBackground = True, .Name = "SourceRefreshThread"}
        refreshThread.Start()

    End Sub
    Private Sub SourceRefreshLoop()
        Do While Not isClosing
            System.Threading.Thread.Sleep(500)
            ' Invoke blocks the worker until the lambda has run on the UI thread, so ticks never
            ' queue up. The lambda is a Function and returns Nothing only to satisfy the delegate.
            Me.Dispatcher.Invoke(Function()
                                     ' Auto-selection happens only when sources exist, nothing is
                                     ' selected and the user has not pressed Disconnect. With no
                                     ' saved name, the first source is taken.
                                     If NdiSourcesList.Items.Count > 0 AndAlso NdiSourcesList.SelectedIndex = -1 AndAlso Not isDisconnected Then
                                         If ndiSourceName = "" Then
                                             NdiSourcesList.SelectedIndex = 0
                                         Else
                                             ' The match against ToString is case-insensitive.
                                             ' Unlocking first makes
                                             ' NdiSourcesList_SelectionChanged accept the
                                             ' selection instead of reverting it.
                                             For Each item As NDI.Source In NdiSourcesList.Items
                                                 If item.ToString = ndiSourceName Then
                                                     isNdiSourceLocked = False
                                                     NdiSourcesList.SelectedItem = item
                                                     Exit For
                                                 End If
                                             Next
                                         End If
                                     End If

                                     ' progressDots cycles ".", "..", "..." and then "", because
                                     ' reaching four dots resets it. The status therefore shows
                                     ' zero to three dots.
                                     progressDots &= "."
                                     If progressDots = "...." Then progressDots = ""
                                     ' Status priority: no sources shows searching; disconnected
                                     ' or no saved name shows blank; no selection shows waiting; a
                                     ' media element with zero width shows connecting; otherwise
                                     ' the source name.
                                     If NdiSourcesList.Items.Count = 0 Then
                                         If appLanguage = "Romanian" Then
                                             SourceNameLbl.Text = "căutare" & progressDots
                                         Else
                                             SourceNameLbl.Text = "searching" & progressDots
                                         End If
                                     ElseIf isDisconnected Or ndiSourceName = "" Then
                                         SourceNameLbl.Text = ""
                                     ElseIf NdiSourcesList.SelectedIndex = -1 Then
                                         If appLanguage = "Romanian" Then
                                             SourceNameLbl.Text = "aşteptare" & progressDots
                                         Else
                                             SourceNameLbl.Text = "waiting" & progressDots
                                         End If
                                     ElseIf ndiViewer.NdiMediaElement.ActualWidth = 0 Then
                                         If appLanguage = "Romanian" Then
                                             SourceNameLbl.Text = "conectare" & progressDots
                                         Else
                                             SourceNameLbl.Text = "connecting" & progressDots
                                         End If

                                         ' Counts ticks spent connecting; after 30 ticks, about 15
                                         ' seconds at 500 ms each, the plugin registration button
                                         ' appears. Once video has shown, ConnectingTicks stays -1, so
                                         ' the button does not come back for the rest of the session.
                                         If ConnectingTicks > -1 And ConnectingTicks < 30 Then ConnectingTicks += 1
                                         If ConnectingTicks = 30 Then
                                             NdiRegBut.Visibility = Visibility.Visible
                                         End If
                                     Else
                                         ' Reaching this branch means video has laid out, so the
                                         ' registration button is hidden and tick counting stops
                                         ' for good.
                                         SourceNameLbl.Text = NdiSourcesList.SelectedItem.SourceName
                                         NdiRegBut.Visibility = Visibility.Collapsed
                                         ConnectingTicks = -1
                                     End If
                                     Return Nothing
                                 End Function)
        Loop
    End Sub
    Private Sub NdiMon_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        '= = = = = = = = = = = = = = = = = = =
        isClosing = True
        ' The loop stops at its next isClosing check, after its current sleep.
        If refreshThread IsNot Nothing Then refreshThread = Nothing

        ndiViewer.Close()

        ' Numbers and Booleans are converted to text implicitly by the String parameter.
        WriteIniData(iniPath, "Settings", "AppLeft", ControlWindow.Left)
        WriteIniData(iniPath, "Settings", "AppTop", ControlWindow.Top)
        WriteIniData(iniPath, "Settings", "DisplayScreen", DspScrCombo.SelectedItem)
        ' Row MaxMon is the custom geometry, so the custom values are saved whichever screen is
        ' selected.
        WriteIniData(iniPath, "Settings", "DisplayWidth", MonTab(MaxMon, 0))
        WriteIniData(iniPath, "Settings", "DisplayHeight", MonTab(MaxMon, 1))
        WriteIniData(iniPath, "Settings", "DisplayLeft", MonTab(MaxMon, 2))
        WriteIniData(iniPath, "Settings", "DisplayTop", MonTab(MaxMon, 3))
        If NdiSourcesList.SelectedIndex = -1 Then
            WriteIniData(iniPath, "Settings", "NdiSource", "")
        Else
            WriteIniData(iniPath, "Settings", "NdiSource", NdiSourcesList.SelectedItem.ToString)
        End If

        WriteIniData(iniPath, "Settings", "DisplayStretch", DspStretchCombo.SelectedItem)
        WriteIniData(iniPath, "Settings", "DisplayOnTop", Val(DspOnTopChk.IsChecked))
        WriteIniData(iniPath, "Settings", "NdiBandwidth", Val(NdiLowBandChk.IsChecked))
        WriteIniData(iniPath, "Settings", "NdiVolume", NdiVolSld.Value)
        WriteIniData(iniPath, "Settings", "AppAutoRun", Val(AutoRunChk.IsChecked))
        WriteIniData(iniPath, "Settings", "HideMouse", Val(HideMouseChk.IsChecked))
        WriteIniData(iniPath, "Settings", "LockSizePosition", Val(LockSizePosChk.IsChecked))
        WriteIniData(iniPath, "Settings", "DisplayGuidelines", GuidelinesCombo.SelectedItem)

        ' The finder is disposed only after the selected source has been saved.
        If sourceFinder IsNot Nothing Then sourceFinder.Dispose()

    End Sub
    ''' <summary>
    ''' Deselection hides the viewer, and clears the media sources only after an explicit
    ''' disconnect. A new selection is kept only when isNdiSourceLocked was cleared beforehand; the
    ''' handler then re-locks, so a later unrequested selection change is reverted to -1.
    ''' </summary>
    Private Sub NdiSourcesList_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        '= = = = = = = = = = = = = = = = = = =
        If NdiSourcesList.SelectedIndex = -1 Then
            ndiViewer.Hide()
            If isDisconnected Then
                ndiViewer.NdiMediaElement.Source = Nothing
                ndiViewer.AudioMediaElement.Source = Nothing
                DisconnectBut.IsEnabled = False
            End If
        Else
            If isNdiSourceLocked Then
                NdiSourcesList.SelectedIndex = -1
            Else
                isNdiSourceLocked = True
                ndiViewer.Show()

                isDisconnected = False
                DisconnectBut.IsEnabled = True

                ' The recorded name is stored in ndiSourceName, which the refresh loop uses to
                ' decide between blank and waiting status.
                ndiSourceName = NdiSourcesList.SelectedItem.Name


                Dim sourceUrl As String = NdiSourcesList.SelectedItem.Uri.ToString
                ' Example: a source URI u gives video u?low_quality=true with the checkbox ticked,
                ' or u alone without it.
                If NdiLowBandChk.IsChecked Then sourceUrl &= "?low_quality=true"
                Dim videoUri As Uri = Nothing
                ' If the text is not a valid absolute URI, the media element keeps its previous
                ' source.
                If Uri.TryCreate(sourceUrl, UriKind.Absolute, videoUri) Then
                    ndiViewer.NdiMediaElement.Source = videoUri
                End If

                ' Audio always uses the plain source URI with ?audio=true; the low-bandwidth
                ' option does not apply to it.
                sourceUrl = NdiSourcesList.SelectedItem.Uri.ToString & "?audio=true"
                Dim soundUri As Uri = Nothing
                If Uri.TryCreate(sourceUrl, UriKind.Absolute, soundUri) Then
                    ndiViewer.AudioMediaElement.Source = soundUri
                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' A mouse press on a list item clears the lock, so the selection it causes is accepted.
    ''' </summary>
    Private Sub SourceItem_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        isNdiSourceLocked = False
    End Sub
    ''' <summary>
    ''' The flag is set before the selection is cleared so that SelectionChanged removes the media
    ''' sources and the refresh loop does not pick a source again.
    ''' </summary>
    Private Sub DisconnectBut_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        '= = = = = = = = = = = = = = = = = = =
        isDisconnected = True
        NdiSourcesList.SelectedIndex = -1
    End Sub
    ''' <summary>
    ''' The slider value is divided by 100 to get the media element volume, for example 75 becomes
    ''' 0.75.
    ''' </summary>
    Private Sub NdiVolSld_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double))
        '= = = = = = = = = = = = = = = = = = =
        ndiViewer.AudioMediaElement.Volume = NdiVolSld.Value / 100
    End Sub
    ''' <summary>
    ''' Rebuilds DspScrCombo and MonTab from the current screens, then reloads the custom row and
    ''' the screen selection from ArgDic or the INI. Also runs whenever the display settings change.
    ''' </summary>
    Public Sub VideoInit()
        '= = = = = = = = = = = = = = = = = = =
        'getting actual number of monitors
        DspScrCombo.Items.Clear()
        MaxMon = 1

        Dim dpiScaleX As Double = 1
        Dim dpiScaleY As Double = 1
        ' Only when both the major and minor OS version numbers are this low, the scale is read
        ' from SystemParameters' non-public DpiX and Dpi properties through reflection and divided
        ' by 96. Otherwise the sizes are used unscaled.
        If Environment.OSVersion.Version.Major < 7 And Environment.OSVersion.Version.Minor < 3 Then
            Dim dpiXProperty As PropertyInfo = GetType(SystemParameters).GetProperty("DpiX", BindingFlags.NonPublic Or BindingFlags.Static)
            Dim dpiProperty As PropertyInfo = GetType(SystemParameters).GetProperty("Dpi", BindingFlags.NonPublic Or BindingFlags.Static)

            Dim dpiX As Integer = dpiXProperty.GetValue(Nothing, Nothing)
            Dim dpi As Integer = dpiProperty.GetValue(Nothing, Nothing)

            dpiScaleX = dpiX / 96
            dpiScaleY = dpi / 96
        End If

        ' The primary monitor is always row 1 at position 0,0, using PrimaryMonitorSize.
        DspScrCombo.Items.Add("Monitor 1")
        MonTab(MaxMon, 0) = System.Windows.Forms.SystemInformation.PrimaryMonitorSize.Width / dpiScaleX
        MonTab(MaxMon, 1) = System.Windows.Forms.SystemInformation.PrimaryMonitorSize.Height / dpiScaleY
        MonTab(MaxMon, 2) = 0
        MonTab(MaxMon, 3) = 0

        ' Each non-primary screen gets the next row, and its combo item number equals that row.
        ' With two screens, MaxMon ends at 2 here and becomes 3 for the custom row.
        For x As Integer = 0 To System.Windows.Forms.Screen.AllScreens.Length - 1
            If Not System.Windows.Forms.Screen.AllScreens(x).Primary Then
                MaxMon += 1
                DspScrCombo.Items.Add("Monitor " & MaxMon)
                MonTab(MaxMon, 0) = System.Windows.Forms.Screen.AllScreens(x).Bounds.Width / dpiScaleX
                MonTab(MaxMon, 1) = System.Windows.Forms.Screen.AllScreens(x).Bounds.Height / dpiScaleY
                MonTab(MaxMon, 2) = System.Windows.Forms.Screen.AllScreens(x).Bounds.Left / dpiScaleX
                MonTab(MaxMon, 3) = System.Windows.Forms.Screen.AllScreens(x).Bounds.Top / dpiScaleY
            End If
        Next
        ' The custom row is always the last one, so combo index i maps to MonTab row i+1 for every
        ' item.
        MaxMon += 1
        DspScrCombo.Items.Add("Custom...")

        'loading custom display geometry
        Dim argDisplayWidth As String = ""
        If Not ArgDic.TryGetValue("DisplayWidth", argDisplayWidth) Then argDisplayWidth = ReadIniData(iniPath, "Settings", "DisplayWidth")
        MonTab(MaxMon, 0) = Val(argDisplayWidth)
        Dim argDisplayHeight As String = ""
        If Not ArgDic.TryGetValue("DisplayHeight", argDisplayHeight) Then argDisplayHeight = ReadIniData(iniPath, "Settings", "DisplayHeight")
        MonTab(MaxMon, 1) = Val(argDisplayHeight)
        Dim argDisplayLeft As String = ""
        If Not ArgDic.TryGetValue("DisplayLeft", argDisplayLeft) Then argDisplayLeft = ReadIniData(iniPath, "Settings", "DisplayLeft")
        MonTab(MaxMon, 2) = Val(argDisplayLeft)
        Dim argDisplayTop As String = ""
        If Not ArgDic.TryGetValue("DisplayTop", argDisplayTop) Then argDisplayTop = ReadIniData(iniPath, "Settings", "DisplayTop")
        MonTab(MaxMon, 3) = Val(argDisplayTop)

        'display selection
        Dim argDisplayScreen As String = ""
        If Not ArgDic.TryGetValue("DisplayScreen", argDisplayScreen) Then argDisplayScreen = ReadIniData(iniPath, "Settings", "DisplayScreen")
        ' A saved screen name that no longer exists, or an empty one, leaves index -1 and falls
        ' back to the custom geometry.
        DspScrCombo.SelectedItem = argDisplayScreen
        If DspScrCombo.SelectedIndex = -1 Then DspScrCombo.SelectedItem = "Custom..."

    End Sub
    Private Sub DspScrCombo_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        '= = = = = = = = = = = = = = = = = = =
        If isAppLoaded Then
            ' Locking keeps any ScreenDataRefresh call that arrives while the four boxes are being
            ' filled from running with a mix of old and new values.
            isResizeLocked = True
            ' Example: with two monitors, selecting Custom... (index 2) reads row 3, which is
            ' MaxMon.
            DspWidthBox.Text = MonTab(DspScrCombo.SelectedIndex + 1, 0)
            DspHeightBox.Text = MonTab(DspScrCombo.SelectedIndex + 1, 1)
            DspHorPosBox.Text = MonTab(DspScrCombo.SelectedIndex + 1, 2)
            DspVertPosBox.Text = MonTab(DspScrCombo.SelectedIndex + 1, 3)
            isResizeLocked = False
            ScreenDataRefresh()

            Lib_LockSizePosChk_ManagingControls(Nothing, Nothing)
            Lib_HideMouse_ManagingControls(Nothing, Nothing)
            ndiViewer.DisplayWindow_SourceInitialized(ndiViewer, Nothing)

        End If
    End Sub
    ''' <summary>
    ''' Clamps the typed size, applies size and position to the viewer, stores them in the custom
    ''' row when Custom... is selected, and rescales the guideline strokes to the new window size.
    ''' </summary>
    Public Sub ScreenDataRefresh()
        '= = = = = = = = = = = = = = = = = = =
        If Not isAppLoaded Or isResizeLocked Then Exit Sub

        Dim newWidth As Integer = Val(DspWidthBox.Text)
        Dim newHeight As Integer = Val(DspHeightBox.Text)

        ' Example: a width of 50 becomes 178 but the box still shows 50. A width of 6000 becomes
        ' 5000 and the box is rewritten to show 5000.
        If newWidth < 178 Then newWidth = 178
        If newHeight < 100 Then newHeight = 100

        If newWidth > 5000 Then
            DspWidthBox.Text = "5000"
            newWidth = 5000
        End If

        If newHeight > 3000 Then
            DspHeightBox.Text = "3000"
            newHeight = 3000
        End If

        'setting display window size and geometry (with uniform stretch the window follows the video size)
        isResizeLocked = True
        ndiViewer.Width = newWidth
        ndiViewer.Height = newHeight

        ' With Uniform stretch on a custom area and video already laid out, the window is shrunk
        ' to the media element's actual size so no letterbox border remains.
        If DspStretchCombo.SelectedItem = "Uniform" And ndiViewer.NdiMediaElement.ActualWidth > 0 And DspScrCombo.SelectedItem = "Custom..." Then
            ndiViewer.NdiMediaElement.UpdateLayout()
            ndiViewer.Width = ndiViewer.NdiMediaElement.ActualWidth
            ndiViewer.Height = ndiViewer.NdiMediaElement.ActualHeight
        End If

        ndiViewer.Left = Val(DspHorPosBox.Text)
        ndiViewer.Top = Val(DspVertPosBox.Text)

        isResizeLocked = False

        'custom geometry
        If DspScrCombo.SelectedValue = "Custom..." Then
            MonTab(MaxMon, 0) = newWidth
            MonTab(MaxMon, 1) = newHeight
            MonTab(MaxMon, 2) = ndiViewer.Left
            MonTab(MaxMon, 3) = ndiViewer.Top
        End If


        ' Stroke thickness is 100 divided by the window dimension, for example 0.2 for a
        ' 500-pixel-high window. For the safe area with a 1920x1080 window, the aspect ratio is
        ' about 1.778, so the left margin is about 21.7 and the rectangle width about 177.8.
        If GuidelinesCombo.SelectedIndex > 0 Then
            ndiViewer.DisplayRect.StrokeThickness = 100 / ndiViewer.DisplayWindow.ActualHeight
            ndiViewer.DisplayLineX.StrokeThickness = ndiViewer.DisplayRect.StrokeThickness
            ndiViewer.DisplayLineY.StrokeThickness = 100 / ndiViewer.DisplayWindow.ActualWidth
            Dim rectMargin As Thickness = ndiViewer.DisplayRect.Margin
            Dim aspectRatio As Single = ndiViewer.DisplayWindow.ActualWidth / ndiViewer.DisplayWindow.ActualHeight

            If GuidelinesCombo.SelectedIndex = 2 Then
                rectMargin.Top = 12.2
                rectMargin.Left = 12.2 * aspectRatio
                ndiViewer.DisplayRect.Width = 100 * aspectRatio
            Else
                rectMargin.Top = 0
                rectMargin.Left = 0
            End If
            rectMargin.Bottom = rectMargin.Top
            rectMargin.Right = rectMargin.Left
            ndiViewer.DisplayRect.Margin = rectMargin
        End If
    End Sub
    Public Sub SystemEvents_DisplaySettingsChanged(ByVal Sender As Object, ByVal e As EventArgs)
        '= = = = = = = = = = = = = = = = = = =
        VideoInit()
    End Sub
    ''' <summary>
    ''' Each stretch mode is matched by its item text. Modes other than Uniform reset the viewer to
    ''' the box sizes, without the clamping that ScreenDataRefresh applies.
    ''' </summary>
    Private Sub DspStretchCombo_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        '= = = = = = = = = = = = = = = = = = =
        If DspStretchCombo.SelectedItem = "None" Then ndiViewer.NdiMediaElement.Stretch = Stretch.None
        If DspStretchCombo.SelectedItem = "Fill" Then ndiViewer.NdiMediaElement.Stretch = Stretch.Fill
        If DspStretchCombo.SelectedItem = "UniformToFill" Then ndiViewer.NdiMediaElement.Stretch = Stretch.UniformToFill

        If DspStretchCombo.SelectedItem = "Uniform" Then
            ndiViewer.NdiMediaElement.Stretch = Stretch.Uniform
            ' Same snap-to-video rule as in ScreenDataRefresh; before any video has laid out,
            ' ActualWidth is 0 and the size is left unchanged.
            If isAppLoaded And ndiViewer.NdiMediaElement.ActualWidth > 0 And DspScrCombo.SelectedItem = "Custom..." Then
                ndiViewer.NdiMediaElement.UpdateLayout()
                ndiViewer.Width = ndiViewer.NdiMediaElement.ActualWidth
                ndiViewer.Height = ndiViewer.NdiMediaElement.ActualHeight
            End If
        Else
            ndiViewer.Width = Val(DspWidthBox.Text)
            ndiViewer.Height = Val(DspHeightBox.Text)
        End If

    End Sub
    Private Sub NdiMon_OnTop_Management(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        '= = = = = = = = = = = = = = = = = = =
        If DspOnTopChk.IsChecked Then
            ndiViewer.Topmost = True
        Else
            ndiViewer.Topmost = False
        End If
        ' Focusing the viewer after changing Topmost puts the new z-order into effect while the
        ' window is active.
        ndiViewer.Focus()
    End Sub
    Private Sub NdiLowBandChk_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        '= = = = = = = = = = = = = = = = = = =
        isNdiSourceLocked = False
        NdiSourcesList_SelectionChanged(Nothing, Nothing)
    End Sub
    Private Sub NdiMon_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs)
        '= = = = = = = = = = = = = = = = = = =
        ndiViewer.Focus()
        ' The control window is focused last so it keeps the keyboard focus after the viewer has
        ' been brought forward.
        ControlWindow.Focus()
    End Sub
    Private Sub AutoRunChk_CheckedUnchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        '= = = = = = = = = = = = = = = = = = =
        If AutoRunChk.IsChecked Then
            ' The Run value holds the quoted executable path followed by the AppMinimized -1 pair
            ' that NdiMon_Loaded looks up.
            autoRunKey.SetValue("NDI Video Monitor", """" & Assembly.GetExecutingAssembly().Location & """ AppMinimized -1")
        Else
            ' False suppresses the error when the value does not exist.
            autoRunKey.DeleteValue("NDI Video Monitor", False)
        End If
    End Sub
    ''' <summary>
    ''' A hidden cursor takes priority. Otherwise a movable custom window shows the move cursor and
    ''' every other case shows the arrow.
    ''' </summary>
    Private Sub Lib_HideMouse_ManagingControls(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        '= = = = = = = = = = = = = = = = = = =
        If HideMouseChk.IsChecked Then
            ndiViewer.Cursor = Cursors.None
        Else
            If DspScrCombo.SelectedItem = "Custom..." And Not LockSizePosChk.IsChecked Then
                ndiViewer.Cursor = Cursors.SizeAll
            Else
                ndiViewer.Cursor = Cursors.Arrow

            End If
        End If
        ' Only a real UI event (non-Nothing sender) calls the partner routine, which is passed
        ' Nothing, so the two routines never call each other more than once.
        If sender IsNot Nothing Then Lib_LockSizePosChk_ManagingControls(Nothing, Nothing)

    End Sub

    Private Sub NdiUrlLbl_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        '= = = = = = = = = = = = = = = = = = =
        NdiUrlLbl.TextDecorations = TextDecorations.Underline
    End Sub
    Private Sub NdiUrlLbl_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        '= = = = = = = = = = = = = = = = = = =
        NdiUrlLbl.TextDecorations = Nothing
    End Sub
    Private Sub NDIUrlLbl_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        '= = = = = = = = = = = = = = = = = = =
        Try
            ' Any failure to open the page is ignored.
            Process.Start(New ProcessStartInfo("http://NDI.NewTek.com/"))
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Disconnects, asks for elevation to register the source filter DLL from the application
    ''' folder silently, then reconnects to the first source if any exist.
    ''' </summary>
    Private Sub NdiRegBut_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        '= = = = = = = = = = = = = = = = = = =
        DisconnectBut_Click(Nothing, Nothing)
        Dim regProc As Process = Nothing
        Dim startInfo As New ProcessStartInfo
        startInfo.FileName = "regsvr32.exe"

        startInfo.Arguments = "/s """ & AppDomain.CurrentDomain.BaseDirectory & "\Filters.NdiSourceFilter.x86.dll"""
        startInfo.WindowStyle = ProcessWindowStyle.Hidden
        startInfo.UseShellExecute = True
        ' The runas verb needs UseShellExecute True. A declined elevation prompt raises an
        ' exception, which is shown in the message box.
        startInfo.Verb = "runas"

        Try
            regProc = Process.Start(startInfo)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        Finally
            ' The process is not waited for; its handle is released at once, and the finally block
            ' reconnects whether or not registration has finished.
            If Not regProc Is Nothing Then regProc.Dispose()
            If NdiSourcesList.Items.Count > 0 Then
                isDisconnected = False
                isNdiSourceLocked = False
                ' Both flags are cleared so that SelectionChanged accepts this selection and the
                ' refresh loop treats the source as chosen.
                NdiSourcesList.SelectedIndex = 0
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Editing is disabled entirely while the lock is checked. When unlocked, only the custom entry
    ''' makes the four geometry boxes editable.
    ''' </summary>
    Private Sub Lib_LockSizePosChk_ManagingControls(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        '= = = = = = = = = = = = = = = = = = =
        If LockSizePosChk.IsChecked Then
            DspScrCombo.IsEnabled = False
            DspWidthBox.IsEnabled = False
            DspHeightBox.IsEnabled = False
            DspHorPosBox.IsEnabled = False
            DspVertPosBox.IsEnabled = False
        Else
            DspScrCombo.IsEnabled = True
            If DspScrCombo.SelectedItem = "Custom..." Then
                DspWidthBox.IsEnabled = True
                DspHeightBox.IsEnabled = True
                DspHorPosBox.IsEnabled = True
                DspVertPosBox.IsEnabled = True
            Else
                DspWidthBox.IsEnabled = False
                DspHeightBox.IsEnabled = False
                DspHorPosBox.IsEnabled = False
                DspVertPosBox.IsEnabled = False
            End If
        End If
        ' The resize grip appears only for a custom area with the mouse visible and the geometry
        ' unlocked.
        If DspScrCombo.SelectedItem <> "Custom..." Or HideMouseChk.IsChecked Or LockSizePosChk.IsChecked Then
            ndiViewer.ResizeMode = ResizeMode.NoResize
        Else
            ndiViewer.ResizeMode = ResizeMode.CanResizeWithGrip
        End If
        If sender IsNot Nothing Then Lib_HideMouse_ManagingControls(Nothing, Nothing)
    End Sub
    Private Sub GuidelinesCombo_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        '= = = = = = = = = = = = = = = = = = =
        If GuidelinesCombo.SelectedIndex <= 0 Then
            ndiViewer.DisplayViewbox.Visibility = Visibility.Collapsed
            ndiViewer.DisplayRect.Visibility = Visibility.Collapsed
            ndiViewer.DisplayLineX.Visibility = Visibility.Collapsed
            ndiViewer.DisplayLineY.Visibility = Visibility.Collapsed
            Exit Sub
        End If

        ndiViewer.DisplayViewbox.Visibility = Visibility.Visible
        If GuidelinesCombo.SelectedIndex = 1 Then
            ndiViewer.DisplayRect.Visibility = Visibility.Collapsed
            ndiViewer.DisplayLineX.Visibility = Visibility.Visible
            ndiViewer.DisplayLineY.Visibility = Visibility.Visible
            ' The horizontal line reuses the rectangle's last thickness; the vertical line is
            ' sized from the window width.
            ndiViewer.DisplayLineX.StrokeThickness = ndiViewer.DisplayRect.StrokeThickness
            ndiViewer.DisplayLineY.StrokeThickness = 100 / ndiViewer.DisplayWindow.ActualWidth
        Else
            ndiViewer.DisplayRect.Visibility = Visibility.Visible
            ndiViewer.DisplayLineX.Visibility = Visibility.Collapsed
            ndiViewer.DisplayLineY.Visibility = Visibility.Collapsed
            ndiViewer.DisplayRect.StrokeThickness = 100 / ndiViewer.DisplayWindow.ActualHeight
        End If

        Dim rectMargin As Thickness = ndiViewer.DisplayRect.Margin
        Dim aspectRatio As Single = ndiViewer.DisplayWindow.ActualWidth / ndiViewer.DisplayWindow.ActualHeight

        If GuidelinesCombo.SelectedIndex = 2 Then
            rectMargin.Top = 12.2
            rectMargin.Left = 12.2 * aspectRatio
            ndiViewer.DisplayRect.Width = 100 * aspectRatio
        Else
            rectMargin.Top = 0
            rectMargin.Left = 0
        End If
        rectMargin.Bottom = rectMargin.Top
        rectMargin.Right = rectMargin.Left
        ndiViewer.DisplayRect.Margin = rectMargin

        ' Fixed-ratio shapes use Uniform stretch in the viewbox so their proportions survive any
        ' window shape. The cross and safe area use Fill so they follow the window.
        If GuidelinesCombo.SelectedIndex >= 3 Then
            ndiViewer.DisplayViewbox.Stretch = System.Windows.Media.Stretch.Uniform
            If GuidelinesCombo.SelectedIndex = 3 Then ndiViewer.DisplayRect.Width = 178
            If GuidelinesCombo.SelectedIndex = 4 Then ndiViewer.DisplayRect.Width = 133
            If GuidelinesCombo.SelectedIndex = 5 Then
                ndiViewer.DisplayRect.Width = 100
                Exit Sub
            End If
        Else
            ndiViewer.DisplayViewbox.Stretch = System.Windows.Media.Stretch.Fill
        End If

    End Sub

End Class
