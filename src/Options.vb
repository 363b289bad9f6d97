Namespace Global.VelmeNex.StrataFrame.Data

    Public Enum QueryTypeOptions
        SelectQuery
        SelectTopQuery
        InsertQuery
        UpdateQuery
        DeleteQuery
    End Enum

    Public Enum ConcurrencyTypeOptions
        None
        OptimisticAllFields
        OptimisticRowVersion
        OptimisticTimeStamp
    End Enum

    Public Enum WhereStatementTypeOptions
        Equal
        GreaterThan
        GreaterThanOrEqual
        LessThan
        LessThanOrEqual
        [Like]
        Contains
        StartsWith
        EndsWith
        InList
        InPairedList
    End Enum

    Public Enum ConcurrencyExceptionHandlingOptions
        RetryUpdate
        SkipRow
        Cancel
    End Enum

    ''' <summary>
    ''' Decides what UpdateRow does with a row whose update or delete matched no row.
    ''' </summary>
    Public Delegate Function ConcurrencyExceptionHandler(ByVal Row As DataRow) As ConcurrencyExceptionHandlingOptions

    ''' <summary>
    ''' Receives the message of a row that UpdateRow did not save.
    ''' </summary>
    Public Delegate Sub AddRowErrorHandler(ByVal Row As DataRow, ByVal Message As String)

End Namespace
