' The Orion Core string resources that the macro processor uses (the product's resource assembly is not
' in the tree): plain English texts.
Namespace Global.ValteMex.Orion.Core.Strings
    ''' <summary>
    ''' TokenSubstitution finds these by name through reflection on public static properties, so an
    ''' @{Name} token resolves only while a property of exactly that name stays here.
    ''' </summary>
    Public Class Resources
        Public Shared ReadOnly Property MACROPARSERCODE_IBO_1 As String = "Acknowledged"
        Public Shared ReadOnly Property MACROPARSERCODE_IBO_2 As String = "Not Acknowledged"
        Public Shared ReadOnly Property MACROPARSERCODE_IBO_3 As String = "{0}.{1}.{2}"
        Public Shared ReadOnly Property MACROPARSERCODE_IBO_4 As String = " k"
        ''' <summary>
        ''' The unit texts start with a space, so " M" followed by "bps" gives the " Mbps" in test
        ''' outputs such as "100 Mbps".
        ''' </summary>
        Public Shared ReadOnly Property MACROPARSERCODE_IBO_5 As String = " M"
        Public Shared ReadOnly Property MACROPARSERCODE_IBO_6 As String = " G"
        Public Shared ReadOnly Property MACROPARSERCODE_IBO_7 As String = " T"
        Public Shared ReadOnly Property MACROPARSERCODE_IBO_8 As String = " P"
        ''' <summary>
        ''' The M5 field-format file names this one as @{MACROPARSERCODE_IBO_9}.
        ''' </summary>
        Public Shared ReadOnly Property MACROPARSERCODE_IBO_9 As String = "bps"
        ''' <summary>
        ''' GetLocalizedStatusText returns this when StatusInfo has no row or a NULL text; the tests
        ''' expect "Unknown".
        ''' </summary>
        Public Shared ReadOnly Property StatusDesc_Unknown As String = "Unknown"
        Public Shared ReadOnly Property TRAPSERVICECODE_SO_32 As String = "{0} is {1}"
        Public Shared ReadOnly Property LIBCODE_VM0_1 As String = "Error: "
    End Class
End Namespace
