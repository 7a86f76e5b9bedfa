''' <summary>
''' Holds one corporate e-mail account as four text values: a code, a description, the address and
''' its password. Each property only reads or writes its own backing field, which starts as an empty
''' string, with no checking or conversion. The class contains no data access or other logic.
''' </summary>
Public Class o77EmailCorpor

    Private Const ctObj As String = "o77EmailCorpor"

    Private mCodEmailCorp As String = ""
    Private mDescricao As String = ""
    Private mEmailCorporativo As String = ""
    Private mSenhaEmail As String = ""

    Public Property CodEmailCorp As String
        Get
            Return mCodEmailCorp
        End Get
        Set(ByVal value As String)
            mCodEmailCorp = value
        End Set
    End Property

    Public Property Descricao As String
        Get
            Return mDescricao
        End Get
        Set(ByVal value As String)
            mDescricao = value
        End Set
    End Property

    Public Property EmailCorporativo As String
        Get
            Return mEmailCorporativo
        End Get
        Set(ByVal value As String)
            mEmailCorporativo = value
        End Set
    End Property

    Public Property SenhaEmail As String
        Get
            Return mSenhaEmail
        End Get
        Set(ByVal value As String)
            mSenhaEmail = value
        End Set
    End Property

End Class
