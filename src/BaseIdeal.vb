Imports Errores.mod_errores
''' <summary>
''' Holds the parts of a trigger definition and, in the constructor, joins them into one CREATE
''' TRIGGER statement stored in Trigger. Evento must be assigned before the statement is built,
''' because the event clause is read back through Eventos, which is rebuilt from Evento. For
''' example, name "t1", events {"INSERT","UPDATE"}, time "AFTER", table "x", orientation "ROW" and
''' action "EXECUTE PROCEDURE f()" give five lines: "CREATE TRIGGER t1", "AFTER INSERT OR UPDATE OF
''' sinc", "ON x", "FOR EACH ROW", "EXECUTE PROCEDURE f();".
''' </summary>
Public Class EstructuraTriggers
    Private _NombreTriger As String
    Private _Evento As New List(Of String)
    Private _TablaDelEvento As String
    Private _OrientacionDeLaAccion As String
    Private _TiempoDeLaAccion As String
    Private _EstadoDeLaAccion As String
    Private _Trigger As String
    ''' <summary>
    ''' Holds only the last text computed by the Eventos getter. It is not an independent source of
    ''' the event clause.
    ''' </summary>
    Private _Eventos As String

    Public Sub New(ByVal Nombre_Trigger As String, ByVal Evento_Trigger As List(Of String), ByVal Tabla As String, ByVal Orientacion_de_la_Accion As String, ByVal Tiempo_de_la_accion As String, ByVal Estado_de_la_Accion As String)
        ' Any exception here, such as a Nothing argument or an empty event list, is caught and
        ' logged. The object then keeps whatever was assigned before the failure, and Trigger
        ' stays Nothing if the failure comes before label 130.
        Try
10:         NombreTriger = Nombre_Trigger.Trim
20:         Evento = Evento_Trigger
30:         TablaDelEvento = Tabla
40:         OrientacionDeLaAccion = Orientacion_de_la_Accion
50:         TiempoDeLaAccion = Tiempo_de_la_accion
60:         EstadoDeLaAccion = Estado_de_la_Accion.Trim
70:         Dim Inst As String = ""
80:         Inst = "CREATE TRIGGER " & Nombre_Trigger.Trim & vbCrLf
90:         Inst &= Tiempo_de_la_accion & " " & Eventos.Trim & vbCrLf
100:        Inst &= "ON " & Tabla.Trim & vbCrLf
110:        Inst &= "FOR EACH " & OrientacionDeLaAccion.Trim & vbCrLf
120:        Inst &= Estado_de_la_Accion.Trim & ";"
130:        Trigger = Inst
        Catch ex As Exception
            ' Err.Erl gives the last numbered label reached, so the log shows which step of the
            ' constructor failed.
            SaveError("BaseIdeal", "EstructuraTriggers", "New", , , Err.Erl, ex)
        End Try
    End Sub


    Public Property Trigger As String
        Get
            ' Is Nothing until the constructor completes the statement.
            Return _Trigger
        End Get
        Set(value As String)
            ' Removes NUL characters from the statement text. A Nothing value throws here.
            value = value.Replace(vbNullChar, "")
            _Trigger = value
        End Set
    End Property


    Public Property EstadoDeLaAccion As String
        Get
            Return _EstadoDeLaAccion
        End Get
        Set(value As String)
            _EstadoDeLaAccion = value
        End Set
    End Property

    Public Property TiempoDeLaAccion As String
        Get
            Return _TiempoDeLaAccion
        End Get
        Set(value As String)
            _TiempoDeLaAccion = value
        End Set
    End Property


    Public Property OrientacionDeLaAccion As String
        Get
            Return _OrientacionDeLaAccion
        End Get
        Set(value As String)
            _OrientacionDeLaAccion = value
        End Set
    End Property

    Public Property TablaDelEvento As String
        Get
            Return _TablaDelEvento
        End Get
        Set(value As String)
            ' TrimEnd throws on Nothing. Inside the constructor that exception is caught and
            ' logged.
            _TablaDelEvento = value.TrimEnd()
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps a reference to the caller's list, not a copy. Later changes the caller
    ''' makes to that list therefore change what Eventos returns.
    ''' </summary>
    Public Property Evento As List(Of String)
        Get
            Return _Evento
        End Get
        Set(value As List(Of String))
            _Evento = value
        End Set
    End Property

    Public Property NombreTriger As String
        Get
            Return _NombreTriger
        End Get
        Set(value As String)
            ' Only trailing spaces are removed here, but the constructor passes an already trimmed
            ' name. The CREATE TRIGGER text uses the trimmed parameter directly.
            _NombreTriger = value.TrimEnd()
        End Set
    End Property


    ''' <summary>
    ''' Rebuilt on every read from Evento, so a value given to the setter is overwritten at the next
    ''' Get. For {"INSERT","UPDATE"} the loop gives "INSERT OR UPDATE OR ", the cut drops the last
    ''' "OR " to leave "INSERT OR UPDATE ", and "OF sinc" is added, as it is to every list of several
    ''' events that ends in UPDATE. An empty list makes Substring throw.
    ''' </summary>
    Public Property Eventos As String
        Get
            Dim Texto As String = ""
            For Each Ev As String In Evento
                Texto &= Ev & " OR "
            Next
            Texto = Texto.Substring(0, Texto.Length - 3)
            ' No suffix is added when UPDATE is not last, as in {"UPDATE","DELETE"}. It is also
            ' not added for the single-element list {"UPDATE"}.
            If Evento.Count > 1 AndAlso Evento.Last = "UPDATE" Then Texto &= "OF sinc"
            _Eventos = Texto
            Return _Eventos
        End Get
        Set(value As String)
            _Eventos = value
        End Set
    End Property

End Class

''' <summary>
''' A plain record of an id, a table name, an insert text and a value. None of its setters change
''' what they receive.
''' </summary>
Public Class EstructuraValores
    Private _id As Long
    Private _tabla As String
    Private _Insert As String
    Private _Valor As String

    Public Sub New(ByVal Nw_Id As Long, ByVal Nw_Tabla As String, ByVal Nw_insert As String, ByVal Nw_valor As String)
        ' The values are assigned through the properties. A failure would be logged under the
        ' numbered labels, like the trigger constructor.
        Try
10:         Id = Nw_Id
20:         Tabla = Nw_Tabla
30:         Insert = Nw_insert
40:         Valor = Nw_valor
        Catch ex As Exception
            SaveError("BaseIdeal", "EstructuraValores", "New", , , Err.Erl, ex)
        End Try
    End Sub

    Public Property Id As Long
        Get
            Return _id
        End Get
        Set(value As Long)
            _id = value
        End Set
    End Property
    Public Property Tabla As String
        Get
            Return _tabla
        End Get
        Set(value As String)
            _tabla = value
        End Set
    End Property
    Public Property Insert As String
        Get
            Return _Insert
        End Get
        Set(value As String)
            _Insert = value
        End Set
    End Property
    Public Property Valor As String
        Get
            Return _Valor
        End Get
        Set(value As String)
            _Valor = value
        End Set
    End Property

End Class
''' <summary>
''' Describes a database function: its name, argument names and types, body, return value, language,
''' cost and owner. It has no constructor, so both lists start empty and every other field starts at
''' its default.
''' </summary>
Public Class EstructuraFunciones
    'Nombre de la funcion
    Private _Nombre As String
    'Argumentos
    Private _Argumentos As New List(Of String)
    'tipo de argumento
    Private _TipoArgumento As New List(Of String)
    'cuerpo de la funcion
    Private _Body As String
    'retorno de la funcion
    Private _ValorRetorno As Int32
    'Lenguage 
    Private _Language As String
    'Costo del Proceso (influye para la ejecucion) 
    Private _Cost As Int32
    'Dueño(Owner) 
    Private _Owner As String

    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            ' Trim throws on Nothing, so a name must be a string, even an empty one.
            _Nombre = value.Trim
        End Set
    End Property
    Public Property Argumentos As List(Of String)
        Get
            Return _Argumentos
        End Get
        Set(value As List(Of String))
            _Argumentos = value
        End Set
    End Property
    Public Property TipoArgumento As List(Of String)
        Get
            Return _TipoArgumento
        End Get
        Set(value As List(Of String))
            _TipoArgumento = value
        End Set
    End Property
    Public Property Body As String
        Get
            Return _Body
        End Get
        Set(value As String)
            ' The body is stored trimmed at both ends. A Nothing value throws.
            _Body = value.Trim
        End Set
    End Property
    Public Property ValorRetorno As Int32
        Get
            Return _ValorRetorno
        End Get
        Set(value As Int32)
            _ValorRetorno = value
        End Set
    End Property
    Public Property Language As String
        Get
            Return _Language
        End Get
        Set(value As String)
            ' Stored exactly as given. Unlike Nombre, Body and Owner, it is not trimmed and
            ' accepts Nothing.
            _Language = value
        End Set
    End Property
    Public Property Cost As Int32
        Get
            Return _Cost
        End Get
        Set(value As Int32)
            _Cost = value
        End Set
    End Property
    Public Property Owner As String
        Get
            Return _Owner
        End Get
        Set(value As String)
            ' The owner is trimmed at both ends, and a Nothing value throws.
            _Owner = value.Trim
        End Set
    End Property

End Class
