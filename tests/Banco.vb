Imports Npgsql
Imports Xunit

' The tests share one database, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Banco

    ' pg.sh sets HMAIL_CONNECTION to its throwaway server.
    Private ReadOnly Cnx As String = Environment.GetEnvironmentVariable("HMAIL_CONNECTION")

    ' Runs SQL of the test's own, and gives the first value it returns.
    Function Sql(ByVal pSQL As String) As Object
        Using xCon As New NpgsqlConnection(Cnx)
            xCon.Open()
            Using xCmd As New NpgsqlCommand(pSQL, xCon)
                Return xCmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ' A closed connection, as a caller hands it to the classes.
    Function Conexao() As ADODB.Connection
        Return New ADODB.Connection With {.ConnectionString = Cnx}
    End Function

    ' Empties the three tables first.
    Function Vazia() As ADODB.Connection
        Sql("DELETE FROM EML_SERVIDOR_EMAIL; DELETE FROM EML_EMAIL_CORPORATIVO; DELETE FROM EML_CADASTRO_EMAIL")
        Return Conexao()
    End Function

End Module
