Imports HMailLlib
Imports Xunit

Public Class CadastroEmailTests

    ''' <summary>
    ''' Fills every column with a value other than its default (Automatico 1, an attachment, parts 1
    ''' and 10), so a round trip shows each column was written.
    ''' </summary>
    Private Shared Function Modelo(ByVal pCod As String, ByVal pTipo As Short, Optional ByVal pHabilitado As Short = 0,
                                   Optional ByVal pAssinatura As Integer = 0) As o77CadastroEmail
        Return New o77CadastroEmail With {.CodTipoEmail = pCod, .Descricao = "Modelo " & pCod, .CodEmailCorp = "A1",
            .TipoEmail = pTipo, .Habilitado = pHabilitado, .Automatico = 1, .AnexoEmail = "anexo.pdf",
            .TextoEmail1 = "Olá " & pCod, .TextoEmail10 = "Fim", .CodAssinatura = pAssinatura}
    End Function

    ' A register on emptied tables, holding the given templates.
    Private Shared Function Cadastro(ByVal ParamArray pModelos() As o77CadastroEmail) As o77CadCadastroEmail
        ' Vazia empties the tables before the register is built, so each test sees only the
        ' templates it passes.
        Dim xCad As New o77CadCadastroEmail(Vazia())
        For Each xModelo In pModelos
            xCad.Inclui(xModelo)
        Next
        Return xCad
    End Function

    Private Shared Function AssinaturaNula(ByVal pCod As String) As Boolean
        ' Reads the column directly, because after Carrega a NULL and a stored 0 both come back as
        ' 0.
        Return Sql("SELECT CodAssinatura IS NULL FROM EML_CADASTRO_EMAIL WHERE CodTipoEmail = '" & pCod & "'")
    End Function

    <Fact>
    Sub MantemOsModelos()
        ' Inserted as T2, T1, T3, so expecting T1 before T2 from Carrega("") shows the list is
        ' sorted by code, not by insertion.
        Dim xCad = Cadastro(Modelo("T2", 10), Modelo("T1", 11), Modelo("T3", 12))
        Dim xEditado = Modelo("T1", 13, 1)
        xEditado.TextoEmail5 = "Caro d'Ávila"
        xEditado.TextoEmail10 = "Até"
        xCad.Edita(xEditado)
        ' The stored T3 has type 12 and this object has 0, so only the code decides which row
        ' goes.
        xCad.Exclui(Modelo("T3", 0))

        xCad.Carrega("")
        Assert.Equal(2, xCad.Contador)
        Assert.Equal({"T1", "T2"}, xCad.CadastroEmails.Cast(Of o77CadastroEmail).Select(Function(m) m.CodTipoEmail))
        With xCad.Item(1)
            Assert.Equal(13, .TipoEmail)
            Assert.Equal(1, .Habilitado)
            Assert.Equal(1, .Automatico)
            Assert.Equal("A1", .CodEmailCorp)
            Assert.Equal("anexo.pdf", .AnexoEmail)
            Assert.Equal("Olá T1", .TextoEmail1)
            Assert.Equal("Caro d'Ávila", .TextoEmail5)
            Assert.Equal("Até", .TextoEmail10)
        End With
    End Sub

    <Fact>
    Sub RecusaChaveRepetidaOuAusente()
        Dim xCad = Cadastro(Modelo("T1", 10))
        ' Each refused call must leave the table unchanged: one row remains, still of type 10.
        Assert.ThrowsAny(Of Exception)(Sub() xCad.Inclui(Modelo("T1", 11)))
        Assert.ThrowsAny(Of Exception)(Sub() xCad.Edita(Modelo("T2", 10)))
        xCad.Carrega("")
        Assert.Equal(1, xCad.Contador)
        Assert.Equal(10, xCad.Item(1).TipoEmail)
    End Sub

    <Fact>
    Sub GravaAAssinaturaOuNulo()
        ' T1 stores 7 and T2 stores NULL; editing T1 to -1 must make it NULL and T2 to 5 must set
        ' it, so after the sorted reload T1 reads 0 and T2 reads 5.
        Dim xCad = Cadastro(Modelo("T1", 10, 0, 7), Modelo("T2", 10, 0, 0))
        Assert.False(AssinaturaNula("T1"))
        Assert.True(AssinaturaNula("T2"))
        xCad.Edita(Modelo("T1", 10, 0, -1))
        Assert.True(AssinaturaNula("T1"))
        xCad.Edita(Modelo("T2", 10, 0, 5))
        xCad.Carrega("")
        Assert.Equal(0, xCad.Item(1).CodAssinatura)
        Assert.Equal(5, xCad.Item(2).CodAssinatura)
    End Sub

    <Fact>
    Sub DispensaAColunaAssinatura()
        ' Finally adds the column back, since the tests run one at a time on the same database and
        ' later ones need it.
        Sql("ALTER TABLE EML_CADASTRO_EMAIL DROP COLUMN CodAssinatura")
        Try
            Dim xCad = Cadastro(Modelo("T1", 10, 0, 7), Modelo("T2", 11))
            xCad.Edita(Modelo("T2", 12, 0, 5))
            xCad.Carrega("")
            Assert.Equal(0, xCad.Item(1).CodAssinatura)
            Assert.Equal(12, xCad.Item(2).TipoEmail)
            Assert.Equal(0, xCad.Item(2).CodAssinatura)
        Finally
            Sql("ALTER TABLE EML_CADASTRO_EMAIL ADD COLUMN CodAssinatura integer")
        End Try
    End Sub

    <Fact>
    Sub EscolheOModeloDoTipo()
        ' T1 comes first but is disabled, so type 10 must give T2; no template has type 12, so the
        ' result is Nothing.
        Dim xCad = Cadastro(Modelo("T1", 10, 1), Modelo("T2", 10), Modelo("T3", 11))
        Assert.Equal("T2", xCad.CarregaHabilitado(10).CodTipoEmail)
        Assert.Null(xCad.CarregaHabilitado(12))
    End Sub

    <Fact>
    Sub VerificaModeloHabilitado()
        Dim xCad = Cadastro(Modelo("T1", 10), Modelo("T2", 10, 1), Modelo("T3", 11), Modelo("T4", 11))
        ' With True the code is ignored: the answer is whether any enabled template has the type;
        ' type 10 has T1, type 12 has none.
        Assert.True(xCad.ExisteHabilitado(True, 10, "X"))
        Assert.False(xCad.ExisteHabilitado(True, 12, "X"))
        ' With False the named template's own row does not count: T1 is the only enabled type-10
        ' template, so false, while for T2 it is true.
        Assert.False(xCad.ExisteHabilitado(False, 10, "T1"))
        Assert.True(xCad.ExisteHabilitado(False, 10, "T2"))
        Assert.True(xCad.ExisteHabilitado(False, 11, "T3"))
        ' T3 is enabled under type 11; moving it to type 10 clashes with T1.
        Assert.True(xCad.ExisteHabilitado(False, 10, "T3"))
    End Sub

    <Fact>
    Sub MostraOErroDoBanco()
        Dim xCad = Cadastro()
        ' Renaming the table makes each call fail at the database; the message must name the
        ' failing step and the PostgreSQL error code.
        Sql("ALTER TABLE EML_CADASTRO_EMAIL RENAME TO EML_CADASTRO_EMAIL_X")
        Try
            ' 42P01: the table does not exist.
            Assert.Contains("BuscaChave: 42P01", Assert.Throws(Of Exception)(Sub() xCad.Inclui(Modelo("T1", 10))).Message)
            Assert.Contains("ExisteHabilitado: 42P01", Assert.Throws(Of Exception)(Function() xCad.ExisteHabilitado(True, 10, "T1")).Message)
        Finally
            Sql("ALTER TABLE EML_CADASTRO_EMAIL_X RENAME TO EML_CADASTRO_EMAIL")
        End Try
    End Sub

End Class
