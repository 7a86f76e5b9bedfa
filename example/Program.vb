Imports HMailLlib

' Registers an SMTP server for company 001 and one for the shared company 000, an account and a
' template of mail type 10, then reads back what a mail of that type for company 001 would use.
Module Program

    Sub Main()
        Dim xCon As New ADODB.Connection With {.ConnectionString = Environment.GetEnvironmentVariable("HMAIL_CONNECTION")}
        Dim xServidores As New o77CadServidor(xCon)
        Dim xContas As New o77CadEmailCorpor(xCon)
        Dim xModelos As New o77CadCadastroEmail(xCon)

        ' The rows of an earlier run go first, so that the example can run again.
        xServidores.Exclui(New o77Servidor With {.CodServidor = "EX000"})
        xServidores.Exclui(New o77Servidor With {.CodServidor = "EX001"})
        xContas.Exclui(New o77EmailCorpor With {.CodEmailCorp = "EXVENDAS"})
        xModelos.Exclui(New o77CadastroEmail With {.CodTipoEmail = "EX10"})

        xServidores.Inclui(New o77Servidor With {.CodServidor = "EX000", .Descricao = "Servidor comum", .CodEmpresa = "000",
            .Abrangencia = 1, .SMTP = "smtp.comum.example", .Porta = "25"})
        xServidores.Inclui(New o77Servidor With {.CodServidor = "EX001", .Descricao = "Servidor da empresa 001", .CodEmpresa = "001",
            .Abrangencia = 2, .SMTP = "smtp.empresa.example", .Porta = "587", .SSL = 1})
        xContas.Inclui(New o77EmailCorpor With {.CodEmailCorp = "EXVENDAS", .Descricao = "Vendas",
            .EmailCorporativo = "vendas@empresa.example", .SenhaEmail = xContas.CriptSenha("s3nha-Secreta")})
        xModelos.Inclui(New o77CadastroEmail With {.CodTipoEmail = "EX10", .Descricao = "Pedido enviado", .CodEmailCorp = "EXVENDAS",
            .TipoEmail = 10, .TextoEmail1 = "Prezado cliente,", .TextoEmail2 = "seu pedido foi enviado."})

        xServidores.CodEmpresa = "001"
        Dim xServidor = xServidores.CarregaHabilitado()
        Dim xModelo = xModelos.CarregaHabilitado(10)
        xContas.Carrega(xModelo.CodEmailCorp)
        Dim xConta = xContas.Item(1)

        Console.WriteLine("Servidor: " & xServidor.SMTP & " porta " & xServidor.Porta & " SSL " & xServidor.SSL)
        Console.WriteLine("Conta: " & xConta.EmailCorporativo & " senha " & xContas.DeCriptSenha(xConta.SenhaEmail))
        Console.WriteLine("Modelo: " & xModelo.TextoEmail1 & " " & xModelo.TextoEmail2)
    End Sub

End Module
