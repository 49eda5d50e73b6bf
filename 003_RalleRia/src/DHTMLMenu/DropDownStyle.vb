' Defines the menu colour schemes. An abstract base holds nine AdvancedStyle objects, each created
' with a fixed RalleRia_Menu_ class name, and a blue scheme fills those objects with CSS
' properties in its constructor. GetInlineStyleSheet renders every style in a fixed order into one
' style element. It then renders MenuHref a second time under a :Hover name, giving ten rules in
' all. Subclasses only add properties, while the base class owns the rendering; the caller must
' write the returned text into the page.
Namespace DHTMLMenu
''' <summary>
''' An implementation that contains the minimum on properties any colour scheme must provide
''' Inherit from this class to create your own color schemes for the menu
''' </summary>
''' <remarks></remarks>
Public MustInherit Class DropDownStyle
    Implements IDropDownColourScheme

#Region "StyleProperties"
    ''' <summary>
    ''' Rendered with a leading dot as .RalleRia_Menu_SubMenuHeader, and the same pattern holds for
    ''' the other styles below.
    ''' </summary>
    Private _SubMenuHeader As New RalleRia.AdvancedStyle("RalleRia_Menu_SubMenuHeader")
    ''' <summary>
    ''' Setting a property swaps in a whole AdvancedStyle. The stylesheet then uses that object's
    ''' own CSSClassName, not the name given to the field here.
    ''' </summary>
    Public Property SubMenuHeader() As AdvancedStyle Implements IDropDownColourScheme.SubMenuHeader
        Get
            Return _SubMenuHeader
        End Get
        Set(ByVal Value As AdvancedStyle)
            _SubMenuHeader = Value
        End Set
    End Property

    Private _TableHeader As New RalleRia.AdvancedStyle("RalleRia_Menu_TableHeader")
    Public Property TableHeader() As AdvancedStyle Implements IDropDownColourScheme.TableHeader
        Get
            Return _TableHeader
        End Get
        Set(ByVal Value As AdvancedStyle)
            _TableHeader = Value
        End Set
    End Property

    Private _TableHeader_MouseOver As New RalleRia.AdvancedStyle("RalleRia_Menu_TableHeader_MouseOver")
    Public Property TableHeader_MouseOver() As AdvancedStyle Implements IDropDownColourScheme.TableHeader_MouseOver
        Get
            Return _TableHeader_MouseOver
        End Get
        Set(ByVal Value As AdvancedStyle)
            _TableHeader_MouseOver = Value
        End Set
    End Property

    Private _TableHeaderLink As New RalleRia.AdvancedStyle("RalleRia_Menu_TableHeaderLink")
    Public Property TableHeaderLink() As AdvancedStyle Implements IDropDownColourScheme.TableHeaderLink
        Get
            Return _TableHeaderLink
        End Get
        Set(ByVal Value As AdvancedStyle)
            _TableHeaderLink = Value
        End Set
    End Property

    Private _TableHeaderLink_MouseOver As New RalleRia.AdvancedStyle("RalleRia_Menu_TableHeaderLink_MouseOver")
    Public Property TableHeaderLink_MouseOver() As AdvancedStyle Implements IDropDownColourScheme.TableHeaderLink_MouseOver
        Get
            Return _TableHeaderLink_MouseOver
        End Get
        Set(ByVal Value As AdvancedStyle)
            _TableHeaderLink_MouseOver = Value
        End Set
    End Property

    Private _DropDown As New RalleRia.AdvancedStyle("RalleRia_Menu_DropDown")
    Public Property DropDown() As AdvancedStyle Implements IDropDownColourScheme.DropDown
        Get
            Return _DropDown
        End Get
        Set(ByVal Value As AdvancedStyle)
            _DropDown = Value
        End Set
    End Property

    Private _MenuItem As New RalleRia.AdvancedStyle("RalleRia_Menu_MenuItem")
    Public Property MenuItem() As AdvancedStyle Implements IDropDownColourScheme.MenuItem
        Get
            Return _MenuItem
        End Get
        Set(ByVal Value As AdvancedStyle)
            _MenuItem = Value
        End Set
    End Property

    Private _MenuItem_MouseOver As New RalleRia.AdvancedStyle("RalleRia_Menu_MenuItem_MouseOver")
    Public Property MenuItem_MouseOver() As AdvancedStyle Implements IDropDownColourScheme.MenuItem_MouseOver
        Get
            Return _MenuItem_MouseOver
        End Get
        Set(ByVal Value As AdvancedStyle)
            _MenuItem_MouseOver = Value
        End Set
    End Property

    ''' <summary>
    ''' The rendered class is RalleRia_Menu_Anchor, not MenuHref. GetInlineStyleSheet also emits a
    ''' :Hover rule from this same style.
    ''' </summary>
    Private _MenuHref As New RalleRia.AdvancedStyle("RalleRia_Menu_Anchor")
    Public Property MenuHref() As AdvancedStyle Implements IDropDownColourScheme.MenuHref
        Get
            Return _MenuHref
        End Get
        Set(ByVal Value As AdvancedStyle)
            _MenuHref = Value
        End Set
    End Property

#End Region

#Region "ConstructMenu"
    ''' <summary>
    ''' Creats the CSS style contents to be included in the HTML header of the page
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Needs to be called and explicitly written to the page as part of an implementation of this class</remarks>
    Public Overridable Function GetInlineStyleSheet() As String Implements IDropDownColourScheme.GetInlineStyleSheet
        ' Builds a new string on each call from the current styles, so properties added after
        ' construction appear in the next result.
        Dim SB As New System.Text.StringBuilder()

        SB.Append(Environment.NewLine + "<style type=""text/css"">" + Environment.NewLine + Environment.NewLine)
        SB.Append(_DropDown.RenderClass() + Environment.NewLine)
        SB.Append(_MenuItem.RenderClass() + Environment.NewLine)
        ' Order matters in CSS: when rules of equal specificity conflict, the later one wins. Each
        ' _MouseOver rule is therefore placed after its base rule.
        SB.Append(_MenuItem_MouseOver.RenderClass() + Environment.NewLine)

        SB.Append(_SubMenuHeader.RenderClass() + Environment.NewLine)
        SB.Append(_TableHeader.RenderClass() + Environment.NewLine)
        SB.Append(_TableHeader_MouseOver.RenderClass() + Environment.NewLine)
        SB.Append(_TableHeaderLink.RenderClass() + Environment.NewLine)
        SB.Append(_TableHeaderLink_MouseOver.RenderClass() + Environment.NewLine)
        SB.Append(_MenuHref.RenderClass() + Environment.NewLine)
        ' The hover rule reuses the anchor's properties under a temporary name, so
        ' RalleRia_Menu_Anchor renders a second time as .RalleRia_Menu_Anchor:Hover and the link
        ' and hovered link look alike.
        Dim strAnchorClass As String = _MenuHref.CSSClassName
        _MenuHref.CSSClassName = strAnchorClass + ":Hover"
        SB.Append(_MenuHref.RenderClass() + Environment.NewLine)
        ' Restoring the name keeps later calls from producing RalleRia_Menu_Anchor:Hover:Hover,
        ' and keeps the plain rule under its own name.
        _MenuHref.CSSClassName = strAnchorClass

        SB.Append("</style>" + Environment.NewLine + Environment.NewLine)

        Return SB.ToString()

    End Function
#End Region

End Class

''' <summary>
''' Implements a colour scheme with a blue look and feel, for DHTML Menus
''' </summary>
''' <remarks></remarks>
Public Class BlueDropDownColourScheme
    Inherits DropDownStyle
    ''' <summary>
    ''' Each With block fills one style through AddStyleParameter, which calls Hashtable.Add. Adding
    ''' the same property twice to one style therefore throws ArgumentException; to change a value
    ''' later, overwrite the Hashtable entry instead.
    ''' </summary>
    Sub New()
        ' A Hashtable enumerates its keys in no set order, so RenderClass may list these
        ' properties in a different order than written here.
        With Me.SubMenuHeader
            .AddStyleParameter("font-weight", "800")
            .AddStyleParameter("font-size", "10pt")
            .AddStyleParameter("text-decoration", "none")
            .AddStyleParameter("color", "black")
        End With


        With Me.TableHeader
            .AddStyleParameter("font-family", "arial")
            .AddStyleParameter("font-size", "10pt")
            .AddStyleParameter("border", "1px solid #cccccc")
            .AddStyleParameter("padding-left", "15px")
            .AddStyleParameter("padding-right", "15px")
            .AddStyleParameter("color", "#A2AAB0")
            .AddStyleParameter("height", "14px")
            .AddStyleParameter("cursor", "s-resize")
            .AddStyleParameter("font-weight", "normal")

        End With


        ' Differs from TableHeader only in its ridge border, its darker colour and the missing
        ' height.
        With Me.TableHeader_MouseOver
            .AddStyleParameter("font-family", "arial")
            .AddStyleParameter("font-size", "10pt")
            .AddStyleParameter("border", "1px ridge #ccccff")
            .AddStyleParameter("padding-left", "15px")
            .AddStyleParameter("padding-right", "15px")
            .AddStyleParameter("color", "#606670")
            .AddStyleParameter("cursor", "s-resize")
            .AddStyleParameter("font-weight", "normal")
        End With


        ' Same values as TableHeader, except that the cursor is pointer instead of s-resize.
        With Me.TableHeaderLink
            .AddStyleParameter("font-family", "arial")
            .AddStyleParameter("font-size", "10pt")
            .AddStyleParameter("border", "1px solid #cccccc")
            .AddStyleParameter("padding-left", "15px")
            .AddStyleParameter("padding-right", "15px")
            .AddStyleParameter("color", "#A2AAB0")
            .AddStyleParameter("height", "14px")
            .AddStyleParameter("cursor", "pointer")
            .AddStyleParameter("font-weight", "normal")

        End With

        ' Same values as TableHeader_MouseOver, except that the cursor is pointer.
        With Me.TableHeaderLink_MouseOver
            .AddStyleParameter("font-family", "arial")
            .AddStyleParameter("font-size", "10pt")
            .AddStyleParameter("border", "1px ridge #ccccff")
            .AddStyleParameter("padding-left", "15px")
            .AddStyleParameter("padding-right", "15px")
            .AddStyleParameter("color", "#606670")
            .AddStyleParameter("cursor", "pointer")
            .AddStyleParameter("font-weight", "normal")
        End With

        ' Absolute position takes the drop-down out of the page flow, and it starts hidden. The
        ' filter property is read only by old Internet Explorer.
        With Me.DropDown
            .AddStyleParameter("position", "absolute")
            .AddStyleParameter("font-family", "arial")
            .AddStyleParameter("visibility", "hidden")
            .AddStyleParameter("background-color", "#E7EEF5")
            .AddStyleParameter("filter", "alpha(opacity=90)")
            .AddStyleParameter("font-size", "10pt")
            .AddStyleParameter("width", "300px")
            .AddStyleParameter("border", "1px solid #9CAED6")

        End With


        With Me.MenuItem
            .AddStyleParameter("font-family", "arial")
            .AddStyleParameter("background-color", "#E7EEF5")
            .AddStyleParameter("filter", "alpha(opacity=90)")
            .AddStyleParameter("font-size", "10pt")
            .AddStyleParameter("cursor", "pointer")
            .AddStyleParameter("padding-left", "5px")

        End With


        ' Differs from MenuItem only in its background colour.
        With Me.MenuItem_MouseOver
            .AddStyleParameter("font-family", "arial")
            .AddStyleParameter("background-color", "#d6dde4")
            .AddStyleParameter("filter", "alpha(opacity=90)")
            .AddStyleParameter("font-size", "10pt")
            .AddStyleParameter("cursor", "pointer")
            .AddStyleParameter("padding-left", "5px")
            ' background and background-color are different keys, so both are rendered. They carry
            ' the same colour, so their output order does not change the result.
            .AddStyleParameter("background", "#d6dde4")
        End With

        ' These properties also fill the :Hover rule, because GetInlineStyleSheet renders MenuHref
        ' twice.
        With Me.MenuHref
            .AddStyleParameter("font-family", "arial")
            .AddStyleParameter("font-size", "10pt")
            .AddStyleParameter("text-decoration", "none")
            .AddStyleParameter("color", "black")
        End With

    End Sub
End Class
End Namespace
