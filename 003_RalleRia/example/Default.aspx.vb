''' <summary>
''' The example page: one of each RalleRia control. Every event a control raises on a post back is
''' written into EventLog.
''' </summary>
Public Class DefaultPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' ASP.NET fills each of these fields with the control whose ID matches its name. WithEvents is
    ''' what lets the Handles clauses below attach to those controls.
    ''' </summary>
    Protected WithEvents MainMenu As Global.RalleRia.DHTMLMenu.DropDownMenu
    Protected WithEvents Bar As Global.RalleRia.PercentageBar
    Protected WithEvents DateBox As Global.RalleRia.DateControl
    Protected WithEvents Colour As Global.RalleRia.ColourPicker
    Protected WithEvents Notes As Global.RalleRia.TextBox
    Protected WithEvents CountrySearch As Global.RalleRia.DropDownListSearch
    Protected WithEvents Countries As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Preloader As Global.RalleRia.PreloadImages
    Protected WithEvents Rollover As Global.RalleRia.RolloverImage
    Protected WithEvents TabStrip As Global.RalleRia.DHTMLTabs.Tabs
    Protected WithEvents SaveButton As Global.RalleRia.Button
    Protected WithEvents DeleteButton As Global.RalleRia.ConfirmButton
    ''' <summary>
    ''' EventLog is not WithEvents because nothing handles its events. The tests find it as a span
    ''' with id EventLog, so it must not sit inside a naming container.
    ''' </summary>
    Protected EventLog As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Menus and preloaded images are not kept in view state, so they are set on every request.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' The File menu gets one item and a sub-menu. The Help menu added after it gets only an
        ' Href. The tests expect File as Menu0, a depth-1 sub-menu link, and Help rendered as an
        ' onClick that navigates to its Href.
        Dim fileMenu As New Global.RalleRia.DHTMLMenu.Menu("File")
        fileMenu.AddMenuItem("Default.aspx?menu=open", "Open")
        Dim recent As New Global.RalleRia.DHTMLMenu.SubMenu()
        recent.Name = "Recent"
        recent.AddMenuItem("Default.aspx?menu=report", "Report.txt")
        fileMenu.AddSubMenu("Recent", recent)
        MainMenu.Menus.Add(fileMenu)

        Dim helpMenu As New Global.RalleRia.DHTMLMenu.Menu("Help")
        helpMenu.Href = "Default.aspx?menu=help"
        MainMenu.Menus.Add(helpMenu)

        ' The two paths come out in this order in the preload call that ControlTests looks for, on
        ' the first request and on post backs.
        Preloader.Images = New String() {"images/on.svg", "images/off.svg"}
        ' Set in Init, so the link holds on every request. The tests expect the list's ID,
        ' Countries, in the key-up handler's findOption call.
        CountrySearch.DropDownListToSearch = Countries
    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Post data is loaded before Load. Setting these values again on a post back would
        ' overwrite what the browser sent before the change events compare it. Without the guard,
        ' a posted date or colour would be lost.
        If Not IsPostBack Then
            ' The tests expect 40% of the 50-pixel bar, which is a cell 20 pixels wide.
            Bar.Percentage = 40
            ' ControlTests expects the day, month and year lists to show 10, 2 and 2024. The same
            ' tests expect an unchanged post back to raise no SelectedDateChanged.
            DateBox.SelectedDate = New Date(2024, 2, 10)
            Colour.SelectedColour = "#336699"
            ' A handler of the page's own, which the Save button keeps and runs first.
            SaveButton.Attributes("onclick") = "this.title = 'Saving'"
        End If
    End Sub

    ''' <summary>
    ''' Each entry is encoded and then closed with "&lt;br /&gt;". ExamplePage.EventLog turns that
    ''' tag into a line feed, so each event becomes one line of the log.
    ''' </summary>
    Private Sub Said(ByVal text As String)
        EventLog.Text &= Server.HtmlEncode(text) & "<br />"
    End Sub

    Private Sub DateBox_SelectedDateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DateBox.SelectedDateChanged
        ' The ISO form is what the tests match, for example 2024-02-10.
        Said("DateControl.SelectedDateChanged " & DateBox.SelectedISODate)
    End Sub

    Private Sub Colour_SelectedColourChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Colour.SelectedColourChanged
        ' The colour is logged as the control holds it. The tests post #aabbcc and expect #AABBCC
        ' here.
        Said("ColourPicker.SelectedColourChanged " & Colour.SelectedColour)
    End Sub

    Private Sub Notes_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Notes.TextChanged
        Said("TextBox.TextChanged " & Notes.Text)
    End Sub

    Private Sub CountrySearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CountrySearch.TextChanged
        Said("DropDownListSearch.TextChanged " & CountrySearch.Text)
    End Sub

    Private Sub TabStrip_SelectedTabChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabStrip.SelectedTabChanged
        ' The & operator turns the index into text, so tab 2 logs as "Tabs.SelectedTabChanged 2".
        Said("Tabs.SelectedTabChanged " & TabStrip.SelectedTabIndex)
    End Sub

    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveButton.Click
        Said("Button.Click")
    End Sub

    Private Sub DeleteButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DeleteButton.Click
        Said("ConfirmButton.Click")
    End Sub

End Class

''' <summary>
''' A naming container, as a user control is one: the Save button sits in it.
''' </summary>
Public Class Box
    Inherits System.Web.UI.WebControls.PlaceHolder
    Implements System.Web.UI.INamingContainer
End Class
