Imports System.IO
Imports MySql.Data.MySqlClient
Imports Xunit

' Runs against the MariaDB that .ci/run starts; MISCSUPPORT_DB holds its connection string.
Public Class MySqlDatabaseTests

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets this connection and a freshly
    ''' rebuilt schema from the constructor.
    ''' </summary>
    Private ReadOnly db As New MySqlDatabase With {.ConnectionString = Environment.GetEnvironmentVariable("MISCSUPPORT_DB")}

    Public Sub New()
        ' One multi-statement text command recreates everything, so each test starts with exactly
        ' ann (id 1) and bob (id 2). find_people declares its OUT parameter before its IN
        ' parameter. The table uses InnoDB, which makes the rollback test meaningful.
        db.ExecuteNonQuery("DROP TABLE IF EXISTS people; CREATE TABLE people (id INT PRIMARY KEY, name VARCHAR(20)) ENGINE=InnoDB;" &
                           "INSERT INTO people VALUES (1, 'ann'), (2, 'bob');" &
                           "DROP FUNCTION IF EXISTS add_one; CREATE FUNCTION add_one(n INT) RETURNS INT RETURN n + 1;" &
                           "DROP PROCEDURE IF EXISTS add_person; CREATE PROCEDURE add_person(IN person_id INT, IN person_name VARCHAR(20)) INSERT INTO people VALUES (person_id, person_name);" &
                           "DROP PROCEDURE IF EXISTS find_people; CREATE PROCEDURE find_people(OUT total INT, IN prefix VARCHAR(20)) " &
                           "BEGIN SELECT COUNT(*) INTO total FROM people; SELECT name FROM people WHERE name LIKE CONCAT(prefix, '%') ORDER BY id; END",
                           CommandType.Text)
    End Sub

    Private Function Names() As String
        ' Joins the names in id order with commas, e.g. "ann,bob" right after setup, so one string
        ' comparison checks the whole table.
        Return String.Join(",", db.FillDatatable("SELECT name FROM people ORDER BY id").AsEnumerable().Select(Function(r) r("name")))
    End Function

    <Fact>
    Public Sub ExecuteNonQueryWritesParameterValues()
        Dim count = db.ExecuteNonQuery("INSERT INTO people VALUES (@id, @name)", CommandType.Text,
                                       {New MySqlParameter("@id", 3), New MySqlParameter("@name", "cy")})
        ' The return value is the number of affected rows, and one inserted row gives 1.
        Assert.Equal(1, count)
        Assert.Equal("ann,bob,cy", Names())
    End Sub

    <Fact>
    Public Sub ExecuteNonQueryRollsBackTheWholeCallOnError()
        ' The DELETE runs first and only the INSERT into a nonexistent table fails. Both rows
        ' survive, so the whole call is expected to roll back as one unit.
        Assert.Throws(Of MySqlException)(Sub() db.ExecuteNonQuery("DELETE FROM people; INSERT INTO missing VALUES (1)", CommandType.Text))
        Assert.Equal("ann,bob", Names())
    End Sub

    <Fact>
    Public Sub ExecuteNonQueryOnRoutineHandsBackItsValue()
        Dim returnValue As Integer
        ' This overload takes a routine name, a ByRef result and then the input values.
        ' add_one(41) writes 42 into returnValue.
        db.ExecuteNonQuery("add_one", returnValue, 41)
        Assert.Equal(42, returnValue)
    End Sub

    <Fact>
    Public Sub RoutineTakesOneValueEachInputParameter()
        ' add_one has one input, so two values are rejected. add_person has two inputs, so two
        ' values insert cy.
        Assert.Throws(Of ApplicationException)(Sub() db.ExecuteNonQuery("add_one", 0, 1, 2))
        db.ExecuteNonQuery("add_person", 0, 3, "cy")
        Assert.Equal("ann,bob,cy", Names())
    End Sub

    <Fact>
    Public Sub ExecuteScalarReadsFirstValue()
        ' Only the first column of the first row comes back, typed as Object, hence Equal(Of
        ' Object).
        Assert.Equal(Of Object)("bob", db.ExecuteScalar("SELECT name FROM people WHERE id = @id", CommandType.Text, {New MySqlParameter("@id", 2)}))
    End Sub

    <Fact>
    Public Sub ExecuteScalarOnRoutineHandsBackOutValue()
        Dim returnValue As Integer
        ' The OUT parameter total receives the count of all rows (2), while prefix "b" makes bob
        ' the first value of the result set.
        Assert.Equal(Of Object)("bob", db.ExecuteScalar("find_people", returnValue, "b"))
        Assert.Equal(2, returnValue)
    End Sub

    <Fact>
    Public Sub ExecuteReaderReadsRows()
        ' Id greater than 0 matches both rows, so the third Read returns False.
        Using reader = db.ExecuteReader("SELECT name FROM people WHERE id > @id ORDER BY id", CommandType.Text, {New MySqlParameter("@id", 0)})
            Assert.True(reader.Read())
            Assert.Equal("ann", reader.GetString(0))
            Assert.True(reader.Read())
            Assert.Equal("bob", reader.GetString(0))
            Assert.False(reader.Read())
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteReaderOnRoutineReadsRows()
        Dim returnValue As Integer
        ' The prefix "a" matches only ann, so a second Read finds nothing.
        Using reader = db.ExecuteReader("find_people", returnValue, "a")
            Assert.True(reader.Read())
            Assert.Equal("ann", reader.GetString(0))
            Assert.False(reader.Read())
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteReaderOnRoutineReleasesItsConnectionOnError()
        ' With one pooled connection and a 3-second timeout, a connection leaked by the failed
        ' ExecuteReader would make the next ExecuteScalar time out instead of returning ann.
        Dim onePooled As New MySqlDatabase With {.ConnectionString = db.ConnectionString & ";Max Pool Size=1;Connection Timeout=3"}
        Assert.Throws(Of ApplicationException)(Sub() onePooled.ExecuteReader("add_one", 0, 1, 2))
        Assert.Equal(Of Object)("ann", onePooled.ExecuteScalar("SELECT name FROM people WHERE id = 1", CommandType.Text))
    End Sub

    <Fact>
    Public Sub FillDatasetGivesOneTableEachResult()
        ' Each statement's result becomes its own table: the first holds both names, and the
        ' second holds only id 2.
        Dim ds = db.FillDataset("SELECT name FROM people; SELECT id FROM people WHERE id = @id", CommandType.Text, {New MySqlParameter("@id", 2)})
        Assert.Equal(2, ds.Tables.Count)
        Assert.Equal(2, ds.Tables(0).Rows.Count)
        Assert.Equal(2, ds.Tables(1).Rows(0)("id"))
    End Sub

    <Fact>
    Public Sub ExecuteDatasetWritesChangesBack()
        Dim ds = db.FillDataset("SELECT id, name FROM people ORDER BY id", CommandType.Text)
        Dim table = ds.Tables(0)
        ' One edit, one delete and one add make three row changes, which is the count
        ' ExecuteDataset must report.
        table.Rows(0)("name") = "amy"
        table.Rows(1).Delete()
        table.Rows.Add(3, "cy")

        Dim insertCmd As New MySqlCommand("INSERT INTO people VALUES (@id, @name)")
        ' The last argument names the DataTable column that supplies the parameter value for each
        ' changed row.
        insertCmd.Parameters.Add("@id", MySqlDbType.Int32, 0, "id")
        insertCmd.Parameters.Add("@name", MySqlDbType.VarChar, 20, "name")
        Dim updateCmd As New MySqlCommand("UPDATE people SET name = @name WHERE id = @id")
        updateCmd.Parameters.Add("@id", MySqlDbType.Int32, 0, "id")
        updateCmd.Parameters.Add("@name", MySqlDbType.VarChar, 20, "name")
        Dim deleteCmd As New MySqlCommand("DELETE FROM people WHERE id = @id")
        deleteCmd.Parameters.Add("@id", MySqlDbType.Int32, 0, "id")

        ' The table name tells the update which table in the dataset to write back.
        Assert.Equal(3, db.ExecuteDataset(insertCmd, updateCmd, deleteCmd, ds, table.TableName))
        Assert.Equal("amy,cy", Names())
    End Sub

    <Fact>
    Public Sub ExecuteScriptRunsEachBatchWithTheParameters()
        Dim file = Path.GetTempFileName()
        ' "  go " and "GO" both separate batches, so case and surrounding spaces are ignored.
        ' Trace: delete all rows, insert id 5 named dee, then add 5 to get id 10.
        IO.File.WriteAllText(file, "DELETE FROM people" & vbLf & "  go " & vbLf & "INSERT INTO people VALUES (@id, 'dee')" & vbLf & "GO" & vbLf & "UPDATE people SET id = id + @id" & vbLf & "GO" & vbLf & vbLf)
        Try
            db.ExecuteScript(file, {New MySqlParameter("@id", 5)})
        Finally
            ' The temp file is removed even if the script throws.
            IO.File.Delete(file)
        End Try
        Assert.Equal(Of Object)("dee", db.ExecuteScalar("SELECT name FROM people WHERE id = 10", CommandType.Text))
    End Sub
End Class
