' Runs statements through the OLE DB provider named in the connection string, following the same
' pattern as the SQL Server helpers. Each call opens a new connection, builds a command from the
' statement text with the shared CommandTimeout, and cleans up in both the success and Catch paths
' before any exception is rethrown. ExecuteNonQuery returns the affected-row count. ExecuteQuery
' returns every row as a dictionary keyed by column name through a ByRef array.
Imports System.Data.Common
Imports System.Data.OleDb
Namespace Sql
''' <summary>
''' Every member is Shared, and the private constructor prevents instances.
''' </summary>
Public NotInheritable Class OleDb

#Region "Contructor, fields and properties"
    ''' <summary>
    ''' This is in seconds and is kept apart from the SQL Server class's value, so setting one does
    ''' not change the other.
    ''' </summary>
    Private Shared _commandTimeout As Integer = 1800

    Public Shared Property CommandTimeout() As Integer
        Get
            Return _commandTimeout
        End Get
        Set(ByVal value As Integer)
            _commandTimeout = value
        End Set
    End Property

    Private Sub New()

    End Sub
#End Region

#Region "Method public shared ExecuteNonQuery(String, String)"
    Public Shared Function ExecuteNonQuery(ByVal sqlStatement As String, ByVal connectionString As String) As Integer

        Dim oleDbCon As OleDbConnection = Nothing
        Dim oleDbCmd As OleDbCommand = Nothing
        Dim rows As Integer

        Try

            ' 1. Create the connection
            oleDbCon = New OleDbConnection(connectionString)

            ' 2. Create command
            oleDbCmd = New OleDbCommand(sqlStatement, oleDbCon)
            oleDbCmd.CommandTimeout = CommandTimeout

            ' The connection is opened only after the command is set up; nothing before
            ' ExecuteNonQuery needs it open.
            oleDbCon.Open()

            ' 3. Execute command
            rows = oleDbCmd.ExecuteNonQuery

            ' 4. Close the command
            If oleDbCmd IsNot Nothing Then
                Call oleDbCmd.Dispose()
                oleDbCmd = Nothing
            End If

            ' 5. Close connection
            If oleDbCon IsNot Nothing Then
                Call oleDbCon.Close()
                Call oleDbCon.Dispose()
                oleDbCon = Nothing
            End If

            ' 6. Returned values
            Return rows

        Catch
            ' 4. Close the reader
            If oleDbCmd IsNot Nothing Then
                Call oleDbCmd.Dispose()
                oleDbCmd = Nothing
            End If

            ' 5. Close connection
            If oleDbCon IsNot Nothing Then
                Call oleDbCon.Close()
                Call oleDbCon.Dispose()
                oleDbCon = Nothing
            End If

            ' Rethrows the original exception once the command and connection have been released.
            Throw
        End Try

    End Function
#End Region

#Region "Method public shared ExecuteQuery(String, ref Dictionary(Of String,Object)(), String)"
    ''' <summary>
    ''' returnedData is assigned only after every row has been read. A result with no rows gives an
    ''' empty array, and any failure leaves the caller's array unchanged.
    ''' </summary>
    Public Shared Sub ExecuteQuery(ByVal sqlStatement As String, ByRef returnedData() As Dictionary(Of String, Object), ByVal connectionString As String)
        Dim oleDbCon As OleDbConnection = Nothing
        Dim oleDbDr As OleDbDataReader = Nothing
        Dim data As List(Of Dictionary(Of String, Object)) = Nothing
        Dim oleDbCmd As OleDbCommand = Nothing

        data = Nothing

        Try
            data = New List(Of Dictionary(Of String, Object))

            ' 1. Create connection
            oleDbCon = New OleDbConnection(connectionString)
            oleDbCon.Open()

            ' 2. Create command
            oleDbCmd = New OleDbCommand(sqlStatement, oleDbCon)
            oleDbCmd.CommandTimeout = CommandTimeout

            ' 3. Execute command
            oleDbDr = oleDbCmd.ExecuteReader(CommandBehavior.CloseConnection)

            ' 4. Close the command
            If oleDbCmd IsNot Nothing Then
                ' Disposing the command does not close the reader, so the rows below can still be
                ' read.
                Call oleDbCmd.Dispose()
                oleDbCmd = Nothing
            End If

            ' 5. Create table
            If oleDbDr.HasRows Then

                Dim fieldCount As Integer = oleDbDr.FieldCount - 1
                Dim columnNames(fieldCount) As String
                Dim j, i As Integer

                For j = 0 To fieldCount
                    columnNames(j) = oleDbDr.GetName(j)
                Next

                ' 6. Traverse through rows
                While oleDbDr.Read
                    Dim valueTable As New Dictionary(Of String, Object)
                    For i = 0 To fieldCount
                        ' A NULL column is stored as DBNull.Value, and a repeated column name
                        ' makes Add throw and abort the call.
                        valueTable.Add(columnNames(i), oleDbDr.GetValue(i))
                    Next
                    data.Add(valueTable)
                    valueTable = Nothing
                End While
            End If

            ' 7. Close the reader
            If oleDbDr IsNot Nothing Then
                ' CloseConnection ties the reader to the connection, so closing the reader also
                ' closes oleDbCon; the later Close is then a no-op.
                If Not oleDbDr.IsClosed Then Call oleDbDr.Close()
                oleDbDr = Nothing
            End If

            ' 8. Close the connection
            If oleDbCon IsNot Nothing Then
                Call oleDbCon.Close()
                Call oleDbCon.Dispose()
                oleDbCon = Nothing
            End If

            ' 9. Set the returned parameter
            returnedData = data.ToArray
            ' 10. release sources
            data.Clear()
            data = Nothing
        Catch
            ' 4. Close the command
            If oleDbCmd IsNot Nothing Then
                Call oleDbCmd.Dispose()
                oleDbCmd = Nothing
            End If

            ' 7. Close the reader
            If oleDbDr IsNot Nothing Then
                If Not oleDbDr.IsClosed Then Call oleDbDr.Close()
                oleDbDr = Nothing
            End If

            ' 8. Close the connection
            If oleDbCon IsNot Nothing Then
                Call oleDbCon.Close()
                Call oleDbCon.Dispose()
                oleDbCon = Nothing
            End If

            If data IsNot Nothing Then data.Clear()
            ' Partial rows are discarded, and the exception is rethrown to the caller.
            data = Nothing

            Throw
        End Try
    End Sub
#End Region

End Class
End Namespace
