' Orion Core's status-text helper, as the macro processor uses it: the text of a status number is the
' ShortDescription of its StatusInfo row in the Orion database.
Imports ValteMex.Orion.Common

Namespace Global.ValteMex.Orion.Core.Common
    Public NotInheritable Class OrionObjectStatusHelper
        Private Sub New()
        End Sub

        ''' <summary>The StatusInfo text of a status number; Resources.StatusDesc_Unknown when it has none.</summary>
        Public Shared Function GetLocalizedStatusText(ByVal status As Integer) As String
            Using cmd As SqlClient.SqlCommand = SqlHelper.GetTextCommand("SELECT ShortDescription FROM StatusInfo WHERE StatusId = @status")
                cmd.Parameters.AddWithValue("@status", status)
                Dim text As Object = SqlHelper.ExecuteScalar(cmd)
                If text Is Nothing OrElse IsDBNull(text) Then Return ValteMex.Orion.Core.Strings.Resources.StatusDesc_Unknown
                Return CStr(text).Trim()
            End Using
        End Function
    End Class
End Namespace
