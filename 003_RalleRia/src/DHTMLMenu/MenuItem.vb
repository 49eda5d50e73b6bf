' Holds one menu entry: either a leaf with a URL and a label, or a labelled entry that opens a
' SubMenu. HasSubMenu tells the two apart, and the constructors match both shapes.
Namespace DHTMLMenu
	Public Class MenuItem : Implements RalleRia.DHTMLMenu.IMenuItem
		Private _URL As String
		Private _Label As String
		Private _SubMenu As SubMenu = Nothing
		Public Property URL() As String Implements IMenuItem.URL
			Get
				Return _URL
			End Get
			Set(ByVal Value As String)
				_URL = Value
			End Set
		End Property

		Public Property Label() As String Implements IMenuItem.Label
			Get
				Return _Label
			End Get
			Set(ByVal Value As String)
				_Label = Value
			End Set
		End Property

		Public Property SubMenu() As RalleRia.DHTMLMenu.SubMenu Implements IMenuItem.SubMenu
			Get
				Return _SubMenu
			End Get
			Set(ByVal Value As RalleRia.DHTMLMenu.SubMenu)
				_SubMenu = Value
			End Set
		End Property

		''' <summary>
		''' Returns True for any SubMenu that is not Nothing, even an empty one; DropDownMenu then
		''' writes a sub-menu link and ignores URL.
		''' </summary>
		Public Function HasSubMenu() As Boolean Implements IMenuItem.HasSubMenu
			If _SubMenu Is Nothing Then
				Return False
			Else
				Return True
			End If
		End Function

		Public Sub New()
		End Sub

		Public Sub New(ByVal URL As String, ByVal Label As String)
			Me._URL = URL
			Me._Label = Label
		End Sub

		Public Sub New(ByVal Label As String, ByVal SubMenu As SubMenu)
			Me._Label = Label
			Me._SubMenu = SubMenu
		End Sub
	End Class
End Namespace
