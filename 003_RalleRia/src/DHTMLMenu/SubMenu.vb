' A Menu carrying a generated element id: a prefix, ParentUID, one '0' per Depth level, then a
' per-instance hyphen-free GUID. Depth and ParentUID setters rebuild it.
Namespace DHTMLMenu
	Public Class SubMenu : Inherits Menu
		Private _GUID As String = System.Guid.NewGuid().ToString().Replace("-", "")
		Private _Depth As Integer = 0
		Private _ParentUID As String = ""

		Private Function DepthString() As String
			' Depth 3 gives '000', and Depth 0 gives an empty string.
			Return New String(Char.Parse("0"), _Depth)
		End Function

		Public Property Depth() As Integer
			Get
				Return _Depth
			End Get
			Set(ByVal Value As Integer)
				_Depth = Value
				_UniqueID = ("RalleRia_Menu" & _ParentUID & "_SubMenu_Depth" & DepthString() & "_" & _GUID).Replace(":", "")
			End Set
		End Property

		Public Property ParentUID() As String
			Get
				Return _ParentUID
			End Get
			Set(ByVal Value As String)
				_ParentUID = Value
				_UniqueID = ("RalleRia_Menu" & _ParentUID & "_SubMenu_Depth" & DepthString() & "_" & _GUID).Replace(":", "")
			End Set
		End Property

		''' <summary>
		''' Initialised after the fields above, so a new instance's id is
		''' 'RalleRia_Menu_SubMenu_Depth_' plus the GUID.
		''' </summary>
		Private _UniqueID As String = ("RalleRia_Menu" & _ParentUID & "_SubMenu_Depth" & DepthString() & "_" & _GUID).Replace(":", "")
		Public Property UniqueID() As String
			Get
				Return _UniqueID
			End Get
			Set(ByVal Value As String)
				' A value set here is overwritten by the next Depth or ParentUID assignment.
				_UniqueID = Value.Replace(":", "")
			End Set
		End Property

		Public Sub New()
		End Sub
	End Class
End Namespace
