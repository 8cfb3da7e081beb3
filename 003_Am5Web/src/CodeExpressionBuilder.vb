Imports System.Web.Compilation
Imports System.Web.UI
Imports System.CodeDom


#Region "CodeLiteral : Pour embarquer du code c# dans du aspx"
''' <summary>
''' CodeLiteral : Pour embarquer du code c# entre <%C ... %>
''' parent class Expression builder
''' </summary>
''' <remarks>
''' Inspiré de : 
''' http://www.codeproject.com/Articles/15678/Execute-code-in-your-aspx-page-without-codebehind
''' </remarks>
<ExpressionPrefix("Code")> _
Public Class CodeExpressionBuilder
    Inherits ExpressionBuilder

    ''' <summary>
    ''' Used as &lt;%$ Code: expr %&gt;. The text after the prefix is copied verbatim into the
    ''' generated page class, so it must be valid in the page's language and is compiled, not
    ''' evaluated at run time.
    ''' </summary>
    Public Overrides Function GetCodeExpression(ByVal entry As BoundPropertyEntry, _
            ByVal parsedData As Object, ByVal context As ExpressionBuilderContext) _
                  As CodeExpression
        Return New CodeSnippetExpression(entry.Expression)
    End Function

End Class
#End Region
