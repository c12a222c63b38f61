' Stand-in for the GenericParsing library: reads a delimited text file, record by record or
' whole into a DataTable. The parsing itself is done by Microsoft.VisualBasic.FileIO.TextFieldParser.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Microsoft.VisualBasic.FileIO

Namespace GenericParsing

    ''' <summary>How the fields of a record are laid out in the file.</summary>
    Public Enum FieldType
        Delimited
    End Enum

    ''' <summary>
    ''' Reads a delimited text file. Fields may be enclosed in double quotes. When FirstRowHasHeader
    ''' is set, the first record names the columns; otherwise the columns are named Column1, Column2...
    ''' </summary>
    Public Class GenericParserAdapter
        Implements IDisposable

        Private ReadOnly _Path As String
        Private _Parser As TextFieldParser
        Private _Header As String()
        Private _Fields As String()

        Public Sub New(path As String)
            _Path = path
        End Sub

        Public Property ColumnDelimiter As Char = ","c
        Public Property FirstRowHasHeader As Boolean
        Public Property TextFieldType As FieldType = FieldType.Delimited

        ''' <summary>Number of columns: the header's, or the current record's when it has more.</summary>
        Public ReadOnly Property ColumnCount As Integer
            Get
                Dim l_Count As Integer = If(_Header Is Nothing, 0, _Header.Length)
                If _Fields IsNot Nothing AndAlso _Fields.Length > l_Count Then l_Count = _Fields.Length
                Return l_Count
            End Get
        End Property

        ''' <summary>The header's name for the column, made unique among the columns before it.</summary>
        Public Function GetColumnName(index As Integer) As String
            Dim l_Names As New List(Of String)
            For I = 0 To index
                Dim l_Name As String = "Column" & (I + 1).ToString()
                If _Header IsNot Nothing AndAlso I < _Header.Length AndAlso _Header(I) <> "" Then l_Name = _Header(I)
                Dim l_Unique As String = l_Name
                Dim l_Suffix As Integer = 1
                Do While l_Names.Contains(l_Unique, StringComparer.OrdinalIgnoreCase)
                    l_Suffix += 1
                    l_Unique = l_Name & l_Suffix.ToString()
                Loop
                l_Names.Add(l_Unique)
            Next
            Return l_Names(index)
        End Function

        ''' <summary>Moves to the next data record; False at the end of the file.</summary>
        Public Function Read() As Boolean
            If _Parser Is Nothing Then
                _Parser = New TextFieldParser(_Path)
                _Parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                _Parser.SetDelimiters(ColumnDelimiter.ToString())
                _Parser.HasFieldsEnclosedInQuotes = True
                If FirstRowHasHeader AndAlso Not _Parser.EndOfData Then _Header = _Parser.ReadFields()
            End If
            If _Parser.EndOfData Then
                _Fields = Nothing
                Return False
            End If
            _Fields = _Parser.ReadFields()
            Return True
        End Function

        ''' <summary>Reads every remaining record into a table of string columns.</summary>
        Public Function GetDataTable() As DataTable
            Dim l_Table As New DataTable()
            Do While Read()
                Do While l_Table.Columns.Count < ColumnCount
                    l_Table.Columns.Add(GetColumnName(l_Table.Columns.Count), GetType(String))
                Loop
                l_Table.Rows.Add(_Fields)
            Loop
            ' A file with a header and no records still yields its columns.
            Do While l_Table.Columns.Count < ColumnCount
                l_Table.Columns.Add(GetColumnName(l_Table.Columns.Count), GetType(String))
            Loop
            Return l_Table
        End Function

        Public Sub Close()
            If _Parser IsNot Nothing Then
                _Parser.Close()
                _Parser = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

    End Class

End Namespace
