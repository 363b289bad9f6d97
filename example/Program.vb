''' <summary>
''' Saves a few rows through Db2DataSourceItem.UpdateRow, then queries them back, on the
''' database that DB2_STANDIN_CONNECTION names (stubs/db2-standin.sh sets it).
''' </summary>
Module Program

    ''' <summary>
    ''' One item serves every query and save below, and its connection string comes from the
    ''' environment, so the program runs against whichever database that variable names.
    ''' </summary>
    Private ReadOnly Item As New Db2DataSourceItem("example", Environment.GetEnvironmentVariable("DB2_STANDIN_CONNECTION"), OdbcFactory.Instance)

    ''' <summary>
    ''' Each call returns a fresh description, so the Fields and WhereStatements that Main adds to
    ''' one query never leak into another. The key id is marked auto-increment, so an insert leaves
    ''' it out and the row gets the generated value back.
    ''' </summary>
    Private Function Info(ByVal QueryType As QueryTypeOptions) As QueryInformation
        Dim qi As New QueryInformation With {.QueryType = QueryType, .TableSchema = "public", .TableName = "people",
            .PrimaryKeyFields = {"id"}, .PrimaryKeyFieldIsAutoInc = True}
        qi.FieldDbTypes("id") = DbType.Int32
        qi.FieldDbTypes("name") = DbType.String
        qi.FieldLengths("name") = 50
        qi.FieldDbTypes("age") = DbType.Int32
        Return qi
    End Function

    ''' <summary>
    ''' The adapter opens the closed connection for Fill and closes it afterwards. The Using block
    ''' disposes only the command and the adapter, so the connection is disposed by hand.
    ''' </summary>
    Private Function Query(ByVal QueryInfo As QueryInformation) As DataTable
        Dim people As New DataTable()
        Using cmd = Item.CreateDbCommand(QueryInfo), adapter = Item.CreateBlankDbDataAdapter()
            cmd.Connection = Item.CreateBlankDbConnection()
            adapter.SelectCommand = cmd
            adapter.Fill(people)
            cmd.Connection.Dispose()
        End Using
        Return people
    End Function

    Private Sub Print(ByVal Title As String, ByVal People As DataTable)
        Console.WriteLine(Title)
        For Each r As DataRow In People.Rows
            Console.WriteLine("  " & r("id").ToString() & " " & r("name").ToString() & " " & r("age").ToString())
        Next
    End Sub

    Sub Main()
        Using conn = Item.CreateBlankDbConnection(), cmd = conn.CreateCommand()
            conn.Open()
            cmd.CommandText = "DROP TABLE IF EXISTS public.people; CREATE TABLE public.people (id serial PRIMARY KEY, name varchar(50), age integer)"
            cmd.ExecuteNonQuery()
        End Using

        ' An empty select still returns the columns id, name and age in table order, so Rows.Add
        ' below can fill them by position.
        Dim people = Query(Info(QueryTypeOptions.SelectQuery))
        Dim insert = Info(QueryTypeOptions.InsertQuery)
        insert.Fields.AddRange({"name", "age"})
        For Each person In {("Ada", 36), ("Grace", 45), ("Alan", 41), ("Edsger", 72)}
            ' The key is left as Nothing because the database assigns it. The row is in the Added
            ' state, which makes UpdateRow insert it and then write the new id into it.
            Dim row = people.Rows.Add(Nothing, person.Item1, person.Item2)
            Item.UpdateRow(insert, row, Nothing, Nothing)
            Console.WriteLine("Inserted " & person.Item1 & " with key " & row("id").ToString())
        Next
        ' After this, every row is Unchanged, so the edit below marks only Grace as Modified.
        people.AcceptChanges()

        Dim update = Info(QueryTypeOptions.UpdateQuery)
        update.Fields.AddRange({"name", "age"})
        people.Rows(1)("age") = 46
        Console.WriteLine("Updated Grace: " & Item.UpdateRow(update, people.Rows(1), Nothing, Nothing).ToString() & " row")

        ' A deleted row stays in Rows until changes are accepted, so Rows(3) can still be handed
        ' to UpdateRow.
        people.Rows(3).Delete()
        Console.WriteLine("Deleted Edsger: " & Item.UpdateRow(Info(QueryTypeOptions.DeleteQuery), people.Rows(3), Nothing, Nothing).ToString() & " row")
        Item.EndUpdateCommandCaching(people, False)

        Dim older = Info(QueryTypeOptions.SelectQuery)
        ' Only Grace (46) and Alan (41) remain above 40, so ordering by name prints Alan first,
        ' then Grace.
        older.WhereStatements.Add(New WhereStatement With {.Fields = {"age"}, .Values = New List(Of Object) From {40}, .StatementType = WhereStatementTypeOptions.GreaterThan})
        older.OrderByFields.Add("name")
        Print("Older than 40, by name:", Query(older))

        Dim youngest = Info(QueryTypeOptions.SelectTopQuery)
        youngest.OrderByFields.Add("age")
        ' Ordered by age, the first two rows are Ada (36) and Alan (41).
        youngest.TopRowCount = 2
        Print("The 2 youngest:", Query(youngest))
    End Sub

End Module
