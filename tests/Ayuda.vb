''' <summary>
''' What the tests share: the server from the test command, databases made with CrearBase, the
''' reference database and a current directory of each test's own.
''' </summary>
Public Module Ayuda
    Public ReadOnly Servidor As String = Environment.GetEnvironmentVariable("BASEIDEAL_PG")

    Public Const Funciones As String = "CREATE FUNCTION suma(a bigint, b bigint) RETURNS bigint AS $B$ BEGIN RETURN a + b; END; $B$ LANGUAGE plpgsql;" &
        "CREATE FUNCTION marcar() RETURNS trigger AS $B$ BEGIN NEW.sinc := 0; RETURN NEW; END; $B$ LANGUAGE plpgsql;"

    ' The seed tables of Estructura's Sub New but clientes, which gets more columns.
    Private ReadOnly Semillas() As String = {"api", "auditoria_eventos", "bancos", "barramenu", "clientes_campos", "clientes_campos_combos", "clientes_tipos", "codigoretenciones", "configuraciones_globales_unico", "configuraciones_locales_unico", "configuraciones_maquinas_combos", "configuraciones_maquinas_unico", "detallebarramenu_tile", "detalledisenofactura", "empleados_campos", "empleados_cargos", "empleados_ctrclave_categoria_tipopermisos", "empleados_ctrclave_tipo_permisos", "forma_pago", "formulados_tamanos", "idiomas", "idiomas_traducciones", "impresion_tmu", "impresion_tmu_datos_cliente", "impuestos", "monedas", "monedas_denominaciones", "nacionalidades", "paises", "tarjetas", "tiles", "tipo_datos", "tipomesa"}

    Private ReadOnly Referencia As New Lazy(Of String)(Function() NuevaBase(
        String.Concat(Semillas.Select(Function(t) "CREATE TABLE " & t & "(id bigserial PRIMARY KEY, nombre text);")) &
        "CREATE TABLE clientes(id bigserial PRIMARY KEY, nombre text, activo boolean NOT NULL DEFAULT false, saldo double precision, alta date, sinc bigint, nivel smallint, limite numeric, baja date);" &
        "INSERT INTO bancos(nombre) VALUES ('Banco ""Uno""'), ('Banco Dos');" &
        "INSERT INTO clientes(nombre, activo, saldo, alta, sinc, nivel, limite) VALUES ('O''Brien', true, 3.5, '2020-01-31', 7, 2, 10.25), ('Otro', false, 1, '2021-02-01', 8, 1, 0);" &
        Funciones &
        "CREATE TRIGGER tr_clientes BEFORE INSERT OR UPDATE OF sinc ON clientes FOR EACH ROW EXECUTE PROCEDURE marcar();" &
        "CREATE TRIGGER tr_bancos BEFORE INSERT ON bancos FOR EACH ROW EXECUTE PROCEDURE marcar();" &
        "CREATE TRIGGER tr_tiles BEFORE INSERT OR DELETE ON tiles FOR EACH ROW EXECUTE PROCEDURE marcar();"))

    ''' <summary>
    ''' Creates a database with CrearBase, points cls_conexion at it and runs sql there.
    ''' </summary>
    Public Function NuevaBase(Optional ByVal sql As String = "") As String
        cls_conexion.CadenaConexion = Servidor
        Dim nombre As String = "prueba_" & Guid.NewGuid.ToString("N")
        Assert.Equal(True, New Estructura().CrearBase(nombre))
        cls_conexion.CadenaConexion = Servidor & ";Database=" & nombre
        If sql <> "" Then Assert.True(New cls_conexion().SQLRollBack(sql))
        Return cls_conexion.CadenaConexion
    End Function

    ''' <summary>
    ''' Points cls_conexion at the reference database, made once a run and never changed.
    ''' </summary>
    Public Sub UsarReferencia()
        cls_conexion.CadenaConexion = Referencia.Value
    End Sub

    ''' <summary>
    ''' A new empty current directory, where the library writes its files.
    ''' </summary>
    Public Sub NuevoDirectorio()
        Environment.CurrentDirectory = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N"))).FullName
    End Sub

    Public Function Valor(ByVal sql As String) As Object
        Return New cls_conexion().RetEscalar(sql)
    End Function
End Module
