Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Xml
Imports System.IO
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports ValteMex.Orion.Core.Common.DataDictionaryDAL
Imports ValteMex.Orion.Core.Common.DataDictionary
Imports ValteMex.Orion.Core.Common.Standards
Imports ValteMex.Orion.Core.Common

''' <summary>
''' One field definition, built from the attributes of a Field element.
''' </summary>
Friend NotInheritable Class DataDictionaryField

#Region "Private Variables"
    Private Const STR_SWA As String = "{LICENSE-KEY-PLACEHOLDER}"
    Private Shared DiscoveryServices As Engine = New Engine()

    'Holds the Table Name
    Private mTableName As String
    'Hold the Field Name
    Private mName As String

    'Key = TableName.FieldName
    'This is the Name of the Field prefixed by the table it is sourced from
    'It is used to quickly lookup the field in the dictionary
    Private mKey As String
    'Indicates the Importance of the field (lower the better)
    Private mPriority As Short
    'Indicates if the field should be hidden from the user
    Private mHidden As Boolean
    'Determines if you can edit the fields value (from where?)
    Private mEditable As Boolean
    'Range (No Index) = ALL, POSITIVE, NEGATIVE, ZEROANDABOVE
    Private mRange As ValidRange
    'May be 'Nothing', MAC Address, IP Address, Hex and ITIL Status
    Private mParser As String
    'What the field is selecting from, ie a Table, column or a Subselect.
    'It is a fully qualified ANSII SQL Statement (without the Select prefix)
    Private mSelection As String
    'The users name for the field
    Private mHeader As String
    'Alignment = Left, Right, Center, General
    Private mAlignment As AlignmentFormat
    'The format string, ie #,##0.00KB/s or YY-MM-dd HH:mm
    Private mFormatString As String
    'The Units = M, G, T
    Private mUnits As String
    'Specifies a way to make the field Hyperlink
    '{link}@{/link} will enclose the @ with an URL generated from Link
    '{link://servername/file.html?param=}{caption}{/Link}
    'But you can also reformat the value in the thml, so @ is really -3 bytes ago
    '{Link://servername/file.aspx?{desc}&Val={val#:mB}&Fmt=KB}{desc}{/link}
    Private mHyperLink As String
    Private mDescription As String

    'This is the Width of the field displayed in the GUI
    Private mWidth As Integer

#End Region

#Region "Constructor"

    Friend Sub New()
        ' The shared Engine is licensed once. The lock keeps concurrent constructors from
        ' assigning the license at the same time.
        If Not DiscoveryServices.Licensed Then
            SyncLock DiscoveryServices
                If Not DiscoveryServices.Licensed AndAlso Not DiscoveryServices.Licensed Then
                    DiscoveryServices.License = STR_SWA
                End If
            End SyncLock
        End If
    End Sub

#End Region

#Region "Property Reads/Writes"

    Friend ReadOnly Property Key() As String
        Get
            Return mKey
        End Get
    End Property

#End Region

#Region "Property Methods"

    Friend Property TableName() As String
        Get
            Return mTableName
        End Get
        Set(ByVal value As String)
            mTableName = value
            SetMyKey()
        End Set
    End Property

    Friend Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
            SetMyKey()
        End Set
    End Property

    ''' <summary>
    ''' Rebuilt from both setters, so the key is right whichever of TABLE or NAME comes first. For
    ''' example, Nodes and Status give "NODES.STATUS".
    ''' </summary>
    Private Sub SetMyKey()
        mKey = (mTableName & "." & mName).ToUpper(CultureInfo.InvariantCulture)
    End Sub

    Friend ReadOnly Property Priority() As Short
        Get
            Return mPriority
        End Get
    End Property

    Friend ReadOnly Property Hidden() As Boolean
        Get
            Return mHidden
        End Get
    End Property

    Friend ReadOnly Property Editable() As Boolean
        Get
            Return mEditable
        End Get
    End Property

    Friend ReadOnly Property Range() As ValidRange
        Get
            Return mRange
        End Get
    End Property

    Friend Property Parser() As String
        Get
            Return mParser
        End Get
        Set(ByVal value As String)
            mParser = value
        End Set
    End Property

    Friend ReadOnly Property Selection() As String
        Get
            Return mSelection
        End Get
    End Property

    Friend ReadOnly Property Header() As String
        Get
            Return mHeader
        End Get
    End Property

    Friend ReadOnly Property Alignment() As AlignmentFormat
        Get
            Return mAlignment
        End Get
    End Property

    Friend ReadOnly Property FormatString() As String
        Get
            Return mFormatString
        End Get
    End Property

    Friend ReadOnly Property Units() As String
        Get
            Return mUnits
        End Get
    End Property

    Friend ReadOnly Property HyperLink() As String
        Get
            Return mHyperLink
        End Get
    End Property

    Friend ReadOnly Property Description() As String
        Get
            Return mDescription
        End Get
    End Property

    Friend ReadOnly Property Width() As Integer
        Get
            Return mWidth
        End Get
    End Property

#End Region

#Region "Load Member Function"

    Friend Function Load(ByRef Node As XmlNode) As Boolean
        Dim attr As XmlAttribute
        ' Attribute names match without case. Unknown attributes are skipped.
        For Each attr In Node.Attributes
            Select Case attr.Name.ToUpper(CultureInfo.InvariantCulture)
                Case "TABLE"
                    TableName = attr.Value.Trim
                Case "NAME"
                    Name = attr.Value.Trim
                Case "PRIORITY"
                    ' Non-numeric text throws here. The exception reaches LoadDictionary's catch,
                    ' which stops the rest of that file.
                    mPriority = CType(attr.Value.Trim, Short)
                Case "HIDDEN"
                    mHidden = XML2Boolean(attr.Value.Trim)
                Case "EDITABLE"
                    mEditable = XML2Boolean(attr.Value.Trim)
                Case "VALIDRANGE"
                    Dim VR As String
                    VR = attr.Value.Trim.ToUpper(CultureInfo.InvariantCulture)
                    ' Unrecognised values leave mRange unchanged.
                    If VR = "ALL" Then
                        mRange = ValidRange.Range_All
                    ElseIf VR = "POSITIVE" Then
                        mRange = ValidRange.Range_Positive
                    ElseIf VR = "NEGATIVE" Then
                        mRange = ValidRange.Range_Negative
                    ElseIf VR = "ZEROANDABOVE" Then
                        mRange = ValidRange.Range_ZeroAndAbove
                    End If
                Case "PARSER"
                    mParser = attr.Value.Trim
                Case "SELECTION"
                    mSelection = attr.Value.Trim
                Case "HEADER"
                    mHeader = attr.Value.Trim
                Case "ALIGNMENT"
                    Dim Align As String
                    Align = attr.Value.Trim.ToUpper(CultureInfo.InvariantCulture)
                    ' Unrecognised values leave mAlignment unchanged.
                    If Align = "LEFT" Then
                        mAlignment = AlignmentFormat.Alignment_Left
                    ElseIf Align = "CENTER" Then
                        mAlignment = AlignmentFormat.Alignment_Center
                    ElseIf Align = "RIGHT" Then
                        mAlignment = AlignmentFormat.Alignment_Right
                    ElseIf Align = "GENERAL" Then
                        mAlignment = AlignmentFormat.Alignment_General
                    End If
                Case "FORMAT"
                    mFormatString = attr.Value.Trim
                Case "UNITS"
                    mUnits = attr.Value.Trim
                Case "HYPERLINK"
                    mHyperLink = attr.Value.Trim
                Case "DESCRIPTION"
                    mDescription = attr.Value.Trim
                Case "WIDTH"
                    ' Non-numeric text throws here, the same way as PRIORITY.
                    mWidth = CType(attr.Value.Trim, Integer)
            End Select
        Next

        ' Without a non-empty NAME the function returns False, and the field is not added to the
        ' dictionary.
        If mName IsNot Nothing AndAlso mName.Length > 0 Then
            Return True
        End If

    End Function

#End Region

#Region "Parse Member Function"

    ''' <summary>
    ''' Formats a value of this field for display. The parser (the field's, or ParserName for this call
    ''' only) turns the value into its text; without one, FORMAT or UNITS shape it.
    ''' For example, PARSER "MAC" gives "001A.2B3C.4D5E" and UNITS "bps" gives "100 Mbps".
    ''' </summary>
    Friend Function Parse(ByVal Value As Object, Optional ByVal ParserName As String = Nothing) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return String.Empty
        If ParserName Is Nothing Then ParserName = mParser

        Select Case If(ParserName, String.Empty).Replace(" ", String.Empty).ToUpper(CultureInfo.InvariantCulture)
            Case "MAC", "MACADDRESS"
                Return DottedMAC(Value.ToString())
            Case "IP", "IPADDRESS"
                Return Value.ToString().Trim()
            Case "HEX"
                Return Hex(Value)
            Case "STATUS", "ITILSTATUS"
                Return GetStatusDescription(Value.ToString())
            Case "INTERFACETYPE"
                Return DiscoveryServices.LookupInterfaceTypeName(CInt(Value))
            Case "INTERFACETYPEDESCRIPTION"
                Return DiscoveryServices.LookupInterfaceTypeDescription(CInt(Value))
            Case "VENDOR"
                Return Engine.LookupVendor(Value.ToString())
            Case "MACHINETYPE"
                Return Engine.LookupMachineType(Value.ToString())
        End Select

        If Not String.IsNullOrEmpty(mFormatString) AndAlso TypeOf Value Is IFormattable Then Return Format(Value, mFormatString)
        If Not String.IsNullOrEmpty(mUnits) AndAlso IsNumeric(Value) Then Return Convert_To_MB(CDbl(Value), mUnits, False)
        Return Value.ToString().Trim()
    End Function

#End Region

End Class
