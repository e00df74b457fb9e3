' Stand-in for R_BackEnd.R_Db, the maker's database layer, and for its SQL Server, which cannot
' be had here. It hands the SQL on to SQLite (Microsoft.Data.Sqlite), after turning the few SQL
' Server forms that R_Sender uses into SQLite's. Only the members that R_Sender calls.
Namespace R_BackEnd

    Public Class R_Db

        ''' <summary>
        ''' Only the default database ("") exists here. Its connection string comes from the
        ''' environment variable R_DB_CONNECTION, for example "Data Source=outbox.db".
        ''' </summary>
        Public Function GetConnection(ByVal pcName As String) As DbConnection
            Return New SqliteConnection(Environment.GetEnvironmentVariable("R_DB_CONNECTION"))
        End Function

        Public Function SqlExecObjectQuery(Of T As New)(ByVal pcSQL As String) As List(Of T)
            Return SqlExecObjectQuery(Of T)(pcSQL, Nothing, True)
        End Function

        ''' <summary>
        ''' Runs a select and fills a new T for each row, setting each property whose name matches
        ''' a column. {0}, {1}... in pcSQL take poValues as command parameters.
        ''' </summary>
        Public Function SqlExecObjectQuery(Of T As New)(ByVal pcSQL As String, ByVal poCon As DbConnection, ByVal plCloseConnection As Boolean, ParamArray poValues() As Object) As List(Of T)
            Dim loResult As New List(Of T)
            Using loCmd As DbCommand = CreateCommand(pcSQL, poCon, poValues)
                Try
                    Using loReader As DbDataReader = loCmd.ExecuteReader()
                        While loReader.Read()
                            Dim loRow As New T
                            For i As Integer = 0 To loReader.FieldCount - 1
                                Dim loProperty = GetType(T).GetProperty(loReader.GetName(i))
                                If loProperty IsNot Nothing AndAlso Not loReader.IsDBNull(i) Then
                                    loProperty.SetValue(loRow, Convert.ChangeType(loReader.GetValue(i), loProperty.PropertyType))
                                End If
                            Next
                            loResult.Add(loRow)
                        End While
                    End Using
                Finally
                    CloseIf(loCmd.Connection, poCon Is Nothing OrElse plCloseConnection)
                End Try
            End Using
            Return loResult
        End Function

        ''' <summary>
        ''' Runs an update or delete. R_Sender always passes 0 as piOption, which this stand-in
        ''' does not use.
        ''' </summary>
        Public Function SqlExecNonQuery(ByVal pcSQL As String, ByVal poCon As DbConnection, ByVal plCloseConnection As Boolean, ByVal piOption As Integer) As Integer
            Using loCmd As DbCommand = CreateCommand(pcSQL, poCon, {})
                Try
                    Return loCmd.ExecuteNonQuery()
                Finally
                    CloseIf(loCmd.Connection, poCon Is Nothing OrElse plCloseConnection)
                End Try
            End Using
        End Function

        Private Function CreateCommand(ByVal pcSQL As String, ByVal poCon As DbConnection, ByVal poValues() As Object) As DbCommand
            Dim loCon As DbConnection = If(poCon, GetConnection(""))
            If loCon.State = ConnectionState.Closed Then
                loCon.Open()
            End If
            Dim loCmd As DbCommand = loCon.CreateCommand()
            loCmd.CommandText = ToSqlite(pcSQL)
            For i As Integer = 0 To poValues.Length - 1
                loCmd.CommandText = loCmd.CommandText.Replace("{" & i & "}", "@p" & i)
                Dim loParameter As DbParameter = loCmd.CreateParameter()
                loParameter.ParameterName = "@p" & i
                loParameter.Value = poValues(i)
                loCmd.Parameters.Add(loParameter)
            Next
            Return loCmd
        End Function

        ''' <summary>
        ''' (nolock) is dropped, "delete TABLE" gets its FROM, and
        ''' ALIAS=convert(varchar(8), COLUMN, 112) becomes the date as yyyyMMdd text.
        ''' </summary>
        Private Function ToSqlite(ByVal pcSQL As String) As String
            Dim lcSQL As String = Regex.Replace(pcSQL, "\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
            lcSQL = Regex.Replace(lcSQL, "^\s*delete\s+(?!from\b)", "delete from ", RegexOptions.IgnoreCase)
            Return Regex.Replace(lcSQL, "(\w+)\s*=\s*convert\(\s*varchar\(\s*8\s*\)\s*,\s*(\w+)\s*,\s*112\s*\)", "strftime('%Y%m%d', $2) as $1", RegexOptions.IgnoreCase)
        End Function

        Private Sub CloseIf(ByVal poCon As DbConnection, ByVal plClose As Boolean)
            If plClose Then
                poCon.Close()
                poCon.Dispose()
            End If
        End Sub

    End Class

End Namespace
