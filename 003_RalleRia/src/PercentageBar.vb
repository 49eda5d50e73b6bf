' Renders a horizontal progress bar as nested HTML tables. An outer table carries the control's
' Style entries; inside it, a bordered table is split into a filled cell and a background cell,
' and an optional cell shows the number. Every setting lives in view state, seeded by the
' constructor. Draw builds the whole markup as a string, which Render writes out.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text

<DefaultProperty("Percentage"), ToolboxData("<{0}:PercentageBar runat=server></{0}:PercentageBar>")> _
Public Class PercentageBar
    Inherits WebControl

    ''' <summary>
    ''' Defaults are written straight into view state, so the getters find a value. Width 50 and
    ''' Height 6 are pixel counts.
    ''' </summary>
    Public Sub New()
        Me.Percentage = 0
        Me.BackgroundColour = "#ffffff"
        Me.ForegroundColour = "#ff0000"
        Me.BorderStyle = "1px solid #333333"
        Me.ShowValue = True
        Me.Width = 50
        Me.Height = 6
    End Sub

    <Browsable(True)> Public Property Percentage() As Double
        Get
            Return Convert.ToDouble(ViewState("Percentage"))
        End Get
        Set(ByVal Value As Double)
            ViewState("Percentage") = Value
        End Set
    End Property

    <Browsable(True)> Public Property BackgroundColour() As String
        Get
            Return Convert.ToString(ViewState("BackgroundColour"))
        End Get
        Set(ByVal Value As String)
            ViewState("BackgroundColour") = Value
        End Set
    End Property

    <Browsable(True)> Public Property ForegroundColour() As String
        Get
            Return Convert.ToString(ViewState("ForegroundColour"))
        End Get
        Set(ByVal Value As String)
            ViewState("ForegroundColour") = Value
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base property with a CSS border shorthand string, which is written into the
    ''' inner table's style.
    ''' </summary>
    <Browsable(True)> Public Shadows Property BorderStyle() As String
        Get
            Return Convert.ToString(ViewState("BorderStyle"))
        End Get
        Set(ByVal Value As String)
            ViewState("BorderStyle") = Value
        End Set
    End Property

    <Browsable(True)> Public Property ShowValue() As Boolean
        Get
            Return Convert.ToBoolean(ViewState("ShowValue"))
        End Get
        Set(ByVal Value As Boolean)
            ViewState("ShowValue") = Value
        End Set
    End Property

    ''' <summary>
    ''' Hides the base Unit-typed Width with a pixel Integer, used both as the inner table's width
    ''' and in the fill calculation.
    ''' </summary>
    <Browsable(True)> Public Shadows Property Width() As Integer
        Get
            Return Convert.ToInt32(ViewState("Width"))
        End Get
        Set(ByVal Value As Integer)
            ViewState("Width") = Value
        End Set
    End Property

    <Browsable(True)> Public Shadows Property Height() As Integer
        Get
            Return Convert.ToInt32(ViewState("Height"))
        End Get
        Set(ByVal Value As Integer)
            ViewState("Height") = Value
        End Set
    End Property

    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
        output.Write(Me.Draw)
    End Sub

    Friend Function Draw() As String
        Dim RemainingWidth, CompletedWidth As Integer
        Dim sb As New StringBuilder
        Dim current_style As String

        CompletedWidth = 0
        ' Scales Percentage onto Width. With Width 50 and Percentage 37, 50 / 100 * 37 = 18.5,
        ' which CInt rounds to even, giving 18 filled pixels and 32 remaining. Zero or negative
        ' percentages give no fill.
        If Me.Percentage > 0 Then
            CompletedWidth = CInt(Me.Width / 100 * Me.Percentage)
        Else
            CompletedWidth = 0
        End If

        Dim inline_style As String = ""
        current_style = ""
        ' Copies every Style entry into the outer table's style attribute as "key: value; " pairs.
        For Each current_style In Me.Style.Keys
            inline_style &= current_style & ": " & Me.Style(current_style) & "; "
        Next

        RemainingWidth = Me.Width - CompletedWidth
        sb.Append("<table cellpadding=""0"" cellspacing=""2"" style=""" & inline_style & """><tr><td valign=""bottom"">" & vbCrLf)
        sb.Append("<table cellpadding=""0"" cellspacing=""0"" style=""background-color : " & Me.BackgroundColour() & "; border : " & Me.BorderStyle() & """ width=""" & Me.Width.ToString & """ height=""" & Me.Height & """>" & vbCrLf)
        sb.Append("<tr height=""" & Me.Height.ToString & """>" & vbCrLf)
        sb.Append("<td nowrap bgcolor=""" & Me.ForegroundColour & """ style=""background-color : " & Me.ForegroundColour & ";"" width=""" & CompletedWidth & """></td>" & vbCrLf)
        ' At 99 or above the background cell is left out, leaving only the filled cell inside the
        ' inner table.
        If Me.Percentage < 99 Then
            ' The dot, written in the background colour, keeps the cell non-empty without being
            ' visible against it.
            sb.Append("<td nowrap bgcolor=""" & Me.BackgroundColour & """ style=""background-color : " & Me.BackgroundColour & ";"" width=""" & RemainingWidth & """><font size=""-7"" color=""" & Me.BackgroundColour & """>.</font></td>" & vbCrLf)
        End If
        sb.Append("</table>" & vbCrLf)
        sb.Append("</td>" & vbCrLf)
        ' The Double is concatenated as is, using the current culture's format; for example, 37.5
        ' appears as "(37.5%)" under a culture that uses a decimal point.
        If Me.ShowValue Then sb.Append("<td valign=""top""><sub>(" & Me.Percentage & "%)</sub></td>" & vbCrLf)
        sb.Append("</tr></table>" & vbCrLf)

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Stores the value in view state before drawing, so it also changes what later renders show.
    ''' </summary>
    Friend Function Draw(ByVal PercentageComplete As Double) As String
        Me.Percentage = PercentageComplete
        Return Me.Draw()
    End Function

End Class
