Public Class AdvancedStyle
    Inherits System.Collections.Hashtable

    Private _CSSClassName As String = ""

    ''' <summary>
    ''' Represents a class level style referable within the page
    ''' </summary>
    ''' <param name="CSSClassName">The name of the class without its head identifier (i.e. <b>testclass</b>)</param>
    ''' <remarks></remarks>
    Sub New(ByVal CSSClassName As String)
        _CSSClassName = CSSClassName
    End Sub

    Public Property CSSClassName() As String
        Get
            Return _CSSClassName
        End Get
        Set(ByVal Value As String)
            _CSSClassName = Value
        End Set
    End Property

    ''' <summary>
    ''' Hashtable.Add throws ArgumentException if the parameter is already present.
    ''' </summary>
    Public Sub AddStyleParameter(ByVal Parameter As String, ByVal Value As String)
        Me.Add(Parameter, Value)
    End Sub

    Public Function RenderClass() As String

        Dim sb As New System.Text.StringBuilder

        Dim strParam As String = ""
        Dim strValue As String = ""

        ' The class name is given without its dot, which is added here.
        sb.Append("." + _CSSClassName + System.Environment.NewLine)
        sb.Append("{" + System.Environment.NewLine)

        ' Hashtable order is not insertion order, so properties render in no fixed sequence.
        For Each strParam In MyBase.Keys
            Try
                ' Values are written as given: a style block decodes no entities. A value whose
                ' conversion fails becomes a comment line instead.
                strValue = System.Convert.ToString(Me.Item(strParam))
                sb.Append("   " + strParam + ": " + strValue + ";" + System.Environment.NewLine)
            Catch
                sb.Append("   " + "/* Bad style property found */" + System.Environment.NewLine)
            End Try

        Next

        sb.Append("}" + System.Environment.NewLine)

        Return sb.ToString

    End Function

End Class
