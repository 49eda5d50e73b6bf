' Renders a server-side colour picker as one block of HTML tables and keeps the chosen colour in
' view state. Render writes a colour grid, a grey strip, R/G/B/L plus-and-minus buttons, a preview
' box, a text box and a lock link. PreRender registers the per-instance JavaScript those elements
' call, so the script block must be registered before the markup's startup call runs. The text box
' is named with the control's UniqueID, so its value posts back to LoadPostData. LoadPostData
' updates SelectedColour and reports whether it changed, which drives the SelectedColourChanged
' event.
Imports System.Text
Imports System.ComponentModel

''' <summary><p>ColourPicker control.</p>
''' <p>An asp.net server control providing a rich colour picker.</p>
''' </summary>
<System.Web.UI.ToolboxData("<{0}:ColourPicker runat=server></{0}:ColourPicker>"), DefaultProperty("Text")> Public Class ColourPicker
	Inherits System.Web.UI.WebControls.WebControl
	Implements System.Web.UI.IPostBackDataHandler
	#Region " Properties "
	''' <summary>
	''' Raised from RaisePostDataChangedEvent only after LoadPostData has reported that the posted
	''' colour differs from the stored one.
	''' </summary>
	Public Event SelectedColourChanged As EventHandler

	''' <summary>
	''' The setter upper-cases every value, so "#ff0000" is stored as "#FF0000". Comparisons in
	''' LoadPostData and Render rely on this, and a Nothing value makes the setter throw.
	''' </summary>
	<Browsable(True)> _
	Public Property SelectedColour() As String
		Get
			Return CType(ViewState("SelectedColour"), String)
		End Get
		Set(ByVal Value As String)
			ViewState("SelectedColour") = Value.ToUpper
		End Set
	End Property

	''' <summary>
	''' Written as the width attribute of every grid and grey-strip cell.
	''' </summary>
	<Browsable(True)> _
	Public Property CellWidth() As Integer
		Get
			Return CType(ViewState("CellWidth"), Integer)
		End Get
		Set(ByVal Value As Integer)
			ViewState("CellWidth") = Value
		End Set
	End Property

	''' <summary>
	''' Used twice: the grid and grey strip advance by this value plus one per cell, and the plus
	''' and minus buttons add or subtract exactly this value.
	''' </summary>
	<Browsable(True)> _
	Public Property ColourIncrement() As Integer
		Get
			Return CType(ViewState("ColourIncrement"), Integer)
		End Get
		Set(ByVal Value As Integer)
			ViewState("ColourIncrement") = Value
		End Set
	End Property
	
	''' <summary>
	''' Height of the colour grid table only; the grey strip is fixed at 10px.
	''' </summary>
	<Browsable(True)> _
	Public Property TableHeight() As Integer
		Get
			Return CType(ViewState("TableHeight"), Integer)
		End Get
		Set(ByVal Value As Integer)
			ViewState("TableHeight") = Value
		End Set
	End Property
	
	''' <summary>
	''' When true, PreRender registers a script that sets window.onerror to a handler returning
	''' true, which hides script errors for the whole page, not just this control.
	''' </summary>
	<Browsable(True)> _
	Public Property SuppressScriptErrors() As Boolean
		Get
			Return CType(ViewState("SuppressScriptErrors"), Boolean)
		End Get
		Set(ByVal Value As Boolean)
			ViewState("SuppressScriptErrors") = Value
		End Set
	End Property
	
	''' <summary>
	''' Shared width for the grid, the grey strip and the button row, so they line up.
	''' </summary>
	<Browsable(True)> _
	Public Property TableWidth() As Integer
		Get
			Return CType(ViewState("TableWidth"), Integer)
		End Get
		Set(ByVal Value As Integer)
			ViewState("TableWidth") = Value
		End Set
	End Property

	#End Region
	
	#Region " Utility functions "
	''' <summary>
	''' Turns a channel value into two lowercase hex digits for the server-rendered cells. Values
	''' above 255 clamp to "ff" and values of zero or below clamp to "00", so the result is always
	''' two characters.
	''' </summary>
	Private Function ConvertDecToHex(ByVal DecimalValue As Integer) As String
		If DecimalValue > 255 Then
			Return "ff"
		ElseIf DecimalValue <= 0 Then 
			Return "00"
		End If

		' These hold the high and low nibble. For 171, Floor(171/16) gives 10 and 171 Mod 16 gives
		' 11, which map to "a" and "b".
		Dim MSB, LSB As String
		Dim MSBOutput As String = "@"
		Dim LSBOutput As String = "@"

		' The / operator divides as a Double, so Floor is what drops the fraction, e.g. 254/16 =
		' 15.875 becomes 15.
		MSB = Math.Floor(DecimalValue / 16)
		LSB = DecimalValue Mod 16

		If MSB > 9 Then 
			Select Case MSB
				Case 10
					MSBOutput = "a"
				Case 11
					MSBOutput = "b"
				Case 12
					MSBOutput = "c"
				Case 13
					MSBOutput = "d"
				Case 14
					MSBOutput = "e"
				Case 15
					MSBOutput = "f"
				Case Else
					MSBOutput = "f"
			End Select
		Else
			' Nibbles 0 to 9 are their own digit, so 1 becomes "01" once joined with its high
			' nibble "0".
			MSBOutput = MSB.ToString
		End If

		If LSB > 9 Then 
			Select Case LSB
				Case 10
					LSBOutput = "a"
				Case 11
					LSBOutput = "b"
				Case 12
					LSBOutput = "c"
				Case 13
					LSBOutput = "d"
				Case 14
					LSBOutput = "e"
				Case 15
					LSBOutput = "f"
				Case Else
					LSBOutput = "f"
			End Select
		Else
			LSBOutput = LSB.ToString
		End If

		' Example: 254 gives "f" and "e", returned as "fe".
		Return MSBOutput & LSBOutput 
	End Function

	Private Function EncodeScriptString(ByVal Value As String) As String
		If Value Is Nothing Then
			Return ""
		End If
		Dim Result As New StringBuilder
		Dim c As Char
		For Each c In Value
			If Char.IsLetterOrDigit(c) OrElse c = "#"c OrElse c = " "c Then
				Result.Append(c)
			Else
				Result.Append("\u" & AscW(c).ToString("x4"))
			End If
		Next
		Return Result.ToString
	End Function
	#End Region

	#Region " Have to handle this if we're using a postback "
	''' <summary>
	''' The framework calls this when the form post carries a field matching this control. The field
	''' is read by UniqueID, the same value Render uses for the input's name. Both old and new
	''' values pass through the upper-casing setter, so a change in letter case alone returns False
	''' and raises no event.
	''' </summary>
	Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean Implements System.Web.UI.IPostBackDataHandler.LoadPostData
		Dim previousColour = SelectedColour
		Try
			' If the field is missing, the lookup yields Nothing and the setter's ToUpper throws
			' before anything is assigned. The Catch then returns False, leaving the old colour in
			' place.
			SelectedColour = postCollection(Me.UniqueID)
			Return previousColour <> SelectedColour
		Catch
			Return False
		End Try
	End Function

	''' <summary>
	''' Called by the framework only after LoadPostData returned True.
	''' </summary>
	Public Sub RaisePostDataChangedEvent() Implements System.Web.UI.IPostBackDataHandler.RaisePostDataChangedEvent
		OnSelectedColourChanged(EventArgs.Empty)
	End Sub

	''' <summary>
	''' Overridable so a derived control can act before or instead of raising the event.
	''' </summary>
	Protected Overridable Sub OnSelectedColourChanged(ByVal e As EventArgs)
		RaiseEvent SelectedColourChanged(Me, e)
	End Sub
	#End Region


	#Region " Initialise properties "
	''' <summary>
	''' These defaults are set before view-state tracking begins, so they are not stored as changes.
	''' Later page or postback values override them.
	''' </summary>
	Public Sub New()
		CellWidth = 1
		ColourIncrement = 10
		SelectedColour = "#ffffff"
		TableHeight = 150
		TableWidth = 150
		SuppressScriptErrors = True
	End Sub
	#End Region
	
	#Region " Do the rendering!! "
	''' <summary>
	''' Builds the whole control as a single string and writes it once. The base rendering is not
	''' called, so only the Style entries copied below reach the outer div. Client ids all use the
	''' "__z" + ClientID prefix so they match the functions registered in PreRender.
	''' </summary>
	Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
		Dim sb As New StringBuilder
		Dim i, j As Integer
		Dim HexString As String
		Dim InlineStyle As String = ""
		Dim StyleName As String = ""

		' Flattens each Style entry into "name: value; " text for the outer div's style attribute.
		For Each StyleName In Me.Style.Keys
			InlineStyle &= StyleName & ": " & Me.Style(StyleName) & "; "
		Next

		sb.Append("<div id=""__z" & Me.ClientID & "Div"" style=""" & InlineStyle & """>" & Environment.NewLine)
		sb.Append("<table style='border: 1px dashed #555555; font-size : 8pt; font-family: arial;' cellpadding='0' cellspacing='10'>" & Environment.NewLine)
		sb.Append("<tr>" & Environment.NewLine)
		sb.Append("<td colspan='2'>" & Environment.NewLine)
		sb.Append("<table><tr><td>" & Environment.NewLine)
		sb.Append("<table width='" & TableWidth & "'><tr><td>" & Environment.NewLine)
		' Inner table holding the colour grid. Its rows and cells come from the two nested loops
		' below.
		sb.Append("<table style='border: 1px solid #333333;' width='" & TableWidth & "' height='" & TableHeight & "' cellpadding='0' cellspacing='0'>" & Environment.NewLine)

		' Each pass adds ColourIncrement to the loop variable, and Next adds one more. With the
		' default 10 the step is 11, so i and j take 1, 12, 23 … 254, giving 24 rows of 24 cells.
		For i = 1 To 256
			sb.Append("<tr>" & Environment.NewLine)
			For j = 1 To 257
				' Red falls as j rises, blue rises with j, and green follows the row. At i = 1, j
				' = 1 this gives "#" + "fe" + "01" + "01" = "#fe0101".
				HexString = "#" & ConvertDecToHex(255 - j) & ConvertDecToHex(i) & ConvertDecToHex(j)
				' A click fixes the colour and locks the picker; hovering previews it only while
				' unlocked. The hex string goes into the handler call and into bgcolor.
				sb.Append("<td onClick=""__z" & Me.ClientID & "ClickHandler('" & HexString & "')"" onMouseOver=""__z" & Me.ClientID & "MouseOverHandler('" & HexString & "');""  width='" & CellWidth.ToString & "' bgcolor='" & HexString & "'><span width='1' height='1'></span></td>" & Environment.NewLine)
				j += ColourIncrement
			Next
			i += ColourIncrement
		Next
		sb.Append("</tr></table>")
		sb.Append("</td></tr>")
		sb.Append("<tr><td>")
		' Grey strip below the grid, using the same step as the grid columns.
		sb.Append("<table style='border: 1px solid #333333;' width='" & TableWidth.ToString & "' height='10px' cellpadding='0' cellspacing='0'>" & Environment.NewLine)
		sb.Append("<tr>")
		For j = 1 To 257
			' All three channels share j, so the cells run from "#010101" to "#fefefe" with the
			' default step.
			HexString = "#" & ConvertDecToHex(j) & ConvertDecToHex(j) & ConvertDecToHex(j)
			sb.Append("<td onClick=""__z" & Me.ClientID & "ClickHandler('" & HexString & "')"" onMouseOver=""__z" & Me.ClientID & "MouseOverHandler('" & HexString & "');""  width='" & CellWidth & "' bgcolor='" & HexString & "'><span width='1' height='1'></span></td>" & Environment.NewLine)
			j += ColourIncrement
		Next
		sb.Append("</tr></table>")
		sb.Append("</td></tr></table>")

		' Button row. The R, G and B pairs call AddColour with channel index 0, 1 or 2, and the L
		' pair calls BrightnessHandler. Each adds or subtracts ColourIncrement.
		sb.Append("<center>")
		sb.Append("<table width='" & TableWidth.ToString & "' cellpadding='0' cellspacing='1'><tr>")
		sb.Append("<td class='ColourPickerTD' colspan='2'>R</td><td class='ColourPickerTD' colspan='2'>G</td><td class='ColourPickerTD' colspan='2'>B</td><td class='ColourPickerTD' colspan='2'>L</td></tr>")
		' The second argument picks the channel that AddColour changes in the preview colour.
		sb.Append("<td width='12.5%' class='PlusMinus' align='center'><a class='LockLink' onFocus='blur();' href='JavaScript: void(0);' onClick='__z" & Me.ClientID & "AddColour(" & ColourIncrement.ToString & ", 0);'>+</a></td>" & Environment.NewLine)
		sb.Append("<td width='12.5%' class='PlusMinus' align='center'><a class='LockLink' onFocus='blur();' href='JavaScript: void(0);' onClick='__z" & Me.ClientID & "AddColour(-" & ColourIncrement.ToString & ", 0);'>-</a></td>" & Environment.NewLine)
		sb.Append("<td width='12.5%' class='PlusMinus' align='center'><a class='LockLink' onFocus='blur();' href='JavaScript: void(0);' onClick='__z" & Me.ClientID & "AddColour(" & ColourIncrement.ToString & ", 1);'>+</a></td>" & Environment.NewLine)
		sb.Append("<td width='12.5%' class='PlusMinus' align='center'><a class='LockLink' onFocus='blur();' href='JavaScript: void(0);' onClick='__z" & Me.ClientID & "AddColour(-" & ColourIncrement.ToString & ", 1);'>-</a></td>" & Environment.NewLine)
		sb.Append("<td width='12.5%' class='PlusMinus' align='center'><a class='LockLink' onFocus='blur();' href='JavaScript: void(0);' onClick='__z" & Me.ClientID & "AddColour(" & ColourIncrement.ToString & ", 2);'>+</a></td>" & Environment.NewLine)
		sb.Append("<td width='12.5%' class='PlusMinus' align='center'><a class='LockLink' onFocus='blur();' href='JavaScript: void(0);' onClick='__z" & Me.ClientID & "AddColour(-" & ColourIncrement.ToString & ", 2);'>-</a></td>" & Environment.NewLine)
		' BrightnessHandler changes all three channels at once, but only while the picker is
		' locked.
		sb.Append("<td width='12.5%' class='PlusMinus' align='center'><a class='LockLink' onFocus='blur();' href='JavaScript: void(0);' onClick='__z" & Me.ClientID & "BrightnessHandler(this," & ColourIncrement.ToString & ");'>+</a></td>" & Environment.NewLine)
		sb.Append("<td width='12.5%' class='PlusMinus' align='center'><a class='LockLink' onFocus='blur();' href='JavaScript: void(0);' onClick='__z" & Me.ClientID & "BrightnessHandler(this,-" & ColourIncrement.ToString & ");'>-</a></td>" & Environment.NewLine)
		sb.Append("</tr></table>")
		sb.Append("</center>")

		sb.Append("</td></tr></table>" & Environment.NewLine)
		sb.Append("</td>" & Environment.NewLine)
		sb.Append("</tr>" & Environment.NewLine)

		sb.Append("<tr>" & Environment.NewLine)

		sb.Append("<td valign='top' align='right' width='35'>" & Environment.NewLine)
		' Preview box. The client script both reads and writes its background colour, and
		' GetColour parses it back into channels.
		sb.Append("   <div width='30' height='30' id='__z" & Me.ClientID & "ColourPreview' style='border : 1px solid #333333; width : 30px; height : 30px;'>&nbsp;</div>" & Environment.NewLine)
		sb.Append("</td>" & Environment.NewLine)
		sb.Append("<td valign='top'>" & Environment.NewLine)
		' This is the field that posts back, so its id and name are the UniqueID that LoadPostData
		' reads. HtmlEncode handles markup characters, and the extra Replace turns apostrophes
		' into &#39; so they cannot close the single-quoted attribute.
		sb.Append("	<input size='8' onChange='__z" & Me.ClientID & "TextBoxHandler(this)' onFocus='select();' style='font-family: courier; text-transform: uppercase; border=1px solid #333333;' id='" & Me.UniqueID & "' name='" & Me.UniqueID & "' value='" & System.Web.HttpUtility.HtmlEncode(SelectedColour).Replace("'", "&#39;") & "'></input><br />" & Environment.NewLine)
		' Clicking toggles the lock. The inner div's id is what LockStatus rewrites to "Locked" or
		' "Unlocked".
		sb.Append("	<a class='LockLink' href='JavaScript: __z" & Me.ClientID & "LockReverse();'><div id='__z" & Me.ClientID & "'>Unlocked</div></a>" & Environment.NewLine)
		sb.Append("</td>" & Environment.NewLine)
		sb.Append("</tr>" & Environment.NewLine)
		sb.Append("</table>" & Environment.NewLine & Environment.NewLine)
		sb.Append("</div>" & Environment.NewLine)

		' A white selection, including the constructor default, emits no startup call. The preview
		' then starts empty and the status reads "Unlocked".
		If SelectedColour.ToUpper.Trim <> "#FFFFFF" Then
			sb.Append("<script language=""JavaScript""><!--" & Environment.NewLine)
			' Placed after the markup so the preview and text box exist when it runs. It replays a
			' click, which paints the preview, fills the text box and locks the picker.
			sb.Append("__z" & Me.ClientID & "ClickHandler('" & EncodeScriptString(SelectedColour) & "');" & Environment.NewLine)
			sb.Append("//--></script>" & Environment.NewLine & Environment.NewLine)
		End If

		output.Write(sb.ToString)
	End Sub

	#End Region

	#Region " Render required scripts "
	''' <summary>
	''' Registers the script, the optional error suppression and the styles before rendering.
	''' Render's markup calls functions that only exist once this block has been registered.
	''' </summary>
	Private Sub ColourPicker_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
		' Keyed by ClientID, so each picker instance registers its own prefixed copy of the
		' functions, and a second registration for the same instance is skipped.
		If Page.IsClientScriptBlockRegistered(Me.ClientID & "Script") = False Then
			Dim sb As New StringBuilder

			sb.Append("" & Environment.NewLine)
			sb.Append("<script language='JavaScript'><!--" & Environment.NewLine)
			' GlobalValue tracks the last colour applied, and bLocked decides whether hovering may
			' change it. The handlers below share both variables.
			sb.Append("	var __z" & Me.ClientID & "GlobalValue;		// GlobalValue" & Environment.NewLine)
			sb.Append("	var __z" & Me.ClientID & "bLocked = false;	// bLocked" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("	// JavaScript function to convert a decimal number to hexadecimal" & Environment.NewLine)
			sb.Append("	// By Sam Taylor (www.colourtools.example) " & Environment.NewLine)
			' Client-side counterpart of ConvertDecToHex with the same clamping. Its digits above
			' 9 come out upper-case, and it also accepts numeric strings such as " 16" from
			' GetColour, because the comparisons and arithmetic coerce them to numbers.
			sb.Append("	function __z" & Me.ClientID & "ConvertDecToHex(intInput) " & Environment.NewLine)
			sb.Append("	{" & Environment.NewLine)
			sb.Append("       if(intInput > 255)" & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			sb.Append("			return ""ff"";" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("            if(intInput <= 0) " & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			sb.Append("			return ""00"";" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("		var i =0;" & Environment.NewLine)
			sb.Append("		var MSB, LSB;" & Environment.NewLine)
			sb.Append("		var MSBOutput = ""@"";" & Environment.NewLine)
			sb.Append("		var LSBOutput = ""@"";" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("		var TempChar = """";" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("		MSB = Math.floor(intInput / 16);" & Environment.NewLine)
			sb.Append("		LSB = intInput % 16;" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("                if(MSB > 9) " & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			' Letters are made by stepping the character code up from "@" once per value above 9.
			' For 10 the loop runs once and gives "A"; for 15 it runs six times and gives "F".
			sb.Append("			for(i=9; i<MSB; i++) " & Environment.NewLine)
			sb.Append("			{" & Environment.NewLine)
			sb.Append("				TempChar = String.fromCharCode(MSBOutput.charCodeAt(0) + 1);" & Environment.NewLine)
			sb.Append("				MSBOutput = TempChar;" & Environment.NewLine)
			sb.Append("				TempChar = """";" & Environment.NewLine)
			sb.Append("			}" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("		else " & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			sb.Append("		MSBOutput = MSB;" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("       if(LSB > 9) " & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			sb.Append("			for(i=9; i<LSB; i++) " & Environment.NewLine)
			sb.Append("			{" & Environment.NewLine)
			sb.Append("				TempChar = String.fromCharCode(LSBOutput.charCodeAt(0) + 1);" & Environment.NewLine)
			sb.Append("				LSBOutput = TempChar;" & Environment.NewLine)
			sb.Append("				TempChar = """";" & Environment.NewLine)
			sb.Append("			}" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("		else " & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			sb.Append("		LSBOutput = LSB;" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("		return MSBOutput.toString() + LSBOutput.toString();		" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("	// JavaScript function to convert a Hexadecimal number" & Environment.NewLine)
			sb.Append("	// to decimal.  By Sam Taylor (www.colourtools.example) " & Environment.NewLine)
			' Parses a hex pair case-insensitively, e.g. "FE" gives 254. An empty string returns
			' 0.
			sb.Append("	function __z" & Me.ClientID & "ConvertHexToDec(sInput) " & Environment.NewLine)
			sb.Append("	{" & Environment.NewLine)
			sb.Append("        if(sInput.length > 0) " & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			sb.Append("			sInput = sInput.toUpperCase();" & Environment.NewLine)
			sb.Append("            if(eval(sInput <= 0)) " & Environment.NewLine)
			sb.Append("			{" & Environment.NewLine)
			sb.Append("				sInput = 0;" & Environment.NewLine)
			sb.Append("			}" & Environment.NewLine)
			sb.Append("			return parseInt(sInput,16);" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("            else" & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			sb.Append("			return 0;" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("	// This function increments / decrements the brightness of each element of the " & Environment.NewLine)
			sb.Append("	// hex RGB by the iIncrement value (can be negative)" & Environment.NewLine)
			' Shifts all three channels by iIncrement, clamping each to 0 to 255. sInput is only
			' checked for length; the channels come from the preview box through GetColour.
			sb.Append("	function __z" & Me.ClientID & "IncrementColour(sInput, iIncrement) " & Environment.NewLine)
			sb.Append("	{" & Environment.NewLine)
			sb.Append("		var i;" & Environment.NewLine)
			sb.Append("		var vaRGB = ["""", """", """"];" & Environment.NewLine)
			sb.Append("		var iGreen;" & Environment.NewLine)
			sb.Append("		var iBlue;" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("        if(sInput.length < 6) " & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			sb.Append("			return sInput;" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("       var RGBValues = __z" & Me.ClientID & "GetColour()" & Environment.NewLine)
			sb.Append("		vaRGB[0] = RGBValues[0];" & Environment.NewLine)
			sb.Append("		vaRGB[1] = RGBValues[1];" & Environment.NewLine)
			sb.Append("		vaRGB[2] = RGBValues[2];" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("		for(i=0; i<vaRGB.length; i++) " & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			' Example with preview #F0F0F0 and +10: 240 becomes 250, giving "FA", so #FAFAFA. At
			' 250, adding 10 gives 260, which clamps to 255 and gives "FF".
			sb.Append("			vaRGB[i] = eval(__z" & Me.ClientID & "ConvertHexToDec(vaRGB[i]) + iIncrement);" & Environment.NewLine)
			sb.Append("			if(vaRGB[i] < 0) " & Environment.NewLine)
			sb.Append("			{" & Environment.NewLine)
			sb.Append("				vaRGB[i] = 0;" & Environment.NewLine)
			sb.Append("			}" & Environment.NewLine)
			sb.Append("			if(vaRGB[i] > 255) " & Environment.NewLine)
			sb.Append("			{" & Environment.NewLine)
			sb.Append("				vaRGB[i] = 255;" & Environment.NewLine)
			sb.Append("			}" & Environment.NewLine)
			sb.Append("			vaRGB[i] = __z" & Me.ClientID & "ConvertDecToHex(vaRGB[i]);" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("		return ""#"" + vaRGB[0] + vaRGB[1] + vaRGB[2];" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("	// This function adds an increment of colour (0,1,2) (red, green, blue)" & Environment.NewLine)
			sb.Append("	// to the colour." & Environment.NewLine)
			' Changes one channel of the preview colour, then writes the result to the preview,
			' GlobalValue and the text box. Unlike brightness, it works whether or not the picker
			' is locked.
			sb.Append("	function __z" & Me.ClientID & "AddColour(iIncrement, iColour, bAdd) " & Environment.NewLine)
			sb.Append("	{" & Environment.NewLine)
			sb.Append("        if(true) " & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			sb.Append("			var i;" & Environment.NewLine)
			sb.Append("			var vaRGB = ["""", """", """"];" & Environment.NewLine)
			sb.Append("			var iGreen;" & Environment.NewLine)
			sb.Append("			var iBlue;" & Environment.NewLine)
			sb.Append("			var sInput = document.getElementById('__z" & Me.ClientID & "ColourPreview').style.backgroundColor;" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			' Before any colour is shown, the preview background is an empty string, so the
			' buttons do nothing.
			sb.Append("           if(sInput.length < 6) " & Environment.NewLine)
			sb.Append("			{" & Environment.NewLine)
			sb.Append("				return sInput;" & Environment.NewLine)
			sb.Append("			}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("           var RGBValues = __z" & Me.ClientID & "GetColour()" & Environment.NewLine)
			sb.Append("		    vaRGB[0] = RGBValues[0];" & Environment.NewLine)
			sb.Append("		    vaRGB[1] = RGBValues[1];" & Environment.NewLine)
			sb.Append("		    vaRGB[2] = RGBValues[2];" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			' No clamp here. ConvertDecToHex turns anything over 255 into "ff" and anything at or
			' below 0 into "00". Example: red 250 with +10 gives 260, which becomes "ff".
			sb.Append("			vaRGB[iColour] = eval(__z" & Me.ClientID & "ConvertHexToDec(vaRGB[iColour]) + iIncrement);" & Environment.NewLine)
			sb.Append("			vaRGB[iColour] = __z" & Me.ClientID & "ConvertDecToHex(vaRGB[iColour]);" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("			var NewBackgroundColour = ""#"" + vaRGB[0] + vaRGB[1] + vaRGB[2];" & Environment.NewLine)
			sb.Append("			document.getElementById('__z" & Me.ClientID & "ColourPreview').style.backgroundColor = NewBackgroundColour;" & Environment.NewLine)
			sb.Append("			__z" & Me.ClientID & "GlobalValue = NewBackgroundColour;" & Environment.NewLine)
			sb.Append("			document.getElementById('" & Me.UniqueID & "').value = NewBackgroundColour;" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("	// This handles the mouse over event of the colour chart area." & Environment.NewLine)
			sb.Append("	function __z" & Me.ClientID & "MouseOverHandler(sValue) " & Environment.NewLine)
			sb.Append("	{" & Environment.NewLine)
			' Hovering previews a colour only while unlocked. Because it also writes the text box
			' and the stored value, the last hovered colour is what posts back and what a lock by
			' the status link keeps.
			sb.Append("		if(__z" & Me.ClientID & "bLocked == false) " & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			sb.Append("			__z" & Me.ClientID & "GlobalValue = sValue;" & Environment.NewLine)
			sb.Append("			document.getElementById('" & Me.UniqueID & "').value = sValue;" & Environment.NewLine)
			sb.Append("			document.getElementById('__z" & Me.ClientID & "ColourPreview').style.backgroundColor = sValue;" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("       else" & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			sb.Append("			// Do nothing..." & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("	// This handles the click event of the colour chart area." & Environment.NewLine)
			' Fixes a colour. Locking first stops the next hover from overwriting the value just
			' chosen.
			sb.Append("	function __z" & Me.ClientID & "ClickHandler(sValue) " & Environment.NewLine)
			sb.Append("	{" & Environment.NewLine)
			sb.Append("		__z" & Me.ClientID & "GlobalValue = sValue;" & Environment.NewLine)
			sb.Append("		__z" & Me.ClientID & "Lock();" & Environment.NewLine)
			sb.Append("		document.getElementById('" & Me.UniqueID & "').value = sValue;" & Environment.NewLine)
			sb.Append("		document.getElementById('__z" & Me.ClientID & "ColourPreview').style.backgroundColor = sValue;" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("	// This handles the brightness adjustments." & Environment.NewLine)
			' Acts only while locked, so brightness always adjusts a colour that was clicked,
			' typed or locked in.
			sb.Append("	function __z" & Me.ClientID & "BrightnessHandler(objBrightnessControl, iIncrement) " & Environment.NewLine)
			sb.Append("	{" & Environment.NewLine)
			sb.Append("		if(__z" & Me.ClientID & "bLocked == true) " & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			sb.Append("			// alert(IncrementColour(__z" & Me.ClientID & "GlobalValue, iIncrement));" & Environment.NewLine)
			sb.Append("			var NewBackgroundColour = __z" & Me.ClientID & "IncrementColour(__z" & Me.ClientID & "GlobalValue, iIncrement);" & Environment.NewLine)
			sb.Append("			document.getElementById('__z" & Me.ClientID & "ColourPreview').style.backgroundColor = NewBackgroundColour;" & Environment.NewLine)
			sb.Append("			__z" & Me.ClientID & "GlobalValue = NewBackgroundColour;" & Environment.NewLine)
			sb.Append("			document.getElementById('" & Me.UniqueID & "').value = NewBackgroundColour;" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("	// This handles if the user puts anything into the textbox." & Environment.NewLine)
			' Runs when the typed value changes and always locks. Only a 7-character value
			' starting with '#' updates the preview and GlobalValue. Anything else stays in the
			' text box and is still what posts back.
			sb.Append("	function __z" & Me.ClientID & "TextBoxHandler(objTextBox) " & Environment.NewLine)
			sb.Append("	{" & Environment.NewLine)
			sb.Append("		__z" & Me.ClientID & "Lock();" & Environment.NewLine)
			sb.Append("		var NewBackgroundColour = objTextBox.value;" & Environment.NewLine)
			sb.Append("       if(objTextBox.value.length == 7 && objTextBox.value.substr(0,1) == '#')" & Environment.NewLine)
			sb.Append("       {" & Environment.NewLine)
			sb.Append("		    document.getElementById('__z" & Me.ClientID & "ColourPreview').style.backgroundColor = NewBackgroundColour;" & Environment.NewLine)
			sb.Append("		    __z" & Me.ClientID & "GlobalValue = NewBackgroundColour;" & Environment.NewLine)
			sb.Append("       }" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("	// This group of functions sets the lock status so that you can actually set a colour.	" & Environment.NewLine)
			' Unlock, Lock and LockReverse change bLocked and then refresh the status text through
			' LockStatus.
			sb.Append("	function __z" & Me.ClientID & "Unlock() " & Environment.NewLine)
			sb.Append("	{" & Environment.NewLine)
			sb.Append("		__z" & Me.ClientID & "bLocked = false;" & Environment.NewLine)
			sb.Append("		__z" & Me.ClientID & "LockStatus();" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("	function __z" & Me.ClientID & "Lock() " & Environment.NewLine)
			sb.Append("	{" & Environment.NewLine)
			sb.Append("		__z" & Me.ClientID & "bLocked = true;" & Environment.NewLine)
			sb.Append("		__z" & Me.ClientID & "LockStatus();" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("	function __z" & Me.ClientID & "LockReverse() " & Environment.NewLine)
			sb.Append("	{" & Environment.NewLine)
			sb.Append("        if(__z" & Me.ClientID & "bLocked) " & Environment.NewLine)
			sb.Append("		{ " & Environment.NewLine)
			sb.Append("			__z" & Me.ClientID & "Unlock();" & Environment.NewLine)
			sb.Append("			__z" & Me.ClientID & "LockStatus();" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("       else" & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			sb.Append("			__z" & Me.ClientID & "Lock();" & Environment.NewLine)
			sb.Append("			__z" & Me.ClientID & "LockStatus();" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			' Writes the lock state into the div inside the lock link.
			sb.Append("	function __z" & Me.ClientID & "LockStatus() " & Environment.NewLine)
			sb.Append("	{" & Environment.NewLine)
			sb.Append("        if(__z" & Me.ClientID & "bLocked) " & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			sb.Append("			document.getElementById('__z" & Me.ClientID & "').innerHTML = ""Locked"";" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("        else" & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			sb.Append("			document.getElementById('__z" & Me.ClientID & "').innerHTML = ""Unlocked"";" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("// This returns the current colour in the background..." & Environment.NewLine)
			' Returns the preview colour as three two-digit hex strings. Browsers where
			' document.all exists are expected to report "#rrggbb"; other browsers are expected to
			' report "rgb(r, g, b)".
			sb.Append("function __z" & Me.ClientID & "GetColour()" & Environment.NewLine)
			sb.Append("{" & Environment.NewLine)
			sb.Append("	var sInput = document.getElementById('__z" & Me.ClientID & "ColourPreview').style.backgroundColor;" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("	// Netscape returns RGB, IE returns hex..." & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("   var vaRGB = ['', '', ''];" & Environment.NewLine)
			' This branch assumes a '#' followed by six hex digits and slices two characters per
			' channel.
			sb.Append("	if(document.all)" & Environment.NewLine)
			sb.Append("	{" & Environment.NewLine)
			sb.Append("		//thisbrowser='ie'" & Environment.NewLine)
			sb.Append("		vaRGB[0] = sInput.substr(1, 2);" & Environment.NewLine)
			sb.Append("		vaRGB[1] = sInput.substr(3, 2);" & Environment.NewLine)
			sb.Append("		vaRGB[2] = sInput.substr(5, 2);" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("	else " & Environment.NewLine)
			sb.Append("	{" & Environment.NewLine)
			sb.Append("		if(!document.all) // && document.getElementById" & Environment.NewLine)
			sb.Append("		{" & Environment.NewLine)
			sb.Append("			//thisbrowser='NN6';" & Environment.NewLine)
			' Dropping "rgb(" and ")" leaves the numbers. For "rgb(255, 0, 16)", substr(4, 10)
			' gives "255, 0, 16", which splits and converts to "FF", "00" and "10".
			sb.Append("			var RGBString = sInput.substr(4,sInput.length - 5).split(',');" & Environment.NewLine)
			sb.Append("					" & Environment.NewLine)
			sb.Append("			vaRGB[0] = __z" & Me.ClientID & "ConvertDecToHex(RGBString[0])" & Environment.NewLine)
			sb.Append("			vaRGB[1] = __z" & Me.ClientID & "ConvertDecToHex(RGBString[1])" & Environment.NewLine)
			sb.Append("			vaRGB[2] = __z" & Me.ClientID & "ConvertDecToHex(RGBString[2])" & Environment.NewLine)
			sb.Append("		}" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("	return vaRGB;" & Environment.NewLine)
			sb.Append("}" & Environment.NewLine)
			sb.Append("//--></script>" & Environment.NewLine)

			Page.RegisterClientScriptBlock(Me.ClientID & "Script", sb.ToString)
			sb = Nothing
		End If

		' This block has no IsClientScriptBlockRegistered check. A repeated key is ignored by
		' RegisterClientScriptBlock, so it is still added only once per instance.
		If SuppressScriptErrors Then
			Dim sb As New StringBuilder
			sb.Append("<script language=""JavaScript""><!--" & Environment.NewLine)
			sb.Append("function handleError() {" & Environment.NewLine)
			sb.Append("   return true;" & Environment.NewLine)
			sb.Append("}" & Environment.NewLine)
			sb.Append(Environment.NewLine)
			sb.Append("window.onerror = handleError;" & Environment.NewLine & Environment.NewLine)
			sb.Append("//--></script>" & Environment.NewLine & Environment.NewLine)

			Page.RegisterClientScriptBlock(Me.ClientID & "Suppression", sb.ToString)
			sb = Nothing
		End If

		' The class names are global, so each instance emits the same rules under its own key.
		' Both the markup's buttons and the lock link use them.
		If Page.IsClientScriptBlockRegistered(Me.ClientID & "Styles") = False Then
			Dim sb As New StringBuilder
			sb.Append("<style type='text/css'>" & Environment.NewLine)
			sb.Append("	.ColourPickerTD {" & Environment.NewLine)
			sb.Append("		font-size : 8pt;" & Environment.NewLine)
			sb.Append("		font-family : arial;" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("	.LockLink {" & Environment.NewLine)
			sb.Append("		text-decoration : none;" & Environment.NewLine)
			sb.Append("       color:blue;" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("	.LockLink:hover {" & Environment.NewLine)
			sb.Append("		text-decoration : underline;" & Environment.NewLine)
			sb.Append("       color:red;" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("" & Environment.NewLine)
			sb.Append("	.PlusMinus {" & Environment.NewLine)
			sb.Append("		border : 1px solid #AAAAAA;" & Environment.NewLine)
			sb.Append("		font-family : courier, courier new;" & Environment.NewLine)
			sb.Append("		padding-bottom : 2px;" & Environment.NewLine)
			sb.Append("		padding-left : 0px;" & Environment.NewLine)
			sb.Append("		margin-right : 1px;" & Environment.NewLine)
			sb.Append("	}" & Environment.NewLine)
			sb.Append("</style>" & Environment.NewLine & Environment.NewLine)

			Page.RegisterClientScriptBlock(Me.ClientID & "Styles", sb.ToString)
			sb = Nothing
		End If
	End Sub
	#End Region
End Class
