''' <summary>
''' The rules the controls apply to posted values, and a menu's cursor, checked in process.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' The values are read in name, value pairs. A trailing name without a value is ignored because
    ''' the loop stops at Length - 2.
    ''' </summary>
    Private Shared Function Posted(ByVal ParamArray pairs() As String) As NameValueCollection
        Dim form As New NameValueCollection()
        For i As Integer = 0 To pairs.Length - 2 Step 2
            form(pairs(i)) = pairs(i + 1)
        Next
        Return form
    End Function

    <Fact>
    Public Sub DateControl_takes_a_whole_date_only()
        Dim d As New Global.RalleRia.DateControl()
        d.ID = "D"
        ' LoadPostData returns True only when the date changes. The day is posted under the ID D,
        ' and the month and year under DMonth and DYear.
        Assert.True(d.LoadPostData("D", Posted("D", "30", "DMonth", "4", "DYear", "2023")))
        Assert.Equal(New Date(2023, 4, 30), d.SelectedDate)
        ' The same date again, or a date with a part unchosen, changes nothing.
        Assert.False(d.LoadPostData("D", Posted("D", "30", "DMonth", "4", "DYear", "2023")))
        ' A day of 0 counts as unchosen, so the date stays 30 April 2023.
        Assert.False(d.LoadPostData("D", Posted("D", "0", "DMonth", "5", "DYear", "2023")))
        Assert.Equal(New Date(2023, 4, 30), d.SelectedDate)
        ' xUnit's Assert.Throws requires the exact type, so month 13 must raise a plain Exception
        ' and not a subclass of it.
        Assert.Throws(Of Exception)(Sub() d.LoadPostData("D", Posted("D", "1", "DMonth", "13", "DYear", "2023")))
        ' A new control shows today; posting it unchanged changes nothing.
        Dim t As New Global.RalleRia.DateControl()
        t.ID = "T"
        ' A new DateControl starts at today's date. Posting today's day, month and year back
        ' returns False.
        Assert.False(t.LoadPostData("T", Posted("T", Today.Day.ToString(), "TMonth", Today.Month.ToString(), "TYear", Today.Year.ToString())))
    End Sub

    <Fact>
    Public Sub DateControl_writes_ISO_dates_with_the_time_only_when_there_is_one()
        Assert.Equal("2024-02-10", Global.RalleRia.DateControl.GetISODateTimeString(New Date(2024, 2, 10)))
        ' The time is written only when there is one. The year 987 is not padded, and the hour and
        ' minute take two digits each, as in 09:05:00.
        Assert.Equal("987-03-05 09:05:00", Global.RalleRia.DateControl.GetISODateTimeString(New Date(987, 3, 5, 9, 5, 0)))
    End Sub

    <Fact>
    Public Sub ColourPicker_compares_colours_without_regard_to_case()
        Dim c As New Global.RalleRia.ColourPicker()
        c.ID = "C"
        Assert.Equal("#FFFFFF", c.SelectedColour)
        ' The default is #FFFFFF, so posting #ffffff returns False.
        Assert.False(c.LoadPostData("C", Posted("C", "#ffffff")))
        Assert.True(c.LoadPostData("C", Posted("C", "#aabbcc")))
        Assert.Equal("#AABBCC", c.SelectedColour)
        ' Mixed case #AaBbCc equals the stored #AABBCC, so no change is reported.
        Assert.False(c.LoadPostData("C", Posted("C", "#AaBbCc")))
    End Sub

    <Fact>
    Public Sub Tabs_take_a_posted_number_only()
        Dim t As New Global.RalleRia.DHTMLTabs.Tabs()
        t.ID = "T"
        Assert.True(t.LoadPostData("T", Posted("T", "2")))
        Assert.Equal(2, t.SelectedTabIndex)
        Assert.False(t.LoadPostData("T", Posted("T", "2")))
        ' A posted value that is not a number is ignored, and the index stays at 2.
        Assert.False(t.LoadPostData("T", Posted("T", "second")))
        Assert.Equal(2, t.SelectedTabIndex)
    End Sub

    <Fact>
    Public Sub Menu_enumerates_from_its_first_item_and_moves_to_a_set_index()
        Dim menu As New Global.RalleRia.DHTMLMenu.Menu("File")
        menu.AddMenuItem("Default.aspx?menu=open", "Open")
        menu.AddMenuItem("Default.aspx?menu=save", "Save")
        ' The Menu itself is the enumerator. With two items, MoveNext returns True twice and then
        ' False.
        Dim cursor As IEnumerator = menu
        Assert.True(cursor.MoveNext())
        Assert.Equal("Open", CType(cursor.Current, Global.RalleRia.DHTMLMenu.MenuItem).Label)
        Assert.True(cursor.MoveNext())
        Assert.False(cursor.MoveNext())
        cursor.Reset()
        ' After Reset, setting Index to 1 makes Current the second item, Save, with no MoveNext
        ' call.
        menu.Index = 1
        Assert.Equal("Save", CType(cursor.Current, Global.RalleRia.DHTMLMenu.MenuItem).Label)
    End Sub

End Class
