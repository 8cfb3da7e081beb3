' Stands in for System.Data.OleDb.OleDbDataReader (not implemented in Mono): the rows of a SQLite query,
' read through Mono.Data.Sqlite, whose values take the .NET types of the columns' declared types.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbDataReader
        Inherits DbDataReader

        Private r As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            r = reader
        End Sub

        Default Public Overrides ReadOnly Property Item(ByVal i As Integer) As Object
            Get
                Return r(i)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return r(name)
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount() As Integer
            Get
                Return r.FieldCount
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows() As Boolean
            Get
                Return r.HasRows
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed() As Boolean
            Get
                Return r.IsClosed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected() As Integer
            Get
                Return r.RecordsAffected
            End Get
        End Property

        Public Overrides ReadOnly Property Depth() As Integer
            Get
                Return r.Depth
            End Get
        End Property

        Public Overrides Function Read() As Boolean
            Return r.Read()
        End Function

        Public Overrides Function NextResult() As Boolean
            Return r.NextResult()
        End Function

        Public Overrides Sub Close()
            r.Close()
        End Sub

        Public Overrides Function GetSchemaTable() As DataTable
            Return r.GetSchemaTable()
        End Function

        Public Overrides Function GetOrdinal(ByVal name As String) As Integer
            Return r.GetOrdinal(name)
        End Function

        Public Overrides Function GetValues(ByVal values() As Object) As Integer
            Return r.GetValues(values)
        End Function

        Public Overrides Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferoffset As Integer, ByVal length As Integer) As Long
            Return r.GetBytes(i, fieldOffset, buffer, bufferoffset, length)
        End Function

        Public Overrides Function GetChars(ByVal i As Integer, ByVal fieldoffset As Long, ByVal buffer() As Char, ByVal bufferoffset As Integer, ByVal length As Integer) As Long
            Return r.GetChars(i, fieldoffset, buffer, bufferoffset, length)
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return r.GetEnumerator()
        End Function

        Public Overrides Function GetBoolean(ByVal i As Integer) As Boolean
            Return r.GetBoolean(i)
        End Function
        Public Overrides Function GetByte(ByVal i As Integer) As Byte
            Return r.GetByte(i)
        End Function
        Public Overrides Function GetChar(ByVal i As Integer) As Char
            Return r.GetChar(i)
        End Function
        Public Overrides Function GetDateTime(ByVal i As Integer) As DateTime
            Return r.GetDateTime(i)
        End Function
        Public Overrides Function GetDecimal(ByVal i As Integer) As Decimal
            Return r.GetDecimal(i)
        End Function
        Public Overrides Function GetDouble(ByVal i As Integer) As Double
            Return r.GetDouble(i)
        End Function
        Public Overrides Function GetFieldType(ByVal i As Integer) As Type
            Return r.GetFieldType(i)
        End Function
        Public Overrides Function GetFloat(ByVal i As Integer) As Single
            Return r.GetFloat(i)
        End Function
        Public Overrides Function GetGuid(ByVal i As Integer) As Guid
            Return r.GetGuid(i)
        End Function
        Public Overrides Function GetInt16(ByVal i As Integer) As Short
            Return r.GetInt16(i)
        End Function
        Public Overrides Function GetInt32(ByVal i As Integer) As Integer
            Return r.GetInt32(i)
        End Function
        Public Overrides Function GetInt64(ByVal i As Integer) As Long
            Return r.GetInt64(i)
        End Function
        Public Overrides Function GetName(ByVal i As Integer) As String
            Return r.GetName(i)
        End Function
        Public Overrides Function GetString(ByVal i As Integer) As String
            Return r.GetString(i)
        End Function
        Public Overrides Function GetValue(ByVal i As Integer) As Object
            Return r.GetValue(i)
        End Function
        Public Overrides Function IsDBNull(ByVal i As Integer) As Boolean
            Return r.IsDBNull(i)
        End Function
        ''' <summary>
        ''' Gives the type name SQLite reports for the column, as its declaration spells it (such as
        ''' INTEGER or TEXT), unlike System.Data.OleDb's reader, which names the OLE DB type (such
        ''' as DBTYPE_I4 or DBTYPE_WVARCHAR).
        ''' </summary>
        Public Overrides Function GetDataTypeName(ByVal i As Integer) As String
            Return r.GetDataTypeName(i)
        End Function
    End Class

End Namespace
