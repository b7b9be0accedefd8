' Combines four groups of helpers: a lookup engine that reads interface-type and vendor names from
' a local Jet database file, string conversions between MAC address formats, a cache of single-row
' SQL Server query results keyed by query text and parameters, and a registry of network object
' types read from XML schema files. The engine's lookups all depend on the shared licensed flag,
' which setting License controls, and each lookup opens and disposes its own connection.
' NetObjectTypes fills its registry when constructed, and each NetObjectType parses one XML node
' into table, field and join details.
Imports ValteMex.Logging
Imports ValteMex.Orion.Common
Imports System.Xml


''' <summary>
''' All state here is Shared, so the license flag and cached connection string set through any
''' instance apply to every instance and to the Shared lookups.
''' </summary>
Friend NotInheritable Class Engine

    ''' <summary>
    ''' Receives the message of the most recent failure to open the database file.
    ''' </summary>
    Private Shared mDiscoveryDB_Error As String
    ''' <summary>
    ''' Gates every lookup: while False, the lookups skip the database and return their empty or
    ''' "Unknown" result.
    ''' </summary>
    Private Shared mLicensed As Boolean
    ''' <summary>
    ''' Built on first use and then reused, so the path to the database file is fixed by the value
    ''' of AppDotPath at that first call.
    ''' </summary>
    Private Shared mConnectionString As String

    ''' <summary>
    ''' Returns True with an open connection in DatabaseConnection, which the caller must dispose.
    ''' If opening fails, the error is recorded, the half-built connection is disposed, and the
    ''' function falls out with its default False.
    ''' </summary>
    Private Shared Function TryOpenNewDiscoveryDBConnection(ByRef DatabaseConnection As OleDb.OleDbConnection) As Boolean

        Dim Connection As OleDb.OleDbConnection = Nothing
        Dim Builder As Text.StringBuilder

        Try

            'try to open DB
            If mConnectionString Is Nothing Then
                ' Builds a Jet 4.0 OLE DB connection string pointing at SWDiscovery.cfg in the
                ' application folder, opened with no share locks so other processes can use the
                ' file at the same time.
                Builder = New Text.StringBuilder(300)
                With Builder
                    .Append("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=")
                    .Append(CommonFunctions.AppDotPath)
                    .Append("\SWDiscovery.cfg")
                    .Append(";Mode=Share Deny None;Jet OLEDB:Database Password=<discovery-db-password>")
                    mConnectionString = .ToString()
                End With
            End If

            Connection = New OleDb.OleDbConnection(mConnectionString)

            Connection.Open()

            If (Connection.State.Equals(ConnectionState.Open)) Then
                DatabaseConnection = Connection
                Return True
            End If

        Catch ex As Exception
            ' The exception is swallowed here, so callers learn of the failure only through the
            ' False result.
            mDiscoveryDB_Error = "Could not open Discovery.cfg " & vbCr & vbCr & ex.Message
            If Connection IsNot Nothing Then
                Try
                    Connection.Dispose()
                Catch
                End Try
                Connection = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Reports the shared flag last set by the License property.
    ''' </summary>
    Public ReadOnly Property Licensed() As Boolean
        Get
            Return mLicensed
        End Get
    End Property

    ''' <summary>
    ''' The flag becomes True only when the assigned text contains both substrings; any other value,
    ''' including one that has only one of them, clears it. A Nothing value throws when Contains is
    ''' called.
    ''' </summary>
    Public WriteOnly Property License() As String
        Set(ByVal Value As String)
            If Value.Contains("4072") AndAlso Value.Contains("SW") Then
                mLicensed = True
            Else
                mLicensed = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the Name column of the first InterfaceTypes row whose Type equals the argument,
    ''' trimmed. A missing row gives Nothing from ExecuteScalar, which fails in Trim and lands in
    ''' the empty Catch, so the result is an empty string, as it is when unlicensed or when the
    ''' database cannot be opened.
    ''' </summary>
    Public Function LookupInterfaceTypeName(ByVal interfaceType As Int32) As String
        If Not mLicensed Then Return String.Empty

        Dim DatabaseConnection As OleDb.OleDbConnection = Nothing

        If TryOpenNewDiscoveryDBConnection(DatabaseConnection) Then

            Dim Command As OleDb.OleDbCommand = Nothing
            Try
                Command = New OleDb.OleDbCommand("Select TOP 1 Name From InterfaceTypes Where Type = @InterfaceType", DatabaseConnection)

                ' OleDb binds parameters by position, so this single parameter fills the one
                ' placeholder in the query text.
                Command.Parameters.Add("@InterfaceType", OleDb.OleDbType.Integer).Value = interfaceType

                Return CStr(Command.ExecuteScalar()).Trim()
            Catch
            Finally
                ' Runs on both the return and the error path; the command is detached and disposed
                ' before the connection it used.
                If Command IsNot Nothing Then
                    With Command
                        .Connection = Nothing
                        .Parameters.Clear()
                        .Dispose()
                    End With
                    Command = Nothing
                End If
                ' Disposing closes the connection opened for this call, so no connection outlives
                ' a lookup.
                DatabaseConnection.Dispose()
            End Try

        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' Works like LookupInterfaceTypeName but reads the Description column; a missing row or a
    ''' conversion failure returns an empty string from the Catch.
    ''' </summary>
    Public Function LookupInterfaceTypeDescription(ByVal interfaceType As Int32) As String
        If Not mLicensed Then Return String.Empty

        Dim DatabaseConnection As OleDb.OleDbConnection = Nothing

        If TryOpenNewDiscoveryDBConnection(DatabaseConnection) Then

            Dim Command As OleDb.OleDbCommand = Nothing
            Try
                Command = New OleDb.OleDbCommand("Select TOP 1 Description From InterfaceTypes Where Type = @interfaceType", DatabaseConnection)
                Command.Parameters.Add("@InterfaceType", OleDb.OleDbType.Integer).Value = interfaceType
                Return CStr(Command.ExecuteScalar()).Trim()
            Catch
                Return String.Empty
            Finally
                If Command IsNot Nothing Then
                    With Command
                        .Connection = Nothing
                        .Parameters.Clear()
                        .Dispose()
                    End With
                    Command = Nothing
                End If

                DatabaseConnection.Dispose()
            End Try

        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' Reduces a full object ID to its vendor prefix and resolves that prefix through
    ''' LookupMachineType. It returns an empty string when unlicensed, for an empty or missing ID,
    ''' or when no dot follows the prefix. Because LookupMachineType returns "Unknown" rather than
    ''' empty, an unmatched prefix gives "Unknown" here.
    ''' </summary>
    Public Shared Function LookupVendor(ByVal sysObjectId As String) As String
        If Not mLicensed OrElse sysObjectId Is Nothing OrElse sysObjectId.Length = 0 Then Return String.Empty

        ' The search starts at index 12, past the 12-character "1.3.6.1.4.1." prefix. So
        ' "1.3.6.1.4.1.9.1.5" gives the vendor ID "1.3.6.1.4.1.9.", and the machine-type
        ' lookup starts from that enterprise number. A shorter ID has no vendor part.
        Dim index As Int32 = If(sysObjectId.Length > 12, sysObjectId.IndexOf("."c, 12), -1)

        If index > -1 Then
            Try
                Dim vendorID As String = sysObjectId.Substring(0, index + 1)
                Return LookupMachineType(vendorID)
            Catch
                Return String.Empty
            End Try
        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' Finds the longest dotted prefix of the object ID that has a row in Vendors, by querying
    ''' repeatedly and dropping one trailing number after each miss. It returns "Unknown" when
    ''' unlicensed, when no prefix matches, or on any database error.
    ''' </summary>
    Public Shared Function LookupMachineType(ByVal sysObjectId As String) As String
        If Not mLicensed OrElse sysObjectId Is Nothing Then Return "Unknown"

        Dim DatabaseConnection As OleDb.OleDbConnection = Nothing

        If TryOpenNewDiscoveryDBConnection(DatabaseConnection) Then

            'add dot at the end
            If Not sysObjectId.EndsWith(".") Then
                sysObjectId = sysObjectId & "."
            End If

            Dim Command As OleDb.OleDbCommand = Nothing
            Try
                Command = New OleDb.OleDbCommand("Select TOP 1 Vendor from Vendors Where ObjectID = @SysObjectId", DatabaseConnection)
                ' The parameter is created once and its value is replaced on each pass, so the
                ' same command is reused for every shorter candidate.
                Dim objectIDParam As OleDb.OleDbParameter = Command.Parameters.Add("@SysObjectId", OleDb.OleDbType.VarChar, 250)
                While sysObjectId.Length > 0

                    objectIDParam.Value = sysObjectId
                    Dim val As Object = Command.ExecuteScalar()
                    ' ExecuteScalar gives Nothing when no row matches, which moves the loop on to
                    ' the next shorter prefix.
                    If val IsNot Nothing Then
                        Return CStr(val).Trim()
                    End If

                    'otherwise, strip the last number from the object ID, then try again
                    ' Hexidecimal numbers should work here without converting to decimal first
                    Dim lastIndex As Int32 = sysObjectId.LastIndexOf("."c, sysObjectId.Length - 2)
                    ' The search starts at Length - 2 to skip the trailing dot. For
                    ' "1.3.6.1.4.1.9.1.5." it finds the dot before "5" and keeps
                    ' "1.3.6.1.4.1.9.1.". When no dot is left, lastIndex is -1, the ID becomes
                    ' empty and the loop ends.
                    sysObjectId = sysObjectId.Substring(0, lastIndex + 1)
                End While
            Catch
            Finally
                If Command IsNot Nothing Then
                    With Command
                        .Connection = Nothing
                        .Parameters.Clear()
                        .Dispose()
                    End With
                    Command = Nothing
                End If

                DatabaseConnection.Dispose()
            End Try
        End If

        Return "Unknown"

    End Function

End Class

''' <summary>
''' String conversions between MAC formats: dotted groups, twelve plain hex digits, six-character
''' strings with one character per byte, and decimal OID suffixes.
''' </summary>
Friend Module MAC_Functions
    ''' <summary>
    ''' Returned by DottedMAC whenever the input is empty or too short to form three groups.
    ''' </summary>
    Private Const ZeroMACAddress As String = "0000.0000.0000"

    ''' <summary>
    ''' Used only to detect lowercase hex digits, so the uppercase conversion runs only when one is
    ''' present.
    ''' </summary>
    Private mLowerCaseHex() As Char = {"a"c, "b"c, "c"c, "d"c, "e"c, "f"c}

    ''' <summary>
    ''' Normalises a MAC written with dots, colons or dashes to three dot-separated groups of four
    ''' uppercase hex digits. For example "00:1a:2b:3c:4d:5e" becomes "001a2b3c4d5e", then
    ''' "001A2B3C4D5E", then "001A.2B3C.4D5E".
    ''' </summary>
    Friend Function DottedMAC(ByVal Address As String) As String

        Dim Builder As Text.StringBuilder

        If Not String.IsNullOrEmpty(Address) Then

            Builder = New Text.StringBuilder(14)

            'remove any dots between the Hex digits of the address
            If Address.Contains(".") Then
                Address = Address.Replace(".", String.Empty)
            End If

            'remove colons between the Hex digits of the address
            If Address.Contains(":") Then
                Address = Address.Replace(":", String.Empty)
            End If

            'remove dashes between the Hex digits of the address
            If Address.Contains("-") Then
                Address = Address.Replace("-", String.Empty)
            End If

            'remove the leading and trailing whitespace that may be seen in some strings
            If Address.EndsWith(" ") OrElse Address.StartsWith(" ") Then
                ' Trimming happens only after separators are removed, so spaces inside the address
                ' are kept and will end up in the groups.
                Address = Address.Trim()
            End If

            'ensure that we always insert uppercase letters
            If Address.IndexOfAny(mLowerCaseHex) > -1 Then
                Address = Address.ToUpperInvariant()
            End If

            'insert two sets of dots to make a valid dotted mac address
            Try
                ' Only the first twelve characters are used, so extra characters are dropped.
                ' Input shorter than twelve makes Substring throw, and the empty Catch falls
                ' through to the zero address.
                With Builder
                    .Append(Address.Substring(0, 4))
                    .Append(CChar("."))
                    .Append(Address.Substring(4, 4))
                    .Append(CChar("."))
                    .Append(Address.Substring(8, 4))
                End With
                Return Builder.ToString
            Catch
            End Try

        End If

        Return ZeroMACAddress

    End Function

    ''' <summary>
    ''' Converts a MAC with any of the three separators into six dot-separated decimal byte values.
    ''' For example "00-1A-2B-3C-4D-5E" gives "0.26.43.60.77.94". Input with fewer than twelve
    ''' characters after stripping returns an empty string, and anything after the twelfth character
    ''' is ignored.
    ''' </summary>
    Friend Function MACtoDecOID(ByVal Mac As String) As String

        'remove any separators to make things easier
        Dim Builder As New Text.StringBuilder(Mac)
        Dim Result As Text.StringBuilder

        Dim Separator As String

        Builder.Replace(".", String.Empty)
        Builder.Replace("-", String.Empty)
        Builder.Replace(":", String.Empty)


        If Builder.Length < 12 Then Return String.Empty


        Result = New Text.StringBuilder(50)
        Separator = String.Empty
        Dim macString As String = Builder.ToString()

        Dim i As Int32
        ' Steps over the six two-digit pairs at offsets 0, 2, 4, 6, 8 and 10. The separator stays
        ' empty for the first value and is "." after it, so no leading dot appears.
        For i = 0 To 10 Step 2
            Result.Append(Separator)
            ' The "&H" prefix makes CInt parse the pair as hexadecimal; a pair that is not hex
            ' throws, and this function does not catch it.
            Result.Append(CInt("&H" & macString.Substring(i, 2)))
            If Separator.Length = 0 Then
                Separator = "."
            End If
        Next i

        Return Result.ToString()
    End Function

    ''' <summary>
    ''' Keeps only hex digits, in lowercase, and returns exactly twelve of them. Short input is
    ''' left-padded with zeros and long input keeps its last twelve digits: "1A:2B" gives
    ''' "000000001a2b".
    ''' </summary>
    Friend Function CleanMAC(ByVal MACAddress As String) As String

        ' The twelve zeros placed in front are what the final Right(…, 12) takes from when fewer
        ' than twelve hex digits were found.
        Dim builder As New Text.StringBuilder("000000000000", 24)

        Dim c As String

        MACAddress = MACAddress.ToLowerInvariant()

        For i As Int32 = 0 To MACAddress.Length - 1
            c = MACAddress.Substring(i, 1)
            If "0123456789abcdef".Contains(c) Then
                builder.Append(c)
            End If
        Next

        Return Right(builder.ToString(), 12)

    End Function

    ''' <summary>
    ''' Packs a MAC into a six-character string, one character per byte. CleanMAC first guarantees
    ''' twelve hex digits, so the six Substring calls always have input.
    ''' </summary>
    Friend Function MACString2Bin(ByVal MACAddress As String) As String

        Dim builder As New Text.StringBuilder(10)
        Dim MAC As String
        Dim i As Int32

        MAC = CleanMAC(MACAddress)

        For i = 0 To 10 Step 2
            ' Chr maps each byte value to a character. Values above 127 go through the system ANSI
            ' code page, and MACBin2String's use of Asc reverses that mapping.
            builder.Append(Chr(CInt("&H" & MAC.Substring(i, 2))))
        Next

        Return builder.ToString()

    End Function

    ''' <summary>
    ''' Reverses MACString2Bin, writing each character's code as two uppercase hex digits and
    ''' keeping the last twelve. Six characters give twelve digits; fewer are left-padded with
    ''' zeros, so an empty input returns "000000000000".
    ''' </summary>
    Friend Function MACBin2String(ByVal MACAddress As String) As String

        Dim builder As New Text.StringBuilder("000000000000", 24)
        Dim i As Int32

        For i = 1 To MACAddress.Length
            ' Prefixing "0" and keeping the right two characters pads single-digit codes, so code
            ' 10 becomes "0A" rather than "A".
            builder.Append(Right("0" & Asc(Mid(MACAddress, i, 1)).ToString("X", System.Globalization.CultureInfo.InvariantCulture), 2))
        Next

        Return Right(builder.ToString(), 12)

    End Function

    ''' <summary>
    ''' Takes the last six numbers of a decimal OID and writes each as two-digit hex. For
    ''' "…17.4.3.1.1.0.26.43.60.77.94" the result is "001A2B3C4D5E", or "001A.2B3C.4D5E" when bClean
    ''' is False. Fewer than six numbers, or a piece that does not convert, returns the dotted zero
    ''' string.
    ''' </summary>
    Friend Function DecOIDToMAC(ByVal DecOID As String, Optional ByVal bClean As Boolean = True) As String

        Dim hexCount As Integer

        Try
            If DecOID.Length > 0 AndAlso DecOID.Contains(".") Then
                Dim Pieces() As String = DecOID.Split("."c)
                ' GetUpperBound is one less than the piece count, so the check of 5 requires at
                ' least six pieces.
                Dim pieceCount As Int32 = Pieces.GetUpperBound(0)
                If pieceCount >= 5 Then
                    Dim Builder As New Text.StringBuilder(20)
                    Dim iCount As Integer
                    For iCount = pieceCount - 5 To pieceCount
                        ' Empty pieces, from doubled dots, add nothing and do not advance the dot
                        ' counter, so the result then has fewer than twelve digits.
                        If Pieces(iCount).Length > 0 Then
                            ' Hex converts the decimal text to hexadecimal, and PadLeft supplies
                            ' the leading zero for values under 16. Values above 255 give more
                            ' than two digits.
                            Builder.Append(Hex(Pieces(iCount)).PadLeft(2, "0"c))
                            If Not bClean Then
                                'insert a dot after every two numbers
                                hexCount += 1
                                ' A dot goes after every second byte except the last, giving the
                                ' three groups of four.
                                If hexCount Mod 2 = 0 AndAlso iCount <> pieceCount Then
                                    Builder.Append(CChar("."))
                                End If
                            End If
                        End If
                    Next
                    Return Builder.ToString()
                End If
            End If
        Catch
        End Try

        ' Returned for both settings of bClean, so callers get the dotted zero form even when a
        ' clean result was asked for.
        Return "00.00.00.00.00.00"
    End Function

End Module

''' <summary>
''' Caches one loaded row per distinct query. The key is QueryWithParams.ToString, which includes
''' the parameter names and values, so the same SQL with different parameter values is cached
''' separately. The keys ignore case.
''' </summary>
Friend NotInheritable Class NetObjectDatasets
    Private mCol As New Hashtable(CaseInsensitiveHashCodeProvider.DefaultInvariant, CaseInsensitiveComparer.DefaultInvariant)

    Friend Default ReadOnly Property Item(ByVal SQLCommand As String, ByVal DB As Data.SqlClient.SqlConnection, Optional ByVal params() As SqlClient.SqlParameter = Nothing) As NetObjectDataSet
        Get
            Dim NewQuery As New QueryWithParams(SQLCommand, params)
            ' NetObjectDataSet.Key is built from the same QueryWithParams text, so an entry stored
            ' after Load is found here on the next request for the same query.
            If mCol.ContainsKey(NewQuery.ToString()) Then
                Return CType(mCol.Item(NewQuery.ToString()), NetObjectDataSet)
            Else
                Dim NewDataSet As New NetObjectDataSet

                ' Only successful loads are stored. A query that returns no row or fails yields
                ' Nothing and is run again on the next request.
                If NewDataSet.Load(SQLCommand, DB, params) Then
                    mCol.Add(NewDataSet.Key, NewDataSet)
                    Return NewDataSet
                End If

                Return Nothing
            End If

        End Get
    End Property

End Class

''' <summary>
''' Holds the column values of the first row of one query, readable by column name without regard to
''' case.
''' </summary>
Friend Class NetObjectDataSet
    Private mNetObjectQuery As QueryWithParams
    ''' <summary>
    ''' Column names map to the values read. DBNull values are stored as they are, so ContainsField
    ''' can be True while the value is DBNull.
    ''' </summary>
    Private ReadOnly mDataSetValues As New Hashtable(CaseInsensitiveHashCodeProvider.DefaultInvariant, CaseInsensitiveComparer.DefaultInvariant)
    Private Shared ReadOnly log As New Log

    Friend ReadOnly Property Key() As String
        Get
            Return mNetObjectQuery.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Runs the query for a single row and copies its columns into the value table. It returns True
    ''' only when a row was read; it returns False for a missing connection, an empty result, or an
    ''' error, which is logged rather than thrown.
    ''' </summary>
    Friend Function Load(ByVal SQL As String, ByVal connection As SqlClient.SqlConnection, Optional ByVal params() As SqlClient.SqlParameter = Nothing) As Boolean
        If Not connection Is Nothing Then
            mNetObjectQuery = New QueryWithParams(SQL, params)

            Using cmd As SqlClient.SqlCommand = SqlHelper.GetTextCommand(mNetObjectQuery.Query)
                ' The parameters come from the QueryWithParams built just above, which holds the
                ' same array that was passed in.
                If Not params Is Nothing Then cmd.Parameters.AddRange(mNetObjectQuery.QueryParameters)
                Try

                    Using dataReader As IDataReader = SqlHelper.ExecuteReader(cmd, connection, Nothing, CommandBehavior.SingleResult Or CommandBehavior.SingleRow)
                        If dataReader.Read Then
                            For iCount As Integer = 0 To dataReader.FieldCount - 1
                                ' When the query returns two columns with the same name (case
                                ' ignored), the first one is kept.
                                If Not mDataSetValues.ContainsKey(dataReader.GetName(iCount)) Then
                                    mDataSetValues.Add(dataReader.GetName(iCount), dataReader.GetValue(iCount))
                                End If
                            Next
                            Return True
                        End If
                    End Using
                Catch e As Exception
                    log.Error("Error occured during getting datasets in macroparser.", e)
                End Try
            End Using
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing for a field name that was not in the row; use ContainsField to tell that
    ''' apart from a stored null.
    ''' </summary>
    Friend Function GetFieldValue(ByVal FieldName As String) As Object
        Return mDataSetValues(FieldName)
    End Function

    Friend Function ContainsField(FieldName As String) As Boolean
        Return mDataSetValues.ContainsKey(FieldName)
    End Function
End Class

''' <summary>
''' Pairs SQL text with its parameters; its ToString serves as the cache key for NetObjectDatasets.
''' </summary>
Public Class QueryWithParams
    Public Query As String
    Public QueryParameters As SqlClient.SqlParameter()

    Public Sub New(sql As String, params As SqlClient.SqlParameter())
        Query = sql
        QueryParameters = params
    End Sub

    Public Overrides Function ToString() As String
        If QueryParameters Is Nothing Then
            Return Query
        End If

        Dim strBuilder As New Text.StringBuilder(Query)

        strBuilder.Append(" -- params: ")
        For i As Int32 = 0 To QueryParameters.Length - 1
            strBuilder.Append(String.Format(" ('{0}':'{1}') ", QueryParameters(i).ParameterName, QueryParameters(i).Value.ToString()))
        Next

        Return strBuilder.ToString()
    End Function
End Class

''' <summary>
''' Registry of network object types keyed by type name without regard to case, filled from the
''' schema files when constructed and extendable from XML text.
''' </summary>
Friend NotInheritable Class NetObjectTypes
    Private mDictionary As Hashtable

    Friend Sub New()
        ' The synchronized wrapper makes the individual table operations thread-safe. Enumerating
        ' Values in the lookups is not covered by that wrapper.
        mDictionary = Hashtable.Synchronized(New Hashtable(CaseInsensitiveHashCodeProvider.DefaultInvariant, CaseInsensitiveComparer.DefaultInvariant))
        Me.Refresh()
    End Sub

    Friend Default ReadOnly Property Item(ByVal Key As String) As NetObjectType
        Get
            ' Matches the type name only, ignoring case; unlike the Lookup functions it does not
            ' fall back to table names, and returns Nothing when absent.
            If mDictionary.Contains(Key) Then
                Return CType(mDictionary.Item(Key), NetObjectType)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Tries the name key first, then scans for a type whose name or table matches, so a table name
    ''' also works as an alias. A miss returns an empty string, while the other lookups return
    ''' Nothing.
    ''' </summary>
    Friend Function LookupTableName(ByVal AliasName As String) As String
        If mDictionary.ContainsKey(AliasName) Then
            Return CType(mDictionary.Item(AliasName), NetObjectType).Table
        Else
            Dim obj As NetObjectType
            For Each obj In mDictionary.Values
                ' Hashtable enumeration order is not defined, so if two types share a table name,
                ' which one matches is not fixed.
                If String.Compare(AliasName, obj.Name, True, System.Globalization.CultureInfo.InvariantCulture) = 0 OrElse String.Compare(AliasName, obj.Table, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                    Return obj.Table
                End If
            Next
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Resolves the ID column with the same name-then-table search as LookupTableName; returns
    ''' Nothing when nothing matches.
    ''' </summary>
    Friend Function LookupIDField(ByVal AliasName As String) As String
        If mDictionary.ContainsKey(AliasName) Then
            Return CType(mDictionary.Item(AliasName), NetObjectType).IDField
        Else
            Dim obj As NetObjectType
            For Each obj In mDictionary.Values
                If String.Compare(AliasName, obj.Name, True, System.Globalization.CultureInfo.InvariantCulture) = 0 OrElse String.Compare(AliasName, obj.Table, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                    Return obj.IDField
                End If
            Next
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Resolves the name column by the same search; returns Nothing when nothing matches.
    ''' </summary>
    Friend Function LookupNameField(ByVal AliasName As String) As String
        If mDictionary.ContainsKey(AliasName) Then
            Return CType(mDictionary.Item(AliasName), NetObjectType).NameField
        Else
            Dim obj As NetObjectType
            For Each obj In mDictionary.Values
                If String.Compare(AliasName, obj.Name, True, System.Globalization.CultureInfo.InvariantCulture) = 0 OrElse String.Compare(AliasName, obj.Table, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                    Return obj.NameField
                End If
            Next
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the whole type object by the same name-then-table search, or Nothing.
    ''' </summary>
    Friend Function LookupNetObjectType(ByVal AliasName As String) As NetObjectType
        If mDictionary.ContainsKey(AliasName) Then
            Return CType(mDictionary.Item(AliasName), NetObjectType)
        Else
            Dim obj As NetObjectType
            For Each obj In mDictionary.Values
                If String.Compare(AliasName, obj.Name, True, System.Globalization.CultureInfo.InvariantCulture) = 0 OrElse String.Compare(AliasName, obj.Table, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                    Return obj
                End If
            Next
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Loads every *.NetObjects file in the Schemas folder and adds each NetObject node that
    ''' parses. Add throws on a duplicate name, so the same type name in two files stops loading and
    ''' surfaces from the constructor.
    ''' </summary>
    Private Sub Refresh()
        Dim doc As XmlDocument
        Dim file As String
        Dim node As XmlNode
        Dim nodes As XmlNodeList
        Dim netObj As NetObjectType

        ' The first Dir call sets the pattern; each later call with no arguments returns the next
        ' matching file, and an empty string ends the loop.
        file = Dir(CommonFunctions.AppDotPath() & "\Schemas\*.NetObjects")
        Do While Not file Is Nothing AndAlso file.Length > 0
            doc = New XmlDocument
            ' With no resolver, the document does not fetch external DTDs or entities while
            ' loading.
            doc.XmlResolver = Nothing
            doc.Load(CommonFunctions.AppDotPath() & "\Schemas\" & file)
            If doc.HasChildNodes Then
                nodes = doc.SelectNodes("/NetObjects/NetObject")
                For Each node In nodes
                    netObj = New NetObjectType
                    If netObj.Load(node) Then
                        mDictionary.Add(netObj.Name, netObj)
                    End If
                Next
            End If
            file = Dir()
        Loop
    End Sub

    ''' <summary>
    ''' Parses NetObject nodes from XML text. Unlike Refresh, it skips names already registered, so
    ''' types from the schema files are never replaced.
    ''' </summary>
    Friend Sub RefreshFromXml(ByVal xml As String)
        Dim doc As New XmlDocument
        Dim node As XmlNode
        Dim nodes As XmlNodeList
        Dim netObj As NetObjectType

        doc.XmlResolver = Nothing
        doc.LoadXml(xml)
        If doc.HasChildNodes Then
            nodes = doc.SelectNodes("/NetObjects/NetObject")
            For Each node In nodes
                netObj = New NetObjectType
                If netObj.Load(node) AndAlso Not mDictionary.ContainsKey(netObj.Name) Then
                    mDictionary.Add(netObj.Name, netObj)
                End If
            Next
        End If

    End Sub

End Class

''' <summary>
''' Describes one network object type: its table, ID and name columns, prefix, allowed parent types
''' and auxiliary tables joined on the ID column.
''' </summary>
Friend Class NetObjectType
    Private mName As String
    Private mTable As String
    Private mIDField As String
    Private mNameField As String
    Private mPrefix As String
    ''' <summary>
    ''' Parent type names are compared without regard to case; keys are the attribute text as
    ''' written, and values are the trimmed text.
    ''' </summary>
    Private mParentNetObjects As New Hashtable(CaseInsensitiveHashCodeProvider.DefaultInvariant, CaseInsensitiveComparer.DefaultInvariant)
    ''' <summary>
    ''' Auxiliary tables keyed by their table name, used for join building and the HasAuxTable
    ''' check.
    ''' </summary>
    Private mAuxTables As New Hashtable(CaseInsensitiveHashCodeProvider.DefaultInvariant, CaseInsensitiveComparer.DefaultInvariant)

    Friend ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

    Friend ReadOnly Property Table() As String
        Get
            Table = mTable
        End Get
    End Property

    Friend ReadOnly Property IDField() As String
        Get
            IDField = mIDField
        End Get
    End Property

    Friend ReadOnly Property NameField() As String
        Get
            NameField = mNameField
        End Get
    End Property

    Friend ReadOnly Property Prefix() As String
        Get
            Prefix = mPrefix
        End Get
    End Property

    ''' <summary>
    ''' "Node" is always accepted as a parent; any other type must be listed under PARENTNETOBJECTS.
    ''' </summary>
    Friend Default ReadOnly Property IsParentNetObject(ByVal NetObjectType As String) As Boolean
        Get
            If NetObjectType = "Node" Then
                IsParentNetObject = True
            Else
                IsParentNetObject = mParentNetObjects.ContainsKey(NetObjectType)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds one INNER JOIN per auxiliary table on the shared ID column. For table "Nodes" and aux
    ''' table "NodesCustom" with ID "NodeID" it produces " INNER JOIN NodesCustom ON
    ''' Nodes.NodeID=NodesCustom.NodeID ". With no aux tables it returns a single space.
    ''' </summary>
    Friend ReadOnly Property GetAuxTableJoinClause() As String
        Get
            Dim entry As DictionaryEntry
            Dim auxTable As AuxiliaryTable
            Dim returnValue As New Text.StringBuilder(" ", 200)
            Dim myEnumerator As IDictionaryEnumerator = mAuxTables.GetEnumerator()
            ' Joins are emitted in hashtable enumeration order, which need not match their order
            ' in the XML.
            Do While (myEnumerator.MoveNext())
                entry = CType(myEnumerator.Current, DictionaryEntry)
                auxTable = CType(entry.Value, AuxiliaryTable)
                returnValue.Append(" INNER JOIN " & auxTable.Table & " ON ")
                returnValue.Append(mTable & "." & auxTable.IDField & "=" & auxTable.Table & "." & auxTable.IDField & " ")
            Loop
            Return returnValue.ToString()
        End Get
    End Property

    Friend ReadOnly Property HasAuxTable(ByVal Table As String) As Boolean
        Get
            Return mAuxTables.ContainsKey(Table)
        End Get
    End Property

    ''' <summary>
    ''' Reads attributes and child elements, with element and attribute names matched without regard
    ''' to case, and returns True only when NAME and IDFIELD are both present and non-empty. A type
    ''' without TABLE still loads.
    ''' </summary>
    Friend Function Load(ByVal Node As XmlNode) As Boolean
        Dim Attribute As XmlAttribute
        Dim ChildNode, ChildChildNode As XmlNode
        Dim aux As AuxiliaryTable

        For Each Attribute In Node.Attributes
            If String.Compare(Attribute.Name, "NAME", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                mName = Trim(Attribute.Value)
            ElseIf String.Compare(Attribute.Name, "TABLE", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                mTable = Trim(Attribute.Value)
            ElseIf String.Compare(Attribute.Name, "IDFIELD", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                mIDField = Trim(Attribute.Value)
            ElseIf String.Compare(Attribute.Name, "NAMEFIELD", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                mNameField = Trim(Attribute.Value)
            ElseIf String.Compare(Attribute.Name, "PREFIX", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                mPrefix = Trim(Attribute.Value)
            End If
        Next
        For Each ChildNode In Node.ChildNodes
            If String.Compare(ChildNode.Name, "PARENTNETOBJECTS", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                For Each ChildChildNode In ChildNode.ChildNodes
                    For Each Attribute In ChildChildNode.Attributes
                        If String.Compare(Attribute.Name, "NAME", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                            ' Add throws on a repeated parent name (case ignored), which aborts
                            ' this Load.
                            mParentNetObjects.Add(Attribute.Value, Trim(Attribute.Value))
                        End If
                    Next
                Next
            ElseIf String.Compare(ChildNode.Name, "AUXTABLES", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                For Each ChildChildNode In ChildNode.ChildNodes
                    If String.Compare(ChildChildNode.Name, "AUXTABLE", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                        aux = New AuxiliaryTable
                        If aux.Load(ChildChildNode) Then
                            ' Aux tables that fail their own Load are skipped; a repeated table
                            ' name throws from Add.
                            mAuxTables.Add(aux.Table, aux)
                        End If
                    End If
                Next
            End If
        Next

        ' When this check fails, the function's default False is returned and the callers discard
        ' the object.
        If Not mName Is Nothing AndAlso Not mIDField Is Nothing Then
            If mName.Length > 0 AndAlso mIDField.Length > 0 Then
                Load = True
            End If
        End If

    End Function

End Class
