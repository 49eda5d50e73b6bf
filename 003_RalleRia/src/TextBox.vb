' Extends the standard text box so that, when AcceptsTab is True, pressing Tab inserts a tab
' character instead of moving focus. In PreRender it merges client handlers into the keydown,
' keyup, select and click attributes through AddAttributeValue. It also registers one shared
' script block per page, built by GetClientScript, that stores the caret position and inserts text
' at it.
Option Explicit On 

Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class TextBox
    Inherits System.Web.UI.WebControls.TextBox

#Region " Public Interface "

    ''' <summary>
    ''' Held in a plain field rather than view state, so a value set in code is not kept across post
    ''' backs.
    ''' </summary>
    Private _AcceptsTab As Boolean = False
    Public Property AcceptsTab() As Boolean
        Get
            Return _AcceptsTab
        End Get
        Set(ByVal Value As Boolean)
            _AcceptsTab = Value
        End Set
    End Property

#End Region

#Region " Constructor "

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Render "

    Private Sub TextBox_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        If _AcceptsTab Then
            ' Each handler is merged with any existing value instead of replacing it. The caret is
            ' stored on key up, select and click so that insertAtCaret has a position to use.
            AddAttributeValue("onkeydown", "__RalleRia_TextBox_processKey(this);")
            AddAttributeValue("onkeyup", "__RalleRia_TextBox_storeCaret(this);")
            AddAttributeValue("onselect", "__RalleRia_TextBox_storeCaret(this);")
            AddAttributeValue("onclick", "__RalleRia_TextBox_storeCaret(this);")

            'Add the client script block if it's not already registered.
            If Not (Page.IsClientScriptBlockRegistered("RalleRiaTextBoxControl")) Then
                Page.RegisterClientScriptBlock("RalleRiaTextBoxControl", GetClientScript)
            End If
        End If
    End Sub

#End Region

    Private Function GetClientScript() As String
        Dim s As String = ""
        s &= "<script language=""JavaScript"" type=""text/javascript""><!--" & vbCrLf & vbCrLf
        s &= "// This code segment is for the RalleRia TextBox control." & vbCrLf
        s &= "// See http://www.webcontrols.example for more details." & vbCrLf & vbCrLf
        s &= "function __RalleRia_TextBox_processKey(o)" & vbCrLf
        s &= "{" & vbCrLf
        ' Key code 9 is the Tab key; setting returnValue to false cancels the default focus move.
        s &= "    if(window.event && window.event.keyCode == 9)" & vbCrLf
        s &= "    {" & vbCrLf
        s &= "	    event.returnValue = false;" & vbCrLf
        s &= "	    __RalleRia_TextBox_insertAtCaret(o, ""	"");" & vbCrLf
        s &= "    }" & vbCrLf
        s &= "}" & vbCrLf
        s &= vbCrLf
        s &= "// Borrowed from Jan Moller and Pete Hart, thanks chaps!" & vbCrLf
        s &= "function __RalleRia_TextBox_storeCaret(o)" & vbCrLf
        s &= "{" & vbCrLf
        s &= "    if(o.createTextRange)" & vbCrLf
        s &= "    {" & vbCrLf
        ' Where the element supports createTextRange, a copy of the current selection range is
        ' saved on the element as caretPos.
        s &= "        o.caretPos = document.selection.createRange().duplicate();" & vbCrLf
        s &= "    }" & vbCrLf
        s &= "}" & vbCrLf
        s &= vbCrLf
        s &= "function __RalleRia_TextBox_insertAtCaret(o, text)" & vbCrLf
        s &= "{" & vbCrLf
        s &= "    if(o.createTextRange && o.caretPos)" & vbCrLf
        s &= "    {" & vbCrLf
        s &= "        var caretPos = o.caretPos;" & vbCrLf
        ' If the selected text ends with a space, that space is kept after the inserted text.
        s &= "        caretPos.text = caretPos.text.charAt(caretPos.text.length - 1) == ' ' ? text + ' ' : text;" & vbCrLf
        s &= "    }" & vbCrLf
        s &= "    else" & vbCrLf
        s &= "    {" & vbCrLf
        ' Otherwise the standard selection API replaces the current selection, and 'end' puts the
        ' caret after the inserted text.
        s &= "        o.setRangeText(text, o.selectionStart, o.selectionEnd, 'end');" & vbCrLf
        s &= "    }" & vbCrLf
        s &= "}" & vbCrLf
        s &= vbCrLf
        s &= "--></script>" & vbCrLf & vbCrLf
        Return s
    End Function

#Region " Utilities "

    Private Function GetUniqueID() As String
        Return Me.UniqueID.Replace(":", "_")
    End Function

    ''' <summary>
    ''' Merges a value into an attribute, finding an existing entry by comparing names
    ''' case-insensitively.
    ''' </summary>
    Private Function AddAttributeValue(ByVal AttributeName As String, ByVal AttributeValue As String)
        'Check if the attribute is already set.
        Dim found As Boolean = False
        For Each item As String In Me.Attributes.Keys
            If (item.ToLower = AttributeName.ToLower) Then
                found = True
                Exit For
            End If
        Next

        If found = True Then ' Handles adding a value at the end of another
            Dim AttributeCollectionValue As String
            AttributeCollectionValue = Me.Attributes(AttributeName)

            ' Need to check attribute ends in ;
            If AttributeCollectionValue.IndexOf(AttributeValue) >= 0 Then
                ' Attributes are kept in view state, so on a post back the value is already there.
            ElseIf AttributeCollectionValue.Length > 3 Then
                ' For example, "x(); " becomes "x();  y" and "x()" becomes "x(); y".
                If Not AttributeCollectionValue.TrimEnd().EndsWith(";") Then
                    Me.Attributes(AttributeName) = Me.Attributes(AttributeName) & "; " & AttributeValue
                Else
                    Me.Attributes(AttributeName) = Me.Attributes(AttributeName) & " " & AttributeValue
                End If
            Else
                ' Values of three characters or fewer are always joined with "; ", even when they
                ' already end in a semicolon; for example, "f;" becomes "f;; y".
                Me.Attributes(AttributeName) = Me.Attributes(AttributeName) & "; " & AttributeValue
            End If
        Else
            ' With no existing entry, the value is added as given.
            Me.Attributes.Add(AttributeName, AttributeValue)
        End If
    End Function

#End Region

End Class
