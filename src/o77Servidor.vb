''' <summary>
''' Carries one row of the EML_SERVIDOR_EMAIL table between the database and callers.
''' o77CadServidor's Carrega and CarregaHabilitado fill these properties from query columns, and its
''' Inclui and Edita build their INSERT and UPDATE statements from them. CodServidor is the key that
''' Inclui, Edita and Exclui use to find the row. Text fields start as empty strings and Short
''' fields as zero, while Porta is kept as text. Every property only reads or writes its own backing
''' field with no checking, so ranges and formats are whatever the caller or the database supplies.
''' </summary>
Public Class o77Servidor

    Private Const ctObj As String = "o77Servidor"

    Private mCodServidor As String = ""
    Private mDescricao As String = ""
    Private mAbrangencia As Short
    Private mCodEmpresa As String = ""
    Private mNroFilial As Short
    Private mHabilitado As Short
    Private mSMTP As String = ""
    Private mPorta As String = ""
    Private mSSL As Short

    Public Property CodServidor As String
        Get
            Return mCodServidor
        End Get
        Set(ByVal value As String)
            mCodServidor = value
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

    Public Property Abrangencia As Short
        Get
            Return mAbrangencia
        End Get
        Set(ByVal value As Short)
            mAbrangencia = value
        End Set
    End Property

    Public Property CodEmpresa As String
        Get
            Return mCodEmpresa
        End Get
        Set(ByVal value As String)
            mCodEmpresa = value
        End Set
    End Property

    Public Property NroFilial As Short
        Get
            Return mNroFilial
        End Get
        Set(ByVal value As Short)
            mNroFilial = value
        End Set
    End Property

    Public Property Habilitado As Short
        Get
            Return mHabilitado
        End Get
        Set(ByVal value As Short)
            mHabilitado = value
        End Set
    End Property

    Public Property SMTP As String
        Get
            Return mSMTP
        End Get
        Set(ByVal value As String)
            mSMTP = value
        End Set
    End Property

    Public Property Porta As String
        Get
            Return mPorta
        End Get
        Set(ByVal value As String)
            mPorta = value
        End Set
    End Property

    Public Property SSL As Short
        Get
            Return mSSL
        End Get
        Set(ByVal value As Short)
            mSSL = value
        End Set
    End Property

End Class
