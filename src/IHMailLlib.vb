Imports System

''' <summary>
''' Contract for the mail sending queue. AdicionarNaFilaEnvio defaults to pTipo 10, pOrigem "00"
''' and automatic sending off, and ServidorHabilitado also defaults pTipo to 10.
''' </summary>
Public Interface IHMailLlib

    'Função para adicionar um e-mail para a fila de envio
    Function AdicionarNaFilaEnvio(ByVal pCodEmpresa As String, ByVal pEstacao As Long, ByVal pDeNome As String,
                                  ByVal pPara As String, ByVal pAssunto As String, ByVal pConteudo As String,
                                  Optional ByVal pAnexo As String = "", Optional ByVal pTipo As Short = 10,
                                  Optional ByVal pOrigem As String = "00", Optional ByVal pEnvioAuto As Boolean = False) As String

    'Função para alterar registro na tabela de reenvio de emails
    Function AlterarRegistro() As String

    'Função para fazer o reenvio do email ao cliente
    Function Reenvio(ByVal PId As Long) As String

    'Função para remover da fila de envio
    Function RemoverDaFila(ByVal PId As Long) As String

    'Função para consultar historico 
    Function ConsultaHistorico() As String

    ''' <summary>
    ''' Returns the queue listing as a String, like the other query methods here.
    ''' </summary>
    Function listaFilaEnvio() As String

    'Função para verificar se tem servidor tipo não habilitado
    Function ServidorHabilitado(Optional ByVal pTipo As Short = 10) As Boolean

End Interface
