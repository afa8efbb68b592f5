' The connection string and the current directory are process-wide.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests that touch the database or files start with NuevoDirectorio, so ideal.ideal and the .err
''' files land in a directory of their own, and then set the connection string themselves, since
''' both are process-wide.
''' </summary>
Public Class EstructuraPruebas
    <Fact>
    Public Sub CrearBase_CreaLaBaseEnMinusculasYNoUnaQueYaExiste()
        NuevoDirectorio()
        Dim nombre As String = "Prueba_" & Guid.NewGuid.ToString("N")
        cls_conexion.CadenaConexion = Servidor
        Assert.Equal(True, New Estructura().CrearBase(nombre))
        ' A second CrearBase with the same name is expected to answer False rather than throw.
        Assert.Equal(False, New Estructura().CrearBase(nombre))
        ' The mixed-case name is reached only in lower case, so current_database() is compared
        ' with nombre.ToLower.
        cls_conexion.CadenaConexion = Servidor & ";Database=" & nombre.ToLower
        Assert.Equal(nombre.ToLower, Valor("select current_database()"))
    End Sub

    <Fact>
    Public Sub CrearFuncionsPostgres_InstalaExtensionesYTablaApiUnaSolaVez()
        NuevoDirectorio()
        NuevaBase()
        Assert.Equal(True, New Estructura().CrearFuncionsPostgres())
        ' count(*) comes back as bigint, hence 2L and not 2.
        Assert.Equal(2L, Valor("select count(*) from pg_extension where extname in ('tablefunc', 'chkpass')"))
        Assert.Equal(0L, Valor("select count(*) from api"))
        ' A second run on the same database is expected to fail and leave errFunPro.err in the
        ' test's own directory.
        Assert.Equal(False, New Estructura().CrearFuncionsPostgres())
        Assert.True(IO.File.Exists("errFunPro.err"))
    End Sub

    <Fact>
    Public Sub CrearEstructuraDelIdeal_EscribeUnaLineaPorColumnaDeLasTablasPublicas()
        NuevoDirectorio()
        NuevaBase("CREATE TABLE b(id bigserial PRIMARY KEY, nombre varchar(20));CREATE TABLE a(x integer NOT NULL);CREATE SCHEMA otro;CREATE TABLE otro.c(y text);")
        Assert.True(New Estructura().CrearEstructuraDelIdeal())
        ' Each line is table|column|default|nullable|data type|length|udt|position#, sorted by
        ' table; b.nombre, a varchar(20) with no default, gives "b|nombre||YES|character
        ' varying|20|varchar|2#", and otro.c is left out because it is not in public.
        Assert.Equal({"a|x||NO|integer||int4|1#", "b|id|nextval('b_id_seq'::regclass)|NO|bigint||int8|1#", "b|nombre||YES|character varying|20|varchar|2#"}, IO.File.ReadAllLines("ideal.ideal"))
    End Sub

    <Fact>
    Public Sub CompararBaseActualConIdeal_CreaLaTablaQueFaltaYAgregaElCampo()
        NuevoDirectorio()
        NuevaBase("CREATE TABLE vieja(id bigserial PRIMARY KEY);")
        Dim e As New Estructura
        ' The fresh directory holds no ideal.ideal yet, so the comparison is expected to throw.
        Assert.ThrowsAny(Of Exception)(Function() e.CompararBaseActualConIdeal())
        IO.File.WriteAllText("ideal.ideal", "vieja|id|nextval('vieja_id_seq'::regclass)|NO|bigint||int8|1#" & vbLf & "vieja|activo|false|NO|boolean||bool|2#" & vbLf &
                             "nueva|codigo|nextval('nueva_codigo_seq'::regclass)|NO|bigint||int8|1#" & vbLf & "nueva|nombre||YES|character varying|20|varchar|2#" & vbLf)
        Assert.Equal("True", e.CompararBaseActualConIdeal())
        ' A created table is expected to get its primary key named pk_<column>_<table>, here
        ' pk_codigo_nueva.
        Assert.Equal("pk_codigo_nueva", Valor("select constraint_name from information_schema.table_constraints where table_name = 'nueva' and constraint_type = 'PRIMARY KEY'"))
        Assert.Equal("nueva_codigo_seq", Valor("select pg_get_serial_sequence('nueva', 'codigo')::regclass::text"))
        Assert.Equal("boolean NO false", Valor("select concat_ws(' ', data_type, is_nullable, column_default) from information_schema.columns where table_name = 'vieja' and column_name = 'activo'"))
    End Sub

    <Fact>
    Public Sub CompararBaseActualConIdeal_SiFallaNoCreaNadaYGuardaElScript()
        NuevoDirectorio()
        NuevaBase("CREATE TABLE vieja(id bigserial PRIMARY KEY);")
        IO.File.WriteAllText("ideal.ideal", "mala|id|nextval('mala_id_seq'::regclass)|NO|bigint||int8|1#" & vbLf & "mala|n||YES|USER-DEFINED||no_existe|2#" & vbLf)
        ' The udt no_existe makes CREATE TABLE fail; the answer is the String "False", the script
        ' goes to errTab.err and no table mala is left.
        Assert.Equal("False", New Estructura().CompararBaseActualConIdeal())
        Assert.StartsWith("CREATE TABLE mala(", IO.File.ReadAllText("errTab.err"))
        Assert.Equal(0L, Valor("select count(*) from pg_tables where tablename = 'mala'"))
    End Sub

    <Fact>
    Public Sub GrabarDatosBasicosYCompararEstructura_LlevanLasFilasSemillaQueFaltan()
        NuevoDirectorio()
        UsarReferencia()
        Dim e As New Estructura
        Assert.True(e.CrearEstructuraDelIdeal())
        ' A day-first culture writes 31/01/2020 and 10,25.
        Dim cultura As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ' es-ES is set so the check at the end shows whether the saved seed rows keep 2020-01-31
        ' and 10.25 in any culture.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("es-ES")
        Try
            Assert.True(e.GrabarDatosBasicos())
        Finally
            Globalization.CultureInfo.CurrentCulture = cultura
        End Try
        ' The target already has bancos row 2, "Propio", which must survive beside the copied seed
        ' row.
        NuevaBase("CREATE TABLE bancos(id bigserial PRIMARY KEY, nombre text);INSERT INTO bancos(id, nombre) VALUES (2, 'Propio');")
        Assert.Equal("True", e.CompararBaseActualConIdeal())
        Assert.Equal("True", e.CompararEstructura())
        ' Quotes and double quotes in seed text are expected to come back as ´, and a missing baja
        ' stays NULL.
        Assert.Equal("1|O´Brien|t|3.5|2020-01-31|7|2|10.25|nulo", Valor("select string_agg(concat_ws('|', id, nombre, activo, saldo, alta, sinc, nivel, limite, coalesce(baja::text, 'nulo')), ';') from clientes"))
        Assert.Equal("Banco ´Uno´;Propio", Valor("select string_agg(nombre, ';' order by id) from bancos"))
        ' After the copy the sequences are expected past the highest id: bancos holds 1 and 2, so
        ' nextval gives 3.
        Assert.Equal(3L, Valor("select nextval('bancos_id_seq')"))
        Assert.Equal(2L, Valor("select nextval('clientes_id_seq')"))
    End Sub

    <Fact>
    Public Sub Funciones_SeGuardanSeCarganYSeActualizan()
        NuevoDirectorio()
        UsarReferencia()
        Dim e As New Estructura
        Assert.True(e.GrabarFunciones())
        Dim funciones As List(Of EstructuraFunciones) = e.CargarFunciones()
        Assert.Equal({"marcar", "suma"}, funciones.Select(Function(f) f.Nombre))
        Dim suma As EstructuraFunciones = funciones(1)
        Assert.Equal({"a", "b"}, suma.Argumentos)
        ' Argument types come back as oid text, 20 for bigint, because cls_conexion reads
        ' oidvector in its text form.
        Assert.Equal({"20", "20"}, suma.TipoArgumento)
        Assert.Equal("BEGIN RETURN a + b; END;", suma.Body)
        Assert.Equal(20, suma.ValorRetorno)
        ' The target has marcar with another body and no suma, so one call must both create and
        ' replace.
        NuevaBase("CREATE FUNCTION marcar() RETURNS trigger AS $B$ BEGIN RETURN NULL; END; $B$ LANGUAGE plpgsql;")
        Assert.Equal("True", e.CompararYActualizarFunciones())
        Assert.Equal(5L, Valor("select suma(2, 3)"))
        ' trim strips the spaces and carriage returns left around prosrc.
        Assert.Equal("BEGIN NEW.sinc := 0; RETURN NEW; END;", Valor("select trim(prosrc, E' \r') from pg_proc where proname = 'marcar'"))
    End Sub

    <Fact>
    Public Sub Triggers_SeGuardanSeCarganYSeActualizanUnaSolaVez()
        NuevoDirectorio()
        UsarReferencia()
        Dim e As New Estructura
        Dim referencia As List(Of EstructuraTriggers) = e.RecuperarTriggersBase()
        ' partes joins a trigger's fields with | and its events with ~, so a whole list is
        ' compared in one assert.
        Dim partes = Function(t As EstructuraTriggers) String.Join("|", t.NombreTriger, String.Join("~", t.Evento), t.TablaDelEvento, t.OrientacionDeLaAccion, t.TiempoDeLaAccion)
        Assert.Equal("True|Grabacion correcta de Trigger", e.GrabarTriggerIdeal(referencia))
        ' Triggers are expected sorted by name, and UPDATE OF sinc is listed as the event UPDATE.
        Assert.Equal({"tr_bancos|INSERT|bancos|ROW|BEFORE", "tr_clientes|INSERT~UPDATE|clientes|ROW|BEFORE", "tr_tiles|INSERT~DELETE|tiles|ROW|BEFORE"}, e.CargarTriggerIdeal().Select(partes))
        ' tr_bancos is AFTER here instead of BEFORE, and the other two are missing.
        NuevaBase("CREATE TABLE bancos(id bigserial PRIMARY KEY, sinc bigint);CREATE TABLE clientes(id bigserial PRIMARY KEY, sinc bigint);CREATE TABLE tiles(id bigserial PRIMARY KEY, sinc bigint);" & Funciones &
                  "CREATE TRIGGER tr_bancos AFTER INSERT ON bancos FOR EACH ROW EXECUTE PROCEDURE marcar();")
        Assert.Equal("True|Trigger Actualizados", e.CompararYActualizarTriggers())
        Dim actuales As List(Of EstructuraTriggers) = e.RecuperarTriggersBase()
        ' After the update the CREATE TRIGGER texts match the reference ones in the same order;
        ' the next call then finds nothing to change.
        Assert.Equal(referencia.Select(Function(t) t.Trigger), actuales.Select(Function(t) t.Trigger))
        Assert.Equal("True|No hay nada que actualizar", e.CompararYActualizarTriggers())
    End Sub

    <Fact>
    Public Sub EstructuraTriggers_ArmaElCreateTriggerParaUnoYVariosEventos()
        ' Spaces around the name and the action are expected trimmed, and a semicolon is added.
        Dim uno As New EstructuraTriggers(" tr ", New List(Of String) From {"INSERT"}, "t", "ROW", "BEFORE", "EXECUTE PROCEDURE f() ")
        Assert.Equal("CREATE TRIGGER tr" & vbCrLf & "BEFORE INSERT" & vbCrLf & "ON t" & vbCrLf & "FOR EACH ROW" & vbCrLf & "EXECUTE PROCEDURE f();", uno.Trigger)
        Dim varios As New EstructuraTriggers("tr", New List(Of String) From {"INSERT", "UPDATE"}, "t", "ROW", "AFTER", "EXECUTE PROCEDURE f()")
        ' Several events are joined with OR, and UPDATE becomes UPDATE OF sinc.
        Assert.Contains(vbCrLf & "AFTER INSERT OR UPDATE OF sinc" & vbCrLf, varios.Trigger)
    End Sub

    <Fact>
    Public Sub SQLRollBack_DeshaceTodoElLoteYGuardaElError()
        NuevoDirectorio()
        NuevaBase()
        ' The INSERT fails on a missing table, so the CREATE TABLE before it in the batch must be
        ' undone too.
        Assert.False(New cls_conexion().SQLRollBack("CREATE TABLE x(id int);INSERT INTO nada VALUES (1);"))
        Assert.Equal(0L, Valor("select count(*) from pg_tables where tablename = 'x'"))
        Assert.Contains("Conexiones.cls_conexion.SQLRollBack", IO.File.ReadAllText("errores.err"))
    End Sub
End Class
