' Declares the importer's nested types: a percentage progress callback, rows of string-valued
' named fields, a row container, and a file load-state enumeration.
Imports System.Data.SqlClient
Namespace DataImport
Partial Public Class DatabaseImporter

    Public Delegate Sub PercentImportEventHandler(ByVal Percent As Single)

    Public Structure Row
        Public RowNumber As Integer
        ''' <summary>
        ''' Being a Byte, the count can only hold 0 to 255.
        ''' </summary>
        Public FieldCount As Byte
        Public Fields() As Field
    End Structure

    Public Structure Field
        Public FieldName As String
        Public FieldValue As String
    End Structure


    Public Structure FieldSer
        Public RowCount As Byte
        Public Rows() As Row
    End Structure

    Public Enum FileDownloadStatus
        NotLoaded = 0
        PartiallyLoaded = 1
        Loaded = 2
        Skip = 3
        ReloadBlank = 4
        ReloadFiles = 5
    End Enum

End Class
End Namespace
