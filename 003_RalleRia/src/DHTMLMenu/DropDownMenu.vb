' Server control that writes a DHTML drop-down menu as raw HTML and registers the styles and
' script it needs. OnPreRender registers the colour scheme or an external stylesheet link, the
' shared menu script read from an embedded resource, and a per-instance startup script that
' creates the client object. Render then builds all markup in one StringBuilder: the header table,
' a hidden div per header, and sub-menu divs reached by recursion through DrawOutSubMenus. Markup
' and script connect only through generated ids and the client object name, so both sides must
' derive them from UniqueID with colons stripped.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI

Namespace DHTMLMenu
	''' <summary>
	''' Renders a header table, then one hidden div per header menu, then every nested sub-menu as a
	''' further sibling div. All client handlers call a script object named __RalleRia_Menu followed
	''' by UniqueID with colons removed.
	''' </summary>
	<ToolboxData("<{0}:DropDownMenu runat=server></{0}:DropDownMenu>"), ParseChildren(True), DefaultProperty("Menus")> _
	Public Class DropDownMenu : Inherits System.Web.UI.WebControls.WebControl

#Region " Enumerators "
		Public Enum Orientation
			Horizontal = 0
			Vertical = 1
		End Enum

		Public Enum MenuAction
			OnClick = 0
			OnMouseOver = 1
		End Enum
#End Region

#Region " Private Members "
		Private _ExternalStyleSheet As String = String.Empty
		Private _OnShowFunctionName As String = String.Empty
		Private _OnHideFunctionName As String = String.Empty
		Private _OffsetX As Integer = 0
		Private _OffsetY As Integer = -1
		''' <summary>
		''' Used only by the horizontal header table, together with _Cellspacing; the vertical table
		''' hard-codes cellpadding and cellspacing to 0.
		''' </summary>
		Private _Cellpadding As Integer = 0
		Private _Cellspacing As Integer = 10
		''' <summary>
		''' Inline style for the horizontal header table only; the vertical layout serialises the
		''' control's own Style collection instead.
		''' </summary>
		Private _TableStyle As String = ""
		''' <summary>
		''' Its enum name, such as 'Horizontal', is passed as a string to showHideMenu and
		''' showSubMenu, so renaming a member changes what the client script receives.
		''' </summary>
		Private _MenuStyle As Orientation = Orientation.Horizontal
		Private _MenuActivator As MenuAction = MenuAction.OnClick
		''' <summary>
		''' GetInlineStyleSheet is called on this scheme only when ExternalStyleSheet is empty.
		''' </summary>
		Private _ColourScheme As IDropDownColourScheme = New BlueDropDownColourScheme()
		Private _Menus As New MenuCollection()
#End Region

#Region " Public Properties "
		Public Property ExternalStyleSheet() As String
			Get
				Return _ExternalStyleSheet
			End Get
			Set(ByVal Value As String)
				_ExternalStyleSheet = Value
			End Set
		End Property

		''' <summary>
		''' Name of a page script function. When set, it is called with the target div id just
		''' before each showHideMenu or showSubMenu call.
		''' </summary>
		Public Property OnShowFunctionName() As String
			Get
				Return _OnShowFunctionName
			End Get
			Set(ByVal Value As String)
				_OnShowFunctionName = Value
			End Set
		End Property

		''' <summary>
		''' When set, a call to this function passing menus[i] is substituted into the shared
		''' script's ##ON_HIDE_FUNCTION## placeholder; otherwise a script comment goes there.
		''' </summary>
		Public Property OnHideFunctionName() As String
			Get
				Return _OnHideFunctionName
			End Get
			Set(ByVal Value As String)
				_OnHideFunctionName = Value
			End Set
		End Property

		''' <summary>
		''' Written both into the shared script's ##OFFSETX## placeholder and onto the per-instance
		''' client object in the startup script; OffsetY is handled the same way.
		''' </summary>
		Public Property OffsetX() As Integer
			Get
				Return _OffsetX
			End Get
			Set(ByVal Value As Integer)
				_OffsetX = Value
			End Set
		End Property

		Public Property OffsetY() As Integer
			Get
				Return _OffsetY
			End Get
			Set(ByVal Value As Integer)
				_OffsetY = Value
			End Set
		End Property

		Public Property Cellpadding() As Integer
			Get
				Return _Cellpadding
			End Get
			Set(ByVal Value As Integer)
				_Cellpadding = Value
			End Set
		End Property

		Public Property Cellspacing() As Integer
			Get
				Return _Cellspacing
			End Get
			Set(ByVal Value As Integer)
				_Cellspacing = Value
			End Set
		End Property

		Public Property TableStyle() As String
			Get
				Return _TableStyle
			End Get
			Set(ByVal Value As String)
				_TableStyle = Value
			End Set
		End Property

		Public Property MenuStyle() As Orientation
			Get
				Return _MenuStyle
			End Get
			Set(ByVal Value As Orientation)
				_MenuStyle = Value
			End Set
		End Property

		Public Property MenuActivator() As MenuAction
			Get
				Return _MenuActivator
			End Get
			Set(ByVal Value As MenuAction)
				_MenuActivator = Value
			End Set
		End Property

		Public Property ColourScheme() As IDropDownColourScheme
			Get
				Return _ColourScheme
			End Get
			Set(ByVal Value As IDropDownColourScheme)
				_ColourScheme = Value
			End Set
		End Property

		''' <summary>
		''' Read-only, so callers fill this collection rather than replace it; with
		''' ParseChildren(True) and DefaultProperty("Menus"), the control's inner markup populates
		''' it.
		''' </summary>
		Public ReadOnly Property Menus() As MenuCollection
			Get
				Return _Menus
			End Get
		End Property
#End Region

		''' <summary>
		''' Counter numbers the headers. The second loop must walk _Menus in the same order so that
		''' header n opens the div with id RalleRia_Menu&lt;uid&gt;_Menu&lt;n&gt;.
		''' </summary>
		Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
			Dim Counter As Integer = 0
			If Not _Menus Is Nothing Then
				Dim sbOutput As New Text.StringBuilder()
				Dim CurrentStyle As String = ""
				Dim tmpStyle As String = ""
				' Serialises the control's Style as 'key: value; ' pairs, e.g. color red and width
				' 120px give 'color: red; width: 120px; '.
				For Each tmpStyle In Me.Style.Keys
					CurrentStyle &= tmpStyle & ": " & Me.Style(tmpStyle) & "; "
				Next

				Select Case _MenuStyle
					Case Orientation.Horizontal
						sbOutput.Append("<table name=""Menu Headers"" cellpadding=" & _Cellpadding & " cellspacing=" & _Cellspacing & " style=""" & _TableStyle & """>" & Environment.NewLine)
						sbOutput.Append("<tr>" & Environment.NewLine)

						For Each headerMenu As Menu In _Menus
							' A header with no items becomes a plain link to Href that only
							' toggles its own hover class. Counter still advances, and the div
							' loop still writes an empty div for it, so later headers keep their
							' numbers.
							If headerMenu.MenuItems.Count = 0 Then
								sbOutput.Append("<th class=""RalleRia_Menu_TableHeader"" onMouseOver=""document.selection.empty(); this.className = 'RalleRia_Menu_TableHeaderLink_MouseOver';"" onMouseOut=""this.className = 'RalleRia_Menu_TableHeaderLink';"" onClick=""document.location.href='" & headerMenu.Href & "';"" onFocus=""document.selection.empty();"" onSelect=""document.selection.empty();"">" & headerMenu.Name & "</th>" & Environment.NewLine)
							Else
								' The header decrements mouseStatus on leave and increments it on
								' enter in both activation modes, matching the increment and
								' decrement pair on each dropped div.
								sbOutput.Append("<th class=""RalleRia_Menu_TableHeader"" onMouseOut=""__RalleRia_Menu" & UniqueID.Replace(":", "") & ".mouseStatus--; this.className = 'RalleRia_Menu_TableHeader';""")
								' Each branch leaves one attribute open. OnClick opens onClick, so
								' the show calls appended next run on click; otherwise onMouseOver
								' stays open, and Href navigation, if any, goes into onClick. The
								' showHideMenu append writes the closing quote, so it must stay
								' last.
								Select Case _MenuActivator
									Case MenuAction.OnClick
										sbOutput.Append(" onMouseOver=""__RalleRia_Menu" & UniqueID.Replace(":", "") & ".mouseStatus++; this.className = 'RalleRia_Menu_TableHeader_MouseOver';"" onClick=""")
									Case Else
										If headerMenu.Href.Length > 0 Then
											sbOutput.Append(" onClick=""document.location.href='" & headerMenu.Href & "'"" ")
										End If

										sbOutput.Append(" onMouseOver=""__RalleRia_Menu" & UniqueID.Replace(":", "") & ".mouseStatus++; this.className = 'RalleRia_Menu_TableHeader_MouseOver'; ")
								End Select

								If _OnShowFunctionName.Length > 0 Then
									' Example: UniqueID 'ctl0:Nav' and Counter 2 give
									' 'RalleRia_Menuctl0Nav_Menu2', the id the div loop writes on
									' the third div.
									sbOutput.Append(_OnShowFunctionName & "('RalleRia_Menu" & UniqueID.Replace(":", "") & "_Menu" & Counter.ToString() & "'); ")
								End If

								sbOutput.Append("__RalleRia_Menu" & UniqueID.Replace(":", "") & ".showHideMenu(this, 'RalleRia_Menu" & UniqueID.Replace(":", "") & "_Menu" & Counter.ToString() & "', '" & _MenuStyle.ToString() & "');""")
								sbOutput.Append(" onFocus=""document.selection.empty();"" onSelect=""document.selection.empty();"">")
								sbOutput.Append(headerMenu.Name)
								sbOutput.Append("</th>" & Environment.NewLine)
							End If
							Counter = Counter + 1
						Next
						sbOutput.Append("</tr>" & Environment.NewLine)
						sbOutput.Append("</table>" & Environment.NewLine)

					Case Orientation.Vertical
						' Each vertical header gets its own row. Unlike the horizontal layout,
						' these header handlers never change mouseStatus.
						sbOutput.Append("<table name=""Menu Headers"" cellpadding=0 cellspacing=0 style=""" & CurrentStyle & """>" & Environment.NewLine)

						For Each headerMenu As Menu In _Menus
							sbOutput.Append("<tr>" & Environment.NewLine)
							If headerMenu.MenuItems.Count = 0 Then
								sbOutput.Append("<th class=""RalleRia_Menu_TableHeader"" onMouseOver=""document.selection.empty(); this.className = 'RalleRia_Menu_TableHeaderLink_MouseOver';"" onMouseOut=""this.className = 'RalleRia_Menu_TableHeaderLink';"" onClick=""document.location.href='" & headerMenu.Href & "';"" onFocus=""document.selection.empty();"" onSelect=""document.selection.empty();"">" & headerMenu.Name & "</th>" & Environment.NewLine)
							Else
								sbOutput.Append("<th class=""RalleRia_Menu_TableHeader"" onMouseOut=""this.className = 'RalleRia_Menu_TableHeader';""")
								Select Case _MenuActivator
									Case MenuAction.OnClick
										sbOutput.Append(" onMouseOver=""this.className = 'RalleRia_Menu_TableHeader_MouseOver';"" onClick=""")
									Case Else
										If headerMenu.Href.Length > 0 Then
											sbOutput.Append(" onClick=""document.location.href='" & headerMenu.Href & "';"" ")
										End If

										sbOutput.Append(" onMouseOver=""this.className = 'RalleRia_Menu_TableHeader_MouseOver'; ")
								End Select
								If _OnShowFunctionName.Length > 0 Then
									sbOutput.Append(_OnShowFunctionName & "('RalleRia_Menu" & UniqueID.Replace(":", "") & "_Menu" & Counter.ToString() & "'); ")
								End If

								sbOutput.Append("__RalleRia_Menu" & UniqueID.Replace(":", "") & ".showHideMenu(this, 'RalleRia_Menu" & UniqueID.Replace(":", "") & "_Menu" & Counter.ToString() & "', '" & _MenuStyle.ToString() & "');""")
								sbOutput.Append(" onFocus=""document.selection.empty();"" onSelect=""document.selection.empty();"">")
								' Add a highlight link that will be visible at all times
								If headerMenu.Href.Length > 0 Then
									sbOutput.Append("<a class=""CTableHeaderLink"" href=""" & headerMenu.Href & """>" & "_" & headerMenu.Name & "_</a>")
								Else
									sbOutput.Append(headerMenu.Name)
								End If
								sbOutput.Append("</th>" & Environment.NewLine)
							End If
							sbOutput.Append("</tr>" & Environment.NewLine)
							Counter = Counter + 1
						Next

						sbOutput.Append("</table>" & Environment.NewLine)
				End Select

				Counter = 0

				For Each Menu As Menu In _Menus
					' Sub-menus found among this header's items are queued here and drawn after
					' this div closes. A header's whole sub-menu tree therefore follows its div
					' and precedes the next header's div.
					Dim SubMenus As New RalleRia.DHTMLMenu.SubMenuCollection()

					' Entering the div increments mouseStatus; leaving it decrements mouseStatus
					' and calls shutDownMenus. The id equals the header's showHideMenu argument
					' for the same Counter.
					sbOutput.Append("<div id=""RalleRia_Menu" & UniqueID.Replace(":", "") & "_Menu" & Counter.ToString() & """ class=""RalleRia_Menu_DropDown"" style=""visibility : hidden; display : none;"" onMouseOut=""__RalleRia_Menu" & UniqueID.Replace(":", "") & ".mouseStatus--; __RalleRia_Menu" & UniqueID.Replace(":", "") & ".shutDownMenus();"" onMouseOver=""__RalleRia_Menu" & UniqueID.Replace(":", "") & ".mouseStatus++;"">" & Environment.NewLine)
					Dim menuItemCount As Integer = 0
					For Each item As RalleRia.DHTMLMenu.MenuItem In Menu
						If item.HasSubMenu() Then
							' Both setters rebuild SubMenu.UniqueID. They must run before
							' submenuID is read, or the link and the sub-menu div would
							' disagree on the id.
							item.SubMenu.ParentUID = UniqueID.Replace(":", "")
							' Depth is taken from the header index. First-level sub-menus under
							' header 2 get Depth 2, so their ids contain 'Depth00', and their
							' links pass 3 to showSubMenu.
							item.SubMenu.Depth = Counter

							Dim submenuID As String = item.SubMenu.UniqueID.Replace(":", "")

							sbOutput.Append("	<table" & " name=""Link to sub menu " & item.Label & """ width=""100%"" cellpadding=0 cellspacing=0><tr>" & vbNewLine)
							sbOutput.Append("	<td class=""RalleRia_Menu_MenuItem"" onMouseOut=""this.className = 'RalleRia_Menu_MenuItem';""")
							' Uses the same open-attribute pattern as the headers; the showSubMenu
							' append supplies the closing quote of whichever handler was opened.
							Select Case _MenuActivator
								Case MenuAction.OnClick
									sbOutput.Append(" onMouseOver=""this.className = 'RalleRia_Menu_MenuItem_MouseOver';"" onClick=""")
								Case Else
									sbOutput.Append(" onMouseOver=""this.className = 'RalleRia_Menu_MenuItem_MouseOver'; ")
							End Select
							If _OnShowFunctionName.Length > 0 Then
								sbOutput.Append(_OnShowFunctionName & "('" & submenuID & "'); ")
							End If

							' Arguments are the cell, the target div id, the orientation name and
							' a level one above Counter, e.g. 'Horizontal' and 1 for header 0.
							sbOutput.Append("__RalleRia_Menu" & UniqueID.Replace(":", "") & ".showSubMenu(this, '" & submenuID & "', '" & _MenuStyle.ToString() & "', " & (Counter + 1).ToString() & ");"">" & Environment.NewLine)
							sbOutput.Append("       <span class=""RalleRia_Menu_SubMenuHeader"">" & item.Label & "</span>" & Environment.NewLine)
							sbOutput.Append("	</td>" & Environment.NewLine)
							sbOutput.Append("	</tr></table>" & vbNewLine)

							SubMenus.Add(item.SubMenu)
						Else
							sbOutput.Append("	<table" & " name=""" & Menu.Name & """ width=""100%"" cellpadding=0 cellspacing=0><tr>" & vbNewLine)
							' The URL goes into a single-quoted script string inside a
							' double-quoted attribute. Apostrophes get a backslash first, then
							' HtmlEncode turns markup characters into entities. For example, a'b&c
							' reaches the script as a\'b&c once the browser decodes the entities.
							sbOutput.Append("	<td width=""100%"" class=""RalleRia_Menu_MenuItem"" onMouseOver=""this.className = 'RalleRia_Menu_MenuItem_MouseOver';"" onMouseOut=""this.className = 'RalleRia_Menu_MenuItem';"" onClick=""document.location.href='" & HttpUtility.HtmlEncode(item.URL.Replace("'", "\'")).Replace("""", """""") & "';"">" & Environment.NewLine)
							If item.Label.IndexOf(Char.Parse(">")) >= 0 Then
								' The anchor carries the same URL as an ordinary href,
								' HTML-encoded for the double-quoted attribute.
								sbOutput.Append("       <a class=""RalleRia_Menu_Anchor"" href=""" & HttpUtility.HtmlEncode(item.URL).Replace("""", "'") & """>" & item.Label & "</a>" & Environment.NewLine)
							Else
								sbOutput.Append("       <a class=""RalleRia_Menu_Anchor"" href=""" & HttpUtility.HtmlEncode(item.URL).Replace("""", "'") & """>" & item.Label & "</a>" & Environment.NewLine)
							End If
							sbOutput.Append("	</td>" & Environment.NewLine)
							sbOutput.Append("	</tr></table>" & vbNewLine)
						End If
						menuItemCount = menuItemCount + 1
					Next

					sbOutput.Append("</div>" & Environment.NewLine & Environment.NewLine)
					' Each queued sub-menu is drawn with level Counter + 1, the same level its
					' link passed to showSubMenu.
					For Each SubMenu As DHTMLMenu.SubMenu In SubMenus
						DrawOutSubMenus(sbOutput, SubMenu, Counter + 1)
					Next
					Counter = Counter + 1
				Next

				' Everything is written in one call, after the id setters of every reachable
				' SubMenu have run.
				output.Write(sbOutput.ToString())
			Else
				' Show something basic on page load.
				Dim sbOutput As New Text.StringBuilder()
				Dim CurrentStyle As String = ""
				Dim tmpStyle As String = ""
				For Each tmpStyle In Me.Style.Keys
					CurrentStyle &= tmpStyle & ": " & Me.Style(tmpStyle) & "; "
				Next

				' The fallback uses the serialised control Style and fixed placeholder headers
				' with no script handlers.
				sbOutput.Append("<table cellpadding=0 cellspacing=0 style=""" & CurrentStyle & """>" & Environment.NewLine)
				sbOutput.Append("<tr>" & Environment.NewLine)
				sbOutput.Append("<th class=""RalleRia_Menu_TableHeader"">Menu One</th>" & Environment.NewLine)
				sbOutput.Append("<th class=""RalleRia_Menu_TableHeader"">Menu Two</th>" & Environment.NewLine)
				sbOutput.Append("<th class=""RalleRia_Menu_TableHeader"">Menu Three</th>" & Environment.NewLine)
				sbOutput.Append("</tr>" & Environment.NewLine)
				sbOutput.Append("</table>" & Environment.NewLine)

				RegisterScriptBlocks()

				output.Write(sbOutput.ToString())
			End If
		End Sub

		''' <summary>
		''' Writes one sub-menu's div, then recurses depth-first into its items' sub-menus. Depth is
		''' stored on each child, and Depth + 1 is passed to showSubMenu. Example: called with Depth
		''' 1, a child gets Depth 1 (id segment 'Depth0'), its link passes 2, and the child is drawn
		''' with Depth 2. The item tree must contain no cycles, because recursion stops only when no
		''' item has a SubMenu.
		''' </summary>
		Private Sub DrawOutSubMenus(ByRef sbOutput As Text.StringBuilder, ByVal Menu As SubMenu, ByVal Depth As Integer)
			Dim SubMenus As New RalleRia.DHTMLMenu.SubMenuCollection()

			' Because these nested sub menus might not appear in the actual DropDownMenu's
			' MenuCollection, (They are not nested as directly), as they are in the visual
			' menus layout, we have to store a temporary array containing all the sub menus
			' to render next, just in time for the main loop to find them.
			sbOutput.Append("<div id=""" & Menu.UniqueID.Replace(":", "") & """ class=""RalleRia_Menu_DropDown"" style=""visibility : hidden; display : none;"" " & " onMouseOut=""__RalleRia_Menu" & UniqueID.Replace(":", "") & ".mouseStatus--; __RalleRia_Menu" & UniqueID.Replace(":", "") & ".shutDownMenus();"" onMouseOver=""__RalleRia_Menu" & UniqueID.Replace(":", "") & ".mouseStatus++;"">" & Environment.NewLine)

			' The div above takes its id from Menu.UniqueID, which the caller's setters fixed when
			' it wrote the link to this menu, so the link and the div agree.
			For Each item As RalleRia.DHTMLMenu.MenuItem In Menu
				If item.HasSubMenu() Then
					' ParentUID is set to the control's id, not the parent sub-menu's, so every id
					' in the tree shares the prefix 'RalleRia_Menu<uid>'.
					item.SubMenu.ParentUID = UniqueID.Replace(":", "")
					item.SubMenu.Depth = Depth

					Dim submenuID As String = item.SubMenu.UniqueID.Replace(":", "")

					sbOutput.Append("	<table" & " name=""Link to sub menu " & item.Label & """ width=""100%"" cellpadding=0 cellspacing=0><tr>" & vbNewLine)
					sbOutput.Append("	<td class=""RalleRia_Menu_MenuItem"" onMouseOut=""this.className = 'RalleRia_Menu_MenuItem';""")
					Select Case _MenuActivator
						Case MenuAction.OnClick
							sbOutput.Append(" onMouseOver=""this.className = 'RalleRia_Menu_MenuItem_MouseOver';"" onClick=""")
						Case Else
							sbOutput.Append(" onMouseOver=""this.className = 'RalleRia_Menu_MenuItem_MouseOver'; ")
					End Select
					If _OnShowFunctionName.Length > 0 Then
						sbOutput.Append(_OnShowFunctionName & "('" & submenuID & "'); ")
					End If

					sbOutput.Append("__RalleRia_Menu" & UniqueID.Replace(":", "") & ".showSubMenu(this, '" & submenuID & "', '" & _MenuStyle.ToString() & "', " & (Depth + 1).ToString() & ");"">" & Environment.NewLine)
					sbOutput.Append("		<span class=""RalleRia_Menu_SubMenuHeader"">" & item.Label & "</span>" & Environment.NewLine)
					sbOutput.Append("	</td>" & Environment.NewLine)

					sbOutput.Append("	</tr></table>" & vbNewLine)

					SubMenus.Add(item.SubMenu)
				Else
					sbOutput.Append("	<table" & " name=""" & Menu.Name & """ width=""100%"" cellpadding=0 cellspacing=0><tr>" & vbNewLine)
					' Escapes the URL the same way as the leaf items written by Render.
					sbOutput.Append("	<td class=""RalleRia_Menu_MenuItem"" onMouseOver=""this.className = 'RalleRia_Menu_MenuItem_MouseOver';"" onMouseOut=""this.className = 'RalleRia_Menu_MenuItem';"" onClick=""document.location.href='" & HttpUtility.HtmlEncode(item.URL.Replace("'", "\'")).Replace("""", """""") & "';"">" & Environment.NewLine)
					If item.Label.IndexOf(Char.Parse(">")) >= 0 Then
						sbOutput.Append("       <a class=""RalleRia_Menu_Anchor"" href=""" & HttpUtility.HtmlEncode(item.URL).Replace("""", "'") & """>" & item.Label & "</a>" & Environment.NewLine)
					Else
						sbOutput.Append("       <a class=""RalleRia_Menu_Anchor"" href=""" & HttpUtility.HtmlEncode(item.URL).Replace("""", "'") & """>" & item.Label & "</a>" & Environment.NewLine)
					End If
					sbOutput.Append("	</td>" & Environment.NewLine)

					sbOutput.Append("	</tr></table>" & vbNewLine)
				End If
			Next

			sbOutput.Append("</div>" & Environment.NewLine & Environment.NewLine)

			For Each SubMenu As DHTMLMenu.SubMenu In SubMenus
				DrawOutSubMenus(sbOutput, SubMenu, Depth + 1)
			Next
		End Sub

		''' <summary>
		''' Called from OnPreRender and from Render's fallback branch; each registration is guarded
		''' by a key check.
		''' </summary>
		Private Sub RegisterScriptBlocks()
			' The style key includes UniqueID, so each control instance registers its own link or
			' inline sheet, even when several use the same scheme.
			If Not Page.IsClientScriptBlockRegistered("RalleRia_DropDownMenu_Style" & UniqueID & "_ColourScheme") Then
				' If we have an external stylesheet name, redirect, else embed the style in the page
				If _ExternalStyleSheet.Length > 0 Then
					Page.RegisterClientScriptBlock("RalleRia_DropDownMenu_Style" & UniqueID & "_ColourScheme", "<link href='" & _ExternalStyleSheet & "' rel='stylesheet' type='text/css'/>" & vbNewLine)
				Else
					Page.RegisterClientScriptBlock("RalleRia_DropDownMenu_Style" & UniqueID & "_ColourScheme", _ColourScheme.GetInlineStyleSheet())
				End If
			End If

			If Not Page.IsStartupScriptRegistered("RalleRia_DropDownMenu") Then
				Dim ScriptAssembly As System.Reflection.Assembly = Me.GetType().Assembly
				' The name must match the embedded resource exactly. If the resource is absent,
				' GetManifestResourceStream returns Nothing and the StreamReader constructor
				' throws.
				Dim ScriptStream As System.IO.Stream = ScriptAssembly.GetManifestResourceStream("RalleRia.RalleRia_Menu_Script.txt")
				Dim ScriptReader As New System.IO.StreamReader(ScriptStream)
				Dim MenuScript As String = ScriptReader.ReadToEnd()
				ScriptReader.Close()

				' Placeholders are replaced as plain text, e.g. the default OffsetY of -1 turns
				' ##OFFSETY## into -1.
				MenuScript = MenuScript.Replace("##OFFSETX##", _OffsetX.ToString())
				MenuScript = MenuScript.Replace("##OFFSETY##", _OffsetY.ToString())
				If _OnHideFunctionName.Length > 0 Then
					' With OnHideFunctionName 'hideHook', the placeholder becomes
					' hideHook(menus[i]); otherwise it becomes a line comment, so no call is made
					' there.
					MenuScript = MenuScript.Replace("##ON_HIDE_FUNCTION##", _OnHideFunctionName & "(menus[i]);")
				Else
					MenuScript = MenuScript.Replace("##ON_HIDE_FUNCTION##", "// No custom hide menu function has been entered.")
				End If

				Page.RegisterClientScriptBlock("RalleRia_DropDownMenu", MenuScript)
			End If

			If Not Page.IsStartupScriptRegistered("RalleRia_DropDownMenu_Menu" & UniqueID.Replace(":", "")) Then
				' Declares the per-instance object that all emitted handlers name. Colons are
				' removed because they are not valid in a script identifier. As a startup script
				' it is emitted near the end of the form, after the script block that defines
				' RalleRia.
				Dim StartupScript As String = vbNewLine & vbNewLine & "<script language=""JavaScript""><!--" & vbNewLine & vbNewLine & "    var __RalleRia_Menu" & UniqueID.Replace(":", "") & " = new RalleRia();" & vbNewLine & "    __RalleRia_Menu" & UniqueID.Replace(":", "") & ".menuID = '" & UniqueID.Replace(":", "") & "';" & vbNewLine & vbNewLine & "    __RalleRia_Menu" & UniqueID.Replace(":", "") & ".offsetX = " & _OffsetX.ToString() & ";" & vbNewLine & "    __RalleRia_Menu" & UniqueID.Replace(":", "") & ".offsetY = " & _OffsetY.ToString() & ";" & vbNewLine & "//--></script>" & vbNewLine
				Page.RegisterStartupScript("RalleRia_DropDownMenu_Menu" & UniqueID.Replace(":", ""), StartupScript)
			End If
		End Sub

		Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
			MyBase.OnPreRender(e)
			' Registering in PreRender means the blocks are in place before the page writes the
			' form; Render itself then only writes markup.
			RegisterScriptBlocks()
		End Sub
	End Class
End Namespace
