' Stand-in for ADO (ADODB), the Windows COM library that no registry serves for this machine. It has
' only the members HMailLlib calls, and hands the work on to Npgsql and a PostgreSQL server.
Imports Npgsql

Public Enum ObjectStateEnum
    adStateClosed = 0
End Enum

Public Enum CommandTypeEnum
    adCmdText = 1
End Enum

Public Enum DataTypeEnum
    adVarChar = 200
End Enum

Public Enum ParameterDirectionEnum
    adParamInput = 1
End Enum

Public Enum CursorTypeEnum
    adOpenForwardOnly = 0
End Enum

' Holds a value, for a column of the current row or for a property of the connection.
Public Class Field
    Public Property Value As Object
End Class

Public Class Connection

    Private mCon As NpgsqlConnection

    ' Npgsql's connection string.
    Public Property ConnectionString As String = ""

    ' "DBMS Name" is read from the server when the connection opens.
    Public ReadOnly Property Properties As New Dictionary(Of String, Field)

    ' 0 closed, 1 open.
    Public ReadOnly Property State As Integer
        Get
            Return If(mCon Is Nothing, 0, 1)
        End Get
    End Property

    Public Sub Open()
        mCon = New NpgsqlConnection(ConnectionString)
        mCon.Open()
        Properties("DBMS Name") = Execute("SELECT split_part(version(), ' ', 1) AS Nome").Fields("Nome")
    End Sub

    Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing,
                            Optional ByVal Options As Integer = -1) As Recordset
        Return Executa(CommandText, New Parameters)
    End Function

    Friend Function Executa(ByVal pSQL As String, ByVal pParametros As Parameters) As Recordset
        Using xCmd As New NpgsqlCommand(pSQL, mCon)
            For Each xPar In pParametros
                xCmd.Parameters.Add(New NpgsqlParameter With {.Value = If(xPar.Value, DBNull.Value)})
            Next
            Using xReader = xCmd.ExecuteReader()
                Return New Recordset(xReader)
            End Using
        End Using
    End Function

End Class

' The rows a statement returned, read at once; a statement that returns no rows gives a closed one.
Public Class Recordset

    Private mLinhas As New List(Of Dictionary(Of String, Field))
    Private mPos As Integer

    ' 0 closed, 1 open.
    Public Property State As Integer

    Public Sub New()
    End Sub

    Friend Sub New(ByVal pReader As NpgsqlDataReader)
        If pReader.FieldCount = 0 Then Return
        State = 1
        While pReader.Read()
            ' PostgreSQL folds unquoted names to lower case, so names are found whatever their case.
            Dim xLinha As New Dictionary(Of String, Field)(StringComparer.OrdinalIgnoreCase)
            For i = 0 To pReader.FieldCount - 1
                xLinha(pReader.GetName(i)) = New Field With {.Value = pReader.GetValue(i)}
            Next
            mLinhas.Add(xLinha)
        End While
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return mPos >= mLinhas.Count
        End Get
    End Property

    Public ReadOnly Property Fields As Dictionary(Of String, Field)
        Get
            Return mLinhas(mPos)
        End Get
    End Property

    Public Sub MoveNext()
        mPos += 1
    End Sub

    Public Sub Close()
        State = 0
    End Sub

End Class

Public Class Parameter
    Public Property Value As Object
End Class

Public Class Parameters
    Inherits List(Of Parameter)

    Public Sub Append(ByVal pParametro As Parameter)
        Add(pParametro)
    End Sub
End Class

Public Class Command

    Public Property Name As String = ""
    Public Property CommandType As CommandTypeEnum
    Public Property CommandText As String = ""
    Public Property Prepared As Boolean
    Public Property ActiveConnection As Connection
    Public ReadOnly Property Parameters As New Parameters

    Public Function CreateParameter(ByVal Name As String, ByVal Type As DataTypeEnum, ByVal Direction As ParameterDirectionEnum,
                                    ByVal Size As Integer, ByVal Value As Object) As Parameter
        Return New Parameter With {.Value = Value}
    End Function

    ' Each ? is bound to the parameters in the order they were appended.
    Public Function Execute() As Recordset
        Dim xPartes = CommandText.Split("?"c)
        Dim xSQL = xPartes(0)
        For i = 1 To xPartes.Length - 1
            xSQL &= "$" & i & xPartes(i)
        Next
        Return ActiveConnection.Executa(xSQL, Parameters)
    End Function

End Class
