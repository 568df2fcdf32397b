Imports System.Configuration
Imports System.Web.Hosting
Imports Mono.Data.Sqlite

Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Opens the lab database that Web.config names and runs SQL whose values go in as parameters @p0, @p1, ... in order.</summary>
    Friend Module DataAccess
        ''' <summary>
        ''' Reads the "LabDb" connection string and swaps |DataDirectory| for the physical App_Data
        ''' path. The connection is open when it is returned, and the caller must dispose it.
        ''' </summary>
        Function OpenConnection() As SqliteConnection
            Dim connection As New SqliteConnection(ConfigurationManager.ConnectionStrings("LabDb").ConnectionString.Replace("|DataDirectory|", HostingEnvironment.MapPath("~/App_Data")))
            connection.Open()
            Return connection
        End Function

        Function NewCommand(ByVal connection As SqliteConnection, ByVal transaction As SqliteTransaction, ByVal sql As String, ByVal values() As Object) As SqliteCommand
            Dim command As New SqliteCommand(sql, connection, transaction)
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Return command
        End Function

        ''' <summary>
        ''' Opens and disposes its own connection around the overload below, with no transaction.
        ''' </summary>
        Function GetTable(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Using connection = OpenConnection()
                Return GetTable(connection, Nothing, sql, values)
            End Using
        End Function

        ''' <summary>
        ''' The connection must already be open. Passing the caller's transaction lets a read see
        ''' rows that this transaction has written but not yet committed.
        ''' </summary>
        Function GetTable(ByVal connection As SqliteConnection, ByVal transaction As SqliteTransaction, ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim table As New DataTable
            Using command = NewCommand(connection, transaction, sql, values), adapter As New SqliteDataAdapter(command)
                adapter.Fill(table)
            End Using
            Return table
        End Function

        ''' <summary>
        ''' Answers Nothing both when the value is NULL and when the query finds no row, so callers
        ''' can write If(result, "").
        ''' </summary>
        Function GetValue(ByVal sql As String, ByVal ParamArray values() As Object) As Object
            Using connection = OpenConnection(), command = NewCommand(connection, Nothing, sql, values)
                Dim value = command.ExecuteScalar()
                Return If(IsDBNull(value), Nothing, value)
            End Using
        End Function

        ''' <summary>
        ''' Answers the number of rows affected. Callers treat 0 as a row that is missing or not in
        ''' the state they expected.
        ''' </summary>
        Function Execute(ByVal connection As SqliteConnection, ByVal transaction As SqliteTransaction, ByVal sql As String, ByVal ParamArray values() As Object) As Integer
            Using command = NewCommand(connection, transaction, sql, values)
                Return command.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>Turns a list the callers hand over quoted ('A','B') into "IN (@pN, ...)" placeholders, adding its items to values.</summary>
        Function InList(ByVal quotedList As String, ByVal values As List(Of Object)) As String
            ' Placeholder numbers continue from values.Count, so they follow the parameters
            ' already there. With three values and "'A','B'", this returns "IN (@p3, @p4)" and
            ' appends A and B. Items are split on every comma, and a doubled quote inside an item
            ' becomes one quote.
            Dim names As New List(Of String)
            For Each item In quotedList.Split(","c)
                names.Add("@p" & values.Count)
                values.Add(item.Trim().Trim("'"c).Replace("''", "'"))
            Next
            Return "IN (" & String.Join(", ", names) & ")"
        End Function
    End Module
End Namespace
