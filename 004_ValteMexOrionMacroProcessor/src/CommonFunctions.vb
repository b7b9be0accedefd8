' Helper routines for the macro processor that build the version text and the install path from
' the running assembly and the machine registry. They also turn loosely written XML flags into
' Booleans, scale numbers into prefixed unit strings, and map a status code to its localized text.
' AppDotPath relies on ReadRegistry and falls back to the assembly's own folder; the data
' dictionary uses that path to find its schema files. No function here keeps state between calls.
Imports System
Imports System.Collections
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpServerUtility
Imports ValteMex.Orion.Core.Common.DataDictionaryDAL
Imports ValteMex.Orion.Core.Common.DataDictionary
Imports ValteMex.Orion.Core.Common.Standards
Imports ValteMex.Logging
Imports ValteMex.Orion.Core.Common

Friend Module CommonFunctions

#Region "Application Dot's that are settable by tests also"


    ''' <summary>
    ''' Passes the assembly's Major, Minor and Build numbers, in that order, to a resource format
    ''' string; the Revision part is not used.
    ''' </summary>
    Friend Function AppDotVersion() As String
        Dim Version As Version = My.Application.Info.Version
        Return String.Format(ValteMex.Orion.Core.Strings.Resources.MACROPARSERCODE_IBO_3, Version.Major, Version.Minor, Version.Build)
    End Function

    ''' <summary>
    ''' Reads InstallPath under the local machine key; if the key or value is absent, or the read
    ''' fails, the folder holding the running assembly is returned instead.
    ''' </summary>
    Friend Function AppDotPath() As String
        Return ReadRegistry(Microsoft.Win32.Registry.LocalMachine, "Software\ValteMex\Orion\Core", "InstallPath", My.Application.Info.DirectoryPath).ToString
    End Function

#End Region

#Region "Operating System Libraries"

    ''' <summary>
    ''' Generic registry reader
    ''' </summary>
    ''' <param name="ParentKey"></param>
    ''' <param name="SubKey"></param>
    ''' <param name="ValueName"></param>
    ''' <param name="DefaultValue"></param>
    ''' <returns></returns>
    <Obsolete("Don't use this routine any more. Use the common c# instead.")>
    Private Function ReadRegistry(ByVal ParentKey As Microsoft.Win32.RegistryKey, ByVal SubKey As String, ByVal ValueName As String, Optional ByVal DefaultValue As Object = Nothing) As Object
        ' A missing subkey, a missing value and any exception (for example denied access) all
        ' yield DefaultValue rather than an error.
        Try
            Using thisSubKey As Microsoft.Win32.RegistryKey = ParentKey.OpenSubKey(SubKey, False)
                If thisSubKey IsNot Nothing Then
                    Dim RegistryValue As Object = thisSubKey.GetValue(ValueName)
                    If RegistryValue IsNot Nothing Then
                        Return RegistryValue
                    Else
                        Return DefaultValue
                    End If
                Else
                    Return DefaultValue
                End If
            End Using
        Catch
            Return DefaultValue
        End Try
    End Function

    Friend Function XML2Boolean(ByVal Value As String) As Boolean

        If Value Is Nothing Then Return False

        ' Only the first non-blank character counts, ignoring case: " yes", "TRUE" and "1" give
        ' True, while "no", "0", an empty string or Nothing give False.
        If Value.Length > 0 AndAlso Char.IsWhiteSpace(Value.Chars(0)) Then Value = Value.TrimStart()

        If Value.Length > 0 Then
            Select Case Char.ToUpperInvariant(Value.Chars(0))
                Case "T"c, "Y"c, "1"c      ' True, Yes, one
                    Return True
            End Select
        End If
        Return False

    End Function

#Region "value2display"
    ''' <summary>
    ''' Converts a numeric value to a display string PREFIX = "Prefix character, may be blank", UNITS = "Units the values are measured in"
    ''' </summary>
    ''' <param name="Value">Measured value rounded to the nearest whole number</param>
    ''' <param name="Unit">Unit of measurement of value</param>
    ''' <returns>String representation of the measured value using the appropriate prefix</returns>
    ''' <remarks>
    ''' Bits = 1024, SI =1000
    ''' tera = 1000^4
    ''' giga = 1000^3
    ''' mega = 1000^2
    ''' kilo = 1000^1
    ''' </remarks>
    Friend Function Convert_To_MB(ByVal Value As Double, ByVal Unit As String, ByVal Precise As Boolean) As String
        Dim Result As String
        Dim Base As Integer
        If Precise Then
            Base = 1024
        Else
            Base = 1000
        End If
        Dim cmpBuffer As Double

        ' Thresholds test the magnitude against powers of 1000, but the divisor follows Base, so
        ' with Precise the shown number is divided by powers of 1024; the sign survives because
        ' Value itself is formatted.
        cmpBuffer = Math.Abs(Value)
        ' Need to check if it's peta
        If cmpBuffer >= 1000 ^ 5 Then
            Result = Format(Value / (Base ^ 5), "##0.0") & ValteMex.Orion.Core.Strings.Resources.MACROPARSERCODE_IBO_8 & Unit
        ElseIf cmpBuffer >= 1000 ^ 4 Then
            Result = Format(Value / (Base ^ 4), "##0.0") & ValteMex.Orion.Core.Strings.Resources.MACROPARSERCODE_IBO_7 & Unit
        ElseIf cmpBuffer >= 1000 ^ 3 Then
            Result = Format(Value / (Base ^ 3), "##0.0") & ValteMex.Orion.Core.Strings.Resources.MACROPARSERCODE_IBO_6 & Unit
        ElseIf cmpBuffer > 9000000 Then
            Result = Format(Value / (Base ^ 2), "##0") & ValteMex.Orion.Core.Strings.Resources.MACROPARSERCODE_IBO_5 & Unit
        ElseIf cmpBuffer >= 1000 ^ 2 Then
            Result = Format(Value / (Base ^ 2), "##0.00") & ValteMex.Orion.Core.Strings.Resources.MACROPARSERCODE_IBO_5 & Unit
        ElseIf cmpBuffer > 50000 Then
            Result = Format(Value / Base, "##0") & ValteMex.Orion.Core.Strings.Resources.MACROPARSERCODE_IBO_4 & Unit
        ElseIf cmpBuffer > 9600 Then
            Result = Format(Value / Base, "##0.0") & ValteMex.Orion.Core.Strings.Resources.MACROPARSERCODE_IBO_4 & Unit
        Else
            Result = Format(Value, "##0") & " " & Unit
        End If
        Return Result
    End Function

#End Region

#End Region

    Friend Function GetStatusDescription(ByVal StatusValue As String) As String

        Dim statusValueInt As Integer
        ' Any text that is not an integer, including Nothing or an empty string, is treated as
        ' status 0.
        If Not Integer.TryParse(StatusValue, statusValueInt) Then
            statusValueInt = 0
        End If

        Return OrionObjectStatusHelper.GetLocalizedStatusText(statusValueInt)
    End Function

End Module
