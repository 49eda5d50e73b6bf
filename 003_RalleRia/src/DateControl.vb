' DateControl draws a date picker as three select elements for day, month and year, and keeps
' every setting and part of the date in view state so that it survives post backs. Render writes
' the lists from the Day, Month and Year values, marking the matching option as selected. On post
' back, LoadPostData reads the three posted values, forces the day to fit the month, and builds a
' new date. When that date differs from the stored one, it returns True, and the page then calls
' RaisePostDataChangedEvent, which raises SelectedDateChanged.
Imports System, System.Web, System.Web.UI, System.Web.UI.WebControls, System.ComponentModel
Imports System.Web.UI.HtmlControls


<System.Web.UI.ToolBoxDataAttribute("<{0}:DateControl runat=server></{0}:DateControl>"), _
DefaultProperty("SelectedDate")> Public Class DateControl
       Inherits WebControls.WebControl
       Implements IPostBackDataHandler

       Public Event SelectedDateChanged As EventHandler

       <Browsable(True), Bindable(False)> _
       Public Property SelectedDate() As Date
           Get
               ' With nothing stored yet, Convert.ToDateTime gives DateTime.MinValue.
               Return Convert.ToDateTime(Me.ViewState("SelectedDate"))
           End Get
           Set(ByVal Value As Date)
               Me.ViewState("SelectedDate") = Value
               ' The lists show the parts, and a post back reads them back.
               Day = Value.Day
               Month = Value.Month
               Year = Value.Year
           End Set
       End Property

       <Browsable(False), Bindable(False)> _
       Public Property HasDateBeenSelected() As Boolean
           Get
               Return Convert.ToBoolean(Me.ViewState("HasDateBeenSelected"))
           End Get
           Set(ByVal Value As Boolean)
               Me.ViewState("HasDateBeenSelected") = Value
           End Set
       End Property

       <Browsable(True), Bindable(False)> _
       Public Property Year() As Integer
           Get
               Return Convert.ToInt32(Me.ViewState("Year"))
           End Get
           Set(ByVal Value As Integer)
               Me.ViewState("Year") = Value
           End Set
       End Property

       <Browsable(True), Bindable(False)> _
       Public Property Month() As Integer
           Get
               Return Convert.ToInt32(Me.ViewState("Month"))
           End Get
           Set(ByVal Value As Integer)
               ' Accepts 0 as well as 1 to 12, because 0 is the value of the optional "select"
               ' entry that LoadPostData may receive.
               If Value < 0 Or Value > 12 Then
                   Throw New Exception("Month value out of valid range.")
               Else
                   Me.ViewState("Month") = Value
               End If
           End Set
       End Property

       <Browsable(True), Bindable(False)> _
       Public Property Day() As Integer
           Get
               Return Convert.ToInt32(Me.ViewState("Day"))
           End Get
           Set(ByVal Value As Integer)
               ' Accepts 0 to 31. The range does not depend on the month; LoadPostData handles a
               ' day that is too large for its month.
               If Value < 0 Or Value > 31 Then
                   Throw New Exception("Day value out of valid range.")
               Else
                   Me.ViewState("Day") = Value
               End If
           End Set
       End Property

       <Browsable(True), Bindable(False)> _
       Public Property SelectValue() As String
           Get
               Return Convert.ToString(Me.ViewState("SelectValue"))
           End Get
           Set(ByVal Value As String)
               Me.ViewState("SelectValue") = Value
           End Set
       End Property

       <Browsable(True), DefaultValue(False), Bindable(False)> _
       Public Property ShowSelectOption() As Boolean
           Get
               Return Convert.ToBoolean(Me.ViewState("ShowSelectOption"))
           End Get
           Set(ByVal Value As Boolean)
               Me.ViewState("ShowSelectOption") = Value
           End Set
       End Property

       ''' <summary>
       ''' Gives the stored date in year-month-day form through GetISODateTimeString. The setter
       ''' parses with DateTime.Parse, which uses the current culture and throws on text it cannot
       ''' read.
       ''' </summary>
       Public Property SelectedISODate() As String
           Get
               Return DateControl.GetISODateTimeString(SelectedDate)
           End Get
           Set(ByVal Value As String)
               SelectedDate = DateTime.Parse(Value)
           End Set
       End Property

       <Browsable(True)> _
       Public Property MinimumYear() As Integer
           Get
               Return Convert.ToInt32(Me.ViewState("MinimumYear"))
           End Get
           Set(ByVal Value As Integer)
               Me.ViewState("MinimumYear") = Value
           End Set
       End Property

       <Browsable(True)> _
       Public Property MaximumYear() As Integer
           Get
               Return Convert.ToInt32(Me.ViewState("MaximumYear"))
           End Get
           Set(ByVal Value As Integer)
               Me.ViewState("MaximumYear") = Value
           End Set
       End Property

       Public Sub New()
           ' These bounds set how many year options Render writes: 201, counting both ends.
           MinimumYear = Now.Year - 100
           MaximumYear = Now.Year + 100
           ' At this point nothing is stored in view state, so ShowSelectOption reads False and
           ' the parts start at today's date.
           If ShowSelectOption = False Then
               Day = Now().Day
               Month = Now().Month
               Year = Now().Year
               SelectedDate = Today()
           Else
               Day = 0
               Month = 0
               Year = 0
           End If
           Enabled = True
           ' This text is shown in the value-0 option that Render adds to each list when
           ' ShowSelectOption is set.
           SelectValue = "-- Select --"
           HasDateBeenSelected = False
       End Sub

       Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
           Dim sContent As String = ""
           Dim i As Integer
           Dim sStyle As String = ""
           Dim sStyleName As String = ""

           ' Writes each inline style pair into the div, for example "width: 100px; ".
           For Each sStyleName In Me.Style.Keys
               sStyle &= sStyleName & ": " & Me.Style(sStyleName) & "; "
           Next
           sContent &= "<div id=""" & Me.UniqueID & "Div"" style=""" & sStyle & """>" & Environment.NewLine

           'render days
           If Me.Enabled Then
               ' The day list is named with the bare UniqueID. The page calls LoadPostData only
               ' for a posted key that equals UniqueID, so this list is what makes post back
               ' handling run.
               sContent &= "<select tabindex=""" & Me.TabIndex.ToString & """ name=""" & Me.UniqueID & """ > " & Environment.NewLine
           Else
               sContent &= "<select tabindex=""" & Me.TabIndex.ToString & """ name=""" & Me.UniqueID & """ disabled=""disabled"">" & Environment.NewLine
           End If

           If ShowSelectOption = True Then
               sContent &= "    <option value=""0"">" & SelectValue & "</option>" & vbCrLf
           End If

           ' The list always offers days 1 to 31. A day past the end of the chosen month is
           ' corrected only after it is posted.
           For i = 0 To 30
               If i + 1 = Day Then
                   sContent &= "    <option selected value=""" & (i + 1).ToString & """>" & (i + 1).ToString & "</option>" & Environment.NewLine
               Else
                   sContent &= "    <option value=""" & (i + 1).ToString & """>" & (i + 1).ToString & "</option>" & Environment.NewLine
               End If
           Next
           sContent &= "</select>" & Environment.NewLine

           'render months
           If Me.Enabled Then
               sContent &= "<select name=""" & Me.UniqueID & "Month"">" & Environment.NewLine
           Else
               sContent &= "<select name=""" & Me.UniqueID & "Month"" disabled=""disabled"">" & Environment.NewLine
           End If

           If ShowSelectOption = True Then
               sContent &= "    <option value=""0"">" & SelectValue & "</option>" & vbCrLf
           End If

           ' Option values are month numbers 1 to 12, which LoadPostData reads back. MonthName
           ' supplies the full name of each month, as shown to the user.
           For i = 0 To 11
               If i + 1 = Month Then
                   sContent &= "    <option selected value=""" & (i + 1).ToString & """>" & MonthName(i + 1, False) & "</option>" & Environment.NewLine
               Else
                   sContent &= "    <option value=""" & (i + 1).ToString & """>" & MonthName(i + 1, False) & "</option>" & Environment.NewLine
               End If
           Next
           sContent &= "</select>" & Environment.NewLine

           'render years
           If Me.Enabled Then
               sContent &= "<select name=""" & Me.UniqueID & "Year"">" & Environment.NewLine
           Else
               sContent &= "<select name=""" & Me.UniqueID & "Year"" disabled=""disabled"">" & Environment.NewLine
           End If

           If ShowSelectOption = True Then
               sContent &= "    <option value=""0"">" & SelectValue & "</option>" & vbCrLf
           End If

           ' Runs inclusive from MinimumYear to MaximumYear. For example, a minimum of 1990 and a
           ' maximum of 1992 give i from 0 to 2, so the options are 1990, 1991 and 1992.
           For i = 0 To (Me.MaximumYear - Me.MinimumYear)
               If i + Me.MinimumYear = Year Then
                   sContent &= "    <option selected value=""" & (i + Me.MinimumYear).ToString & """>" & (i + Me.MinimumYear).ToString & "</option>" & Environment.NewLine
               Else
                   sContent &= "    <option value=""" & (i + Me.MinimumYear).ToString & """>" & (i + Me.MinimumYear).ToString & "</option>" & Environment.NewLine
               End If

           Next
           sContent &= "</select>" & Environment.NewLine

           sContent &= "</div>" & Environment.NewLine

           output.Write(sContent)

       End Sub

       ''' <summary>
       ''' Called by the page after LoadPostData has returned True.
       ''' </summary>
       Public Overridable Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
           OnSelectedDateChanged(EventArgs.Empty)
       End Sub

       Protected Overridable Sub OnSelectedDateChanged(ByVal e As EventArgs)
           RaiseEvent SelectedDateChanged(Me, e)
       End Sub

       ''' <summary>
       ''' A missing key converts to 0. A posted month above 12, or a day above 31, makes the part
       ''' setters throw.
       ''' </summary>
       Public Overridable Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean Implements System.Web.UI.IPostBackDataHandler.LoadPostData
           Dim newDate As Object
           Dim currentDate As Object = Me.SelectedDate

           Year = Convert.ToInt32(postCollection(Me.UniqueID & "Year"))
           Month = Convert.ToInt32(postCollection(Me.UniqueID & "Month"))
           Day = Convert.ToInt32(postCollection(Me.UniqueID))
           ' A new date is built only when all three parts are positive, so a "select" value of 0
           ' in any list leaves newDate as Nothing.
           If ((Year > 0) And (Month > 0) And (Day > 0)) Then
               ' Day 31 with month 2 becomes 28 in a non-leap year and 29 in a leap year.
               If (Day > DateTime.DaysInMonth(Year, Month)) Then
                   Day = DateTime.DaysInMonth(Year, Month)
               End If
               newDate = New DateTime(Year, Month, Day)
               HasDateBeenSelected = True
           End If

           ' When newDate is Nothing, IsDate fails and the method returns False, so SelectedDate
           ' keeps its old value. Day, Month and Year still hold the posted values. Returning True
           ' assigns the new date and queues the change event.
           If ((currentDate Is Nothing) Or (Not (currentDate.Equals(newDate)) And (IsDate(newDate)))) Then
               Me.SelectedDate = Convert.ToDateTime(newDate)
               Return True
           Else
               Return False
           End If

       End Function

       ''' <summary>
       ''' Pads the month and day to two digits; day 7 of month 3 gives "-03-07" after the year. A
       ''' time of 14:05:09 is added as " 14:05:09", in 24-hour form. At exactly midnight, only the
       ''' date part is returned.
       ''' </summary>
       Public Shared Function GetISODateTimeString(ByVal InputDate As DateTime) As String
           Dim DateTimeString As String
           DateTimeString = InputDate.Year.ToString() & "-" & InputDate.Month.ToString().PadLeft(2, Convert.ToChar("0")) & _
               "-" & InputDate.Day.ToString().PadLeft(2, Convert.ToChar("0"))
           If (InputDate.Second > 0 Or InputDate.Minute > 0 Or InputDate.Hour > 0) Then
               DateTimeString &= " " & InputDate.Hour.ToString().PadLeft(2, Convert.ToChar("0")) & ":" & _
                   InputDate.Minute.ToString().PadLeft(2, Convert.ToChar("0")) & ":" & _
                   InputDate.Second.ToString().PadLeft(2, Convert.ToChar("0"))
           End If
           Return DateTimeString
       End Function

   End Class
