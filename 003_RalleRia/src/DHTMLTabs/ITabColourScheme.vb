' Declares the contract for a tab colour scheme. It has fifteen read-write AdvancedStyle
' properties, mostly paired as normal and active or hover variants for tabs and tab links, plus
' one function returning a string.
Namespace DHTMLTabs

    Public Interface ITabColourScheme
        Property ActiveTabLink_Hover() As AdvancedStyle
        Property ActiveCloseTab() As AdvancedStyle
        Property ActiveMiddleTab() As AdvancedStyle
        Property Spacer() As AdvancedStyle
        Property ActiveOpenTab() As AdvancedStyle
        Property Closer() As AdvancedStyle
        Property CloseTab() As AdvancedStyle
        Property MainTab() As AdvancedStyle
        Property TabLink() As AdvancedStyle
        Property MiddleTab() As AdvancedStyle
        Property TabLink_Hover() As AdvancedStyle
        Property ActiveTabLink() As AdvancedStyle
        Property OpenTab() As AdvancedStyle
        Property ActiveTab() As AdvancedStyle
        ''' <summary>
        ''' Unlike the open, middle, close and link styles, DisabledTab has no active or hover
        ''' counterpart.
        ''' </summary>
        Property DisabledTab() As AdvancedStyle

        Function GetInlineStyleSheet() As String

    End Interface
End Namespace
