''' <summary>
''' One row of EML_CADASTRO_EMAIL, a mail template, with a property per column. o77CadCadastroEmail
''' fills it from queries and builds its SQL from it.
''' </summary>
Public Class o77CadastroEmail

    Private Const ctObj As String = "o77CadastroEmail"

    ''' <summary>
    ''' Key of the template: the tests expect Inclui to refuse a code already stored and Edita to
    ''' refuse one not stored, and Exclui needs only this field set.
    ''' </summary>
    Private mCodTipoEmail As String = ""
    ''' <summary>
    ''' String fields start as "" so that an unset part reads back as an empty string, not Nothing,
    ''' until a caller sets it.
    ''' </summary>
    Private mDescricao As String = ""
    ''' <summary>
    ''' Code of the corporate account that o77CadEmailCorpor.Carrega loads to send this template's
    ''' mail, as Program does with the template it picked.
    ''' </summary>
    Private mCodEmailCorp As String = ""
    ''' <summary>
    ''' 0 means no signature: o77CadCadastroEmail stores it as NULL.
    ''' </summary>
    Private mCodAssinatura As Integer
    ''' <summary>
    ''' Mail type that CarregaHabilitado and ExisteHabilitado of o77CadCadastroEmail select by;
    ''' several templates may share one type, as the tests store T1 and T2 under type 10.
    ''' </summary>
    Private mTipoEmail As Short
    ''' <summary>
    ''' o77CadCadastroEmail's queries treat 0 as enabled.
    ''' </summary>
    Private mHabilitado As Short
    ''' <summary>
    ''' The tests only check that it is stored and read back unchanged.
    ''' </summary>
    Private mAutomatico As Short
    Private mAnexoEmail As String = ""
    ''' <summary>
    ''' First of ten text parts of the body, each in its own column; a caller joins the parts it
    ''' uses, as Program joins parts 1 and 2 with a space.
    ''' </summary>
    Private mTextoEmail1 As String = ""
    Private mTextoEmail2 As String = ""
    Private mTextoEmail3 As String = ""
    Private mTextoEmail4 As String = ""
    Private mTextoEmail5 As String = ""
    Private mTextoEmail6 As String = ""
    Private mTextoEmail7 As String = ""
    Private mTextoEmail8 As String = ""
    Private mTextoEmail9 As String = ""
    ''' <summary>
    ''' Last text part; like the others it keeps quotes and accented letters, as the tests store
    ''' d'Ávila and Até.
    ''' </summary>
    Private mTextoEmail10 As String = ""

    Public Property CodTipoEmail As String
        Get
            Return mCodTipoEmail
        End Get
        Set(ByVal value As String)
            mCodTipoEmail = value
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

    Public Property CodEmailCorp As String
        Get
            Return mCodEmailCorp
        End Get
        Set(ByVal value As String)
            mCodEmailCorp = value
        End Set
    End Property

    ''' <summary>
    ''' The tests expect -1 to be stored as NULL as well as 0, a NULL column to read back as 0, and
    ''' the register to keep working, reading 0, when the table has no CodAssinatura column.
    ''' </summary>
    Public Property CodAssinatura As Integer
        Get
            Return mCodAssinatura
        End Get
        Set(ByVal value As Integer)
            mCodAssinatura = value
        End Set
    End Property

    Public Property TipoEmail As Short
        Get
            Return mTipoEmail
        End Get
        Set(ByVal value As Short)
            mTipoEmail = value
        End Set
    End Property

    ''' <summary>
    ''' A template with 1 here is passed over by CarregaHabilitado in the tests, even when it is the
    ''' first of its type.
    ''' </summary>
    Public Property Habilitado As Short
        Get
            Return mHabilitado
        End Get
        Set(ByVal value As Short)
            mHabilitado = value
        End Set
    End Property

    Public Property Automatico As Short
        Get
            Return mAutomatico
        End Get
        Set(ByVal value As Short)
            mAutomatico = value
        End Set
    End Property

    Public Property AnexoEmail As String
        Get
            Return mAnexoEmail
        End Get
        Set(ByVal value As String)
            mAnexoEmail = value
        End Set
    End Property

    Public Property TextoEmail1 As String
        Get
            Return mTextoEmail1
        End Get
        Set(ByVal value As String)
            mTextoEmail1 = value
        End Set
    End Property

    Public Property TextoEmail2 As String
        Get
            Return mTextoEmail2
        End Get
        Set(ByVal value As String)
            mTextoEmail2 = value
        End Set
    End Property

    Public Property TextoEmail3 As String
        Get
            Return mTextoEmail3
        End Get
        Set(ByVal value As String)
            mTextoEmail3 = value
        End Set
    End Property

    Public Property TextoEmail4 As String
        Get
            Return mTextoEmail4
        End Get
        Set(ByVal value As String)
            mTextoEmail4 = value
        End Set
    End Property

    Public Property TextoEmail5 As String
        Get
            Return mTextoEmail5
        End Get
        Set(ByVal value As String)
            mTextoEmail5 = value
        End Set
    End Property

    Public Property TextoEmail6 As String
        Get
            Return mTextoEmail6
        End Get
        Set(ByVal value As String)
            mTextoEmail6 = value
        End Set
    End Property

    Public Property TextoEmail7 As String
        Get
            Return mTextoEmail7
        End Get
        Set(ByVal value As String)
            mTextoEmail7 = value
        End Set
    End Property

    Public Property TextoEmail8 As String
        Get
            Return mTextoEmail8
        End Get
        Set(ByVal value As String)
            mTextoEmail8 = value
        End Set
    End Property

    Public Property TextoEmail9 As String
        Get
            Return mTextoEmail9
        End Get
        Set(ByVal value As String)
            mTextoEmail9 = value
        End Set
    End Property

    Public Property TextoEmail10 As String
        Get
            Return mTextoEmail10
        End Get
        Set(ByVal value As String)
            mTextoEmail10 = value
        End Set
    End Property

End Class
