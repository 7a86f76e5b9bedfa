Imports HMailLlib
Imports Xunit

Public Class ServidorTests

    ''' <summary>
    ''' Every server gets SSL 1 and port 587; Habilitado 1 keeps a server out of CarregaHabilitado
    ''' in these tests.
    ''' </summary>
    Private Shared Function Servidor(ByVal pCod As String, ByVal pEmpresa As String, ByVal pAbrangencia As Short,
                                     Optional ByVal pHabilitado As Short = 0) As o77Servidor
        Return New o77Servidor With {.CodServidor = pCod, .Descricao = "Servidor " & pCod, .CodEmpresa = pEmpresa,
            .Abrangencia = pAbrangencia, .Habilitado = pHabilitado, .SMTP = "smtp." & pCod, .Porta = "587", .SSL = 1}
    End Function

    ' A register on emptied tables, holding the given servers.
    Private Shared Function Cadastro(ByVal ParamArray pServidores() As o77Servidor) As o77CadServidor
        Dim xCad As New o77CadServidor(Vazia())
        For Each xServidor In pServidores
            xCad.Inclui(xServidor)
        Next
        Return xCad
    End Function

    <Fact>
    Sub MantemOsServidores()
        Dim xCad = Cadastro(Servidor("S2", "001", 1), Servidor("S1", "001", 1), Servidor("S3", "000", 2), Servidor("S4", "002", 1))
        Dim xEditado = Servidor("S1", "001", 3)
        xEditado.Descricao = "D'Ávila"
        xEditado.Porta = "465"
        xCad.Edita(xEditado)
        ' S4 is removed by code alone; the company and scope passed are blank.
        xCad.Exclui(Servidor("S4", "", 0))

        xCad.Carrega("")
        ' The order S3, S1, S2 matches sorting by company, 000 before 001, and then by code.
        Assert.Equal({"S3", "S1", "S2"}, xCad.Servidores.Cast(Of o77Servidor).Select(Function(s) s.CodServidor))
        xCad.Carrega("S1")
        Assert.Equal(1, xCad.Contador)
        With xCad.Item(1)
            Assert.Equal("D'Ávila", .Descricao)
            Assert.Equal(3, .Abrangencia)
            Assert.Equal("001", .CodEmpresa)
            Assert.Equal("smtp.S1", .SMTP)
            Assert.Equal("465", .Porta)
            Assert.Equal(1, .SSL)
        End With
    End Sub

    <Fact>
    Sub RecusaChaveRepetidaOuAusente()
        Dim xCad = Cadastro(Servidor("S1", "001", 1))
        Assert.Contains("Registro já existe", Assert.ThrowsAny(Of Exception)(Sub() xCad.Inclui(Servidor("S1", "002", 2))).Message)
        Assert.Contains("Registro não existe", Assert.ThrowsAny(Of Exception)(Sub() xCad.Edita(Servidor("S2", "001", 1))).Message)
        xCad.Carrega("")
        ' The refused insert must not have overwritten S1, which keeps company 001.
        Assert.Equal("001", xCad.Item(1).CodEmpresa)
        Assert.Equal(1, xCad.Contador)
    End Sub

    <Fact>
    Sub EscolheOServidorDaEmpresa()
        ' Both picks match taking the enabled server of the company or of 000 with the highest
        ' Abrangencia: B (2) over A (1) for 001, D (9) over B (2) for 002.
        Dim xCad = Cadastro(Servidor("A", "001", 1), Servidor("B", "000", 2), Servidor("C", "001", 5, 1), Servidor("D", "002", 9))
        xCad.CodEmpresa = "001"
        Assert.Equal("B", xCad.CarregaHabilitado().CodServidor)
        xCad.CodEmpresa = "002"
        Assert.Equal("D", xCad.CarregaHabilitado().CodServidor)
    End Sub

    <Fact>
    Sub IgnoraOutraEmpresaEDesabilitados()
        ' D belongs to 002 and E is disabled, so company 001 has no candidate at all.
        Dim xCad = Cadastro(Servidor("D", "002", 4), Servidor("E", "001", 4, 1))
        xCad.CodEmpresa = "001"
        Assert.Null(xCad.CarregaHabilitado())
        Assert.False(xCad.ExisteHabilitado(True, "X", 4))
    End Sub

    <Fact>
    Sub VerificaServidorHabilitado()
        Dim xCad = Cadastro(Servidor("A", "000", 1), Servidor("B", "001", 2), Servidor("C", "000", 2))
        xCad.CodEmpresa = "001"
        ' With True, any enabled server of 001 or 000 with the scope counts: A (000) has 1, none
        ' has 3.
        Assert.True(xCad.ExisteHabilitado(True, "X", 1))
        Assert.False(xCad.ExisteHabilitado(True, "X", 3))
        ' With False the named server's own row is left out: A alone has scope 1, but B's scope 2
        ' is also held by C.
        Assert.False(xCad.ExisteHabilitado(False, "A", 1))
        Assert.True(xCad.ExisteHabilitado(False, "B", 2))
    End Sub

End Class
