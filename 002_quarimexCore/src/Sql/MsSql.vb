' Runs SQL Server statements and returns the results as plain .NET values, opening a new
' connection from the given connection string on every call and closing and disposing it before
' returning. The query methods copy every row into a dictionary or Hashtable keyed by column name
' and hand back an array of them through a ByRef parameter, while the non-query and scalar methods
' return an Integer. The string-based methods build their own command and apply the shared
' CommandTimeout. The SqlCommand-based overloads take a command the caller has prepared, attach a
' fresh connection to it and detach it afterwards. Every Catch block runs the same cleanup as the
' success path and then rethrows, so errors reach the caller.
Imports System.Data.SqlClient
Namespace Sql
''' <summary>
''' Every member is Shared and the constructor is private, so the class is never instantiated and
''' the only state is the one shared timeout.
''' </summary>
Public NotInheritable Class MsSql

#Region "Contructor, Fields and Properties"
    ''' <summary>
    ''' This value is in seconds, so 1800 is 30 minutes. There is one value for the whole process.
    ''' </summary>
    Private Shared _commandTimeout As Integer = 1800

    ''' <summary>
    ''' A change applies to every later call of ExecuteNonQuery, ExecuteQuery and the string
    ''' ExecuteScalar, from any caller. The SqlCommand overloads keep whatever timeout is already
    ''' set on the command passed in. There is no range check here, so the value goes straight to
    ''' SqlCommand.CommandTimeout, which rejects negative numbers and treats 0 as no limit.
    ''' </summary>
    Public Shared Property CommandTimeout() As Integer
        Get
            Return _commandTimeout
        End Get
        Set(ByVal value As Integer)
            _commandTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' The private constructor blocks instances, because all access goes through the shared
    ''' methods.
    ''' </summary>
    Private Sub New()

    End Sub
#End Region

#Region "Method public shared ExecuteCommand(SqlComand, ref Dictionary<String,Object>, String)"
    ''' <summary>
    ''' Runs a command the caller built, with its own parameters, command type and timeout, and
    ''' returns every row through returnedData. The caller still owns the command: it is not
    ''' disposed here, and it leaves with Connection set to Nothing. If anything throws,
    ''' returnedData keeps its previous value.
    ''' </summary>
    Public Shared Sub ExecuteCommand(ByVal sqlCommand As SqlCommand, ByRef returnedData() As Dictionary(Of String, Object), ByVal connectionString As String)

        ' These are declared outside the Try so that the Catch block can close whatever was opened
        ' before the failure.
        Dim reader As SqlDataReader = Nothing
        Dim data As List(Of Dictionary(Of String, Object)) = Nothing

        Try
            ' Create the object that will stored the values
            data = New List(Of Dictionary(Of String, Object))

            ' 1. Open SqlConnection
            sqlCommand.Connection = New SqlConnection(connectionString)
            ' Any connection already on the command is replaced by this new one. A bad connection
            ' string or an unreachable server fails here or in the constructor above, and the
            ' failure goes to the Catch.
            sqlCommand.Connection.Open()

            ' 2. Exeute rdr
            reader = sqlCommand.ExecuteReader(CommandBehavior.CloseConnection)

            ' 3. Create table
            If reader.HasRows Then

                ' FieldCount minus one is the last column index. For a query returning Id, Name
                ' and Total, fieldCount is 2 and columnNames holds indexes 0 to 2. The names are
                ' read once, not once per row.
                Dim fieldCount As Integer = reader.FieldCount - 1
                Dim columnNames(fieldCount) As String
                Dim j, i As Integer

                For j = 0 To fieldCount
                    columnNames(j) = reader.GetName(j)
                Next

                ' 4. Traverse through rows
                While reader.Read
                    Dim valueTable As New Dictionary(Of String, Object)
                    For i = 0 To fieldCount
                        ' Each value is stored as GetValue returns it, so a SQL NULL arrives as
                        ' DBNull.Value, not Nothing. If two result columns share a name, Add
                        ' throws on the second one, which aborts the whole call.
                        valueTable.Add(columnNames(i), reader.GetValue(i))
                    Next
                    data.Add(valueTable)
                    valueTable = Nothing
                End While
            End If

            ' 5. Close Reader
            If reader IsNot Nothing Then
                ' The reader was opened with CommandBehavior.CloseConnection, so closing it also
                ' closes the connection. The Close further down is then a no-op, and Dispose
                ' releases the object.
                If Not reader.IsClosed Then reader.Close()
                reader = Nothing
            End If
            ' 6. Close Connection
            If sqlCommand IsNot Nothing AndAlso sqlCommand.Connection IsNot Nothing Then
                Call sqlCommand.Connection.Close()
                Call sqlCommand.Connection.Dispose()
                ' Detaching the connection leaves the caller's command ready for another call,
                ' which will attach its own new connection.
                sqlCommand.Connection = Nothing
            End If
            ' 7. Set the returned parameter
            returnedData = data.ToArray
            ' 8. release sources
            data.Clear()
            ' ToArray has already copied the row references, so clearing the list does not empty
            ' returnedData. A query with no rows still yields a zero-length array, never Nothing.
            data = Nothing

        Catch ex As Exception
            ' 5. Close the reader
            If reader IsNot Nothing Then
                ' This cleanup mirrors the success path. The reader or connection may still be
                ' Nothing if the failure happened before it was created.
                If Not reader.IsClosed Then reader.Close()
                reader = Nothing
            End If

            ' 6. Close Connection
            If sqlCommand IsNot Nothing AndAlso sqlCommand.Connection IsNot Nothing Then
                Call sqlCommand.Connection.Close()
                Call sqlCommand.Connection.Dispose()
                sqlCommand.Connection = Nothing
            End If

            ' 7. Clear data
            If data IsNot Nothing Then
                data.Clear()
            End If
            data = Nothing
            ' Throw with no argument rethrows the original exception with its stack trace.
            ' returnedData is never assigned on this path.
            Throw

        End Try

    End Sub
#End Region

#Region "Method public shared ExecuteCommand(SqlCommand, ref Hashtable, String)"
    ''' <summary>
    ''' This works the same way as the Dictionary overload, except that each row is a non-generic
    ''' Hashtable, so keys and values are Object and callers cast the values themselves.
    ''' </summary>
    Public Shared Sub ExecuteCommand(ByVal sqlCommand As SqlCommand, ByRef returnedData() As Hashtable, ByVal connectionString As String)

        Dim reader As SqlDataReader = Nothing
        Dim data As List(Of Hashtable) = Nothing

        Try
            ' Create the object that will stored the values
            data = New List(Of Hashtable)

            ' 1. Open SqlConnection
            sqlCommand.Connection = New SqlConnection(connectionString)
            sqlCommand.Connection.Open()

            ' 2. Exeute rdr
            reader = sqlCommand.ExecuteReader(CommandBehavior.CloseConnection)

            ' 3. Create table
            If reader.HasRows Then

                Dim fieldCount As Integer = reader.FieldCount - 1
                Dim columnNames(fieldCount) As String
                Dim j, i As Integer

                For j = 0 To fieldCount
                    columnNames(j) = reader.GetName(j)
                Next

                ' 4. Traverse through rows
                While reader.Read
                    Dim valueTable As New Hashtable
                    For i = 0 To fieldCount
                        ' Hashtable.Add also throws on a repeated column name. Unlike the
                        ' Dictionary rows, reading a column name that is not in a result row gives
                        ' Nothing instead of throwing.
                        valueTable.Add(columnNames(i), reader.GetValue(i))
                    Next
                    data.Add(valueTable)
                    valueTable = Nothing
                End While
            End If

            ' 5. Close Reader
            If reader IsNot Nothing Then
                If Not reader.IsClosed Then reader.Close()
                reader = Nothing
            End If

            ' 6. Close Connection
            If sqlCommand IsNot Nothing AndAlso sqlCommand.Connection IsNot Nothing Then
                Call sqlCommand.Connection.Close()
                Call sqlCommand.Connection.Dispose()
                sqlCommand.Connection = Nothing
            End If
            ' 7. Set the returned parameter
            returnedData = data.ToArray
            ' 8. release sources
            data.Clear()
            data = Nothing

        Catch ex As Exception
            ' 5. Close the reader
            If reader IsNot Nothing Then
                If Not reader.IsClosed Then reader.Close()
                reader = Nothing
            End If

            ' 6. Close Connection
            If sqlCommand IsNot Nothing AndAlso sqlCommand.Connection IsNot Nothing Then
                Call sqlCommand.Connection.Close()
                Call sqlCommand.Connection.Dispose()
                sqlCommand.Connection = Nothing
            End If

            ' 7. Clear data
            If data IsNot Nothing Then
                data.Clear()
            End If
            data = Nothing
            ' The original exception is rethrown after cleanup, and returnedData keeps its
            ' previous value.
            Throw

        End Try

    End Sub
#End Region

#Region "Method public shared ExecuteNonQuery(String, String)"
    ''' <summary>
    ''' Sends the statement text unchanged, with no parameters, and returns what
    ''' SqlCommand.ExecuteNonQuery reports. That is the number of rows affected by INSERT, UPDATE or
    ''' DELETE, and -1 for other statements or when SET NOCOUNT ON is in effect.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ByVal sqlStatement As String, ByVal connectionString As String) As Integer

        ' These are declared before the Try so that the Catch can dispose whichever of them
        ' exists.
        Dim sqlCon As SqlConnection = Nothing
        Dim sqlCmd As SqlCommand = Nothing
        Dim rows As Integer

        Try

            ' 1. Open the connection
            sqlCon = New SqlConnection(connectionString)
            sqlCon.Open()

            ' 2. Create command
            sqlCmd = New SqlCommand(sqlStatement, sqlCon)
            ' Applies the shared timeout: 1800 seconds unless some caller has changed
            ' CommandTimeout.
            sqlCmd.CommandTimeout = CommandTimeout

            ' 3. Execute command
            rows = sqlCmd.ExecuteNonQuery

            ' 4. Close reader
            If sqlCmd IsNot Nothing Then
                ' The command is disposed first, then the connection it ran on is closed and
                ' disposed.
                Call sqlCmd.Dispose()
                sqlCmd = Nothing
            End If

            ' 5. Close connection
            If sqlCon IsNot Nothing Then
                Call sqlCon.Close()
                Call sqlCon.Dispose()
                sqlCon = Nothing
            End If

            ' 6. Returned values
            Return rows

        Catch
            ' 4. Close reader
            If sqlCmd IsNot Nothing Then
                Call sqlCmd.Dispose()
                sqlCmd = Nothing
            End If

            ' 5. Close connection
            If sqlCon IsNot Nothing Then
                Call sqlCon.Close()
                Call sqlCon.Dispose()
                sqlCon = Nothing
            End If

            ' The original exception is rethrown once both objects are released.
            Throw
        End Try

    End Function
#End Region

#Region "Method public shared ExecuteQuery(String, ref Dictionary(Of String,Object)(), String)"
    ''' <summary>
    ''' Builds its own command from the statement text, applies the shared timeout and returns all
    ''' rows as dictionaries keyed by column name through returnedData. returnedData stays unchanged
    ''' if anything throws.
    ''' </summary>
    Public Shared Sub ExecuteQuery(ByVal sqlStatement As String, ByRef returnedData() As Dictionary(Of String, Object), ByVal connectionString As String)
        Dim sqlCon As SqlConnection = Nothing
        Dim sqlDr As SqlDataReader = Nothing
        Dim data As List(Of Dictionary(Of String, Object)) = Nothing
        Dim sqlCmd As SqlCommand = Nothing

        data = Nothing

        Try
            data = New List(Of Dictionary(Of String, Object))

            ' 1. Open the connection
            sqlCon = New SqlConnection(connectionString)
            sqlCon.Open()

            ' 2. Create command
            sqlCmd = New SqlCommand(sqlStatement, sqlCon)
            sqlCmd.CommandTimeout = CommandTimeout

            ' 3. Execute command
            sqlDr = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)

            ' 4. Close reader
            If sqlCmd IsNot Nothing Then
                ' Disposing the command here does not close the reader it produced, so rows can
                ' still be read below. Clearing the variable stops the Catch from disposing it a
                ' second time.
                Call sqlCmd.Dispose()
                sqlCmd = Nothing
            End If

            ' 5. Create table
            If sqlDr.HasRows Then

                Dim fieldCount As Integer = sqlDr.FieldCount - 1
                Dim columnNames(fieldCount) As String
                Dim j, i As Integer

                For j = 0 To fieldCount
                    columnNames(j) = sqlDr.GetName(j)
                Next

                ' 6. Traverse through rows
                While sqlDr.Read
                    Dim valueTable As New Dictionary(Of String, Object)
                    For i = 0 To fieldCount
                        valueTable.Add(columnNames(i), sqlDr.GetValue(i))
                    Next
                    data.Add(valueTable)
                    valueTable = Nothing
                End While
            End If

            ' 7. Close reader
            If sqlDr IsNot Nothing Then
                ' Because of CloseConnection, closing the reader also closes sqlCon. The Close
                ' call that follows is harmless, and Dispose frees the connection.
                If Not sqlDr.IsClosed Then Call sqlDr.Close()
                sqlDr = Nothing
            End If

            ' 6. Close connection
            If sqlCon IsNot Nothing Then
                Call sqlCon.Close()
                Call sqlCon.Dispose()
                sqlCon = Nothing
            End If
            ' 7. Set the returned parameter
            returnedData = data.ToArray
            ' 8. release sources
            data.Clear()
            ' An empty result still yields a zero-length array, because the list was created
            ' before the query ran.
            data = Nothing

        Catch
            ' 4. Close command
            If sqlCmd IsNot Nothing Then
                Call sqlCmd.Dispose()
                sqlCmd = Nothing
            End If

            ' 7. Close reader
            If sqlDr IsNot Nothing Then
                If Not sqlDr.IsClosed Then Call sqlDr.Close()
                sqlDr = Nothing
            End If

            ' 6. Close connection
            If sqlCon IsNot Nothing Then
                Call sqlCon.Close()
                Call sqlCon.Dispose()
                sqlCon = Nothing
            End If

            ' On failure any rows already read are dropped; the caller never receives a partial
            ' result.
            If data IsNot Nothing Then data.Clear()
            data = Nothing


            Throw
        End Try
    End Sub
#End Region

#Region "Method public shared ExecuteQuery(String, ref Hashtable(), String)"
    ''' <summary>
    ''' This is the same flow as the Dictionary ExecuteQuery, but each row is a Hashtable. Missing
    ''' keys therefore read as Nothing instead of throwing.
    ''' </summary>
    Public Shared Sub ExecuteQuery(ByVal sqlStatement As String, ByRef returnedData() As Hashtable, ByVal connectionString As String)
        Dim sqlCon As SqlConnection = Nothing
        Dim sqlDr As SqlDataReader = Nothing
        Dim data As List(Of Hashtable) = Nothing
        Dim sqlCmd As SqlCommand = Nothing

        data = Nothing

        Try
            data = New List(Of Hashtable)

            ' 1. Open the connection
            sqlCon = New SqlConnection(connectionString)
            sqlCon.Open()

            ' 2. Create command
            sqlCmd = New SqlCommand(sqlStatement, sqlCon)
            sqlCmd.CommandTimeout = CommandTimeout

            ' 3. Execute command
            sqlDr = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)

            ' 4. Close reader
            If sqlCmd IsNot Nothing Then
                Call sqlCmd.Dispose()
                sqlCmd = Nothing
            End If

            ' 5. Create table
            If sqlDr.HasRows Then

                Dim fieldCount As Integer = sqlDr.FieldCount - 1
                Dim columnNames(fieldCount) As String
                Dim j, i As Integer

                For j = 0 To fieldCount
                    columnNames(j) = sqlDr.GetName(j)
                Next

                ' 6. Traverse through rows
                While sqlDr.Read
                    Dim valueTable As New Hashtable
                    For i = 0 To fieldCount
                        ' A repeated column name makes Add throw here. A NULL column is stored as
                        ' DBNull.Value.
                        valueTable.Add(columnNames(i), sqlDr.GetValue(i))
                    Next
                    data.Add(valueTable)
                    valueTable = Nothing
                End While
            End If

            ' 7. Close reader
            If sqlDr IsNot Nothing Then
                If Not sqlDr.IsClosed Then Call sqlDr.Close()
                sqlDr = Nothing
            End If

            ' 6. Close connection
            If sqlCon IsNot Nothing Then
                Call sqlCon.Close()
                Call sqlCon.Dispose()
                sqlCon = Nothing
            End If

            ' 7. Set the returned parameter
            returnedData = data.ToArray
            ' 8. release sources
            data.Clear()
            data = Nothing

        Catch
            ' 4. Close command
            If sqlCmd IsNot Nothing Then
                Call sqlCmd.Dispose()
                sqlCmd = Nothing
            End If

            ' 7. Close reader
            If sqlDr IsNot Nothing Then
                If Not sqlDr.IsClosed Then Call sqlDr.Close()
                sqlDr = Nothing
            End If

            ' 6. Close connection
            If sqlCon IsNot Nothing Then
                Call sqlCon.Close()
                Call sqlCon.Dispose()
                sqlCon = Nothing
            End If

            If data IsNot Nothing Then data.Clear()
            data = Nothing


            Throw
        End Try
    End Sub
#End Region

#Region "Method public shared ExecuteScalar(String, String)"
    ''' <summary>
    ''' Returns the first column of the first row converted with Convert.ToInt32, and ignores any
    ''' other rows or columns. A value that cannot become an Integer makes the conversion throw;
    ''' cleanup then runs and the exception is rethrown.
    ''' </summary>
    Public Shared Function ExecuteScalar(ByVal sqlStatement As String, ByVal connectionString As String) As Integer
        Dim sqlCon As SqlConnection = Nothing
        Dim sqlCmd As SqlCommand = Nothing
        Dim scalar As Integer

        Try
            ' 1. Open the connection
            sqlCon = New SqlConnection(connectionString)
            sqlCon.Open()

            ' 2. Create command
            sqlCmd = New SqlCommand(sqlStatement, sqlCon)
            ' The shared timeout applies here, as in the other string-based methods.
            sqlCmd.CommandTimeout = CommandTimeout

            ' 3. Execute command
            scalar = Convert.ToInt32(sqlCmd.ExecuteScalar(), 0)

            ' 4. Close reader
            If sqlCmd IsNot Nothing Then
                Call sqlCmd.Dispose()
                sqlCmd = Nothing
            End If

            ' 5. Close connection
            If sqlCon IsNot Nothing Then
                Call sqlCon.Close()
                Call sqlCon.Dispose()
                sqlCon = Nothing
            End If

            Return scalar

        Catch
            ' 4. Close reader
            If sqlCmd IsNot Nothing Then
                Call sqlCmd.Dispose()
                sqlCmd = Nothing
            End If

            ' 5. Close connection
            If sqlCon IsNot Nothing Then
                Call sqlCon.Close()
                Call sqlCon.Dispose()
                sqlCon = Nothing
            End If

            ' The original exception is rethrown after the command and connection are released.
            Throw
        End Try

    End Function
#End Region

#Region "Method public shared ExecuteScalar(SqlCommand, String)"
    ''' <summary>
    ''' Runs a command the caller prepared, using its own parameters and timeout, on a new
    ''' connection that is closed and detached afterwards. The command itself is not disposed and
    ''' stays with the caller.
    ''' </summary>
    Public Shared Function ExecuteScalar(ByVal sqlCommand As SqlCommand, ByVal connectionString As String) As Integer

        Try
            ' 1. Open the connection
            sqlCommand.Connection = New SqlConnection(connectionString)

            sqlCommand.Connection.Open()

            ' 2. Execute command
            Dim scalar As Integer = Convert.ToInt32(sqlCommand.ExecuteScalar(), 0)

            ' 3. Close connection
            If sqlCommand IsNot Nothing AndAlso sqlCommand.Connection IsNot Nothing Then
                Call sqlCommand.Connection.Close()
                Call sqlCommand.Connection.Dispose()
                ' Setting Connection to Nothing lets the same command be passed in again, since
                ' each call attaches a fresh connection.
                sqlCommand.Connection = Nothing
            End If

            ' 4. Returned value
            Return scalar

        Catch

            ' 3. Close connection
            If sqlCommand IsNot Nothing AndAlso sqlCommand.Connection IsNot Nothing Then
                Call sqlCommand.Connection.Close()
                Call sqlCommand.Connection.Dispose()
                sqlCommand.Connection = Nothing
            End If

            Throw
        End Try

    End Function
#End Region
End Class
End Namespace
