' A web control that holds one tab's content and carries the caption the tab strip writes as its
' header link; the caption is "Tab Page" unless set or passed to the constructor.
Imports System.Web.UI
Namespace DHTMLTabs
    <PersistChildren(True), ParseChildren(False), PersistenceMode(PersistenceMode.Attribute)> Public Class TabPage
        Inherits WebControls.WebControl

        Public Sub New()

        End Sub

        Public Sub New(ByVal Caption As String)
            _Caption = Caption
        End Sub

        Private _Caption As String = "Tab Page"
        Public Property Caption() As String
            Get
                Return _Caption
            End Get
            Set(ByVal Value As String)
                _Caption = Value
            End Set
        End Property

    End Class
End Namespace
