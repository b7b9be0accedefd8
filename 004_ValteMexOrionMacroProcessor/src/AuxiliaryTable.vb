' Holds a table name, ID field and name field taken from an XML node's attributes and exposes them
' read-only. The properties return Nothing until Load has run.
Option Strict On
Option Explicit On

Imports System.Xml

Friend NotInheritable Class AuxiliaryTable

    Private mTable As String
    Private mIDField As String
    Private mNameField As String

    Friend ReadOnly Property Table() As String
        Get
            Return mTable
        End Get
    End Property

    Friend ReadOnly Property IDField() As String
        Get
            Return mIDField
        End Get
    End Property

    Friend ReadOnly Property NameField() As String
        Get
            Return mNameField
        End Get
    End Property

    Friend Function Load(ByVal Node As XmlNode) As Boolean
        '   function returns false if needed pieces are missing
        Dim retval As Boolean
        Dim attr As XmlAttribute
        ' Attribute names match case-insensitively under the invariant culture and values are
        ' trimmed. When an attribute repeats, the last one wins, and unknown attributes are
        ' ignored.
        For Each attr In Node.Attributes
            If String.Compare(attr.Name, "TABLE", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                mTable = Trim(attr.Value)
            ElseIf String.Compare(attr.Name, "IDFIELD", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                mIDField = Trim(attr.Value)
            ElseIf String.Compare(attr.Name, "NAMEFIELD", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                mNameField = Trim(attr.Value)
            End If
        Next attr
        ' Only a non-empty ID field decides success, so TABLE and NAMEFIELD may be absent. Fields
        ' are not cleared between calls, so a later Load keeps earlier values.
        If mIDField IsNot Nothing AndAlso _
           mIDField.Length > 0 Then
            retval = True
        End If
        Return retval
    End Function

End Class
