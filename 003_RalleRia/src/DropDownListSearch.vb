' DropDownListSearch is a text box that searches a select element on the client as the user types.
' Before the page renders, it adds a call to a shared script function to the box's onKeyUp
' handler, passing the target list's client id. It also clears the box on blur, and keeps any
' handler code the page had already set. The script block is registered once per page under a
' fixed key, so several of these boxes share one copy. In the script, the typed text is trimmed,
' then each option is checked for a case-insensitive prefix match, and the first match is
' selected.
Imports System.Web.UI, System.ComponentModel, System.Text
Imports System.Web.UI.WebControls

<System.Web.UI.ToolboxDataAttribute("<{0}:DropDownListSearch runat=server></{0}:DropDownListSearch>"), _
DefaultProperty("Text")> _
Public Class DropDownListSearch
    Inherits System.Web.UI.WebControls.TextBox

    Sub New()
    End Sub

    ''' <summary>
    ''' This must be the rendered client id of the select element, because the script passes it to
    ''' document.getElementById.
    ''' </summary>
    Private _DropDownListID As String = ""
    <Browsable(True)> _
    Public Property DropDownListID() As String
        Get
            Return _DropDownListID
        End Get
        Set(ByVal Value As String)
            _DropDownListID = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the list's ClientID, not its server ID, so the script can find the rendered element.
    ''' </summary>
    <Browsable(True)> _
    Public WriteOnly Property DropDownListToSearch() As DropDownList
        Set(ByVal Value As DropDownList)
            _DropDownListID = Value.ClientID
        End Set
    End Property

    ''' <summary>
    ''' Copies the attribute keys into a Hashtable so the handlers below can test for an
    ''' existing entry with ContainsKey, without regard to case, as HTML names are read.
    ''' </summary>
    Private Function ConvertKeysCollectionToHashtable(ByRef InputAttributeCollection As System.Web.UI.AttributeCollection) As Hashtable
        Dim oInputHashTable As New Hashtable(StringComparer.OrdinalIgnoreCase)
        Dim sKey As String = ""
        For Each sKey In InputAttributeCollection.Keys
            oInputHashTable.Add(sKey, InputAttributeCollection(sKey))
        Next
        Return oInputHashTable
    End Function

    Private Sub DropDownListSearch_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles MyBase.PreRender

        Dim ExistingAttributes As Hashtable
        Dim ExistingEventCode As String = ""
        ' The id is placed inside a single-quoted script string, so the call reads, for example,
        ' __DropDownListSearch_findOption(this.value, 'list1');
        Dim sNewOnKeyUp As String = "__DropDownListSearch_findOption(this.value, '" & _DropDownListID & "');"
        ' Blanks the box when it loses focus, so each visit starts a new search.
        Dim sNewOnBlur As String = "this.value='';"

        ExistingAttributes = ConvertKeysCollectionToHashtable(Me.Attributes)

        ' Existing handler code is kept and the search call is appended after it, so the
        ' page's own handler runs first. Attributes are kept in view state, so on a post back
        ' the call is already there.
        If ExistingAttributes.ContainsKey("onKeyUp") Then
            ExistingEventCode = Trim(Me.Attributes("onKeyUp"))
            ' If the call is already present, this branch is empty so that it is not added twice.
            If ExistingEventCode.IndexOf(sNewOnKeyUp) >= 0 Then
            ElseIf ExistingEventCode.Length > 3 Then
                ' Existing code such as "doX()" becomes "doX(); " followed by the call. Code that
                ' already ends in ";" gets only a space before the call.
                If ExistingEventCode.Substring(ExistingEventCode.Length - 1, 1) <> ";" Then
                    Me.Attributes("onKeyUp") = Me.Attributes("onKeyUp") & "; " & sNewOnKeyUp
                Else
                    Me.Attributes("onKeyUp") = Me.Attributes("onKeyUp") & " " & sNewOnKeyUp
                End If
            Else
                ' Code of three characters or fewer after trimming is always joined with "; ",
                ' whatever it ends with.
                Me.Attributes("onKeyUp") = Me.Attributes("onKeyUp") & "; " & sNewOnKeyUp
            End If
        Else
            ' With no earlier handler, the attribute is just the call, behind a "JavaScript: "
            ' label.
            Me.Attributes("onKeyUp") = "JavaScript: " & sNewOnKeyUp
        End If

        ' Follows the same rules as onKeyUp: skip if already present, add a separator, or set a
        ' new value.
        If ExistingAttributes.ContainsKey("onBlur") Then
            ExistingEventCode = Trim(Me.Attributes("onBlur"))
            If ExistingEventCode.IndexOf(sNewOnBlur) >= 0 Then
            ElseIf ExistingEventCode.Length > 3 Then
                If ExistingEventCode.Substring(ExistingEventCode.Length - 1, 1) <> ";" Then
                    Me.Attributes("onBlur") = Me.Attributes("onBlur") & "; " & sNewOnBlur
                Else
                    Me.Attributes("onBlur") = Me.Attributes("onBlur") & " " & sNewOnBlur
                End If
            Else
                Me.Attributes("onBlur") = Me.Attributes("onBlur") & "; " & sNewOnBlur
            End If
        Else
            Me.Attributes("onBlur") = "JavaScript: " & sNewOnBlur
        End If

        Me.RegisterJavaScriptFunctions()

    End Sub

    Private Sub RegisterJavaScriptFunctions()
        ' Checks the same key that the registration below uses, so the script is written once per
        ' page however many of these boxes there are.
        If Not Me.Page.IsClientScriptBlockRegistered("__DropDownListSearch_findOption") Then
            Dim oStringBuilder As New StringBuilder()
            ' The script body sits inside HTML comment markers within the script tag.
            oStringBuilder.Append("<script language='JavaScript'><!--" & Environment.NewLine)
            oStringBuilder.Append("function __DropDownListSearch_findOption(sInput, sComboBoxID) " & Environment.NewLine)
            oStringBuilder.Append("{" & Environment.NewLine)
            oStringBuilder.Append("  // This takes in an input from a textbox and the ID to a HTML select box" & Environment.NewLine)
            oStringBuilder.Append("  // and selects the appropriate value in the select box based on the " & Environment.NewLine)
            oStringBuilder.Append("  // contents of the textbox." & Environment.NewLine)
            oStringBuilder.Append("  // An example would be as: <input type='text' onKeyUp='JavaScript: findOption(this.value, 'cmbTest');>" & Environment.NewLine)
            oStringBuilder.Append("  // By Sam Author (www.author.example)" & Environment.NewLine)
            oStringBuilder.Append("" & Environment.NewLine)
            oStringBuilder.Append("  // Trim the input..." & Environment.NewLine)
            ' Because of this trim, leading or trailing spaces typed in the box do not stop a
            ' match.
            oStringBuilder.Append("  sInput = __DropDownListSearch_trim(sInput);" & Environment.NewLine)
            oStringBuilder.Append("" & Environment.NewLine)
            oStringBuilder.Append("  // Get the combo" & Environment.NewLine)
            oStringBuilder.Append("  var oComboBox = document.getElementById(sComboBoxID);" & Environment.NewLine)
            oStringBuilder.Append("" & Environment.NewLine)
            oStringBuilder.Append("  var i=0;" & Environment.NewLine)
            ' Walks the options in order and stops at the first match. If nothing matches, the
            ' current selection stays. Empty input matches the first option, because substr(0,0)
            ' is an empty string.
            oStringBuilder.Append("  for(i=0; i<oComboBox.length; i++) " & Environment.NewLine)
            oStringBuilder.Append("  {" & Environment.NewLine)
            ' Compares the input with the same number of leading characters from each option's
            ' text, ignoring case. For example, "ca" matches "Canada".
            oStringBuilder.Append("    if(sInput.toLowerCase() == oComboBox[i].text.toLowerCase().substr(0,sInput.length)) " & Environment.NewLine)
            oStringBuilder.Append("    {" & Environment.NewLine)
            oStringBuilder.Append("      oComboBox.selectedIndex = i;" & Environment.NewLine)
            oStringBuilder.Append("      break;" & Environment.NewLine)
            oStringBuilder.Append("    }" & Environment.NewLine)
            oStringBuilder.Append("  }" & Environment.NewLine)
            oStringBuilder.Append("}" & Environment.NewLine)
            oStringBuilder.Append("" & Environment.NewLine)
            oStringBuilder.Append("function __DropDownListSearch_trim(value) " & Environment.NewLine)
            oStringBuilder.Append("{" & Environment.NewLine)
            oStringBuilder.Append("  // Trims the leading and trailing spaces off a string" & Environment.NewLine)
            oStringBuilder.Append("  // By Pat Writer (www.writer.example)" & Environment.NewLine)
            oStringBuilder.Append("  var temp = value;" & Environment.NewLine)
            ' The groups capture leading space, a shortest middle and trailing space. Replacing
            ' with $2 keeps only the middle part.
            oStringBuilder.Append("  var obj = /^(\s*)([\W\w]*?)(\s*$)/;" & Environment.NewLine)
            oStringBuilder.Append("" & Environment.NewLine)
            oStringBuilder.Append("  if (obj.test(temp)) " & Environment.NewLine)
            oStringBuilder.Append("  { " & Environment.NewLine)
            oStringBuilder.Append("    temp = temp.replace(obj, '$2'); " & Environment.NewLine)
            oStringBuilder.Append("  }" & Environment.NewLine)
            oStringBuilder.Append("" & Environment.NewLine)
            ' Each pass turns every pair of spaces into one, until none remain. Four spaces
            ' between words become two, then one.
            oStringBuilder.Append("  var obj = /  /g;" & Environment.NewLine)
            oStringBuilder.Append("" & Environment.NewLine)
            oStringBuilder.Append("  while (temp.match(obj)) " & Environment.NewLine)
            oStringBuilder.Append("  { " & Environment.NewLine)
            oStringBuilder.Append("    temp = temp.replace(obj, ' '); " & Environment.NewLine)
            oStringBuilder.Append("  }" & Environment.NewLine)
            oStringBuilder.Append("" & Environment.NewLine)
            oStringBuilder.Append("  return temp;" & Environment.NewLine)
            oStringBuilder.Append("}" & Environment.NewLine)
            oStringBuilder.Append("//--></script>" & Environment.NewLine)

            ' This block is emitted once, near the top of the form, ahead of the controls whose
            ' handlers call it.
            Me.Page.RegisterClientScriptBlock("__DropDownListSearch_findOption", oStringBuilder.ToString())

        End If
    End Sub

End Class
