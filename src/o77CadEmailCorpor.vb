Option Strict Off
Option Explicit On
Imports ADODB


Public Class o77CadEmailCorpor

  ''' <summary>
  ''' Prefix put in front of every message rethrown by the data methods, so a caught error shows
  ''' which method of this class raised it.
  ''' </summary>
  Private Const ctObj As String = "o77CadEmailCorpor:"
  Private Const ctErr As String = "MITADEX"

  ''' <summary>
  ''' Set to 15 when Inclui finds the code already stored, and to 45 when Edita finds it missing; it
  ''' is set just before the matching exception is thrown.
  ''' </summary>
  Private mCodErro As Integer
  Private mDescErro As String = ""
  Private mTipoErro As Short
  ''' <summary>
  ''' Holds the o77EmailCorpor objects read by the latest Carrega call; it stays Nothing until
  ''' Carrega runs, so EmailsCorpor, Item and Contador need Carrega first.
  ''' </summary>
  Private mEmailsCorpor As Collection

  Private mOrdemSet As Short

  Private oCon As New ADODB.Connection
  ''' <summary>
  ''' Database kind found by ConectAndGetBDClasse from the provider name: 0 Access, 1 Oracle, 2 SQL
  ''' Server, 3 PostgreSQL, 4 HANA.
  ''' </summary>
  Private mBDClasse As Short
  ''' <summary>
  ''' The caller's connection replaces the one created in the field initializer and is shared, not
  ''' owned; this class opens it if it is closed but never closes it.
  ''' </summary>
  Sub New(pConexao As Connection)
    oCon = pConexao
    ' Checks the connection and the database kind at once, so an unsupported provider fails when
    ' the object is built.
    ConectAndGetBDClasse()
  End Sub

  WriteOnly Property OrdemSet() As Short
    Set(Value As Short)
      mOrdemSet = Value
    End Set
  End Property

  ReadOnly Property EmailsCorpor() As Collection
    Get
      EmailsCorpor = mEmailsCorpor
    End Get
  End Property

  ''' <summary>
  ''' Reads the VB Collection, whose positions start at 1; for example, after Carrega loads three
  ''' rows, valid indices are 1 to 3.
  ''' </summary>
  Default ReadOnly Property Item(pIndice As Short) As o77EmailCorpor
    Get
      Item = mEmailsCorpor.Item(pIndice)
    End Get
  End Property

  ReadOnly Property Contador() As Short
    Get
      Contador = mEmailsCorpor.Count
    End Get
  End Property

  ''' <summary>
  ''' True when at least one row has this code; Inclui and Edita use it to check for a duplicate or
  ''' a missing row before they write.
  ''' </summary>
  Private Function BuscaChave(pCodEmailCorp As String) As Boolean
    Dim rs As ADODB.Recordset = New ADODB.Recordset
    Dim cmd As New ADODB.Command
    Dim cSQL As String = ""

    Try
      ConectAndGetBDClasse()
      cSQL = "SELECT * FROM EML_EMAIL_CORPORATIVO"

      cSQL = cSQL & " WHERE CodEmailCorp = ?"

      With cmd
        .CommandType = ADODB.CommandTypeEnum.adCmdText
        .CommandText = cSQL
        ' The parameter size is forced to at least 1 so an empty code still gives a nonzero
        ' varchar length, and "" & turns a Nothing code into an empty string.
        .Parameters.Append(.CreateParameter("codigo", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput,
                                            Math.Max(1, Len(pCodEmailCorp)), "" & pCodEmailCorp))
        .ActiveConnection = oCon
        rs = .Execute()
      End With

      If rs.EOF Then
        BuscaChave = False
      Else
        BuscaChave = True
      End If

    Catch ex As Exception
      Throw New Exception(ctObj & "BuscaChave: " & ex.Message & " " & vbNewLine & ex.StackTrace)
    Finally
      ' Closes the recordset only if Execute opened it, so a failure before the query does not
      ' raise a second error here.
      If rs.State <> ADODB.ObjectStateEnum.adStateClosed Then rs.Close()
      rs = Nothing
      cmd = Nothing
    End Try
  End Function

  ''' <summary>
  ''' An empty code loads every row sorted by code, and any other code loads only the matching rows;
  ''' each call throws away the previous collection and rebuilds it.
  ''' </summary>
  Public Sub Carrega(pCodEmailCorp As String)
    Dim rs As ADODB.Recordset = New ADODB.Recordset
    Dim cmd As New ADODB.Command
    Dim oEmailCorp As o77EmailCorpor
    Dim cSQL As String = ""


    Try
      ConectAndGetBDClasse()


      If Not mEmailsCorpor Is Nothing Then
        mEmailsCorpor = Nothing
      End If
      mEmailsCorpor = New Collection

      cSQL = "SELECT * FROM EML_EMAIL_CORPORATIVO"

      If pCodEmailCorp <> "" Then
        cSQL = cSQL & " WHERE CodEmailCorp = ?"
        ' Only the filtered query gets a parameter, because the unfiltered SQL has no placeholder
        ' to bind.
        cmd.Parameters.Append(cmd.CreateParameter("codigo", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput,
                                                  Math.Max(1, Len(pCodEmailCorp)), pCodEmailCorp))
      Else
        cSQL = cSQL & " Order By CodEmailCorp "
      End If

      With cmd
        .CommandType = ADODB.CommandTypeEnum.adCmdText
        .CommandText = cSQL
        .ActiveConnection = oCon
        rs = .Execute()
      End With

      Do While Not rs.EOF

        oEmailCorp = New o77EmailCorpor


        ' Concatenating with "" turns a DBNull column into an empty string, so the object's string
        ' properties are never given a null.
        oEmailCorp.CodEmailCorp = "" & rs.Fields("CodEmailCorp").Value
        oEmailCorp.Descricao = "" & rs.Fields("Descricao").Value
        oEmailCorp.EmailCorporativo = "" & rs.Fields("EmailCorporativo").Value
        oEmailCorp.SenhaEmail = "" & rs.Fields("SenhaEmail").Value

        mEmailsCorpor.Add(oEmailCorp)

        rs.MoveNext()
      Loop

    Catch ex As Exception
      Throw New Exception(ctObj & "Carrega: " & ex.Message & " " & vbNewLine & ex.StackTrace)
    Finally
      If rs.State <> ADODB.ObjectStateEnum.adStateClosed Then rs.Close()
      rs = Nothing
      cmd = Nothing
    End Try
  End Sub
  ''' <summary>
  ''' Returns the description of the first matching row, or an empty string when no row has the
  ''' code.
  ''' </summary>
  Public Function BuscaDescricao(pCodEmailCorp As String) As String

    Dim rs As ADODB.Recordset = New ADODB.Recordset
    Dim cmd As New ADODB.Command
    Dim cSQL As String = ""


    Try
      ConectAndGetBDClasse()

      cSQL = "SELECT Descricao FROM EML_EMAIL_CORPORATIVO"

      cSQL = cSQL & " WHERE CodEmailCorp = ?"

      With cmd
        .CommandType = ADODB.CommandTypeEnum.adCmdText
        .CommandText = cSQL
        .Parameters.Append(.CreateParameter("codigo", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput,
                                            Math.Max(1, Len(pCodEmailCorp)), "" & pCodEmailCorp))
        .ActiveConnection = oCon
        rs = .Execute()
      End With

      If Not rs.EOF Then
        BuscaDescricao = rs.Fields("Descricao").Value
      Else
        BuscaDescricao = ""
      End If


    Catch ex As Exception
      Throw New Exception(ctObj & "BuscaDescricao: " & ex.Message & " " & vbNewLine & ex.StackTrace)
    Finally
      If rs.State <> ADODB.ObjectStateEnum.adStateClosed Then rs.Close()
      rs = Nothing
      cmd = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Rejects a code that is already stored before inserting; that exception passes through the
  ''' Catch below, so its message is wrapped a second time.
  ''' </summary>
  Public Sub Inclui(pObjeto As o77EmailCorpor)

    Dim cmd As New ADODB.Command


    Try
      ConectAndGetBDClasse()


      If BuscaChave(pObjeto.CodEmailCorp) Then
        mCodErro = 15
        Throw New Exception(ctObj & "Inclui: Registro já existe")
      End If

      With cmd
        .Name = "Inclui"
        .CommandType = ADODB.CommandTypeEnum.adCmdText


        .CommandText = "INSERT INTO EML_EMAIL_CORPORATIVO (CodEmailCorp, Descricao, EmailCorporativo, SenhaEmail)" & _
                       " VALUES (?, ?, ?, ?)"

        ' Parameters bind to the ? placeholders by position, so they are appended in the same
        ' column order as the INSERT list.
        .Parameters.Append(.CreateParameter("codigo", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput,
                                            10, pObjeto.CodEmailCorp))
        .Parameters.Append(.CreateParameter("descricao", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput,
                                            70, pObjeto.Descricao))
        .Parameters.Append(.CreateParameter("emailcorporativo", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput,
                                            250, pObjeto.EmailCorporativo))
        .Parameters.Append(.CreateParameter("senha", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput,
                                            70, pObjeto.SenhaEmail))

        .Prepared = True

        .ActiveConnection = oCon
        .Execute()

      End With

    Catch ex As Exception
      Throw New Exception(ctObj & "Inclui: " & ex.Message & " " & vbNewLine & ex.StackTrace)
    Finally
      cmd = Nothing
    End Try
  End Sub


  ''' <summary>
  ''' Updates every column except the key, and first throws if the code is not found.
  ''' </summary>
  Public Sub Edita(pObjeto As o77EmailCorpor)

    Dim cmd As New ADODB.Command

    Try
      ConectAndGetBDClasse()


      If Not BuscaChave(pObjeto.CodEmailCorp) Then
        mCodErro = 45
        Throw New Exception(ctObj & "Edita: Registro não existe")
      End If

      With cmd
        .Name = "Edita"
        .CommandType = ADODB.CommandTypeEnum.adCmdText

        .CommandText = "UPDATE EML_EMAIL_CORPORATIVO SET" & _
                       " Descricao = ?, " & _
                       " EmailCorporativo = ?, " & _
                       " SenhaEmail = ?" & _
                       " WHERE CodEmailCorp = ?"

        .Parameters.Append(.CreateParameter("descricao", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput,
                                            70, pObjeto.Descricao))
        .Parameters.Append(.CreateParameter("emailcorporativo", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput,
                                            250, pObjeto.EmailCorporativo))
        .Parameters.Append(.CreateParameter("senha", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput,
                                            70, pObjeto.SenhaEmail))

        ' The key goes last because its placeholder is in the WHERE clause, after the three SET
        ' placeholders.
        .Parameters.Append(.CreateParameter("codigo", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput,
                                            10, pObjeto.CodEmailCorp))
        .Prepared = True
        .ActiveConnection = oCon
        .Execute()
      End With

    Catch ex As Exception
      Throw New Exception(ctObj & "Edita: " & ex.Message & " " & vbNewLine & ex.StackTrace)
    Finally
      cmd = Nothing
    End Try

  End Sub

  ''' <summary>
  ''' Does no existence check: deleting a code with no row simply matches nothing.
  ''' </summary>
  Public Sub Exclui(pObjeto As o77EmailCorpor)

    Dim cSQL As String = ""
    Dim cmd As New ADODB.Command

    Try
      ConectAndGetBDClasse()

      cSQL = "DELETE FROM EML_EMAIL_CORPORATIVO"

      cSQL = cSQL & " WHERE CodEmailCorp = ?"
      cmd.Parameters.Append(cmd.CreateParameter("codigo", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput,
                                                Math.Max(1, Len(pObjeto.CodEmailCorp)), "" & pObjeto.CodEmailCorp))

      With cmd
        .CommandType = ADODB.CommandTypeEnum.adCmdText
        .CommandText = cSQL
        .ActiveConnection = oCon
        .Execute()
      End With

    Catch ex As Exception
      Throw New Exception(ctObj & "Exclui: " & ex.Message & " " & vbNewLine & ex.StackTrace)
    End Try
  End Sub


  ''' <summary>
  ''' Shifts each printable character (32 to 126) within a 95-symbol ring by a pseudo-random amount
  ''' and drops any other character. For example, 'A' (65) becomes 33; with j = 70, (33 + 70) Mod 95
  ''' = 8, which gives 40, '('.
  ''' </summary>
  Public Function CriptSenha(pSenha As String) As String
    Dim i As Short
    Dim j As Integer
    Dim pKey As Integer
    Dim pKeyBase As Short = 408
    Dim aKey As Short
    Dim cSenha As String = ""
    Dim vTam As Short

    vTam = pSenha.Length

    ' The integer 408 is converted to its string form here, because NumericPassword takes a String
    ' under Option Strict Off.
    pKey = NumericPassword(pKeyBase)
    ' Rnd(-1) resets the generator, and Randomize then seeds it with the fixed key. This makes the
    ' sequence of j values the same on every call, and DeCriptSenha depends on that.
    Rnd(-1)
    Randomize(pKey)
    For i = 1 To vTam

      aKey = Asc(Mid(pSenha, i, 1))
      If aKey >= 32 And aKey <= 126 Then
        aKey = aKey - 32
        ' j runs from 0 to 95, so j = 95 shifts a character the same way as j = 0.
        j = Int(96 * Rnd)
        aKey = (aKey + j) Mod 95
        aKey = aKey + 32
        cSenha = cSenha & ChrW(aKey)
      End If
    Next
    Return cSenha
  End Function
  ''' <summary>
  ''' Reverses CriptSenha by drawing the same j sequence and subtracting it. In the example, 40
  ''' gives 8; 8 - 70 = -62, which becomes 33 and then 65, 'A'. The output only lines up if the
  ''' input contains just the printable characters CriptSenha produces.
  ''' </summary>
  Public Function DeCriptSenha(pSenha As String) As String
    Dim i As Short
    Dim j As Integer
    Dim pKey As Integer
    Dim pKeyBase As Short = 408
    Dim aKey As Short
    Dim cSenha As String = ""
    Dim vTam As Short

    vTam = pSenha.Length
    pKey = NumericPassword(pKeyBase)
    Rnd(-1)
    Randomize(pKey)
    For i = 1 To vTam

      aKey = Asc(Mid(pSenha, i, 1))
      If aKey >= 32 And aKey <= 126 Then
        aKey = aKey - 32
        j = Int(96 * Rnd)
        aKey = (aKey - j) Mod 95
        ' VB's Mod keeps the sign of the dividend, so a negative remainder is moved back into the
        ' range 0 to 94.
        If aKey < 0 Then aKey = aKey + 95
        aKey = aKey + 32
        cSenha = cSenha & ChrW(aKey)
      End If
    Next
    Return cSenha
  End Function


  ''' <summary>
  ''' Folds the character codes into one integer with XOR. Each code is multiplied by powers of two
  ''' whose exponents step by 7 modulo 19 and by 13 modulo 23, so the result depends on both the
  ''' characters and their positions.
  ''' </summary>
  Private Function NumericPassword(ByVal password As String) As Integer
    Dim PWnumber, intPassword, P_value, Q_value As Integer
    Dim i As Short
    For i = 1 To password.Length
      intPassword = Asc(Mid(password, i, 1))
      PWnumber = PWnumber Xor (intPassword * 2 ^ P_value)
      PWnumber = PWnumber Xor (intPassword * 2 ^ Q_value)
      P_value = (P_value + 7) Mod 19
      Q_value = (Q_value + 13) Mod 23
    Next i
    NumericPassword = PWnumber
  End Function

  ''' <summary>
  ''' Runs at the start of each data method, so on Oracle and PostgreSQL the date-format session
  ''' command is sent again on every call.
  ''' </summary>
  Private Sub ConectAndGetBDClasse()

    Dim cDBMS As String = ""
    Dim cSQL As String = ""

    If oCon.State = ADODB.ObjectStateEnum.adStateClosed Then
      oCon.Open()
    End If

    ' The provider's DBMS Name property is compared in upper case, and the first matching branch
    ' wins, in the order Access, Oracle, SQL Server, PostgreSQL, HANA.
    cDBMS = oCon.Properties("DBMS Name").Value

    If cDBMS.ToUpper.Contains("ACCESS") Then
      mBDClasse = 0

    ElseIf cDBMS.ToUpper.Contains("ORACLE") Then
      mBDClasse = 1
      cSQL = "ALTER SESSION Set NLS_DATE_FORMAT='DD-MM-YYYY'"
      oCon.Execute(cSQL)

    ElseIf cDBMS.ToUpper.Contains("SQL SERVER") Or cDBMS.ToUpper.Contains("SQLSERVER") Then
      mBDClasse = 2

    ElseIf cDBMS.ToUpper.Contains("POSTGRES") Then
      mBDClasse = 3
      cSQL = "Set DateStyle='European'"
      oCon.Execute(cSQL)

    ElseIf cDBMS.ToUpper.Contains("HANA") Or cDBMS.ToUpper.Contains("HDB") Or cDBMS.ToUpper.Contains("B1") Then
      mBDClasse = 4
    Else
      ' Any provider name that matches none of the known databases stops the operation here,
      ' before any SQL is run.
      Throw New Exception("Falha ao conectar ao banco de dados. Verifique o BancoAntual e a CnxString no .config")
    End If

  End Sub

End Class
