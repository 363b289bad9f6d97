Namespace Global.VelmeNex.StrataFrame.Data

    ''' <summary>
    ''' One condition of a select. Fields names the column (several for InPairedList) and Values
    ''' holds the values to compare with.
    ''' </summary>
    Public Class WhereStatement
        Public Property Fields As String() = New String() {}
        Public Property Values As New List(Of Object)
        Public Property StatementType As WhereStatementTypeOptions
    End Class

    ''' <summary>
    ''' Describes one query on one table: what to build, and the column types and lengths that
    ''' its parameters take.
    ''' </summary>
    Public Class QueryInformation
        Public Property QueryType As QueryTypeOptions
        Public Property TableSchema As String
        Public Property TableName As String
        Public Property Fields As New List(Of String)
        Public Property PrimaryKeyFields As String() = New String() {}
        Public Property PrimaryKeyFieldIsAutoInc As Boolean
        Public Property RowVersionFields As New List(Of String)
        Public Property FieldDbTypes As New Dictionary(Of String, DbType)
        Public Property FieldLengths As New Dictionary(Of String, Integer)
        Public Property ConcurrencyType As ConcurrencyTypeOptions
        Public Property WhereStatements As New List(Of WhereStatement)
        Public Property OrderByFields As New List(Of String)
        Public Property IsDistinct As Boolean
        Public Property TopRowCount As Integer
        Public Property UseStoredProcedure As Boolean
        Public Property StoredProcedureName As String
        Public Property StoredProcedureParameterPrefix As String = ""
        Public Property IsTransactional As Boolean
        Public Property TransactionKey As String
    End Class

End Namespace
