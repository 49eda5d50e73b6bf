' Registers client script that preloads a list of image URLs and renders no markup of its own.
' During PreRender it adds a shared function, read from an embedded resource, once per page. It
' then adds a block for this instance that calls that function with the URLs.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PreloadImages
    Inherits System.Web.UI.WebControls.WebControl

#Region " Public Properties "

    Private _Images() As String = New String() {}
    Public Property Images() As String()
        Get
            Return _Images
        End Get
        Set(ByVal Value As String())
            _Images = Value
        End Set
    End Property

#End Region

#Region " Render "

    ''' <summary>
    ''' Writes nothing, so the control leaves no element in the page; its only effect is the
    ''' registered scripts.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)

    End Sub

    Private Sub PreloadImages_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        If Not (Page.IsClientScriptBlockRegistered("RalleRia_preloadImages")) Then
            'Read the script from our library and register it.
            Dim a As Reflection.Assembly
            Dim s As IO.Stream
            Dim sr As IO.StreamReader

            a = Me.GetType.Assembly
            s = a.GetManifestResourceStream("RalleRia.RalleRia_preloadImages.txt")
            sr = New IO.StreamReader(s)
            Page.RegisterClientScriptBlock("RalleRia_preloadImages", sr.ReadToEnd)
            sr.Close()
        End If

        ' Keyed by this instance's ID, so each PreloadImages control on a page adds its own call.
        If Not (Page.IsClientScriptBlockRegistered("RalleRia_preloadImages" & Me.UniqueID)) Then
            Dim buf As String = ""

            buf &= "<script language=""JavaScript"" type=""text/javascript""><!--" & vbCrLf
            ' The URLs become a JavaScript array literal: {"a.gif", "b.gif"} gives ['a.gif',
            ' 'b.gif'], and an empty Images array gives [''].
            buf = buf & "    RalleRia_preloadImages(['" & String.Join("', '", _Images) & "']);" & vbCrLf
            buf &= "--></script>" & vbCrLf

            Page.RegisterClientScriptBlock("RalleRia_preloadImages" & Me.UniqueID, buf)
        End If

    End Sub

#End Region

End Class
