Imports System.IO
Imports Mono.Data.Sqlite
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds the sample Orion database (stubs/OrionDatabase: OrionDatabase.sql, OrionDatabaseSample.sql) in a
''' temporary file once and points VALTEMEX_ORION_DB at it.
''' </summary>
Public Module OrionDatabaseFixture
    ''' <summary>
    ''' The initializer runs once, when a module member is first used, so all tests share one
    ''' database file.
    ''' </summary>
    Private ReadOnly mPath As String = CreateDatabase()

    Public ReadOnly Property DatabasePath As String
        Get
            Return mPath
        End Get
    End Property

    Private Function CreateDatabase() As String
        ' The schema scripts are read from the test assembly's folder, so the build has to copy
        ' both .sql files there.
        Dim folder As String = Path.GetDirectoryName(GetType(OrionDatabaseFixture).Assembly.Location)
        Dim file As String = Path.Combine(Path.GetTempPath(), "orion-macro-tests-" & Guid.NewGuid().ToString("N") & ".db")
        ' This connection creates the file. SqlHelper opens with FailIfMissing=True and would
        ' reject a missing one.
        Using cn As New SqliteConnection("Data Source=" & file)
            cn.Open()
            ' The schema script runs before the sample script, whose rows go into the tables it
            ' creates.
            For Each script As String In {"OrionDatabase.sql", "OrionDatabaseSample.sql"}
                Using cmd As SqliteCommand = cn.CreateCommand()
                    cmd.CommandText = IO.File.ReadAllText(Path.Combine(folder, script))
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        ' SqlHelper falls back to this variable when a connection names no Data Source.
        Environment.SetEnvironmentVariable("VALTEMEX_ORION_DB", file)
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() IO.File.Delete(file)
        Return file
    End Function
End Module
