' Keeps the EML_SERVIDOR_EMAIL table of e-mail servers in step with o77Servidor objects over an
' ADO connection. Carrega fills an in-memory Collection that is read through Contador, Item and
' Servidores, while Inclui, Edita and Exclui write single rows keyed by CodServidor.
' CarregaHabilitado and ExisteHabilitado look only at rows with Habilitado = 0 that belong to
' company '000' or to the company set through CodEmpresa, so that property should be set before
' they are called. Every data method first calls ConectAndGetBDClasse, and every failure is
' rethrown with the class and method name in front of the message.
Imports ADODB

Public Class o77CadServidor

    Private Const ctObj As String = "o77CadServidor:" 'nome da classe

    Private Const ctErr As String = "MITADEX" 'Erro padrão do desenvolvedor

    ''' <summary>
    ''' Set to 15 by Inclui on a duplicate key and to 45 by Edita on a missing key, just before the
    ''' exception is thrown.
    ''' </summary>
    Private mCodErro As Integer 'Número do erro(Tabela Cad_Erro)

    Private mDescErro As String = "" 'Mensagem de erro 

    Private mTipoErro As Short 'Tipo do erro

    ' Variável Private para armazenar os objetos da coleção
    Private mServidores As Collection

    ' recordset que controla o próximo registro para "First" e "Next"
    Private mOrdemSet As Short

    ' conexão e p/ o meio de persistência
    Private mTipoBanco As Short = -1 'Pointeiro para o banco em uso

    Private mCodEmpresa As String = "" 'Código da empresa
    Private oCon As ADODB.Connection = New ADODB.Connection ' variável que guarda a conexão
    ''' <summary>
    ''' Database kind that ConectAndGetBDClasse sets from the provider-reported DBMS name each time
    ''' it runs.
    ''' </summary>
    Private mBDClasse As Short

    Sub New(ByVal pConexao As ADODB.Connection)
        ' The supplied connection replaces the one created at the field, and ConectAndGetBDClasse
        ' then opens it if needed. Construction therefore throws when the connection cannot open
        ' or its DBMS name is not recognised.
        oCon = pConexao
        ConectAndGetBDClasse()
    End Sub
    ' Write-only property para setar o código da empresa
    Public WriteOnly Property CodEmpresa() As String
        Set(ByVal Value As String)
            mCodEmpresa = Value
        End Set
    End Property
    ' recebe o tipo de banco a ser usado
    Public WriteOnly Property BDClasse() As Short
        Set(ByVal Value As Short)
            mTipoBanco = Value
        End Set
    End Property
    ' propriedade de retorno, permite conhecer o número de objetos retornados na coleção
    ' é somente leitura, não pode ser escrita
    Public ReadOnly Property Contador() As Short
        Get
            ' mServidores stays Nothing until Carrega has run, so reading Contador or Item before
            ' that fails.
            Contador = mServidores.Count
        End Get
    End Property
    ' retorna o objeto da coleção indicado por pIndice
    ' propriedade de retorno, somente leitura
    Default Public ReadOnly Property Item(ByVal pIndice As Short) As o77Servidor
        Get
            ' VB Collection positions start at 1, so valid indexes run from 1 to Contador.
            Item = mServidores.Item(pIndice)
        End Get
    End Property
    ' propriedade de entrada, deve ser setada como 1 para habilitar primeiro o First primeiro recordset
    ' e depois o Next nos demais. É write only, pois não faz sentido uma leitura...
    Public WriteOnly Property OrdemSet() As Short
        Set(ByVal Value As Short)
            mOrdemSet = Value
        End Set
    End Property
    ' propriedade de retorno, retorna a própria coleção
    Public ReadOnly Property Servidores() As Collection
        Get
            Servidores = mServidores
        End Get
    End Property
    ''' <summary>
    ''' Returns True when at least one row has the given CodServidor. Inclui and Edita call it to
    ''' refuse a duplicate or a missing key before they write anything.
    ''' </summary>
    Private Function BuscaChave(ByVal pCodServidor As String) As Boolean

        'ok-teste

        Dim xSQL As String = ""
        Dim xRs As Recordset = New Recordset
        Try

            ConectAndGetBDClasse()

            xSQL = "SELECT *"
            xSQL = xSQL & " FROM "
            xSQL = xSQL & "EML_SERVIDOR_EMAIL"
            ' verifica se o registro já existe
            xSQL = xSQL & " WHERE "
            xSQL = xSQL & "CodServidor ='" & EscapaSQL(pCodServidor) & "'"

            ' Only EOF is examined, so the columns of the returned row are never read.
            xRs = oCon.Execute(xSQL, , 0)

            If xRs.EOF Then
                BuscaChave = False
            Else
                BuscaChave = True
            End If

        Catch ex As Exception

            Throw New Exception(ctObj & "BuscaChave: " & ex.Message & " " & ControlChars.NewLine & ex.StackTrace)

        Finally

            ' fecha o recordset
            If xRs.State Then xRs.Close()
            xRs = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds mServidores from scratch on every call. Objects obtained through Item before a
    ''' reload are not part of the new collection.
    ''' </summary>
    Public Sub Carrega(ByVal pCodServidor As String)

        'ok-teste

        Dim obj As o77Servidor
        Dim xSQL As String = ""
        Dim xRs As Recordset = New Recordset
        Try
            ConectAndGetBDClasse()

            If Not mServidores Is Nothing Then
                mServidores = Nothing
            End If

            mServidores = New Collection

            '  cria a instrução SQL
            xSQL = "SELECT * FROM EML_SERVIDOR_EMAIL"
            ' se pCodServidor vir vazio, a coleção terá todos os registros, se tiver conteúdo, somente o indicado
            If Not pCodServidor = "" Then
                xSQL = xSQL & " WHERE CodServidor ='" & EscapaSQL(pCodServidor) & "'"
            Else
                ' Only the full listing is ordered, first by company and then by server code.
                xSQL = xSQL & " Order By CodEmpresa ASC, CodServidor ASC"
            End If

            xRs = oCon.Execute(xSQL, , 0)
            While Not xRs.EOF

                obj = New o77Servidor

                obj.CodServidor = "" & xRs.Fields("CodServidor").Value
                obj.Descricao = "" & xRs.Fields("Descricao").Value
                ' Concatenating with 0 turns a NULL column into "0" and a value such as 5 into
                ' "05", which convert to the Short property as 0 and 5. The "" prefix on text
                ' columns likewise turns NULL into an empty string.
                obj.Abrangencia = 0 & xRs.Fields("Abrangencia").Value
                obj.CodEmpresa = "" & xRs.Fields("CodEmpresa").Value
                obj.NroFilial = 0 & xRs.Fields("NroFilial").Value
                obj.Habilitado = 0 & xRs.Fields("Habilitado").Value
                obj.SMTP = "" & xRs.Fields("SMTP").Value
                obj.Porta = "" & xRs.Fields("Porta").Value
                obj.SSL = 0 & xRs.Fields("SSL").Value

                ' Add without a key appends, so items keep the query order and can be reached by
                ' position only.
                mServidores.Add(obj)
                xRs.MoveNext()

            End While
        Catch ex As Exception

            Throw New Exception(ctObj & "Carrega: " & ex.Message & " " & ControlChars.NewLine & ex.StackTrace)

        Finally
            ' fecha o recordset
            If xRs.State Then xRs.Close()
            xRs = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Returns only the first of the rows with Habilitado = 0 for company '000' or mCodEmpresa,
    ''' taking the highest Abrangencia first, or Nothing when no row matches. For example, with
    ''' matching rows of Abrangencia 1 and 2 it returns the one with 2. The order among rows of
    ''' equal Abrangencia is left to the database.
    ''' </summary>
    Public Function CarregaHabilitado() As o77Servidor

        Dim xSQL As String = ""
        ' Stays Nothing until Execute succeeds, which is why the Finally block tests for Nothing
        ' before it reads State.
        Dim xRs As Recordset
        Try
            ConectAndGetBDClasse()

            '  cria a instrução SQL
            xSQL = "SELECT * FROM EML_SERVIDOR_EMAIL"
            xSQL += " WHERE"
            xSQL += " Habilitado = 0"
            xSQL += " AND (CodEmpresa = '000' OR CodEmpresa = '" & EscapaSQL(mCodEmpresa) & "')"
            xSQL += " ORDER BY Abrangencia DESC"

            xRs = oCon.Execute(xSQL, , 0)


            If Not xRs.EOF Then

                Return New o77Servidor() With {
                    .CodServidor = "" & xRs.Fields("CodServidor").Value,
                    .Descricao = "" & xRs.Fields("Descricao").Value,
                    .Abrangencia = 0 & xRs.Fields("Abrangencia").Value,
                    .CodEmpresa = "" & xRs.Fields("CodEmpresa").Value,
                    .NroFilial = 0 & xRs.Fields("NroFilial").Value,
                    .Habilitado = 0 & xRs.Fields("Habilitado").Value,
                    .SMTP = "" & xRs.Fields("SMTP").Value,
                    .Porta = "" & xRs.Fields("Porta").Value,
                    .SSL = 0 & xRs.Fields("SSL").Value
                }

            Else

                Return Nothing

            End If

        Catch ex As Exception

            Throw New Exception(ctObj & "CarregaHabilitado: " & ex.Message & " " & ControlChars.NewLine & ex.StackTrace)

        Finally
            ' fecha o recordset
            If Not xRs Is Nothing AndAlso xRs.State Then xRs.Close()
            xRs = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose CodServidor matches pObjeto.CodServidor. The key
    ''' itself is only used in the WHERE clause and is never changed.
    ''' </summary>
    Public Sub Edita(ByVal pObjeto As o77Servidor)

        'ok-teste

        Dim xSQL As String = ""

        Try

            ConectAndGetBDClasse()

            ' antes de alterar, verifica se o registro já existe!
            If Not BuscaChave(pObjeto.CodServidor) Then
                mCodErro = 45
                ' The Catch below wraps this exception as well, so the message that reaches
                ' callers carries the class and method prefix in front of this text.
                Throw New Exception(ctObj & "Edita: Registro não existe")
            End If

            With pObjeto

                xSQL = "UPDATE EML_SERVIDOR_EMAIL SET "
                xSQL = xSQL & "Descricao ='" & EscapaSQL(.Descricao) & "',"
                ' Numeric properties go into the SQL unquoted through implicit string conversion.
                ' Text properties are quoted and passed through EscapaSQL.
                xSQL = xSQL & "Abrangencia = " & .Abrangencia & ","
                xSQL = xSQL & "CodEmpresa ='" & EscapaSQL(.CodEmpresa) & "',"
                xSQL = xSQL & "NroFilial = " & .NroFilial & ","
                xSQL = xSQL & "Habilitado = " & .Habilitado & ","
                xSQL = xSQL & "SMTP ='" & EscapaSQL(.SMTP) & "',"
                xSQL = xSQL & "Porta ='" & EscapaSQL(.Porta) & "',"
                xSQL = xSQL & "SSL =" & .SSL
                xSQL = xSQL & " WHERE "
                xSQL = xSQL & "CodServidor ='" & EscapaSQL(.CodServidor) & "'"

            End With

            oCon.Execute(xSQL)

        Catch ex As Exception

            Throw New Exception(ctObj & "Edita: " & ex.Message & " " & ControlChars.NewLine & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Deletes by CodServidor alone, with no existence check first. A code that has no row simply
    ''' affects nothing, and no error is raised.
    ''' </summary>
    Public Sub Exclui(ByVal pObjeto As o77Servidor)

        'ok-teste

        Dim xSQL As String = ""

        Try

            ConectAndGetBDClasse()

            With pObjeto

                xSQL = "DELETE FROM EML_SERVIDOR_EMAIL"
                xSQL = xSQL & " WHERE "
                xSQL = xSQL & "CodServidor ='" & EscapaSQL(.CodServidor) & "'"

            End With

            oCon.Execute(xSQL)

        Catch ex As Exception

            Throw New Exception(ctObj & "Exclui: " & ex.Message & " " & ControlChars.NewLine & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Counts the rows with Habilitado = 0 and the given Abrangencia for company '000' or
    ''' mCodEmpresa. With pInclusao True, the answer is just whether that count is above zero.
    ''' Otherwise the same rows are queried again: a count of 0 gives False and more than 1 gives
    ''' True. With exactly 1, the result is False when that row's Habilitado is 0 and True
    ''' otherwise.
    ''' </summary>
    Public Function ExisteHabilitado(ByVal pInclusao As Boolean, ByVal pCodServidor As String,
    ByVal pAbragencia As Short) As Boolean

        Dim EHabilitado As Boolean
        Dim xRs As Recordset = New Recordset
        Dim xTotReg As Integer
        Dim xSql As String = ""

        Try

            ConectAndGetBDClasse()


            '  cria a instrução SQL
            xSql = "SELECT COUNT(CodServidor) AS TotReg FROM EML_SERVIDOR_EMAIL"
            xSql += " WHERE "
            xSql += "Habilitado = 0"
            xSql += " AND "
            xSql += "Abrangencia = " & pAbragencia
            xSql += " AND (CodEmpresa = '000' OR CodEmpresa = '" & EscapaSQL(mCodEmpresa) & "')"


            xRs = oCon.Execute(xSql, , 0)

            ' COUNT without GROUP BY always yields one row, so the field is read without an EOF
            ' check. A total of 3 becomes "03" and converts to the Integer 3.
            xTotReg = 0 & xRs.Fields("TotReg").Value

            If pInclusao Then

                If xTotReg > 0 Then
                    EHabilitado = True
                Else
                    EHabilitado = False
                End If

            Else

                '  cria a instrução SQL
                xSql = "SELECT * FROM EML_SERVIDOR_EMAIL"
                xSql += " WHERE "
                xSql += " Habilitado = 0"
                xSql += " AND Abrangencia = " & pAbragencia
                xSql += " AND (CodEmpresa = '000' OR CodEmpresa = '" & EscapaSQL(mCodEmpresa) & "')"

                ' The count recordset is closed before the variable is pointed at the row query.
                xRs.Close()
                xRs = oCon.Execute(xSql, , 0)

                Select Case xTotReg

                    Case 0
                        EHabilitado = False
                    Case 1
                        If xRs.Fields("Habilitado").Value = 0 Then
                            EHabilitado = False
                        Else
                            EHabilitado = True
                        End If
                    Case Is > 1
                        EHabilitado = True

                End Select

            End If

        Catch ex As Exception

            Throw New Exception(ctObj & "ExisteHabilitado: " & ex.Message & " " & ControlChars.NewLine & ex.StackTrace)

        Finally
            ' fecha o recordset
            If xRs.State Then xRs.Close()
            xRs = Nothing
        End Try

        Return EHabilitado

    End Function

    ''' <summary>
    ''' Inserts pObjeto as a new row once BuscaChave confirms that no row has its CodServidor. The
    ''' column list must stay in the same order as the values appended below.
    ''' </summary>
    Public Sub Inclui(ByVal pObjeto As o77Servidor)

        Dim xSQL As String = ""


        Try

            ConectAndGetBDClasse()

            ' antes de incluir, verifica se o registro já existe!
            If BuscaChave(pObjeto.CodServidor) Then
                mCodErro = 15
                Throw New Exception(ctObj & "Inclui: Registro já existe")
            End If

            xSQL = "INSERT INTO EML_SERVIDOR_EMAIL"
            xSQL = xSQL & "("
            xSQL = xSQL & "CodServidor,"
            xSQL = xSQL & "Descricao,"
            xSQL = xSQL & "Abrangencia,"
            xSQL = xSQL & "CodEmpresa,"
            xSQL = xSQL & "NroFilial,"
            xSQL = xSQL & "Habilitado,"
            xSQL = xSQL & "SMTP,"
            xSQL = xSQL & "Porta,"
            xSQL = xSQL & "SSL"
            xSQL = xSQL & ")"
            xSQL = xSQL & " VALUES "
            xSQL = xSQL & "("

            With pObjeto
                xSQL = xSQL & "'" & EscapaSQL(.CodServidor) & "',"
                xSQL = xSQL & "'" & EscapaSQL(.Descricao) & "',"
                xSQL = xSQL & .Abrangencia & ","
                xSQL = xSQL & "'" & EscapaSQL(.CodEmpresa) & "',"
                xSQL = xSQL & .NroFilial & ","
                xSQL = xSQL & .Habilitado & ","
                xSQL = xSQL & "'" & EscapaSQL(.SMTP) & "',"
                xSQL = xSQL & "'" & EscapaSQL(.Porta) & "',"
                xSQL = xSQL & .SSL
            End With

            xSQL = xSQL & ")"

            oCon.Execute(xSQL)

        Catch ex As Exception

            Throw New Exception(ctObj & "Inclui: " & ex.Message & " " & ControlChars.NewLine & ex.StackTrace)

        End Try
    End Sub

    ' duplica as aspas simples para uso seguro do texto dentro de um literal SQL
    Private Function EscapaSQL(ByVal pValor As String) As String
        ' For example, O'Brien becomes O''Brien, which the database reads back as O'Brien inside a
        ' quoted literal.
        Return Replace(pValor, "'", "''")
    End Function

    ''' <summary>
    ''' Opens oCon if it is closed, then sets mBDClasse from the provider's DBMS Name property. The
    ''' substring tests run in order and the first match wins. A name that matches none of them ends
    ''' in the exception at the bottom.
    ''' </summary>
    Private Sub ConectAndGetBDClasse()

        Dim xDBMS As String = ""
        Dim xSQL As String = ""

        If oCon.State = ObjectStateEnum.adStateClosed Then
            oCon.Open()
        End If

        xDBMS = oCon.Properties("DBMS Name").Value

        '0 Access , 1 Oracle , 2 SQL Server , 3 PostgreSQL , 4 HANA

        If xDBMS.ToUpper.Contains("ACCESS") Then

            mBDClasse = 0
            Return

        ElseIf xDBMS.ToUpper.Contains("ORACLE") Then

            mBDClasse = 1

            ' This runs on every call of this method, so the day-month-year date format is applied
            ' again each time the connection is checked. The PostgreSQL branch below does the same
            ' with DateStyle.
            xSQL = "ALTER SESSION Set NLS_DATE_FORMAT='DD-MM-YYYY'"
            oCon.Execute(xSQL)
            Return

        ElseIf xDBMS.ToUpper.Contains("SQL SERVER") Or xDBMS.ToUpper.Contains("SQLSERVER") Then

            mBDClasse = 2

            Return

        ElseIf xDBMS.ToUpper.Contains("POSTGRES") Then

            mBDClasse = 3

            xSQL = "Set DateStyle='European'"
            oCon.Execute(xSQL)
            Return

        ElseIf xDBMS.ToUpper.Contains("HANA") Or xDBMS.ToUpper.Contains("HDB") Or
        xDBMS.ToUpper.Contains("B1") Then

            mBDClasse = 4

            Return
        End If

        Throw New Exception("Falha ao conectar ao banco de dados. Verifique o BancoAntual e a CnxString no .config")

    End Sub


End Class
