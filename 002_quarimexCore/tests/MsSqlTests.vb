Imports System.Data.SqlClient
Imports quarimex.Core.Sql
Imports Xunit

''' <summary>
''' Runs against the SQL Server stand-in (stubs/MsSqlServer) on 127.0.0.1:1433 with the seeded login.
''' </summary>
Public Class MsSqlTests

    ''' <summary>
    ''' This must match the database and login that the server is seeded with.
    ''' </summary>
    Private Const ConnectionString As String = "Data Source=127.0.0.1,1433;Initial Catalog=apsic;User Id=portal;Password=Portal2026;"

    ' A new table for each test, with two rows, one of them with NULLs.
    Private Shared Function NewTable() As String
        ' The "N" format has no hyphens, so the name is a valid identifier, and since it is unique
        ' per test no cleanup is needed.
        Dim name As String = "t_" & Guid.NewGuid().ToString("N")
        ' The column types cover integer, text, exact and floating numbers, a flag and a date, so
        ' each CLR type can be checked on the way back.
        MsSql.ExecuteNonQuery("CREATE TABLE " & name & " (id integer, name varchar(50), amount numeric(10,2), rate float, active boolean, since date)", ConnectionString)
        ' The second row has NULL in every column except id, which is what the DBNull check below
        ' needs.
        MsSql.ExecuteNonQuery("INSERT INTO " & name & " VALUES (1, 'Ana', 1500.25, 0.5, true, '2026-01-15'), (2, NULL, NULL, NULL, NULL, NULL)", ConnectionString)
        Return name
    End Function

    <Fact>
    Public Sub ExecuteNonQueryCountsTheRowsChanged()
        Dim table As String = NewTable()
        ' With no WHERE clause the UPDATE touches both rows, so the count is 2.
        Assert.Equal(2, MsSql.ExecuteNonQuery("UPDATE " & table & " SET rate = 1", ConnectionString))
        Assert.Equal(1, MsSql.ExecuteNonQuery("DELETE FROM " & table & " WHERE id = 2", ConnectionString))
        ' A statement that changes no rows, such as this DDL, reports -1, as
        ' SqlCommand.ExecuteNonQuery does.
        Assert.Equal(-1, MsSql.ExecuteNonQuery("CREATE INDEX ON " & table & " (id)", ConnectionString))
    End Sub

    <Fact>
    Public Sub ExecuteQueryGivesTypedRowsOfBothKinds()
        Dim table As String = NewTable()
        ' ExecuteQuery fills the array that the caller passes in, so it starts as Nothing here.
        Dim rows() As Dictionary(Of String, Object) = Nothing
        MsSql.ExecuteQuery("SELECT * FROM " & table & " ORDER BY id", rows, ConnectionString)
        Assert.Equal(2, rows.Length)
        ' Equal(Of Object) compares boxed values, so each column must come back as its exact CLR
        ' type: Integer, String, Decimal, Double, Boolean and DateTime.
        Assert.Equal(Of Object)(1, rows(0)("id"))
        Assert.Equal(Of Object)("Ana", rows(0)("name"))
        Assert.Equal(Of Object)(1500.25D, rows(0)("amount"))
        Assert.Equal(Of Object)(0.5, rows(0)("rate"))
        Assert.Equal(Of Object)(True, rows(0)("active"))
        Assert.Equal(Of Object)(#1/15/2026#, rows(0)("since"))
        ' NULL comes back as DBNull.Value and not as Nothing.
        Assert.All({"name", "amount", "rate", "active", "since"}, Sub(column) Assert.Equal(Of Object)(DBNull.Value, rows(1)(column)))

        Dim tables() As Hashtable = Nothing
        MsSql.ExecuteQuery("SELECT name FROM " & table & " WHERE id = 1", tables, ConnectionString)
        Assert.Equal(Of Object)("Ana", Assert.Single(tables)("name"))
        MsSql.ExecuteQuery("SELECT name FROM " & table & " WHERE id = 3", tables, ConnectionString)
        ' A query that matches no rows gives an empty array, not Nothing.
        Assert.Empty(tables)
    End Sub

    <Fact>
    Public Sub ExecuteScalarGivesTheFirstValueFromTextOrACommand()
        Dim table As String = NewTable()
        Assert.Equal(2, MsSql.ExecuteScalar("SELECT count(*) FROM " & table, ConnectionString))
        Dim command As New SqlCommand("SELECT max(id) FROM " & table & " WHERE name = @name")
        command.Parameters.AddWithValue("@name", "Ana")
        Assert.Equal(1, MsSql.ExecuteScalar(command, ConnectionString))
        ' The helper detaches its connection from the caller's command once it is done, so the
        ' command can be reused.
        Assert.Null(command.Connection)
    End Sub

    <Fact>
    Public Sub ExecuteCommandRunsAPreparedCommandWithParameters()
        Dim table As String = NewTable()
        Dim command As New SqlCommand("SELECT id, name FROM " & table & " WHERE amount > @amount AND since = @since AND active = @active")
        command.Parameters.AddWithValue("@amount", 1000.5D)
        command.Parameters.AddWithValue("@since", #1/15/2026#)
        command.Parameters.AddWithValue("@active", True)

        Dim rows() As Dictionary(Of String, Object) = Nothing
        MsSql.ExecuteCommand(command, rows, ConnectionString)
        Assert.Equal(Of Object)("Ana", Assert.Single(rows)("name"))
        Assert.Null(command.Connection)

        Dim tables() As Hashtable = Nothing
        ' Changing one parameter and running the same command again shows that it stays reusable
        ' after the first run.
        command.Parameters("@amount").Value = 2000D
        MsSql.ExecuteCommand(command, tables, ConnectionString)
        Assert.Empty(tables)
        Assert.Null(command.Connection)
    End Sub

    <Fact>
    Public Sub FailuresRaiseSqlExceptionAndKeepTheCallersData()
        Dim kept() As Hashtable = {New Hashtable From {{"kept", 1}}}
        ' The failed query leaves the caller's array as it was, so the array is replaced only on
        ' success.
        Assert.Throws(Of SqlException)(Sub() MsSql.ExecuteQuery("SELEC 1", kept, ConnectionString))
        Assert.Equal(Of Object)(1, kept(0)("kept"))
        Dim command As New SqlCommand("SELECT * FROM missing_table WHERE id = @id")
        command.Parameters.AddWithValue("@id", 1)
        Assert.Throws(Of SqlException)(Sub() MsSql.ExecuteCommand(command, kept, ConnectionString))
        Assert.Equal(Of Object)(1, kept(0)("kept"))
        Assert.Null(command.Connection)
        ' The wrong password fails when the connection opens, and that also comes out as
        ' SqlException.
        Assert.Throws(Of SqlException)(Function() MsSql.ExecuteNonQuery("SELECT 1", ConnectionString.Replace("Portal2026", "wrong")))

        ' CommandTimeout is shared by every call, and SqlCommand rejects a negative value with
        ' ArgumentException; the Finally block restores 1800 so that later tests are not affected.
        MsSql.CommandTimeout = -1
        Try
            Assert.Throws(Of ArgumentException)(Function() MsSql.ExecuteScalar("SELECT 1", ConnectionString))
        Finally
            MsSql.CommandTimeout = 1800
        End Try
    End Sub

End Class
