' Loads field definitions from *.FieldFormats XML files into a case-insensitive table and looks
' them up by key. Tables live in a shared cache keyed by dictionary folder, so every instance
' using the same folder sees and changes the same fields. The constructor and the DictionaryFolder
' setter create that folder's entry before LookupField, Count, Clear or LoadDictionary read it.
' Refresh walks the folders, calls LoadDictionary per file and stamps a shared per-folder time,
' which IsExpired uses to skip reloads for a minute. Failures are reported through LastError
' rather than thrown.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml
Imports System.IO
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports ValteMex.Orion.Core.Common
Imports ValteMex.Orion.Core.Common.DataDictionaryDAL
Imports ValteMex.Orion.Core.Common.DataDictionary
Imports ValteMex.Orion.Core.Common.Standards

''' <summary>
''' Stores information about the Fields
''' </summary>
Friend NotInheritable Class DataDictionary

    ''' <summary>
    ''' Defaults to the Schemas folder under the install path; this string is also the key into both
    ''' shared caches.
    ''' </summary>
    Private mDictionaryFolder As String = AppDotPath() & "\Schemas"
    Private mLastError As String = String.Empty
    Private mDictionaryState As DataDictionaryStates = DataDictionaryStates.None

    Private Shared mDataDictionaryFieldsCacheLock As New Object
    ''' <summary>
    ''' Maps a folder name to that folder's field table; both levels ignore case, so folder names
    ''' differing only in case share one table.
    ''' </summary>
    Private Shared mDataDictionaryFieldsCache As Hashtable = Hashtable.Synchronized(New Hashtable(StringComparer.OrdinalIgnoreCase))
    Private Shared mLastUpdatesLock As New Object
    ''' <summary>
    ''' Maps a folder name to the time of its last Refresh, read by IsExpired.
    ''' </summary>
    Private Shared mLastUpdates As Hashtable = Hashtable.Synchronized(New Hashtable(StringComparer.OrdinalIgnoreCase))

#Region "Architecture"

    Public Sub New()
        ' Registers a field table for the default folder so the lookups below find an entry.
        AddDataDictionaryCache(mDictionaryFolder)
    End Sub

    Friend Property DictionaryFolder() As String
        Get
            Return mDictionaryFolder
        End Get
        Set(ByVal value As String)
            ' Nothing is ignored. An empty or all-blank value is still stored and flagged before
            ' AddDataDictionaryCache throws ArgumentNullException for it.
            If Not (value Is Nothing) Then
                mDictionaryFolder = value.Trim
                mDictionaryState = mDictionaryState Or DataDictionaryStates.DictionaryFolderSet
                AddDataDictionaryCache(mDictionaryFolder)
            End If
        End Set
    End Property

    Friend ReadOnly Property DictionaryState() As DataDictionaryStates
        Get
            Return mDictionaryState
        End Get
    End Property

    Friend ReadOnly Property LastError() As String
        Get
            Return mLastError
        End Get
    End Property

#End Region

#Region "Public Dictionary Interface"

    Friend Function LookupField(ByVal Key As String) As DataDictionaryField

        'Need to lookup the Key in the Hashtable
        Dim fieldTable As Hashtable = CType(mDataDictionaryFieldsCache(mDictionaryFolder), Hashtable)
        If fieldTable.ContainsKey(Key) Then Return CType(fieldTable(Key), DataDictionaryField)

        ' Retries once with the text after the first dot, so "Nodes.Caption" can match a key
        ' "Caption" and "A.B.C" retries as "B.C".
        If Key.Contains(".") Then
            Key = Key.Substring(Key.IndexOf("."c) + 1)
            If fieldTable.ContainsKey(Key) Then Return CType(fieldTable(Key), DataDictionaryField)
        End If

        Return Nothing

    End Function

    Friend ReadOnly Property Count() As Integer
        Get
            Dim fieldTable As Hashtable = CType(mDataDictionaryFieldsCache(mDictionaryFolder), Hashtable)
            ' Counts every field in this folder's shared table, including those loaded by other
            ' instances.
            Return fieldTable.Count
        End Get
    End Property

    Friend Sub Clear()
        Dim fieldTable As Hashtable = CType(mDataDictionaryFieldsCache(mDictionaryFolder), Hashtable)
        ' Empties the shared table for this folder, which affects every instance that points at
        ' it. Its last refresh is forgotten too, so the next Refresh reads the files again.
        fieldTable.Clear()
        mLastUpdates.Remove(mDictionaryFolder)
        ' Resets all state flags, DictionaryFolderSet included, though the folder itself is kept.
        mDictionaryState = DataDictionaryStates.None
    End Sub

#End Region

#Region "Load / Refresh"

    Friend Function Refresh(ByVal DictionaryLoadFolder As String) As Boolean

        ' The expiry is tracked per mDictionaryFolder, not per DictionaryLoadFolder. A call within
        ' a minute of any refresh of this folder since its last Clear returns True without reading
        ' files.
        If Not (IsExpired()) Then Return True


        Dim FolderArray As String()
        ' An explicit list wins; otherwise the instance folder is used. Both are split on
        ' semicolons, and loaded fields always go into the table for mDictionaryFolder, whichever
        ' folder they were read from.
        If (DictionaryLoadFolder IsNot Nothing AndAlso DictionaryLoadFolder.Length > 0) Then
            FolderArray = Split(DictionaryLoadFolder, ";")
        ElseIf mDictionaryFolder IsNot Nothing Then
            FolderArray = Split(mDictionaryFolder, ";")
        End If

        Dim Result As Boolean
        If FolderArray IsNot Nothing Then
            Dim I As Integer
            Dim FileName As String

            For I = 0 To FolderArray.GetUpperBound(0)
                ' Dir with a pattern starts a listing and Dir() without arguments continues it, so
                ' nothing inside the loop may start another Dir listing.
                FileName = Dir(FolderArray(I) & "\*.FieldFormats")
                Do While FileName IsNot Nothing AndAlso FileName.Length > 0
                    ' True if at least one file loaded; a failing file leaves its message in
                    ' LastError and the loop moves on.
                    Result = Result Or LoadDictionary(FolderArray(I) & "\" & FileName)
                    FileName = Dir()
                Loop
            Next
        End If
        ' Stamped even when nothing loaded, so a failed refresh is not retried for a minute.
        SetLastUpdate()
        Return Result
    End Function

    Friend Function LoadDictionary(ByVal Filename As String) As Boolean

        Dim fieldTable As Hashtable = CType(mDataDictionaryFieldsCache(mDictionaryFolder), Hashtable)
        Try

            'We want to replace all tokens in the XML file before we proceed
            Dim v As New i18n.TokenSubstitution

            ' Tokens in the file are substituted first; the result is then reparsed as an
            ' XmlDocument for the XPath query below.
            Dim xDoc As XDocument = i18n.TokenSubstitution.LoadXDoc(Filename)
            v = Nothing 'We don't need this anymore 

            Dim ourXMLDoc As New XmlDocument()
            ourXMLDoc.LoadXml(xDoc.ToString())

            If ourXMLDoc.HasChildNodes Then
                Dim tmpField As DataDictionaryField
                Dim node As XmlNode
                Dim nList As XmlNodeList = ourXMLDoc.SelectNodes("FieldFormats/Field")
                For Each node In nList
                    tmpField = New DataDictionaryField()
                    ' Load returns True only when the node carries a non-empty NAME, so nameless
                    ' Field nodes are skipped.
                    If tmpField.Load(node) Then
                        ' A field already known is replaced, so a reload picks up an edited file.
                        fieldTable(tmpField.Key) = tmpField
                    End If
                Next
                mDictionaryState = mDictionaryState Or DataDictionaryStates.DictionaryLoaded
                ' A document without any Field nodes still counts as loaded.
                Return True
            Else
                mLastError = "Cannot load '" & Filename & "'" & vbNewLine _
                   & "Document does not have any child nodes"
                Return False
            End If

        Catch xmlEx As Exception
            ' After any exception the function falls through and returns False; fields added
            ' before the failure stay in the table.
            mLastError = "Cannot load '" & Filename & "'" & vbNewLine _
                 & xmlEx.Message
        End Try

    End Function

    Private Sub AddDataDictionaryCache(ByVal folderName As String)
        ' In VB this comparison is true for an empty string as well as for Nothing.
        If folderName = Nothing Then
            Throw New ArgumentNullException("folderName")
        End If
        SyncLock mDataDictionaryFieldsCacheLock
            If mDataDictionaryFieldsCache.ContainsKey(folderName) = False Then
                mDataDictionaryFieldsCache.Add(folderName, Hashtable.Synchronized(New Hashtable(StringComparer.OrdinalIgnoreCase)))
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The dictionary should only be updated once a minute for any thread
    ''' </summary>    
    ''' <returns>True if last update is more than 1 minute ago.</returns>    
    Private Function IsExpired() As Boolean
        Dim lastUpdateTime As Object = mLastUpdates(mDictionaryFolder)
        If lastUpdateTime IsNot Nothing Then
            Dim lastUpdate As DateTime = CType(lastUpdateTime, DateTime)
            ' Expired once the stamp is at least one minute old: stamped at t, a call at t+59s is
            ' still fresh and one at t+60s reloads. A folder never refreshed, or cleared since, is
            ' always expired.
            Return lastUpdate.CompareTo(DateTime.Now.AddMinutes(-1)) <= 0
        End If
        Return True

    End Function

    Private Sub SetLastUpdate()
        SyncLock mLastUpdatesLock
            mLastUpdates(mDictionaryFolder) = DateTime.Now
        End SyncLock
    End Sub

#End Region

End Class
