' Declares the contracts for a drop-down menu. A menu item carries a URL, a label and a SubMenu. A
' colour scheme exposes nine read-write AdvancedStyle properties and one function that returns a
' string.
Imports System.Web.HttpContext
Imports System.Web


Namespace DHTMLMenu

    Public Interface IMenuItem
        Property URL() As String
        Property Label() As String
        Property SubMenu() As SubMenu
        ''' <summary>
        ''' HasSubMenu is a query separate from the SubMenu property, so callers can test for a
        ''' submenu without reading the property itself.
        ''' </summary>
        Function HasSubMenu() As Boolean
    End Interface

    Public Interface IDropDownColourScheme
        Property TableHeaderLink() As AdvancedStyle
        Property MenuHref() As AdvancedStyle
        Property MenuItem_MouseOver() As AdvancedStyle
        Property SubMenuHeader() As AdvancedStyle
        Property DropDown() As AdvancedStyle
        Property TableHeader() As AdvancedStyle
        Property TableHeader_MouseOver() As AdvancedStyle
        Property TableHeaderLink_MouseOver() As AdvancedStyle
        Property MenuItem() As AdvancedStyle

        ''' <summary>
        ''' Of the scheme's members, only this one returns text rather than an AdvancedStyle.
        ''' </summary>
        Function GetInlineStyleSheet() As String
    End Interface

End Namespace
