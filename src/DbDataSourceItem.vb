Namespace Global.VelmeNex.StrataFrame.Data

    ''' <summary>
    ''' One data source reached through an ADO.NET provider. A derived class builds the
    ''' provider's objects and SQL; this class runs the commands and copies values that the
    ''' database returns back into rows.
    ''' </summary>
    Public MustInherit Class DbDataSourceItem

        Private ReadOnly _ConnectionString As String
        Private ReadOnly _Transactions As New Dictionary(Of String, System.Data.Common.DbTransaction)

        Protected Sub New(ByVal DataSourceKey As String, ByVal ConnectionString As String)
            _ConnectionString = ConnectionString
        End Sub

        Public ReadOnly Property ConnectionString As String
            Get
                Return _ConnectionString
            End Get
        End Property

        ''' <summary>
        ''' The item opens its own connections through its provider.
        ''' </summary>
        Public ReadOnly Property CanConnectDirectly As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Open transactions by key. A caller begins one on a connection from
        ''' CreateBlankDbConnection and puts it here under the key that its queries name.
        ''' </summary>
        Public ReadOnly Property Transactions As Dictionary(Of String, System.Data.Common.DbTransaction)
            Get
                Return _Transactions
            End Get
        End Property

        Public MustOverride Function CreateDbCommand(ByVal QueryInfo As QueryInformation) As System.Data.Common.DbCommand
        Public MustOverride Sub EndUpdateCommandCaching(ByVal UpdatingTable As System.Data.DataTable, ByVal Transactional As Boolean)
        Public MustOverride Function GetNativeDbType(ByVal Parameter As System.Data.Common.DbParameter) As Integer
        Public MustOverride Sub SetParameterNativeType(ByVal Parameter As System.Data.Common.DbParameter, ByVal NativeDbType As Integer)
        Public MustOverride Function CreateBlankDbCommand() As System.Data.Common.DbCommand
        Public MustOverride Function CreateBlankDbConnection() As System.Data.Common.DbConnection
        Public MustOverride Function CreateBlankDbDataAdapter() As System.Data.Common.DbDataAdapter
        Public MustOverride Function CreateBlankDbParameter() As System.Data.Common.DbParameter
        Public MustOverride Function GetDatabaseName() As String
        Protected MustOverride Function UpdateRow(ByVal QueryInfo As QueryInformation, ByVal RowToUpdate As System.Data.DataRow, ByVal ConcurrencyHandler As ConcurrencyExceptionHandler, ByVal RowErrorHandler As AddRowErrorHandler, ByVal RecreateCommand As Boolean) As Integer

        ''' <summary>
        ''' Saves one row with the command that matches its RowState and returns the number of
        ''' rows affected.
        ''' </summary>
        Public Function UpdateRow(ByVal QueryInfo As QueryInformation, ByVal RowToUpdate As System.Data.DataRow, ByVal ConcurrencyHandler As ConcurrencyExceptionHandler, ByVal RowErrorHandler As AddRowErrorHandler) As Integer
            Return UpdateRow(QueryInfo, RowToUpdate, ConcurrencyHandler, RowErrorHandler, False)
        End Function

        Protected Function InternalExecuteNonQuery(ByVal Command As System.Data.Common.DbCommand, ByVal IsTransactional As Boolean, ByVal TransactionKey As String) As Integer
            UseTransaction(Command, IsTransactional, TransactionKey)
            Return Command.ExecuteNonQuery()
        End Function

        Protected Function InternalExecuteReader(ByVal Command As System.Data.Common.DbCommand, ByVal IsTransactional As Boolean, ByVal TransactionKey As String) As System.Data.IDataReader
            UseTransaction(Command, IsTransactional, TransactionKey)
            Return Command.ExecuteReader()
        End Function

        Private Sub UseTransaction(ByVal Command As System.Data.Common.DbCommand, ByVal IsTransactional As Boolean, ByVal TransactionKey As String)
            If IsTransactional Then
                Command.Connection = _Transactions(TransactionKey).Connection
                Command.Transaction = _Transactions(TransactionKey)
            End If
        End Sub

        ''' <summary>
        ''' Writes a value that the database returned into the row; a null becomes DBNull.
        ''' </summary>
        Protected Sub UpdateFieldOnRow(ByVal Row As System.Data.DataRow, ByVal FieldName As String, ByVal Value As Object)
            Row(FieldName) = If(Value, DBNull.Value)
        End Sub

        ''' <summary>
        ''' The value that a stored procedure returned in the output parameter bound to a column.
        ''' </summary>
        Protected Function GetValueFromCommandParameter(ByVal Command As System.Data.Common.DbCommand, ByVal FieldName As String) As Object
            For Each p As System.Data.Common.DbParameter In Command.Parameters
                If p.Direction <> ParameterDirection.Input AndAlso p.SourceColumn = FieldName Then
                    Return p.Value
                End If
            Next
            Return Nothing
        End Function

    End Class

End Namespace
