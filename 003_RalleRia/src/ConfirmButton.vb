Imports System.ComponentModel, System.Web, System.Web.UI, System.Web.UI.WebControls

<System.Web.UI.ToolboxDataAttribute("<{0}:ConfirmButton runat=server></{0}:ConfirmButton>"), _
DefaultProperty("Text")> _
Public Class ConfirmButton
    Inherits System.Web.UI.WebControls.Button

    <Browsable(True)> _
    Public Property ConfirmationMessage() As String
        Get
            Return _ConfirmationMessage
        End Get
        Set(ByVal Value As String)
            _ConfirmationMessage = Value
            _MessageChanged = True
        End Set
    End Property

    Private _ConfirmationMessage As String = ""
    Private _MessageChanged As Boolean = False

    Sub New()

        If Me.Text.Length = 0 Then
            _ConfirmationMessage = "Are you sure?"
        Else
            _ConfirmationMessage = "Are you sure you want to " & Me.Text & "?"
        End If

    End Sub

    Private Sub ConfirmButton_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Text is not known in the constructor, so unless ConfirmationMessage was set or there
        ' is no Text, the message is rebuilt here. Text "Delete" gives "Are you sure you want to
        ' delete?".
        If Not _MessageChanged And Me.Text.Length > 0 Then
            _ConfirmationMessage = "Are you sure you want to " & Me.Text.ToLower & "?"
        End If
        ' A false return from confirm cancels the click and its postback.
        Me.Attributes.Add("onClick", "return confirm('" & _ConfirmationMessage & "');")
    End Sub

End Class
