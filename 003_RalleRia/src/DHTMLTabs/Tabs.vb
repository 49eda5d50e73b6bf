' Renders a DHTML tab strip as a two-row table: the first row has three header cells plus a spacer
' for each tab, and the second row has one content div for each TabPage child, with only the
' selected index styled as active. Tab pages arrive through AddParsedSubObject, which adds each
' one to both the TabPages collection and the child controls. Before output, RegisterScriptBlocks
' adds three things: a shared script read from an embedded resource, a client object for this
' control, and a style block. The selected index reaches the browser in a hidden field named after
' the control's ID. On post back, LoadPostData reads that field back into view state, and when the
' index changed, RaisePostDataChangedEvent fires SelectedTabChanged.
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.Web.UI

Namespace DHTMLTabs
    <DefaultProperty("TabPages"), ToolboxData("<{0}:Tabs runat=server></{0}:Tabs>"), ParseChildren(False)> Public Class Tabs
        Inherits WebControls.WebControl
        Implements IPostBackDataHandler

        ' PUBLIC MEMBERS
        ' --------------

#Region " Public Members "

#Region " Events "

        ''' <summary>
        ''' Raised through RaisePostDataChangedEvent, which the page calls only after LoadPostData
        ''' has returned True, meaning the posted index differed from the stored one.
        ''' </summary>
        Public Event SelectedTabChanged As EventHandler

#End Region

#End Region

#Region " Properties "

#Region " Miscellaneous Properties "

        ''' <summary>
        ''' Kept in view state under a key built from the control's ID. Before anything is stored,
        ''' converting Nothing gives 0, so the first tab starts out selected.
        ''' </summary>
        Public Property SelectedTabIndex() As Integer
            Get
                Return CType(Me.ViewState("RalleRia_TabControl" & GetUniqueID() & "_SelectedTabIndex"), Integer)
            End Get
            Set(ByVal Value As Integer)
                Me.ViewState("RalleRia_TabControl" & GetUniqueID() & "_SelectedTabIndex") = Value
            End Set
        End Property

        Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean Implements System.Web.UI.IPostBackDataHandler.LoadPostData
            ' Captured before the assignment below so that the comparison sees the old index. The
            ' key read here is the name of the hidden field that Render registers.
            Dim presentValue As Object = SelectedTabIndex

            Try
                ' The posted string is converted to Integer. A missing or non-numeric value throws
                ' and is caught, giving False. Only a changed index returns True.
                SelectedTabIndex = postCollection.Item(GetUniqueID)
                Return SelectedTabIndex <> presentValue
            Catch
                Return False
            End Try
        End Function

        Public Sub RaisePostDataChangedEvent() Implements System.Web.UI.IPostBackDataHandler.RaisePostDataChangedEvent
            OnSelectedTabChanged(EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Overridable, so a derived class can act on a tab change before raising the event or in
        ''' place of it.
        ''' </summary>
        Protected Overridable Sub OnSelectedTabChanged(ByVal e As EventArgs)
            RaiseEvent SelectedTabChanged(Me, e)
        End Sub

#End Region

#Region " Presentation Properties "

        ''' <summary>
        ''' Supplies the inline style sheet that RegisterScriptBlocks uses only when
        ''' ExternalStyleSheet is empty.
        ''' </summary>
        Private _ColourScheme As ITabColourScheme = New BlueTabsColourScheme
        Public Property ColourScheme() As ITabColourScheme
            Get
                Return _ColourScheme
            End Get
            Set(ByVal Value As ITabColourScheme)
                _ColourScheme = Value
            End Set
        End Property

        ''' <summary>
        ''' When not empty, a link element pointing to this URL is registered instead of the colour
        ''' scheme's inline styles.
        ''' </summary>
        Private _ExternalStyleSheet As String = String.Empty
        Public Property ExternalStyleSheet() As String
            Get
                Return _ExternalStyleSheet
            End Get
            Set(ByVal Value As String)
                _ExternalStyleSheet = Value
            End Set
        End Property

#End Region

#Region " Functionality Properties "

        ''' <summary>
        ''' When not empty, this name is assigned to onShowFunctionName on this control's client
        ''' object, inside double quotes.
        ''' </summary>
        Private _OnTabChangeJavaScriptFunctionName As String = String.Empty
        Public Property OnTabChangeJavaScriptFunctionName() As String
            Get
                Return _OnTabChangeJavaScriptFunctionName
            End Get
            Set(ByVal Value As String)
                _OnTabChangeJavaScriptFunctionName = Value
            End Set
        End Property

#End Region

#End Region

#Region " Methods "

        ''' <summary>
        ''' Colons cannot appear in JavaScript identifiers, so they become underscores; for example,
        ''' "Form1:Tabs1" gives "Form1_Tabs1". Every element ID, script key, view state key and the
        ''' hidden field name is built from this value.
        ''' </summary>
        Private Function GetUniqueID() As String
            Return UniqueID.Replace(":", "_")
        End Function

        ''' <summary>
        ''' RegisterScriptBlocks also runs in OnPreRender. Calling it again here registers nothing
        ''' new, because each block is checked by key first. With no tab pages, only a fixed
        ''' placeholder table is written.
        ''' </summary>
        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)

            'Check we have at least one tab.
            If _TabPages.Count > 0 Then

                'Register the appropriate script blocks.
                RegisterScriptBlocks()

                'Start rendering the control.
                writer.WriteBeginTag("table")
                writer.WriteAttribute("cellspacing", "0")
                writer.Write(HtmlTextWriter.TagRightChar)

                'Put down the basic structure.
                writer.WriteFullBeginTag("tr")
                ' Each tab gets four cells: left edge, caption, right edge and spacer. The edge
                ' and caption cells carry the Active class variants for the selected tab and IDs
                ' ending in _0, _1 and _2.
                For i As Integer = 0 To (_TabPages.Count - 1)
                    writer.WriteBeginTag("td")
                    If i = SelectedTabIndex Then
                        writer.WriteAttribute("class", "ActiveOpenTab")
                    Else
                        writer.WriteAttribute("class", "OpenTab")
                    End If
                    writer.WriteAttribute("id", "RalleRia_TabControl" & GetUniqueID() & "_TabHeader_" & i.ToString & "_0")
                    writer.Write(HtmlTextWriter.TagRightChar)
                    writer.Write("&nbsp;")
                    writer.WriteEndTag("td")
                    writer.WriteLine()

                    writer.WriteBeginTag("td")
                    If i = SelectedTabIndex Then
                        writer.WriteAttribute("class", "ActiveMiddleTab")
                    Else
                        writer.WriteAttribute("class", "MiddleTab")
                    End If
                    writer.WriteAttribute("id", "RalleRia_TabControl" & GetUniqueID() & "_TabHeader_" & i.ToString & "_1")
                    writer.Write(HtmlTextWriter.TagRightChar)
                    writer.WriteLine()

                    writer.WriteBeginTag("a")
                    writer.WriteAttribute("class", "TabLink")
                    ' A click calls showTab with this tab's index on the client object that
                    ' RegisterScriptBlocks declares for this control.
                    writer.WriteAttribute("onclick", "JavaScript: __RalleRia_TabControl" & GetUniqueID() & ".showTab(" & i.ToString & ");")
                    writer.Write(HtmlTextWriter.TagRightChar)
                    ' The caption is written as is, without HTML encoding, so any markup in it
                    ' renders as markup.
                    writer.Write(_TabPages.Item(i).Caption)
                    writer.WriteEndTag("a")
                    writer.WriteLine()

                    writer.WriteEndTag("td")
                    writer.WriteLine()

                    writer.WriteBeginTag("td")
                    If i = SelectedTabIndex Then
                        writer.WriteAttribute("class", "ActiveCloseTab")
                    Else
                        writer.WriteAttribute("class", "CloseTab")
                    End If
                    writer.WriteAttribute("id", "RalleRia_TabControl" & GetUniqueID() & "_TabHeader_" & i.ToString & "_2")
                    writer.Write(HtmlTextWriter.TagRightChar)
                    writer.Write("&nbsp;")
                    writer.WriteEndTag("td")
                    writer.WriteLine()

                    writer.WriteBeginTag("td")
                    writer.WriteAttribute("class", "Spacer")
                    writer.Write(HtmlTextWriter.TagRightChar)
                    writer.Write("&nbsp;")
                    writer.WriteEndTag("td")
                    writer.WriteLine()

                Next

                ' A final Closer cell ends the header row, which therefore has Count * 4 + 1
                ' cells.
                writer.WriteBeginTag("td")
                writer.WriteAttribute("class", "Closer")
                writer.Write(HtmlTextWriter.TagRightChar)
                writer.Write("&nbsp;")
                writer.WriteEndTag("td")
                writer.WriteLine()

                writer.WriteEndTag("tr")
                writer.WriteLine()

                'From here, we put down the content boxes.
                writer.WriteFullBeginTag("tr")
                writer.WriteLine()
                writer.WriteBeginTag("td")
                writer.WriteAttribute("class", "MainTab")
                ' With 3 tabs this gives a colspan of 22, while the header row above has 13 cells.
                writer.WriteAttribute("colspan", (_TabPages.Count * 4 + 10).ToString)
                writer.Write(HtmlTextWriter.TagRightChar)
                writer.WriteLine()

                For i As Integer = 0 To _TabPages.Count - 1
                    writer.WriteBeginTag("div")
                    writer.WriteAttribute("id", "RalleRia_TabControl" & GetUniqueID() & "_Content_" & i.ToString)
                    ' Every page's content is rendered. Only the selected page gets ActiveTab; all
                    ' the others get DisabledTab.
                    If i = SelectedTabIndex Then
                        writer.WriteAttribute("class", "ActiveTab")
                    Else
                        writer.WriteAttribute("class", "DisabledTab")
                    End If
                    writer.Write(HtmlTextWriter.TagRightChar)
                    ' Tab pages are rendered directly here. This override never calls the base
                    ' implementation, so the Controls collection is not walked.
                    _TabPages(i).RenderControl(writer)
                    writer.WriteEndTag("div")
                    writer.WriteLine()
                Next

                writer.WriteEndTag("td")
                writer.WriteLine()

                writer.WriteEndTag("tr")
                writer.WriteLine()

                writer.WriteEndTag("table")
                writer.WriteLine()
                writer.WriteLine()

                ' The hidden field carries the current index back on post back so that
                ' LoadPostData can read it.
                Page.RegisterHiddenField(GetUniqueID, SelectedTabIndex)

            Else
                'Without any tabs, just render a label.
                writer.Write("<table><tr><td>Torvodor Tabs</td></tr></table>")
            End If

        End Sub

        ''' <summary>
        ''' Registers three independent blocks, each checked by key first, so each is registered
        ''' only once per page even though OnPreRender and Render both call this method.
        ''' </summary>
        Private Sub RegisterScriptBlocks()
            'Firstly, check if the tabs script object is already loaded -- without it, we don't work.
            If Not (Page.IsClientScriptBlockRegistered("RalleRia_Tabs")) Then
                'Read the script from our library, do the replacements, and then register it.
                Dim a As Reflection.Assembly
                Dim s As IO.Stream
                Dim sr As IO.StreamReader
                Dim buf As String = ""

                a = Me.GetType.Assembly
                ' If no resource with this name exists, the stream is Nothing and the StreamReader
                ' constructor throws.
                s = a.GetManifestResourceStream("RalleRia.RalleRia_Tabs_Script.txt")
                sr = New IO.StreamReader(s)
                buf = sr.ReadToEnd()
                sr.Close()
                ' The shared block's key does not include the control ID. With several Tabs
                ' controls on one page, only the first to register supplies the tab count and ID
                ' substituted here.
                buf = buf.Replace(Constants.TabCountString, _TabPages.Count)
                buf = buf.Replace(Constants.UniqueID, GetUniqueID)

                Page.RegisterClientScriptBlock("RalleRia_Tabs", buf)
            End If

            'Secondly, check if the specific tab control script object is registered.
            If Not (Page.IsClientScriptBlockRegistered("__RalleRia_TabControl" & GetUniqueID)) Then
                'Write the block, and then register it.
                Dim buf As String
                ' Declares a page-global object named after this control's ID; the header links'
                ' onclick handlers call methods on it.
                buf = "<script language=""JavaScript""><!--" & vbCrLf & vbCrLf _
                & "    var __RalleRia_TabControl" & GetUniqueID & " = new RalleRia_TabControl();" & vbCrLf

                If _OnTabChangeJavaScriptFunctionName.Length > 0 Then
                    buf &= "   __RalleRia_TabControl" & GetUniqueID() & ".onShowFunctionName = """ & _OnTabChangeJavaScriptFunctionName & """;" & vbCrLf
                End If

                ' Passes the same tab count and ID that Render uses to build its element IDs.
                buf = buf & "    __RalleRia_TabControl" & GetUniqueID & ".tabCount = " & _TabPages.Count & ";" & vbCrLf _
                & "    __RalleRia_TabControl" & GetUniqueID & ".uniqueID = '" & GetUniqueID & "';" & vbCrLf & vbCrLf _
                & "//--></script>" & vbCrLf

                Page.RegisterClientScriptBlock("__RalleRia_TabControl" & GetUniqueID, buf)
            End If

            'Thirdly, check if the tab colour scheme is set.
            If Not (Page.IsClientScriptBlockRegistered("RalleRia_TabControl" & GetUniqueID & "_ColourScheme")) Then
                If _ExternalStyleSheet.Length > 0 Then
                    Page.RegisterClientScriptBlock("RalleRia_TabControl" & GetUniqueID & "_ColourScheme", "<link href='" & _ExternalStyleSheet & "' rel='stylesheet' type='text/css'/>" & vbCrLf)
                Else
                    Page.RegisterClientScriptBlock("RalleRia_TabControl" & GetUniqueID & "_ColourScheme", _ColourScheme.GetInlineStyleSheet)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Registering here places the blocks before the form starts rendering, which is where
        ''' client script blocks are written out.
        ''' </summary>
        Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
            MyBase.OnPreRender(e)
            RegisterScriptBlocks()
        End Sub

#End Region

#Region " Constructor Method "

        Public Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Design-Time "

        ''' <summary>
        ''' Filled by AddParsedSubObject from the markup between the control's tags; the same
        ''' TabPage objects are also added to Controls.
        ''' </summary>
        Private _TabPages As TabPageCollection = New TabPageCollection
        Public ReadOnly Property TabPages() As TabPageCollection
            Get
                Return _TabPages
            End Get
        End Property

        ''' <summary>
        ''' Keeps only objects whose type is exactly TabPage. Derived types, literal text and other
        ''' controls between the tags are dropped, and any exception is swallowed.
        ''' </summary>
        Protected Overrides Sub AddParsedSubObject(ByVal obj As Object)
            Try
                Dim TP As New TabPage

                If obj.GetType Is TP.GetType Then
                    TP = CType(obj, TabPage)
                    _TabPages.Add(TP)

                    Me.Controls.Add(TP)
                End If
            Catch ex As Exception

            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Placeholders that are replaced in the embedded shared script before it is registered.
        ''' </summary>
        Private Class Constants
            Public Const TabCountString As String = "##TABCOUNT##"
            Public Const UniqueID As String = "##UNIQUEID##"
        End Class

    End Class

End Namespace
