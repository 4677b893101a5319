Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Frm_taskbar, the main window, as My.MyApplication starts and shows it.</summary>
Public Class TaskbarTests
    Inherits DisplayTest

    ''' <summary>
    ''' Set by ShowTaskbar, which each test calls before using Click, Pick or Choose.
    ''' </summary>
    Private taskbar As Frm_taskbar
    Private list As ListView

    Private Sub ShowTaskbar()
        taskbar = Show(Of Frm_taskbar)()
        list = Find(Of ListView)(taskbar, "Lstview_TaskbarContents")
    End Sub

    Private Function Click(button As String) As String
        Return MessageOf(Sub() Find(Of Button)(taskbar, button).PerformClick())
    End Function

    Private Function Saved(key As String) As String
        ' Matching on key plus "|" keeps "Unknown::tbm twin" from also matching the "Unknown::tbm
        ' twin #2" line.
        Return File.ReadAllLines(LayoutFile).Single(Function(l) l.StartsWith(key & "|"))
    End Function

    Private Shared Function Line(key As String, r As Rectangle, state As Integer) As String
        ' Builds the saved line key|left|top|right|bottom|state; e.g. Rectangle(100,100,300,200)
        ' with state 9 gives "key|100|100|400|300|9". States 9, 6 and 3 are the ShowWindow
        ' restore, minimize and maximize commands.
        Return $"{key}|{r.Left}|{r.Top}|{r.Right}|{r.Bottom}|{state}"
    End Function

    <Fact>
    Public Sub StartsAtTopLeftAtWorkingAreaHeightAndExitsOnClose()
        ' The reference window is sized to the working-area height and measured after the window
        ' manager places it, so the comparison uses the height actually granted.
        Dim reference = RectOf(OpenWindow("tbm reference", New Rectangle(0, 0, 300, Screen.PrimaryScreen.WorkingArea.Height)))
        ' Runs the built executable under mono as its own process, so its real startup path
        ' decides position and size.
        Dim main = StartProgram("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "taskbarMonitor.exe"), "Taskbar Manager")
        Assert.Equal(Point.Empty, RectOf(main).Location)
        Assert.Equal(reference.Height, RectOf(main).Height)
        PostMessage(main, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
        ' Waits up to 15 seconds for the program to exit after WM_CLOSE and expects exit code 0.
        Assert.True(Started().WaitForExit(15000))
        Assert.Equal(0, Started().ExitCode)
    End Sub

    <Fact>
    Public Sub ListsEveryWindowUnderItsProgramAndRefreshesEvery30Seconds()
        ' xterm's -T sets the title; its row should be grouped under "xterm", while the test's own
        ' forms fall under "Unknown".
        StartProgram("xterm", "-T ""tbm xterm""", "tbm xterm")
        OpenWindow("tbm form")
        ShowTaskbar()
        Assert.Equal("xterm", Row(list, "tbm xterm").Group.Name)
        Assert.Equal("Unknown", Row(list, "tbm form").Group.Name)
        ' The row's ImageKey must name an image actually added to the small image list.
        Assert.True(list.SmallImageList.Images.ContainsKey(Row(list, "tbm form").ImageKey))
        OpenWindow("tbm later")
        ' Waits up to 35 seconds so a 30-second refresh has had time to fire once.
        Pump(35000, Function() Titles(list).Contains("tbm later"))
        Assert.Contains("tbm later", Titles(list))
    End Sub

    <Fact>
    Public Sub RepeatedProgramAndTitleGetNumberedKeys()
        Dim first = OpenWindow("tbm twin", New Rectangle(100, 100, 300, 200))
        Dim second = OpenWindow("tbm twin", New Rectangle(500, 500, 300, 200))
        ShowTaskbar()
        Click("Btn_SaveLayout")
        ' Both windows share program and title: the first keeps the plain key, the second gets "
        ' #2".
        Assert.Equal(Line("Unknown::tbm twin", RectOf(first), 9), Saved("Unknown::tbm twin"))
        Assert.Equal(Line("Unknown::tbm twin #2", RectOf(second), 9), Saved("Unknown::tbm twin #2"))
    End Sub

    <Fact>
    Public Sub ClockShowsTimeDateAndWeekday()
        ShowTaskbar()
        Dim clock = Find(Of TextBox)(taskbar, "Txt_DateTime")
        ' Clearing and pumping one second proves the clock timer rewrote the box.
        clock.Text = ""
        Pump(1000)
        Dim lines = clock.Text.Split({vbCrLf, vbLf}, StringSplitOptions.None)
        Assert.InRange((DateTime.Now - DateTime.Parse(lines(0))).TotalSeconds, -2, 5)
        Assert.Equal({DateTime.Today.ToString("yyyy-MM-dd"), DateTime.Today.DayOfWeek.ToString()}, lines.Skip(1))
    End Sub

    <Fact>
    Public Sub ActivateRestoresMinimizedKeepsMaximizedAndBringsForward()
        Dim small = OpenWindow("tbm minimized")
        Dim large = OpenWindow("tbm maximized")
        ' 6 minimizes and 3 maximizes.
        ShowWindow(small, 6)
        ShowWindow(large, 3)
        ShowTaskbar()
        Pick(list, "tbm minimized")
        ' OnDoubleClick is protected, so reflection raises the ListView's DoubleClick as a user's
        ' double-click would.
        GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(list, {EventArgs.Empty})
        Pump(300)
        Assert.False(IsIconic(small))
        Assert.Equal(small, Windows().Last().Value)
        Pick(list, "tbm maximized")
        Choose(list, "Activate")
        Pump(300)
        Assert.True(IsZoomed(large))
        Assert.Equal(large, Windows().Last().Value)
    End Sub

    <Fact>
    Public Sub CloseSendsWmCloseAndRefusesAStaleHandle()
        Dim target = OpenWindow("tbm close me")
        Dim gone = OpenWindow("tbm gone")
        ShowTaskbar()
        Pick(list, "tbm close me")
        Choose(list, "Close")
        Pump(3000, Function() Not IsWindow(target))
        Assert.False(IsWindow(target))
        PostMessage(gone, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
        Pump(3000, Function() Not IsWindow(gone))
        Pick(list, "tbm gone")
        ' The row for "tbm gone" remains because the list only refreshes on its timer, so Close
        ' gets a handle that no longer exists.
        Assert.Equal("Error: Window handle is no longer valid.", MessageOf(Sub() Choose(list, "Close")))
    End Sub

    ''' <summary>The keys that reach a focused xev window while the taskbar runs a menu command.</summary>
    Private Function KeysAfter(command As String) As String()
        ShowTaskbar()
        ' xev prints keyboard events; bringing it forward makes it receive the keys the taskbar
        ' sends.
        SetForegroundWindow(StartProgram("xev", "-event keyboard", "Event Tester"))
        Pump(300)
        Choose(list, command)
        Pump(500)
        ' Killing xev first ends its output stream, so ReadToEnd returns instead of blocking.
        Started().Kill()
        ' Each match runs lazily from an event name to its first keysym line and captures that
        ' name and the keysym name, giving strings like "KeyPress Super_L".
        Dim events = Regex.Matches(Started().StandardOutput.ReadToEnd(), "(KeyPress|KeyRelease) event[\s\S]*?keysym 0x\w+, (\w+)\)")
        Return events.Cast(Of Match)().Select(Function(m) m.Groups(1).Value & " " & m.Groups(2).Value).ToArray()
    End Function

    <Fact>
    Public Sub StartMenuPressesAndReleasesTheWindowsKey()
        Assert.Equal({"KeyPress Super_L", "KeyRelease Super_L"}, KeysAfter("Start Menu"))
    End Sub

    <Fact>
    Public Sub SearchPressesWindowsS()
        Assert.Equal({"KeyPress Super_L", "KeyPress s", "KeyRelease s", "KeyRelease Super_L"}, KeysAfter("Search"))
    End Sub

    <Fact>
    Public Sub SaveLayoutWritesEachWindowAndBlinksSavedOk()
        Dim window = OpenWindow("tbm saved", New Rectangle(120, 140, 420, 320))
        ShowTaskbar()
        Dim label = Find(Of Label)(taskbar, "Label1")
        Click("Btn_SaveLayout")
        Assert.Equal(Line("Unknown::tbm saved", RectOf(window), 9), Saved("Unknown::tbm saved"))
        Assert.Equal("Saved Ok", label.Text)
        ' The label still reads "Saved Ok" after 4 seconds and must return to "Waiting..." within
        ' the next 4, while staying visible.
        Pump(4000)
        Assert.Equal("Saved Ok", label.Text)
        Pump(4000, Function() label.Text = "Waiting...")
        Assert.Equal("Waiting...", label.Text)
        Assert.True(label.Visible)
    End Sub

    <Fact>
    Public Sub RestoreLayoutPutsWindowsBack()
        Dim window = OpenWindow("tbm restored")
        ShowTaskbar()
        File.WriteAllLines(LayoutFile, {"Unknown::tbm restored|100|120|500|420|9"})
        ' Nothing means no message box opened on a successful restore.
        Assert.Null(Click("Btn_RestoreLayout"))
        Assert.Equal(Rectangle.FromLTRB(100, 120, 500, 420), RectOf(window))
        Assert.Equal("Restored 1 windows", Find(Of Label)(taskbar, "Label1").Text)
    End Sub

    <Fact>
    Public Sub RestoreRebuildsPipedKeysSkipsShortLinesAndListsBadClosedAndMissingOnes()
        Dim piped = OpenWindow("tbm a|b")
        OpenWindow("tbm bad")
        Dim closed = OpenWindow("tbm closed")
        ShowTaskbar()
        PostMessage(closed, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
        Pump(3000, Function() Not IsWindow(closed))
        ' The expected results: the piped title must still match its window, the three-field line
        ' is skipped without mention, and the bad, closed and missing entries are each reported.
        File.WriteAllLines(LayoutFile, {"Unknown::tbm a|b|150|160|450|400|9", "Unknown::tbm short|1|2", "Unknown::tbm bad|1|x|3|4|9",
                                        "Unknown::tbm closed|1|2|3|4|9", "Unknown::tbm missing|1|2|3|4|9"})
        Dim message = Click("Btn_RestoreLayout")
        Assert.Equal(Rectangle.FromLTRB(150, 160, 450, 400), RectOf(piped))
        Assert.StartsWith("Layout Restore Complete: Successfully restored 1 window(s).", message)
        Assert.Contains("1 window(s) not found", message)
        Assert.Contains("Unknown::tbm bad (", message)
        Assert.Contains("Unknown::tbm closed (handle invalid)", message)
        Assert.Contains("Unknown::tbm missing (not found)", message)
        Assert.DoesNotContain("tbm short", message)
    End Sub

    <Fact>
    Public Sub RestorePullsARectOffEveryMonitorOntoTheNearest()
        Dim window = OpenWindow("tbm offscreen")
        ShowTaskbar()
        File.WriteAllLines(LayoutFile, {"Unknown::tbm offscreen|5000|6000|5400|6300|9"})
        Click("Btn_RestoreLayout")
        Dim area = Screen.PrimaryScreen.WorkingArea
        ' The 400 by 300 rectangle keeps its size and is moved so its right and bottom edges meet
        ' the primary working area's.
        Assert.Equal(Rectangle.FromLTRB(area.Right - 400, area.Bottom - 300, area.Right, area.Bottom), RectOf(window))
    End Sub

    <Fact>
    Public Sub SavedMinimizedAndMaximizedStatesArePutBack()
        Dim small = OpenWindow("tbm small")
        Dim large = OpenWindow("tbm large")
        ShowWindow(small, 6)
        ShowWindow(large, 3)
        ShowTaskbar()
        Click("Btn_SaveLayout")
        Assert.EndsWith("|6", Saved("Unknown::tbm small"))
        Assert.EndsWith("|3", Saved("Unknown::tbm large"))
        ' Setting both back to normal forces the restore to reapply the saved minimized and
        ' maximized states.
        ShowWindow(small, 9)
        ShowWindow(large, 9)
        Assert.Null(Click("Btn_RestoreLayout"))
        Assert.True(IsIconic(small))
        Assert.True(IsZoomed(large))
    End Sub

    <Fact>
    Public Sub RestoreWithoutAFileOrAMatchSaysSo()
        ShowTaskbar()
        ' Dispose deleted any earlier file, so the first restore finds none.
        Assert.Equal("Error: No saved layout file found.", Click("Btn_RestoreLayout"))
        File.WriteAllLines(LayoutFile, {"Unknown::tbm nowhere|1|2|3|4|9"})
        Assert.Equal("Restore Failed: No matching windows found to restore. Make sure the applications are running.", Click("Btn_RestoreLayout"))
    End Sub

    <Fact>
    Public Sub AutoSaveSavesEveryMinuteWhileChecked()
        OpenWindow("tbm auto")
        ShowTaskbar()
        ' Waits up to 65 seconds for the auto-save, which runs with CheckBox1 in its initial
        ' state.
        Pump(65000, Function() File.Exists(LayoutFile))
        Assert.Contains("Unknown::tbm auto|", File.ReadAllText(LayoutFile))
        Find(Of CheckBox)(taskbar, "CheckBox1").Checked = False
        File.Delete(LayoutFile)
        ' With the box unchecked, a full 65-second wait must pass with no file written.
        Pump(65000, Function() File.Exists(LayoutFile))
        Assert.False(File.Exists(LayoutFile))
    End Sub
End Class
