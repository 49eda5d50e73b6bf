' Renders an img element that swaps its src to a second URL on mouse over and back on mouse out.
' Render merges any src, onmouseover and onmouseout entries from Attributes into that output and
' passes all other attributes through. Load adds a PreloadImages child so that the mouse-over URL
' is handed to the preloading script.
Option Explicit On 

Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class RolloverImage
    Inherits System.Web.UI.WebControls.WebControl

#Region " Public Properties "

    Private _DefaultImageURL As String = String.Empty
    Public Property DefaultImageURL() As String
        Get
            Return _DefaultImageURL
        End Get
        Set(ByVal Value As String)
            _DefaultImageURL = Value
        End Set
    End Property

    Private _MouseOverImageURL As String = String.Empty
    Public Property MouseOverImageURL() As String
        Get
            Return _MouseOverImageURL
        End Get
        Set(ByVal Value As String)
            _MouseOverImageURL = Value
        End Set
    End Property

#End Region

#Region " Render "

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        If Me.Visible = True Then
            Dim onMouseOver As String
            Dim onMouseOut As String
            Dim name As String
            Dim nameLC As String

            writer.WriteBeginTag("img")
            ' Both handlers are built before the attribute loop. A src attribute therefore changes
            ' the initial image, but onMouseOut still restores DefaultImageURL as it stood at this
            ' point.
            onMouseOver = "this.src = '" & _MouseOverImageURL & "';"
            onMouseOut = "this.src = '" & _DefaultImageURL & "';"

            For Each name In Attributes.Keys
                nameLC = name.ToLower
                If nameLC = "src" Then
                    ' This also overwrites the field itself, so later reads of DefaultImageURL on
                    ' this instance return the attribute's value.
                    _DefaultImageURL = Attributes(name)
                ElseIf nameLC = "onmouseover" Then
                    ' Handlers set by the page run after the swap, separated from it by a space.
                    onMouseOver &= " " & Attributes(name)
                ElseIf nameLC = "onmouseout" Then
                    onMouseOut &= " " & Attributes(name)
                Else
                    writer.WriteAttribute(name, Attributes(name))
                End If
            Next

            writer.WriteAttribute("src", _DefaultImageURL)
            writer.WriteAttribute("onMouseOver", onMouseOver)
            writer.WriteAttribute("onMouseOut", onMouseOut)
            writer.Write(" />")
        End If
    End Sub

    ''' <summary>
    ''' The child is added at Load so it takes part in this request's PreRender, where its scripts
    ''' are registered; this control's Render never outputs children.
    ''' </summary>
    Private Sub RolloverImage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Make sure the MouseOver image is preloaded to avoid a delay in display it when the user does a rollover
        Dim preloaded As New PreloadImages
        preloaded.Images = New String() {_MouseOverImageURL}
        Controls.Add(preloaded)
    End Sub

#End Region

End Class
