' Defines the tab colour schemes and the collection of tab pages. TabStyle holds fifteen
' AdvancedStyle objects under bare class names such as OpenTab and TabLink:hover.
' GetInlineStyleSheet renders all fifteen, in the order the fields are declared, into one style
' element for the page header. BlueTabsColourScheme only fills those objects with CSS properties
' in its constructor and leaves rendering to the base class. TabPageCollection is a typed list of
' TabPage objects built on CollectionBase.
Namespace DHTMLTabs
''' <summary>
''' A base class specifying the minimum of properties any colour scheme must provide
''' Inherit from this class to create your own color schemes for the tabs
''' </summary>
''' <remarks></remarks>
Public MustInherit Class TabStyle
    Implements ITabColourScheme

#Region "StyleProperties"

    ''' <summary>
    ''' These class names carry no prefix, so .OpenTab and the others apply to any element on the
    ''' page that uses the same class name.
    ''' </summary>
    Private _OpenTab As New RalleRia.AdvancedStyle("OpenTab")
    Public Property OpenTab() As AdvancedStyle Implements ITabColourScheme.OpenTab
        Get
            Return _OpenTab
        End Get
        Set(ByVal Value As AdvancedStyle)
            _OpenTab = Value
        End Set
    End Property

    Private _MiddleTab As New RalleRia.AdvancedStyle("MiddleTab")
    Public Property MiddleTab() As AdvancedStyle Implements ITabColourScheme.MiddleTab
        Get
            Return _MiddleTab
        End Get
        Set(ByVal Value As AdvancedStyle)
            _MiddleTab = Value
        End Set
    End Property

    Private _CloseTab As New RalleRia.AdvancedStyle("CloseTab")
    Public Property CloseTab() As AdvancedStyle Implements ITabColourScheme.CloseTab
        Get
            Return _CloseTab
        End Get
        Set(ByVal Value As AdvancedStyle)
            _CloseTab = Value
        End Set
    End Property

    Private _ActiveOpenTab As New RalleRia.AdvancedStyle("ActiveOpenTab")
    Public Property ActiveOpenTab() As AdvancedStyle Implements ITabColourScheme.ActiveOpenTab
        Get
            Return _ActiveOpenTab
        End Get
        Set(ByVal Value As AdvancedStyle)
            _ActiveOpenTab = Value
        End Set
    End Property

    Private _ActiveMiddleTab As New RalleRia.AdvancedStyle("ActiveMiddleTab")
    Public Property ActiveMiddleTab() As AdvancedStyle Implements ITabColourScheme.ActiveMiddleTab
        Get
            Return _ActiveMiddleTab
        End Get
        Set(ByVal Value As AdvancedStyle)
            _ActiveMiddleTab = Value
        End Set
    End Property

    Private _ActiveCloseTab As New RalleRia.AdvancedStyle("ActiveCloseTab")
    Public Property ActiveCloseTab() As AdvancedStyle Implements ITabColourScheme.ActiveCloseTab
        Get
            Return _ActiveCloseTab
        End Get
        Set(ByVal Value As AdvancedStyle)
            _ActiveCloseTab = Value
        End Set
    End Property

    Private _Spacer As New RalleRia.AdvancedStyle("Spacer")
    Public Property Spacer() As AdvancedStyle Implements ITabColourScheme.Spacer
        Get
            Return _Spacer
        End Get
        Set(ByVal Value As AdvancedStyle)
            _Spacer = Value
        End Set
    End Property

    Private _Closer As New RalleRia.AdvancedStyle("Closer")
    Public Property Closer() As AdvancedStyle Implements ITabColourScheme.Closer
        Get
            Return _Closer
        End Get
        Set(ByVal Value As AdvancedStyle)
            _Closer = Value
        End Set
    End Property

    Private _MainTab As New RalleRia.AdvancedStyle("MainTab")
    Public Property MainTab() As AdvancedStyle Implements ITabColourScheme.MainTab
        Get
            Return _MainTab
        End Get
        Set(ByVal Value As AdvancedStyle)
            _MainTab = Value
        End Set
    End Property

    Private _TabLink As New RalleRia.AdvancedStyle("TabLink")
    Public Property TabLink() As AdvancedStyle Implements ITabColourScheme.TabLink
        Get
            Return _TabLink
        End Get
        Set(ByVal Value As AdvancedStyle)
            _TabLink = Value
        End Set
    End Property

    ''' <summary>
    ''' The pseudo-class is part of the stored name, so RenderClass writes .TabLink:hover directly.
    ''' Unlike the menu's anchor, this hover rule has its own properties.
    ''' </summary>
    Private _TabLink_Hover As New RalleRia.AdvancedStyle("TabLink:hover")
    Public Property TabLink_Hover() As AdvancedStyle Implements ITabColourScheme.TabLink_Hover
        Get
            Return _TabLink_Hover
        End Get
        Set(ByVal Value As AdvancedStyle)
            _TabLink_Hover = Value
        End Set
    End Property

    Private _ActiveTabLink As New RalleRia.AdvancedStyle("ActiveTabLink")
    Public Property ActiveTabLink() As AdvancedStyle Implements ITabColourScheme.ActiveTabLink
        Get
            Return _ActiveTabLink
        End Get
        Set(ByVal Value As AdvancedStyle)
            _ActiveTabLink = Value
        End Set
    End Property

    ''' <summary>
    ''' Rendered as .ActiveTabLink:hover in the same way as TabLink_Hover.
    ''' </summary>
    Private _ActiveTabLink_Hover As New RalleRia.AdvancedStyle("ActiveTabLink:hover")
    Public Property ActiveTabLink_Hover() As AdvancedStyle Implements ITabColourScheme.ActiveTabLink_Hover
        Get
            Return _ActiveTabLink_Hover
        End Get
        Set(ByVal Value As AdvancedStyle)
            _ActiveTabLink_Hover = Value
        End Set
    End Property

    Private _ActiveTab As New RalleRia.AdvancedStyle("ActiveTab")
    Public Property ActiveTab() As AdvancedStyle Implements ITabColourScheme.ActiveTab
        Get
            Return _ActiveTab
        End Get
        Set(ByVal Value As AdvancedStyle)
            _ActiveTab = Value
        End Set
    End Property

    Private _DisabledTab As New RalleRia.AdvancedStyle("DisabledTab")
    Public Property DisabledTab() As AdvancedStyle Implements ITabColourScheme.DisabledTab
        Get
            Return _DisabledTab
        End Get
        Set(ByVal Value As AdvancedStyle)
            _DisabledTab = Value
        End Set
    End Property

#End Region

#Region "ConstructTabs"
    ''' <summary>
    ''' Creats the CSS style contents to be included in the HTML header of the page
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Needs to be called and explicitly written to the page as part of an implementation of this class</remarks>
    Public Overridable Function GetInlineStyleSheet() As String Implements ITabColourScheme.GetInlineStyleSheet
        ' Builds a new string on each call, so changes made to any style after construction appear
        ' in the next result.
        Dim SB As New System.Text.StringBuilder()

        SB.Append(Environment.NewLine + "<style type=""text/css"">" + Environment.NewLine + Environment.NewLine)
        SB.Append(_OpenTab.RenderClass() + Environment.NewLine)
        SB.Append(_MiddleTab.RenderClass() + Environment.NewLine)
        SB.Append(_CloseTab.RenderClass() + Environment.NewLine)
        SB.Append(_ActiveOpenTab.RenderClass() + Environment.NewLine)
        SB.Append(_ActiveMiddleTab.RenderClass() + Environment.NewLine)
        SB.Append(_ActiveCloseTab.RenderClass() + Environment.NewLine)
        SB.Append(_Spacer.RenderClass() + Environment.NewLine)
        SB.Append(_Closer.RenderClass() + Environment.NewLine)
        SB.Append(_MainTab.RenderClass() + Environment.NewLine)
        SB.Append(_TabLink.RenderClass() + Environment.NewLine)
        ' Placed after TabLink so that, under equal specificity, the hover colour overrides the
        ' plain colour while the pointer is over a link.
        SB.Append(_TabLink_Hover.RenderClass() + Environment.NewLine)
        SB.Append(_ActiveTabLink.RenderClass() + Environment.NewLine)
        SB.Append(_ActiveTabLink_Hover.RenderClass() + Environment.NewLine)
        SB.Append(_ActiveTab.RenderClass() + Environment.NewLine)
        SB.Append(_DisabledTab.RenderClass() + Environment.NewLine)
        SB.Append("</style>" + Environment.NewLine + Environment.NewLine)

        Return SB.ToString()

    End Function
#End Region
  
End Class

''' <summary>
''' Describes a collection of tabs
''' </summary>
''' <remarks></remarks>
Public Class TabPageCollection
    Inherits System.Collections.CollectionBase

    ''' <summary>
    ''' Returns the index at which the page was stored, for example 0 for the first Add.
    ''' </summary>
    Public Function Add(ByVal TabPage As TabPage) As Integer
        Return MyBase.List.Add(TabPage)
    End Function

    ''' <summary>
    ''' This is the default property, so tabs(0) reads the first page. An index outside 0 to Count-1
    ''' throws ArgumentOutOfRangeException from the underlying list.
    ''' </summary>
    Public Default Property Item(ByVal Index As Integer) As TabPage
        Get
            ' The list stores Object, and the value is converted back to TabPage when read.
            Return MyBase.List.Item(Index)
        End Get
        Set(ByVal Value As TabPage)
            MyBase.List.Item(Index) = Value
        End Set
    End Property

End Class

''' <summary>
''' Implements a colour scheme with a blue look and feel, for DHTML Tabs
''' </summary>
''' <remarks></remarks>
Public Class BlueTabsColourScheme
    Inherits TabStyle
    ''' <summary>
    ''' Simply defines the properties as we want them, then passes over to the parent object to create the inline styles
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()

        ' OpenTab, MiddleTab and CloseTab split one tab into three pieces whose borders add up to
        ' one outline. OpenTab gives the left border, CloseTab the right border, and all three
        ' have top and bottom borders.
        With Me.OpenTab
            .AddStyleParameter("border-left", "1px solid #9CAED6")
            .AddStyleParameter("border-top", "1px solid #9CAED6")
            .AddStyleParameter("border-right", "none")
            .AddStyleParameter("border-bottom", "1px solid #9CAED6")
            .AddStyleParameter("background-color", "#E7EEF5")
        End With

        ' nowrap keeps the tab caption on one line.
        With Me.MiddleTab
            .AddStyleParameter("white-space", "nowrap")
            .AddStyleParameter("border-left", "none")
            .AddStyleParameter("border-top", "1px solid #9CAED6")
            .AddStyleParameter("border-right", "none")
            .AddStyleParameter("border-bottom", "1px solid #9CAED6")
            .AddStyleParameter("background-color", "#E7EEF5")
            .AddStyleParameter("font-family", "arial, verdana")
            .AddStyleParameter("font-size", "10pt")
            .AddStyleParameter("cursor", "pointer")
        End With

        With Me.CloseTab
            .AddStyleParameter("border-left", "none")
            .AddStyleParameter("border-top", "1px solid #9CAED6")
            .AddStyleParameter("border-right", "1px solid #9CAED6")
            .AddStyleParameter("border-bottom", "1px solid #9CAED6")
            .AddStyleParameter("background-color", "#E7EEF5")
        End With

        ' The Active pieces repeat the plain ones with a white background and no bottom border.
        With Me.ActiveOpenTab
            .AddStyleParameter("border-left", "1px solid #9CAED6")
            .AddStyleParameter("border-top", "1px solid #9CAED6")
            .AddStyleParameter("border-right", "none")
            .AddStyleParameter("border-bottom", "none")
            .AddStyleParameter("background-color", "#ffffff")
        End With

        With Me.ActiveMiddleTab
            .AddStyleParameter("white-space", "nowrap")
            .AddStyleParameter("border-left", "none")
            .AddStyleParameter("border-top", "1px solid #9CAED6")
            .AddStyleParameter("border-right", "none")
            .AddStyleParameter("border-bottom", "none")
            .AddStyleParameter("background-color", "#ffffff")
            .AddStyleParameter("font-family", "arial, verdana")
            .AddStyleParameter("font-size", "10pt")
            .AddStyleParameter("padding-bottom", "2px")
            .AddStyleParameter("cursor", "hand")
        End With

        With Me.ActiveCloseTab
            .AddStyleParameter("border-left", "none")
            .AddStyleParameter("border-top", "1px solid #9CAED6")
            .AddStyleParameter("border-right", "1px solid #9CAED6")
            .AddStyleParameter("border-bottom", "none")
            .AddStyleParameter("background-color", "#ffffff")
        End With

        ' Spacer and Closer set only the bottom border, using the same border as the tab pieces,
        ' and Closer also gets a width of 100%.
        With Me.Spacer
            .AddStyleParameter("background-color", "#ffffff")
            .AddStyleParameter("border-bottom", "1px solid #9CAED6")
        End With

        With Me.Closer
            .AddStyleParameter("border-bottom", "1px solid #9CAED6")
            .AddStyleParameter("width", "100%")
        End With

        ' MainTab has every border except the top, which is the same edge the Active pieces leave
        ' open at their bottom.
        With Me.MainTab
            .AddStyleParameter("border-left", "1px solid #9CAED6")
            .AddStyleParameter("border-top", "none")
            .AddStyleParameter("border-right", "1px solid #9CAED6")
            .AddStyleParameter("border-bottom", "1px solid #9CAED6")
            .AddStyleParameter("background-color", "#ffffff")
            .AddStyleParameter("padding", "5px")
            .AddStyleParameter("font-family", "arial, verdana")
            .AddStyleParameter("font-size", "10pt")
        End With

        ' Links use the grey colour with no underline, and the :hover rules switch the colour to
        ' #aa0000.
        With Me.TabLink
            .AddStyleParameter("color", "#848294")
            .AddStyleParameter("text-decoration", "none")
        End With

        With Me.TabLink_Hover
            .AddStyleParameter("color", "#aa0000")
            .AddStyleParameter("text-decoration", "none")
        End With

        ' ActiveTabLink adds a bolder weight, which its hover rule does not set.
        With Me.ActiveTabLink
            .AddStyleParameter("color", "#848294")
            .AddStyleParameter("text-decoration", "none")
            .AddStyleParameter("font-weight", "bolder")
        End With

        With Me.ActiveTabLink_Hover
            .AddStyleParameter("color", "#aa0000")
            .AddStyleParameter("text-decoration", "none")
        End With

        ' ActiveTab shows its element and DisabledTab hides it. display none also removes the
        ' element from the layout, which visibility hidden alone would not.
        With Me.ActiveTab
            .AddStyleParameter("visibility", "visible")
            .AddStyleParameter("display", "")
        End With

        With Me.DisabledTab
            .AddStyleParameter("visibility", "hidden")
            .AddStyleParameter("display", "none")
        End With

    End Sub

End Class
End Namespace
