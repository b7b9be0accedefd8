' Stand-in for the Orion business layer's event writer (stubs/OrionDatabase): writes the event into the
' Events table of the Orion database (OrionDatabase.sql).
Public NotInheritable Class BusinessLayerOrionEvent
	Private Sub New()
	End Sub

	Public Shared Sub WriteEvent(message As String, eventType As Integer)
		Using cmd = SqlHelper.GetTextCommand("INSERT INTO Events (EventTime, EventType, Message) VALUES (@eventTime, @eventType, @message)")
			cmd.Parameters.AddWithValue("@eventTime", DateTime.Now)
			cmd.Parameters.AddWithValue("@eventType", eventType)
			cmd.Parameters.AddWithValue("@message", message)
			SqlHelper.ExecuteNonQuery(cmd)
		End Using
	End Sub
End Class
