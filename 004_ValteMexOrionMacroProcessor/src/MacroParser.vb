Option Strict On

Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports ValteMex.Orion.Common
Imports ValteMex.Orion.Core.Common


Public Class MacroParser
	' static definition of how you find all the macros in an email or page message
	Private Shared mMacroHTMLRegExPattern As Regex = New Regex("\@\{[^\}]*\}", RegexOptions.Compiled)
	Private Shared mMacroRegExPattern As Regex = New Regex("\$\{[^\}]*\}", RegexOptions.Compiled)
	Private Shared mMacroFinderRegEx As Regex = New Regex("\$\{(?=[^\{]*\}).*?\}", RegexOptions.Compiled)
	' stands for "${" in a value put into the text, so that the next pass does not parse the value as a macro
	Private Const mValueMacroStart As String = "$" & vbNullChar & "{"
	Private Shared mGuidMacroFinderRegEx As Regex = New Regex("(\{)[0-9a-fA-F]{8}\-[0-9a-fA-F]{4}\-[0-9a-fA-F]{4}\-[0-9a-fA-F]{4}\-[0-9a-fA-F]{12}(\})", RegexOptions.Compiled)
	Private Shared mSQLMacroFinderRegEx As Regex = New Regex("\$@[^@]*@", RegexOptions.Compiled)
	Private Shared mPrepareMacroForSQL As Regex = New Regex("(\${SQL:[^}]*) ( (\${) ([^}]*) (}) ([^}$]*) ) ([^}]*})", RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace)
	Private Shared mDataDictionary As New DataDictionary()
	Private Shared mNetObjectTypes As New NetObjectTypes()
	Private mDefaultEmailSettings As Dictionary(Of String, String)
	
	
	Friend Shared ReadOnly Property NetObjectTypes As NetObjectTypes
		Get
			Return mNetObjectTypes
		End Get
	End Property
	
	
	Public Sub New()
		mMatchEvaluator = AddressOf ParseMacroEvaluator
		mGuidMatchEvaluator = AddressOf ParseGuidMacroEvaluator
		mMatchHTMLEvaluator = AddressOf ParseHTMLMacroEvaluator
		mMatchEncodeEvaluator = AddressOf EncodeMacroEvaluator
		
		mCalledForSQL = False
		' Default constructor
		mLastError = String.Empty
	End Sub
	
	Public Property MessageEvaluator As MatchEvaluator
		Get
			Return mMessageEvaluator
		End Get
		Set
			mMessageEvaluator = value
		End Set
	End Property
	
	Public Shared Property DataDictionaryFolder As String
		Get
			Return mDataDictionary.DictionaryFolder
		End Get
		Set
			mDataDictionary.DictionaryFolder = value
		End Set
	End Property
	
	Public ReadOnly Property LastError() As String
		Get
			Return mLastError
		End Get
	End Property
	
	Public ReadOnly Property DataDictionaryState() As DataDictionaryStates
		Get
			Return mDataDictionary.DictionaryState
		End Get
	End Property
	
	Public Sub New(activeObject As String, objectType As String)
		mMatchEvaluator = AddressOf ParseMacroEvaluator
		mGuidMatchEvaluator = AddressOf ParseGuidMacroEvaluator
		mMatchHTMLEvaluator = AddressOf ParseHTMLMacroEvaluator
		mMatchEncodeEvaluator = AddressOf EncodeMacroEvaluator
		
		Me.ActiveObject = activeObject
		Me.ObjectType = objectType
	End Sub
	
	Public Property ActiveObject As String
		Get
			Return mActiveObject
		End Get
		Set
			mActiveObject = value
		End Set
	End Property
	
	Public Property ObjectName As String
		Get
			Return mObjectName
		End Get
		Set
			mObjectName = value
		End Set
	End Property
	
	Public Property ActiveObjectPrefix As String
		Get
			Return mActiveObjectPrefix
		End Get
		Set
			mActiveObjectPrefix = value
		End Set
	End Property
	
	Public Property AlertID As Guid
		Get
			Return mAlertID
		End Get
		Set
			mAlertID = value
		End Set
	End Property
	
	Public Property AlertMessage As String
		Get
			Return mAlertMessage
		End Get
		Set
			mAlertMessage = value
		End Set
	End Property
	
	Public Property AlertName As String
		Get
			Return mAlertName
		End Get
		Set
			mAlertName = value
		End Set
	End Property
	
	Public Property AlertTriggerTime As DateTime
		Get
			Return mAlertTriggerTime
		End Get
		Set
			mAlertTriggerTime = value
		End Set
	End Property
	
	Public Property AlertTriggerCount As Integer
		Get
			Return mAlertTriggerCount
		End Get
		Set
			mAlertTriggerCount = value
		End Set
	End Property
	
	Public Property Acknowledged As Boolean
		Get
			Return mAcknowledged
		End Get
		Set
			mAcknowledged = value
		End Set
	End Property
	
	Public Property AcknowledgedBy As String
		Get
			Return mAcknowledgedBy
		End Get
		Set
			mAcknowledgedBy = value
		End Set
	End Property
	
	Public Property AcknowledgedTime As DateTime
		Get
			Return mAcknowledgedTime
		End Get
		Set
			mAcknowledgedTime = value
		End Set
	End Property
	
	Public Property AcknowledgeURLText As String
		Get
			Return mAcknowledgeURLText
		End Get
		Set
			mAcknowledgeURLText = value
		End Set
	End Property
	
	Public Property UseHTMLFormat As Boolean
		Get
			Return mUseHTMLFormat
		End Get
		Set
			mUseHTMLFormat = value
		End Set
	End Property
	
	Public Property AcknowledgeURL As String
		Get
			Return mAcknowledgeURL
		End Get
		Set
			mAcknowledgeURL = value
		End Set
	End Property
	
	Public Property MyDBConnection As SqlConnection
		Get
			Return mMyDBConnection
		End Get
		Set
			mMyDBConnection = value
		End Set
	End Property
	
	Public ReadOnly Property ActiveObjectKey As String
		Get
			Return mObjectType.Substring(0, 1) & ":" & mActiveObject
		End Get
	End Property
	
	Public Property ObjectType As String
		Get
			Return mObjectType
		End Get
		Set
			If value Is Nothing Then
				' for mem object lists
				mObjectType = Nothing
			Else
				If value.Equals(mObjectType) = False Then
					mObjectType = value
					mActiveObjectType = mNetObjectTypes.Item(mObjectType)
				End If
			End If
		End Set
	End Property
	
	Public Property NetObjectID As String
		Get
			Return mNetObjID
		End Get
		Set
			mNetObjID = value
		End Set
	End Property
	
	Public Property NetObjectID2 As String
		Get
			Return mNetObjID2
		End Get
		Set
			mNetObjID2 = value
		End Set
	End Property
	
	Public Property NodeID As Integer
		Get
			Return mNodeID
		End Get
		Set
			mNodeID = value
		End Set
	End Property
	
	Public Property NodeName As String
		Get
			Return mNodeName
		End Get
		Set
			mNodeName = value
		End Set
	End Property
	
	Public Property NetObjectName As String
		Get
			Return mNetObjName
		End Get
		Set
			mNetObjName = value
		End Set
	End Property
	
	Public Property SNMPPollerGetType As String
		Get
			Return mSNMPPollerGetType
		End Get
		Set
			mSNMPPollerGetType = value
		End Set
	End Property
	
	Public Sub RefreshDataDictionary()
		mDataDictionary.Refresh(Nothing)
	End Sub
	
	Public Shared Function LoadDataDictionaryFile(dataDictionaryFilename As String) As Boolean
		Return mDataDictionary.LoadDictionary(dataDictionaryFilename)
	End Function
	
	Public Shared Function LookupTableName(ObjectType As String) As String
		Debug.Assert(Not mNetObjectTypes Is Nothing)
		Return mNetObjectTypes.LookupTableName(ObjectType)
	End Function
	
	Public Shared Function LookupIDField(ObjectType As String) As String
		Debug.Assert(Not mNetObjectTypes Is Nothing)
		Return mNetObjectTypes.LookupIDField(ObjectType)
	End Function
	
	Public Shared Function LookupNameField(ObjectType As String) As String
		Debug.Assert(Not mNetObjectTypes Is Nothing)
		
		Return mNetObjectTypes.LookupNameField(ObjectType)
	End Function
	
	Public Shared Sub FillNetObjectTypeInfo(ObjectType As String, ByRef TableField As String, ByRef IDField As String, ByRef NameField As String)
		Debug.Assert(Not mNetObjectTypes Is Nothing)
		
		Dim netObjectTypeInfo As NetObjectType = mNetObjectTypes.LookupNetObjectType(ObjectType)
		If Not (netObjectTypeInfo Is Nothing) Then
			TableField = netObjectTypeInfo.Table
			IDField = netObjectTypeInfo.IDField
			NameField = netObjectTypeInfo.NameField
		End If
	End Sub
	
	Public Shared Sub PrepareMacroStringForSQL(ByRef Macro As String)
		' Prepare for having macro inside of the macro
		Dim nReplaceStr As String = "$1$@$4@$6$7"
		While (mPrepareMacroForSQL.IsMatch(Macro))
			Macro = mPrepareMacroForSQL.Replace(Macro, nReplaceStr)
		End While
	End Sub
	
	' replaces `${...}' with the corresponding net object values
	Public Function ReplaceVariablesWithValues(Macro As String) As String
		Dim newMacro As String
		
		While mMacroFinderRegEx.IsMatch(Macro)
			newMacro = mMacroFinderRegEx.Replace(Macro, mMatchEvaluator)
			' if we made a succesfull replace, check if there
			' are any more macros around the values (values are not parsed again)
			If newMacro.Equals(Macro) Then
				Return Macro.Replace(mValueMacroStart, "${")
			End If
			
			Macro = newMacro
		End While
		
		' return the text
		Return Macro.Replace(mValueMacroStart, "${")
	End Function
	
	' this function parses a string (the passed message) for all text enclosed in
	' special macro delimiters `${' and `}', the text that is enclosed may be an
	' object alias, the net objects `Status' field or a custom defined macro
	Public Overridable Function ParseMacros(messageWithMacros As String, Optional SQLSearch As Boolean = False) As String
		Dim bHasGuidMacro As Boolean = False
		Dim parsedMessage As String
		Dim newMessage As String = String.Empty
		
		mCalledForSQL = SQLSearch
		
		If Not messageWithMacros Is Nothing Then
			If messageWithMacros.Length > 3 Then
				If SQLSearch Then
					' replace all instances of `message macros' in the messageWithMacros
					' parameter with their corresponding net object values
					parsedMessage = mSQLMacroFinderRegEx.Replace(messageWithMacros, mMatchEvaluator)
					mCalledForSQL = False
					' return the parsed message
					Return parsedMessage
				Else
					If Not mMessageEvaluator Is Nothing Then
						' Checking for macros with GUID to ensure GUID values will not parse, but will be wholly
						' replaced by the macro handler method.   FB306025
						newMessage = mMacroRegExPattern.Replace(messageWithMacros, mMessageEvaluator)
						messageWithMacros = newMessage
						bHasGuidMacro = True
					End If
					
					If bHasGuidMacro Then
						If Not messageWithMacros.Contains("${") Then Return messageWithMacros
					End If
					
					' verify that GUID macros are not translated while ${ followed by GUID followed by } string is not part of other macros
					Do While mGuidMacroFinderRegEx.IsMatch(messageWithMacros)
						messageWithMacros = mGuidMacroFinderRegEx.Replace(messageWithMacros, mGuidMatchEvaluator)
					Loop
					If messageWithMacros.Contains("${SQL:") Then PrepareMacroStringForSQL(messageWithMacros)
					
					parsedMessage = ReplaceVariablesWithValues(messageWithMacros)
					
				End If
				mCalledForSQL = False
				Return parsedMessage
			Else
				Return messageWithMacros
			End If
		End If
		
		Return String.Empty
	End Function
	
	Public Function ParseMacros(messageWithMacros As String, activeObject As String, objectType As String, Optional SQLSearch As Boolean = False) As String
		mCalledForSQL = SQLSearch
		Me.ActiveObject = activeObject
		Me.ObjectType = objectType
		
		If Not messageWithMacros Is Nothing Then
			If messageWithMacros.Length > 3 Then
				If SQLSearch Then
					' replace all instances of `message macros' in the messageWithMacros
					' parameter with their corresponding net object values
					Dim parsedMessage As String = mSQLMacroFinderRegEx.Replace(messageWithMacros, mMatchEvaluator)
					mCalledForSQL = False
					' return the parsed message
					Return parsedMessage
				Else
					' Checking for macros with GUID to ensure GUID values will not parse, but will be wholly
					' replaced by the macro handler method.   FB306025
					' verify that GUID macros are not translated while ${ followed by GUID followed by } string is not part of other macros
					Do While mGuidMacroFinderRegEx.IsMatch(messageWithMacros)
						messageWithMacros = mGuidMacroFinderRegEx.Replace(messageWithMacros, mGuidMatchEvaluator)
					Loop
					If messageWithMacros.Contains("${SQL:") Then PrepareMacroStringForSQL(messageWithMacros)
					
					Dim parsedMessage As String = ReplaceVariablesWithValues(messageWithMacros)
					mCalledForSQL = False
					Return parsedMessage
				End If
			Else
				Return messageWithMacros
			End If
		End If
		mCalledForSQL = False
		Return String.Empty
	End Function
	
	Public Function PrepareHTMLEncoding(messageWithMacros As String) As String
		
		If messageWithMacros.Contains("${SQL:") Then PrepareMacroStringForSQL(messageWithMacros)
		
		Return mMacroRegExPattern.Replace(messageWithMacros, mMatchHTMLEvaluator)
	End Function
	
	Public Function EncodeMacro(messageWithMacros As String) As String
		Return mMacroHTMLRegExPattern.Replace(messageWithMacros, mMatchEncodeEvaluator)
	End Function
	
	Public Function GetNetObjectStatus() As String
		Return GetStatus("Status")
	End Function
	
	Private Function ParseGuidMacroEvaluator(m As Match) As String
		Return m.Value.Substring(1, m.Value.Length - 2)
	End Function
	
	Private Function ParseMacroEvaluator(m As Match) As String
		Dim macroWithoutDelims As String
		Dim parsedValue As String
		
		' remove macro starting and ending delimiters and return the macro text only
		If m.Value.Length > 3 Then
			Try
				macroWithoutDelims = m.Value.Substring(2, m.Value.Length - 3)
				' parse the macro with it's value
				parsedValue = ParseCommonMacros(macroWithoutDelims, mCalledForSQL)
				If mCalledForSQL AndAlso Not parsedValue Is Nothing Then
					' values placed into SQL text have their quotes doubled so they stay literals
					parsedValue = parsedValue.Replace("'", "''")
				ElseIf Not parsedValue Is Nothing Then
					parsedValue = parsedValue.Replace("${", mValueMacroStart)
				End If
			Catch
				' just leave this message alone
				parsedValue = m.Value
			End Try
		Else
			Return m.Value
		End If
		
		Return parsedValue
	End Function
	
	Private Function ParseHTMLMacroEvaluator(m As Match) As String
		Dim macroWithoutDelims As String
		Dim parsedValue As String
		
		' remove macro starting and ending delimiters and return the macro text only
		If m.Value.Length > 3 Then
			Try
				macroWithoutDelims = m.Value.Substring(2, m.Value.Length - 3)
				' parse the macro with it's value
				Select Case macroWithoutDelims.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
					Case "COMPONENTSWITHSTATUSFORMATTED", "COMPONENTSWITHPROBLEMSFORMATTED", "ACKNOWLEDGEURL"
						' just leave this message alone
						parsedValue = m.Value
					Case Else
						parsedValue = String.Format("@{{{0}}}", m.Value)
				End Select
				
			Catch
				' just leave this message alone
				parsedValue = m.Value
			End Try
		Else
			Return m.Value
		End If
		
		Return parsedValue
	End Function
	
	Private Function EncodeMacroEvaluator(m As Match) As String
		Dim macroWithoutDelims As String
		Dim parsedValue As String
		
		' remove macro starting and ending delimiters and return the macro text only
		If m.Value.Length > 3 Then
			Try
				macroWithoutDelims = m.Value.Substring(2, m.Value.Length - 3)
				' parse the macro with it's value
				parsedValue = System.Web.HttpUtility.HtmlEncode(macroWithoutDelims)
			Catch
				' just leave this message alone
				parsedValue = m.Value
			End Try
		Else
			Return String.Empty
		End If
		
		Return parsedValue
	End Function
	
	Private Function NetObjectMacro(Macro As String, Optional CalledBySQLMacro As Boolean = False) As String
		Dim macroValues As String() = Nothing
		Dim restrictText As String
		Dim rhs As String
		Dim aliasName As String
		Dim tableName As String
		Dim ar_pos As Integer
		Dim i As Integer
		Dim Advanced_Join As String
		Dim Alias_CMD As String
		Dim p As SqlParameter() = Nothing
		
		Alias_CMD = String.Empty
		tableName = String.Empty
		restrictText = String.Empty
		rhs = String.Empty
		aliasName = String.Empty
		Advanced_Join = String.Empty
		
		Try
			' Check for an alias, if it is there we will format it and return it
			If Not Macro Is Nothing AndAlso Macro.Length > 0 Then
				macroValues = Macro.Split(New [Char]() {" "C})
				
				If macroValues.GetUpperBound(0) >= 2 AndAlso String.Compare(macroValues(macroValues.GetUpperBound(0) - 1), "AS", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
					Alias_CMD = macroValues(macroValues.GetUpperBound(0))
					' removing the " AS " part since it's not part of a valid macro
					Macro = Macro.Substring(0, Macro.LastIndexOf(macroValues(macroValues.GetUpperBound(0) - 1)) - 1)
					
					macroValues = Macro.Split(New [Char]() {" "C})
				End If
				
				rhs = macroValues(0)
				
				' Currently it is not possible to deploy DB schema changes to APM instances (upgrade is not supported), so we
				' need to explicitly handle "*DetailsURL" aliases to be able to send URLs for Alerts viewing created before upgrade
				' to Orion 2013.2 or later. This is hopefully ONLY REQUIRED UNTIL MODELS FREEZE IS LIFTED.
				If rhs.EndsWith("DetailsURL") And rhs.IndexOf("."c) = -1 Then
					Return GetDetailsPageURL(Macro)
				End If
				
				If String.Compare(Macro, 0, "SQL:", 0, 4, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
					Dim sqlQuery As String = Macro.Substring(4).Trim()
					
					If String.Compare(sqlQuery, 0, "SELECT ", 0, 7, True, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
						Return "${" + Macro + "}"
					End If
					
					If Macro.Contains("$@") Then
						sqlQuery = ParseMacros(sqlQuery, mActiveObject, mObjectType, True)
					End If
					
					Dim val As Object = ExecuteScalar(sqlQuery)
					If val IsNot Nothing Then
						Return FormatValue(val, rhs, "Default")
					Else
						Return "${" + Macro + "}"
					End If
				End If
				
				p = New SqlParameter() {}
				
				If Not mActiveObjectType Is Nothing Then
					' setup the criteria for a default netobject parameter
					' note this need to come after the active object type is set
					tableName = mActiveObjectType.Table
					
					Dim whereClause As StringBuilder = New StringBuilder("Where (", 100)
					
					With whereClause
						'fb289139
						.Append(mActiveObjectType.Table & "." & mActiveObjectType.IDField)
						.Append(" = @activeObject)")
						
						ReDim Preserve p(p.Length)
						' expand the array by 1
						p(p.Length - 1) = New SqlParameter("@activeObject", ActiveObject)
					End With
					
					restrictText = whereClause.ToString()
				End If
				
				macroValues(0) = macroValues(0).Replace(":"c, "."c)
				ar_pos = macroValues(0).IndexOf("."c)
				
				' Get the value of the macro
				If ar_pos > -1 Then
					' We have an alias here
					rhs = macroValues(0).Substring(ar_pos + 1)
					tableName = macroValues(0).Substring(0, ar_pos)
					' fix object not property error  If this is the activeobject table then we need to rebuild the html
					
					aliasName = tableName
					Dim parentID As String = String.Empty
					
					If mActiveObjectType.IsParentNetObject(tableName) = True Then
						' The alias is in a table related to the active object.
						' We need to select the table first, so build the where criteria now
						restrictText = GetParentCriteria(tableName, ActiveObject, mActiveObjectType, p, parentID)
						If restrictText.Length = 0 Then Return "${" + Macro + "}"
					ElseIf InStr(mActiveObjectType.GetAuxTableJoinClause, tableName, CompareMethod.Text) > 0 Then
						' The Table is in the default table Opt Names, Alias names referenced from this table must
						' be referenced through the auxiliary tables.
						Advanced_Join = mActiveObjectType.GetAuxTableJoinClause
						' When we do this, we want to get the table reference out of here pronto
						tableName = mActiveObjectType.Table
					End If
					
					If rhs.EndsWith("DetailsURL") And Not String.IsNullOrEmpty(parentID) Then
						Return GetDetailsPageURL(Macro, tableName, parentID)
					End If
					
					tableName = mNetObjectTypes.LookupTableName(tableName)
					
					If tableName Is Nothing OrElse tableName.Length = 0 Then
						' check if we have a valid table name. if not return
						Return "${" + Macro + "}"
					End If
					
				End If
				
				' Check for a "where" phrase, if it is there we will add it to any restrictions left out.
				For i = 1 To macroValues.GetUpperBound(0)
					If String.Compare(macroValues(i), "OF", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
						' we have a net object part, find out if it is a child or Parent net object
						i += 1
						
						If i <= macroValues.GetUpperBound(0) Then tableName = macroValues(i)
						
						If Not tableName Is Nothing Then
							If String.Compare(tableName, "CHILD", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then ' we don't have a child join, don't know which one to take
								' In the future we will make links from a child to a parent to do this
								' for now, we do not support the OF CHILD link, because we can do nothing
								' Because we cannot predict which will be the appropriate restrictText.
								i += 1
								If i <= macroValues.GetUpperBound(0) Then
									tableName = macroValues(i)
								End If
							Else
								' Otherwise we need to make sure we get the correct object based on the
								' Parent net object string provided.
								
								If InStr(mActiveObjectType.GetAuxTableJoinClause, tableName, CompareMethod.Text) > 0 Then
									' The Table is in the default table Opt Names, Alias names referenced from this table must
									' be referenced through the auxiliary tables.
									Advanced_Join = mActiveObjectType.GetAuxTableJoinClause
									' When we do this, we want to get the table reference out of here pronto
									tableName = mActiveObjectType.Table
								Else
									restrictText = GetParentCriteria(tableName, ActiveObject, mActiveObjectType, p, String.Empty)
									If restrictText.Length = 0 Then Return "${" + Macro + "}"
								End If
							End If
						End If
						' Return the table name using the net object types table name
						tableName = mNetObjectTypes.LookupTableName(tableName)
					ElseIf String.Compare(macroValues(i), "WHERE", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
						Dim appendText As StringBuilder = New StringBuilder(100)
						
						With appendText
							While i < macroValues.GetUpperBound(0)
								i += 1
								.Append(" "c)
								.Append(macroValues(i))
							End While
							
							.Replace("?"c, "_"c)
							.Replace("*"c, "%"c)
							
							If Not restrictText Is Nothing AndAlso restrictText.Length > 0 Then
								restrictText = restrictText & " AND (" & appendText.ToString & ")"
							Else
								restrictText = "Where " + appendText.ToString()
							End If
						End With
						' If we make a where clause if it
						' won't affect our other criteria
						Exit For
					End If
				Next
				
				Dim query As New StringBuilder(100)
				
				'build the query
				Dim scalarQuery As Boolean = False
				With query
					' In a perfect world we would do a select top one but when we do
					' a select with distinct at the same time, then you can only
					' use order by with fields that are in the select statement
					' This mainly hits down on MS SQL2000 which has a fit when you
					' do a select top 1 distinct * ...  (Invalid column name)
					
					'$@NetObjectSingleValue:Nodes.StatusIcon@
					If (Not String.IsNullOrEmpty(mSNMPPollerGetType) AndAlso mSNMPPollerGetType.Equals("GetSubTree", StringComparison.InvariantCultureIgnoreCase)) And Macro.Contains("CustomPollerStatus") Then
						.Append("Select * From ")
						
						scalarQuery = True
					Else
						.Append("Select Top 1 * From ")
						scalarQuery = False
					End If
					.AppendFormat("{0} With (NoLock)", tableName)
					
					
					If Not Advanced_Join Is Nothing AndAlso Advanced_Join.Length > 0 Then
						.Append(Advanced_Join)
					End If
					
					.Append(" "c)
					.Append(restrictText)
				End With
				
				' IB-2717: Eliminate caching here. This is being ran at the default polling rate
				' in Orion. Display the information directly from the DB for the user. Usually
				' the macro and the object are the same and not long running. If needed, look
				' to lower the polling frequency of the Orion component.
				
				If scalarQuery Then
					If Not MyDBConnection Is Nothing Then
						
						Using myCommand As SqlCommand = SqlHelper.GetTextCommand(query.ToString())
							Try
								
								If p.Length > 0 Then
									myCommand.Parameters.AddRange(p)
								End If
								
								Using dr As IDataReader = ValteMex.Orion.Common.SqlHelper.ExecuteReader(myCommand, MyDBConnection, Nothing)
									Dim allTableItems As String = String.Empty
									Dim itemValue As String = String.Empty
									
									While dr.Read
										Dim value As Object = dr.GetValue(dr.GetOrdinal(rhs))
										' decode null values
										If IsDBNull(value) Then
											itemValue = String.Empty
										Else
											itemValue = Convert.ToString(value)
										End If
										
										If String.IsNullOrEmpty(itemValue) Then Continue While
										
										allTableItems = allTableItems + itemValue + ", "
									End While
									
									If Not String.IsNullOrEmpty(allTableItems) Then
										allTableItems = allTableItems.Substring(0, allTableItems.LastIndexOf(","))
										
										If CalledBySQLMacro Then
											Return allTableItems
										Else
											If String.IsNullOrEmpty(Alias_CMD) Then
												Return FormatValue(allTableItems, rhs, "Default")
											Else
												Return FormatValue(allTableItems, rhs, Alias_CMD)
											End If
										End If
									End If
									
									Return String.Empty
								End Using
							Catch ex As Exception
								mLastError += vbCrLf & "Exception parsing macro ${" & Macro & "} - " & ex.Message
								Return "${" + Macro + "}"
							End Try
						End Using
					End If
					
					Return "${" + Macro + "}"
				Else
					' here to handle financial aggergate macro values....
					Dim uniqueTableName As String = String.Empty
					
					If mActiveObjectType.Table <> tableName Then uniqueTableName = tableName
					
					Dim netObjectDataSetForCustomTable As NetObjectDataSet = mNetObjectDataSets(query.ToString(), mMyDBConnection, p)
					
					If Not netObjectDataSetForCustomTable Is Nothing Then
						Dim value As Object = netObjectDataSetForCustomTable.GetFieldValue(rhs)
						
						If value Is Nothing Then value = netObjectDataSetForCustomTable.GetFieldValue(ExpressAlias(rhs))
						
						If Not value Is Nothing Then
							If CalledBySQLMacro Then
								If IsDBNull(value) Then
									Return String.Empty
								Else
									Return value.ToString()
								End If
							Else
								If String.IsNullOrEmpty(Alias_CMD) Then
									Return FormatValue(value, rhs, "Default", uniqueTableName)
								Else
									Return FormatValue(value, rhs, Alias_CMD, uniqueTableName)
								End If
							End If
						Else
							Return "${" + Macro + "}"
						End If
					End If
					
					Return "${" + Macro + "}"
				End If
			End If
			
		Catch ex As Exception
			mLastError += vbCrLf & "Exception parsing macro ${" & Macro & "} - " & ex.Message
			Return "${" + Macro + "}"
		End Try
		
		Return String.Empty
	End Function
	
	Private Function GetDetailsPageURL(Macro As String, Optional ByVal ObjectType As String = "", Optional ByVal ObjectId As String = "") As String
		If Not MyDBConnection Is Nothing Then
			Dim newUrl As StringBuilder = New StringBuilder()
			Dim SQL As String = "SELECT CASE WHEN SSLEnabled = 0 THEN 'http://' + ServerName + ':' + CAST(Port AS nvarchar) " & _
				"Else 'https://' + ServerName + ':' + CAST(Port AS nvarchar) End AS SiteAddress " & _
				"FROM Websites WHERE Type = 'primary'"
			
			Dim ds As NetObjectDataSet = mNetObjectDataSets(SQL, MyDBConnection, Nothing)
			
			If String.IsNullOrEmpty(ObjectType) Or String.IsNullOrEmpty(ObjectId) Then
				' Historical reason for the weird logic
				ObjectType = mActiveObjectType.Name
				ObjectId = ActiveObject
			End If
			
			If Not ds Is Nothing Then
				Dim obj As Object = ds.GetFieldValue("SiteAddress")
				
				Try
					If IsDBNull(obj) Then
						Return "${" + Macro + "}"
					Else
						newUrl.Append(obj.ToString())
						newUrl.Append("/Orion/View.aspx?NetObject=")
						
						' Currently it is not possible to deploy DB schema changes to APM instances (upgrade is not supported), so we
						' need to explicitly handle AuditingEventsDetailsURL macro to be able to send URLs for Alerts viewing in Advanced
						' Alert Email Manager. This is hopefully ONLY REQUIRED UNTIL MODELS FREEZE IS LIFTED.
						Dim objTypePrefix As String = ModuleAlertsMap.FindNetObjectPrefix(ObjectType)
						Dim netObjectId As String = String.Empty
						Dim netObjectParams As String = String.Empty
						
						Dim aoQuery As String = ModuleAlertsMap.GetActiveObjectInfoQueryTemplate(ObjectType)
						Dim aoDataSet As NetObjectDataSet = mNetObjectDataSets(String.Format(aoQuery, ObjectId), MyDBConnection, Nothing)
						If aoDataSet Is Nothing Then Return "${" + Macro + "}"
						
						Dim val As Object = aoDataSet.GetFieldValue("NetObjectID")
						If Not IsDBNull(val) Then netObjectId = Convert.ToString(val)
						
						If (aoDataSet.ContainsField("NetObjectType")) Then
							Dim netObjTypePrefix As Object = aoDataSet.GetFieldValue("NetObjectType")
							If Not IsDBNull(netObjTypePrefix) Then objTypePrefix = Convert.ToString(netObjTypePrefix).Trim()
						End If
						
						If (String.IsNullOrEmpty(objTypePrefix) Or String.IsNullOrEmpty(netObjectId)) And Macro.Equals("AuditingEventsDetailsURL", StringComparison.OrdinalIgnoreCase) Then
							Return String.Format("{0}/Orion/NetPerfMon/OrionMessages.aspx?ShowOrionMessageTypes=audit%3b", obj.ToString())
						End If
						
						If (mNetObjectTypes.Item(ObjectType).Prefix = "A") Then netObjectParams = String.Format("thinap={0}", ObjectId)
						
						newUrl.Append(objTypePrefix)
						newUrl.Append(":")
						newUrl.Append(netObjectId)
						
						If Not String.IsNullOrEmpty(netObjectParams) Then newUrl.Append(String.Format("&{0}", netObjectParams))
						
						Return newUrl.ToString()
					End If
				Catch ex As Exception
					mLastError += vbCrLf + "Exception parsing macro ${" + Macro + "} - " + ex.Message
					Return "${" + Macro + "}"
				End Try
			End If
		End If
		
		Return "${" + Macro + "}"
	End Function
	
	Private Function GetValueFromQuery(query As String, propertyName As String, Optional [params] As SqlParameter() = Nothing) As String
		Dim result As String = ""
		Using myCommand As SqlCommand = SqlHelper.GetTextCommand(query)
			If Not [params] Is Nothing Then myCommand.Parameters.AddRange([params])
			Using dr As IDataReader = ValteMex.Orion.Common.SqlHelper.ExecuteReader(myCommand, MyDBConnection, Nothing)
				If dr.Read() Then
					result = Convert.ToString(dr.GetValue(dr.GetOrdinal(propertyName)))
				End If
			End Using
		End Using
		Return result
	End Function
	
	Private Function UpdateUrlWithSiteURL(Macro As String, Optional ByVal URLPart As String = "", Optional ByVal URLText As String = "", Optional ByVal HtmlFormat As Boolean = False) As String
		Dim SQL As String = "SELECT CASE WHEN SSLEnabled = 0 THEN 'http://' + ServerName + ':' + CAST(Port AS nvarchar) " & _
			"Else 'https://' + ServerName + ':' + CAST(Port AS nvarchar) End AS SiteAddress " & _
			"FROM Websites WHERE Type = 'primary'"
		
		If Not MyDBConnection Is Nothing Then
			Using myCommand As SqlCommand = SqlHelper.GetTextCommand(SQL)
				Try
					Using dr As IDataReader = ValteMex.Orion.Common.SqlHelper.ExecuteReader(myCommand, MyDBConnection, Nothing)
						If dr.Read() Then
							Dim value As Object = dr.GetValue(dr.GetOrdinal("SiteAddress"))
							
							If IsDBNull(value) Then
								Return "${" & Macro & "}"
							Else
								If HtmlFormat Then
									Return String.Format("<a style='color:blue;text-decoration:underline' href='{0}{1}'>{2}</a>", value.ToString(), URLPart, URLText)
								Else
									Return String.Format("{0}{1}", value.ToString(), URLPart)
								End If
							End If
						End If
						
						Return "${" & Macro & "}"
					End Using
				Catch ex As Exception
					mLastError += vbCrLf & "Exception parsing macro ${" & Macro & "} - " & ex.Message
					Return "${" & Macro & "}"
				End Try
			End Using
		End If
		
		Return "${" & Macro & "}"
	End Function
	
	Private Function ExpressAlias(AliasName As String) As String
		If String.IsNullOrEmpty(AliasName) Then
			Return String.Empty
		End If
		
		Dim reqAlias As String = AliasName
		Select Case AliasName.ToUpper()
			Case "IP"
				reqAlias = "IP_Address"
			Case "SYSTEMNAME"
				reqAlias = "SysName"
		End Select
		Return reqAlias
	End Function
	
	Private Function GetParentCriteria(ParentNetObject As String, ActiveObject As String, ActiveObjectType As NetObjectType, ByRef [params] As SqlParameter(), ByRef parentID As String) As String
		Dim datasetWithParentId As NetObjectDataSet
		Dim parentIdQuery As String
		Dim parentCriteria As String = String.Empty
		
		' Establishes the criteria to be used in querying the database.
		If ActiveObjectType.IsParentNetObject(ParentNetObject) = False Then
			' Return nothing if the parent net object is not valid.
			Return String.Empty
		End If
		
		Dim parentObjectType As NetObjectType = mNetObjectTypes.Item(ParentNetObject)
		
		If parentObjectType Is Nothing Then
			' exit if parent net object is not found.
			Return String.Empty
		End If
		
		parentIdQuery = "Select " & parentObjectType.IDField & " AS ParentID From " + ActiveObjectType.Table + " Where (" & ActiveObjectType.IDField & " = @activeObject)"
		
		datasetWithParentId = mNetObjectDataSets(parentIdQuery, mMyDBConnection, New SqlParameter(0) {New SqlParameter("@activeObject", ActiveObject)})
		
		If Not datasetWithParentId Is Nothing Then
			' dim the criteria based on the net object id of the parent
			' table.
			parentID = datasetWithParentId.GetFieldValue("ParentID").ToString()
			parentCriteria = " Where " & parentObjectType.IDField & "=@parentId"
			
			ReDim Preserve [params]([params].Length)
			' expand the array by 1
			[params]([params].Length - 1) = New SqlParameter("@parentId", parentID)
		End If
		Return parentCriteria
	End Function
	
	Private Function FormatValue(Value As Object, AliasName As String, Parser As String) As String
		Return FormatValue(Value, AliasName, Parser, String.Empty)
	End Function
	
	Private Function FormatValue(Value As Object, AliasName As String, Parser As String, Table As String) As String
		If IsDBNull(Value) Then
			Return String.Empty
		End If
		
		If String.IsNullOrEmpty(Parser) Then
			If Value Is Nothing Then
				Return String.Empty
			End If
			If Not TypeOf Value Is System.Guid Then
				Return CType(Value, String).Trim()
			Else
				Return Value.ToString().Trim()
			End If
		End If
		
		If String.Compare(Parser, "BPS", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
			Return CommonFunctions.Convert_To_MB(CDbl(Value), ValteMex.Orion.Core.Strings.Resources.MACROPARSERCODE_IBO_9, False)
		ElseIf String.Compare(Parser, "RAW", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
			Return Value.ToString().Trim()
		Else
			Dim ddField As DataDictionaryField
			If Not String.IsNullOrEmpty(Table) Then
				ddField = mDataDictionary.LookupField(Table + "." + AliasName)
			Else
				ddField = mDataDictionary.LookupField(mActiveObjectType.Table + "." + AliasName)
			End If
			
			If Not ddField Is Nothing Then
				If String.Compare(Parser, "Default", True, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
					Return ddField.Parse(Value, Parser)
				End If
				Return ddField.Parse(Value)
			End If
			
			' Last resort
			Return Value.ToString().Trim()
		End If
	End Function
	
	Private Function GetNotes() As String
		Return GetValueFromQuery("SELECT Notes FROM AlertStatus WHERE AlertDefID=@alertDefId AND ActiveObject=@activeObject", "Notes", New SqlParameter(1) {New SqlParameter("@alertDefId", mAlertID), New SqlParameter("@activeObject", mActiveObject)})
	End Function
	
	Private Function GetStatus(Macro As String) As String
		Dim status As String = String.Empty
		
		If String.Compare(mActiveObjectType.Table, "Interfaces", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Or String.Compare(mActiveObjectType.Name, "Custom Interface Poller", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
			status = GetValueFromQuery("Select si.ShortDescription from Interfaces t Inner Join StatusInfo si ON t." + Macro + "=si.StatusId where InterfaceID = @interfaceId", "ShortDescription", New SqlParameter(0) {New SqlParameter("@interfaceId", NetObjectID)})
		ElseIf String.Compare(mActiveObjectType.Table, "Nodes", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
			status = GetValueFromQuery("Select si.ShortDescription from Nodes t Inner Join StatusInfo si ON t.Status=si.StatusId where NodeID = @nodeId", "ShortDescription", New SqlParameter(0) {New SqlParameter("@nodeId", NodeID)})
		Else
			Try
				status = GetValueFromQuery("Select si.ShortDescription from " & mActiveObjectType.Table & " t Inner Join StatusInfo si ON t.Status=si.StatusId where " & mActiveObjectType.IDField & " = @activeObject", "ShortDescription", New SqlParameter(0) {New SqlParameter("@activeObject", mActiveObject)})
			Catch
				status = GetValueFromQuery("Select si.ShortDescription from Nodes t Inner Join StatusInfo si ON t.Status=si.StatusId where NodeID = @nodeId", "ShortDescription", New SqlParameter(0) {New SqlParameter("@nodeId", NodeID)})
			End Try
		End If
		
		If String.IsNullOrEmpty(status) Then
			Return ValteMex.Orion.Core.Strings.Resources.StatusDesc_Unknown
		End If
		Return status
	End Function
	
	Private Function ParseCommonMacros(Parm As String, Optional CalledBySQLMacro As Boolean = False) As String
		If Not mActiveObjectType Is Nothing AndAlso String.Compare(mActiveObjectType.IDField, Parm, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
			Return mActiveObject
		End If
		
		Select Case Parm.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
			Case "STATUS", "ADMINSTATUS", "OPERSTATUS"
				Return GetStatus(Parm)
			Case "PASTHOUR", "PAST HOUR", "LASTHOUR", "LAST HOUR"
				Return TimeSerial(Now.Hour - 1, 0, 0).ToLongTimeString()
			Case "PAST2HOURS", "LAST2HOURS", "PAST 2 HOURS", "LAST 2 HOURS"
				Return TimeSerial(Now.Hour - 2, 0, 0).ToLongTimeString()
			Case "PAST24HOURS", "LAST24HOURS", "PAST 24 HOURS", "LAST 24 HOURS"
				Return TimeSerial(Now.Hour - 24, 0, 0).ToLongTimeString()
			Case "TODAY"
				Return Now.ToString("d", System.Globalization.CultureInfo.CurrentCulture)
			Case "YESTERDAY"
				Return DateTime.Today.AddDays(-1).ToShortDateString()
			Case "LAST7DAYS", "PAST7DAYS", "PAST 7 DAYS", "LAST 7 DAYS"
				Return DateTime.Today.AddDays(-7).ToShortDateString()
			Case "DATETIME", "DATE TIME", "DATE/TIME"
				Return String.Format("{0} {1}", DateTime.Now.ToShortDateString(), DateTime.Now.ToShortTimeString())
			Case "DATE"
				Return Now.ToString("d", System.Globalization.CultureInfo.CurrentCulture)
			Case "LONGDATE", "LONG DATE"
				Return Now.ToString("D", System.Globalization.CultureInfo.CurrentCulture)
			Case "MEDIUMDATE", "MEDIUM DATE"
				Return Now.ToString("D", System.Globalization.CultureInfo.CurrentCulture)
			Case "SHORTDATE", "SHORT DATE"
				Return Now.ToString("d", System.Globalization.CultureInfo.CurrentCulture)
			Case "TIME"
				Return Now.ToString("t", System.Globalization.CultureInfo.CurrentCulture)
			Case "LONGTIME", "LONG TIME"
				Return Now.ToLongTimeString()
			Case "MEDIUMTIME", "MEDIUM TIME"
				Return Now.ToString("T", System.Globalization.CultureInfo.CurrentCulture)
			Case "SHORTTIME", "SHORT TIME"
				Return Now.ToString("t", System.Globalization.CultureInfo.CurrentCulture)
			Case "DOW", "DAY OF WEEK", "DAYOFWEEK"
				Return Now.ToString("dddd", System.Globalization.CultureInfo.InvariantCulture)
			Case "D", "DAY"
				Return Now.Day.ToString(System.Globalization.CultureInfo.CurrentCulture)
			Case "DD"
				Return Now.ToString("dd", System.Globalization.CultureInfo.CurrentCulture)
			Case "ABBREVIATEDDOW", "ABBREVIATED DAY OF WEEK", "ABBREVIATEDDAYOFWEEK"
				Return Now.ToString("ddd", System.Globalization.CultureInfo.CurrentCulture)
			Case "LOCALDOW", "LOCAL DAY OF WEEK", "LOCALDAYOFWEEK"
				Return Now.ToString("dddd", System.Globalization.CultureInfo.CurrentCulture)
			Case "MONTH", "M"
				Return Now.Month.ToString(System.Globalization.CultureInfo.CurrentCulture)
			Case "MM"
				Return Now.ToString("MM", System.Globalization.CultureInfo.CurrentCulture)
			Case "MMM", "ABBREVIATEDMONTH", "ABBREVIATED MONTH", "ABREVIATEDMONTH", "ABREVIATED MONTH"
				Return Now.ToString("MMM", System.Globalization.CultureInfo.CurrentCulture)
			Case "MMMM", "MONTHNAME", "MONTH NAME"
				Return Now.ToString("MMMM", System.Globalization.CultureInfo.InvariantCulture)
			Case "LOCALMONTHNAME", "LOCAL MONTH NAME"
				Return Now.ToString("MMMM", System.Globalization.CultureInfo.CurrentCulture)
			Case "DAYOFYEAR", "DAY OF YEAR"
				Return Now.DayOfYear.ToString(System.Globalization.CultureInfo.CurrentCulture)
			Case "YEAR2", "YEAR 2", "YY"
				Return Now.ToString("yy", System.Globalization.CultureInfo.CurrentCulture)
			Case "YEAR4", "YEAR 4", "YEAR", "YYYY"
				Return Now.ToString("yyyy", System.Globalization.CultureInfo.CurrentCulture)
			Case "H", "HOUR"
				Return Now.Hour.ToString(System.Globalization.CultureInfo.CurrentCulture)
			Case "HH"
				Return Now.ToString("hh", System.Globalization.CultureInfo.CurrentCulture)
			Case "N"
				Return Now.Minute.ToString(System.Globalization.CultureInfo.CurrentCulture)
			Case "NN", "MINUTE"
				Return Now.ToString("mm", System.Globalization.CultureInfo.CurrentCulture)
			Case "S"
				Return Now.Second.ToString(System.Globalization.CultureInfo.CurrentCulture)
			Case "SS", "SECOND"
				Return Now.ToString("ss", System.Globalization.CultureInfo.CurrentCulture)
			Case "AMPM", "AM/PM"
				Return Now.ToString("tt", System.Globalization.CultureInfo.CurrentCulture)
			Case "VERSION"
				Return CommonFunctions.AppDotVersion()
			Case "COPYRIGHT"
				Return FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).LegalCopyright
			Case "RELEASE"
				Return FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).LegalTrademarks
			Case "APPLICATION"
				Return FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileDescription
			Case "CR", "CRLF"
				Return vbCrLf
			Case "OBJECTNAME"
				Return ObjectName
			Case "OBJECTTYPE"
				Return ObjectType
			Case "OBJECTID"
				Return ActiveObject
			Case "NODENAME"
				Return NodeName
			Case "NODEID"
				Return NodeID.ToString()
			Case "NETOBJECTNAME", "INTERFACENAME"
				Return NetObjectName
			Case "NETOBJECTID"
				Return NetObjectID
			Case "ALERT", "ALERTNAME", "ALERT NAME", "RULENAME", "RULE NAME", "MESSAGETYPE"
				Return AlertName
			Case "ALERTID", "ALERTDEFID", "ALERTDEFINITIONID"
				Return mAlertID.ToString()
			Case "ALERTMESSAGE"
				Return AlertMessage
			Case "MESSAGE"
				Return String.Format(ValteMex.Orion.Core.Strings.Resources.TRAPSERVICECODE_SO_32, ObjectName, GetStatus("Status"))
			Case "ALERTTRIGGERTIME"
				Return AlertTriggerTime.ToString(System.Globalization.CultureInfo.CurrentCulture)
			Case "ALERTTRIGGERCOUNT"
				Return AlertTriggerCount.ToString(System.Globalization.CultureInfo.CurrentCulture)
			Case "ACKNOWLEDGED"
				If Acknowledged Then
					Return ValteMex.Orion.Core.Strings.Resources.MACROPARSERCODE_IBO_1
				Else
					Return ValteMex.Orion.Core.Strings.Resources.MACROPARSERCODE_IBO_2
				End If
			Case "ACKNOWLEDGEDBY"
				Return AcknowledgedBy
			Case "ACKNOWLEDGEURL"
				Return UpdateUrlWithSiteURL(Parm, AcknowledgeURL, AcknowledgeURLText, UseHTMLFormat)
			Case "ACKNOWLEDGEDTIME"
				Return AcknowledgedTime.ToString(System.Globalization.CultureInfo.CurrentCulture)
			Case "NOTES"
				Return GetNotes()
			Case "DEFAULTEMAILTO", "DEFAULTEMAILFROM", "DEFAULTEMAILCC", "DEFAULTEMAILSMTPADDRESS", "DEFAULTEMAILSMTPPORT", "DEFAULTEMAILSMTPSSL", "DEFAULTEMAILUSERNAME", "DEFAULTEMAILPASSWORD", "DEFAULTEMAILBCC", "DEFAULTEMAILSENDERNAME", "DEFAULTEMAILSUPPORTTLS"
				Return GetDefaultEmailMacro(Parm)
			Case Else
				Return NetObjectMacro(Parm, CalledBySQLMacro)
		End Select
	End Function
	
	Private Function ExecuteScalar(SQL As String, Optional LogError As Boolean = True) As Object
		Dim resultObj As Object = Nothing
		
		If Not mMyDBConnection Is Nothing Then
			Using cmd As System.Data.SqlClient.SqlCommand = SqlHelper.GetTextCommand(SQL)
				Try
					resultObj = ValteMex.Orion.Common.SqlHelper.ExecuteScalar(cmd, mMyDBConnection)
				Catch ex As Exception
					If LogError Then resultObj = "MACRO SQL ERROR - " + ex.Message
				End Try
			End Using
		End If
		
		Return resultObj
	End Function
	
	Private Function GetDefaultEmailMacro(Macro As String) As String
		TryInitDefaultEmailSettings()
		
		If Not mDefaultEmailSettings.ContainsKey(Macro) Then
			mLastError += vbCrLf + "Exception parsing macro ${" + Macro + "}. Default value is missing."
			Return String.Format("${{{0}}}", Macro)
		End If
		
		Return mDefaultEmailSettings(Macro)
	End Function
	
	Private Sub TryInitDefaultEmailSettings()
		If Not mDefaultEmailSettings Is Nothing Then Return
		mDefaultEmailSettings = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
		
		Using cn = DatabaseFunctions.CreateConnection(False)
			Using cmd = SqlHelper.GetTextCommand("SELECT [SettingName], [SettingValue] FROM dbo.WebSettings ws WHERE ws.[SettingName] like 'DefaultEmail%'")
				Try
					Using tr = SqlHelper.ExecuteReader(cmd, cn, Nothing)
						While tr.Read()
							Dim key = tr.GetString(tr.GetOrdinal("SettingName"))
							Dim value = tr.GetString(tr.GetOrdinal("SettingValue"))
							mDefaultEmailSettings.Add(key, value)
						End While
					End Using
				Catch ex As Exception
					mLastError += vbCrLf + "Exception while reading default email settings - " + ex.Message
					Dim error_message As String = ValteMex.Orion.Core.Strings.Resources.LIBCODE_VM0_1 + ex.Message
					BusinessLayerOrionEvent.WriteEvent(error_message, 1001)
				End Try
			End Using
		End Using
	End Sub
	
	
	Private mCalledForSQL As Boolean = False
	Private mDisposed As Boolean
	Private mNetObjectDataSets As New NetObjectDatasets
	Private mLastError As String
	Private mMatchEvaluator As MatchEvaluator
	Private mGuidMatchEvaluator As MatchEvaluator
	Private mMessageEvaluator As MatchEvaluator
	Private mMatchHTMLEvaluator As MatchEvaluator
	Private mMatchEncodeEvaluator As MatchEvaluator
	Private mObjectType As String
	Private mActiveObjectType As NetObjectType
	Private mActiveObjectPrefix As String
	
	Private mActiveObject As String
	Private mObjectName As String
	Private mAlertMessage As String
	Private mAlertID As Guid
	Private mAlertName As String
	Private mAlertTriggerTime As DateTime
	Private mAlertTriggerCount As Integer
	Private mAcknowledged As Boolean
	Private mAcknowledgedBy As String
	Private mAcknowledgedTime As DateTime
	Private mAcknowledgeURL As String
	Private mAcknowledgeURLText As String
	Private mMyDBConnection As SqlConnection
	
	Private mNodeID As Integer
	Private mNetObjID As String
	Private mNetObjID2 As String
	Private mNodeName As String
	Private mNetObjName As String
	Private mSNMPPollerGetType As String
	
	Private mUseHTMLFormat As Boolean
End Class
