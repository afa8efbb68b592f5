' Captures a reference copy of a PostgreSQL database's public tables, seed rows, functions and
' triggers into delimited text files in the working directory. Later it compares a live database
' with those files and sends the SQL needed to bring it in line. Capture methods read catalog
' views through cls_conexion and write ideal.ideal, idealDatos.ideal, idealFun.ideal and
' idealTri.ideal; matching loaders parse the files back. Each compare method gathers its
' statements into one string passed to SQLRollBack, and saves that string to an .err file when the
' call reports failure. A snapshot file has to be written before its compare method has anything
' to apply. The table-structure methods and the two quoting helpers let exceptions reach the
' caller; the other methods trap them and log them through SaveError.
Imports System.IO
Imports Conexiones
Imports System.Text
Imports System.Collections.Generic
Imports Errores

''' <summary>
''' Holds the seed-table list and the two search names as instance state. RecuperarFunciones is also
''' called on new instances, and each of those rebuilds the list in its constructor.
''' </summary>
Public Class Estructura
    ''' <summary>
    ''' Names of the tables whose rows are captured as seed data. Their order is the order of
    ''' capture, of the INSERT groups in CompararEstructura and of the parts of the count query in
    ''' ActualizarIndices.
    ''' </summary>
    Dim ListaTablasDatos As New List(Of String)

    ''' <summary>
    ''' Name that the FindAll predicate EstructuraExistente matches against. Predicate(Of T)
    ''' receives only the item, so the key travels through this field and must be set immediately
    ''' before each FindAll.
    ''' </summary>
    Dim nombreFuncionABuscar As String = ""
    ''' <summary>
    ''' Same role for TrigerExistente; CompararYActualizarTriggers stores the trimmed snapshot
    ''' trigger name here before each search.
    ''' </summary>
    Dim NombreTrigerABuscar As String = ""

#Region "Verificar Estructura"

    Private Function ObtenerTablas() As DataTable
        Dim dtTabla As DataTable
        ' Only ordinary tables of the public schema are listed, so views and other schemas are
        ' excluded. The alphabetical order becomes the order of the UNION parts built in
        ' ObtenerEstructuraTodasLasTablas.
        Dim Sql As String = "Select table_name From INFORMATION_SCHEMA.TABLES Where TABLE_TYPE = 'BASE TABLE' and table_schema= 'public' order by table_name"

        Dim cx As New cls_conexion
        ' Ds returns a DataSet whose result table carries the name passed in, so the same name is
        ' used to retrieve it.
        dtTabla = cx.Ds(Sql, "ideal").Tables( _
                            "ideal")

        Return dtTabla
    End Function
    Private Function ObtenerEstructuraTabla(ByVal NombreTabla As String) As DataTable
        Dim dtTabla As DataTable

        ' Filters on table_name alone, with no schema condition, and orders by ordinal_position.
        ' GenerarDatosBasicos depends on that order for the INSERT column list and for every
        ' VALUES list.
        Dim sql As String = "select *  from information_schema.columns where table_name ='" & NombreTabla & "' order by ordinal_position"

        Dim cx As New cls_conexion
        dtTabla = cx.Ds(sql, "Estructura").Tables("Estructura")

        Return dtTabla

    End Function
    ''' <summary>
    ''' Gathers the column catalog of every public base table in one round trip by joining per-table
    ''' queries with UNION. Example with tables a and b: "(select ... where table_name ='a' order by
    ''' ordinal_position) union (select ... 'b' ...) order by table_name,ordinal_position". The
    ''' result table is named "tablas", and callers read it as Tables(0). The snapshot writer and
    ''' the live comparison both use this method, so both sides share one column layout.
    ''' </summary>
    Public Function ObtenerEstructuraTodasLasTablas() As DataSet

        Dim dtsTabla As DataSet = Nothing

        Dim dtTablas As DataTable = ObtenerTablas()
        ' [tabla] is replaced once per table. The eight columns, in this order, are the eight '|'
        ' fields that CrearEstructuraDelIdeal writes and CargarEstructuraIdeal rebuilds.
        ' table_name must stay first, because ActualizarBase names the grouped tables from column
        ' 0.
        Dim sql As String = "select table_name,column_name,column_default,is_nullable,data_type,character_maximum_length,udt_name,ordinal_position from information_schema.columns where table_name ='[tabla]' order by ordinal_position"
        Dim Sql2 As String = ""
        Dim i As Integer = 0
        For Each r As DataRow In dtTablas.Rows
            ' Parentheses keep each part's own ORDER BY legal inside the UNION.
            Dim Sql3 As String = "(" & sql.Replace("[tabla]", r("table_name")) & ")"
            ' i counts the parts already added, so i = Count - 1 marks the last table. That part
            ' gets the overall ORDER BY instead of another " union ". Because this is UNION rather
            ' than UNION ALL, identical rows collapse into one.
            If i = dtTablas.Rows.Count - 1 Then
                Sql2 &= Sql3 & " order by table_name,ordinal_position"
            Else
                Sql2 &= Sql3 & " union "
            End If
            i += 1
        Next
        ' After a single table, i is 1 and there is no UNION, so the overall ORDER BY is removed
        ' and the one parenthesized query keeps its own ordering. With no tables the loop never
        ' runs and an empty string reaches Ds.
        If i = 1 Then Sql2 = Sql2.Replace("order by table_name,ordinal_position", "")

        Dim cx As New cls_conexion
        dtsTabla = cx.Ds(Sql2, "tablas")

        Return dtsTabla

    End Function
    ''' <summary>
    ''' Writes the structure snapshot that CompararBaseActualConIdeal reads later. There is no Try
    ''' block, so a failing query or file write raises an exception; True only says the write
    ''' finished.
    ''' </summary>
    Public Function CrearEstructuraDelIdeal() As Boolean
        Dim sql As New StringBuilder
        Dim dsTablas As DataSet = ObtenerEstructuraTodasLasTablas()
        For Each r As DataRow In dsTablas.Tables(0).Rows

            ' One column per line: eight fields joined by '|', closed by '#', then the line break
            ' AppendLine adds. A DBNull field concatenates as an empty string. For example, a
            ' nullable text column with no default at position 2 of table t gives
            ' "t|nombre||YES|text||text|2#".
            sql.AppendLine(r("table_name") & "|" & r("column_name") & "|" & r("column_default") & "|" & r("is_nullable") & "|" & r("data_type") & "|" & r("character_maximum_length") & "|" & r("udt_name") & "|" & r("ordinal_position") & "#")

        Next
        ' Environment.CurrentDirectory is the process working directory, which need not be the
        ' program's folder. Every snapshot and .err file in this class is placed there, so capture
        ' and comparison must run from the same directory.
        Dim directorio As String = System.Environment.CurrentDirectory & "\ideal.ideal"
        ''seguridad
        If File.Exists(directorio) Then
            File.Delete(directorio)
        End If
        ' A StreamWriter opened on a path writes UTF-8 without a byte order mark, which the
        ' UTF8Encoding used by the loaders decodes.
        Dim escritor As TextWriter = New StreamWriter(directorio)
        escritor.Write(sql.ToString)
        escritor.Flush()
        escritor.Close()
        escritor = Nothing

        Return True

    End Function

#Region "Comparar Bases"
    Private Function ObtenerEstructuraBaseActual() As DataTable

        ' Reuses the snapshot query, so the live table has exactly the columns and column order of
        ' the loaded snapshot. ActualizarBase relies on this when it groups both sides.
        Return ObtenerEstructuraTodasLasTablas().Tables(0)


    End Function
    ''' <summary>
    ''' Rebuilds the snapshot as a DataTable with the catalog query's eight columns, so
    ''' ActualizarBase can treat both sides alike. Returns Nothing when ideal.ideal does not exist.
    ''' </summary>
    Private Function CargarEstructuraIdeal() As DataTable
        Dim dt As DataTable

        Dim directorio As String = System.Environment.CurrentDirectory & "\ideal.ideal"

        Dim builder As New StringBuilder
        If File.Exists(directorio) Then
            Using nStream As FileStream = File.OpenRead(directorio)
                ' A VB array bound is the last index, so this buffer is one byte longer than the
                ' file. The whole buffer is decoded, so the text ends with one zero character
                ' after the file's contents.
                Dim bBuffer(nStream.Length) As Byte
                Dim unicode As New System.Text.UTF8Encoding(True)
                ' The loop appends the full buffer on each pass and stops once Read returns 0.
                Do While nStream.Read(bBuffer, 0, bBuffer.Length) > 0
                    builder.Append(unicode.GetString(bBuffer))
                Loop
            End Using
            Dim resul1 As String = builder.ToString
            ' Splitting on '#' gives one piece per column, plus a final piece holding the last
            ' line break and the zero character. Each piece after the first starts with the line
            ' break AppendLine wrote; the Trim on the first field removes it.
            Dim TablasFila() As String = resul1.Split(New Char() {"#"})

            dt = New DataTable

            dt.Columns.Add("table_name", GetType(String))
            dt.Columns.Add("column_name", GetType(String))
            dt.Columns.Add("column_default", GetType(String))
            dt.Columns.Add("is_nullable", GetType(String))
            dt.Columns.Add("data_type", GetType(String))
            ' Typed Integer to match the catalog's numeric column. An empty field therefore has to
            ' become DBNull, because "" cannot be stored in an Integer column.
            dt.Columns.Add("character_maximum_length", GetType(Integer))
            dt.Columns.Add("udt_name", GetType(String))
            ' Integer like the catalog column, so the rebuilt table and the live one hold the same
            ' types. Text such as "3" is converted when it is assigned below.
            dt.Columns.Add("ordinal_position", GetType(Integer))

            For Each row As String In TablasFila
                ' Only pieces that split into exactly eight fields become rows. This drops the
                ' final piece and any record whose values themselves contain '|'.
                Dim ColumnasFila() As String = row.Split(New Char() {"|"})
                ''table_name|column_name|column_default|is_nullable|data_type|character_maximum_length|udt_name|ordinal_position

                If ColumnasFila.Length = 8 Then
                    ' Rows.Add() with no arguments appends an empty row. The following lines fill
                    ' it by column index, in the field order written by CrearEstructuraDelIdeal.
                    dt.Rows.Add()
                    dt.Rows(dt.Rows.Count - 1).Item(0) = ColumnasFila(0).Trim
                    dt.Rows(dt.Rows.Count - 1).Item(1) = ColumnasFila(1).Trim
                    dt.Rows(dt.Rows.Count - 1).Item(2) = ColumnasFila(2).Trim
                    dt.Rows(dt.Rows.Count - 1).Item(3) = ColumnasFila(3).Trim
                    dt.Rows(dt.Rows.Count - 1).Item(4) = ColumnasFila(4).Trim
                    ' Tested before trimming; CrearEstructuraDelIdeal leaves nothing between the
                    ' pipes when the catalog length is null.
                    If ColumnasFila(5) = "" Then
                        dt.Rows(dt.Rows.Count - 1).Item(5) = DBNull.Value
                    Else
                        dt.Rows(dt.Rows.Count - 1).Item(5) = ColumnasFila(5).Trim
                    End If

                    dt.Rows(dt.Rows.Count - 1).Item(6) = ColumnasFila(6).Trim
                    dt.Rows(dt.Rows.Count - 1).Item(7) = ColumnasFila(7).Trim
                End If
            Next
            Return dt
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Reduces ActualizarBase's message to a status. Only the failure message contains "Error",
    ''' which gives False; the other two messages give True. The Boolean leaves through a String
    ''' return type, so callers receive "True" or "False".
    ''' </summary>
    Public Function CompararBaseActualConIdeal() As String
        Dim BaseActual As DataTable = ObtenerEstructuraBaseActual()
        ' Needs ideal.ideal to exist already; without it CargarEstructuraIdeal returns Nothing.
        Dim BaseIdeal As DataTable = CargarEstructuraIdeal()
        Dim resulTabla As String = ActualizarBase(BaseActual, BaseIdeal)
        If resulTabla.Contains("Error") = True Then
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' Creates missing tables and adds missing columns so the live database contains every table
    ''' and column of the snapshot. Both sides are split into one DataTable per table and compared
    ''' table by table. The resulting statements run as a single batch. Returns one of three
    ''' messages, which CompararBaseActualConIdeal tests for the word "Error".
    ''' </summary>
    Private Function ActualizarBase(ByVal BaseActual As DataTable, ByVal BaseIdeal As DataTable) As String ' compara las tablas, campos y dominios

        Dim resul As Boolean

        Dim ds As DataSet
        ' Listas receives each snapshot table name once, in order of first appearance. This order,
        ' not the grouped DataSets, decides the order of the generated statements.
        Dim Listas As New List(Of String)

        For Each r As Object In BaseIdeal.Rows
            Dim tabla As String = r("table_name").ToString.Trim
            Dim Existe As Boolean = False
            For Each f As String In Listas
                If f = tabla Then
                    Existe = True
                    Exit For
                End If
            Next
            If Existe = False Then
                Listas.Add(tabla)
            End If
        Next

        ds = New DataSet

        ' Groups snapshot rows by table_name and copies each group into its own DataTable inside
        ' ds, so a table's columns can be fetched by name.
        Dim GrupIdeal = From table In BaseIdeal
                    Group table By key = table.Field(Of String)("table_name") Into Group
                    Select key, Group

        For Each item In GrupIdeal

            Dim dtt As DataTable = item.Group.CopyToDataTable

            ' Column 0 is table_name in both the catalog query and the loader, and every group
            ' holds at least one row, so the first row names each DataTable.
            dtt.TableName = dtt.Rows(0)(0)
            ds.Tables.Add(dtt)
        Next

        ' dsB gets the same grouping for the live structure.
        Dim dsB As New DataSet

        Dim GrupActual = From table In BaseActual
                    Group table By key = table.Field(Of String)("table_name") Into Group
                    Select key, Group

        For Each item In GrupActual

            Dim dtt As DataTable = item.Group.CopyToDataTable

            dtt.TableName = dtt.Rows(0)(0)
            dsB.Tables.Add(dtt)
        Next

        Dim compararCampos As String = ""
        Dim CrearNuevaTabla As String = ""
        ' A live table whose column count differs goes to CrearCampo, and a missing table goes to
        ' CrearTabla. A live table with the same count is not examined further. Live tables absent
        ' from the snapshot are never touched.
        For Each item In Listas

            Dim resultadoComparado As String
            If dsB.Tables.Contains(item) = True Then
                If dsB.Tables(item).Rows.Count <> ds.Tables(item).Rows.Count Then 'ya existe la tabla, puedo estar creando nuevos campos

                    ' The count may differ in either direction. CrearCampo only adds snapshot
                    ' columns missing from the live table; extra live columns remain.
                    resultadoComparado = CrearCampo(dsB.Tables(item), ds.Tables(item))
                    compararCampos &= resultadoComparado
                End If
            Else

                ' Passes the table's snapshot rows and its name; CrearTabla lowercases the name
                ' itself.
                resultadoComparado = CrearTabla(ds.Tables(item), item)
                CrearNuevaTabla &= resultadoComparado

            End If


        Next
        ' When both strings are empty after Trim, nothing is sent to the server.
        If (compararCampos.Trim.Length = 0) And (CrearNuevaTabla.Trim.Length = 0) Then
            Return "No hay nada que actualizar en las Tablas"
        Else
            Dim cx As New cls_conexion
            ' New tables come before added columns in the batch, e.g. "CREATE TABLE
            ' a(...)...;ALTER TABLE b ADD COLUMN ...;". The whole string goes through one
            ' SQLRollBack call, whose Boolean picks the message.
            resul = cx.SQLRollBack(CrearNuevaTabla & compararCampos)
            If resul Then
                Return "Se actualizo correctamente las Tablas"
            Else

                ' On failure the exact batch is written to errTab.err in the working directory,
                ' replacing any earlier copy, so the statements can be examined.
                Dim directorio As String = System.Environment.CurrentDirectory & "\errTab.err"
                ''seguridad
                If File.Exists(directorio) Then
                    File.Delete(directorio)
                End If
                Dim escritor As TextWriter = New StreamWriter(directorio)
                escritor.Write(CrearNuevaTabla & compararCampos)
                escritor.Flush()
                escritor.Close()
                escritor = Nothing
                Return "Error al actualizar las Tablas"
            End If

        End If

    End Function
    ''' <summary>
    ''' Returns ALTER TABLE ... ADD COLUMN statements for every snapshot column missing from the
    ''' live table, joined only by their own ';'. An empty string means nothing needs adding.
    ''' Columns present only in the live table are neither dropped nor changed.
    ''' </summary>
    Private Function CrearCampo(ByVal TablaActual As DataTable, ByVal TablaIdeal As DataTable) As String

        Dim compara As String = ""
        '''' Comparar la base actual y la ideal campo por campo. revisar si existe en la base sino no se reemplaza nada 


        For Each Ridl As DataRow In TablaIdeal.Rows
            ' DataTable.Select finds the live column by exact name among this table's rows; an
            ' empty result means the column must be created.
            Dim f() As DataRow = TablaActual.Select("column_name='" & Ridl("column_name") & "'")
            Dim nulo As String = ""
            Dim defa As String = ""
            If f.Count = 0 Then ' no tiene el campo debe crearlo. 
                ' Any default text, including nextval(...), is copied after DEFAULT as is. Unlike
                ' CrearTabla, no conversion to bigserial happens here.
                If Ridl("column_default").ToString.Trim <> "" Then
                    defa = "DEFAULT " & Ridl("column_default")
                End If


                ' The catalog stores "YES" or "NO"; only "NO" adds NOT NULL.
                If Ridl("is_nullable") = "NO" Then
                    nulo = " NOT NULL "
                End If
                ' Uses data_type, not udt_name, and no length. Example: a missing column precio
                ' with default 0, is_nullable NO and data_type numeric gives "ALTER TABLE t ADD
                ' COLUMN precio numeric  NOT NULL DEFAULT 0;".
                Dim CrearCampo1 As String = "ALTER TABLE " & Ridl("table_name") & " ADD COLUMN " & Ridl("column_name") & " " & Ridl("data_type") & " " & nulo & defa & ";"

                compara &= CrearCampo1
            End If
        Next
        Return compara
    End Function
    ''' <summary>
    ''' Builds one CREATE TABLE statement plus an owner change for a table missing from the live
    ''' database, from its snapshot rows in file order. The column carrying a nextval default
    ''' becomes the bigserial primary key. Without such a column, a column named id is taken as the
    ''' key.
    ''' </summary>
    Private Function CrearTabla(ByVal TablaIdeal As DataTable, ByVal NombreTabla As String) As String
        Dim sql As String = ""
        ' "id" is the fallback; the nextval test below replaces it.
        Dim PK As String = "id"
        For Each Ridl As DataRow In TablaIdeal.Rows

            Dim nulo As String = ""
            Dim defa As String = ""
            Dim tipo As Object

            ' udt_name holds the type's own short name, whereas data_type can read ARRAY or
            ' USER-DEFINED. Using it names the type directly even for array and user-defined
            ' columns.
            tipo = Ridl("udt_name")
            If Ridl("column_default").ToString.Trim <> "" Then
                defa = "DEFAULT " & Ridl("column_default")
                ' InStr with CompareMethod.Text ignores case, so NEXTVAL also matches. Such a
                ' column becomes bigserial and its copied default is dropped, since bigserial
                ' creates its own sequence. Its lowercased name becomes the key; if several
                ' columns match, the last one wins.
                If InStr(defa, "nextval", CompareMethod.Text) > 0 Then
                    tipo = "bigserial"
                    PK = Ridl("column_name").ToString.ToLower
                    defa = ""
                End If
            End If
            If Ridl("is_nullable") = "NO" Then
                nulo = " NOT NULL "
            End If

            ' Produces one piece per column, e.g. "id bigserial  NOT NULL ," or "nombre varchar
            ' ,". The constraint appended next follows the last comma, so no comma needs trimming.
            Dim sql1 As String = Ridl("column_name") & " " & tipo & " " & nulo & defa & ","

            sql &= sql1
        Next

        ' The constraint name joins key and table; key id on table Cajas gives "CONSTRAINT
        ' pk_id_cajas PRIMARY KEY (id)".
        sql &= "CONSTRAINT pk_" & PK & "_" & NombreTabla.ToLower & " PRIMARY KEY (" & PK & ")"


        ' Wraps the list, e.g. "CREATE TABLE cajas(id bigserial NOT NULL ,...,CONSTRAINT
        ' pk_id_cajas PRIMARY KEY (id)) WITH (OIDS=TRUE,autovacuum_enabled=true);ALTER TABLE cajas
        ' OWNER TO postgres;". The table name is lowercased; column names keep the case stored in
        ' the snapshot.
        sql = "CREATE TABLE " & NombreTabla.ToLower & "(" & sql & ") WITH (OIDS=TRUE,autovacuum_enabled=true);ALTER TABLE " & NombreTabla.ToLower & " OWNER TO postgres;"


        Return sql

    End Function

#End Region


#End Region

#Region "Verificar Datos"
    ''' <summary>
    ''' Captures seed rows as ready-made SQL. For each table in ListaTablasDatos it reads the column
    ''' list and selects the rows ordered by id. It then produces one EstructuraValores per row,
    ''' holding the id, the table, the shared INSERT header and a VALUES text. Values become text in
    ''' the current culture, so an integer 7 becomes 7 and a boolean becomes True or False, which
    ''' the server reads as a boolean literal. Any exception is logged and Nothing is returned.
    ''' </summary>
    Private Function GenerarDatosBasicos() As List(Of EstructuraValores)
        ' Every listed table must have an id column. It is used in ORDER BY, in the id<=idMaximo
        ' filter and as the record key.
        Try

10:         Dim estruct As New List(Of EstructuraValores)
            ' The INSERT column list and every VALUES list both follow ordinal_position, so values
            ' line up with columns. A null is written as NULL.
            Dim dt As DataTable
20:         For Each i As String In ListaTablasDatos
30:             Dim dte As DataTable = ObtenerEstructuraTabla(i)
40:             Dim idMaximo As Integer = 0
50:             Select Case i

                    ' Only clientes is capped: idMaximo 1 adds "where id<=1", so only rows with id
                    ' up to 1 are captured. A value of 0 means no cap, and the whole table is
                    ' copied.
                    Case "clientes"
60:                     idMaximo = 1
70:                 Case Else
80:                     idMaximo = 0
90:             End Select
110:            If idMaximo = 0 Then
120:                dt = (New cls_conexion).Ds("Select * from " & i & " order by id", "t1").Tables("t1")
130:            Else
140:                dt = (New cls_conexion).Ds("Select * from " & i & " where id<=" & idMaximo & " order by id", "t1").Tables("t1")
150:            End If

160:            Dim strInsert As String = ""
170:            For Each r As DataRow In dte.Rows
180:                strInsert &= r("column_name") & ","
190:            Next
200:            strInsert = "INSERT INTO " & i & "(" & strInsert.Substring(0, strInsert.Length - 1) & ")"

210:            Dim valores As String = ""
220:            For Each r2 As DataRow In dt.Rows
230:                valores = ""
240:                For Each r1 As DataRow In dte.Rows

250:                    Dim valor As String = ""
260:                    If r2.Item(r1("column_name")) Is DBNull.Value Then
270:                        valores &= "NULL,"
                            ' Continue For applies to the innermost loop, the one over columns. A
                            ' NULL therefore skips the conversion and quoting below and moves on
                            ' to the next column.
                            Continue For
                        ElseIf TypeOf r2.Item(r1("column_name")) Is Date Then
                            ' The round-trip "o" format keeps the text independent of the current
                            ' culture; the quoting case below then wraps it in single quotes.
                            valor = CDate(r2.Item(r1("column_name"))).ToString("o")
280:                    Else
290:                        valor = r2.Item(r1("column_name"))
300:                    End If

310:                    valor = valor.Replace("""", "'")
320:                    Select Case r1("data_type")
                            ' Text and date/time values are quoted, dates in ISO 8601 form. Double
                            ' quotes are first turned into single quotes and every single quote then
                            ' into "´", so the literal cannot close early. double precision, real
                            ' and numeric are turned into text in the current culture, so a decimal
                            ' comma is switched to a point: 3,5 becomes 3.5. ARRAY and USER-DEFINED
                            ' columns only show a message and add no value; any other type is
                            ' quoted.
                            Case "text", "character varying", "timestamp with time zone", "date", "timestamp without time zone", "time with time zone"

330:                            valores &= "'" & valor.Replace("'", "´") & "',"

340:                        Case "bigint", "integer", "boolean"
350:                            valores &= valor & ","

360:                        Case "double precision", "real", "numeric"
370:                            valores &= valor.Replace(",", ".") & ","

380:                        Case "ARRAY"
390:                            MsgBox("Array")

400:                        Case "USER-DEFINED"
410:                            MsgBox("USER-DEFINED")

                        ' Types not named above are quoted like text. For example, a smallint 5
                        ' becomes '5', a literal the server still converts to the column's type.
                        Case Else
                            valores &= "'" & valor.Replace("'", "´") & "',"
420:                    End Select
430:                Next
440:                valores = " Values (" & valores.Substring(0, valores.Length - 1) & ");"
450:                Dim val As New EstructuraValores(r2("id"), i, strInsert, valores)
460:                estruct.Add(val)
470:            Next
480:        Next

490:        Return estruct

        Catch ex As Exception
            ' Err.Erl gives the last numeric line label passed, which is why the body carries
            ' labels 10, 20, and so on. The log entry therefore points at the failing step.
            SaveError("BaseIdeal", "Estructura", "GenerarDatosBasicos", "Function", "System.Collections.Generic.List(Of BaseIdeal.EstructuraValores)", Err.Erl, ex, "")

            ' Nothing makes the For Each in GrabarDatosBasicos throw, so that caller also ends in
            ' its Catch and returns False.
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Writes every captured row to idealDatos.ideal as id, table, INSERT header and VALUES text,
    ''' separated by '|', closed by '⌂' and followed by a line break. Example: "1|bancos|INSERT INTO
    ''' bancos(id,nombre)| Values (1,'x');⌂". CargarDatosBasicos keeps only records that split into
    ''' exactly four fields on '|'.
    ''' </summary>
    Public Function GrabarDatosBasicos() As Boolean
        Try

10:         Dim estructuraBaseActual As List(Of EstructuraValores)

20:         estructuraBaseActual = GenerarDatosBasicos()

30:         Dim sql As New System.Text.StringBuilder
40:         For Each r In estructuraBaseActual

50:             sql.AppendLine(r.Id & "|" & r.Tabla & "|" & r.Insert & "|" & r.Valor & "⌂")

60:         Next

70:         Dim direct As String = System.Environment.CurrentDirectory & "\idealDatos.ideal"


80:         If File.Exists(direct) Then
90:             File.Delete(direct)
100:        End If

110:        Dim escritor As TextWriter = New StreamWriter(direct)
120:        escritor.Write(sql.ToString)
130:        escritor.Flush()
            escritor.Close()
140:        escritor = Nothing
150:        Return True
        Catch ex As Exception
            ' False covers both a failed capture, where GenerarDatosBasicos returned Nothing, and
            ' a failed file write.
            SaveError("BaseIdeal", "Estructura", "GrabarDatosBasicos", "Function", "System.Boolean", Err.Erl, ex, "")

            Return False
        End Try

    End Function
    ''' <summary>
    ''' Reads idealDatos.ideal back into EstructuraValores records. Unlike CargarEstructuraIdeal, a
    ''' missing file yields an empty list rather than Nothing, and CompararEstructura then has
    ''' nothing to insert.
    ''' </summary>
    Private Function CargarDatosBasicos() As List(Of EstructuraValores)
        Try


10:         Dim estruct As New List(Of EstructuraValores)

            ' Pieces are split on '⌂'. Each piece after the first starts with the line break
            ' AppendLine wrote; it stays at the front of field 0, the id, and reaches the
            ' EstructuraValores constructor as is. The four-field test drops the final piece,
            ' which holds only the last line break and the zero character from the one-byte-longer
            ' buffer.
            Dim Info As String
30:         Info = System.Environment.CurrentDirectory & "\idealDatos.ideal"

40:         Dim sql As New System.Text.StringBuilder

50:         If File.Exists(Info) Then
60:             Using nStream As FileStream = File.OpenRead(Info)
70:                 Dim bBuffer(nStream.Length) As Byte
80:                 Dim unicode As New System.Text.UTF8Encoding(True)
90:                 Do While nStream.Read(bBuffer, 0, bBuffer.Length) > 0
100:                    sql.Append(unicode.GetString(bBuffer))
110:                Loop
120:            End Using

130:            Dim TablasFila() As String = sql.ToString.Split(New Char() {"⌂"})
140:            For Each row As String In TablasFila
150:                Dim ColumnasFila() As String = row.Split(New Char() {"|"})
160:                If ColumnasFila.Length = 4 Then
170:                    Dim dataValores As New EstructuraValores(ColumnasFila(0), ColumnasFila(1), ColumnasFila(2), ColumnasFila(3))
180:                    estruct.Add(dataValores)
190:                End If
200:            Next
210:        End If

220:        Return estruct
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "CargarDatosBasicos", "Function", "System.Collections.Generic.List(Of BaseIdeal.EstructuraValores)", Err.Erl, ex, "")

            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Inserts snapshot seed rows whose ids are missing from the live tables, then moves the id
    ''' sequences past the inserted rows. Tables are processed in ListaTablasDatos order, so their
    ''' INSERT groups appear in that order in the single batch. Returns True or False through a
    ''' String result, and Nothing after an exception.
    ''' </summary>
    Public Function CompararEstructura() As String
        Try
            ' resul is the batch outcome. ActualizarIndices runs only after a successful batch; an
            ' empty batch returns True without touching any sequence.
            Dim resul As Boolean

10:         Dim Respuesta As String = ""
            ' Loaded once and then filtered per table by FiltrarLista; a table with no records in
            ' the file contributes nothing.
            Dim estructuraIdeal As List(Of EstructuraValores)
20:         estructuraIdeal = CargarDatosBasicos()
30:         Dim elista As List(Of EstructuraValores) = Nothing
40:         For Each tabla In ListaTablasDatos
50:             elista = FiltrarLista(estructuraIdeal, tabla)
60:             If elista Is Nothing = False Then
70:                 If elista.Count > 0 Then
                        ''verificar valores
80:                     Dim valores As String = VerificarDatosTabla(elista)
90:                     Respuesta &= valores
100:                End If
110:            End If
120:        Next

            ''agrega valores
140:        If Respuesta <> "" Then
150:            resul = (New cls_conexion).SQLRollBack(Respuesta)

160:            If resul Then
170:                Dim indicesActualizados As Boolean = ActualizarIndices()
180:                If indicesActualizados = True Then
190:                    Return True
                    Else
210:                    Return False
                    End If

                Else
240:                Return False

                End If
            Else
270:            Return True
            End If
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "CompararEstructura", "Function", "System.String", Err.Erl, ex, "")

            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Sets each listed table's &lt;table&gt;_id_seq sequence to the table's row count with
    ''' is_called true, so the next nextval returns count + 1. For example, 12 rows give
    ''' setval('t_id_seq',12,true), and the next id is 13. The row count is used, not the highest
    ''' id, and empty tables get no setval. All statements go through one SQLRollBack call, whose
    ''' result is returned.
    ''' </summary>
    Private Function ActualizarIndices() As Boolean
10:     Try


            ' The count query is one UNION of per-table parts, e.g. "Select count(*),'a' as
            ' tabla_name from a union Select count(*),'b' as tabla_name from b". The name column
            ' keeps two tables with equal counts from merging into one row, and each table's count
            ' is then looked up by tabla_name.
            Dim sqlIndices As New System.Text.StringBuilder
20:         Dim sql As String = ""
30:         Dim sqlt As String
40:         Dim i As Integer = 0
50:         For Each Tabla As String In ListaTablasDatos
60:             sqlt = "Select count(*),'[tabla]' as tabla_name  from [tabla]"
70:             sqlt = sqlt.Replace("[tabla]", Tabla)
80:             If i <> ListaTablasDatos.Count - 1 Then
90:                 sqlt &= " union "
100:            End If
110:            sql &= sqlt
120:            i += 1
130:        Next

140:        Dim dsRegistros As DataTable = (New cls_conexion).Ds(sql, "registros").Tables("registros")

150:        Dim sql1 As String = ""
160:        For Each tabla As String In ListaTablasDatos
170:            Dim registros() As DataRow = dsRegistros.Select("tabla_name='" & tabla & "'")
180:            Dim e As Long = registros(0)("count")
190:            sql1 = "SELECT pg_catalog.setval('" & tabla.Trim & "_id_seq'," & e & ", true);"

200:            If e > 0 Then
210:                sqlIndices.AppendLine(sql1)
220:            End If

230:        Next

240:        Dim resul As Boolean = (New cls_conexion).SQLRollBack(sqlIndices.ToString)
250:        If resul = True Then
260:            Return True
270:        Else
280:            Return False
290:        End If
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "ActualizarIndices", "Function", "System.Boolean", Err.Erl, ex, "")

            Return False
        End Try


    End Function
    ''' <summary>
    ''' Linear scan keeping the records whose Tabla equals the given name exactly, case included.
    ''' Tabla is the second field of each record and carries no line break, so it matches the names
    ''' in ListaTablasDatos directly.
    ''' </summary>
    Private Function FiltrarLista(ByVal ListAFiltrar As List(Of EstructuraValores), ByVal TablaAFiltrar As String) As List(Of EstructuraValores)
        Try


10:         Dim listaFiltrada As New List(Of EstructuraValores)

20:         For Each i As EstructuraValores In ListAFiltrar
30:             If i.Tabla = TablaAFiltrar Then
40:                 listaFiltrada.Add(i)
50:             End If
60:         Next

70:         Return listaFiltrada

        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "FiltrarLista", "Function", "System.Collections.Generic.List(Of BaseIdeal.EstructuraValores)", Err.Erl, ex, "")

            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' For each snapshot record, reads the whole live table again and looks up the id with
    ''' DataTable.Select. Only ids absent from the live table produce "INSERT INTO t(cols) Values
    ''' (...);". Example: file ids 1, 2 and 3 against live ids 1 and 3 give a single INSERT for id
    ''' 2. Rows whose id already exists are neither compared nor updated.
    ''' </summary>
    Private Function VerificarDatosTabla(ByVal Estructura As List(Of EstructuraValores)) As String
        Try

10:         If Estructura.Count > 0 Then
20:             Dim sqlFinal As String = ""
30:             For Each i As EstructuraValores In Estructura

60:                 Dim sql As String = i.Insert
70:                 Dim sql1 As String = ""

80:                 Dim dt As DataTable = (New cls_conexion).Ds("Select * from " & i.Tabla & " order by id", "t1").Tables("t1")
90:                 Dim r() As DataRow = dt.Select("id=" & i.Id)

100:                If r.Length = 0 Then
110:                    sql1 = i.Valor
120:                    sqlFinal &= sql & sql1
130:                End If
140:            Next
150:            Return sqlFinal
160:        Else
170:            Return ""  ' NO TIENE VALOR PARA ESA TABLA EN EL ARCHIVO . DEVOLVER VACIO
180:        End If

        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "VerificarDatosTabla", "Function", "System.String", Err.Erl, ex, "")

            ' Appending Nothing to the batch in CompararEstructura adds no text, so a table that
            ' fails here contributes no INSERTs.
            Return Nothing
        End Try

    End Function

#End Region

#Region "Funciones"
    ''' <summary>
    ''' Devuelve un objeto
    ''' </summary>
    Public Function RecuperarFunciones()
        ' Lists the functions of the public schema from pg_proc joined to pg_namespace, ordered by
        ' name, leaving out prolang 13 and names beginning with plpgsql. Each row becomes an
        ' EstructuraFunciones. The language OID is turned into its name through Formar_Language,
        ' one extra query per function. Owner and return type stay as OIDs for
        ' FuncionActualizacion to resolve. The result is a List(Of EstructuraFunciones) returned
        ' as Object.
        Try


10:         Dim sql1 As String = "SELECT  * " & _
                            " FROM    pg_catalog.pg_namespace n " & _
                            " JOIN    pg_catalog.pg_proc p " & _
                            " ON      pronamespace = n.oid " & _
                            " WHERE   nspname = 'public' and prolang<>13  and proname not like 'plpgsql%' order by proname "

20:         Dim lstFunciones As New List(Of EstructuraFunciones)
30:         Dim dt As DataTable = (New cls_conexion).Ds(sql1, "pro").Tables("pro")
40:         For Each r As DataRow In dt.Rows

50:             Dim fun As New EstructuraFunciones
60:             fun.Nombre = r("proname")
70:             fun.Body = r("prosrc")
80:             fun.Owner = r("proowner")
90:             fun.Cost = r("procost")
100:            Dim lang As String = Formar_Language(r("prolang"))
110:            fun.Language = lang
120:            fun.ValorRetorno = r("prorettype")

130:            Dim CA As Type = r("proargnames").GetType
                ' proargnames is an array when the function has named arguments and DBNull
                ' otherwise. An array type has System.Array as its BaseType while DBNull does not,
                ' so only named functions get Argumentos set here.
                Dim Argumentos() As String
150:            If CA.BaseType.Name = "Array" Then
160:                Argumentos = r("proargnames")
170:                Dim lstArgumentos As New List(Of String)
180:                lstArgumentos.AddRange(Argumentos)
190:                fun.Argumentos = lstArgumentos

200:            End If
210:            If r("proargtypes").ToString.Length > 0 Then
                    ' The text is split on single spaces into one OID string per argument, e.g.
                    ' "23 25" gives {"23","25"}. An empty value leaves TipoArgumento as the object
                    ' was created.
                    Dim argtypes() As String
220:                argtypes = r("proargtypes").ToString.Split(New Char() {" "})
230:                Dim lstTipoArgumentos As New List(Of String)
240:                lstTipoArgumentos.AddRange(argtypes)
250:                fun.TipoArgumento = lstTipoArgumentos
260:            End If

270:            lstFunciones.Add(fun)
280:        Next
290:        Return lstFunciones
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "RecuperarFunciones", "Function", "System.Object", Err.Erl, ex, "")

            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Writes the live public functions to idealFun.ideal. Each record has eight fields in this
    ''' order: name, argument names, argument type OIDs, body, cost, language, owner OID and return
    ''' type OID. Each field is followed by '↕' and a line break, except the last, which is closed
    ''' by '⌂'. Lists are joined with commas and lose their trailing comma, so "a,b," becomes "a,b".
    ''' CargarFunciones reads the same order back.
    ''' </summary>
    Public Function GrabarFunciones() As Boolean
        Try


            ' A new instance is used here; it shares no search-name state with this one.
            Dim LstFuncionesIdeales As List(Of EstructuraFunciones) = New Estructura().RecuperarFunciones()

20:         Dim sql As New StringBuilder

30:         For Each r As EstructuraFunciones In LstFuncionesIdeales
40:             sql.AppendLine(r.Nombre & "↕")
50:             Dim argumentos As String = ""
60:             For Each f As String In r.Argumentos
70:                 argumentos &= f & ","
80:             Next
90:             If argumentos.Length > 1 Then
100:                argumentos = argumentos.Substring(0, argumentos.Length - 1)
110:            End If
120:            sql.AppendLine(argumentos & "↕")

130:            Dim tipoArgumentos As String = ""
140:            For Each f As String In r.TipoArgumento
150:                tipoArgumentos &= f & ","
160:            Next
170:            If tipoArgumentos.Length > 1 Then
180:                tipoArgumentos = tipoArgumentos.Substring(0, tipoArgumentos.Length - 1)
190:            End If
200:            sql.AppendLine(tipoArgumentos & "↕")

210:            sql.AppendLine(r.Body & "↕")
220:            sql.AppendLine(r.Cost & "↕")
230:            sql.AppendLine(r.Language & "↕")
240:            sql.AppendLine(r.Owner & "↕")

250:            sql.AppendLine(r.ValorRetorno & "⌂")
260:        Next

270:        Dim direct As String = System.Environment.CurrentDirectory & "\idealFun.ideal"


280:        If File.Exists(direct) Then
290:            File.Delete(direct)
300:        End If

310:        Dim escritor As TextWriter = New StreamWriter(direct)
320:        escritor.Write(sql.ToString)
330:        escritor.Flush()
            escritor.Close()
340:        escritor = Nothing
350:        Return True
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "GrabarFunciones", "Function", "System.Boolean", Err.Erl, ex, "")

            Return False
        End Try

    End Function
    ''' <summary>
    ''' Parses idealFun.ideal into EstructuraFunciones. Records are split on '⌂' and fields on '↕'.
    ''' Only eight-field records are kept, so a body containing either mark drops its function.
    ''' Returns an empty list when the file is missing.
    ''' </summary>
    Public Function CargarFunciones() As List(Of EstructuraFunciones)
        Try


10:         Dim estruct As New List(Of EstructuraFunciones)

            ' The name and the list items are trimmed and empty items are discarded, so a function
            ' without arguments gets two empty lists. The body, cost, language, owner and return
            ' fields are stored untrimmed and keep the line break written before them.
            ' CompararFunciones trims the bodies before comparing.
            Dim Info As String
30:         Info = System.Environment.CurrentDirectory & "\idealFun.ideal"

40:         Dim sql As New StringBuilder

50:         If File.Exists(Info) Then
60:             Using nStream As FileStream = File.OpenRead(Info)
70:                 Dim bBuffer(nStream.Length) As Byte
80:                 Dim unicode As New System.Text.UTF8Encoding(True)
90:                 Do While nStream.Read(bBuffer, 0, bBuffer.Length) > 0
100:                    sql.Append(unicode.GetString(bBuffer))
110:                Loop
120:            End Using

130:            Dim TablasFila() As String = sql.ToString.Split(New Char() {"⌂"})


140:            For Each row As String In TablasFila
150:                If row <> "" Then
160:                    Dim DatosFila() As String = row.Split(New Char() {"↕"})
170:                    If DatosFila.Length = 8 Then

180:                        Dim Argumentos() As String = DatosFila(1).Split(New Char() {","})
190:                        Dim TipoArgumentos() As String = DatosFila(2).Split(New Char() {","})

200:                        Dim listaArgumentos As New List(Of String)
210:                        Dim listaTiposArgumentos As New List(Of String)
220:                        For Each i As String In Argumentos
230:                            If i.Trim <> "" Then
240:                                listaArgumentos.Add(i.Trim)
250:                            End If
260:                        Next
270:                        For Each i As String In TipoArgumentos
280:                            If i.Trim <> "" Then
290:                                listaTiposArgumentos.Add(i.Trim)
300:                            End If
310:                        Next
320:                        Dim fun As New EstructuraFunciones()

330:                        fun.Nombre = DatosFila(0).Trim
340:                        fun.Argumentos = listaArgumentos
350:                        fun.TipoArgumento = listaTiposArgumentos
360:                        fun.Body = DatosFila(3)
370:                        fun.Cost = DatosFila(4)
380:                        fun.Language = DatosFila(5)
390:                        fun.Owner = DatosFila(6)
400:                        fun.ValorRetorno = DatosFila(7)

410:                        estruct.Add(fun)
420:                    End If
430:                End If
440:            Next
450:        End If

460:        Return estruct
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "CargarFunciones", "Function", "System.Collections.Generic.List(Of BaseIdeal.EstructuraFunciones)", Err.Erl, ex, "")

            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Recreates every snapshot function whose definition differs from, or is missing in, the live
    ''' database. Live functions absent from the snapshot are left in place. Returns True or False
    ''' through a String result, and Nothing after an exception.
    ''' </summary>
    Public Function CompararYActualizarFunciones() As String
10:     Try


            ' For each snapshot function, nombreFuncionABuscar is set and both lists are filtered
            ' by EstructuraExistente, collecting every overload of that name on each side.
            ' CompararFunciones returns the DROP and CREATE text for snapshot versions with no
            ' identical live counterpart.
            Dim sqlFun As New StringBuilder
20:         Dim lstfunciones As List(Of EstructuraFunciones) = CargarFunciones()
30:         Dim lstFuncionActual As List(Of EstructuraFunciones) = New Estructura().RecuperarFunciones()

40:         For Each i As EstructuraFunciones In lstfunciones
50:             Me.nombreFuncionABuscar = i.Nombre
60:             Dim funcIntermedia As List(Of EstructuraFunciones) = lstfunciones.FindAll(AddressOf EstructuraExistente)

70:             Dim lstFuncionActualIntermedia As List(Of EstructuraFunciones) = lstFuncionActual.FindAll(AddressOf EstructuraExistente)

80:             sqlFun.Append(CompararFunciones(funcIntermedia, lstFuncionActualIntermedia))


90:         Next

100:        If sqlFun.ToString.Trim.Length > 0 Then
                ' The whole text goes through one SQLRollBack call. On failure it is written to
                ' errFun.err in the working directory, replacing an earlier copy.
                Dim resul As Boolean

110:            resul = (New cls_conexion).SQLRollBack(sqlFun.ToString)
120:            If resul = True Then
130:                Return True
                Else
150:                Dim directorio1 As String = System.Environment.CurrentDirectory & "\errFun.err"
                    ''seguridad
160:                If File.Exists(directorio1) Then
170:                    File.Delete(directorio1)
180:                End If
190:                Dim escritor1 As TextWriter = New StreamWriter(directorio1)
200:                escritor1.Write(sqlFun.ToString)
210:                escritor1.Flush()
                    escritor1.Close()
220:                escritor1 = Nothing
230:                Return False
                End If

            Else
260:            Return True
            End If
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "CompararYActualizarFunciones", "Function", "System.String", Err.Erl, ex, "")

            Return Nothing
        End Try


    End Function
    ''' <summary>
    ''' An ideal function is kept only if a live one has the same name, return type, argument names
    ''' and argument types. Its body must also be equal after Trim and removal of spaces, tabs and
    ''' CR. Otherwise it is dropped and recreated.
    ''' </summary>
    Private Function CompararFunciones(ByVal fxIdeal As List(Of EstructuraFunciones), ByVal fxActual As List(Of EstructuraFunciones)) As StringBuilder
10:     Try

            ' bndAct turns True as soon as one live overload matches in every respect, and Exit
            ' For leaves only the inner loop. CR is removed before CRLF, so the CRLF replacement
            ' finds nothing and bare LF characters stay in both bodies. Line breaks must therefore
            ' still fall in the same places.
            Dim sql As New StringBuilder
20:         For Each fIdeal In fxIdeal
30:             Dim bndAct As Boolean = False
40:             For Each fActual In fxActual

50:                 If fIdeal.Nombre = fActual.Nombre Then
60:                     If fIdeal.ValorRetorno = fActual.ValorRetorno Then
70:                         Dim cuerpoIdeal As String = fIdeal.Body.Trim.Replace(" ", "")
80:                         cuerpoIdeal = cuerpoIdeal.Replace(vbCr, "")
90:                         cuerpoIdeal = cuerpoIdeal.Replace(vbCrLf, "")
100:                        cuerpoIdeal = cuerpoIdeal.Replace(vbTab, "")
110:                        Dim cuerpoActual As String = fActual.Body.Trim.Replace(" ", "")
120:                        cuerpoActual = cuerpoActual.Replace(vbCr, "")
130:                        cuerpoActual = cuerpoActual.Replace(vbCrLf, "")
140:                        cuerpoActual = cuerpoActual.Replace(vbTab, "")
150:                        If cuerpoIdeal = cuerpoActual Then
160:                            If CompararArgumentos(fIdeal.Argumentos, fActual.Argumentos) Then
170:                                If CompararArgumentos(fIdeal.TipoArgumento, fActual.TipoArgumento) Then
180:                                    bndAct = True
190:                                    Exit For
                                    End If
210:                            End If
220:                        End If
230:                    End If
240:                End If
250:            Next
260:            If bndAct = False Then
270:                sql.Append(FuncionActualizacion(fIdeal))
280:            End If

290:        Next
300:        Return sql
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "CompararFunciones", "Function", "System.Text.StringBuilder", Err.Erl, ex, "")

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Compares two string lists in order. Both Nothing gives True; only one Nothing gives False;
    ''' different counts give False. Otherwise every position must hold the same string, so
    ''' {"a","b"} against {"b","a"} gives False. Used for argument names and for argument type OIDs
    ''' alike.
    ''' </summary>
    Private Function CompararArgumentos(ByVal ArgIdeal As List(Of String), ByVal ArgActual As List(Of String)) As Boolean
        Try

10:         If (ArgIdeal IsNot Nothing And ArgActual IsNot Nothing) Or (ArgIdeal Is Nothing And ArgActual Is Nothing) Then
20:             If ArgIdeal Is Nothing And ArgActual Is Nothing Then
30:                 Return True
                End If

50:             If ArgIdeal.Count = ArgActual.Count Then
60:                 Dim f As Integer = ArgIdeal.Count
70:                 Dim resultado As Boolean = True
80:                 For i = 0 To f - 1
90:                     If ArgIdeal(i) <> ArgActual(i) Then
100:                        resultado = False
110:                    End If
120:                Next
130:                If resultado = True Then
140:                    Return True
                    Else
                        Return False
                    End If
                Else
170:                Return False
                End If
            Else
210:            Return False
            End If
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "CompararArgumentos", "Function", "System.Boolean", Err.Erl, ex, "")

            Return False
        End Try


    End Function
    ''' <summary>
    ''' Predicate for List.FindAll, which hands over only the item, so the name to match comes from
    ''' nombreFuncionABuscar. The comparison is exact and case-sensitive.
    ''' </summary>
    Private Function EstructuraExistente(ByVal f As EstructuraFunciones) As Boolean
        Try
10:         If f.Nombre = nombreFuncionABuscar Then
20:             Return True
30:         End If
40:         Return False
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "EstructuraExistente", "Function", "System.Boolean", Err.Erl, ex, "")

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the text that replaces one function. It runs DROP FUNCTION IF EXISTS with the
    ''' type-only signature, then CREATE OR REPLACE FUNCTION with the body between $BODY$ quotes,
    ''' declared VOLATILE, followed by COST and ALTER FUNCTION ... OWNER TO with the role name.
    ''' Example for f with argument a of type "23" returning "25": "DROP FUNCTION IF EXISTS
    ''' f(integer); CREATE OR REPLACE FUNCTION f(a integer) RETURNS text AS $BODY$ ... $BODY$ ...;
    ''' ALTER FUNCTION f(integer) OWNER TO ...;". When there are types but no argument names, the
    ''' CREATE uses types only.
    ''' </summary>
    Private Function FuncionActualizacion(ByVal Nw_estructura As EstructuraFunciones) As String
        Try


10:         Dim tiposArgumentos As String = Formar_TipoArgumentos(Nw_estructura.TipoArgumento)
20:         Dim sql As String = ""


30:         sql = "DROP FUNCTION IF EXISTS " & Nw_estructura.Nombre & "(" & tiposArgumentos & ");" & vbCr
40:         If Nw_estructura.Argumentos.Count = 0 And Nw_estructura.TipoArgumento.Count > 0 Then
50:             sql &= " CREATE OR REPLACE FUNCTION " & Nw_estructura.Nombre & "(" & Formar_TipoArgumentos(Nw_estructura.TipoArgumento) & ") " & vbCr
60:         Else
70:             sql &= " CREATE OR REPLACE FUNCTION " & Nw_estructura.Nombre & "(" & Formar_TipoArgumentos_Argumento(Nw_estructura.Argumentos, Nw_estructura.TipoArgumento) & ") " & vbCr
80:         End If
90:         sql &= " RETURNS " & Formar_Retorno(Nw_estructura.ValorRetorno) & " AS " & vbCr
100:        sql &= " $BODY$ " & vbCr
110:        sql &= Nw_estructura.Body & vbCr
120:        sql &= " $BODY$ " & vbCr
130:        sql &= " LANGUAGE " & Nw_estructura.Language & " VOLATILE " & vbCr
140:        sql &= " COST " & Nw_estructura.Cost & ";" & vbCr
150:        sql &= " ALTER FUNCTION " & Nw_estructura.Nombre & "(" & tiposArgumentos & ")" & vbCr
160:        sql &= " OWNER TO " & Formar_OWNER(Nw_estructura.Owner) & ";"

170:        Return sql
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "FuncionActualizacion", "Function", "System.String", Err.Erl, ex, "")

            ' Appending a Nothing string adds nothing, so a function whose text could not be built
            ' is left out of the batch.
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Pairs argument names with type OIDs by position and maps each OID to the type name in the
    ''' Case list. For example, names {"a","b"} with types {"23","25"} give "a integer,b text". An
    ''' OID not in the list adds nothing for that argument, while the index still advances. The
    ''' final comma is removed, and an empty type list returns "".
    ''' </summary>
    Private Function Formar_TipoArgumentos_Argumento(ByVal nw_Argumentos As List(Of String), ByVal nw_TipoArgumentos As List(Of String)) As String
        Try


10:         Dim sql_tipo_argumentos As String = ""
20:         If nw_TipoArgumentos.Count > 0 Then

30:             Dim i As Integer = 0
40:             For Each tipoArgumento As String In nw_TipoArgumentos
50:                 Select Case CInt(tipoArgumento)
                        ' CInt parses each OID text; a non-numeric entry raises an exception,
                        ' which is logged and turns the result into Nothing.
                        Case 16
60:                         sql_tipo_argumentos &= nw_Argumentos(i) & " boolean,"
70:                     Case 20
80:                         sql_tipo_argumentos &= nw_Argumentos(i) & " bigint,"
90:                     Case 23
100:                        sql_tipo_argumentos &= nw_Argumentos(i) & " integer,"
110:                    Case 25
120:                        sql_tipo_argumentos &= nw_Argumentos(i) & " text,"
130:                    Case 701
140:                        sql_tipo_argumentos &= nw_Argumentos(i) & " double precision,"
150:                    Case 20
160:                        sql_tipo_argumentos &= nw_Argumentos(i) & " bigint,"
170:                    Case 1000
180:                        sql_tipo_argumentos &= nw_Argumentos(i) & " boolean[],"
190:                    Case 1007
200:                        sql_tipo_argumentos &= nw_Argumentos(i) & " integer[],"
210:                    Case 1009
220:                        sql_tipo_argumentos &= nw_Argumentos(i) & " text[],"
230:                    Case 1016
240:                        sql_tipo_argumentos &= nw_Argumentos(i) & " bigint[],"
250:                    Case 1022
260:                        sql_tipo_argumentos &= nw_Argumentos(i) & " double precision[],"
270:                End Select
280:                i += 1
290:            Next

300:            If sql_tipo_argumentos.Trim.Length > 0 Then
310:                sql_tipo_argumentos = sql_tipo_argumentos.Substring(0, sql_tipo_argumentos.Length - 1)
320:            End If
330:        End If
340:        Return sql_tipo_argumentos
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "Formar_TipoArgumentos_Argumento", "Function", "System.String", Err.Erl, ex, "")

            Return Nothing
        End Try


    End Function
    ''' <summary>
    ''' Maps type OIDs to a comma-separated type list without names, used for the DROP and ALTER
    ''' signatures and for unnamed arguments. {"23","25"} gives "integer,text", and an empty list
    ''' gives "". The final comma is removed only when the text is longer than one character.
    ''' </summary>
    Private Function Formar_TipoArgumentos(ByVal nw_TipoArgumentos As List(Of String)) As String

        Try

10:         Dim sql_tipo_argumentos As String = ""
20:         For Each tipoArgumento As String In nw_TipoArgumentos

30:             Select Case CInt(tipoArgumento)
                    ' Same OID-to-name table as in Formar_TipoArgumentos_Argumento. An OID added
                    ' to one of these lists has to be added to the others as well, Formar_Retorno
                    ' included, for functions using it to be recreated.
                    Case 16
40:                     sql_tipo_argumentos &= "boolean,"
50:                 Case 20
60:                     sql_tipo_argumentos &= "bigint,"
70:                 Case 23
80:                     sql_tipo_argumentos &= "integer,"
90:                 Case 25
100:                    sql_tipo_argumentos &= "text,"
110:                Case 701
120:                    sql_tipo_argumentos &= "double precision,"
130:                Case 20
140:                    sql_tipo_argumentos &= "bigint,"
150:                Case 1000
160:                    sql_tipo_argumentos &= "boolean[],"
170:                Case 1007
180:                    sql_tipo_argumentos &= "integer[],"
190:                Case 1009
200:                    sql_tipo_argumentos &= "text[],"
210:                Case 1016
220:                    sql_tipo_argumentos &= "bigint[],"
230:                Case 1022
240:                    sql_tipo_argumentos &= "double precision[],"
250:            End Select
260:        Next
270:        If sql_tipo_argumentos.Trim.Length > 1 Then
280:            sql_tipo_argumentos = sql_tipo_argumentos.Substring(0, sql_tipo_argumentos.Length - 1)
290:        End If

300:        Return sql_tipo_argumentos
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "Formar_TipoArgumentos", "Function", "System.String", Err.Erl, ex, "")

            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Maps a return-type OID to the text placed after RETURNS, e.g. 23 gives "integer"; an OID
    ''' outside the list gives "".
    ''' </summary>
    Private Function Formar_Retorno(ByVal ValorRetorno As Integer) As String
        Try

10:         Dim val As String = ""

20:         Select Case ValorRetorno
                Case 16
30:                 val = "boolean"
40:             Case 20
50:                 val = "bigint"
60:             Case 23
70:                 val = "integer"
80:             Case 25
90:                 val = "text"
100:            Case 701
110:                val = "double precision"
120:            Case 20
130:                val = "bigint"
140:            Case 1000
150:                val = "boolean[]"
160:            Case 1007
170:                val = "integer[]"
180:            Case 1009
190:                val = "text[]"
200:            Case 1016
210:                val = "bigint[]"
220:            Case 1022
230:                val = "double precision[]"
240:            Case 2249
250:                val = "SETOF record"
260:            Case 2279
270:                val = "trigger"
280:        End Select

290:        Return val
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "Formar_Retorno", "Function", "System.String", Err.Erl, ex, "")

            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Looks up the role name in pg_user by id. The name returned is whichever role holds that id
    ''' on the server being updated.
    ''' </summary>
    Private Function Formar_OWNER(ByVal Owner As Integer) As String
        Try

10:         Dim val As String = (New cls_conexion).RetEscalar("Select usename from pg_user where usesysid=" & Owner)
20:         Return val
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "Formar_OWNER", "Function", "System.String", Err.Erl, ex, "")

            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Turns pg_proc's language OID into the name pg_language holds. RecuperarFunciones stores that
    ''' name, and FuncionActualizacion places it after LANGUAGE.
    ''' </summary>
    Private Function Formar_Language(ByVal Language As Integer) As String
        Try

10:         Dim val As String = (New cls_conexion).RetEscalar("Select lanname from pg_language where oid=" & Language)
20:         Return val
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "Formar_Language", "Function", "System.String", Err.Erl, ex, "")

            Return Nothing
        End Try

    End Function
#End Region

#Region "Triggers"

    ''' <summary>
    ''' Reads the triggers from information_schema.triggers in one call that runs two queries. The
    ''' first returns one row per distinct trigger name with its table, statement, orientation and
    ''' timing; the second returns every trigger_name/event pair. The catalog lists a trigger once
    ''' per event, so the events of each name are collected into one list, e.g. INSERT and UPDATE.
    ''' The tables are read by the names Trigger and Event passed with the queries, and the result
    ''' is a List(Of EstructuraTriggers) returned as Object.
    ''' </summary>
    Public Function RecuperarTriggersBase()
        Try

10:         Dim sql As String = "select distinct on( trigger_name) trigger_name,event_object_table,action_statement,action_orientation, action_timing from information_schema.triggers"
20:         Dim sql1 As String = "Select trigger_name,event_manipulation from information_schema.triggers"
30:         Dim lstTriggers As New List(Of EstructuraTriggers)

40:         Dim ds As DataSet = (New cls_conexion).Ds(sql, sql1, "Trigger", "Event")
50:         For Each r As DataRow In ds.Tables("Trigger").Rows
60:             Dim rr() As DataRow = ds.Tables("Event").Select("trigger_name='" & r("trigger_name") & "'")
70:             Dim listaEventos As New List(Of String)
80:             For Each s As DataRow In rr
90:                 listaEventos.Add(s("event_manipulation"))
100:            Next
110:            Dim dataT As New EstructuraTriggers(r("trigger_name"), listaEventos, r("event_object_table"), r("action_orientation"), r("action_timing"), r("action_statement"))
120:            lstTriggers.Add(dataT)
130:        Next
140:        Return lstTriggers

        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "RecuperarTriggersBase", "Function", "System.Object", Err.Erl, ex, "")

            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Writes the given triggers to idealTri.ideal as
    ''' name|events|table|orientation|timing|statement, with the events joined by '~'. Every record
    ''' except the last is followed by '⌂', and each is followed by a line break. Example:
    ''' "trg|INSERT~UPDATE|t|ROW|BEFORE|...⌂". The sixth field is EstadoDeLaAccion, the constructor
    ''' position that RecuperarTriggersBase fills with action_statement. Returns "True|..." or
    ''' "False|...", with the status before the pipe.
    ''' </summary>
    Public Function GrabarTriggerIdeal(ByVal lstTriggers As List(Of EstructuraTriggers)) As String
10:     Try


20:         Dim sql As New StringBuilder
30:         Dim str As String = ""
40:         Dim contador As Integer = 0
50:         For Each r As EstructuraTriggers In lstTriggers
60:             str = r.NombreTriger & "|"
70:             Dim evento As String = ""
80:             For Each e As String In r.Evento
90:                 evento &= e & "~"
100:            Next
                'eliminar ultimo caracter
110:            evento = evento.Substring(0, evento.Length - 1)
120:            str &= evento & "|"
130:            str &= r.TablaDelEvento & "|"
140:            str &= r.OrientacionDeLaAccion & "|"
150:            str &= r.TiempoDeLaAccion & "|"
160:            If contador = lstTriggers.Count - 1 Then
170:                str &= r.EstadoDeLaAccion
180:            Else
190:                str &= r.EstadoDeLaAccion & "⌂"
200:            End If
210:            sql.AppendLine(str)
220:            contador += 1
230:        Next

240:        Dim direct As String = System.Environment.CurrentDirectory & "\idealTri.ideal"
            'seguridad
250:        If File.Exists(direct) Then
260:            File.Delete(direct)
270:        End If
280:        Dim escritor As TextWriter = New StreamWriter(direct)
290:        escritor.Write(sql.ToString)
300:        escritor.Flush()
            escritor.Close()
310:        escritor = Nothing

320:        Return "True|Grabacion correcta de Trigger"
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "GrabarTriggerIdeal", "Function", "System.String", Err.Erl, ex, "")
340:        Return "False|Error en Grabacion de los Trigger"
        End Try

    End Function
    ''' <summary>
    ''' Rebuilds EstructuraTriggers from idealTri.ideal: records are split on '⌂', fields on '|' and
    ''' events on '~'. Every piece becomes a trigger without a field-count check; this works because
    ''' the writer puts no '⌂' after the last record. Each record after the first begins with a line
    ''' break in its name field. Returns Nothing when the file is missing.
    ''' </summary>
    Public Function CargarTriggerIdeal() As List(Of EstructuraTriggers)
        Try



            Dim Info As String
20:         Info = System.Environment.CurrentDirectory & "\idealTri.ideal"
30:         Dim sql As New System.Text.StringBuilder
            ' The read buffer is one byte longer than the file, so the decoded text ends in a NUL
            ' character. That NUL stays in the last record's final field, and the trigger
            ' comparison strips NUL for that reason.
            Dim lstT As List(Of EstructuraTriggers)

40:         If File.Exists(Info) Then
50:             Using nStream As FileStream = File.OpenRead(Info)
60:                 Dim bBuffer(nStream.Length) As Byte
70:                 Dim unicode As New System.Text.UTF8Encoding(True)
80:                 Do While nStream.Read(bBuffer, 0, bBuffer.Length) > 0
90:                     sql.Append(unicode.GetString(bBuffer))
100:                Loop
110:            End Using
120:            lstT = New List(Of EstructuraTriggers)
130:            Dim TablasFila() As String = sql.ToString.Split(New Char() {"⌂"})
140:            For Each row As String In TablasFila
150:                Dim ColumnasFila() As String = row.Split(New Char() {"|"})

160:                Dim trigger As EstructuraTriggers = Nothing
170:                Dim evento() As String = ColumnasFila(1).Split(New Char() {"~"})
180:                Dim listaE As List(Of String) = evento.ToList

190:                trigger = New EstructuraTriggers(ColumnasFila(0), listaE, ColumnasFila(2), ColumnasFila(3), ColumnasFila(4), ColumnasFila(5))
200:                lstT.Add(trigger)

210:            Next
220:            Return lstT
230:        Else
240:            Return Nothing
250:        End If

        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "CargarTriggerIdeal", "Function", "System.Collections.Generic.List(Of BaseIdeal.EstructuraTriggers)", Err.Erl, ex, "")

            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' A missing trigger gets its Trigger text appended. One that exists but differs, once spaces,
    ''' tabs, CR, LF, CRLF and NUL are removed, is dropped on its table first and then recreated. Live
    ''' triggers not in the file are left alone.
    ''' </summary>
    Public Function CompararYActualizarTriggers() As String
        ' The snapshot name is trimmed before searching because it starts with the line break
        ' written after the previous '⌂'; live names come straight from the catalog. Matching uses
        ' the name only, and the table is not part of the key.
        Try
10:         Dim lstTriggers As List(Of EstructuraTriggers) = CargarTriggerIdeal()
20:         Dim lstTriggersActuales As List(Of EstructuraTriggers) = RecuperarTriggersBase()
30:         Dim sqlTrig As New StringBuilder

40:         For Each i2 In lstTriggers
50:             Me.NombreTrigerABuscar = i2.NombreTriger.Trim
60:             Dim l As List(Of EstructuraTriggers) = lstTriggersActuales.FindAll(AddressOf TrigerExistente)

70:             If l.Count = 0 Then ' no existe
80:                 sqlTrig.AppendLine(i2.Trigger)
90:             Else
                    'eliminar espacios blancos
100:                Dim str As String = i2.Trigger
110:                str = str.Replace(" ", "")
120:                str = str.Replace(vbCrLf, "")
130:                str = str.Replace(vbCr, "")
140:                str = str.Replace(vbTab, "")
150:                str = str.Replace(vbLf, "")
160:                str = str.Replace(vbNullChar, "")

170:                Dim str1 As String = l(0).Trigger
180:                str1 = str1.Replace(" ", "")
190:                str1 = str1.Replace(vbCrLf, "")
200:                str1 = str1.Replace(vbCr, "")
210:                str1 = str1.Replace(vbTab, "")
220:                str1 = str1.Replace(vbLf, "")
230:                str1 = str1.Replace(vbNullChar, "")
240:                If str1 <> str Then
250:                    sqlTrig.AppendLine("DROP TRIGGER " & i2.NombreTriger & " ON " & i2.TablaDelEvento & ";" & i2.Trigger)
260:                End If

270:            End If

280:        Next
290:        If sqlTrig.ToString.Trim.Length = 0 Then
300:            Return "True|No hay nada que actualizar"
            End If

            ' All trigger statements go through one SQLRollBack call; on failure they are saved to
            ' errTri.err in the working directory.
            Dim resul As Boolean
320:        resul = (New cls_conexion).SQLRollBack(sqlTrig.ToString())

330:        If resul = True Then
340:            Return "True|Trigger Actualizados"

            Else
360:            Dim directorio1 As String = System.Environment.CurrentDirectory & "\errTri.err"
                ''seguridad
370:            If File.Exists(directorio1) Then
380:                File.Delete(directorio1)
390:            End If
400:            Dim escritor1 As TextWriter = New StreamWriter(directorio1)
410:            escritor1.Write(sqlTrig.ToString)
420:            escritor1.Flush()
                escritor1.Close()
430:            escritor1 = Nothing

440:            Return "False|Error al Actualizar los Triggers"
            End If

        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "CompararYActualizarTriggers", "Function", "System.String", Err.Erl, ex, "")

            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Predicate for List.FindAll. It compares the live name exactly with NombreTrigerABuscar,
    ''' which must be set just before the search.
    ''' </summary>
    Private Function TrigerExistente(ByVal t As EstructuraTriggers) As Boolean
        Try

10:         If t.NombreTriger = NombreTrigerABuscar Then
20:             Return True
30:         End If
40:         Return False
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "TrigerExistente", "Function", "System.Boolean", Err.Erl, ex, "")

            Return False
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Creates the named database with UTF8 encoding and owner postgres when pg_database has no
    ''' entry for it, then grants all rights on it to public. Up to two attempts are made, with
    ''' pauses between them. Returns True once creation succeeds, whatever the GRANT result, and
    ''' False otherwise.
    ''' </summary>
    Public Function CrearBase(ByVal BaseDatos As String)
10:     Try

            Dim resul As Boolean
            Dim resul1 As Boolean
            ' Counts failed attempts; the retry test below allows two attempts in total.
            Dim i As Integer = 0
            Dim sql As String
            Do
                ' The existence check quotes the name as a string literal with TextoSql, so ventas
                ' becomes E'ventas'. CREATE and GRANT use NombreBaseSql instead.
                Dim sqlConsulta As String

20:             sqlConsulta = "select count(*) from pg_catalog.pg_database where datname=" & TextoSql(BaseDatos)
30:             Dim e As Integer = (New cls_conexion).SQLRollBack_retEscalar(sqlConsulta)
40:             If e > 0 Then
                    'la base de datos ya existe
                Else
                    Threading.Thread.Sleep(500)

70:                 sql = "CREATE DATABASE " & NombreBaseSql(BaseDatos) & vbCr & " WITH ENCODING='UTF8' " & vbCr & " OWNER=postgres " & vbCr & " CONNECTION LIMIT=-1;"

90:                 Try
100:                    resul = (New cls_conexion).RetEscalar(sql)

                    Catch ex As Exception
                        ' An exception from CREATE is logged as "CrearBaseIntento " plus the
                        ' attempt number, followed by a two-second pause. While i is below 2 the
                        ' loop tries again; a second failure returns False.
                        SaveError("BaseIdeal", "Estructura", "CrearBaseIntento " & i, "Function", "System.Object", Err.Erl, ex, "")
                        Threading.Thread.Sleep(2000)
                        i += 1
                        If i < 2 Then
                            Continue Do
                        Else
120:                        Return False
                        End If
                    End Try
140:            End If

150:            If resul Then
160:                sql = "GRANT ALL ON DATABASE " & NombreBaseSql(BaseDatos) & " TO public;"
170:                resul1 = (New cls_conexion).SQLRollBack(sql)
                Else
                    ' CREATE ran without an exception but did not report success. The same retry
                    ' path follows, with Nothing logged as the exception.
                    SaveError("BaseIdeal", "Estructura", "CrearBaseIntento " & i, "Function", "System.Object", Err.Erl, Nothing, "")
                    Threading.Thread.Sleep(2000)
                    i += 1
                    If i < 2 Then
                        Continue Do
                    Else
                        Return False
                    End If
                End If
                ' Reached only after a successful CREATE, so leaving the loop here always leads to
                ' one of the True returns below.
                Exit Do
            Loop

190:        If resul = True And resul1 = True Then
200:            Return True
            ElseIf resul = True And resul1 = False Then
220:            Return True
            End If

240:        Dim directorio1 As String = System.Environment.CurrentDirectory & "\errCrBa.err"
            ''seguridad
250:        If File.Exists(directorio1) Then
260:            File.Delete(directorio1)
270:        End If
280:        Dim escritor1 As TextWriter = New StreamWriter(directorio1)
290:        escritor1.Write(sql)
300:        escritor1.Flush()
310:        escritor1.Close()
320:        escritor1 = Nothing

330:        Return False
        Catch ex As Exception
360:        SaveError("BaseIdeal", "Estructura", "CrearBase", "Function", "System.Object", Err.Erl, ex, "")

370:        Return False
        End Try

    End Function
    ''' <summary>
    ''' Makes a double-quoted identifier: the name is lowercased with the invariant culture and
    ''' inner double quotes are doubled, so Ventas"2 becomes "ventas""2".
    ''' </summary>
    Private Function NombreBaseSql(ByVal nombre As String) As String
        Return """" & nombre.ToLowerInvariant().Replace("""", """""") & """"
    End Function
    ''' <summary>
    ''' Makes an escape-string literal: backslashes are doubled, then single quotes are doubled, so
    ''' a'b\c becomes E'a''b\\c'.
    ''' </summary>
    Private Function TextoSql(ByVal texto As String) As String
        Return "E'" & texto.Replace("\", "\\").Replace("'", "''") & "'"
    End Function
    ''' <summary>
    ''' Prepares a new database: installs the tablefunc and chkpass extensions and creates the api
    ''' table in one SQLRollBack batch, saving the batch to errFunPro.err on failure. CREATE
    ''' EXTENSION without IF NOT EXISTS fails when the extension is already installed. The Boolean
    ''' is returned through an Object result; an exception returns Nothing.
    ''' </summary>
    Public Function CrearFuncionsPostgres()
        Try


10:         Dim sql As String = "CREATE EXTENSION tablefunc;CREATE EXTENSION chkpass;"
20:         sql &= "CREATE TABLE api ( id bigserial NOT NULL, id_api bigint, datos text, detalle text, activar boolean DEFAULT false, idreal bigint DEFAULT 0, CONSTRAINT pk_id_api PRIMARY KEY (id))WITH ( OIDS=TRUE);ALTER TABLE api  OWNER TO postgres;"
30:         Dim resul As Boolean = (New cls_conexion).SQLRollBack(sql)

40:         If Not resul Then
50:             Dim directorio1 As String = System.Environment.CurrentDirectory & "\errFunPro.err"
                ''seguridad
60:             If File.Exists(directorio1) Then
70:                 File.Delete(directorio1)
80:             End If
90:             Dim escritor1 As TextWriter = New StreamWriter(directorio1)
100:            escritor1.Write(sql)
110:            escritor1.Flush()
120:            escritor1.Close()
130:            escritor1 = Nothing
140:        End If
150:        Return resul
        Catch ex As Exception
            SaveError("BaseIdeal", "Estructura", "CrearFuncionsPostgres", "Function", "System.Object", Err.Erl, ex, "")

            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Fills ListaTablasDatos. Every instance builds the same list, including those created inside
    ''' GrabarFunciones and CompararYActualizarFunciones. The order set here is the order of seed
    ''' capture, inserts and sequence updates; "api" is the table CrearFuncionsPostgres creates.
    ''' </summary>
    Sub New()
        Try

10:         ListaTablasDatos.Add("api")
20:         ListaTablasDatos.Add("auditoria_eventos")
30:         ListaTablasDatos.Add("bancos")
40:         ListaTablasDatos.Add("barramenu")
50:         ListaTablasDatos.Add("clientes_campos")
60:         ListaTablasDatos.Add("clientes_campos_combos")
70:         ListaTablasDatos.Add("clientes_tipos")
80:         ListaTablasDatos.Add("clientes")
90:         ListaTablasDatos.Add("codigoretenciones")

100:        ListaTablasDatos.Add("configuraciones_globales_unico")
110:        ListaTablasDatos.Add("configuraciones_locales_unico")
120:        ListaTablasDatos.Add("configuraciones_maquinas_combos")
130:        ListaTablasDatos.Add("configuraciones_maquinas_unico")


140:        ListaTablasDatos.Add("detallebarramenu_tile")
150:        ListaTablasDatos.Add("detalledisenofactura")
160:        ListaTablasDatos.Add("empleados_campos")
170:        ListaTablasDatos.Add("empleados_cargos")
180:        ListaTablasDatos.Add("empleados_ctrclave_categoria_tipopermisos")
190:        ListaTablasDatos.Add("empleados_ctrclave_tipo_permisos")
200:        ListaTablasDatos.Add("forma_pago")
210:        ListaTablasDatos.Add("formulados_tamanos")
220:        ListaTablasDatos.Add("idiomas")
230:        ListaTablasDatos.Add("idiomas_traducciones")

240:        ListaTablasDatos.Add("impresion_tmu")
250:        ListaTablasDatos.Add("impresion_tmu_datos_cliente")

260:        ListaTablasDatos.Add("impuestos")
270:        ListaTablasDatos.Add("monedas")
280:        ListaTablasDatos.Add("monedas_denominaciones")
290:        ListaTablasDatos.Add("nacionalidades")
300:        ListaTablasDatos.Add("paises")
310:        ListaTablasDatos.Add("tarjetas")
320:        ListaTablasDatos.Add("tiles")
330:        ListaTablasDatos.Add("tipo_datos")
340:        ListaTablasDatos.Add("tipomesa")
        Catch ex As Exception
            ' Err.Erl gives the last label reached, which shows which Add failed.
            SaveError("BaseIdeal", "Estructura", "New", "", "", Err.Erl, ex, "")
        End Try
    End Sub
End Class
