' Builds the provider commands that read and write a single table in an SQL dialect with
' double-quoted "schema"."table" names, positional ? markers, FETCH FIRST n ROWS ONLY and
' IDENTITY_VAL_LOCAL(). The delete, insert and update entry points each pick a text-SQL builder or
' a stored-procedure builder from QueryInfo.UseStoredProcedure. Each returns a command array whose
' slot 0 is the statement and whose slot 1 is an optional SELECT that reads back server-set keys
' or versions. Every command and parameter is made by _Factory through the Create* overrides, so
' _Factory must be set before any builder runs. CreateDbParameter and GetCastVariable turn
' QueryInfo's per-field type and length maps into parameter types, sizes and SQL casts.
Imports System.Text

Partial Public Class Db2DataSourceItem
    Inherits DbDataSourceItem

    ''' <summary>
    ''' Per-table command arrays for updates, deletes and inserts, filled the first time UpdateRow
    ''' meets a table and holding the connection opened for them; EndUpdateCommandCaching disposes
    ''' and removes an entry. Each dictionary is also the SyncLock object that guards its own
    ''' entries.
    ''' </summary>
    Private _CachedUpdateCommands As New Dictionary(Of System.Data.DataTable, System.Data.Common.DbCommand())
    Private _CachedDeleteCommands As New Dictionary(Of System.Data.DataTable, System.Data.Common.DbCommand())
    Private _CachedInsertCommands As New Dictionary(Of System.Data.DataTable, System.Data.Common.DbCommand())
    ''' <summary>
    ''' Set only by the constructor; every command, connection, adapter, parameter and
    ''' connection-string builder made in this class comes from it.
    ''' </summary>
    Private _Factory As System.Data.Common.DbProviderFactory

    ''' <summary>
    ''' Both delete builders return {command, Nothing}; the empty second slot keeps the two-slot
    ''' shape that UpdateRow and EndUpdateCommandCaching index into.
    ''' </summary>
    Private Function BuildDeleteCommand(ByVal QueryInfo As QueryInformation) As System.Data.Common.DbCommand()

        If QueryInfo.UseStoredProcedure Then
            Return BuildDeleteCommand_SP(QueryInfo)
        Else
            Return BuildDeleteCommand_NonSP(QueryInfo)
        End If

    End Function

    ''' <summary>
    ''' Emits DELETE FROM "S"."T" WHERE "K1" = ? AND "K2" = ? plus any concurrency terms. The P0,
    ''' P1, ... names only label the markers; the ? markers are matched to parameters by order, so
    ''' each piece of SQL text and its parameters must be appended together, as every loop here
    ''' does.
    ''' </summary>
    Private Function BuildDeleteCommand_NonSP(ByVal QueryInfo As QueryInformation) As System.Data.Common.DbCommand()

        Dim MySql As New StringBuilder(1024)
        Dim MyCommand As System.Data.Common.DbCommand = _Factory.CreateCommand()
        Dim p As System.Data.Common.DbParameter
        Dim CurrentParam As Integer = 0

        ' Names are spliced into the text inside double quotes, so they must match the stored
        ' names exactly, including case.
        MySql.Append("DELETE FROM """)
        MySql.Append(QueryInfo.TableSchema)
        MySql.Append(""".""")
        MySql.Append(QueryInfo.TableName)
        MySql.Append(""" WHERE ")

        ' Needs at least one key field: the trim after this loop removes the last " AND " and
        ' assumes one was written.
        For Each field In QueryInfo.PrimaryKeyFields
            MySql.Append("""")
            MySql.Append(field)
            MySql.Append(""" = ? AND ")

            p = CreateDbParameter(QueryInfo, field)
            p.ParameterName = "P" & CurrentParam.ToString()
            CurrentParam += 1
            p.SourceColumn = field
            p.Direction = ParameterDirection.Input
            MyCommand.Parameters.Add(p)
        Next


        ' Trim the extra "AND "
        MySql.Length -= 5

        ' If we are using concurrency based on all of the fields we need to add sections to the where clause.
        If QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticRowVersion OrElse _
                QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticTimeStamp Then
            ' Each version column adds (("V" = ?) OR (CAST(? AS INTEGER) IS NULL)), with TIMESTAMP
            ' instead for OptimisticTimeStamp, and so takes two parameters bound to the same
            ' column: the first is compared with the stored value, the second turns the check off
            ' when the row's own version is null. The CAST gives the bare marker a type for the IS
            ' NULL test. UpdateRow fills delete parameters from the Original row values whatever
            ' their SourceVersion.
            For Each s In QueryInfo.RowVersionFields
                MySql.Append(" AND ((""")
                MySql.Append(s)
                MySql.Append(""" = ?) OR (CAST(? AS " & If(QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticTimeStamp, "TIMESTAMP", "INTEGER") & ") IS NULL))")

                p = CreateDbParameter(QueryInfo, s)
                p.ParameterName = "P" & CurrentParam.ToString()
                CurrentParam += 1
                p.SourceColumn = s
                p.Direction = ParameterDirection.Input
                MyCommand.Parameters.Add(p)

                p = CreateDbParameter(QueryInfo, s)
                p.ParameterName = "P" & CurrentParam.ToString()
                CurrentParam += 1
                p.SourceColumn = s
                p.Direction = ParameterDirection.Input
                MyCommand.Parameters.Add(p)
            Next
        ElseIf QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticAllFields Then
            For Each s In QueryInfo.Fields

                ' Binary columns and columns longer than 32000 are left out of the all-fields
                ' check, so only the remaining columns must match. Each kept column F of type t
                ' adds ((CAST("F" AS t) = CAST(? AS t)) OR ((CAST(? AS t) IS NULL) AND ("F" IS
                ' NULL))), so two nulls also count as equal; both markers read the Original value.
                ' Example for an Int32 column Qty: ((CAST("Qty" AS INTEGER) = CAST(? AS INTEGER))
                ' OR ((CAST(? AS INTEGER) IS NULL) AND ("Qty" IS NULL))).
                If QueryInfo.FieldDbTypes(s) <> DbType.Binary AndAlso _
                        QueryInfo.FieldLengths(s) <= 32000 Then
                    MySql.Append(" AND ((")
                    MySql.Append(GetCastVariable("""" & s & """", QueryInfo, s))
                    MySql.Append(" = ")
                    MySql.Append(GetCastVariable("?", QueryInfo, s))
                    MySql.Append(") OR ((")
                    MySql.Append(GetCastVariable("?", QueryInfo, s))
                    MySql.Append(" IS NULL) AND (""")
                    MySql.Append(s)
                    MySql.Append(""" IS NULL)))")

                    p = CreateDbParameter(QueryInfo, s)
                    p.ParameterName = "P" & CurrentParam.ToString()
                    CurrentParam += 1
                    p.SourceColumn = s
                    p.SourceVersion = DataRowVersion.Original
                    p.Direction = ParameterDirection.Input
                    MyCommand.Parameters.Add(p)

                    p = CreateDbParameter(QueryInfo, s)
                    p.ParameterName = "P" & CurrentParam.ToString()
                    CurrentParam += 1
                    p.SourceColumn = s
                    p.SourceVersion = DataRowVersion.Original
                    p.Direction = ParameterDirection.Input
                    MyCommand.Parameters.Add(p)
                End If
            Next
        End If

        MyCommand.CommandText = MySql.ToString()
        MyCommand.CommandType = CommandType.Text

        Return New System.Data.Common.DbCommand() {MyCommand, Nothing}

    End Function

    ''' <summary>
    ''' Calls QueryInfo.StoredProcedureName with parameters named prefix plus column. The first
    ''' parameter, prefix + "ROWCOUNT", is an Int32 output; UpdateRow reads the affected-row count
    ''' from it for every procedure call instead of using the non-query return value, so each
    ''' procedure has to set it.
    ''' </summary>
    Private Function BuildDeleteCommand_SP(ByVal QueryInfo As QueryInformation) As System.Data.Common.DbCommand()

        Dim MyCommand As System.Data.Common.DbCommand = CreateBlankDbCommand()
        Dim p As System.Data.Common.DbParameter

        MyCommand.CommandText = QueryInfo.StoredProcedureName
        MyCommand.CommandType = CommandType.StoredProcedure

        p = CreateBlankDbParameter()
        p.ParameterName = QueryInfo.StoredProcedureParameterPrefix & "ROWCOUNT"
        p.DbType = DbType.Int32
        p.Direction = ParameterDirection.Output
        MyCommand.Parameters.Add(p)

        For Each field In QueryInfo.PrimaryKeyFields
            p = CreateDbParameter(QueryInfo, field)
            p.ParameterName = QueryInfo.StoredProcedureParameterPrefix & field
            p.SourceColumn = field
            p.Direction = ParameterDirection.Input
            MyCommand.Parameters.Add(p)
        Next

        ' If we are using concurrency based on all of the fields we need to add sections to the where clause.
        If QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticRowVersion OrElse _
                QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticTimeStamp Then
            ' One input per version column here, where the text form needs two markers per column.
            For Each s In QueryInfo.RowVersionFields
                p = CreateDbParameter(QueryInfo, s)
                p.ParameterName = QueryInfo.StoredProcedureParameterPrefix & s
                p.SourceColumn = s
                p.Direction = ParameterDirection.Input
                MyCommand.Parameters.Add(p)
            Next
        ElseIf QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticAllFields Then
            ' Original values are passed under prefix + column + "_ORG", so the procedure receives
            ' the values the row was loaded with.
            For Each s In QueryInfo.Fields
                p = CreateDbParameter(QueryInfo, s)
                p.ParameterName = QueryInfo.StoredProcedureParameterPrefix & s & "_ORG"
                p.SourceColumn = s
                p.SourceVersion = DataRowVersion.Original
                p.Direction = ParameterDirection.Input
                MyCommand.Parameters.Add(p)
            Next
        End If

        Return New System.Data.Common.DbCommand() {MyCommand, Nothing}

    End Function

    ''' <summary>
    ''' The text builder returns {INSERT, read-back SELECT or Nothing}; the procedure builder
    ''' returns {call, Nothing}, since its output parameters carry the generated values instead.
    ''' </summary>
    Private Function BuildInsertCommand(ByVal QueryInfo As QueryInformation) As System.Data.Common.DbCommand()

        If QueryInfo.UseStoredProcedure Then
            Return BuildInsertCommand_SP(QueryInfo)
        Else
            Return BuildInsertCommand_NonSP(QueryInfo)
        End If

    End Function

    ''' <summary>
    ''' Column order is key fields (only when the key is not auto-increment, as the server assigns
    ''' it otherwise), then Fields, then version fields under OptimisticRowVersion; the VALUES loops
    ''' repeat that order so each ? lines up with its column. Example with key ID not
    ''' auto-increment, Fields {A} and version V: INSERT INTO "S"."T" ("ID", "A", "V") VALUES (?, ?,
    ''' ?) with P0 to P2 bound to ID, A and V.
    ''' </summary>
    Private Function BuildInsertCommand_NonSP(ByVal QueryInfo As QueryInformation) As System.Data.Common.DbCommand()

        ' StrataFrame Database
        Dim MyCommand As System.Data.Common.DbCommand = CreateBlankDbCommand()
        Dim SelectCommand As System.Data.Common.DbCommand = Nothing
        Dim ParamCount As Integer = 0
        Dim p As System.Data.Common.DbParameter

        Dim MySql As New System.Text.StringBuilder(1024)

        MySql.Append("INSERT INTO """)
        MySql.Append(QueryInfo.TableSchema)
        MySql.Append(""".""")
        MySql.Append(QueryInfo.TableName)
        MySql.Append(""" (")

        ' Check to see if we are inserting the PK.
        If Not QueryInfo.PrimaryKeyFieldIsAutoInc Then
            For Each r In QueryInfo.PrimaryKeyFields
                MySql.Append("""")
                MySql.Append(r)
                MySql.Append(""", ")
            Next
        End If
        For Each r In QueryInfo.Fields
            MySql.Append("""")
            MySql.Append(r)
            MySql.Append(""", ")
        Next
        If (QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticRowVersion) Then
            For Each s As String In QueryInfo.RowVersionFields
                MySql.Append("""")
                MySql.Append(s)
                MySql.Append(""", ")
            Next
        End If

        ' Drops the trailing ", " of the column list, which requires at least one column to have
        ' been written.
        MySql.Length -= 2
        MySql.Append(") VALUES (")

        ' Check to see if we are inserting the PK.
        If Not QueryInfo.PrimaryKeyFieldIsAutoInc Then
            For Each r In QueryInfo.PrimaryKeyFields
                MySql.Append("?, ")
                p = CreateDbParameter(QueryInfo, r)
                p.ParameterName = "P" & ParamCount.ToString()
                ParamCount += 1
                p.SourceColumn = r
                p.Direction = ParameterDirection.Input
                MyCommand.Parameters.Add(p)
            Next
        End If

        For Each r In QueryInfo.Fields
            MySql.Append("?, ")
            p = CreateDbParameter(QueryInfo, r)
            p.ParameterName = "P" & ParamCount.ToString()
            ParamCount += 1
            p.SourceColumn = r
            p.Direction = ParameterDirection.Input
            MyCommand.Parameters.Add(p)
        Next
        If (QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticRowVersion) Then
            For Each s As String In QueryInfo.RowVersionFields
                MySql.Append("?, ")
                p = CreateDbParameter(QueryInfo, s)
                p.ParameterName = "P" & ParamCount.ToString()
                ParamCount += 1
                p.SourceColumn = s
                p.Direction = ParameterDirection.Input
                MyCommand.Parameters.Add(p)
            Next
        End If

        ' Same trim for the marker list, whose entries match the column list one for one.
        MySql.Length -= 2
        MySql.AppendLine(")")

        MyCommand.CommandText = MySql.ToString()
        MyCommand.CommandType = CommandType.Text

        ' Setup Row Version Command if Necessary
        If QueryInfo.PrimaryKeyFieldIsAutoInc OrElse QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticRowVersion OrElse _
                QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticTimeStamp Then
            ' The read-back SELECT fetches what the server produced: the identity of an
            ' auto-increment key and the first version column. Under OptimisticTimeStamp the
            ' INSERT leaves the version column out, so its value arrives only through this SELECT.
            ' With an auto-increment key the row is found by IDENTITY_VAL_LOCAL(), the identity
            ' last generated in the session, so this must run on the insert's connection right
            ' after it; UpdateRow gives both commands one connection and transaction. Only index 0
            ' of PrimaryKeyFields and RowVersionFields is used.
            SelectCommand = CreateBlankDbCommand()

            ' A new builder starts the SELECT text; the INSERT text is already stored on
            ' MyCommand.
            MySql = New System.Text.StringBuilder(256)

            MySql.Append("SELECT ")

            If QueryInfo.PrimaryKeyFieldIsAutoInc Then
                MySql.Append("""")
                MySql.Append(QueryInfo.PrimaryKeyFields(0))
                MySql.Append(""", ")
            End If

            If QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticRowVersion OrElse _
                    QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticTimeStamp Then
                MySql.Append("""")
                MySql.Append(QueryInfo.RowVersionFields(0))
                MySql.Append(""", ")
            End If

            MySql.Length -= 2

            MySql.Append(" FROM """)
            MySql.Append(QueryInfo.TableSchema)
            MySql.Append(""".""")
            MySql.Append(QueryInfo.TableName)
            MySql.Append(""" WHERE """)
            MySql.Append(QueryInfo.PrimaryKeyFields(0))
            MySql.Append(""" = ")
            If QueryInfo.PrimaryKeyFieldIsAutoInc Then
                MySql.Append("IDENTITY_VAL_LOCAL()")
            Else
                MySql.Append("?")
                p = CreateDbParameter(QueryInfo, QueryInfo.PrimaryKeyFields(0))
                ' ParamCount carries on from the insert, so the names do not restart at P0.
                ' Binding is by position in any case.
                p.ParameterName = "P" & ParamCount.ToString()
                ParamCount += 1
                p.SourceColumn = QueryInfo.PrimaryKeyFields(0)
                p.Direction = ParameterDirection.Input
                SelectCommand.Parameters.Add(p)
            End If

            SelectCommand.CommandText = MySql.ToString()
            SelectCommand.CommandType = CommandType.Text

        End If

        Return New System.Data.Common.DbCommand() {MyCommand, SelectCommand}

    End Function

    ''' <summary>
    ''' Parameter order is ROWCOUNT output, Fields, keys, then version columns. Auto-increment keys
    ''' are Output so the procedure can hand back the new identity; the others are Input. Every
    ''' version column is Output whatever the concurrency type, and UpdateRow copies these outputs
    ''' onto the row after a positive ROWCOUNT.
    ''' </summary>
    Private Function BuildInsertCommand_SP(ByVal QueryInfo As QueryInformation) As System.Data.Common.DbCommand()

        ' StrataFrame Database
        Dim MyCommand As System.Data.Common.DbCommand = CreateBlankDbCommand()
        Dim p As System.Data.Common.DbParameter

        MyCommand.CommandType = CommandType.StoredProcedure
        MyCommand.CommandText = QueryInfo.StoredProcedureName

        p = CreateBlankDbParameter()
        p.ParameterName = QueryInfo.StoredProcedureParameterPrefix & "ROWCOUNT"
        p.DbType = DbType.Int32
        p.Direction = ParameterDirection.Output
        MyCommand.Parameters.Add(p)

        For Each prop In QueryInfo.Fields

            ' A key that is not auto-increment is skipped here because the key loop below adds it,
            ' keeping each such name once in the parameter list.
            If Not QueryInfo.PrimaryKeyFieldIsAutoInc AndAlso _
                    Array.IndexOf(QueryInfo.PrimaryKeyFields, prop) <> -1 Then
                ' Do Nothing.  We have a PK that is not an AutoInc
            Else
                p = CreateDbParameter(QueryInfo, prop)
                p.ParameterName = QueryInfo.StoredProcedureParameterPrefix & prop
                p.SourceColumn = prop
                p.Direction = ParameterDirection.Input

                MyCommand.Parameters.Add(p)
            End If
        Next

        For Each prop In QueryInfo.PrimaryKeyFields
            p = CreateDbParameter(QueryInfo, prop)
            p.ParameterName = QueryInfo.StoredProcedureParameterPrefix & prop
            p.SourceColumn = prop

            If QueryInfo.PrimaryKeyFieldIsAutoInc Then
                p.Direction = ParameterDirection.Output
            Else
                p.Direction = ParameterDirection.Input
            End If

            MyCommand.Parameters.Add(p)
        Next

        For Each prop In QueryInfo.RowVersionFields
            p = CreateDbParameter(QueryInfo, prop)
            p.ParameterName = QueryInfo.StoredProcedureParameterPrefix & prop
            p.SourceColumn = prop
            p.Direction = ParameterDirection.Output

            MyCommand.Parameters.Add(p)
        Next

        Return New System.Data.Common.DbCommand() {MyCommand, Nothing}

    End Function

    ''' <summary>
    ''' Builds a SELECT from QueryInfo. Example with fields A and B, an Equal condition on ID,
    ''' ordering by A and a top count of 10: SELECT "A", "B" FROM "S"."T" WHERE "ID" = ? ORDER BY
    ''' "A" FETCH FIRST 10 ROWS ONLY.
    ''' </summary>
    Private Function BuildSelectCommand(ByVal QueryInfo As QueryInformation) As System.Data.Common.DbCommand()

        ' StrataFrame Database
        Dim myCommand As System.Data.Common.DbCommand = CreateBlankDbCommand()
        Dim p As System.Data.Common.DbParameter

        Dim prop As String
        Dim mySql As New System.Text.StringBuilder(1024)

        '  Reset the param count
        Dim paramCount As Integer = 0
        Dim currentValue As Integer = 0

        mySql.Append("SELECT ")

        If QueryInfo.IsDistinct Then
            mySql.Append("DISTINCT ")
        End If

        If QueryInfo.Fields.Count > 0 Then
            For Each prop In QueryInfo.Fields
                mySql.Append("""")
                mySql.Append(prop)
                mySql.Append(""", ")
            Next

            mySql.Length -= 2
        Else
            mySql.Append("*")
        End If

        mySql.Append(" FROM """)
        mySql.Append(QueryInfo.TableSchema)
        mySql.Append(""".""")
        mySql.Append(QueryInfo.TableName)
        mySql.Append(""" ")

        ' Build the Where Clause
        If QueryInfo.WhereStatements.Count > 0 Then
            mySql.Append("WHERE ")
        End If

        ' Parameters are added in the same order as the markers of each clause, which is what ties
        ' every value to its ?.
        For Each where As WhereStatement In QueryInfo.WhereStatements
            ' InPairedList reads Values as consecutive groups with one value per field, giving
            ' ((F1 = ? AND F2 = ?) OR ...) with one bracket per group. The group count is
            ' Values.Count / Fields.Length, a floating division rounded by CInt. Example: Fields
            ' {A, B} and Values {1, 2, 3, 4} give (("A" = ? AND "B" = ?) OR ("A" = ? AND "B" = ?))
            ' bound to 1, 2, 3, 4 in order.
            If where.StatementType = WhereStatementTypeOptions.InPairedList Then
                mySql.Append("(")
                For groupIndex As Integer = 0 To (CInt(where.Values.Count / where.Fields.Length) - 1)
                    mySql.Append("(")
                    For fieldIndex As Integer = 0 To (where.Fields.Length - 1)

                        If fieldIndex > 0 Then
                            mySql.Append(" AND ")
                        End If

                        prop = where.Fields(fieldIndex)
                        mySql.Append("""")
                        mySql.Append(prop)

                        mySql.Append(""" = ?")

                        ' Create a parameter for the value.
                        p = CreateDbParameter(QueryInfo, prop)
                        p.ParameterName = "P" & paramCount.ToString()
                        paramCount += 1

                        ' Setup Value for this parameter.
                        p.Value = where.Values(currentValue)
                        p.Direction = ParameterDirection.Input
                        myCommand.Parameters.Add(p)

                        currentValue += 1
                    Next

                    mySql.Append(") OR ")
                Next

                ' Remove the trailing OR 
                mySql.Length -= 4
                mySql.Append(")")

            Else

                mySql.Append("""")
                mySql.Append(where.Fields(0))
                mySql.Append(""" ")

                ' The operator and the operand are chosen in two separate Select blocks; Contains,
                ' EndsWith, StartsWith and Like all become LIKE and differ only in the wildcards
                ' added to the value below.
                Select Case where.StatementType
                    Case WhereStatementTypeOptions.Contains, _
                        WhereStatementTypeOptions.EndsWith, _
                        WhereStatementTypeOptions.StartsWith, _
                        WhereStatementTypeOptions.Like

                        mySql.Append("LIKE ")

                    Case WhereStatementTypeOptions.Equal
                        mySql.Append("= ")

                    Case WhereStatementTypeOptions.GreaterThan
                        mySql.Append("> ")

                    Case WhereStatementTypeOptions.GreaterThanOrEqual
                        mySql.Append(">= ")

                    Case WhereStatementTypeOptions.InList
                        mySql.Append("IN ")

                    Case WhereStatementTypeOptions.LessThan
                        mySql.Append("< ")

                    Case WhereStatementTypeOptions.LessThanOrEqual
                        mySql.Append("<= ")

                End Select

                Select Case where.StatementType
                    ' The value is joined to the wildcards as text, e.g. Contains "abc" binds
                    ' "%abc%", EndsWith binds "%abc" and StartsWith binds "abc%"; any % or _
                    ' already in the value still acts as a wildcard.
                    Case WhereStatementTypeOptions.Contains
                        mySql.Append("?")

                        p = CreateDbParameter(QueryInfo, where.Fields(0))
                        p.ParameterName = "P" & paramCount.ToString()
                        paramCount += 1

                        p.Value = "%" & where.Values(0) & "%"
                        p.Direction = ParameterDirection.Input
                        myCommand.Parameters.Add(p)

                    Case WhereStatementTypeOptions.EndsWith
                        mySql.Append("?")

                        p = CreateDbParameter(QueryInfo, where.Fields(0))
                        p.ParameterName = "P" & paramCount.ToString()
                        paramCount += 1

                        p.Value = "%" & where.Values(0)
                        p.Direction = ParameterDirection.Input
                        myCommand.Parameters.Add(p)

                    Case WhereStatementTypeOptions.StartsWith
                        mySql.Append("?")

                        p = CreateDbParameter(QueryInfo, where.Fields(0))
                        p.ParameterName = "P" & paramCount.ToString()
                        paramCount += 1

                        p.Value = where.Values(0) & "%"
                        p.Direction = ParameterDirection.Input
                        myCommand.Parameters.Add(p)

                    ' These bind Values(0) as it is; for Like the caller supplies any wildcards in
                    ' the value.
                    Case WhereStatementTypeOptions.Equal, _
                            WhereStatementTypeOptions.GreaterThan, _
                            WhereStatementTypeOptions.GreaterThanOrEqual, _
                            WhereStatementTypeOptions.LessThan, _
                            WhereStatementTypeOptions.LessThanOrEqual, _
                            WhereStatementTypeOptions.Like

                        mySql.Append("?")

                        p = CreateDbParameter(QueryInfo, where.Fields(0))
                        p.ParameterName = "P" & paramCount.ToString()
                        paramCount += 1

                        p.Value = where.Values(0)
                        p.Direction = ParameterDirection.Input
                        myCommand.Parameters.Add(p)

                    Case WhereStatementTypeOptions.InList
                        mySql.Append("(")

                        ' Each value gets its own marker, e.g. InList on ID with {1, 2, 3} gives
                        ' "ID" IN (?, ?, ?); the :PARAM names differ from the P names elsewhere,
                        ' but the markers are still matched by order.
                        For Each value In where.Values
                            mySql.Append("?, ")

                            p = CreateDbParameter(QueryInfo, where.Fields(0))
                            p.ParameterName = ":PARAM" & paramCount.ToString()
                            p.Value = value
                            p.Direction = ParameterDirection.Input
                            myCommand.Parameters.Add(p)
                            paramCount += 1
                        Next

                        mySql.Length -= 2
                        mySql.Append(")")

                End Select
            End If

            ' Add the And.
            mySql.Append(" AND ")
        Next

        ' Remove the Trailing And
        If QueryInfo.WhereStatements.Count > 0 Then
            mySql.Length -= 5
        End If

        If (QueryInfo.OrderByFields.Count > 0) Then
            mySql.Append(" ORDER BY ")

            For Each prop In QueryInfo.OrderByFields
                mySql.Append("""")
                mySql.Append(prop)
                mySql.Append("""")
                mySql.Append(", ")
            Next

            mySql.Length -= 2
        End If

        ' Only SelectTopQuery adds the limit, and TopRowCount is written into the text rather than
        ' bound.
        If QueryInfo.QueryType = QueryTypeOptions.SelectTopQuery Then
            mySql.Append(" FETCH FIRST ")
            mySql.Append(QueryInfo.TopRowCount.ToString)
            mySql.Append(" ROWS ONLY")
        End If


        myCommand.CommandText = mySql.ToString()
        myCommand.CommandType = CommandType.Text

        ' A select has no read-back command, so this array has one element; CreateDbCommand reads
        ' only index 0.
        Return New System.Data.Common.DbCommand() {myCommand}

    End Function

    ''' <summary>
    ''' Text updates return {UPDATE, read-back SELECT or Nothing}; procedure updates return {call,
    ''' Nothing}.
    ''' </summary>
    Private Function BuildUpdateCommand(ByVal QueryInfo As QueryInformation) As System.Data.Common.DbCommand()

        If QueryInfo.UseStoredProcedure Then
            Return BuildUpdateCommand_SP(QueryInfo)
        Else
            Return BuildUpdateCommand_NonSP(QueryInfo)
        End If

    End Function

    ''' <summary>
    ''' SET assigns every Fields column from the row's Current values and, under
    ''' OptimisticRowVersion, lets the server bump each version column with "V" = ("V" + 1). The
    ''' WHERE matches the keys on their Original values, so a row whose key was edited is still
    ''' found, and then adds the same concurrency terms as the delete. Example with Fields {A}, key
    ''' ID and version V: UPDATE "S"."T" SET "A" = ?, "V" = ("V" + 1) WHERE "ID" = ? AND (("V" = ?)
    ''' OR (CAST(? AS INTEGER) IS NULL)), bound as P0 to P3.
    ''' </summary>
    Private Function BuildUpdateCommand_NonSP(ByVal QueryInfo As QueryInformation) As System.Data.Common.DbCommand()

        Dim MyCommand As System.Data.Common.DbCommand = CreateBlankDbCommand()
        Dim SelectCommand As System.Data.Common.DbCommand = Nothing
        Dim p As System.Data.Common.DbParameter
        Dim prop As String
        Dim mySql As New System.Text.StringBuilder(1024)
        Dim paramCount As Integer = 0

        mySql.Append("UPDATE """)
        mySql.Append(QueryInfo.TableSchema)
        mySql.Append(""".""")
        mySql.Append(QueryInfo.TableName)
        mySql.Append(""" SET ")

        ' First loop through and set all of the fields.
        For Each prop In QueryInfo.Fields
            mySql.Append("""")
            mySql.Append(prop)
            mySql.Append(""" = ?, ")

            p = CreateDbParameter(QueryInfo, prop)
            p.ParameterName = "P" & paramCount.ToString()
            paramCount += 1
            p.SourceColumn = prop
            p.Direction = ParameterDirection.Input
            MyCommand.Parameters.Add(p)
        Next

        ' Add Expressions for the ConcurrencyType OptimisticRowVersion
        For Each prop In QueryInfo.RowVersionFields
            ' Check for ConcurrencyType
            If (QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticRowVersion) Then
                mySql.Append("""")
                mySql.Append(prop)
                mySql.Append(""" = (""")
                mySql.Append(prop)
                mySql.Append(""" + 1), ")
            End If
        Next

        ' Now trim the last comma as we are not adding any flex fields.
        mySql.Length -= 2


        ' Keys come after SET, so their parameters follow the SET parameters in the list.
        mySql.Append(" WHERE ")

        ' Set up All PK parameters
        For Each field In QueryInfo.PrimaryKeyFields
            mySql.Append("""")
            mySql.Append(field)
            mySql.Append(""" = ? AND ")

            p = CreateDbParameter(QueryInfo, field)
            p.ParameterName = "P" & paramCount.ToString()
            paramCount += 1
            p.SourceColumn = field
            p.Direction = ParameterDirection.Input
            p.SourceVersion = DataRowVersion.Original
            MyCommand.Parameters.Add(p)
        Next

        ' Trim the extra "AND "
        mySql.Length -= 5

        ' If we are using concurrency based on all of the fields we need to add sections to the where clause.
        If QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticRowVersion OrElse _
                QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticTimeStamp Then
            ' These version parameters keep the default Current version, which equals the stored
            ' value unless the row's version column was edited locally.
            For Each s In QueryInfo.RowVersionFields
                mySql.Append(" AND ((""")
                mySql.Append(s)
                mySql.Append(""" = ?) OR (CAST(? AS " & If(QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticTimeStamp, "TIMESTAMP", "INTEGER") & ") IS NULL))")

                p = CreateDbParameter(QueryInfo, s)
                p.ParameterName = "P" & paramCount.ToString()
                paramCount += 1
                p.SourceColumn = s
                p.Direction = ParameterDirection.Input
                MyCommand.Parameters.Add(p)

                p = CreateDbParameter(QueryInfo, s)
                p.ParameterName = "P" & paramCount.ToString()
                paramCount += 1
                p.SourceColumn = s
                p.Direction = ParameterDirection.Input
                MyCommand.Parameters.Add(p)
            Next
        ElseIf QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticAllFields Then
            For Each s In QueryInfo.Fields

                If QueryInfo.FieldDbTypes(s) <> DbType.Binary AndAlso _
                        QueryInfo.FieldLengths(s) <= 32000 Then
                    mySql.Append(" AND ((")
                    mySql.Append(GetCastVariable("""" & s & """", QueryInfo, s))
                    mySql.Append(" = ")
                    mySql.Append(GetCastVariable("?", QueryInfo, s))
                    mySql.Append(") OR ((")
                    mySql.Append(GetCastVariable("?", QueryInfo, s))
                    mySql.Append(" IS NULL) AND (""")
                    mySql.Append(s)
                    mySql.Append(""" IS NULL)))")

                    p = CreateDbParameter(QueryInfo, s)
                    p.ParameterName = "P" & paramCount.ToString()
                    paramCount += 1
                    p.SourceColumn = s
                    p.SourceVersion = DataRowVersion.Original
                    p.Direction = ParameterDirection.Input
                    MyCommand.Parameters.Add(p)

                    p = CreateDbParameter(QueryInfo, s)
                    p.ParameterName = "P" & paramCount.ToString()
                    paramCount += 1
                    p.SourceColumn = s
                    p.SourceVersion = DataRowVersion.Original
                    p.Direction = ParameterDirection.Input
                    MyCommand.Parameters.Add(p)
                End If
            Next
        End If

        MyCommand.CommandText = mySql.ToString()
        MyCommand.CommandType = CommandType.Text

        ' Setup Row Version Command if Necessary
        If QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticRowVersion AndAlso QueryInfo.RowVersionFields.Count > 0 Then
            ' Only OptimisticRowVersion with at least one version column gets a read-back: the
            ' server incremented the versions, so this SELECT fetches their new values by key,
            ' using the Current key values so it finds the row under any key the update just
            ' wrote. Parameter names carry on from the UPDATE's count.
            SelectCommand = CreateBlankDbCommand()
            mySql = New System.Text.StringBuilder(256)

            mySql.Append("SELECT ")

            For Each prop In QueryInfo.RowVersionFields
                mySql.Append("""")
                mySql.Append(prop)
                mySql.Append(""", ")
            Next

            mySql.Length -= 2
            mySql.Append(" FROM """)
            mySql.Append(QueryInfo.TableSchema)
            mySql.Append(""".""")
            mySql.Append(QueryInfo.TableName)
            mySql.Append(""" WHERE ")

            ' Set up All PK parameters
            For Each field In QueryInfo.PrimaryKeyFields
                mySql.Append("""")
                mySql.Append(field)
                mySql.Append(""" = ? AND ")

                p = CreateDbParameter(QueryInfo, field)
                p.ParameterName = "P" & paramCount.ToString()
                paramCount += 1
                p.Direction = ParameterDirection.Input
                p.SourceColumn = field
                p.SourceVersion = DataRowVersion.Current
                SelectCommand.Parameters.Add(p)
            Next

            mySql.Length -= 5

            SelectCommand.CommandText = mySql.ToString()
            SelectCommand.CommandType = CommandType.Text
        End If

        Return New System.Data.Common.DbCommand() {MyCommand, SelectCommand}

    End Function

    ''' <summary>
    ''' Parameter order is ROWCOUNT output, the non-key Fields, then for each key its Current value
    ''' under prefix + key and, when keys are not auto-increment, its Original value under prefix +
    ''' key + "_ORG" so the procedure can locate a row whose key changed. Version columns are
    ''' InputOutput, passing in the value read and receiving the new one, which UpdateRow copies
    ''' back after a positive ROWCOUNT.
    ''' </summary>
    Private Function BuildUpdateCommand_SP(ByVal QueryInfo As QueryInformation) As System.Data.Common.DbCommand()

        Dim MyCommand As System.Data.Common.DbCommand = CreateBlankDbCommand()
        Dim p As System.Data.Common.DbParameter
        Dim prop As String
        Dim paramCount As Integer = 0

        MyCommand.CommandText = QueryInfo.StoredProcedureName
        MyCommand.CommandType = CommandType.StoredProcedure

        p = CreateBlankDbParameter()
        p.ParameterName = QueryInfo.StoredProcedureParameterPrefix & "ROWCOUNT"
        p.DbType = DbType.Int32
        p.Direction = ParameterDirection.Output
        MyCommand.Parameters.Add(p)

        ' First loop through and set all of the fields.
        For Each prop In QueryInfo.Fields

            If Array.IndexOf(QueryInfo.PrimaryKeyFields, prop) <> -1 Then
                ' Do Nothing.  PK parameters are added below.
            Else
                p = CreateDbParameter(QueryInfo, prop)
                p.ParameterName = QueryInfo.StoredProcedureParameterPrefix & prop
                p.SourceColumn = prop
                p.Direction = ParameterDirection.Input

                MyCommand.Parameters.Add(p)
            End If
        Next

        For Each field In QueryInfo.PrimaryKeyFields
            ' PK Parameter
            p = CreateDbParameter(QueryInfo, field)
            p.ParameterName = QueryInfo.StoredProcedureParameterPrefix & field
            p.SourceColumn = field
            p.Direction = ParameterDirection.Input
            MyCommand.Parameters.Add(p)

            If Not QueryInfo.PrimaryKeyFieldIsAutoInc AndAlso _
                    Array.IndexOf(QueryInfo.PrimaryKeyFields, field) <> -1 Then
                p = CreateDbParameter(QueryInfo, field)
                p.ParameterName = QueryInfo.StoredProcedureParameterPrefix & field & "_ORG"
                p.SourceColumn = field
                p.SourceVersion = DataRowVersion.Original
                p.Direction = ParameterDirection.Input
                MyCommand.Parameters.Add(p)

            End If
        Next

        ' If we are using concurrency based on all of the fields we need to add sections to the where clause.
        If QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticRowVersion OrElse _
                QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticTimeStamp Then
            For Each s In QueryInfo.RowVersionFields
                p = CreateDbParameter(QueryInfo, s)
                p.ParameterName = QueryInfo.StoredProcedureParameterPrefix & s
                p.SourceColumn = s
                p.Direction = ParameterDirection.InputOutput
                MyCommand.Parameters.Add(p)
            Next
        ElseIf QueryInfo.ConcurrencyType = ConcurrencyTypeOptions.OptimisticAllFields Then
            For Each s In QueryInfo.Fields
                p = CreateDbParameter(QueryInfo, s)
                p.ParameterName = QueryInfo.StoredProcedureParameterPrefix & s & "_ORG"
                p.SourceColumn = s
                p.Direction = ParameterDirection.Input
                p.SourceVersion = DataRowVersion.Original
                MyCommand.Parameters.Add(p)
            Next
        End If

        Return New System.Data.Common.DbCommand() {MyCommand, Nothing}

    End Function

    ''' <summary>
    ''' Makes a fresh command with the same text, type, connection, transaction and
    ''' UpdatedRowSource, plus a copy of each parameter's definition. UpdateRow clones the cached
    ''' template for every row, so row values go only into the clone while the template and its
    ''' connection stay shared.
    ''' </summary>
    Private Function CloneCommand(ByVal Command As System.Data.Common.DbCommand) As System.Data.Common.DbCommand

        Dim Copy As System.Data.Common.DbCommand = CreateBlankDbCommand()
        Copy.CommandText = Command.CommandText
        Copy.CommandType = Command.CommandType
        Copy.Connection = Command.Connection
        For Each P As System.Data.Common.DbParameter In Command.Parameters
            Copy.Parameters.Add(CloneParameter(P))
        Next
        Copy.Transaction = Command.Transaction
        Copy.UpdatedRowSource = Command.UpdatedRowSource

        Return Copy
    End Function

    ''' <summary>
    ''' Values are not carried over; UpdateRow assigns them after cloning.
    ''' </summary>
    Private Function CloneParameter(ByVal Param As System.Data.Common.DbParameter) As System.Data.Common.DbParameter
        Dim Copy As System.Data.Common.DbParameter = CreateBlankDbParameter()

        Copy.DbType = Param.DbType
        Copy.Direction = Param.Direction
        Copy.ParameterName = Param.ParameterName
        Copy.Size = Param.Size
        Copy.SourceColumn = Param.SourceColumn
        Copy.SourceColumnNullMapping = Param.SourceColumnNullMapping
        Copy.SourceVersion = Param.SourceVersion

        Return Copy
    End Function

    ''' <summary>
    ''' Sets DbType from QueryInfo.FieldDbTypes and, only for fixed-length string types, Size from
    ''' FieldLengths; other types get no explicit size. If anything inside the Try throws, the catch
    ''' sets the type again and the parameter is returned without a size. Name, direction and source
    ''' column are left to the caller.
    ''' </summary>
    Private Function CreateDbParameter(ByVal QueryInfo As QueryInformation, ByVal FieldName As String) As System.Data.Common.DbParameter

        Dim p As System.Data.Common.DbParameter = CreateBlankDbParameter()

        Try

            p.DbType = QueryInfo.FieldDbTypes(FieldName)

            ' Setup Length
            If p.DbType = DbType.StringFixedLength OrElse p.DbType = DbType.AnsiStringFixedLength Then
                p.Size = QueryInfo.FieldLengths(FieldName)
            End If

        Catch ex As Exception
            p.DbType = QueryInfo.FieldDbTypes(FieldName)
        End Try

        Return p

    End Function

    ''' <summary>
    ''' Wraps Var, a quoted column or a ? marker, in CAST(... AS type) so both sides of the
    ''' all-fields comparison share one SQL type. String lengths come from FieldLengths, e.g. a
    ''' String of length 50 gives CAST("Name" AS VARCHAR(50)), and Decimal always becomes
    ''' DECIMAL(14, 4). Any DbType not listed, such as AnsiString, Boolean or Guid, throws
    ''' NotSupportedException, so such a column, unless the callers' binary and length test leaves
    ''' it out, stops the text command from being built.
    ''' </summary>
    Private Function GetCastVariable(ByVal Var As String, ByVal QueryInfo As QueryInformation, ByVal FieldName As String) As String
        Dim cv As String = "CAST(" & Var & " AS "
        Select Case QueryInfo.FieldDbTypes(FieldName)
            Case DbType.String
                cv = cv & "VARCHAR(" & QueryInfo.FieldLengths(FieldName).ToString & "))"

            Case DbType.StringFixedLength
                cv = cv & "CHAR(" & QueryInfo.FieldLengths(FieldName).ToString & "))"

            Case DbType.Binary
                cv = cv & "VARCHAR(" & QueryInfo.FieldLengths(FieldName).ToString & ") FOR BIT DATA)"

            Case DbType.Int16
                cv = cv & "SMALLINT)"

            Case DbType.Int32
                cv = cv & "INTEGER)"

            Case DbType.Int64
                cv = cv & "BIGINT)"

            Case DbType.Decimal
                cv = cv & "DECIMAL(14, 4))"

            Case DbType.Double
                cv = cv & "DOUBLE)"

            Case DbType.Single
                cv = cv & "REAL)"

            Case DbType.Time
                cv = cv & "TIME)"

            Case DbType.DateTime
                cv = cv & "TIMESTAMP)"

            Case DbType.Date
                cv = cv & "DATE)"

            Case Else
                Throw New NotSupportedException("OptimisticAllFields concurrency not supported for DbType of [" & QueryInfo.FieldDbTypes(FieldName).ToString & "].")

        End Select

        Return cv
    End Function


#Region " Overrides of DbDataSourceItem "
    Public Overrides Function CreateBlankDbCommand() As System.Data.Common.DbCommand
        Return _Factory.CreateCommand()
    End Function

    ''' <summary>
    ''' The connection is returned unopened, carrying this item's ConnectionString.
    ''' </summary>
    Public Overrides Function CreateBlankDbConnection() As System.Data.Common.DbConnection
        Dim c As System.Data.Common.DbConnection = _Factory.CreateConnection()
        c.ConnectionString = Me.ConnectionString
        Return c
    End Function

    Public Overrides Function CreateBlankDbDataAdapter() As System.Data.Common.DbDataAdapter
        Return _Factory.CreateDataAdapter()
    End Function

    Public Overrides Function CreateBlankDbParameter() As System.Data.Common.DbParameter
        Return _Factory.CreateParameter()
    End Function

    ''' <summary>
    ''' Runs ConnectionString through the provider's builder and returns its "Initial Catalog" entry
    ''' as a string.
    ''' </summary>
    Public Overrides Function GetDatabaseName() As String

        Dim csb As System.Data.Common.DbConnectionStringBuilder = _Factory.CreateConnectionStringBuilder()
        csb.ConnectionString = Me.ConnectionString

        Return CStr(csb("Initial Catalog"))

    End Function

    ''' <summary>
    ''' The body is empty, so the native type passed in is ignored and the parameter keeps whatever
    ''' DbType it already has.
    ''' </summary>
    Public Overrides Sub SetParameterNativeType(ByVal Parameter As System.Data.Common.DbParameter, ByVal NativeDbType As Integer)

    End Sub

#End Region
End Class
