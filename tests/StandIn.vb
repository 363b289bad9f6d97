''' <summary>
''' Reaches the DB2 stand-in (stubs/db2-standin.sh) directly, to make tables and read what
''' the item wrote; and builds the items and query descriptions that the tests share.
''' </summary>
Module StandIn

    Public ReadOnly ConnectionString As String = Environment.GetEnvironmentVariable("DB2_STANDIN_CONNECTION")

    Public Function NewItem() As Db2DataSourceItem
        Return New Db2DataSourceItem("db2", ConnectionString, OdbcFactory.Instance)
    End Function

    Public Function Scalar(ByVal Sql As String, ParamArray Values As Object()) As Object
        Using c As New OdbcConnection(ConnectionString), cmd As New OdbcCommand(Sql, c)
            For Each v In Values
                cmd.Parameters.AddWithValue("?", If(v, DBNull.Value))
            Next
            c.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Makes public.[Table] anew with an auto-increment key, and inserts rows given as
    ''' name, score, name, score, ...; each row starts at version 1.
    ''' </summary>
    Public Sub NewTable(ByVal Table As String, ParamArray Rows As Object())
        Scalar("DROP TABLE IF EXISTS public." & Table & " CASCADE; CREATE TABLE public." & Table &
               " (id serial PRIMARY KEY, name varchar(50), score integer, ver integer)")
        For i = 0 To Rows.Length - 1 Step 2
            Scalar("INSERT INTO public." & Table & " (name, score, ver) VALUES (?, ?, 1)", Rows(i), Rows(i + 1))
        Next
    End Sub

    Public Function Info(ByVal Table As String, ByVal QueryType As QueryTypeOptions, Optional ByVal Concurrency As ConcurrencyTypeOptions = ConcurrencyTypeOptions.None) As QueryInformation
        Dim qi As New QueryInformation With {.QueryType = QueryType, .TableSchema = "public", .TableName = Table,
            .PrimaryKeyFields = {"id"}, .PrimaryKeyFieldIsAutoInc = True, .ConcurrencyType = Concurrency}
        If QueryType <> QueryTypeOptions.SelectQuery AndAlso QueryType <> QueryTypeOptions.SelectTopQuery Then
            qi.Fields.AddRange({"name", "score"})
        End If
        If Concurrency = ConcurrencyTypeOptions.OptimisticRowVersion OrElse Concurrency = ConcurrencyTypeOptions.OptimisticTimeStamp Then
            qi.RowVersionFields.Add("ver")
        End If
        For Each f In {"id", "score", "ver"}
            qi.FieldDbTypes(f) = DbType.Int32
            qi.FieldLengths(f) = 4
        Next
        qi.FieldDbTypes("name") = DbType.String
        qi.FieldLengths("name") = 50
        Return qi
    End Function

    ''' <summary>
    ''' Runs a select as a caller does: the item's command, connection and adapter.
    ''' </summary>
    Public Function Query(ByVal Item As Db2DataSourceItem, ByVal QueryInfo As QueryInformation) As DataTable
        Dim dt As New DataTable()
        Using cmd = Item.CreateDbCommand(QueryInfo), adapter = Item.CreateBlankDbDataAdapter()
            cmd.Connection = Item.CreateBlankDbConnection()
            adapter.SelectCommand = cmd
            adapter.Fill(dt)
            cmd.Connection.Dispose()
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' All rows of a table, ordered by key, ready to be edited and saved.
    ''' </summary>
    Public Function Load(ByVal Item As Db2DataSourceItem, ByVal Table As String) As DataTable
        Dim qi = Info(Table, QueryTypeOptions.SelectQuery)
        qi.OrderByFields.Add("id")
        Return Query(Item, qi)
    End Function

End Module
