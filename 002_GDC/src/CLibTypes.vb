Imports System.Xml.Serialization
Imports Microsoft.Win32

Friend Class CLibTypes
#Region "Constants"
    ''' <summary>
    ''' This name is the name of the dictionary file, needed 
    ''' for the translation.
    ''' </summary>
    Friend Const DATA_MODEL_DICTIONARY_FILE_NAME As String = "DTMDataModel"
    ''' <summary>
    ''' Dictionary that CheckGDCDateRange and CheckRange load to localize their error messages.
    ''' </summary>
    Friend Const GDC_LIB_DICTIONARY_FILE_NAME As String = "GDCLibDictionary"
#End Region
End Class
