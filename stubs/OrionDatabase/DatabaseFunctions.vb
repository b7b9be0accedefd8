' Stand-in for the Orion server's database connection factory (stubs/OrionDatabase): the connection it
' hands out only names the SQLite file of VALTEMEX_ORION_DB; SqlHelper opens that file per command.
Imports System.Data.SqlClient

Public NotInheritable Class DatabaseFunctions
	Private Sub New()
	End Sub

	''' <summary>A connection naming the Orion database file. It is never opened as a SQL Server connection,
	''' so <paramref name="open"/> changes nothing: SqlHelper opens the SQLite file for each command.</summary>
	Public Shared Function CreateConnection(open As Boolean) As SqlConnection
		Dim builder As New SqlConnectionStringBuilder()
		builder.DataSource = SqlHelper.GetDatabasePath(Nothing)
		Return New SqlConnection(builder.ConnectionString)
	End Function
End Class
