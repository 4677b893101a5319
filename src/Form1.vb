' Lists the visible, titled top-level windows on the desktop with their class icons, and lets the
' user filter, activate or close them. UpdateTaskbarContents clears the shared stores and runs
' EnumWindows, whose callback adds one row per qualifying window. Each row's Name is the window
' handle's number as a string, and that same string keys the handle dictionary and the image list.
' The activate and close handlers turn the selected row's Name back into a handle, while filtering
' only re-adds rows kept from the last enumeration.
Imports System.Runtime.InteropServices
Imports System.Text

Public Class Form1
    ''' <summary>
    ''' These are Win32 values: the close message posted to a window, and the class-data indexes for
    ''' its large and small icon.
    ''' </summary>
    Private Const WM_CLOSE As Integer = 16
    Private Const GCL_HICON As Integer = -14
    Private Const GCL_HICONSM As Integer = -34

    ''' <summary>
    ''' EnumWindows calls this once for each top-level window and stops early if it returns False,
    ''' so the callback here always returns True to visit every window.
    ''' </summary>
    Private Delegate Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean

    <DllImport("user32.dll", EntryPoint:="EnumWindows", SetLastError:=True)>
    Private Shared Function EnumWindows(ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowText", SetLastError:=True)>
    Private Shared Function GetWindowText(ByVal hWnd As IntPtr, ByVal lpString As StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="IsWindowVisible", SetLastError:=True)>
    Private Shared Function IsWindowVisible(ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="SetForegroundWindow", SetLastError:=True)>
    Private Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="PostMessage", SetLastError:=True)>
    Private Shared Function PostMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="GetClassLong", SetLastError:=True)>
    Private Shared Function GetClassLong32(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="GetClassLongPtr", SetLastError:=True)>
    Private Shared Function GetClassLong64(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' A 4-byte IntPtr means a 32-bit process, which uses the GetClassLong export; 64-bit processes
    ''' use GetClassLongPtr. Both are declared to return IntPtr, so callers get the same type either
    ''' way.
    ''' </summary>
    Private Shared Function GetClassLongPtr(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As IntPtr
        If IntPtr.Size = 4 Then
            Return GetClassLong32(hWnd, nIndex)
        Else
            Return GetClassLong64(hWnd, nIndex)
        End If
    End Function

    ''' <summary>
    ''' allItems keeps every row from the last enumeration, so filtering can rebuild the visible
    ''' list without enumerating windows again.
    ''' </summary>
    Private imageList As New ImageList()
    Private windowHandles As New Dictionary(Of String, IntPtr)
    Private allItems As New List(Of ListViewItem)

    Sub New()
        Me.Text = "Taskbar Manager"
        Me.Size = New Size(500, 500)

        txtSearch.Dock = DockStyle.Top
        txtSearch.Text = "Search..."
        ' The handler is attached after the placeholder text is set, so that text does not trigger
        ' a filter; later edits filter against whatever text is in the box.
        AddHandler txtSearch.TextChanged, AddressOf FilterTaskbarContents
        Me.Controls.Add(txtSearch)

        lstTaskbarContents.View = View.Details
        lstTaskbarContents.Columns.Add("Window", 350)
        lstTaskbarContents.SmallImageList = imageList
        lstTaskbarContents.Dock = DockStyle.Top
        lstTaskbarContents.Height = 300
        Me.Controls.Add(lstTaskbarContents)

        btnRefresh.Text = "Refresh List"
        btnRefresh.Dock = DockStyle.Top
        AddHandler btnRefresh.Click, Sub() UpdateTaskbarContents()
        Me.Controls.Add(btnRefresh)

        btnSelect.Text = "Activate Window"
        btnSelect.Dock = DockStyle.Top
        AddHandler btnSelect.Click, AddressOf ActivateSelectedWindow
        Me.Controls.Add(btnSelect)

        btnClose.Text = "Close Selected"
        btnClose.Dock = DockStyle.Top
        AddHandler btnClose.Click, AddressOf CloseSelectedWindow
        Me.Controls.Add(btnClose)

        UpdateTaskbarContents()
    End Sub

    ''' <summary>
    ''' All four stores are cleared together because they share the handle-string keys. EnumWindows
    ''' runs the callback for every window before it returns, so the list is complete when this
    ''' method ends.
    ''' </summary>
    Private Sub UpdateTaskbarContents()
        lstTaskbarContents.Items.Clear()
        windowHandles.Clear()
        imageList.Images.Clear()
        allItems.Clear()

        EnumWindows(AddressOf EnumWindowsCallback, IntPtr.Zero)
    End Sub

    ''' <summary>
    ''' A window is listed only if it is visible and its title is not empty after trimming, so a
    ''' visible window titled "  " is skipped.
    ''' </summary>
    Private Function EnumWindowsCallback(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean
        If IsWindowVisible(hWnd) Then
            Dim windowText As New StringBuilder(256)
            ' The buffer holds 256 characters including the terminator, so titles longer than 255
            ' characters are cut short.
            GetWindowText(hWnd, windowText, windowText.Capacity)
            Dim windowTitle = windowText.ToString().Trim()
            If Not String.IsNullOrEmpty(windowTitle) Then
                Dim icon = GetWindowIcon(hWnd) ' get icon from window handle
                If icon IsNot Nothing Then
                    imageList.Images.Add(hWnd.ToString(), icon) ' add icon to imagelist
                    icon.Dispose() ' the image list keeps its own copy
                End If

                Dim item = New ListViewItem(windowTitle)
                item.Name = hWnd.ToString()
                ' When no icon was added, ImageKey stays unset and the row shows no image.
                If imageList.Images.ContainsKey(item.Name) Then
                    item.ImageKey = item.Name ' associate icon with item
                End If
                lstTaskbarContents.Items.Add(item)
                allItems.Add(item)
                ' Handles are keyed by the item's name, the handle's own number, so windows with the
                ' same title each keep their own row.
                windowHandles(item.Name) = hWnd
            End If
        End If
        Return True
    End Function

    Private Function GetWindowIcon(ByVal hWnd As IntPtr) As Icon
        ' The large class icon is tried first and the small one is the fallback; if the class has
        ' neither, Nothing is returned.
        Dim hIcon As IntPtr = GetClassLongPtr(hWnd, GCL_HICON)
        If hIcon = IntPtr.Zero Then
            hIcon = GetClassLongPtr(hWnd, GCL_HICONSM)
        End If
        If hIcon <> IntPtr.Zero Then
            ' The icon is cloned, so the returned icon does not rely on hIcon. The class owns
            ' hIcon, so it is not destroyed here.
            Return DirectCast(Icon.FromHandle(hIcon).Clone(), Icon)
        End If
        Return Nothing
    End Function

    Private Sub ActivateSelectedWindow(ByVal sender As Object, ByVal e As EventArgs)
        If lstTaskbarContents.SelectedItems.Count > 0 Then
            ' Only the first selected row is used, and its Name is the handle string set in the
            ' callback.
            Dim selectedKey As String = lstTaskbarContents.SelectedItems(0).Name
            If windowHandles.ContainsKey(selectedKey) Then
                SetForegroundWindow(windowHandles(selectedKey))
            End If
        Else
            MessageBox.Show("Please select a window to activate.")
        End If
    End Sub

    Private Sub CloseSelectedWindow(ByVal sender As Object, ByVal e As EventArgs)
        If lstTaskbarContents.SelectedItems.Count > 0 Then
            Dim selectedKey As String = lstTaskbarContents.SelectedItems(0).Name
            ' PostMessage queues the message and returns without waiting, so the window may still
            ' prompt or stay open, and its row remains until the list is refreshed.
            If windowHandles.ContainsKey(selectedKey) Then
                PostMessage(windowHandles(selectedKey), WM_CLOSE, IntPtr.Zero, IntPtr.Zero) ' close window
            End If
        Else
            MessageBox.Show("Please select a window to close.")
        End If
    End Sub

    ''' <summary>
    ''' Matching ignores case and looks for a substring of the title. An empty search text matches
    ''' every row because Contains("") is True.
    ''' </summary>
    Private Sub FilterTaskbarContents(ByVal sender As Object, ByVal e As EventArgs)
        Dim searchText As String = txtSearch.Text.ToLower()
        lstTaskbarContents.Items.Clear()
        For Each item In allItems
            If item.Text.ToLower().Contains(searchText) Then
                lstTaskbarContents.Items.Add(item)
            End If
        Next
    End Sub

    ''' <summary>
    ''' WinForms runs its UI on a single-threaded apartment, which this attribute sets up for the
    ''' entry thread.
    ''' </summary>
    <STAThread()>
    Public Shared Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New Form1())
    End Sub
End Class
