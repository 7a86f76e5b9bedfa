Imports HMailLlib
Imports Xunit

Public Class EmailCorporTests

    Private Shared Function Conta(ByVal pCod As String, ByVal pDescricao As String) As o77EmailCorpor
        ' The address is the code in lower case, so each account's address differs too.
        Return New o77EmailCorpor With {.CodEmailCorp = pCod, .Descricao = pDescricao,
            .EmailCorporativo = LCase(pCod) & "@empresa.com", .SenhaEmail = "senha"}
    End Function

    <Fact>
    Sub MantemAsContas()
        Dim xCad As New o77CadEmailCorpor(Vazia())
        xCad.Inclui(Conta("B1", "Conta B"))
        xCad.Inclui(Conta("A1", "Conta d'A"))
        xCad.Inclui(Conta("C1", "Conta C"))
        Dim xEditada = Conta("A1", "Conta d'A")
        ' The apostrophes in description, address and password check that quoted text is stored
        ' and read back unchanged.
        xEditada.EmailCorporativo = "o'brien@empresa.com"
        xEditada.SenhaEmail = "s'x"
        xCad.Edita(xEditada)
        xCad.Exclui(Conta("C1", ""))

        ' Carrega("") loads every account ordered by code; Carrega with a code loads just that
        ' one.
        xCad.Carrega("")
        Assert.Equal({"A1", "B1"}, xCad.EmailsCorpor.Cast(Of o77EmailCorpor).Select(Function(c) c.CodEmailCorp))
        xCad.Carrega("A1")
        Assert.Equal(1, xCad.Contador)
        Assert.Equal("o'brien@empresa.com", xCad.Item(1).EmailCorporativo)
        Assert.Equal("s'x", xCad.Item(1).SenhaEmail)
        ' BuscaDescricao gives "" for an unknown code and leaves the loaded list alone, so
        ' Contador is still 1 afterwards.
        Assert.Equal("Conta d'A", xCad.BuscaDescricao("A1"))
        Assert.Equal("", xCad.BuscaDescricao("ZZ"))
        Assert.Equal(1, xCad.Contador)
    End Sub

    <Fact>
    Sub RecusaChaveRepetidaOuAusente()
        Dim xCad As New o77CadEmailCorpor(Vazia())
        xCad.Inclui(Conta("A1", "Conta A"))
        Assert.Contains("Registro já existe", Assert.ThrowsAny(Of Exception)(Sub() xCad.Inclui(Conta("A1", "Outra"))).Message)
        Assert.Contains("Registro não existe", Assert.ThrowsAny(Of Exception)(Sub() xCad.Edita(Conta("B1", "Conta B"))).Message)
        Assert.Equal("Conta A", xCad.BuscaDescricao("A1"))
        Assert.Equal("", xCad.BuscaDescricao("B1"))
    End Sub

    <Fact>
    Sub CodificaASenha()
        Dim xSenhas = {"S3nha#'x ~", "outra senha 123"}
        Dim xCad As New o77CadEmailCorpor(Vazia())
        For i = 0 To 1
            Dim xConta = Conta("C" & i, "Conta")
            ' The stored form must differ from the plain password.
            xConta.SenhaEmail = xCad.CriptSenha(xSenhas(i))
            Assert.NotEqual(xSenhas(i), xConta.SenhaEmail)
            xCad.Inclui(xConta)
        Next

        ' Another instance, as another caller, decodes what was stored.
        Dim xOutro As New o77CadEmailCorpor(Conexao())
        ' A second instance on a fresh connection must decode what the first encoded, so decoding
        ' relies on no state kept by the encoding instance.
        xOutro.Carrega("")
        For i = 0 To 1
            ' Item is 1-based and the list comes back as C0 then C1, so Item(i + 1) pairs with
            ' xSenhas(i).
            Assert.Equal(xSenhas(i), xOutro.DeCriptSenha(xOutro.Item(i + 1).SenhaEmail))
        Next
    End Sub

End Class
