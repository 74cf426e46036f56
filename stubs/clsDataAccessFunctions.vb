' Stand-in for the maker's data-access library (RALNETEC.DataAccess.clsDataAccessFunctions).
' It hands the library's SQL to PostgreSQL through Npgsql. The connection string of a data source
' is read from the environment variable of the same name; TCDataSource falls back to DataSource.
' One connection per data source is opened and reused, so work inside a transaction sees its own
' writes. Inside a transaction each statement runs behind a savepoint, so a failing statement is
' undone alone and the transaction goes on, as on SQL Server.
Imports Npgsql

Namespace RALNETEC.DataAccess
    Public Class clsDataAccessFunctions
        Public Const DBUser As String = "dbo."

        Private Shared ReadOnly moConnections As New Dictionary(Of String, NpgsqlConnection)
        Private Shared ReadOnly moTransactions As New Dictionary(Of String, NpgsqlTransaction)

        Friend Shared Function GetConnectionString(ByVal psDataSource As String) As String
            Dim lsValue As String = Environment.GetEnvironmentVariable(psDataSource)
            If String.IsNullOrEmpty(lsValue) AndAlso psDataSource = "TCDataSource" Then
                lsValue = Environment.GetEnvironmentVariable("DataSource")
            End If
            If String.IsNullOrEmpty(lsValue) Then
                Throw New InvalidOperationException("The environment variable " & psDataSource & " holds no connection string.")
            End If
            Return lsValue
        End Function

        Private Shared Function GetConnection(ByVal psDataSource As String) As NpgsqlConnection
            Dim loConnection As NpgsqlConnection = Nothing
            If Not moConnections.TryGetValue(psDataSource, loConnection) Then
                loConnection = New NpgsqlConnection(GetConnectionString(psDataSource))
                loConnection.Open()
                moConnections(psDataSource) = loConnection
            End If
            Return loConnection
        End Function

        ' Runs poWork on a command for psSql; inside a transaction a failure undoes that statement only.
        Private Shared Function Run(Of T)(ByVal psSql As String, ByVal poParams As IDictionary(Of String, Object),
                                          ByVal psDataSource As String, ByVal poWork As Func(Of NpgsqlCommand, T)) As T
            Dim loTrans As NpgsqlTransaction = Nothing
            moTransactions.TryGetValue(psDataSource, loTrans)
            Using loCommand As New NpgsqlCommand(psSql, GetConnection(psDataSource), loTrans)
                If poParams IsNot Nothing Then
                    For Each loParam In poParams
                        loCommand.Parameters.AddWithValue(loParam.Key, If(loParam.Value, DBNull.Value))
                    Next
                End If
                If loTrans Is Nothing Then Return poWork(loCommand)
                loTrans.Save("stmt")
                Try
                    Return poWork(loCommand)
                Catch
                    loTrans.Rollback("stmt")
                    Throw
                End Try
            End Using
        End Function

        Public Shared Function GetData(ByVal psSql As String, Optional ByVal psTableName As String = "",
                                       Optional ByVal poParams As IDictionary(Of String, Object) = Nothing,
                                       Optional ByVal psDataSource As String = "DataSource") As DataSet
            Return Run(psSql, poParams, psDataSource,
                       Function(loCommand)
                           Dim loSet As New DataSet
                           Using loAdapter As New NpgsqlDataAdapter(loCommand)
                               If psTableName = "" Then loAdapter.Fill(loSet) Else loAdapter.Fill(loSet, psTableName)
                           End Using
                           Return loSet
                       End Function)
        End Function

        ''' <summary>
        ''' Runs the INSERT and returns the key the database gave the new row in the identity column
        ''' of psTableName, or 0 where that table has none.
        ''' </summary>
        Public Shared Function AddData(ByVal psSql As String, ByVal psTableName As String,
                                       Optional ByVal psDataSource As String = "DataSource") As Long
            Dim loParams As New Dictionary(Of String, Object) From {{"table", psTableName}}
            Dim loKey As Object = Run("SELECT column_name FROM information_schema.columns WHERE is_identity = 'YES' " &
                                      "AND table_schema = ANY (current_schemas(false)) AND table_name = lower(@table) " &
                                      "ORDER BY ordinal_position LIMIT 1", loParams, psDataSource, Function(c) c.ExecuteScalar())
            UpdateData(psSql, psDataSource)
            If loKey Is Nothing Then Return 0
            loParams("column") = loKey
            Return Convert.ToInt64(Run("SELECT currval(pg_get_serial_sequence(@table, @column))", loParams, psDataSource,
                                       Function(c) c.ExecuteScalar()))
        End Function

        Public Shared Sub UpdateData(ByVal psSql As String, Optional ByVal psDataSource As String = "DataSource")
            Run(psSql, Nothing, psDataSource, Function(c) c.ExecuteNonQuery())
        End Sub

        Public Shared Sub DeleteData(ByVal psSql As String, Optional ByVal psDataSource As String = "DataSource")
            UpdateData(psSql, psDataSource)
        End Sub

        ''' <summary>
        ''' The first column of the first row, or Nothing when there is no row.
        ''' </summary>
        Public Shared Function GetValue(ByVal psSql As String, ByVal psDataSource As String) As Object
            Return Run(psSql, Nothing, psDataSource, Function(c) c.ExecuteScalar())
        End Function

        ''' <summary>
        ''' Starts a transaction on the data source's connection unless one is open; True while one is.
        ''' </summary>
        Public Shared Function BeginTrans(ByVal psDataSource As String) As Boolean
            If Not moTransactions.ContainsKey(psDataSource) Then
                moTransactions(psDataSource) = GetConnection(psDataSource).BeginTransaction()
            End If
            Return True
        End Function

        Public Shared Sub CommitTrans(ByRef pbIsBegin As Boolean, ByVal psDataSource As String)
            Dim loTrans As NpgsqlTransaction = Nothing
            If pbIsBegin AndAlso moTransactions.Remove(psDataSource, loTrans) Then
                loTrans.Commit()
            End If
            pbIsBegin = False
        End Sub

        Public Shared Sub RollBackTrans(ByRef pbIsBegin As Boolean, ByVal psDataSource As String)
            Dim loTrans As NpgsqlTransaction = Nothing
            If pbIsBegin AndAlso moTransactions.Remove(psDataSource, loTrans) Then
                loTrans.Rollback()
            End If
            pbIsBegin = False
        End Sub

        ''' <summary>
        ''' The kind of database behind DataSource. The library writes its SQL Server forms for
        ''' anything but ORACLE.
        ''' </summary>
        Public Shared Function GetDataSourceType() As String
            Return "PostgreSQL"
        End Function
    End Class
End Namespace
