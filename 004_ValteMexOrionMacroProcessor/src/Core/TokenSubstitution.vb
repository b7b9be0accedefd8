' Orion Core's i18n token substitution, as the macro processor uses it: a token @{Name} in a schema file
' stands for the text of the string resource Name (ValteMex.Orion.Core.Strings.Resources); tokens of no
' such resource stay as they are.
Imports System.Text.RegularExpressions
Imports System.Reflection

Namespace Global.ValteMex.Orion.Core.Common.i18n
    Public Class TokenSubstitution
        Private Shared ReadOnly mTokenFinder As New Regex("@\{(\w+)\}", RegexOptions.Compiled)

        ''' <summary>Reads the XML file with its tokens replaced by their texts.</summary>
        Public Shared Function LoadXDoc(ByVal fileName As String) As XDocument
            Return XDocument.Parse(SubstituteTokens(IO.File.ReadAllText(fileName)))
        End Function

        Private Shared Function SubstituteTokens(ByVal text As String) As String
            Return mTokenFinder.Replace(text, AddressOf TokenText)
        End Function

        Private Shared Function TokenText(ByVal token As Match) As String
            Dim resource As PropertyInfo = GetType(ValteMex.Orion.Core.Strings.Resources).GetProperty(token.Groups(1).Value, BindingFlags.Public Or BindingFlags.Static)
            If resource Is Nothing Then Return token.Value
            Return Security.SecurityElement.Escape(CStr(resource.GetValue(Nothing)))
        End Function
    End Class
End Namespace
