' Lists visible top-level windows that have a title, grouped by process and shown with icons, and
' lets the user activate or close them and save or restore their positions. UpdateTaskbarContents
' runs EnumWindows, and its callback builds a unique key for each window. That key is the ListView
' item's ImageKey, the key of FrmV_windowHandles and the first field of each layout-file line, so
' every action finds its window through it. The handle map is rebuilt on load and on each
' auto-refresh, and save and restore use only the handles from the latest rebuild. Label1 shows
' status and Timer1 blinks it; Timer2 drives a clock box and Timer3 repeats the save while
' CheckBox1 is checked.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Diagnostics
Imports System.IO

Public Class Frm_taskbar

    ' ----------------------------------------------------------------
    ' Win32 constants
    ' ----------------------------------------------------------------
    Private Const WM_GETICON As Integer = &H7F
    Private Const ICON_SMALL As Integer = 0
    Private Const ICON_BIG As Integer = 1
    ''' <summary>
    ''' The SW_ values serve two purposes: they are passed to ShowWindow, and SW_MINIMIZE,
    ''' SW_MAXIMIZE and SW_RESTORE are also written to the layout file as each window's saved state,
    ''' so changing them would misread existing files.
    ''' </summary>
    Private Const SW_RESTORE As Integer = 9
    Private Const SW_MINIMIZE As Integer = 6
    Private Const SW_MAXIMIZE As Integer = 3
    Private Const WM_CLOSE As Integer = &H10
    Private Const SWP_SHOWWINDOW As UInt32 = &H40
    ''' <summary>
    ''' Negative index passed to GetClassLongPtr to read the icon handle registered with the
    ''' window's class.
    ''' </summary>
    Private Const GCL_HICON As Integer = -14
    Private Const SWP_NOZORDER As UInt32 = &H4
    Private Const SWP_NOACTIVATE As UInt32 = &H10
    Private Const SW_SHOW As Integer = 5

    ' ----------------------------------------------------------------
    ' Win32 APIs
    ' ----------------------------------------------------------------
    <DllImport("user32.dll")>
    Private Shared Function EnumWindows(lpEnumFunc As EnumWindowsProc, lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetWindowText(hWnd As IntPtr, lpString As StringBuilder, nMaxCount As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function IsWindowVisible(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function PostMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef processId As Integer) As Integer
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetWindowRect(hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function IsIconic(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function IsZoomed(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr,
                                         X As Integer, Y As Integer, cx As Integer, cy As Integer,
                                         uFlags As UInteger) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="GetClassLong", SetLastError:=True)>
    Private Shared Function GetClassLong32(hWnd As IntPtr, nIndex As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetClassLongPtrW", SetLastError:=True)>
    Private Shared Function GetClassLongPtr64(hWnd As IntPtr, nIndex As Integer) As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function IsWindow(hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The callback must return True to keep EnumWindows going; returning False stops the
    ''' enumeration early.
    ''' </summary>
    Private Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean

    ''' <summary>
    ''' Field order matches the Win32 RECT layout, so it can be filled ByRef by GetWindowRect. Right
    ''' and Bottom are edge coordinates, not sizes, so width and height are always derived by
    ''' subtraction.
    ''' </summary>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ' ----------------------------------------------------------------
    ' Fields
    ' ----------------------------------------------------------------
    Private FrmO_imageList As New ImageList()
    ''' <summary>
    ''' Maps each window's unique key (process::title, plus " #n" for repeats) to its handle;
    ''' rebuilt from scratch on every refresh.
    ''' </summary>
    Private FrmV_windowHandles As New Dictionary(Of String, IntPtr)
    ''' <summary>
    ''' In-memory mirror of what the last save wrote to the layout file, keyed the same way.
    ''' </summary>
    Private FrmO_savedWindows As New Dictionary(Of String, WindowStateInfo)
    ''' <summary>
    ''' Layout file lives next to the executable; the same path is used for writing and reading.
    ''' </summary>
    Private FrmV_layoutFilePath As String = Path.Combine(Application.StartupPath, "layout.txt")
    ''' <summary>
    ''' Fires every 30 seconds once started in Load, rebuilding the window list.
    ''' </summary>
    Private WithEvents AutoRefreshTimer As New Timer()
    Private FrmO_contextMenu As New ContextMenuStrip()

    ''' <summary>
    ''' Counts Timer1 ticks so the status label blinks a fixed number of times before resetting.
    ''' </summary>
    Private FrmV_TimerCounterIs As Integer

    ''' <summary>
    ''' State is stored as the ShowWindow constant that describes it (minimize, maximize or
    ''' restore).
    ''' </summary>
    Private Structure WindowStateInfo
        Dim Rect As RECT
        Dim WindowState As Integer
    End Structure

    ''' <summary>
    ''' Items, handles and images are cleared before enumeration, but existing groups are kept and
    ''' reused by name in the callback. The image size is set before any image is added.
    ''' </summary>
    Private Sub UpdateTaskbarContents()
        Me.Lstview_TaskbarContents.Items.Clear()
        FrmV_windowHandles.Clear()
        FrmO_imageList.Images.Clear()
        FrmO_imageList.ImageSize = New Size(16, 16)
        Me.Lstview_TaskbarContents.SmallImageList = FrmO_imageList
        ' EnumWindows is synchronous, so every callback has finished, and the list is complete,
        ' when this returns.
        EnumWindows(AddressOf EnumWindowsCallback, IntPtr.Zero)
    End Sub


    ''' <summary>
    ''' Called once per top-level window. Windows that are hidden or have blank titles are skipped,
    ''' but True is still returned so the enumeration continues.
    ''' </summary>
    Private Function EnumWindowsCallback(hWnd As IntPtr, lParam As IntPtr) As Boolean
        If Not IsWindowVisible(hWnd) Then Return True
        Dim sb As New StringBuilder(256)
        ' Titles longer than the 256-character buffer are truncated.
        GetWindowText(hWnd, sb, sb.Capacity)
        Dim windowTitle As String = sb.ToString().Trim()
        If String.IsNullOrEmpty(windowTitle) Then Return True

        ' Get process info
        Dim processID As Integer
        GetWindowThreadProcessId(hWnd, processID)
        Dim processName As String = ""
        Try
            ' Throws if the process has exited or cannot be opened; the name then falls back to
            ' "Unknown" and the window is still listed.
            Dim proc As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessById(processID)
            processName = Path.GetFileNameWithoutExtension(proc.ProcessName)

        Catch
            processName = "Unknown"
        End Try

        ' Make ListView key unique: processName::windowTitle
        Dim key As String = $"{processName}::{windowTitle}"
        Dim baseKey As String = key
        Dim count As Integer = 1
        ' Duplicate titles within one process get a counter. For example, three
        ' "notepad::Untitled" windows become "notepad::Untitled", "notepad::Untitled #2" and
        ' "notepad::Untitled #3", in enumeration order. A restore therefore matches duplicates by
        ' position in that order, not by identity.
        While FrmV_windowHandles.ContainsKey(key)
            count += 1
            key = $"{baseKey} #{count}"
        End While

        ' Find or create group for this process
        Dim group As ListViewGroup = Nothing
        ' Groups are matched by Name; the header text and the Name are both the process name.
        For Each g As ListViewGroup In Me.Lstview_TaskbarContents.Groups
            If g.Name = processName Then
                group = g
                Exit For
            End If
        Next
        If group Is Nothing Then
            group = New ListViewGroup(processName, HorizontalAlignment.Left)
            group.Name = processName
            Me.Lstview_TaskbarContents.Groups.Add(group)
        End If

        ' Add icon
        Dim windowIcon As Icon = GetWindowIcon(hWnd)
        ' The image is stored under the same key as the item, which lets ImageKey double as the
        ' lookup key into FrmV_windowHandles.
        FrmO_imageList.Images.Add(key, windowIcon)

        ' Create ListViewItem without group name prefix in Text
        Dim item As New ListViewItem(windowTitle, key)
        item.Group = group
        Me.Lstview_TaskbarContents.Items.Add(item)
        ' Added after the item, so the ContainsKey loop above sees only windows enumerated earlier
        ' in this pass.
        FrmV_windowHandles(key) = hWnd

        Return True
    End Function

    ''' <summary>
    ''' Tries four sources in order: the window's big icon via WM_GETICON, the class icon, the icon
    ''' associated with the process executable, and finally the generic application icon.
    ''' </summary>
    Private Function GetWindowIcon(hWnd As IntPtr) As Icon
        Dim hIcon As IntPtr = SendMessage(hWnd, WM_GETICON, New IntPtr(ICON_BIG), IntPtr.Zero)
        If hIcon = IntPtr.Zero Then
            hIcon = GetClassLongPtr(hWnd, GCL_HICON)
        End If
        If hIcon <> IntPtr.Zero Then Return Icon.FromHandle(hIcon)
        Dim processID As Integer
        GetWindowThreadProcessId(hWnd, processID)
        Try
            Dim proc As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessById(processID)
            ' Reading MainModule for another process can throw, for example when access is denied
            ' or the bitness differs; the empty Catch then falls through to the system icon.
            If Not String.IsNullOrEmpty(proc.MainModule.FileName) Then
                Return Icon.ExtractAssociatedIcon(proc.MainModule.FileName)
            End If
        Catch
        End Try
        Return SystemIcons.Application
    End Function

    ''' <summary>
    ''' GetClassLongPtrW is exported only by 64-bit user32, so an 8-byte IntPtr selects it; a 32-bit
    ''' process uses GetClassLong and widens the result.
    ''' </summary>
    Private Function GetClassLongPtr(hWnd As IntPtr, nIndex As Integer) As IntPtr
        If IntPtr.Size = 8 Then
            Return GetClassLongPtr64(hWnd, nIndex)
        Else
            Return New IntPtr(GetClassLong32(hWnd, nIndex))
        End If
    End Function

    ''' <summary>
    ''' Converts the edge coordinates into x, y, width and height, then returns True if any
    ''' monitor's working area overlaps the window at all. Only a fully off-screen rect returns
    ''' False.
    ''' </summary>
    Private Function IsRectWithinMonitors(sourceRect As RECT) As Boolean
        Dim windowRect As New Rectangle(sourceRect.Left, sourceRect.Top, sourceRect.Right - sourceRect.Left, sourceRect.Bottom - sourceRect.Top)
        For Each monitor In Screen.AllScreens
            If monitor.WorkingArea.IntersectsWith(windowRect) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Picks the monitor whose working-area center is nearest the window center, shrinks the window
    ''' to fit that area, then shifts it inside. Example: area 0,0 1920x1040 and rect 2000,100 to
    ''' 2800,700 give width 800. Since 2000+800 &gt; 1920, Left becomes 1120, and the result is
    ''' 1120,100 to 1920,700.
    ''' </summary>
    Private Function AdjustRectToMonitors(sourceRect As RECT) As RECT
        Dim winWidth As Integer = sourceRect.Right - sourceRect.Left
        Dim winHeight As Integer = sourceRect.Bottom - sourceRect.Top
        Dim winCenterX As Integer = sourceRect.Left + winWidth \ 2
        Dim winCenterY As Integer = sourceRect.Top + winHeight \ 2

        ' Find the screen nearest to the window center
        Dim bestScreen As Screen = Nothing
        Dim bestDistance As Double = Double.MaxValue
        For Each monitor In Screen.AllScreens
            Dim screenCenterX As Integer = monitor.WorkingArea.Left + monitor.WorkingArea.Width \ 2
            Dim screenCenterY As Integer = monitor.WorkingArea.Top + monitor.WorkingArea.Height \ 2
            Dim dist As Double = Math.Sqrt(Math.Pow(winCenterX - screenCenterX, 2) + Math.Pow(winCenterY - screenCenterY, 2))
            If dist < bestDistance Then
                bestDistance = dist
                bestScreen = monitor
            End If
        Next
        ' Only reachable if Screen.AllScreens is empty.
        If bestScreen Is Nothing Then bestScreen = Screen.PrimaryScreen

        Dim newRect As RECT = sourceRect
        Dim area As Rectangle = bestScreen.WorkingArea

        ' If window is larger than screen, clamp size
        If winWidth > area.Width Then winWidth = area.Width
        If winHeight > area.Height Then winHeight = area.Height

        ' Clamp position so window stays fully on monitor
        If sourceRect.Left < area.Left Then
            newRect.Left = area.Left
        ElseIf sourceRect.Left + winWidth > area.Right Then
            newRect.Left = area.Right - winWidth
        End If

        If sourceRect.Top < area.Top Then
            newRect.Top = area.Top
        ElseIf sourceRect.Top + winHeight > area.Bottom Then
            newRect.Top = area.Bottom - winHeight
        End If

        newRect.Right = newRect.Left + winWidth
        newRect.Bottom = newRect.Top + winHeight

        Return newRect
    End Function

    ''' <summary>
    ''' A minimized window is restored, and a maximized one is re-shown maximized so activating it
    ''' does not un-maximize it. Any other window is simply shown, then brought to the foreground.
    ''' </summary>
    Private Sub ActivateWindow(hWnd As IntPtr)
        If IsIconic(hWnd) Then
            ShowWindow(hWnd, SW_RESTORE)
        ElseIf IsZoomed(hWnd) Then
            ShowWindow(hWnd, SW_MAXIMIZE)
        Else
            ShowWindow(hWnd, SW_SHOW)
        End If
        SetForegroundWindow(hWnd)
    End Sub

    Private Sub Lstview_TaskbarContents_DoubleClick(sender As Object, e As EventArgs) Handles Lstview_TaskbarContents.DoubleClick
        If Me.Lstview_TaskbarContents.SelectedItems.Count = 0 Then Exit Sub
        ' ImageKey holds the unique window key assigned in EnumWindowsCallback.
        Dim key As String = Me.Lstview_TaskbarContents.SelectedItems(0).ImageKey
        If FrmV_windowHandles.ContainsKey(key) Then
            ActivateWindow(FrmV_windowHandles(key))
        End If
    End Sub

    ''' <summary>
    ''' Writes one line per window from the most recent refresh as key|Left|Top|Right|Bottom|state,
    ''' replacing the whole file. Windows closed since that refresh are skipped by IsWindow. The
    ''' state is the SW_ constant read back by restore.
    ''' </summary>
    Private Sub Btn_SaveLayout_Click(sender As Object, e As EventArgs) Handles Btn_SaveLayout.Click
        Me.Label1.Text = "Processing ..."
        ' Lets the "Processing ..." text paint before the loop blocks the UI thread.
        Application.DoEvents()

        FrmO_savedWindows.Clear()

        Try
            ' Uses VB file number 1; the Catch also closes it so a failed write does not leave the
            ' number open.
            FileOpen(1, FrmV_layoutFilePath, OpenMode.Output)
            For Each kvp In FrmV_windowHandles
                Dim hWnd As IntPtr = kvp.Value
                If Not IsWindow(hWnd) Then Continue For

                Dim winRect As RECT
                If GetWindowRect(hWnd, winRect) Then
                    Dim ws As Integer
                    If IsIconic(hWnd) Then
                        ws = SW_MINIMIZE
                    ElseIf IsZoomed(hWnd) Then
                        ws = SW_MAXIMIZE
                    Else
                        ws = SW_RESTORE
                    End If

                    FrmO_savedWindows(kvp.Key) = New WindowStateInfo With {.Rect = winRect, .WindowState = ws}
                    ' The key is written unescaped and may contain "|", which is why restore takes
                    ' the numbers from the end of each line.
                    PrintLine(1, kvp.Key & "|" & winRect.Left & "|" & winRect.Top & "|" & winRect.Right & "|" & winRect.Bottom & "|" & ws)
                End If
            Next
            FileClose(1)

            FrmV_TimerCounterIs = 0
            Me.Label1.Text = "Saved Ok"
            ' Starts the status-label blink; Timer1_Tick stops it after ten ticks.
            Timer1.Enabled = True
        Catch ex As Exception
            FileClose(1)
            MessageBox.Show("Error saving layout: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Label1.Text = "Save Failed"
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the list, so keys and handles used by save, restore and the menu refresh at most
    ''' every 30 seconds.
    ''' </summary>
    Private Sub AutoRefreshTimer_Tick(sender As Object, e As EventArgs) Handles AutoRefreshTimer.Tick
        UpdateTaskbarContents()

    End Sub


    ''' <summary>
    ''' Toggles Label1 visibility on each tick. On the tenth tick it stops the timer, resets the
    ''' counter and leaves "Waiting..." showing.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        FrmV_TimerCounterIs += 1

        If Me.Label1.Visible Then
            Me.Label1.Visible = False
        Else
            Me.Label1.Visible = True
        End If

        If FrmV_TimerCounterIs >= 10 Then
            FrmV_TimerCounterIs = 0
            Timer1.Enabled = False
            Me.Label1.Text = "Waiting..."
            Me.Label1.Visible = True
        End If


    End Sub



    ''' <summary>
    ''' Reads the layout file and matches each line's key against the handles from the latest
    ''' refresh, not against live windows. Lines that are missing, invalid or malformed are
    ''' collected as issues instead of stopping the restore.
    ''' </summary>
    Private Sub Btn_RestoreLayout_Click(sender As Object, e As EventArgs) Handles Btn_RestoreLayout.Click
        If Not File.Exists(FrmV_layoutFilePath) Then
            MessageBox.Show("No saved layout file found.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Me.Label1.Text = "Processing ..."
        Application.DoEvents()

        Dim restoredCount As Integer = 0
        Dim notFoundCount As Integer = 0
        Dim issueList As New List(Of String)

        Try
            Using reader As New StreamReader(FrmV_layoutFilePath, System.Text.Encoding.Default)
                While Not reader.EndOfStream
                    Dim line As String = reader.ReadLine()
                    If String.IsNullOrWhiteSpace(line) Then Continue While

                    Dim parts() As String = line.Split("|"c)
                    ' A valid line has a key plus five numeric fields, so fewer than six parts are
                    ' skipped silently.
                    If parts.Length < 6 Then Continue While

                    ' The key may itself contain "|", so the last five fields are the numbers
                    Dim fieldStart As Integer = parts.Length - 5
                    Dim key As String = String.Join("|", parts, 0, fieldStart)
                    Try
                        Dim savedRect As New RECT()
                        ' A non-numeric field makes CInt throw; the inner Catch records it and
                        ' moves on to the next line.
                        savedRect.Left = CInt(parts(fieldStart))
                        savedRect.Top = CInt(parts(fieldStart + 1))
                        savedRect.Right = CInt(parts(fieldStart + 2))
                        savedRect.Bottom = CInt(parts(fieldStart + 3))
                        Dim savedState As Integer = CInt(parts(fieldStart + 4))

                        If FrmV_windowHandles.ContainsKey(key) Then
                            Dim hWnd As IntPtr = FrmV_windowHandles(key)
                            If IsWindow(hWnd) Then

                                ' Adjust rect if it is completely offscreen
                                If Not IsRectWithinMonitors(savedRect) Then
                                    savedRect = AdjustRectToMonitors(savedRect)

                                End If

                                ' A minimized window is only minimized, and its saved rect is not
                                ' applied. A maximized one is first restored and given the saved
                                ' normal bounds, then maximized again. That places it on the saved
                                ' monitor and makes un-maximizing return to the saved rect. Any
                                ' other state value is treated as a normal window.
                                Select Case savedState
                                    Case SW_MINIMIZE
                                        ShowWindow(hWnd, SW_MINIMIZE)
                                    Case SW_MAXIMIZE
                                        ShowWindow(hWnd, SW_RESTORE)
                                        ' SWP_NOZORDER and SWP_NOACTIVATE move and resize without
                                        ' changing stacking order or stealing focus.
                                        SetWindowPos(hWnd, IntPtr.Zero, savedRect.Left, savedRect.Top, savedRect.Right - savedRect.Left, savedRect.Bottom - savedRect.Top, SWP_NOZORDER Or SWP_NOACTIVATE)
                                        ShowWindow(hWnd, SW_MAXIMIZE)
                                    Case Else
                                        ShowWindow(hWnd, SW_RESTORE)
                                        SetWindowPos(hWnd, IntPtr.Zero, savedRect.Left, savedRect.Top, savedRect.Right - savedRect.Left, savedRect.Bottom - savedRect.Top, SWP_NOZORDER Or SWP_NOACTIVATE)
                                End Select

                                restoredCount += 1
                            Else
                                issueList.Add($"{key} (handle invalid)")
                            End If
                        Else
                            ' Not-found keys are counted and also added to issueList, so issueList
                            ' is never empty when notFoundCount is positive.
                            notFoundCount += 1
                            issueList.Add($"{key} (not found)")
                        End If
                    Catch ex As Exception
                        issueList.Add($"{key} ({ex.Message})")
                    End Try
                End While
            End Using

            ' Resets the blink counter before Timer1 is re-enabled below.
            FrmV_TimerCounterIs = 0

            ' Provide user feedback
            If restoredCount > 0 Then
                Me.Label1.Text = $"Restored {restoredCount} windows"

                ' Only show message if there were issues
                If notFoundCount > 0 OrElse issueList.Count > 0 Then
                    Dim message As String = $"Successfully restored {restoredCount} window(s).{vbCrLf}"
                    If notFoundCount > 0 Then
                        message &= $"{vbCrLf}{notFoundCount} window(s) not found (may be closed)."
                    End If
                    If issueList.Count > 0 Then
                        message &= $"{vbCrLf}{vbCrLf}Issues:{vbCrLf}"
                        ' At most ten issues are listed. With 12 issues, indices 0 to 9 are shown,
                        ' followed by "... and 2 more".
                        For i As Integer = 0 To Math.Min(issueList.Count - 1, 9)
                            message &= $"  • {issueList(i)}{vbCrLf}"
                        Next
                        If issueList.Count > 10 Then
                            message &= $"  ... and {issueList.Count - 10} more"
                        End If
                    End If
                    MessageBox.Show(message, "Layout Restore Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Else
                Me.Label1.Text = "No windows restored"
                MessageBox.Show("No matching windows found to restore. Make sure the applications are running.", "Restore Failed", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

            ' Runs only when the file was read without an outer exception; the failure path leaves
            ' Timer1 as it was.
            Timer1.Enabled = True
        Catch ex As Exception
            MessageBox.Show($"Error restoring layout: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Label1.Text = "Restore Failed"

        End Try

    End Sub

    ' Context menu actions
    Private Sub ContextMenu_Activate_Click(sender As Object, e As EventArgs)
        If Me.Lstview_TaskbarContents.SelectedItems.Count = 0 Then Exit Sub
        Dim key As String = Me.Lstview_TaskbarContents.SelectedItems(0).ImageKey
        If FrmV_windowHandles.ContainsKey(key) Then
            ActivateWindow(FrmV_windowHandles(key))
        End If
    End Sub


    Private Sub ContextMenu_Close_Click(sender As Object, e As EventArgs)
        If Me.Lstview_TaskbarContents.SelectedItems.Count = 0 Then Exit Sub

        Dim key As String = Me.Lstview_TaskbarContents.SelectedItems(0).ImageKey
        ' Falls back to the item text if there is no image key, though items built by the callback
        ' always have one.
        If String.IsNullOrEmpty(key) Then
            key = Me.Lstview_TaskbarContents.SelectedItems(0).Text
        End If

        If FrmV_windowHandles.ContainsKey(key) Then
            Dim targetHandle As IntPtr = FrmV_windowHandles(key)

            ' Avoid closing this form accidentally
            If targetHandle = Me.Handle Then
                MessageBox.Show("You cannot close Taskbar Monitor from here.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            If IsWindow(targetHandle) Then
                ' SendMessage waits until the target window has handled WM_CLOSE, so a target that
                ' prompts the user keeps this form waiting.
                SendMessage(targetHandle, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
            Else
                MessageBox.Show("Window handle is no longer valid.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
    End Sub

    ' Windows key constants for keybd_event
    Private Const KEYEVENTF_EXTENDEDKEY As UInteger = &H1
    ''' <summary>
    ''' Flag that marks a keybd_event call as a key release; without it the call is a key press.
    ''' </summary>
    Private Const KEYEVENTF_KEYUP As UInteger = &H2
    Private Const VK_LWIN As Byte = &H5B   ' Windows key
    Private Const VK_S As Byte = &H53      ' 'S' key

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Sub keybd_event(bVk As Byte, bScan As Byte, dwFlags As UInteger, dwExtraInfo As UIntPtr)
    End Sub

    ' Open Start Menu by simulating pressing the Windows key
    Private Sub ContextMenu_Start_Click(sender As Object, e As EventArgs)
        Try
            ' Key down
            keybd_event(VK_LWIN, 0, KEYEVENTF_EXTENDEDKEY, UIntPtr.Zero)
            ' Key up
            keybd_event(VK_LWIN, 0, KEYEVENTF_EXTENDEDKEY Or KEYEVENTF_KEYUP, UIntPtr.Zero)
        Catch ex As Exception
            MessageBox.Show("Unable to open Start menu." & vbCrLf & ex.Message)
        End Try
    End Sub

    ' Open Search popup by simulating pressing Windows+S
    Private Sub ContextMenu_Search_Click(sender As Object, e As EventArgs)
        Try
            ' Key down Windows key
            keybd_event(VK_LWIN, 0, KEYEVENTF_EXTENDEDKEY, UIntPtr.Zero)
            ' Key down 'S' key
            keybd_event(VK_S, 0, KEYEVENTF_EXTENDEDKEY, UIntPtr.Zero)
            ' Key up 'S' key
            keybd_event(VK_S, 0, KEYEVENTF_KEYUP, UIntPtr.Zero)
            ' Key up Windows key
            keybd_event(VK_LWIN, 0, KEYEVENTF_EXTENDEDKEY Or KEYEVENTF_KEYUP, UIntPtr.Zero)
        Catch ex As Exception
            MessageBox.Show("Unable to open Search." & vbCrLf & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Configures the list and its context menu, starts the 30-second auto-refresh, fills the list
    ''' once, then docks the form at the top-left with the primary screen's working-area height.
    ''' </summary>
    Private Sub Frm_taskbar_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Lstview_TaskbarContents.Columns.Add("Window", 350)
        Me.Lstview_TaskbarContents.View = View.Details

        Me.Lstview_TaskbarContents.SmallImageList = FrmO_imageList

        FrmO_contextMenu.Items.Clear()
        FrmO_contextMenu.Items.Add("Activate", Nothing, AddressOf ContextMenu_Activate_Click)
        FrmO_contextMenu.Items.Add("Close", Nothing, AddressOf ContextMenu_Close_Click)
        FrmO_contextMenu.Items.Add(New ToolStripSeparator())
        FrmO_contextMenu.Items.Add("Start Menu", Nothing, AddressOf ContextMenu_Start_Click)
        FrmO_contextMenu.Items.Add("Search", Nothing, AddressOf ContextMenu_Search_Click)
        Me.Lstview_TaskbarContents.ContextMenuStrip = FrmO_contextMenu

        AutoRefreshTimer.Interval = 30000
        AutoRefreshTimer.Start()

        UpdateTaskbarContents()
        Me.Height = Screen.PrimaryScreen.WorkingArea.Height
        Me.Top = 0
        Me.Left = 0
    End Sub

    Private Sub Txt_DateTime_TextChanged(sender As Object, e As EventArgs) Handles Txt_DateTime.TextChanged

    End Sub

    ''' <summary>
    ''' The day-name string starts with ".", so Split gives an empty element at index 0 and Sunday
    ''' at index 1. This matches Weekday with vbSunday, which returns 1 to 7. For example, a
    ''' Wednesday gives 4 and selects "Wednesday".
    ''' </summary>
    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        Dim strDayOfWeek As String = ".Sunday.Monday.Tuesday.Wednesday.Thursday.Friday.Saturday"
        Dim dayNames As String() = Split(strDayOfWeek, ".")
        Dim intthereDow As Integer = Weekday(Now, vbSunday)

        Dim WeekDayText As String
        WeekDayText = dayNames(intthereDow)

        ' The box ends up with three lines: time of day, the date as yyyy-MM-dd, and the weekday
        ' name.
        Me.Txt_DateTime.Text = TimeOfDay

        Me.Txt_DateTime.Text = Me.Txt_DateTime.Text & Constants.vbNewLine & DateTime.Today.ToString("yyyy-MM-dd")

        Me.Txt_DateTime.Text = Me.Txt_DateTime.Text & Constants.vbNewLine & WeekDayText


    End Sub


    ''' <summary>
    ''' Timer3 runs only while the box is checked. Each tick performs a full save, which also
    ''' restarts the label blink.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        If Me.CheckBox1.Checked Then
            Timer3.Enabled = True
        Else
            Timer3.Enabled = False
        End If
    End Sub

    Private Sub Timer3_Tick(sender As Object, e As EventArgs) Handles Timer3.Tick
        Btn_SaveLayout_Click(sender, e)
    End Sub
End Class
