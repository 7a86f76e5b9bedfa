' Keeps the EML_CADASTRO_EMAIL table in step with o77CadastroEmail objects over a shared ADODB
' connection. The constructor opens the connection if needed, identifies the database type and
' checks once whether the optional CodAssinatura column exists. That flag then decides whether
' every read and write touches the column. Carrega fills the in-memory collection read through
' CadastroEmails, Item and Contador, while Inclui, Edita and Exclui write single rows keyed by
' CodTipoEmail. BuscaChave and ExisteHabilitado give the existence checks that insert and update
' rely on.
Imports ADODB
Imports System.Math
Imports Microsoft.VisualBasic

Public Class o77CadCadastroEmail

    ''' <summary>
    ''' Prefix put on every rethrown error message so the class and method that failed can be told
    ''' apart.
    ''' </summary>
    Const ctObj As String = "o77CadCadastroEmail:"
    Const ctErr As String = "MITADEX"


    Private mCodErro As Integer
    Private mDescErro As String = ""
    Private mTipoErro As Short

    ''' <summary>
    ''' Stays Nothing until Carrega runs, so CadastroEmails, Item and Contador must not be used
    ''' before the first Carrega call.
    ''' </summary>
    Private mCadastroEmails As Collection

    Private mOrdemSet As Short

    Private mTipoBanco As Short = -1
    Private oCon As New Connection
    ''' <summary>
    ''' Set by ConectAndGetBDClasse from the reported DBMS name: 0 Access, 1 Oracle, 2 SQL Server, 3
    ''' PostgreSQL, 4 HANA/HDB/B1.
    ''' </summary>
    Private mBDClasse As Short
    ''' <summary>
    ''' Cached once in the constructor, so a column added to the table later is not seen until a new
    ''' instance is created.
    ''' </summary>
    Private _ExisteCampoCodAssinatura As Boolean


    Public Sub New(ByVal pConexao As ADODB.Connection)
        ' Reuses the caller's connection object, so opening it here or changing its session
        ' settings also affects the caller.
        oCon = pConexao

        ConectAndGetBDClasse()

        ' Must come after ConectAndGetBDClasse has opened the connection, because the probe runs a
        ' query on it.
        _ExisteCampoCodAssinatura = CR_f77ExisteColunaTabela("EML_CADASTRO_EMAIL", "CodAssinatura")

    End Sub

    Public WriteOnly Property OrdemSet() As Short
        Set(ByVal Value As Short)
            mOrdemSet = Value
        End Set
    End Property

    Public ReadOnly Property CadastroEmails() As Collection
        Get
            CadastroEmails = mCadastroEmails
        End Get
    End Property

    ''' <summary>
    ''' The Short index goes straight to a VB Collection, which counts from 1, so valid values run
    ''' from 1 to Contador.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal pIndice As Short) As o77CadastroEmail
        Get
            Item = mCadastroEmails.Item(pIndice)
        End Get
    End Property

    Public ReadOnly Property Contador() As Short
        Get
            Contador = mCadastroEmails.Count
        End Get
    End Property

#Region " SqlTexto "
    ''' <summary>
    ''' Doubles each single quote so the value stays inside its quoted SQL literal, for example
    ''' O'Neil becomes O''Neil.
    ''' </summary>
    Private Function SqlTexto(ByVal pValor As String) As String
        SqlTexto = Replace(pValor, "'", "''")
    End Function
#End Region

#Region " BuscaChave "
    ''' <summary>
    ''' Returns True when at least one row has the given CodTipoEmail. Inclui uses it to refuse
    ''' duplicates and Edita uses it to require an existing row.
    ''' </summary>
    Private Function BuscaChave(ByVal pCodTipoEmail As String) As Boolean

        Dim oRes As New Recordset
        Dim vSQL As String = ""

        Try

            ConectAndGetBDClasse()

            vSQL = "SELECT * FROM EML_CADASTRO_EMAIL"
            vSQL = vSQL & " WHERE CodTipoEmail ='" & SqlTexto(pCodTipoEmail) & "'"

            oRes = oCon.Execute(vSQL, , 0)


            ' Only the presence of a first row matters, so no field is read.
            If oRes.EOF Then
                BuscaChave = False
            Else
                BuscaChave = True
            End If


        Catch e As Exception

            Throw New Exception(ctObj & "BuscaChave: " & e.Message & " " & vbCrLf & e.StackTrace)

        Finally

            ' Runs on success and on failure, so the recordset is never left open. The state check
            ' avoids closing one that never opened.
            If oRes.State <> ADODB.ObjectStateEnum.adStateClosed Then oRes.Close()
            oRes = Nothing

        End Try

    End Function
#End Region

#Region " Carrega "
    ''' <summary>
    ''' An empty code loads every row sorted by CodTipoEmail. Any other code loads only the rows
    ''' with that key, with no ORDER BY.
    ''' </summary>
    Public Sub Carrega(ByVal pCodTipoEmail As String)

        Dim oRes As New Recordset
        Dim oObjeto As o77CadastroEmail
        Dim vSQL As String = ""

        Try

            ConectAndGetBDClasse()


            If Not mCadastroEmails Is Nothing Then
                mCadastroEmails = Nothing
            End If
            ' The old collection is replaced before the query runs, so if it fails the caller is
            ' left with an empty or partly filled collection.
            mCadastroEmails = New Collection


            vSQL = "SELECT * FROM EML_CADASTRO_EMAIL"
            If pCodTipoEmail <> "" Then
                vSQL = vSQL & " WHERE CodTipoEmail ='" & SqlTexto(pCodTipoEmail) & "'"
            Else
                vSQL = vSQL & " Order By CodTipoEmail "
            End If

            oRes = oCon.Execute(vSQL, , 0)

            While Not oRes.EOF

                oObjeto = New o77CadastroEmail
                With oObjeto
                    ' Concatenating with "" turns a DBNull field into an empty string instead of
                    ' raising a cast error.
                    .CodTipoEmail = "" & oRes.Fields("CodTipoEmail").Value
                    .Descricao = "" & oRes.Fields("Descricao").Value
                    .CodEmailCorp = "" & oRes.Fields("CodEmailCorp").Value
                    If _ExisteCampoCodAssinatura Then
                        ' Prefixing "0" makes a NULL column come out as "0" and a value such as 7
                        ' as "07". Both convert back to the number on assignment, so NULL reads as
                        ' 0.
                        .CodAssinatura = 0 & oRes.Fields("CodAssinatura").Value
                    End If
                    .TipoEmail = 0 & oRes.Fields("TipoEmail").Value
                    .Habilitado = 0 & oRes.Fields("Habilitado").Value
                    .Automatico = 0 & oRes.Fields("Automatico").Value
                    .AnexoEmail = "" & oRes.Fields("AnexoEmail").Value
                    .TextoEmail1 = "" & oRes.Fields("TextoEmail1").Value
                    .TextoEmail2 = "" & oRes.Fields("TextoEmail2").Value
                    .TextoEmail3 = "" & oRes.Fields("TextoEmail3").Value
                    .TextoEmail4 = "" & oRes.Fields("TextoEmail4").Value
                    .TextoEmail5 = "" & oRes.Fields("TextoEmail5").Value
                    .TextoEmail6 = "" & oRes.Fields("TextoEmail6").Value
                    .TextoEmail7 = "" & oRes.Fields("TextoEmail7").Value
                    .TextoEmail8 = "" & oRes.Fields("TextoEmail8").Value
                    .TextoEmail9 = "" & oRes.Fields("TextoEmail9").Value
                    .TextoEmail10 = "" & oRes.Fields("TextoEmail10").Value
                End With
                mCadastroEmails.Add(oObjeto)

                oRes.MoveNext()
            End While


        Catch e As Exception

            Throw New Exception(ctObj & "Carrega: " & e.Message & " " & vbCrLf & e.StackTrace)

        Finally
            If oRes.State <> ADODB.ObjectStateEnum.adStateClosed Then oRes.Close()
            oRes = Nothing

        End Try

    End Sub
#End Region

#Region " Carrega Habilitado "
    ''' <summary>
    ''' Returns the first row matching Habilitado = 0 and the given TipoEmail, or Nothing when none
    ''' matches. With several matches, which row comes first depends on the database because there
    ''' is no ORDER BY.
    ''' </summary>
    Public Function CarregaHabilitado(ByVal pTipoEmail As Short) As o77CadastroEmail

        Dim oRes As New Recordset
        Dim oObjeto As o77CadastroEmail
        Dim vSQL As String = ""

        Try

            ConectAndGetBDClasse()

            vSQL = "SELECT * FROM EML_CADASTRO_EMAIL"
            vSQL = vSQL & " WHERE "
            vSQL = vSQL & "Habilitado = 0"
            vSQL = vSQL & " AND "
            vSQL = vSQL & "TipoEmail = " & pTipoEmail

            oRes = oCon.Execute(vSQL, , 0)


            If Not oRes.EOF Then
                oObjeto = New o77CadastroEmail
                With oObjeto
                    .CodTipoEmail = "" & oRes.Fields("CodTipoEmail").Value
                    .Descricao = "" & oRes.Fields("Descricao").Value
                    .CodEmailCorp = "" & oRes.Fields("CodEmailCorp").Value
                    If _ExisteCampoCodAssinatura Then
                        .CodAssinatura = 0 & oRes.Fields("CodAssinatura").Value
                    End If
                    .TipoEmail = 0 & oRes.Fields("TipoEmail").Value
                    .Habilitado = 0 & oRes.Fields("Habilitado").Value
                    .Automatico = 0 & oRes.Fields("Automatico").Value
                    .AnexoEmail = "" & oRes.Fields("AnexoEmail").Value
                    .TextoEmail1 = "" & oRes.Fields("TextoEmail1").Value
                    .TextoEmail2 = "" & oRes.Fields("TextoEmail2").Value
                    .TextoEmail3 = "" & oRes.Fields("TextoEmail3").Value
                    .TextoEmail4 = "" & oRes.Fields("TextoEmail4").Value
                    .TextoEmail5 = "" & oRes.Fields("TextoEmail5").Value
                    .TextoEmail6 = "" & oRes.Fields("TextoEmail6").Value
                    .TextoEmail7 = "" & oRes.Fields("TextoEmail7").Value
                    .TextoEmail8 = "" & oRes.Fields("TextoEmail8").Value
                    .TextoEmail9 = "" & oRes.Fields("TextoEmail9").Value
                    .TextoEmail10 = "" & oRes.Fields("TextoEmail10").Value

                End With
                CarregaHabilitado = oObjeto
            Else
                CarregaHabilitado = Nothing
            End If

        Catch e As Exception

            ' Unlike the other methods, this message is prefixed with the table name and leaves
            ' out the stack trace.
            Throw New Exception("EML_CADASTRO_EMAIL: " & e.Message)

        Finally

            If oRes.State <> ADODB.ObjectStateEnum.adStateClosed Then oRes.Close()
            oRes = Nothing

        End Try

    End Function
#End Region

#Region " Inclui "
    ''' <summary>
    ''' Fails with error 15 when the key already exists. Err.Raise throws an exception that the
    ''' Catch below wraps with the "Inclui:" prefix.
    ''' </summary>
    Public Sub Inclui(ByVal pObjeto As HMailLlib.o77CadastroEmail)
        Dim vSQL As String = ""

        Try

            ConectAndGetBDClasse()

            If BuscaChave(pObjeto.CodTipoEmail) Then
                mCodErro = 15
                Err.Raise(mCodErro, ctObj & "Inclui", , ctErr)
            End If

            vSQL = "INSERT INTO EML_CADASTRO_EMAIL("
            vSQL = vSQL & "CodTipoEmail,"
            vSQL = vSQL & "Descricao,"
            vSQL = vSQL & "CodEmailCorp,"
            vSQL = vSQL & "TipoEmail,"
            vSQL = vSQL & "Habilitado,"
            vSQL = vSQL & "Automatico,"
            vSQL = vSQL & "AnexoEmail,"
            vSQL = vSQL & "TextoEmail1,"
            vSQL = vSQL & "TextoEmail2,"
            vSQL = vSQL & "TextoEmail3,"
            vSQL = vSQL & "TextoEmail4,"
            vSQL = vSQL & "TextoEmail5,"
            vSQL = vSQL & "TextoEmail6,"
            vSQL = vSQL & "TextoEmail7,"
            vSQL = vSQL & "TextoEmail8,"
            vSQL = vSQL & "TextoEmail9,"
            vSQL = vSQL & "TextoEmail10"
            ' The optional column is added last to both the column list and the value list, so the
            ' two stay in the same order.
            If _ExisteCampoCodAssinatura Then vSQL = vSQL & ", CodAssinatura"
            vSQL = vSQL & ")"
            vSQL = vSQL & " VALUES "
            vSQL = vSQL & "("
            With pObjeto
                vSQL = vSQL & "'" & SqlTexto(.CodTipoEmail) & "',"
                vSQL = vSQL & "'" & SqlTexto(.Descricao) & "',"
                vSQL = vSQL & "'" & SqlTexto(.CodEmailCorp) & "',"
                ' Numeric properties are written without quotes. Their order here must match the
                ' column names listed above.
                vSQL = vSQL & "" & .TipoEmail & ","
                vSQL = vSQL & "" & .Habilitado & ","
                vSQL = vSQL & "" & .Automatico & ","
                vSQL = vSQL & "'" & SqlTexto(.AnexoEmail) & "',"
                vSQL = vSQL & "'" & SqlTexto(.TextoEmail1) & "',"
                vSQL = vSQL & "'" & SqlTexto(.TextoEmail2) & "',"
                vSQL = vSQL & "'" & SqlTexto(.TextoEmail3) & "',"
                vSQL = vSQL & "'" & SqlTexto(.TextoEmail4) & "',"
                vSQL = vSQL & "'" & SqlTexto(.TextoEmail5) & "',"
                vSQL = vSQL & "'" & SqlTexto(.TextoEmail6) & "',"
                vSQL = vSQL & "'" & SqlTexto(.TextoEmail7) & "',"
                vSQL = vSQL & "'" & SqlTexto(.TextoEmail8) & "',"
                vSQL = vSQL & "'" & SqlTexto(.TextoEmail9) & "',"
                vSQL = vSQL & "'" & SqlTexto(.TextoEmail10) & "'"
                If _ExisteCampoCodAssinatura Then
                    ' A signature code of zero or below is stored as NULL, for example 0 gives
                    ' ",NULL" and 12 gives ",12".
                    If .CodAssinatura <= 0 Then
                        vSQL = vSQL & ",NULL"
                    Else
                        vSQL = vSQL & String.Format(",{0}", .CodAssinatura)
                    End If
                End If
            End With
            vSQL = vSQL & ")"

            oCon.Execute(vSQL)

        Catch e As Exception

            Throw New Exception(ctObj & "Inclui: " & e.Message & " " & vbCrLf & e.StackTrace)

        End Try

    End Sub
#End Region

#Region " Edita "
    ''' <summary>
    ''' Fails with error 45 when no row has the key. CodTipoEmail is only used in the WHERE clause
    ''' and cannot be changed through this method.
    ''' </summary>
    Public Sub Edita(ByVal pObjeto As o77CadastroEmail)
        Dim vSQL As String = ""

        Try

            ConectAndGetBDClasse()

            If Not BuscaChave(pObjeto.CodTipoEmail) Then
                mCodErro = 45
                Err.Raise(mCodErro, ctObj & "Edita", , ctErr)
            End If

            With pObjeto
                vSQL = "UPDATE EML_CADASTRO_EMAIL SET "
                vSQL = vSQL & "Descricao ='" & SqlTexto(.Descricao) & "',"
                vSQL = vSQL & "CodEmailCorp ='" & SqlTexto(.CodEmailCorp) & "',"
                vSQL = vSQL & "TipoEmail =  " & .TipoEmail & ","
                vSQL = vSQL & "Habilitado = " & .Habilitado & ","
                vSQL = vSQL & "Automatico = " & .Automatico & ","
                vSQL = vSQL & "AnexoEmail ='" & SqlTexto(.AnexoEmail) & "',"
                vSQL = vSQL & "TextoEmail1 ='" & SqlTexto(.TextoEmail1) & "',"
                vSQL = vSQL & "TextoEmail2 ='" & SqlTexto(.TextoEmail2) & "',"
                vSQL = vSQL & "TextoEmail3 ='" & SqlTexto(.TextoEmail3) & "',"
                vSQL = vSQL & "TextoEmail4 ='" & SqlTexto(.TextoEmail4) & "',"
                vSQL = vSQL & "TextoEmail5 ='" & SqlTexto(.TextoEmail5) & "',"
                vSQL = vSQL & "TextoEmail6 ='" & SqlTexto(.TextoEmail6) & "',"
                vSQL = vSQL & "TextoEmail7 ='" & SqlTexto(.TextoEmail7) & "',"
                vSQL = vSQL & "TextoEmail8 ='" & SqlTexto(.TextoEmail8) & "',"
                vSQL = vSQL & "TextoEmail9 ='" & SqlTexto(.TextoEmail9) & "',"
                vSQL = vSQL & "TextoEmail10 ='" & SqlTexto(.TextoEmail10) & "'"
                If _ExisteCampoCodAssinatura Then
                    ' Uses the same rule as Inclui: zero or below clears the column to NULL.
                    If .CodAssinatura <= 0 Then
                        vSQL = vSQL & ",CodAssinatura = NULL"
                    Else
                        vSQL = vSQL & String.Format(",CodAssinatura = {0}", .CodAssinatura)
                    End If
                End If

                vSQL = vSQL & " WHERE CodTipoEmail ='" & SqlTexto(.CodTipoEmail) & "'"
            End With

            oCon.Execute(vSQL)

        Catch e As Exception

            Throw New Exception(ctObj & "Edita: " & e.Message & " " & vbCrLf & e.StackTrace)

        End Try

    End Sub
#End Region

#Region " Exclui "
    ''' <summary>
    ''' No existence check is made, so a key with no row deletes nothing and raises no error. A key
    ''' shared by several rows removes all of them.
    ''' </summary>
    Public Sub Exclui(ByVal pObjeto As HMailLlib.o77CadastroEmail)

        Dim vSQL As String = ""

        Try

            ConectAndGetBDClasse()

            With pObjeto
                vSQL = "DELETE FROM EML_CADASTRO_EMAIL"
                vSQL = vSQL & " WHERE CodTipoEmail ='" & SqlTexto(.CodTipoEmail) & "'"
            End With

            oCon.Execute(vSQL)

        Catch e As Exception

            Throw New Exception(ctObj & "Exclui: " & e.Message & " " & vbCrLf & e.StackTrace)

        End Try
    End Sub
#End Region

#Region " ExisteHabilitado "
    ''' <summary>
    ''' Tells whether another row already has Habilitado = 0 for the given TipoEmail. With pInclusao
    ''' True, any such row counts. Otherwise the row named by pCodTipoEmail is excluded from the
    ''' count.
    ''' </summary>
    Public Function ExisteHabilitado(ByVal pInclusao As Boolean, ByVal pTipoEmail As Short, ByVal pCodTipoEmail As String) As Boolean
        Dim ors As New Recordset
        Dim vTotReg As Integer
        Dim vSQL As String = ""

        Try

            ConectAndGetBDClasse()

            ' COUNT always returns exactly one row, so TotReg can be read without an EOF check.
            vSQL = "SELECT COUNT(CodTipoEmail) AS TotReg FROM EML_CADASTRO_EMAIL"
            vSQL = vSQL & " WHERE "
            vSQL = vSQL & "Habilitado = 0"
            vSQL = vSQL & " AND "
            vSQL = vSQL & "TipoEmail = " & pTipoEmail
            ors = oCon.Execute(vSQL, ADODB.CursorTypeEnum.adOpenForwardOnly)
            ' Uses the same "0" prefix as Carrega, for example a count of 2 becomes "02" and then
            ' 2.
            vTotReg = 0 & ors.Fields("TotReg").Value

            If pInclusao Then
                If vTotReg > 0 Then
                    ExisteHabilitado = True
                Else
                    ExisteHabilitado = False
                End If
            Else
                vSQL = "SELECT * FROM EML_CADASTRO_EMAIL"
                vSQL = vSQL & " WHERE "
                vSQL = vSQL & " CodTipoEmail = '" & SqlTexto(pCodTipoEmail) & "'"
                ' The count recordset must be closed before the variable is reused for the row
                ' query.
                ors.Close()
                ors = oCon.Execute(vSQL, , 0)

                ' On edit, the count includes the row being edited if it is already enabled. With
                ' exactly one match and the stored row having Habilitado = 0 and this type, that
                ' match is this row, so the result is False. Two or more enabled rows always give
                ' True.
                Select Case vTotReg
                    Case 0
                        ExisteHabilitado = False

                    Case 1
                        If ors.Fields("Habilitado").Value = 0 And ors.Fields("TipoEmail").Value = pTipoEmail Then
                            ExisteHabilitado = False
                        Else
                            ExisteHabilitado = True
                        End If

                    Case Is > 1
                        ExisteHabilitado = True

                End Select
            End If

        Catch e As Exception

            Throw New Exception(ctObj & "ExisteHabilitado: " & e.Message & " " & vbCrLf & e.StackTrace)

        Finally
            If ors.State <> ADODB.ObjectStateEnum.adStateClosed Then ors.Close()
            ors = Nothing
        End Try

    End Function
#End Region

#Region "Connect and Get BDClasse"
    ''' <summary>
    ''' Called at the start of every public method. It reopens a closed connection and reruns the
    ''' session statements for Oracle and PostgreSQL on each call.
    ''' </summary>
    Private Sub ConectAndGetBDClasse()

        Dim vDBMS As String = ""
        Dim vSQL As String = ""
        If oCon.State = ADODB.ObjectStateEnum.adStateClosed Then
            oCon.Open()
        End If

        ' "DBMS Name" is the name the ADO provider reports for the connected server. The checks
        ' below match it as upper-case substrings.
        vDBMS = oCon.Properties("DBMS Name").Value

        ' The checks run in order and the first match wins. A name matching none of them raises
        ' the error in the Else branch.
        If vDBMS.ToUpper.Contains("ACCESS") Then
            mBDClasse = 0
        ElseIf vDBMS.ToUpper.Contains("ORACLE") Then
            mBDClasse = 1
            ' Sets the session date format to day-month-year for this connection.
            vSQL = "ALTER SESSION Set NLS_DATE_FORMAT='DD-MM-YYYY'"
            oCon.Execute(vSQL)
        ElseIf vDBMS.ToUpper.Contains("SQL SERVER") Or vDBMS.ToUpper.Contains("SQLSERVER") Then
            mBDClasse = 2
        ElseIf vDBMS.ToUpper.Contains("POSTGRES") Then
            mBDClasse = 3
            ' Sets the PostgreSQL date style to European for this session.
            vSQL = "Set DateStyle='European'"
            oCon.Execute(vSQL)
        ElseIf vDBMS.ToUpper.Contains("HANA") Or vDBMS.ToUpper.Contains("HDB") Or vDBMS.ToUpper.Contains("B1") Then
            mBDClasse = 4
        Else
            Throw New Exception("Falha ao conectar ao banco de dados. Verifique o BancoAntual e a CnxString no .config")
        End If

    End Sub
#End Region

#Region " CR_f77ExisteColunaTabela "
    ''' <summary>
    ''' Detects the column by running a plain SELECT of it. Any exception counts as missing,
    ''' including a connection or DBMS detection failure inside the Try.
    ''' </summary>
    Private Function CR_f77ExisteColunaTabela(ByVal pTabela As String, ByVal pColuna As String) As Boolean
        Dim oDs As New Recordset
        Try

            ConectAndGetBDClasse()

            ' Table and column names are placed unquoted into the SQL, so they must be valid
            ' identifiers for the connected database.
            Dim vSQL As String = "SELECT " & pColuna & " FROM " & pTabela
            oDs = oCon.Execute(vSQL, , 0)

            Return True

        Catch ex As Exception
            Return False

        Finally
            ' Closes the probe recordset if the SELECT opened it. When Execute failed, oDs is
            ' still the closed Recordset created at declaration.
            If oDs.State <> ADODB.ObjectStateEnum.adStateClosed Then oDs.Close()
        End Try
    End Function
#End Region


End Class
