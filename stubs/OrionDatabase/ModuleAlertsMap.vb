' Stand-in for the Orion modules' alert-object map (stubs/OrionDatabase): the object types, their
' net-object prefixes and key columns are rows of the ModuleAlertsMap table of the Orion database.
Public NotInheritable Class ModuleAlertsMap
	Private Sub New()
	End Sub

	''' <summary>The net-object prefix of an alert object type ("N" for Node); empty when the type is unknown.</summary>
	Public Shared Function FindNetObjectPrefix(objectType As String) As String
		Dim row As String() = LookupType(objectType)
		Return If(row Is Nothing, String.Empty, row(0))
	End Function

	''' <summary>A query returning NetObjectID for the object whose id is put in for {0}; Nothing when the type is unknown.</summary>
	Public Shared Function GetActiveObjectInfoQueryTemplate(objectType As String) As String
		Dim row As String() = LookupType(objectType)
		If row Is Nothing Then Return Nothing
		Return "SELECT " & row(2) & " AS NetObjectID FROM " & row(1) & " WHERE " & row(2) & " = '{0}'"
	End Function

	Private Shared Function LookupType(objectType As String) As String()
		Using cmd = SqlHelper.GetTextCommand("SELECT NetObjectPrefix, TableName, IDField FROM ModuleAlertsMap WHERE ObjectType = @objectType")
			cmd.Parameters.AddWithValue("@objectType", objectType)
			Using reader As IDataReader = SqlHelper.ExecuteReader(cmd)
				If Not reader.Read() Then Return Nothing
				Return New String() {reader.GetString(0), reader.GetString(1), reader.GetString(2)}
			End Using
		End Using
	End Function
End Class
