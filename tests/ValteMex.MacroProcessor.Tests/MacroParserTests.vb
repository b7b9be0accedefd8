Imports System.IO
Imports ValteMex.Orion.Common
Imports ValteMex.Orion.MacroProcessor
Imports Xunit

''' <summary>The macro processor's jobs (M1..M6) on the sample Orion database, then its rules and error paths.</summary>
Public Class MacroParserTests
    ''' <summary>
    ''' Reading DatabasePath first makes the fixture module build the database and set
    ''' VALTEMEX_ORION_DB before any query runs. CreateConnection then names that file, and the
    ''' dictionary is refreshed from the current DataDictionaryFolder, so M5's folder swap reaches
    ''' every new parser.
    ''' </summary>
    Private Shared Function NewParser(id As String, type As String) As MacroParser
        Assert.NotNull(OrionDatabaseFixture.DatabasePath)
        Dim parser As New MacroParser(id, type)
        parser.MyDBConnection = DatabaseFunctions.CreateConnection(False)
        parser.RefreshDataDictionary()
        Return parser
    End Function

    <Fact>
    Public Sub M1_ParseMacros_ResolvesContextColumnsParentsSqlUrlsAndStatus()
        Dim node As MacroParser = NewParser("1", "Node")
        node.NodeID = 1
        node.ObjectName = "core"
        node.AcknowledgeURL = "/Orion/Ack.aspx?id=7"
        ' The expected text uses the sample Node 1 row. A relative AcknowledgeURL comes back as
        ' the site base plus the path, as the second assertion shows.
        Assert.Equal(Now.Year & " core 1 core-router 10.0.0.1 core-router.lab 2026-12-01 08:30 Up" & vbCrLf,
                     node.ParseMacros("${YEAR} ${ObjectName} ${NodeID} ${Caption} ${IP} ${SystemName} ${LastBoot} ${Status}${CRLF}"))
        node.AlertID = New Guid("6F9619FF-8B86-D011-B42D-00C04FC964FF")
        ' The inner ${NodeID} becomes 1 before the SQL macro runs, and the count query returns 2.
        ' The expected Notes text holds the O'Brien that the LIKE query in
        ' SqlMacro_RunsOnlySelectsAndReportsErrors counts once.
        Assert.Equal("2 interfaces; http://orion.lab:8787/Orion/View.aspx?NetObject=N:1 http://orion.lab:8787/Orion/Ack.aspx?id=7 noc@orion.lab Router O'Brien is looking at it",
                     node.ParseMacros("${SQL:SELECT COUNT(*) FROM Interfaces WHERE NodeID=${NodeID}} interfaces; ${NodeDetailsURL} ${AcknowledgeURL} ${DefaultEmailTo} ${Notes}"))

        Dim nic As MacroParser = NewParser("11", "Interface")
        ' The SQL macro is already in SQLite form: ToSqlite rewrites only a "+" that sits next to
        ' a string literal, so "||" passes through unchanged.
        Assert.Equal("core-router - eth0 on core-router (Up): 100 Mbps, 001A.2B3C.4D5E, I:11",
                     nic.ParseMacros("${Caption} on ${Node.Caption} (${Node.Status}): ${InBps AS BPS}, ${PhysicalAddress}, ${SQL:SELECT 'I:' || ${InterfaceID}}"))
        ' innermost first: ${NodeID} of the interface's parent row picks the node
        Assert.Equal("edge-switch", NewParser("21", "Interface").ParseMacros("${SQL:SELECT Caption FROM Nodes WHERE NodeID=${Node.NodeID}}"))

        ' A column with no value stays exactly as written, spaces around it included.
        Assert.Equal("a ${NoSuchColumn} b", nic.ParseMacros("a ${NoSuchColumn} b"))
    End Sub

    <Fact>
    Public Sub M2_SqlSearch_PutsRawValuesWithQuotesDoubled()
        Dim parser As MacroParser = NewParser("1", "Node")
        parser.ObjectName = "O'Brien"
        ' In the $@Name@ form with the last argument True, values are inserted raw with quotes
        ' doubled: O'Brien becomes O''Brien, and NodeID stays unformatted as 1.
        Assert.Equal("A='O''Brien' AND ID=1 AND C='core-router'",
                     parser.ParseMacros("A='$@ObjectName@' AND ID=$@NodeID@ AND C='$@Caption@'", "1", "Node", True))
    End Sub

    <Fact>
    Public Sub M3_HtmlEncoding_EncodesMacroValuesOnly()
        Dim parser As MacroParser = NewParser("1", "Node")
        parser.ObjectName = "<O'Brien>"
        ' PrepareHTMLEncoding wraps each macro except AcknowledgeURL in @{...}. The order is
        ' prepare, then parse, then encode, so only values are HTML-encoded and the literal <b>
        ' markup survives.
        Dim text As String = parser.PrepareHTMLEncoding("<b>${ObjectName}</b> ${AcknowledgeURL} ${NodeID}")
        Assert.Equal("<b>@{${ObjectName}}</b> ${AcknowledgeURL} @{${NodeID}}", text)
        Assert.Equal("<b>&lt;O&#39;Brien&gt;</b> http://orion.lab:8787 1", parser.EncodeMacro(parser.ParseMacros(text)))
    End Sub

    <Fact>
    Public Sub M4_TypeMetadata_ComesFromTheNetObjectsFile()
        ' Lookups accept a type name or a table name in any case.
        Assert.Equal("Interfaces", MacroParser.LookupTableName("Interface"))
        Assert.Equal("Interfaces", MacroParser.LookupTableName("interfaces"))
        Assert.Equal("NodeID", MacroParser.LookupIDField("Nodes"))
        Assert.Equal("Caption", MacroParser.LookupNameField("Interface"))
        Dim table As String = "t", id As String = "i", name As String = "n"
        MacroParser.FillNetObjectTypeInfo("Interface", table, id, name)
        Assert.Equal({"Interfaces", "InterfaceID", "Caption"}, {table, id, name})

        ' For an unknown type, the table lookup gives an empty string and the ID field lookup
        ' gives Nothing. FillNetObjectTypeInfo leaves its ByRef arguments as they were, so table
        ' keeps "Interfaces" from the call before.
        Assert.Equal("", MacroParser.LookupTableName("Volume"))
        Assert.Null(MacroParser.LookupIDField("Volume"))
        MacroParser.FillNetObjectTypeInfo("Volume", table, id, name)
        Assert.Equal("Interfaces", table)
    End Sub

    <Fact>
    Public Sub M5_DataDictionary_LoadsRefreshesAndFormats()
        ' DataDictionaryFolder is shared, so it is restored in Finally, or later tests would load
        ' from a deleted folder.
        Dim defaultFolder As String = MacroParser.DataDictionaryFolder
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ff-" & Guid.NewGuid().ToString("N"))).FullName
        Dim file As String = Path.Combine(folder, "Test.FieldFormats")
        Try
            IO.File.WriteAllText(file, "<FieldFormats><Field TABLE=""Interfaces"" NAME=""InBps"" UNITS=""@{MACROPARSERCODE_IBO_9}""/>" &
                                       "<Field TABLE=""Nodes"" NAME=""MachineType"" PARSER=""MachineType""/></FieldFormats>")
            MacroParser.DataDictionaryFolder = folder
            Dim parser As MacroParser = NewParser("21", "Interface")
            Assert.True(parser.DataDictionaryState.HasFlag(DataDictionaryStates.DictionaryLoaded))
            ' Interface 21 stores 5,000,000. With UNITS it is shown as 5,000,000 / 1,000,000 =
            ' 5.00, followed by " M" and "bps".
            Assert.Equal("5.00 Mbps", parser.ParseMacros("${InBps}"))
            ' the discovery lookups stay behind the Engine licence: no key, so no vendor data
            Assert.Equal("Unknown", NewParser("1", "Node").ParseMacros("${MachineType}"))

            ' an edited file is picked up by the next load
            IO.File.WriteAllText(file, "<FieldFormats><Field TABLE=""Interfaces"" NAME=""InBps"" FORMAT=""#,##0""/></FieldFormats>")
            ' Reloading the edited file replaces the earlier UNITS entry. The next parser
            ' therefore applies FORMAT #,##0 and prints 5,000,000 with no unit.
            Assert.True(MacroParser.LoadDataDictionaryFile(file))
            Assert.Equal("5,000,000", NewParser("21", "Interface").ParseMacros("${InBps}"))
        Finally
            MacroParser.DataDictionaryFolder = defaultFolder
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub M6_NetObjectStatus_ReadsStatusInfo()
        Dim node As MacroParser = NewParser("2", "Node")
        ' The status reads NodeID, not the id given to the constructor. While NodeID is unset it
        ' falls back to StatusDesc_Unknown, and an interface needs NetObjectID set instead.
        Assert.Equal("Unknown", node.GetNetObjectStatus())
        node.NodeID = 2
        Assert.Equal("Down", node.GetNetObjectStatus())
        Dim nic As MacroParser = NewParser("21", "Interface")
        nic.NetObjectID = "21"
        Assert.Equal("Warning", nic.GetNetObjectStatus())
    End Sub

    <Fact>
    Public Sub MacroOfAnotherObject_NeverReadsAnUnrelatedRow()
        ' Interface is no parent of a node, and interface 99 has no row: both stay as written
        Assert.Equal("${Caption OF Interface}", NewParser("1", "Node").ParseMacros("${Caption OF Interface}"))
        ' Interface 99 has no row, so its parent macro cannot resolve. Interface 12's parent node
        ' does resolve through the OF form.
        Assert.Equal("${Node.Caption}", NewParser("99", "Interface").ParseMacros("${Node.Caption}"))
        Assert.Equal("core-router", NewParser("12", "Interface").ParseMacros("${Caption OF Node}"))
    End Sub

    <Fact>
    Public Sub ParserOverride_AppliesToThatMacroOnly()
        Dim parser As MacroParser = NewParser("11", "Interface")
        ' The AS IP override drops the dots for this macro only. The next plain ${PhysicalAddress}
        ' gets the field's dotted format again.
        Assert.Equal("001A2B3C4D5E 100 Mbps", parser.ParseMacros("${PhysicalAddress AS IP} ${InBps}"))
        Assert.Equal("001A.2B3C.4D5E", parser.ParseMacros("${PhysicalAddress}"))
        ' The key joins the ModuleAlertsMap prefix "N", a colon and the id.
        Assert.Equal("N:1", NewParser("1", "Node").ActiveObjectKey)
    End Sub

    <Fact>
    Public Sub SqlMacro_RunsOnlySelectsAndReportsErrors()
        Dim parser As MacroParser = NewParser("1", "Node")
        ' Only SELECT runs. A failing SELECT returns the error text, and an empty result leaves
        ' the whole text unchanged.
        Assert.Equal("${SQL:DELETE FROM Nodes}", parser.ParseMacros("${SQL:DELETE FROM Nodes}"))
        Assert.StartsWith("MACRO SQL ERROR - ", parser.ParseMacros("${SQL:SELECT Nope FROM Nodes}"))
        Assert.Equal("x ${SQL:SELECT Caption FROM Nodes WHERE NodeID=99}", parser.ParseMacros("x ${SQL:SELECT Caption FROM Nodes WHERE NodeID=99}"))
        ' The quote doubled inside the literal passes through, because ToSqlite copies matched
        ' string literals untouched.
        Assert.Equal("1", parser.ParseMacros("${SQL:SELECT COUNT(*) FROM AlertStatus WHERE Notes LIKE '%O''Brien%'}"))
        parser.MyDBConnection = Nothing
        ' Without a connection, column macros stay as written.
        Assert.Equal("x ${Caption}", parser.ParseMacros("x ${Caption}"))
    End Sub

    <Fact>
    Public Sub Values_AreNotParsedAgain_AndCommonMacrosNeedNoObjectType()
        Dim parser As MacroParser = NewParser("1", "Node")
        parser.ObjectName = "lab ${NodeID}"
        ' The value "lab ${NodeID}" is inserted once and not parsed again. The nested
        ' ${ObjectType} becomes Node before the OF macro resolves.
        Assert.Equal("lab ${NodeID} core-router", parser.ParseMacros("${ObjectName} ${Caption OF ${ObjectType}}"))

        ' A parser built without an id, type or connection still resolves the common macros.
        Dim plain As New MacroParser()
        plain.AlertName = "CPU load"
        Assert.Equal(Now.Year & " CPU load", plain.ParseMacros("${YEAR} ${AlertName}"))
    End Sub

    <Fact>
    Public Sub Definitions_SkipNamelessTypesAndReloadAfterClear()
        Dim types As New NetObjectTypes()
        ' The first NetObject has no NAME and is skipped, so "Volume" resolves through the second.
        types.RefreshFromXml("<NetObjects><NetObject TABLE=""Volumes"" IDFIELD=""VolumeID""/><NetObject NAME=""Volume"" TABLE=""Volumes"" IDFIELD=""VolumeID""/></NetObjects>")
        Assert.Equal("Volumes", types.LookupTableName("Volume"))

        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ff-" & Guid.NewGuid().ToString("N"))).FullName
        Try
            IO.File.WriteAllText(Path.Combine(folder, "Test.FieldFormats"), "<FieldFormats><Field TABLE=""Nodes"" NAME=""Vendor""/></FieldFormats>")
            Dim dictionary As New DataDictionary()
            dictionary.DictionaryFolder = folder
            Assert.True(dictionary.Refresh(Nothing))
            dictionary.Clear()
            ' Clear followed by Refresh loads the file's one Field again, leaving Count at 1
            ' rather than 2.
            Assert.True(dictionary.Refresh(Nothing))
            Assert.Equal(1, dictionary.Count)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
