''' <summary>
''' The jobs of ../shared/JOBS.md, run through Db2DataSourceItem against the DB2 stand-in.
''' </summary>
Public Class Db2DataSourceItemTests

    ''' <summary>
    ''' xUnit creates a new instance of this class for each test, so each test starts with its own
    ''' item and an empty Errors list.
    ''' </summary>
    Private ReadOnly Item As Db2DataSourceItem = NewItem()
    Private ReadOnly Errors As New List(Of String)

    ''' <summary>
    ''' Save passes a row-error handler, so the message of any row that is not saved lands in
    ''' Errors. With no concurrency handler given, OnConflict is Nothing.
    ''' </summary>
    Private Function Save(ByVal QueryInfo As QueryInformation, ByVal Row As DataRow, Optional ByVal OnConflict As ConcurrencyExceptionHandler = Nothing) As Integer
        Return Item.UpdateRow(QueryInfo, Row, OnConflict, Sub(r, message) Errors.Add(message))
    End Function

    ''' <summary>
    ''' Only id is selected, ordered by id, and the ids are joined into a string such as "2,5". One
    ''' string comparison then checks both which rows matched and their order.
    ''' </summary>
    Private Function Ids(ByVal Table As String, ByVal Type As WhereStatementTypeOptions, ByVal Fields As String(), ParamArray Values As Object()) As String
        Dim qi = Info(Table, QueryTypeOptions.SelectQuery)
        qi.Fields.Add("id")
        qi.OrderByFields.Add("id")
        ' Info types only the lower-case key "score". This extra key gives a parameter type to the
        ' column once it is renamed to "Score" later in the test.
        qi.FieldDbTypes("Score") = DbType.Int32
        qi.WhereStatements.Add(New WhereStatement With {.Fields = Fields, .Values = Values.ToList(), .StatementType = Type})
        Return String.Join(",", Query(Item, qi).Rows.Cast(Of DataRow)().Select(Function(r) r("id")))
    End Function

    <Fact>
    Public Sub SelectQueryFiltersWithEachStatementTypeAndOrders()
        ' Ids are assigned in insert order: 1 Smith 10, 2 Jones 20, 3 Blacksmith 30, 4 Smithers
        ' 40, 5 Jones 50.
        NewTable("filtered", "Smith", 10, "Jones", 20, "Blacksmith", 30, "Smithers", 40, "Jones", 50)

        Assert.Equal("2,5", Ids("filtered", WhereStatementTypeOptions.Equal, {"name"}, "Jones"))
        Assert.Equal("3,4,5", Ids("filtered", WhereStatementTypeOptions.GreaterThan, {"score"}, 20))
        Assert.Equal("2,3,4,5", Ids("filtered", WhereStatementTypeOptions.GreaterThanOrEqual, {"score"}, 20))
        Assert.Equal("1", Ids("filtered", WhereStatementTypeOptions.LessThan, {"score"}, 20))
        Assert.Equal("1,2", Ids("filtered", WhereStatementTypeOptions.LessThanOrEqual, {"score"}, 20))
        ' Like uses the pattern exactly as given, so J%s matches both rows named Jones.
        Assert.Equal("2,5", Ids("filtered", WhereStatementTypeOptions.Like, {"name"}, "J%s"))
        ' "mith" appears in Smith, Blacksmith and Smithers. Only Smith and Smithers start with
        ' "Smith", and only Smith and Blacksmith end with "mith".
        Assert.Equal("1,3,4", Ids("filtered", WhereStatementTypeOptions.Contains, {"name"}, "mith"))
        Assert.Equal("1,4", Ids("filtered", WhereStatementTypeOptions.StartsWith, {"name"}, "Smith"))
        Assert.Equal("1,3", Ids("filtered", WhereStatementTypeOptions.EndsWith, {"name"}, "mith"))
        Assert.Equal("1,3", Ids("filtered", WhereStatementTypeOptions.InList, {"score"}, 10, 30))
        ' Values are read in pairs, following the order of Fields. (Jones, 20) matches id 2 and
        ' (Smith, 10) matches id 1. (Smith, 40) matches nothing, because id 4 is Smithers.
        Assert.Equal("1,2", Ids("filtered", WhereStatementTypeOptions.InPairedList, {"name", "score"}, "Jones", 20, "Smith", 10, "Smith", 40))

        Dim all = Query(Item, Info("filtered", QueryTypeOptions.SelectQuery))
        ' With Fields left empty, the select returns every column in table order.
        Assert.Equal({"id", "name", "score", "ver"}, all.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
        Assert.Equal(5, all.Rows.Count)

        Dim qi = Info("filtered", QueryTypeOptions.SelectQuery)
        qi.IsDistinct = True
        qi.Fields.Add("name")
        qi.OrderByFields.Add("name")
        ' Distinct merges the two rows named Jones, so five rows give four names.
        Assert.Equal({"Blacksmith", "Jones", "Smith", "Smithers"}, Query(Item, qi).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("name"))))

        ' A column stored in mixed case is found by its exact name.
        Scalar("ALTER TABLE public.filtered RENAME score TO ""Score""")
        ' After the rename, the column is reached only by its exact-case name. Only id 2 has a
        ' Score of 20.
        Assert.Equal("2", Ids("filtered", WhereStatementTypeOptions.Equal, {"Score"}, 20))
        Assert.Equal("2", Ids("filtered", WhereStatementTypeOptions.InPairedList, {"name", "Score"}, "Jones", 20))
    End Sub

    <Fact>
    Public Sub SelectTopQueryFetchesTheFirstRowsOfTheOrdering()
        ' Sorted by name, the rows run Al, Bo, Cy, and the top two are taken.
        NewTable("top_rows", "Cy", 1, "Al", 2, "Bo", 3)
        Dim qi = Info("top_rows", QueryTypeOptions.SelectTopQuery)
        qi.TopRowCount = 2
        qi.Fields.Add("name")
        qi.OrderByFields.Add("name")

        Assert.Equal({"Al", "Bo"}, Query(Item, qi).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("name"))))
    End Sub

    <Fact>
    Public Sub CreateDbCommandReturnsTheWriteStatementAndRefusesStoredProceduresWithAllFields()
        ' The auto-increment key is left out of the insert, and each value becomes a positional ?
        ' marker. The text is compared after Trim, so surrounding whitespace is not part of the
        ' expectation.
        Assert.Equal("INSERT INTO ""public"".""t"" (""name"", ""score"") VALUES (?, ?)",
                     Item.CreateDbCommand(Info("t", QueryTypeOptions.InsertQuery)).CommandText.Trim())
        Assert.Equal("UPDATE ""public"".""t"" SET ""name"" = ?, ""score"" = ? WHERE ""id"" = ?",
                     Item.CreateDbCommand(Info("t", QueryTypeOptions.UpdateQuery)).CommandText)
        ' Under row-version concurrency, the delete also matches on ver. The OR branch lets the
        ' version condition hold when the bound version value is null.
        Assert.Equal("DELETE FROM ""public"".""t"" WHERE ""id"" = ? AND ((""ver"" = ?) OR (CAST(? AS INTEGER) IS NULL))",
                     Item.CreateDbCommand(Info("t", QueryTypeOptions.DeleteQuery, ConcurrencyTypeOptions.OptimisticRowVersion)).CommandText)

        Dim sp = Info("t", QueryTypeOptions.UpdateQuery, ConcurrencyTypeOptions.OptimisticAllFields)
        sp.UseStoredProcedure = True
        ' This combination is refused while the command is being built, before anything runs.
        Assert.Throws(Of NotSupportedException)(Function() Item.CreateDbCommand(sp))
    End Sub

    <Fact>
    Public Sub UpdateRowInsertsAndReadsBackTheKeyAndVersion()
        NewTable("inserted", "Old", 1)
        Dim dt = Load(Item, "inserted")
        ' "Old" already holds id 1, so the database should hand back 2 for this row.
        Dim row = dt.Rows.Add(Nothing, "Ann", 5, 1)

        Assert.Equal(1, Save(Info("inserted", QueryTypeOptions.InsertQuery, ConcurrencyTypeOptions.OptimisticRowVersion), row))
        Assert.Equal(2, CInt(row("id")))
        Assert.Equal("Ann", CStr(Scalar("SELECT name FROM public.inserted WHERE id = 2 AND score = 5 AND ver = 1")))
    End Sub

    ''' <summary>
    ''' A table whose key is stored in mixed case and whose version is a timestamp that the
    ''' database sets: the insert reads it back, and the update and delete match on it.
    ''' </summary>
    <Fact>
    Public Sub UpdateRowSavesUnderTimeStamp()
        ' The key is stored in mixed case and is not auto-increment, and ver gets its value from a
        ' column default that the database fills in.
        Scalar("DROP TABLE IF EXISTS public.timestamped; CREATE TABLE public.timestamped (""Id"" integer PRIMARY KEY, name varchar(50), score integer, ver timestamp DEFAULT '2026-12-15 10:00')")
        Dim row = Query(Item, Info("timestamped", QueryTypeOptions.SelectQuery)).Rows.Add(3, "Ann", 5, Nothing)
        Dim qi = Info("timestamped", QueryTypeOptions.InsertQuery, ConcurrencyTypeOptions.OptimisticTimeStamp)
        ' These settings override the key that Info gives. ver is retyped as DateTime because Info
        ' types it as Int32.
        qi.PrimaryKeyFields = {"Id"}
        qi.PrimaryKeyFieldIsAutoInc = False
        qi.FieldDbTypes("Id") = DbType.Int32
        qi.FieldDbTypes("ver") = DbType.DateTime

        Assert.Equal(1, Save(qi, row))
        ' The insert should read back the default that the database set for ver.
        Assert.Equal(#12/15/2026 10:00#, CDate(row("ver")))
        ' Accepting changes makes the read-back ver the original value, which the update and the
        ' delete match on.
        row.AcceptChanges()
        row("name") = "Bo"
        Assert.Equal(1, Save(qi, row))
        Assert.Equal("Bo", CStr(Scalar("SELECT name FROM public.timestamped")))
        row.AcceptChanges()
        row.Delete()
        Assert.Equal(1, Save(qi, row))
        Assert.Equal(0L, CLng(Scalar("SELECT count(*) FROM public.timestamped")))
    End Sub

    <Fact>
    Public Sub UpdateRowUpdatesUnderEachConcurrencyType()
        ' Row B has a null score. Under OptimisticAllFields its where clause must still match that
        ' null.
        NewTable("updated", "A", 1, "B", Nothing, "C", 3)
        Dim dt = Load(Item, "updated")
        Dim concurrency = {ConcurrencyTypeOptions.None, ConcurrencyTypeOptions.OptimisticAllFields, ConcurrencyTypeOptions.OptimisticRowVersion}
        For i = 0 To 2
            dt.Rows(i)("name") &= "2"
            Assert.Equal(1, Save(Info("updated", QueryTypeOptions.UpdateQuery, concurrency(i)), dt.Rows(i)))
            Item.EndUpdateCommandCaching(dt, False)
        Next

        ' Only the row-version update raises ver: C goes to 2 and the new value is read back into
        ' the row, while A and B stay at 1.
        Assert.Equal(2, CInt(dt.Rows(2)("ver")))
        Assert.Equal("A2 1,B2 1,C2 2", CStr(Scalar("SELECT string_agg(name || ' ' || ver, ',' ORDER BY id) FROM public.updated")))
    End Sub

    <Fact>
    Public Sub UpdateRowDeletesKeyedOnOriginalValues()
        NewTable("deleted", "A", Nothing, "B", 2)
        Dim dt = Load(Item, "deleted")
        ' The edit comes before the delete, so the all-fields delete must match on the original
        ' name "A", not "edited".
        dt.Rows(0)("name") = "edited"
        dt.Rows(0).Delete()
        dt.Rows(1).Delete()

        Assert.Equal(1, Save(Info("deleted", QueryTypeOptions.DeleteQuery, ConcurrencyTypeOptions.OptimisticAllFields), dt.Rows(0)))
        Item.EndUpdateCommandCaching(dt, False)
        Assert.Equal(1, Save(Info("deleted", QueryTypeOptions.DeleteQuery, ConcurrencyTypeOptions.OptimisticRowVersion), dt.Rows(1)))
        Assert.Equal(0L, CLng(Scalar("SELECT count(*) FROM public.deleted")))
    End Sub

    ''' <summary>
    ''' Another writer changes the row after it was loaded, so the save matches no row. The
    ''' handler's answer decides: RetryUpdate (after the handler undoes the other write) saves,
    ''' SkipRow reports the row, Cancel leaves it; both count 1.
    ''' </summary>
    <Theory>
    <InlineData(ConcurrencyTypeOptions.OptimisticRowVersion, False)>
    <InlineData(ConcurrencyTypeOptions.OptimisticAllFields, False)>
    <InlineData(ConcurrencyTypeOptions.OptimisticRowVersion, True)>
    <InlineData(ConcurrencyTypeOptions.OptimisticAllFields, True)>
    Public Sub ConflictsGoToTheConcurrencyHandler(ByVal Concurrency As ConcurrencyTypeOptions, ByVal Delete As Boolean)
        ' Each answer gets a fresh table and a new item, so nothing the previous answer left on an
        ' item carries over.
        For Each answer In {ConcurrencyExceptionHandlingOptions.RetryUpdate, ConcurrencyExceptionHandlingOptions.SkipRow, ConcurrencyExceptionHandlingOptions.Cancel}
            NewTable("conflict", "A", 1)
            Dim item = NewItem()
            Dim dt = Load(item, "conflict")
            If Delete Then dt.Rows(0).Delete() Else dt.Rows(0)("name") = "mine"
            ' This write makes both kinds of concurrency miss: the row-version check compares ver
            ' 1, and the all-fields check compares score 1.
            Scalar("UPDATE public.conflict SET score = 9, ver = 2")
            Dim asked = 0
            Errors.Clear()

            Dim count = item.UpdateRow(Info("conflict", If(Delete, QueryTypeOptions.DeleteQuery, QueryTypeOptions.UpdateQuery), Concurrency), dt.Rows(0),
                Function(r)
                    asked += 1
                    ' Putting the row back lets the retried save match.
                    If answer = ConcurrencyExceptionHandlingOptions.RetryUpdate Then Scalar("UPDATE public.conflict SET score = 1, ver = 1")
                    Return answer
                End Function,
                Sub(r, message) Errors.Add(message))

            Assert.Equal(1, count)
            Assert.Equal(1, asked)
            ' Only SkipRow reports the row. Cancel adds no message.
            Assert.Equal(If(answer = ConcurrencyExceptionHandlingOptions.SkipRow, "Row not updated.", ""), String.Join("|", Errors))
            Dim saved = answer = ConcurrencyExceptionHandlingOptions.RetryUpdate
            ' When the table is empty, coalesce turns max(name) into "gone". A row that was not
            ' saved keeps its name "A".
            Assert.Equal(If(Not saved, "A", If(Delete, "gone", "mine")), CStr(Scalar("SELECT coalesce(max(name), 'gone') FROM public.conflict")))
            item.EndUpdateCommandCaching(dt, False)
        Next
    End Sub

    <Fact>
    Public Sub UpdateRowSavesThroughStoredProcedures()
        NewTable("procedures")
        ' Each procedure reports its row count through the first INOUT argument. The insert
        ' returns the key and version through k and v, and the update returns the new version
        ' through v.
        Scalar("CREATE OR REPLACE PROCEDURE public.procedures_ins(INOUT rc integer, n varchar, s integer, INOUT k integer, INOUT v integer) LANGUAGE plpgsql AS $$ BEGIN " &
               "INSERT INTO public.procedures (name, score, ver) VALUES (n, s, 1) RETURNING id, ver INTO k, v; GET DIAGNOSTICS rc = ROW_COUNT; END $$;" &
               "CREATE OR REPLACE PROCEDURE public.procedures_upd(INOUT rc integer, n varchar, s integer, k integer, INOUT v integer) LANGUAGE plpgsql AS $$ BEGIN " &
               "UPDATE public.procedures SET name = n, score = s, ver = ver + 1 WHERE id = k AND ver = v RETURNING ver INTO v; GET DIAGNOSTICS rc = ROW_COUNT; END $$;" &
               "CREATE OR REPLACE PROCEDURE public.procedures_del(INOUT rc integer, k integer, v integer) LANGUAGE plpgsql AS $$ BEGIN " &
               "DELETE FROM public.procedures WHERE id = k AND ver = v; GET DIAGNOSTICS rc = ROW_COUNT; END $$;")
        Dim procedure = Function(type As QueryTypeOptions, name As String)
                            Dim qi = Info("procedures", type, ConcurrencyTypeOptions.OptimisticRowVersion)
                            qi.UseStoredProcedure = True
                            ' The name carries the whole CALL text, with one ? per procedure
                            ' argument: five for insert and update, three for delete.
                            qi.StoredProcedureName = "CALL public." & name
                            Return qi
                        End Function
        Dim dt = Load(Item, "procedures")
        Dim row = dt.Rows.Add(Nothing, "Ann", 5, Nothing)

        Assert.Equal(1, Save(procedure(QueryTypeOptions.InsertQuery, "procedures_ins(?, ?, ?, ?, ?)"), row))
        ' Key and version come back from the INOUT arguments of the procedure.
        Assert.Equal(1, CInt(row("id")))
        Assert.Equal(1, CInt(row("ver")))
        row.AcceptChanges()
        row("score") = 6
        Assert.Equal(1, Save(procedure(QueryTypeOptions.UpdateQuery, "procedures_upd(?, ?, ?, ?, ?)"), row))
        ' The update procedure raised ver from 1 to 2, and the new value was copied back into the
        ' row.
        Assert.Equal(2, CInt(row("ver")))
        Assert.Equal(6, CInt(Scalar("SELECT score FROM public.procedures WHERE ver = 2")))
        row.AcceptChanges()
        row.Delete()
        Assert.Equal(1, Save(procedure(QueryTypeOptions.DeleteQuery, "procedures_del(?, ?, ?)"), row))
        Assert.Equal(0L, CLng(Scalar("SELECT count(*) FROM public.procedures")))
    End Sub

    <Fact>
    Public Sub TransactionRollbackUndoesTheSaveAndCommitKeepsIt()
        NewTable("transactional")
        Dim dt = Load(Item, "transactional")
        For Each commit In {False, True}
            Using conn = Item.CreateBlankDbConnection()
                conn.Open()
                ' The transaction is begun on a connection the test owns and stored under the key
                ' that the query names, so the save runs on that connection inside it.
                Item.Transactions("tx") = conn.BeginTransaction()
                Dim qi = Info("transactional", QueryTypeOptions.InsertQuery)
                qi.IsTransactional = True
                qi.TransactionKey = "tx"

                Assert.Equal(1, Save(qi, dt.Rows.Add(Nothing, "Ann", 5, 1)))
                If commit Then Item.Transactions("tx").Commit() Else Item.Transactions("tx").Rollback()
                ' Caching is ended while the transaction's connection is still open, before the
                ' Using block disposes it.
                Item.EndUpdateCommandCaching(dt, True)
            End Using
            ' The table is kept across both passes. The rolled-back row never lands, so the count
            ' is 0 after rollback and 1 after commit.
            Assert.Equal(If(commit, 1L, 0L), CLng(Scalar("SELECT count(*) FROM public.transactional")))
        Next
    End Sub

    <Fact>
    Public Sub EndUpdateCommandCachingClosesTheConnectionAndTheNextSaveConnectsAgain()
        NewTable("cached")
        ' Tagging the connection string lets the test count this item's server sessions by name.
        Dim item As New Db2DataSourceItem("db2", ConnectionString & ";pqopt={application_name=cached}", OdbcFactory.Instance)
        Dim dt = Load(item, "cached")
        Dim connected = "SELECT count(*) FROM pg_stat_activity WHERE application_name = 'cached'"

        Assert.Equal(1, item.UpdateRow(Info("cached", QueryTypeOptions.InsertQuery), dt.Rows.Add(Nothing, "Ann", 5, 1), Nothing, Nothing))
        Assert.NotEqual(0L, CLng(Scalar(connected)))
        item.EndUpdateCommandCaching(dt, False)
        ' Polls up to 50 times, 100 ms apart (about 5 seconds), for the session count to reach
        ' zero.
        For wait = 1 To 50
            If CLng(Scalar(connected)) = 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal(0L, CLng(Scalar(connected)))

        ' After caching has ended, a save must connect again on its own.
        Assert.Equal(1, item.UpdateRow(Info("cached", QueryTypeOptions.InsertQuery), dt.Rows.Add(Nothing, "Bo", 6, 1), Nothing, Nothing))
        Assert.Equal(2L, CLng(Scalar("SELECT count(*) FROM public.cached")))
    End Sub

    <Fact>
    Public Sub GetDatabaseNameReadsTheInitialCatalog()
        ' The name is expected to come from the catalog in the connection string.
        Assert.Equal("db2standin", Item.GetDatabaseName())
    End Sub

End Class
