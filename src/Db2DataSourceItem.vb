' Connects the command builders to the row-by-row save path: CreateDbCommand hands out the main
' command for one query, and UpdateRow writes one DataRow according to its RowState. The first row
' of a table in a save builds its commands, binds them to a connection (the transaction's, or a
' new one it opens) and caches them in the matching dictionary. Every row then runs on clones, so
' only parameter values differ per row. After an insert or update, server-set keys and version
' values are copied back to the row from procedure outputs or from the read-back SELECT.
' EndUpdateCommandCaching has to be called when a table's save ends, to dispose the cached
' commands and close connections opened outside a transaction.
Partial Public Class Db2DataSourceItem
    Inherits DbDataSourceItem


#Region " TableAdapterFactory Overrides "
#Region " Methods "
    ''' <summary>
    ''' Keeps the factory in _Factory, which every builder and Create* override calls, so it must
    ''' not be Nothing.
    ''' </summary>
    Public Sub New(ByVal DataSourceKey As String, ByVal ConnectionString As String, ByVal Factory As System.Data.Common.DbProviderFactory)
        MyBase.New(DataSourceKey, ConnectionString)
        _Factory = Factory
    End Sub


    ''' <summary>
    ''' Builds the commands for QueryInfo.QueryType and returns slot 0 only, so for text inserts and
    ''' updates the read-back SELECT is not handed out. QueryType must be one of the handled values,
    ''' as cmds stays Nothing otherwise.
    ''' </summary>
    Public Overrides Function CreateDbCommand(ByVal QueryInfo As QueryInformation) As System.Data.Common.DbCommand

        Dim cmds As System.Data.Common.DbCommand() = Nothing

        ' Stored procedures combined with OptimisticAllFields are rejected before anything is
        ' built.
        If (QueryInfo.UseStoredProcedure AndAlso _
                QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticAllFields) Then

            Throw New NotSupportedException("The concurrency type OptimisticAllFields is not supported when using stored procedures to an an Oracle data source.  " & _
                                            "The ODP.NET provider does not properly report the number of records affected and some concurrency issues are not detected.")
        End If

        Select Case QueryInfo.QueryType
            Case QueryTypeOptions.DeleteQuery
                cmds = BuildDeleteCommand(QueryInfo)

            Case QueryTypeOptions.InsertQuery
                cmds = BuildInsertCommand(QueryInfo)

            Case QueryTypeOptions.SelectQuery, QueryTypeOptions.SelectTopQuery
                cmds = BuildSelectCommand(QueryInfo)

            Case QueryTypeOptions.UpdateQuery
                cmds = BuildUpdateCommand(QueryInfo)

        End Select

        Return cmds(0)

    End Function

    ''' <summary>
    ''' Disposes the table's cached delete, insert and update commands and removes them, so the next
    ''' save builds fresh ones. Connections are closed and disposed only when Transactional is
    ''' False, because a transactional cache entry holds the transaction's own connection. The
    ''' delete and update entries expect slot 0 to be set; the insert entry tests each slot.
    ''' </summary>
    Public Overrides Sub EndUpdateCommandCaching(ByVal UpdatingTable As System.Data.DataTable, ByVal Transactional As Boolean)

        Dim Cmds As System.Data.Common.DbCommand()

        ' Delete Command
        If _CachedDeleteCommands.ContainsKey(UpdatingTable) Then
            Cmds = _CachedDeleteCommands(UpdatingTable)

            If (Not Transactional AndAlso Cmds(0).Connection IsNot Nothing) Then
                Cmds(0).Connection.Close()
                Cmds(0).Connection.Dispose()
            End If

            Cmds(0).Dispose()
            _CachedDeleteCommands.Remove(UpdatingTable)
        End If

        ' Insert Command
        If _CachedInsertCommands.ContainsKey(UpdatingTable) Then
            Cmds = _CachedInsertCommands(UpdatingTable)

            If Not IsNothing(Cmds(0)) Then
                If Not Transactional AndAlso Cmds(0).Connection IsNot Nothing Then
                    Cmds(0).Connection.Close()
                    Cmds(0).Connection.Dispose()
                End If
                Cmds(0).Dispose()

                ' Slot 1 shares slot 0's connection, so disposing the command alone is enough.
                If Not IsNothing(Cmds(1)) Then
                    Cmds(1).Dispose()
                End If
            Else
                If Not IsNothing(Cmds(1)) Then
                    If Not Transactional AndAlso Cmds(1).Connection IsNot Nothing Then
                        Cmds(1).Connection.Close()
                        Cmds(1).Connection.Dispose()
                    End If
                    Cmds(1).Dispose()
                End If
            End If

            _CachedInsertCommands.Remove(UpdatingTable)
        End If

        ' Update Command
        If _CachedUpdateCommands.ContainsKey(UpdatingTable) Then
            Cmds = _CachedUpdateCommands(UpdatingTable)

            If (Not Transactional AndAlso Cmds(0).Connection IsNot Nothing) Then
                Cmds(0).Connection.Close()
                Cmds(0).Connection.Dispose()
            End If

            Cmds(0).Dispose()
            If Not IsNothing(Cmds(1)) Then
                Cmds(1).Dispose()
            End If

            _CachedUpdateCommands.Remove(UpdatingTable)
        End If

    End Sub


    ''' <summary>
    ''' The body is empty, so it returns 0 for every parameter.
    ''' </summary>
    Public Overrides Function GetNativeDbType(ByVal Parameter As System.Data.Common.DbParameter) As Integer
    End Function

    ''' <summary>
    ''' Writes one row with the cached command for its RowState and returns the affected count. For
    ''' deletes and updates a count below 1 is taken as a concurrency conflict and passed to
    ''' ConcurrencyHandler; inserts return their count as is.
    ''' </summary>
    Protected Overrides Function UpdateRow(ByVal QueryInfo As QueryInformation, ByVal RowToUpdate As System.Data.DataRow, ByVal ConcurrencyHandler As ConcurrencyExceptionHandler, ByVal RowErrorHandler As AddRowErrorHandler, ByVal RecreateCommand As Boolean) As Integer

        Dim RowsAffected As Integer
        Dim Cmds As System.Data.Common.DbCommand() = Nothing
        Dim Conn As System.Data.Common.DbConnection = Nothing
        Dim Trans As System.Data.Common.DbTransaction = Nothing
        Dim Reader As System.Data.IDataReader = Nothing

        Dim p As System.Data.Common.DbParameter

        Select Case RowToUpdate.RowState
            Case DataRowState.Deleted
                ' The lock spans the cache check, the build and the clone, so two threads saving
                ' the same table cache only one command array; execution happens outside the lock
                ' on each thread's own clone.
                SyncLock _CachedDeleteCommands
                    If (Not _CachedDeleteCommands.ContainsKey(RowToUpdate.Table)) Then
                        Cmds = BuildDeleteCommand(QueryInfo)

                        ' When CanConnectDirectly is False, Conn and Trans stay Nothing and the
                        ' template is cached without a connection; the execute call still receives
                        ' the transaction flag and key.
                        If CanConnectDirectly Then
                            ' StrataFrame Database
                            ' Cache the Connection to the Database
                            If QueryInfo.IsTransactional Then
                                Conn = Transactions(QueryInfo.TransactionKey).Connection
                                Trans = Transactions(QueryInfo.TransactionKey)
                            Else
                                ' A connection opened here stays open for the life of the cache
                                ' entry and is closed by EndUpdateCommandCaching.
                                Conn = CreateBlankDbConnection()
                                Conn.Open()
                                Trans = Nothing
                            End If
                        End If
                        If (Not Cmds(0) Is Nothing) Then
                            Cmds(0).Connection = Conn
                            Cmds(0).Transaction = Trans
                        End If

                        _CachedDeleteCommands.Add(RowToUpdate.Table, Cmds)
                    Else
                        Cmds = _CachedDeleteCommands(RowToUpdate.Table)
                    End If

                    ' Array.Clone copies only the array, so slot 0 is then replaced with a
                    ' CloneCommand copy; row values go onto that copy, never onto the cached
                    ' template.
                    Cmds = DirectCast(Cmds.Clone(), System.Data.Common.DbCommand())
                    Cmds(0) = CloneCommand(Cmds(0))

                End SyncLock


                ' (Direction And Input) = Input holds for Input (1) and InputOutput (3) but not
                ' Output (2) or ReturnValue (6), so outputs such as ROWCOUNT stay unset. Deleted
                ' rows have no Current values, so every input here reads the Original version.
                For Each p In Cmds(0).Parameters
                    If (p.Direction And System.Data.ParameterDirection.Input) = System.Data.ParameterDirection.Input Then
                        p.Value = RowToUpdate(p.SourceColumn, DataRowVersion.Original)
                    End If
                Next

                If (QueryInfo.UseStoredProcedure) Then
                    InternalExecuteNonQuery(Cmds(0), QueryInfo.IsTransactional, QueryInfo.TransactionKey)
                    RowsAffected = CInt(Cmds(0).Parameters(QueryInfo.StoredProcedureParameterPrefix & "ROWCOUNT").Value)
                Else
                    RowsAffected = InternalExecuteNonQuery(Cmds(0), QueryInfo.IsTransactional, QueryInfo.TransactionKey)
                End If

                ' Check for concurrency based on this command
                If (RowsAffected < 1) Then
                    ' RetryUpdate runs UpdateRow again for the row; SkipRow reports "Row not
                    ' updated." through RowErrorHandler; SkipRow and Cancel both set the count to
                    ' 1. Any other answer leaves the count below 1.
                    Select Case ConcurrencyHandler.Invoke(RowToUpdate)
                        Case ConcurrencyExceptionHandlingOptions.RetryUpdate
                            RowsAffected = Me.UpdateRow(QueryInfo, RowToUpdate, ConcurrencyHandler, RowErrorHandler)

                        Case ConcurrencyExceptionHandlingOptions.SkipRow
                            RowsAffected = 1
                            RowErrorHandler.Invoke(RowToUpdate, "Row not updated.")

                        Case ConcurrencyExceptionHandlingOptions.Cancel
                            RowsAffected = 1

                    End Select
                End If

            Case DataRowState.Added
                SyncLock _CachedInsertCommands
                    If (Not _CachedInsertCommands.ContainsKey(RowToUpdate.Table)) Then
                        Cmds = BuildInsertCommand(QueryInfo)

                        If CanConnectDirectly Then
                            ' StrataFrame Database

                            ' Cache the Connection to the Database
                            If QueryInfo.IsTransactional Then
                                Conn = Transactions(QueryInfo.TransactionKey).Connection
                                Trans = Transactions(QueryInfo.TransactionKey)
                            Else
                                Conn = CreateBlankDbConnection()
                                Conn.Open()
                                Trans = Nothing
                            End If

                        End If
                        ' Both commands get one connection and transaction, so the read-back
                        ' SELECT runs in the insert's session, where IDENTITY_VAL_LOCAL() sees the
                        ' new identity.
                        If Not Cmds(0) Is Nothing Then
                            Cmds(0).Connection = Conn
                            Cmds(0).Transaction = Trans
                        End If
                        If Not Cmds(1) Is Nothing Then
                            Cmds(1).Connection = Conn
                            Cmds(1).Transaction = Trans
                        End If

                        _CachedInsertCommands.Add(RowToUpdate.Table, Cmds)
                    Else
                        Cmds = _CachedInsertCommands(RowToUpdate.Table)
                    End If

                    Cmds = DirectCast(Cmds.Clone(), System.Data.Common.DbCommand())
                    If Not (Cmds(0) Is Nothing) Then Cmds(0) = CloneCommand(Cmds(0))
                    If Not (Cmds(1) Is Nothing) Then Cmds(1) = CloneCommand(Cmds(1))

                End SyncLock

                If Not Cmds(0) Is Nothing Then
                    For Each p In Cmds(0).Parameters
                        If (p.Direction And System.Data.ParameterDirection.Input) = System.Data.ParameterDirection.Input Then
                            ' Insert parameters use the default Current version, the values being
                            ' inserted.
                            p.Value = RowToUpdate(p.SourceColumn, p.SourceVersion)
                        End If
                    Next
                End If

                If Not Cmds(1) Is Nothing Then
                    For Each p In Cmds(1).Parameters
                        If (p.Direction And System.Data.ParameterDirection.Input) = System.Data.ParameterDirection.Input Then
                            p.Value = RowToUpdate(p.SourceColumn, p.SourceVersion)
                        End If
                    Next
                End If

                ' After a positive ROWCOUNT the auto-increment key and each version column are
                ' taken from the output parameters of the same name.
                If (QueryInfo.UseStoredProcedure) Then
                    InternalExecuteNonQuery(Cmds(0), QueryInfo.IsTransactional, QueryInfo.TransactionKey)

                    RowsAffected = CInt(Cmds(0).Parameters(QueryInfo.StoredProcedureParameterPrefix & "ROWCOUNT").Value)
                    If RowsAffected > 0 Then
                        If QueryInfo.PrimaryKeyFieldIsAutoInc Then
                            UpdateFieldOnRow(RowToUpdate, _
                                   QueryInfo.PrimaryKeyFields(0), _
                                   GetValueFromCommandParameter(Cmds(0), QueryInfo.PrimaryKeyFields(0)))
                        End If

                        For Each s As String In QueryInfo.RowVersionFields
                            UpdateFieldOnRow(RowToUpdate, _
                                        s, GetValueFromCommandParameter(Cmds(0), s))
                        Next
                    End If
                Else
                    RowsAffected = InternalExecuteNonQuery(Cmds(0), QueryInfo.IsTransactional, QueryInfo.TransactionKey)

                    ' The read-back runs only after a row was inserted and under the same
                    ' conditions that make BuildInsertCommand_NonSP create slot 1, so Cmds(1) is
                    ' set whenever it is used here.
                    If RowsAffected > 0 AndAlso _
                            (QueryInfo.PrimaryKeyFieldIsAutoInc OrElse _
                             QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticRowVersion OrElse _
                             QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticTimeStamp) Then
                        Reader = InternalExecuteReader(Cmds(1), QueryInfo.IsTransactional, QueryInfo.TransactionKey)
                        Reader.Read()

                        If QueryInfo.PrimaryKeyFieldIsAutoInc Then
                            UpdateFieldOnRow(RowToUpdate, QueryInfo.PrimaryKeyFields(0), Reader(QueryInfo.PrimaryKeyFields(0)))
                        End If

                        For Each newVersionColumn In QueryInfo.RowVersionFields
                            UpdateFieldOnRow(RowToUpdate, newVersionColumn, Reader(newVersionColumn))
                        Next
                        Reader.Close()

                    End If
                End If


            Case DataRowState.Modified
                SyncLock _CachedUpdateCommands
                    If (Not _CachedUpdateCommands.ContainsKey(RowToUpdate.Table)) Then
                        Cmds = BuildUpdateCommand(QueryInfo)

                        If CanConnectDirectly Then
                            If QueryInfo.IsTransactional Then
                                Cmds(0).Connection = Transactions(QueryInfo.TransactionKey).Connection
                                Cmds(0).Transaction = Transactions(QueryInfo.TransactionKey)
                            Else
                                Cmds(0).Connection = CreateBlankDbConnection()
                                Cmds(0).Connection.Open()
                            End If
                        End If

                        ' The read-back shares slot 0's connection and transaction, so it sees the
                        ' update just made even before commit.
                        If Not Cmds(1) Is Nothing Then
                            Cmds(1).Connection = Cmds(0).Connection
                            Cmds(1).Transaction = Cmds(0).Transaction
                        End If

                        _CachedUpdateCommands.Add(RowToUpdate.Table, Cmds)
                    Else
                        Cmds = _CachedUpdateCommands(RowToUpdate.Table)
                    End If

                    Cmds = DirectCast(Cmds.Clone(), System.Data.Common.DbCommand())
                    Cmds(0) = CloneCommand(Cmds(0))
                    If Not IsNothing(Cmds(1)) Then
                        Cmds(1) = CloneCommand(Cmds(1))
                    End If

                End SyncLock

                For Each p In Cmds(0).Parameters
                    If (p.Direction And System.Data.ParameterDirection.Input) = System.Data.ParameterDirection.Input Then
                        ' Each parameter reads the version it was built with: Current for SET
                        ' values, version checks and the read-back key; Original for the WHERE
                        ' keys, the all-fields checks and the procedure's _ORG values.
                        p.Value = RowToUpdate(p.SourceColumn, p.SourceVersion)
                    End If
                Next

                If Not Cmds(1) Is Nothing Then
                    For Each p In Cmds(1).Parameters
                        If (p.Direction And System.Data.ParameterDirection.Input) = System.Data.ParameterDirection.Input Then
                            p.Value = RowToUpdate(p.SourceColumn, p.SourceVersion)
                        End If
                    Next
                End If

                If (QueryInfo.UseStoredProcedure) Then
                    InternalExecuteNonQuery(Cmds(0), QueryInfo.IsTransactional, QueryInfo.TransactionKey)
                    RowsAffected = CInt(Cmds(0).Parameters(QueryInfo.StoredProcedureParameterPrefix & "ROWCOUNT").Value)

                    If RowsAffected > 0 Then
                        For Each s As String In QueryInfo.RowVersionFields
                            UpdateFieldOnRow(RowToUpdate, _
                                        s, GetValueFromCommandParameter(Cmds(0), s))
                        Next
                    End If
                Else
                    RowsAffected = InternalExecuteNonQuery(Cmds(0), QueryInfo.IsTransactional, QueryInfo.TransactionKey)

                    ' If the SELECT finds no row, the row keeps its old version values.
                    If RowsAffected > 0 AndAlso Not Cmds(1) Is Nothing Then
                        Reader = InternalExecuteReader(Cmds(1), QueryInfo.IsTransactional, QueryInfo.TransactionKey)

                        If Reader.Read() Then
                            For Each newVersionColumn In QueryInfo.RowVersionFields
                                UpdateFieldOnRow(RowToUpdate, newVersionColumn, Reader(newVersionColumn))
                            Next
                        End If

                        Reader.Close()
                    End If

                End If
                ' Check for concurrency based on this command
                If (RowsAffected < 1) Then
                    ' Conflict handling matches the delete path above.
                    Select Case ConcurrencyHandler.Invoke(RowToUpdate)
                        Case ConcurrencyExceptionHandlingOptions.RetryUpdate
                            RowsAffected = Me.UpdateRow(QueryInfo, RowToUpdate, ConcurrencyHandler, RowErrorHandler)

                        Case ConcurrencyExceptionHandlingOptions.SkipRow
                            RowsAffected = 1
                            RowErrorHandler.Invoke(RowToUpdate, "Row not updated.")

                        Case ConcurrencyExceptionHandlingOptions.Cancel
                            RowsAffected = 1

                    End Select
                End If

        End Select

        ' Dispose of the command objects.
        If Not Cmds(0) Is Nothing Then Cmds(0).Dispose()
        ' Only the per-row clones are disposed; the cached templates and any connection opened for
        ' them stay until EndUpdateCommandCaching.
        If Not Cmds(1) Is Nothing Then Cmds(1).Dispose()

        Return RowsAffected

    End Function


#End Region
#End Region


End Class
