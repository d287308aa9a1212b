Imports MiscSupport
Imports MySql.Data.MySqlClient

Module Program

    Sub Main(args As String())
        ' The connection string is the first command-line argument; running with no arguments
        ' fails here with an IndexOutOfRangeException.
        Dim db As New MySqlDatabase With {.ConnectionString = args(0)}
        db.ExecuteNonQuery("CREATE TABLE IF NOT EXISTS example_people (id INT PRIMARY KEY, name VARCHAR(40))", CommandType.Text)
        ' Emptying the table first lets the program run again without hitting the primary key on
        ' ids 1 and 2.
        db.ExecuteNonQuery("DELETE FROM example_people", CommandType.Text)

        For Each person In {(1, "Ann"), (2, "Bob")}
            ' Each id and name goes in as a parameter value rather than as text joined into the
            ' SQL.
            db.ExecuteNonQuery("INSERT INTO example_people VALUES (@id, @name)", CommandType.Text,
                               {New MySqlParameter("@id", person.Item1), New MySqlParameter("@name", person.Item2)})
        Next

        For Each row As DataRow In db.FillDatatable("SELECT id, name FROM example_people ORDER BY id").Rows
            Console.WriteLine($"{row("id")}: {row("name")}")
        Next

        ' Encrypt and Decrypt take the same passphrase, so the second line prints the original
        ' note.
        Dim secret = StringCipher.Encrypt("a secret note", "passphrase")
        Console.WriteLine($"encrypted: {secret}")
        Console.WriteLine($"decrypted: {StringCipher.Decrypt(secret, "passphrase")}")
    End Sub
End Module
