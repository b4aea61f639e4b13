' Stand-in for Oracle's managed data provider, which is not served to these machines and has no
' server here. It holds only the members that the two programs call and hands each call on to
' PostgreSQL through Npgsql.

Namespace Client

    Public Class OracleConnection
        Implements IDisposable
        Friend ReadOnly Connection As NpgsqlConnection

        ' Reads the programs' own "User Id=…;Password=…;Data Source=host:port/database;Pooling=…".
        Public Sub New(connectionString As String)
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each part In connectionString.Split(";"c)
                Dim equals = part.IndexOf("="c)
                If equals > 0 Then values(part.Substring(0, equals).Trim()) = part.Substring(equals + 1)
            Next
            ' A missing Data Source, or one without a colon before a slash, makes this throw.
            ' Oracle's own provider also takes TNS names and connect descriptors here.
            Dim source = values("Data Source")
            Dim slash = source.IndexOf("/"c)
            Dim colon = source.LastIndexOf(":"c, slash)
            Dim builder As New NpgsqlConnectionStringBuilder With {
                .Host = source.Substring(0, colon),
                .Port = CInt(source.Substring(colon + 1, slash - colon - 1)),
                .Database = source.Substring(slash + 1),
                .Username = values("User Id"),
                .Password = values("Password"),
                .Pooling = Not values.ContainsKey("Pooling") OrElse CBool(values("Pooling"))}
            Connection = New NpgsqlConnection(builder.ConnectionString)
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Function OpenAsync() As Task
            Return Connection.OpenAsync()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Public Class OracleParameterCollection
        Friend ReadOnly Names As New List(Of String)
        Friend ReadOnly Values As New List(Of Object)

        Public Sub Add(name As String, value As Object)
            Names.Add(name)
            Values.Add(value)
        End Sub
    End Class

    Public Class OracleCommand
        Implements IDisposable
        Private ReadOnly sql As String
        Private ReadOnly connection As OracleConnection
        Public ReadOnly Property Parameters As New OracleParameterCollection
        Public Property BindByName As Boolean

        Public Sub New(sql As String, connection As OracleConnection)
            Me.sql = sql
            Me.connection = connection
        End Sub

        ' The SQL runs as written but for a subquery's first rows taken by ROWNUM, which become a
        ' LIMIT on it. Without BindByName the values bind by position, as on Oracle. Strings go
        ' untyped, so the server converts them.
        Friend Function ToNpgsql() As NpgsqlCommand
            Dim position = 0
            Dim text = Regex.Replace(sql, "\)\s*WHERE\s+ROWNUM\s*<=\s*(:\w+)", ") ROWNUM_ROWS LIMIT $1", RegexOptions.IgnoreCase)
            text = Regex.Replace(text, ":(\w+)", Function(placeholder)
                                                     position += 1
                                                     Return If(BindByName, "@" & placeholder.Groups(1).Value, "@p" & position)
                                                 End Function)
            Dim command As New NpgsqlCommand(text, connection.Connection)
            For i = 0 To Parameters.Names.Count - 1
                Dim parameter As New NpgsqlParameter(If(BindByName, Parameters.Names(i), "p" & (i + 1)), Parameters.Values(i))
                If TypeOf Parameters.Values(i) Is String Then parameter.NpgsqlDbType = NpgsqlDbType.Unknown
                command.Parameters.Add(parameter)
            Next
            Return command
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using command = ToNpgsql()
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Async Function ExecuteNonQueryAsync() As Task(Of Integer)
            Using command = ToNpgsql()
                Return Await command.ExecuteNonQueryAsync()
            End Using
        End Function

        ''' <summary>
        ''' Frees nothing, unlike Oracle's OracleCommand, which releases its resources. Each Npgsql
        ''' command built by ToNpgsql is disposed where it is run.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OracleDataAdapter
        Public ReadOnly Property SelectCommand As OracleCommand

        Public Sub New(sql As String, connection As OracleConnection)
            SelectCommand = New OracleCommand(sql, connection)
        End Sub

        ''' <summary>
        ''' Needs the connection already open, because the reader runs on it as it is. Oracle's
        ''' adapter, like any DbDataAdapter, opens and closes a closed connection itself and returns
        ''' the number of rows it added.
        ''' </summary>
        Public Sub Fill(table As DataTable)
            Using command = SelectCommand.ToNpgsql(), reader = command.ExecuteReader()
                table.Load(reader)
            End Using
        End Sub
    End Class

End Namespace
