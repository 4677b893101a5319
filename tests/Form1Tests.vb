Imports Xunit

''' <summary>Form1, the simpler manager, created as its Sub Main creates it.</summary>
Public Class Form1Tests
    Inherits DisplayTest

    ''' <summary>
    ''' Set by ShowManager, which each test calls before Click or PickFirst.
    ''' </summary>
    Private manager As Form1
    Private list As ListView

    Private Sub ShowManager()
        manager = Show(Of Form1)()
        ' The form is searched by type, so Single fails if it gains a second ListView.
        list = manager.Controls.OfType(Of ListView)().Single()
    End Sub

    Private Function Click(text As String) As String
        ' Finds the button by caption and returns the message box's "caption: text", or Nothing if
        ' none opened.
        Return MessageOf(Sub() manager.Controls.OfType(Of Button)().Single(Function(b) b.Text = text).PerformClick())
    End Function

    ''' <summary>Selects the first row with this title; windows with one title have a row each.</summary>
    Private Sub PickFirst(title As String)
        list.SelectedItems.Clear()
        ' First instead of Row's Single, because two windows with one title give two rows.
        list.Items.Cast(Of ListViewItem)().First(Function(i) i.Text = title).Selected = True
    End Sub

    <Fact>
    Public Sub ListsEveryWindowAndRefreshes()
        OpenWindow("tbm first")
        ShowManager()
        Assert.Contains("tbm first", Titles(list))
        OpenWindow("tbm second")
        ' The list is not live: the window opened after the manager appears only after Refresh
        ' List.
        Assert.DoesNotContain("tbm second", Titles(list))
        Click("Refresh List")
        Assert.Contains("tbm second", Titles(list))
    End Sub

    <Fact>
    Public Sub SearchKeepsTitlesHoldingTheTextIgnoringCase()
        OpenWindow("tbm Alpha one")
        OpenWindow("tbm beta two")
        ShowManager()
        Dim search = manager.Controls.OfType(Of TextBox)().Single()
        Dim all = Titles(list)
        ' Asserting right after setting Text means the filter must run synchronously from the text
        ' change.
        search.Text = "ALPHA"
        Assert.Equal({"tbm Alpha one"}, Titles(list))
        search.Text = "no such window"
        Assert.Empty(Titles(list))
        search.Text = ""
        Assert.Equal(all, Titles(list))
        Assert.Contains("tbm beta two", all)
    End Sub

    <Fact>
    Public Sub ActivateBringsTheSelectedWindowForward()
        Dim target = OpenWindow("tbm lower")
        OpenWindow("tbm upper")
        Dim twin = OpenWindow("tbm twin")
        OpenWindow("tbm twin")
        ShowManager()
        ' The box has an empty caption, hence the leading ": ".
        Assert.Equal(": Please select a window to activate.", Click("Activate Window"))
        Pick(list, "tbm lower")
        Click("Activate Window")
        Assert.Equal(target, Windows().Last().Value)
        PickFirst("tbm twin")
        Click("Activate Window")
        ' The test expects the first "tbm twin" row to be the window opened first.
        Assert.Equal(twin, Windows().Last().Value)
    End Sub

    <Fact>
    Public Sub CloseSelectedPostsWmClose()
        Dim target = OpenWindow("tbm closing")
        Dim twin = OpenWindow("tbm closing")
        ShowManager()
        Assert.Equal(": Please select a window to close.", Click("Close Selected"))
        PickFirst("tbm closing")
        Click("Close Selected")
        ' Closing is posted, so the test pumps up to 3 seconds before checking the handle.
        Pump(3000, Function() Not IsWindow(target))
        Assert.False(IsWindow(target))
        Assert.True(IsWindow(twin))
    End Sub
End Class
