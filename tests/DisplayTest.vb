Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens windows of the tests' own on the X display, drives the forms through their controls and
''' reads the display back through the user32 stand-in. Dispose closes what a test opened.
''' </summary>
Public MustInherit Class DisplayTest
    Implements IDisposable

    ''' <summary>
    ''' Field order Left, Top, Right, Bottom matches what GetWindowRect fills through ByRef; RectOf
    ''' passes them to Rectangle.FromLTRB, so Right and Bottom are edges, not a width and height.
    ''' </summary>
    Public Structure RECT
        Public Left, Top, Right, Bottom As Integer
    End Structure

    ''' <summary>
    ''' EnumWindows keeps calling this for each top-level window while it returns True; the callback
    ''' in Windows always returns True, so every window is visited.
    ''' </summary>
    Public Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean
    Declare Function EnumWindows Lib "user32" (lpEnumFunc As EnumWindowsProc, lParam As IntPtr) As Boolean
    Declare Function GetWindowText Lib "user32" (hWnd As IntPtr, lpString As StringBuilder, nMaxCount As Integer) As Integer
    Declare Function GetWindowRect Lib "user32" (hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
    Declare Function IsWindowVisible Lib "user32" (hWnd As IntPtr) As Boolean
    Declare Function IsWindow Lib "user32" (hWnd As IntPtr) As Boolean
    Declare Function IsIconic Lib "user32" (hWnd As IntPtr) As Boolean
    Declare Function IsZoomed Lib "user32" (hWnd As IntPtr) As Boolean
    Declare Function ShowWindow Lib "user32" (hWnd As IntPtr, nCmdShow As Integer) As Boolean
    Declare Function SetForegroundWindow Lib "user32" (hWnd As IntPtr) As Boolean
    ''' <summary>
    ''' The message is posted, not sent, so PostMessage returns before the target closes; tests
    ''' therefore pump until IsWindow turns False.
    ''' </summary>
    Protected Const WM_CLOSE As Integer = &H10
    Declare Function PostMessage Lib "user32" (hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean

    ''' <summary>
    ''' The taskbar's save and restore buttons use this file, as Saved and the restore tests show;
    ''' Dispose deletes it so each test starts with no saved layout.
    ''' </summary>
    Protected Shared ReadOnly LayoutFile As String = Path.Combine(Application.StartupPath, "layout.txt")
    ''' <summary>
    ''' Forms shown through OpenWindow or Show; Dispose disposes each. The processes list below
    ''' works the same way for StartProgram, and Started returns its latest entry.
    ''' </summary>
    Private ReadOnly opened As New List(Of Form)
    Private ReadOnly programs As New List(Of Process)

    ''' <summary>The visible titled windows, from the bottom of the stack to the top.</summary>
    Shared Function Windows() As List(Of KeyValuePair(Of String, IntPtr))
        ' The lambda appends to this list in enumeration order, which tests treat as stacking
        ' order, so Windows().Last() is the topmost window.
        Dim found As New List(Of KeyValuePair(Of String, IntPtr))
        EnumWindows(Function(hWnd, lParam)
                        Dim title As New StringBuilder(256)
                        ' A 256-character buffer holds at most 255 title characters plus the
                        ' terminator, so longer titles come back cut short.
                        GetWindowText(hWnd, title, title.Capacity)
                        If IsWindowVisible(hWnd) AndAlso title.Length > 0 Then found.Add(New KeyValuePair(Of String, IntPtr)(title.ToString(), hWnd))
                        Return True
                    End Function, IntPtr.Zero)
        Return found
    End Function

    Shared Function Titled(title As String) As List(Of IntPtr)
        ' Exact, case-sensitive match; several windows sharing a title give several handles, which
        ' lets OpenWindow tell a new twin from the old ones.
        Return Windows().Where(Function(w) w.Key = title).Select(Function(w) w.Value).ToList()
    End Function

    Shared Function RectOf(hWnd As IntPtr) As Rectangle
        Dim r As RECT
        ' Asserting here fails the test at once if the handle is no longer a window, instead of
        ' returning a zero rectangle.
        Assert.True(GetWindowRect(hWnd, r))
        Return Rectangle.FromLTRB(r.Left, r.Top, r.Right, r.Bottom)
    End Function

    Shared Sub Pump(milliseconds As Integer, Optional done As Func(Of Boolean) = Nothing)
        ' DoEvents runs at least once even for zero milliseconds. Pump(300) loops about 15 times
        ' of 20 ms each unless done turns True first.
        Dim deadline = DateTime.Now.AddMilliseconds(milliseconds)
        Do
            Application.DoEvents()
            ' Checked after DoEvents, so the condition sees the effect of the messages just
            ' processed.
            If done IsNot Nothing AndAlso done() Then Return
            Thread.Sleep(20)
        Loop While DateTime.Now < deadline
    End Sub

    ''' <summary>Shows a plain form, a real top-level X window, and returns its handle.</summary>
    Function OpenWindow(title As String, Optional bounds As Rectangle = Nothing, Optional window As Form = Nothing) As IntPtr
        ' Snapshot of same-titled windows before showing; Except(before) then isolates the new
        ' handle, and Single fails if none or more than one appeared.
        Dim before = Titled(title)
        window = If(window, New Form())
        window.Text = title
        ' Manual start position keeps the Bounds set next instead of letting the default placement
        ' override them.
        window.StartPosition = FormStartPosition.Manual
        ' An omitted Rectangle is empty, so the default window is 400 by 300 at 300,200.
        window.Bounds = If(bounds.IsEmpty, New Rectangle(300, 200, 400, 300), bounds)
        ' Recorded before Show, so Dispose still closes the form if the wait below fails.
        opened.Add(window)
        window.Show()
        Pump(5000, Function() Titled(title).Count > before.Count)
        Return Titled(title).Except(before).Single()
    End Function

    ''' <summary>Runs a program whose window has this title and returns that window's handle.</summary>
    Function StartProgram(file As String, arguments As String, title As String) As IntPtr
        ' UseShellExecute must be False for the output redirect, which KeysAfter reads. The
        ' process is recorded before the wait so Dispose kills it even if no window appears.
        programs.Add(Process.Start(New ProcessStartInfo(file, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}))
        ' Waits up to 20 seconds; Single then fails if no window or several windows carry the
        ' title.
        Pump(20000, Function() Titled(title).Count > 0)
        Return Titled(title).Single()
    End Function

    Function Started() As Process
        Return programs.Last()
    End Function

    ''' <summary>
    ''' Unlike OpenWindow, keeps the form's own title and bounds and returns the form, not a handle;
    ''' the 300 ms pump lets its Load and first paint run.
    ''' </summary>
    Function Show(Of T As {Form, New})() As T
        Dim window As New T()
        opened.Add(window)
        window.Show()
        Pump(300)
        Return window
    End Function

    Shared Function Find(Of T As Control)(window As Form, name As String) As T
        ' The True argument searches nested containers; Single fails on zero or duplicate names,
        ' and DirectCast throws if the control is another type.
        Return DirectCast(window.Controls.Find(name, True).Single(), T)
    End Function

    Shared Function Titles(list As ListView) As List(Of String)
        Return list.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToList()
    End Function

    ''' <summary>
    ''' Single throws when two rows share a title, which is why Form1Tests has PickFirst.
    ''' </summary>
    Shared Function Row(list As ListView, title As String) As ListViewItem
        Return list.Items.Cast(Of ListViewItem)().Single(Function(i) i.Text = title)
    End Function

    Shared Function Pick(list As ListView, title As String) As ListViewItem
        ' Clearing first leaves exactly this row selected.
        list.SelectedItems.Clear()
        Dim item = Row(list, title)
        item.Selected = True
        Return item
    End Function

    Shared Sub Choose(list As ListView, command As String)
        ' PerformClick raises the item's Click as a user's click would; Single fails if no item or
        ' several items have this text.
        list.ContextMenuStrip.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = command).PerformClick()
    End Sub

    ''' <summary>Does what may open a message box; closes the box and returns "caption: text", or Nothing.</summary>
    Shared Function MessageOf(action As Action) As String
        Dim seen As String = Nothing
        ' A Windows.Forms timer ticks on this thread, so it fires inside the modal loop a message
        ' box runs while action is still blocked.
        Dim watch As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler watch.Tick, Sub()
                                   ' ToList snapshots the open forms, since Close removes entries
                                   ' while the loop runs.
                                   For Each box In Application.OpenForms.Cast(Of Form)().ToList()
                                       ' A form counts as a message box only if its type has a
                                       ' private instance field with this name; other forms are
                                       ' skipped.
                                       Dim text = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                       If text Is Nothing Then Continue For
                                       ' Each box found overwrites seen, so only the last is
                                       ' returned; an empty caption yields ": text", as the Form1
                                       ' tests expect.
                                       seen = box.Text & ": " & CStr(text.GetValue(box))
                                       ' Closing the box ends its modal loop so action can return.
                                       box.Close()
                                   Next
                               End Sub
        watch.Start()
        action()
        ' 400 ms covers at least one 300 ms tick for a box that opens after action returns;
        ' without any box, seen stays Nothing.
        Pump(400)
        watch.Dispose()
        Return seen
    End Function

    ''' <summary>
    ''' Forms are disposed, still-running programs killed, and the layout file removed; File.Delete
    ''' does nothing when the file is absent.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each window In opened
            window.Dispose()
        Next
        For Each program In programs
            If Not program.HasExited Then program.Kill()
        Next
        File.Delete(LayoutFile)
        Pump(200)
    End Sub
End Class
