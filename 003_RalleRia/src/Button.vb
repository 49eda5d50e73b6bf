' Renders a submit button that first runs page validation, then can ask for confirmation, and then
' lets only the first accepted click through while restyling the button. Later clicks are
' cancelled and can show an alert. PreRender registers a per-button script block, made of function
' __disable<ClientID> and a counter __<ClientID>Status. On the first request it also appends a
' call to that function to the onclick attribute, removing a standalone client-validation call
' because the function validates itself. Render writes the input tag by hand and copies every
' Attributes entry, so the onclick built in PreRender reaches the page. The five browsable
' properties only shape the generated script, so they must be set before PreRender runs.
Imports System.Web.UI.WebControls
Imports System.Web.UI
''' <summary>
''' Shows a server control styled as a asp button, which validates before posting the form
''' </summary>
''' <remarks></remarks>
<ToolboxData("<{0}:Button runat=server></{0}:Button>"), _
System.ComponentModel.DefaultProperty("Text")> _
Public Class Button
    Inherits System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Builds the default alert text one line at a time. Every line ends in Environment.NewLine,
    ''' which the script builder later turns into \r escapes so the text stays a single JavaScript
    ''' string literal.
    ''' </summary>
    Sub New()
        _IdiotMessage += "Duplicate Submission Detected" + Environment.NewLine
        _IdiotMessage += "Forms should only be submitted once, pressing the" + Environment.NewLine
        _IdiotMessage += "<enter> key or button multiple times can often" + Environment.NewLine
        _IdiotMessage += "result in creating multiples of the item requested." + Environment.NewLine + Environment.NewLine
        _IdiotMessage += "The extra submission has been cancelled. Please wait " + Environment.NewLine
        _IdiotMessage += "for the servers response to your initial submission." + Environment.NewLine
    End Sub

    ''' <summary>
    ''' Field initializers run before the constructor body, so the appends in Sub New build on this
    ''' empty string; assigning IdiotMessage replaces the whole text.
    ''' </summary>
    Private _IdiotMessage As String = ""
    Private _ShowIdiotMessage As Boolean = False
    ''' <summary>
    ''' When true, the script calls confirm() with ConfirmationMessage before counting the click.
    ''' </summary>
    Private _ShowConfirmation As Boolean = False
    Private _ConfirmationMessage As String = "Are you sure?"
    ''' <summary>
    ''' A JavaScript statement inserted into the script and run after the first accepted click. It
    ''' must refer to the button as InputButton, the generated function's parameter name. The
    ''' default sets the Internet Explorer alpha filter to opacity 60.
    ''' </summary>
    Private _StyleAction As String = "InputButton.style.filter = " + """" + "progid:DXImageTransform.Microsoft.Alpha(opacity=60)" + """" + ";"

    <System.ComponentModel.BrowsableAttribute(True)> _
    Public Property StyleAction() As String
        Get
            Return _StyleAction
        End Get
        Set(ByVal Value As String)
            _StyleAction = Value
        End Set
    End Property

    <System.ComponentModel.BrowsableAttribute(True)> _
    Public Property ConfirmationMessage() As String
        Get
            Return _ConfirmationMessage
        End Get
        Set(ByVal Value As String)
            _ConfirmationMessage = Value
        End Set
    End Property

    <System.ComponentModel.BrowsableAttribute(True)> _
    Public Property ShowConfirmation() As Boolean
        Get
            Return _ShowConfirmation
        End Get
        Set(ByVal Value As Boolean)
            _ShowConfirmation = Value
        End Set
    End Property


    <System.ComponentModel.BrowsableAttribute(True)> _
    Public Property ShowIdiotMessage() As Boolean
        Get
            Return _ShowIdiotMessage
        End Get
        Set(ByVal Value As Boolean)
            _ShowIdiotMessage = Value
        End Set
    End Property

    <System.ComponentModel.BrowsableAttribute(True)> _
    Public Property IdiotMessage() As String
        Get
            Return _IdiotMessage
        End Get
        Set(ByVal Value As String)
            _IdiotMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs on every request. The script block is rebuilt and registered each time, but the onclick
    ''' attribute is only changed when the page is not a postback.
    ''' </summary>
    Private Sub Button_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        Dim strScript As String

        ' With a ClientID of btnSave the function is __disablebtnSave and its counter is
        ' __btnSaveStatus, so several buttons on one page do not share names.
        strScript = Environment.NewLine + "<script language=""JavaScript""><!--" + Environment.NewLine
        strScript += "  " + "function __disable" + MyBase.ClientID + "(InputButton)" + Environment.NewLine
        strScript += "  " + "{" + Environment.NewLine
        strScript += "    " + "// Firstly, check the validators.  If validation isn't passed, don't do anything JavaScript like." + Environment.NewLine
        strScript += "    " + "var bPerformActions = true;" + Environment.NewLine
        strScript += Environment.NewLine
        ' The typeof test lets the script run on pages without client validators, where
        ' Page_ClientValidate is undefined and bPerformActions stays true.
        strScript += "    " + "if(typeof(Page_ClientValidate) == 'function')" + Environment.NewLine
        strScript += "    " + "{" + Environment.NewLine
        strScript += "      " + "bPerformActions = Page_ClientValidate(); " + Environment.NewLine
        strScript += "    " + "}" + Environment.NewLine
        strScript += Environment.NewLine
        strScript += "    " + "// If the validation hasn't passed, don't disable the buttons or ask for confirmation." + Environment.NewLine
        strScript += "    " + "if(bPerformActions)" + Environment.NewLine
        strScript += "    " + "{" + Environment.NewLine

        ' Status 0 means no click has been accepted yet, and only this branch can return true and
        ' let the form submit.
        strScript += "      " + "if(__" + Me.ClientID + "Status == 0)" + Environment.NewLine
        strScript += "      " + "{" + Environment.NewLine
        strScript += "        " + "var bReturn = true;" + Environment.NewLine
        strScript += Environment.NewLine

        If Me.ShowConfirmation Then
            ' Single quotes are escaped because the message sits inside a single-quoted literal,
            ' so Don't go is emitted as confirm('Don\'t go').
            strScript += "      " + "bReturn = confirm('" + Replace(Me._ConfirmationMessage, "'", "\'") + "');"
        End If

        ' The counter and the style change only when the click goes through. Answering Cancel
        ' leaves the status at 0, so the button can be pressed again.
        strScript += "        " + "if(bReturn != false)" + Environment.NewLine
        strScript += "        " + "{" + Environment.NewLine
        strScript += "          __" + Me.ClientID + "Status++;" + Environment.NewLine
        strScript += "          " + _StyleAction + Environment.NewLine
        strScript += "          InputButton.blur();" + Environment.NewLine
        strScript += "        " + "}" + Environment.NewLine
        strScript += "        " + "return bReturn;" + Environment.NewLine
        strScript += "      " + "}" + Environment.NewLine
        strScript += "      " + "else" + Environment.NewLine
        strScript += "      " + "{" + Environment.NewLine
        ' Newlines become \r escapes and double quotes become single quotes, because the alert
        ' text sits inside a double-quoted literal that a raw line break or quote would end early.
        If Me._ShowIdiotMessage = True Then
            '// Fix javascript epression, new line replacement!
            strScript += "      " + "alert(""" + Me.IdiotMessage.Replace(Environment.NewLine, "\r").Replace("""", "'") + """);" + Environment.NewLine
        End If
        ' Returning false from the onclick handler cancels the repeated submission.
        strScript += "        " + "return false;" + Environment.NewLine
        strScript += "      " + "}" + Environment.NewLine
        strScript += "    " + "}" + Environment.NewLine
        strScript += "  " + "}" + Environment.NewLine
        strScript += Environment.NewLine

        ' Declared at the top level of the block, so each button has its own counter, starting at
        ' 0 each time the page loads in the browser.
        strScript += "  " + "var __" + Me.ClientID + "Status = 0;" + Environment.NewLine
        strScript += Environment.NewLine

        strScript += "//--></script>" + Environment.NewLine + Environment.NewLine

        ' The key includes ClientID, so each button gets its own block, and the check stops the
        ' same key from being registered twice.
        If Me.Page.IsClientScriptBlockRegistered("__disable" + Me.ClientID) = False Then
            Me.Page.RegisterClientScriptBlock("__disable" + Me.ClientID, strScript)
        End If

        ' Only on the first request. On postbacks this code leaves Attributes as they are, so the
        ' call is not appended again here.
        If Me.Page.IsPostBack = False Then
            '// Try and find the onclick event
            Dim Key As String
            Dim bfound As Boolean = False
            ' Attribute names are matched trimmed and case-insensitively. After Exit For, Key
            ' still holds the name as stored, which the later steps use. If there is no match,
            ' bfound stays False and Key is reassigned below.
            For Each Key In Me.Attributes.Keys
                If Key.Trim.ToLower = "onclick" Then
                    bfound = True
                    Exit For
                End If
            Next

            If bfound = True Then
                Dim str As String = Me.Attributes.Item(Key)
                Dim strValidatorCall As String = ""

                '// Now pull apart the string, being careful not to remove the insert of the page validator if present...
                'now, split the string.
                For Each SubPart As String In str.Split(Char.Parse(";"))
                    ' Each ;-separated piece is compared with the standard validator call. For
                    ' example, the piece if (typeof(Page_ClientValidate) == 'function')
                    ' Page_ClientValidate() plus '; ' equals this string. That text is then
                    ' removed from the attribute, since __disable calls Page_ClientValidate
                    ' itself.
                    strValidatorCall = "if (typeof(Page_ClientValidate) == 'function') Page_ClientValidate(); "
                    If SubPart.Trim + "; " = strValidatorCall Then
                        ' InsensitiveReplace makes the search ignore letter case and treats its
                        ' parentheses and spaces literally.
                        Me.Attributes.Item(Key) = InsensitiveReplace(Me.Attributes.Item(Key), strValidatorCall, "")
                    End If
                Next
            End If

            '// Now build the media through which we disable the button
            '// If we are a WebControl with an onclick event handler, we simply intercept it with our javascript before it runs
            If bfound = True Then
                ' Adds a separator so the appended call starts a new statement; for example,
                ' alert('x') becomes alert('x'); return __disablebtnSave(this);.
                If Not Me.Attributes.Item(Key).Trim.EndsWith(";") Then Me.Attributes.Item(Key) += ";"
                ' Appended last so any existing handler code runs first, and the value returned by
                ' __disable decides whether the click submits.
                Me.Attributes.Item(Key) = Me.Attributes.Item(Key) + " return __disable" + Me.ClientID + "(this);"
            Else
                '// If not, We add our own, safe in the knowledge that ours will run last.
                Key = "onclick"
                ' With no existing onclick, the attribute holds only the call to the generated
                ' function.
                Me.Attributes.Add(Key, "return __disable" + Me.ClientID + "(this);")    '// We want this event to run last.
                bfound = True
            End If
        End If


    End Sub

    ''' <summary>
    ''' Replaces every match ignoring letter case by turning the search text into a regex of
    ''' character classes. strReplace goes to Regex.Replace as a replacement pattern, where a $ is
    ''' read as a substitution.
    ''' </summary>
    Private Function InsensitiveReplace(ByVal strExpression As String, ByVal strSearch As String, ByVal strReplace As String) As String


        strSearch = GetCaseInsensitiveSearch(strSearch)
        InsensitiveReplace = System.Text.RegularExpressions.Regex.Replace(strExpression, strSearch, strReplace)
    End Function

    ''' <summary>
    ''' Builds a pattern from character classes, so "Ab1" gives "[aA][bB]1". Caseless characters
    ''' are escaped, so "(" matches itself, and an empty input returns Nothing.
    ''' </summary>
    Private Function GetCaseInsensitiveSearch(ByVal strSearch As String) As String
        For i As Integer = 0 To strSearch.Length - 1
            Dim theChar As Char = strSearch.Chars(i)
            Dim lowerChar As Char = Char.ToLower(theChar)
            Dim upperChar As Char = Char.ToUpper(theChar)

            If upperChar = lowerChar Then
                GetCaseInsensitiveSearch += System.Text.RegularExpressions.Regex.Escape(theChar)
            Else
                ' Lower form then upper form, so the characters of typeof( produce
                ' [tT][yY][pP][eE][oO][fF]\(.
                GetCaseInsensitiveSearch += "[" + lowerChar + upperChar + "]"
            End If
        Next
    End Function

    ''' <summary>
    ''' Writes the input tag directly instead of through the base class, so only the attributes
    ''' written here reach the page. Nothing is written when Visible is False.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        '// Although the overridden base method provides enormous power and flexibility, it could also affect pages negatively. 
        '// If you change the actual HTML markup of the WebControl base class, there is a reduction in performance because the base class is much heavier and less efficient. 
        '// Therefore, when you develop industrial-strength controls, try to limit your changes to the Render method to adding or changing HTML attributes.
        If Me.Visible = True Then
            writer.WriteBeginTag("input")
            writer.WriteAttribute("type", "submit")
            writer.WriteAttribute("name", Me.UniqueID)
            writer.WriteAttribute("value", Me.Text)
            ' id is written only when an ID was assigned. It uses ClientID so that it matches the
            ' names inside the generated script.
            If Me.ID <> "" Then writer.WriteAttribute("id", Me.ClientID)
            If Me.CssClass <> "" Then writer.WriteAttribute("class", Me.CssClass)
            ' Only the tooltip is written with HTML encoding turned on.
            If Me.ToolTip <> "" Then writer.WriteAttribute("title", Me.ToolTip, True)
            ' A TabIndex of 0 is treated as unset and left out.
            If Me.TabIndex <> 0 Then writer.WriteAttribute("tabindex", Me.TabIndex.ToString)

            Dim strStyle As String = ""
            Dim Key As String = ""

            If MyBase.Enabled = False Then
                writer.WriteAttribute("disabled", "disabled")
            End If

            For Each Key In MyBase.Style.Keys
                strStyle += Key + ": " + MyBase.Style.Item(Key) + "; "
            Next

            ' Copies every custom attribute without encoding, including the onclick built in
            ' PreRender, so the script's quotes reach the browser as written.
            For Each Key In Me.Attributes.Keys
                writer.WriteAttribute(Key, Me.Attributes.Item(Key))
            Next

            writer.Write(" />")
        End If

    End Sub

End Class
