''' <summary>
''' One test a control, through real requests to the example page: the control renders, and a post
''' back made as a browser makes it raises the control's event, which the page writes to its log.
''' </summary>
Public Class ControlTests

    ''' <summary>
    ''' The line must match a whole log line exactly. A substring search would let "Button.Click"
    ''' match inside "ConfirmButton.Click".
    ''' </summary>
    Private Shared Function Logged(ByVal page As ExamplePage, ByVal line As String) As Boolean
        Return page.EventLog().Split(Chr(10)).Contains(line)
    End Function

    <Fact>
    Public Sub PercentageBar_draws_its_share_and_keeps_it_over_a_post_back()
        ' The page sets 40% once; 40% of the 50 pixel bar is 20.
        Dim page As ExamplePage = ExamplePage.Open()
        ' The cell is matched character for character, so attribute order and spacing in the bar's
        ' output are part of the test.
        Dim cell As String = "bgcolor=""#ff0000"" style=""background-color : #ff0000;"" width=""20"""
        Assert.Contains(cell, page.Html)
        Assert.Contains("(40%)", page.Html)

        ' Only the Save button's pair is added to the form. The 40% must therefore come back from
        ' view state, since Page_Load sets it on the first request only.
        Dim after As ExamplePage = page.PostBack("Box$SaveButton", "Save")
        Assert.Contains(cell, after.Html)
        Assert.Contains("(40%)", after.Html)
    End Sub

    <Fact>
    Public Sub DateControl_posts_a_new_date_and_raises_SelectedDateChanged()
        ' The page sets SelectedDate alone; the lists show its parts.
        Dim page As ExamplePage = ExamplePage.Open()
        ' The day list is named by the control ID alone, while the month and year lists carry the
        ' suffixes Month and Year. FormFields reads each select's selected option.
        Assert.Equal("10", page.FormFields()("DateBox"))
        Assert.Equal("2", page.FormFields()("DateBoxMonth"))
        Assert.Equal("2024", page.FormFields()("DateBoxYear"))
        ' Posting the form back unchanged must not log a date change.
        Assert.False(Logged(page.PostBack(), "DateControl.SelectedDateChanged 2024-02-10"))

        ' 31 February 2023 is taken as the month's last day.
        Dim after As ExamplePage = page.PostBack("DateBox", "31", "DateBoxMonth", "2", "DateBoxYear", "2023")
        ' 2023 is not a leap year, so February ends on the 28th. Day 31 becomes 2023-02-28, and
        ' the day list then shows 28. The second argument prints the log if the assertion fails.
        Assert.True(Logged(after, "DateControl.SelectedDateChanged 2023-02-28"), after.EventLog())
        Assert.Equal("28", after.FormFields()("DateBox"))
    End Sub

    <Fact>
    Public Sub ColourPicker_posts_a_new_colour_and_raises_SelectedColourChanged()
        Dim page As ExamplePage = ExamplePage.Open()
        Assert.Equal("#336699", page.Tag("input", "name", "Colour")("value"))
        Assert.Contains("__zColourClickHandler('#336699');", page.Html)
        Assert.Contains("function __zColourClickHandler(sValue)", page.Html)

        Dim after As ExamplePage = page.PostBack("Colour", "#aabbcc")
        ' The posted colour is lower case; the log and the re-rendered input both carry it in
        ' upper case.
        Assert.True(Logged(after, "ColourPicker.SelectedColourChanged #AABBCC"), after.EventLog())
        Assert.Equal("#AABBCC", after.Tag("input", "name", "Colour")("value"))
    End Sub

    <Fact>
    Public Sub Button_guards_against_a_second_submission_and_raises_Click()
        ' Box is a naming container: the button is named by its UniqueID, which post backs are routed by.
        ' The page's own handler, which has no closing semicolon, runs first.
        Dim page As ExamplePage = ExamplePage.Open()
        ' The name uses the UniqueID form Box$SaveButton, while the id uses the client form
        ' Box_SaveButton.
        Dim button As Dictionary(Of String, String) = page.Tag("input", "name", "Box$SaveButton")
        ' The page's own "this.title = 'Saving'" has "; " added after it, then the control's
        ' return call, so the page's code runs before the disabling function.
        Assert.Equal("this.title = 'Saving'; return __disableBox_SaveButton(this);", button("onclick"))
        Assert.Equal("Box_SaveButton", button("id"))
        Assert.Equal("Save", button("class"))
        Assert.Contains("function __disableBox_SaveButton(InputButton)", page.Html)
        ' The status variable and the disabling function are both named after the client ID, so
        ' two buttons on one page get separate ones.
        Assert.Contains("var __Box_SaveButtonStatus = 0;", page.Html)

        Dim after As ExamplePage = page.PostBack("Box$SaveButton", "Save")
        Assert.True(Logged(after, "Button.Click"), after.EventLog())
        ' The handler comes back from view state and is not added a second time.
        Assert.Equal("this.title = 'Saving'; return __disableBox_SaveButton(this);", after.Tag("input", "name", "Box$SaveButton")("onclick"))
    End Sub

    <Fact>
    Public Sub ConfirmButton_asks_first_and_raises_Click()
        Dim page As ExamplePage = ExamplePage.Open()
        ' Returning false from onclick stops the browser from submitting. The post back below is
        ' sent directly and so skips the prompt.
        Assert.Equal("return confirm('Are you sure you want to delete?');", page.Tag("input", "name", "DeleteButton")("onclick"))

        Dim after As ExamplePage = page.PostBack("DeleteButton", "Delete")
        Assert.True(Logged(after, "ConfirmButton.Click"), after.EventLog())
        ' This check works only because Logged matches whole lines; "ConfirmButton.Click" contains
        ' "Button.Click".
        Assert.False(Logged(after, "Button.Click"))
    End Sub

    <Fact>
    Public Sub TextBox_takes_tabs_and_raises_TextChanged()
        Dim page As ExamplePage = ExamplePage.Open()
        Assert.Equal("__RalleRia_TextBox_processKey(this);", page.Tag("textarea", "name", "Notes")("onkeydown"))
        Assert.Contains("function __RalleRia_TextBox_processKey(o)", page.Html)

        ' The tab character is posted raw and must reach the log unchanged.
        Dim after As ExamplePage = page.PostBack("Notes", "one" & vbTab & "two")
        Assert.True(Logged(after, "TextBox.TextChanged one" & vbTab & "two"), after.EventLog())
        ' The handler comes back from view state and is not added a second time.
        Assert.Equal("__RalleRia_TextBox_processKey(this);", after.Tag("textarea", "name", "Notes")("onkeydown"))
    End Sub

    <Fact>
    Public Sub DropDownListSearch_searches_its_list_and_raises_TextChanged()
        ' The page's own key-up handler, set in lowercase, is kept and runs first.
        Dim page As ExamplePage = ExamplePage.Open()
        ' The page's own code comes first and the control's search call second. Both are in the
        ' one handler the test expects.
        Dim handler As String = "this.title = this.value; __DropDownListSearch_findOption(this.value, 'Countries');"
        ' Attributes are looked up without regard to case, so "onKeyUp" matches however the
        ' control writes the name.
        Assert.Equal(handler, page.Tag("input", "name", "CountrySearch")("onKeyUp"))
        ' The result is not used. Tag throws when no select has id Countries, so the call asserts
        ' that the list exists under its plain ID.
        page.Tag("select", "id", "Countries")
        Assert.Contains("function __DropDownListSearch_findOption(sInput, sComboBoxID)", page.Html)

        ' The log must show the typed text "ca", not the value posted for the list.
        Dim after As ExamplePage = page.PostBack("CountrySearch", "ca", "Countries", "California")
        Assert.True(Logged(after, "DropDownListSearch.TextChanged ca"), after.EventLog())
        Assert.Equal(handler, after.Tag("input", "name", "CountrySearch")("onKeyUp"))
    End Sub

    <Fact>
    Public Sub PreloadImages_defines_the_preload_function_before_calling_it()
        Dim page As ExamplePage = ExamplePage.Open()
        Dim defined As Integer = page.Html.IndexOf("function RalleRia_preloadImages(urls)")
        Dim called As Integer = page.Html.IndexOf("RalleRia_preloadImages(['images/on.svg', 'images/off.svg']);")
        ' IndexOf gives -1 when the text is missing. The first check makes sure the definition
        ' exists, and the second requires the call to come after it, so the function is defined
        ' before it runs.
        Assert.True(defined >= 0 AndAlso called > defined, "the preload script is missing or comes after its call")

        ' The call appears again after a post back because Page_Init sets Images on every request.
        Dim after As ExamplePage = page.PostBack("Box$SaveButton", "Save")
        Assert.Contains("RalleRia_preloadImages(['images/on.svg', 'images/off.svg']);", after.Html)
    End Sub

    <Fact>
    Public Sub RolloverImage_swaps_its_image_and_preloads_the_other()
        Dim page As ExamplePage = ExamplePage.Open()
        ' The image is found by its alt text. It starts with off.svg, and its mouse handlers swap
        ' between the two paths.
        Dim img As Dictionary(Of String, String) = page.Tag("img", "alt", "rollover")
        Assert.Equal("images/off.svg", img("src"))
        Assert.Equal("this.src = 'images/on.svg';", img("onMouseOver"))
        Assert.Equal("this.src = 'images/off.svg';", img("onMouseOut"))
        ' The rollover preloads only on.svg, the image that is not shown yet.
        Assert.Contains("RalleRia_preloadImages(['images/on.svg']);", page.Html)
    End Sub

    <Fact>
    Public Sub DropDownMenu_renders_its_menus_and_its_script_defines_what_they_call()
        Dim page As ExamplePage = ExamplePage.Open()
        ' Menu0 is the first menu added, File. Its ids join RalleRia_Menu with the control ID
        ' MainMenu.
        Assert.Contains("__RalleRia_MenuMainMenu.showHideMenu(this, 'RalleRia_MenuMainMenu_Menu0', 'Horizontal');", page.Html)
        page.Tag("div", "id", "RalleRia_MenuMainMenu_Menu0")
        Assert.Contains("onClick=""document.location.href='Default.aspx?menu=help';""", page.Html)
        ' The sub-menu id has an unknown ending, so the regex captures it and the next line checks
        ' that a div with that id exists.
        Dim subMenu As Match = Regex.Match(page.Html, "showSubMenu\(this, '(RalleRia_MenuMainMenu_SubMenu_Depth_\w+)', 'Horizontal', 1\)")
        Assert.True(subMenu.Success, "no sub-menu link")
        page.Tag("div", "id", subMenu.Groups(1).Value)

        ' The shared script, with its placeholders filled, defines every member the markup uses.
        Assert.DoesNotContain("##", page.Html)
        Assert.Contains("var __RalleRia_MenuMainMenu = new RalleRia();", page.Html)
        Assert.Contains("function RalleRia()", page.Html)
        Assert.Contains("this.offsetY = -1;", page.Html)
        ' Html still contains the script blocks. Every method the markup calls on the menu object
        ' must be assigned on the RalleRia prototype.
        For Each used As Match In Regex.Matches(page.Html, "__RalleRia_MenuMainMenu\.(\w+)\(")
            Assert.Contains("RalleRia.prototype." & used.Groups(1).Value & " = function", page.Html)
        Next
        Assert.Contains("this.mouseStatus = 0;", page.Html)
    End Sub

    <Fact>
    Public Sub Tabs_switch_tabs_and_raise_SelectedTabChanged()
        Dim page As ExamplePage = ExamplePage.Open()
        ' Before any post back, content 0 carries ActiveTab and content 2 carries DisabledTab.
        Assert.Equal("ActiveTab", page.Tag("div", "id", "RalleRia_TabControlTabStrip_Content_0")("class"))
        Assert.Equal("DisabledTab", page.Tag("div", "id", "RalleRia_TabControlTabStrip_Content_2")("class"))
        ' The lookup and the assertion use the same onclick text, so this only proves that a link
        ' calling showTab(2) exists.
        Assert.Equal("JavaScript: __RalleRia_TabControlTabStrip.showTab(2);", page.Tag("a", "onclick", "JavaScript: __RalleRia_TabControlTabStrip.showTab(2);")("onclick"))
        Assert.Contains("var __RalleRia_TabControlTabStrip = new RalleRia_TabControl();", page.Html)
        Assert.Contains("RalleRia_TabControl.prototype.showTab = function(index)", page.Html)
        ' A hidden field named TabStrip holds the selected index, which starts at 0.
        Assert.Equal("0", page.FormFields()("TabStrip"))

        ' showTab(2) puts 2 into the hidden field named after the control.
        Dim after As ExamplePage = page.PostBack("TabStrip", "2")
        Assert.True(Logged(after, "Tabs.SelectedTabChanged 2"), after.EventLog())
        Assert.Equal("ActiveTab", after.Tag("div", "id", "RalleRia_TabControlTabStrip_Content_2")("class"))
        ' After the post back, the header cell with the id suffix _2_1 in tab 2 takes
        ' ActiveMiddleTab.
        Assert.Equal("ActiveMiddleTab", after.Tag("td", "id", "RalleRia_TabControlTabStrip_TabHeader_2_1")("class"))
        Assert.Equal("2", after.FormFields()("TabStrip"))
    End Sub

End Class
