''' <summary>
''' The program's connection to PostgreSQL. Every instance uses the one process-wide connection
''' string that the calling program sets in CadenaConexion.
''' </summary>
Public Class cls_conexion
    Public Shared Property CadenaConexion As String

    Shared Sub New()
        ' oidvector (proargtypes) then comes in PostgreSQL's text form, "20 25", not as UInt32().
        NpgsqlConnection.GlobalTypeMapper.RemoveMapping("oidvector")
    End Sub

    Private Function Abrir() As NpgsqlConnection
        Abrir = New NpgsqlConnection(CadenaConexion)
        Abrir.Open()
    End Function

    ''' <summary>
    ''' Runs the query and returns a DataSet whose one DataTable, named tabla, holds its rows.
    ''' </summary>
    Public Function Ds(ByVal sql As String, ByVal tabla As String) As DataSet
        Ds = New DataSet
        Using cn As NpgsqlConnection = Abrir()
            Llenar(cn, Ds, sql, tabla)
        End Using
    End Function

    ''' <summary>
    ''' Two queries, their rows in the DataTables tabla and tabla1 of one DataSet.
    ''' </summary>
    Public Function Ds(ByVal sql As String, ByVal sql1 As String, ByVal tabla As String, ByVal tabla1 As String) As DataSet
        Ds = New DataSet
        Using cn As NpgsqlConnection = Abrir()
            Llenar(cn, Ds, sql, tabla)
            Llenar(cn, Ds, sql1, tabla1)
        End Using
    End Function

    ''' <summary>
    ''' Columns read as String come in text form, so types with no binary output, such as aclitem[],
    ''' can be read. Booleans, numbers, dates and arrays keep their .NET types.
    ''' </summary>
    Private Sub Llenar(ByVal cn As NpgsqlConnection, ByVal dts As DataSet, ByVal sql As String, ByVal tabla As String)
        Dim cmd As New NpgsqlCommand(sql, cn)
        Dim texto As New List(Of Boolean)
        Using lector As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.SchemaOnly)
            For i As Integer = 0 To lector.FieldCount - 1
                texto.Add(lector.GetFieldType(i) Is GetType(String))
            Next
        End Using
        cmd.UnknownResultTypeList = texto.ToArray
        Call New NpgsqlDataAdapter(cmd).Fill(dts, tabla)
    End Sub

    ''' <summary>
    ''' Runs the whole batch in one transaction: True when it commits. On any error nothing of it
    ''' stays, the error is recorded and the answer is False.
    ''' </summary>
    Public Function SQLRollBack(ByVal sql As String) As Boolean
        Try
            Using cn As NpgsqlConnection = Abrir(), tr As NpgsqlTransaction = cn.BeginTransaction
                Call New NpgsqlCommand(sql, cn, tr).ExecuteNonQuery()
                tr.Commit()
            End Using
            Return True
        Catch ex As Exception
            ' An uncommitted transaction is rolled back when it is disposed.
            SaveError("Conexiones", "cls_conexion", "SQLRollBack", "Function", "System.Boolean", , ex, sql)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The first value of the first row, read inside a transaction.
    ''' </summary>
    Public Function SQLRollBack_retEscalar(ByVal sql As String) As Object
        Using cn As NpgsqlConnection = Abrir(), tr As NpgsqlTransaction = cn.BeginTransaction
            SQLRollBack_retEscalar = New NpgsqlCommand(sql, cn, tr).ExecuteScalar()
            tr.Commit()
        End Using
    End Function

    ''' <summary>
    ''' Runs outside any transaction, as CREATE DATABASE needs. Returns the first value of the first
    ''' row, or True when the statement returns no row. Errors reach the caller.
    ''' </summary>
    Public Function RetEscalar(ByVal sql As String) As Object
        Using cn As NpgsqlConnection = Abrir()
            RetEscalar = New NpgsqlCommand(sql, cn).ExecuteScalar()
        End Using
        If RetEscalar Is Nothing Then RetEscalar = True
    End Function
End Class
