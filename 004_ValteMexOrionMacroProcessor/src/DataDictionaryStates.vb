' Bit flags recording whether a dictionary folder is set and loaded.
Option Strict On
Option Explicit On

''' <summary>
''' Values combine, so both states together equal 3.
''' </summary>
<System.Flags()> _
Public Enum DataDictionaryStates
    None = 0
    DictionaryFolderSet = 1
    DictionaryLoaded = 2
End Enum
