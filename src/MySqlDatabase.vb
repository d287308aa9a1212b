Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.Text

''' <summary>
''' Wraps MySQL access so each call builds its own connection and command from the current
''' connection string, runs one operation and tears everything down before returning. The reader
''' methods are the exception: they hand ownership of the open connection to the returned reader.
''' ExecuteNonQuery and ExecuteScalar run inside a transaction that commits on success and rolls
''' back on any exception before rethrowing it. There are two calling styles: command text with
''' explicit MySqlParameter objects, or a stored procedure name whose parameters are fetched from
''' the server and filled by position from plain values, with the first derived parameter's value
''' reported through returnValue. The remaining methods load results into DataTable or DataSet
''' objects, push DataSet changes back to the server, or run script files batch by batch.
''' </summary>
Public NotInheritable Class MySqlDatabase

    ''' <summary>
    ''' Default connection string; every method reads the value current at call time, so setting
    ''' ConnectionString affects only later calls.
    ''' </summary>
    Private _connectionString As String = "Server=mysql.example;Database=importdb;Uid=appuser;Pwd=YOUR_PASSWORD"

    Public Property ConnectionString As String
        Get
            Return _connectionString
        End Get

        Set(value As String)
            _connectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Adds the given parameter objects themselves, in array order, to the command; Nothing means
    ''' the command runs with no parameters.
    ''' </summary>
    Private Sub AssignParameters(ByVal cmd As MySqlCommand, ByVal cmdParameters() As MySqlParameter)
        If cmdParameters Is Nothing Then
            Return
        End If

        For Each param As MySqlParameter In cmdParameters
            cmd.Parameters.Add(param)
        Next
    End Sub

    ''' <summary>
    ''' Fills parameters already derived from a stored procedure with values by position, skipping
    ''' Output and ReturnValue directions, which the server supplies; InputOutput parameters still
    ''' take a value.
    ''' </summary>
    Private Sub AssignParameters(ByVal cmd As MySqlCommand, ByVal parameterValues() As Object)
        ' The count must match exactly; for a procedure with IN a, IN b, OUT c the count is 2, so
        ' values (5, "x") set a=5 and b="x", while one or three values throw before anything runs.
        If cmd.Parameters.Cast(Of MySqlParameter).Count(Function(p) p.Direction <> ParameterDirection.Output AndAlso p.Direction <> ParameterDirection.ReturnValue) <> parameterValues.Length Then
            Throw New ApplicationException("Stored procedure's parameters and parameter values does not match.")
        End If

        ' Starts at zero and advances only on parameters that took a value, so it indexes
        ' parameterValues while the loop walks all parameters.
        Dim i As Integer
        For Each param As MySqlParameter In cmd.Parameters
            If param.Direction <> ParameterDirection.Output AndAlso param.Direction <> ParameterDirection.ReturnValue Then
                param.Value = parameterValues(i)
                i += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs text or a stored procedure with caller-built parameters and returns the affected-row
    ''' count reported by the provider.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal cmd As String, ByVal cmdType As CommandType, Optional ByVal parameters() As MySqlParameter = Nothing) As Integer
        Dim connection As MySqlConnection = Nothing
        Dim transaction As MySqlTransaction = Nothing
        Dim command As MySqlCommand = Nothing
        Dim retval As Integer = -1

        Try
            connection = New MySqlConnection(_connectionString)
            command = New MySqlCommand(cmd, connection)
            ' Zero removes the command time limit, so long statements wait until the server
            ' finishes.
            command.CommandTimeout = 0
            command.CommandType = cmdType
            AssignParameters(command, parameters)

            connection.Open()
            ' The transaction can begin only once the connection is open, and the command must be
            ' enlisted in it before execution.
            transaction = connection.BeginTransaction()
            command.Transaction = transaction
            retval = command.ExecuteNonQuery()
            transaction.Commit()
        Catch ex As Exception
            ' Failures during construction, parameter binding or Open happen before a transaction
            ' exists, so there is nothing to roll back.
            If transaction IsNot Nothing Then
                transaction.Rollback()
            End If

            Throw ex
        Finally
            ' Cleanup runs on success and failure alike; the connection is closed only if Open got
            ' that far.
            If connection IsNot Nothing AndAlso connection.State = ConnectionState.Open Then
                connection.Close()
            End If

            If command IsNot Nothing Then
                command.Dispose()
            End If

            If transaction IsNot Nothing Then
                transaction.Dispose()
            End If
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Stored-procedure form: parameter definitions are read from the server, values are matched to
    ''' them by position, and the first derived parameter's value is passed back through
    ''' returnValue.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal spname As String, ByRef returnValue As Integer, ParamArray parameterValues() As Object) As Integer
        Dim connection As MySqlConnection = Nothing
        Dim transaction As MySqlTransaction = Nothing
        Dim command As MySqlCommand = Nothing
        Dim retval As Integer = -1

        Try
            connection = New MySqlConnection(_connectionString)
            command = New MySqlCommand(spname, connection)
            command.CommandTimeout = 0
            command.CommandType = CommandType.StoredProcedure

            connection.Open()
            ' DeriveParameters queries the server for the procedure's parameter list, so it needs
            ' the open connection and must come before AssignParameters, which relies on that
            ' list.
            MySqlCommandBuilder.DeriveParameters(command)

            AssignParameters(command, parameterValues)

            transaction = connection.BeginTransaction()
            command.Transaction = transaction
            retval = command.ExecuteNonQuery()
            ' Reads the first derived parameter as the procedure's status; if it holds DBNull,
            ' CInt throws and the catch block rolls the work back.
            returnValue = CInt(command.Parameters(0).Value)
            transaction.Commit()
        Catch ex As Exception
            If transaction IsNot Nothing Then
                transaction.Rollback()
            End If

            Throw ex
        Finally
            If connection IsNot Nothing AndAlso connection.State = ConnectionState.Open Then
                connection.Close()
            End If

            If command IsNot Nothing Then
                command.Dispose()
            End If

            If transaction IsNot Nothing Then
                transaction.Dispose()
            End If
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Same flow as the text form of ExecuteNonQuery but returns the first column of the first row,
    ''' or Nothing when no row comes back.
    ''' </summary>
    Public Function ExecuteScalar(ByVal cmd As String, ByVal cmdType As CommandType, Optional ByVal parameters() As MySqlParameter = Nothing) As Object
        Dim connection As MySqlConnection = Nothing
        Dim transaction As MySqlTransaction = Nothing
        Dim command As MySqlCommand = Nothing
        Dim value As Object = Nothing

        Try
            connection = New MySqlConnection(_connectionString)
            command = New MySqlCommand(cmd, connection)
            command.CommandTimeout = 0
            command.CommandType = cmdType
            AssignParameters(command, parameters)

            connection.Open()
            transaction = connection.BeginTransaction()
            command.Transaction = transaction
            value = command.ExecuteScalar()
            transaction.Commit()
        Catch ex As Exception
            If transaction IsNot Nothing Then
                transaction.Rollback()
            End If

            Throw ex
        Finally
            If connection IsNot Nothing AndAlso connection.State = ConnectionState.Open Then
                connection.Close()
            End If

            If command IsNot Nothing Then
                command.Dispose()
            End If

            If transaction IsNot Nothing Then
                transaction.Dispose()
            End If
        End Try

        Return value
    End Function

    ''' <summary>
    ''' Stored-procedure form of ExecuteScalar; parameter derivation, binding and returnValue work
    ''' as in the stored-procedure ExecuteNonQuery.
    ''' </summary>
    Public Function ExecuteScalar(ByVal spname As String, ByRef returnValue As Integer, ParamArray parameterValues() As Object) As Object
        Dim connection As MySqlConnection = Nothing
        Dim transaction As MySqlTransaction = Nothing
        Dim command As MySqlCommand = Nothing
        Dim value As Object = Nothing

        Try
            connection = New MySqlConnection(_connectionString)
            command = New MySqlCommand(spname, connection)
            command.CommandTimeout = 0
            command.CommandType = CommandType.StoredProcedure

            connection.Open()
            MySqlCommandBuilder.DeriveParameters(command)
            AssignParameters(command, parameterValues)

            transaction = connection.BeginTransaction()
            command.Transaction = transaction
            value = command.ExecuteScalar()
            ' Because this conversion comes before Commit, a failed conversion still rolls the
            ' transaction back.
            returnValue = CInt(command.Parameters(0).Value)
            transaction.Commit()
        Catch ex As Exception
            If transaction IsNot Nothing Then
                transaction.Rollback()
            End If

            Throw ex
        Finally
            If connection IsNot Nothing AndAlso connection.State = ConnectionState.Open Then
                connection.Close()
            End If

            If command IsNot Nothing Then
                command.Dispose()
            End If

            If transaction IsNot Nothing Then
                transaction.Dispose()
            End If
        End Try

        Return value
    End Function

    ''' <summary>
    ''' Runs without a transaction and leaves the connection open for the returned reader; the
    ''' caller must close the reader to release it.
    ''' </summary>
    Public Function ExecuteReader(ByVal cmd As String, ByVal cmdType As CommandType, Optional ByVal parameters() As MySqlParameter = Nothing) As MySqlDataReader
        Dim connection As MySqlConnection = Nothing
        Dim command As MySqlCommand = Nothing
        Dim reader As MySqlDataReader = Nothing

        Try
            connection = New MySqlConnection(_connectionString)
            command = New MySqlCommand(cmd, connection)
            command.CommandTimeout = 0
            command.CommandType = cmdType
            AssignParameters(command, parameters)
            connection.Open()
            ' CloseConnection ties the connection's lifetime to the reader, which is why nothing
            ' here closes or disposes it.
            reader = command.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            Throw ex
        End Try

        Return reader
    End Function

    ''' <summary>
    ''' Stored-procedure reader; returnValue is taken from the first derived parameter right after
    ''' the reader opens.
    ''' </summary>
    Public Function ExecuteReader(ByVal spname As String, ByRef returnValue As Integer, ParamArray parameterValues() As Object) As IDataReader
        Dim connection As MySqlConnection = Nothing
        Dim command As MySqlCommand = Nothing
        Dim reader As MySqlDataReader = Nothing

        Try
            connection = New MySqlConnection(ConnectionString)
            command = New MySqlCommand(spname, connection)
            command.CommandTimeout = 0
            command.CommandType = CommandType.StoredProcedure
            connection.Open()
            MySqlCommandBuilder.DeriveParameters(command)

            AssignParameters(command, parameterValues)

            reader = command.ExecuteReader(CommandBehavior.CloseConnection)
            returnValue = CInt(command.Parameters(0).Value)
        Catch ex As Exception
            ' On failure no reader will take over the connection, so it is closed here before
            ' rethrowing.
            If connection IsNot Nothing Then
                connection.Close()
            End If

            Throw ex
        End Try

        Return reader
    End Function

    ''' <summary>
    ''' Loads the full result of a query into a new DataTable; the connection is released before
    ''' returning, so the table stays usable after the call.
    ''' </summary>
    Public Function FillDatatable(ByVal cmd As String, Optional ByVal cmdType As CommandType = CommandType.Text, Optional ByVal parameters() As MySqlParameter = Nothing) As DataTable
        Dim connection As MySqlConnection = Nothing
        Dim command As MySqlCommand = Nothing
        Dim reader As MySqlDataReader = Nothing
        Dim retval As New DataTable

        Try
            connection = New MySqlConnection(ConnectionString)
            command = New MySqlCommand(cmd, connection)
            command.CommandTimeout = 0
            command.CommandType = cmdType
            connection.Open()
            AssignParameters(command, parameters)
            reader = command.ExecuteReader()
            ' Load reads every row and builds the columns from the reader's schema, so the table
            ' is complete before the connection is closed on the next line.
            retval.Load(reader)
            connection.Close()
        Catch ex As Exception
            Throw ex
        Finally
            ' Dispose also closes the connection if Load failed part way.
            If connection IsNot Nothing Then
                connection.Dispose()
            End If

            If command IsNot Nothing Then
                command.Dispose()
            End If

            If reader IsNot Nothing Then
                reader.Dispose()
            End If
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Fills a DataSet with one table per result set the command returns, which the adapter names
    ''' Table, Table1 and so on.
    ''' </summary>
    Public Function FillDataset(ByVal cmd As String, ByVal cmdType As CommandType, Optional ByVal parameters() As MySqlParameter = Nothing) As DataSet
        Dim connection As MySqlConnection = Nothing
        Dim command As MySqlCommand = Nothing
        Dim adapter As MySqlDataAdapter = Nothing
        Dim retval As New DataSet

        Try
            connection = New MySqlConnection(_connectionString)
            command = New MySqlCommand(cmd, connection)
            ' Unlike the other methods, this one limits each command to 600 seconds.
            command.CommandTimeout = 600
            command.CommandType = cmdType
            AssignParameters(command, parameters)
            adapter = New MySqlDataAdapter(command)
            ' The adapter opens the closed connection itself and closes it again after filling, so
            ' no explicit Open is needed.
            adapter.Fill(retval)
        Catch ex As Exception
            Throw ex
        Finally
            If connection IsNot Nothing Then
                connection.Dispose()
            End If

            If command IsNot Nothing Then
                command.Dispose()
            End If

            If adapter IsNot Nothing Then
                adapter.Dispose()
            End If
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Pushes the pending changes of one table in ds to the server and returns how many rows were
    ''' affected; the three commands are bound to a new connection here and disposed when the call
    ''' ends, so callers must not reuse them.
    ''' </summary>
    Public Function ExecuteDataset(ByVal insertCmd As MySqlCommand, ByVal updateCmd As MySqlCommand, ByVal deleteCmd As MySqlCommand, ByVal ds As DataSet, ByVal srcTable As String) As Integer
        Dim connection As MySqlConnection = Nothing
        Dim adapter As MySqlDataAdapter = Nothing
        Dim retval As Integer = 0

        Try
            connection = New MySqlConnection(_connectionString)
            adapter = New MySqlDataAdapter()

            If insertCmd IsNot Nothing Then
                insertCmd.Connection = connection
                adapter.InsertCommand = insertCmd
            End If

            If updateCmd IsNot Nothing Then
                updateCmd.Connection = connection
                adapter.UpdateCommand = updateCmd
            End If

            If deleteCmd IsNot Nothing Then
                deleteCmd.Connection = connection
                adapter.DeleteCommand = deleteCmd
            End If

            ' Update chooses the command for each row by its RowState (Added, Modified, Deleted);
            ' a row whose state needs a command that was passed as Nothing makes Update throw.
            retval = adapter.Update(ds, srcTable)
        Catch ex As Exception
            Throw ex
        Finally
            If connection IsNot Nothing Then
                connection.Dispose()
            End If

            If insertCmd IsNot Nothing Then
                insertCmd.Dispose()
            End If

            If updateCmd IsNot Nothing Then
                updateCmd.Dispose()
            End If

            If deleteCmd IsNot Nothing Then
                deleteCmd.Dispose()
            End If

            If adapter IsNot Nothing Then
                adapter.Dispose()
            End If
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Runs a SQL file as a series of batches separated by lines reading GO, all on one open
    ''' connection and without a transaction, so batches that ran before a failing one stay applied.
    ''' </summary>
    Public Sub ExecuteScript(filename As String, Optional parameters() As MySqlParameter = Nothing)
        Dim fs As FileStream = Nothing
        Dim sr As StreamReader = Nothing
        Dim connection As MySqlConnection = Nothing
        Dim command As MySqlCommand = Nothing

        Try
            fs = New FileStream(filename, FileMode.Open, FileAccess.Read)
            sr = New StreamReader(fs)
            connection = New MySqlConnection(ConnectionString)
            command = connection.CreateCommand()
            connection.Open()

            While Not sr.EndOfStream
                Dim sqlBuffer As StringBuilder = New StringBuilder()

                While Not sr.EndOfStream
                    Dim sqlLine As String = sr.ReadLine()

                    ' The separator test ignores case and surrounding spaces: the lines "CREATE
                    ' TABLE t (id INT);", "  go ", "INSERT INTO t VALUES (1);" give two batches,
                    ' and the GO line itself is never sent.
                    If Not String.IsNullOrEmpty(sqlLine) AndAlso sqlLine.ToUpper().Trim() = "GO" Then
                        Exit While
                    End If

                    sqlBuffer.AppendLine(sqlLine)
                End While

                Dim sql = sqlBuffer.ToString()
                ' Consecutive GO lines, or a GO at the end of the file, produce blank batches that
                ' are skipped.
                If String.IsNullOrWhiteSpace(sql) Then
                    Continue While
                End If

                command.CommandText = sql
                command.CommandType = CommandType.Text
                ' Clearing first means the same parameter objects are attached afresh to every
                ' batch instead of being added again on top of the previous batch's set.
                command.Parameters.Clear()
                AssignParameters(command, parameters)
                command.ExecuteNonQuery()
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(connection) AndAlso connection.State = ConnectionState.Open Then
                connection.Close()
            End If

            If Not IsNothing(command) Then
                command.Dispose()

            End If

            ' The reader is closed before the underlying stream it reads from.
            If Not IsNothing(sr) Then
                sr.Close()
            End If

            If Not IsNothing(fs) Then
                fs.Close()
            End If
        End Try
    End Sub
End Class
