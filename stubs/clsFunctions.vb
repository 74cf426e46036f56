' Stand-in for the maker's helper library (RALNETEC.DataAccess.clsFunctions): SQL literals, the
' database name of a data source, error texts and the error log.
Imports System.Globalization
Imports Npgsql

Namespace RALNETEC.DataAccess
    Public Class clsFunctions
        ''' <summary>
        ''' A SQL literal of pvValue: text quoted with its quotes doubled, a date as
        ''' 'yyyy-MM-dd HH:mm:ss', a number or an enum as its number, Nothing as ''. The callers pass
        ''' pbFlag as False or leave it out, and the stand-in has no use for it.
        ''' </summary>
        Public Shared Function GetQuote(ByVal pvValue As Object, Optional ByVal pbFlag As Boolean = False) As String
            If pvValue Is Nothing Then Return "''"
            If TypeOf pvValue Is DBNull Then Return "NULL"
            If TypeOf pvValue Is Date Then Return "'" & CDate(pvValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            If TypeOf pvValue Is [Enum] Then pvValue = Convert.ChangeType(pvValue, [Enum].GetUnderlyingType(pvValue.GetType()))
            If TypeOf pvValue Is String Then
                Return "'" & pvValue.ToString().Replace("'", "''") & "'"
            End If
            Return Convert.ToString(pvValue, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' "1, 2" gives "'1','2'".
        ''' </summary>
        Public Shared Function GetQuoteForIn(ByVal psList As String) As String
            Return String.Join(",", psList.Split(","c).Select(Function(lsItem) GetQuote(lsItem.Trim())))
        End Function

        Public Shared Function GetDatabaseName(ByVal psDataSource As String) As String
            Return New NpgsqlConnectionStringBuilder(clsDataAccessFunctions.GetConnectionString(psDataSource)).Database
        End Function

        ''' <summary>
        ''' Stands in for the maker's list of error messages: a text that names the number.
        ''' </summary>
        Public Shared Function GetErrorMessage(ByVal plErrorNo As Long) As String
            Return "CSMsgFLow error " & plErrorNo.ToString(CultureInfo.InvariantCulture)
        End Function

        Public Shared Sub ErrorLog(ByVal pdtDate As Date, ByVal psComponent As String, ByVal psClass As String,
                                   ByVal psMethod As String, ByVal psMessage As String)
            Console.Error.WriteLine(pdtDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & " " & psComponent & " " &
                                    psClass & "." & psMethod & ": " & psMessage)
        End Sub
    End Class
End Namespace
