' Stand-in for the Orion server's SQL Server data access (stubs/OrionDatabase): runs the commands it is
' given (text and parameters) on an SQLite file instead, after turning T-SQL's "Top n", "With (NoLock)",
' "dbo.", "SCOPE_IDENTITY()" and string "+" into SQLite's form. The file is the one the connection's
' Data Source names, else the one the environment variable VALTEMEX_ORION_DB names; the schema is
' OrionDatabase.sql beside it.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public NotInheritable Class SqlHelper
	Private Const DatabaseSetting As String = "VALTEMEX_ORION_DB"

	Private Shared ReadOnly mLiteral As New Regex("'(?:[^']|'')*'")
	Private Shared ReadOnly mTop As New Regex("\bTop\s*\(?\s*(\d+)\s*\)?\s*", RegexOptions.IgnoreCase)
	Private Shared ReadOnly mNoLock As New Regex("\s*\bWith\s*\(\s*NoLock\s*\)", RegexOptions.IgnoreCase)
	Private Shared ReadOnly mDbo As New Regex("(\bdbo|\[dbo\])\.", RegexOptions.IgnoreCase)
	Private Shared ReadOnly mScopeIdentity As New Regex("\bSCOPE_IDENTITY\s*\(\s*\)", RegexOptions.IgnoreCase)

	Private Sub New()
	End Sub

	Public Shared Function GetTextCommand(sql As String) As SqlCommand
		Return New SqlCommand(sql) With {.CommandType = CommandType.Text}
	End Function

	Public Shared Function ExecuteReader(cmd As SqlCommand, Optional connection As SqlConnection = Nothing, Optional transaction As SqlTransaction = Nothing) As IDataReader
		Return ExecuteReader(cmd, connection, transaction, CommandBehavior.Default)
	End Function

	Public Shared Function ExecuteReader(cmd As SqlCommand, connection As SqlConnection, transaction As SqlTransaction, behavior As CommandBehavior) As IDataReader
		Dim command As SqliteCommand = CreateCommand(cmd, connection)
		Try
			' the reader closes the SQLite connection when it is disposed
			Return command.ExecuteReader(behavior Or CommandBehavior.CloseConnection)
		Catch
			command.Connection.Dispose()
			command.Dispose()
			Throw
		End Try
	End Function

	Public Shared Function ExecuteScalar(cmd As SqlCommand, Optional connection As SqlConnection = Nothing) As Object
		Using command As SqliteCommand = CreateCommand(cmd, connection), cn As SqliteConnection = command.Connection
			Return command.ExecuteScalar()
		End Using
	End Function

	Public Shared Function ExecuteNonQuery(cmd As SqlCommand, Optional connection As SqlConnection = Nothing) As Integer
		Using command As SqliteCommand = CreateCommand(cmd, connection), cn As SqliteConnection = command.Connection
			Return command.ExecuteNonQuery()
		End Using
	End Function

	''' <summary>The SQLite file the connection's Data Source names, else the file of VALTEMEX_ORION_DB.</summary>
	Friend Shared Function GetDatabasePath(connection As SqlConnection) As String
		Dim path As String = Nothing
		If connection IsNot Nothing Then path = connection.DataSource
		If String.IsNullOrEmpty(path) Then path = Environment.GetEnvironmentVariable(DatabaseSetting)
		If String.IsNullOrEmpty(path) Then
			Throw New InvalidOperationException("The Orion database is not set: set " & DatabaseSetting & " to the path of its SQLite file.")
		End If
		Return path
	End Function

	''' <summary>Turns the T-SQL the callers write into SQLite's form; string literals stay as they are.</summary>
	Private Shared Function ToSqlite(sql As String) As String
		Dim result As New StringBuilder(sql.Length + 10)
		Dim limit As String = Nothing
		Dim position As Integer = 0
		Dim literals As MatchCollection = mLiteral.Matches(sql)

		For i As Integer = 0 To literals.Count
			Dim segmentEnd As Integer = If(i < literals.Count, literals(i).Index, sql.Length)
			Dim segment As String = sql.Substring(position, segmentEnd - position)

			segment = mDbo.Replace(mNoLock.Replace(segment, String.Empty), String.Empty)
			segment = mScopeIdentity.Replace(segment, "last_insert_rowid()")
			Dim top As Match = mTop.Match(segment)
			If limit Is Nothing AndAlso top.Success Then
				limit = top.Groups(1).Value
				segment = segment.Remove(top.Index, top.Length)
			End If

			' T-SQL joins strings with "+", SQLite with "||"
			If i > 0 AndAlso segment.TrimStart().StartsWith("+") Then
				segment = ReplaceFirst(segment, segment.IndexOf("+"c))
			End If
			If i < literals.Count AndAlso segment.TrimEnd().EndsWith("+") Then
				segment = ReplaceFirst(segment, segment.LastIndexOf("+"c))
			End If

			result.Append(segment)
			If i < literals.Count Then
				result.Append(literals(i).Value)
				position = literals(i).Index + literals(i).Length
			End If
		Next

		If limit IsNot Nothing Then
			Dim text As String = result.ToString().TrimEnd()
			If text.EndsWith(";") Then text = text.Substring(0, text.Length - 1)
			Return text & " LIMIT " & limit
		End If
		Return result.ToString()
	End Function

	Private Shared Function ReplaceFirst(segment As String, index As Integer) As String
		Return segment.Substring(0, index) & "||" & segment.Substring(index + 1)
	End Function

	Private Shared Function CreateCommand(cmd As SqlCommand, connection As SqlConnection) As SqliteCommand
		Dim cn As New SqliteConnection("Data Source=" & GetDatabasePath(connection) & ";Version=3;FailIfMissing=True")
		cn.Open()

		Dim command As SqliteCommand = cn.CreateCommand()
		command.CommandText = ToSqlite(cmd.CommandText)
		For Each parameter As SqlParameter In cmd.Parameters
			Dim value As Object = parameter.Value
			If value Is Nothing Then
				value = DBNull.Value
			ElseIf TypeOf value Is Guid Then
				value = value.ToString()
			End If
			command.Parameters.Add(New SqliteParameter(parameter.ParameterName, value))
		Next
		Return command
	End Function
End Class
