''' <summary>
''' Runs the library's jobs from the command line, as the larger program would. It prints one line
''' per call, "method: returned value", or the exception's message when the call throws.
''' </summary>
Module Programa
    Const Uso As String = "Uso: Ejemplo.exe ""<cadena de conexion>"" crear NOMBRE | extensiones | guardar | actualizar"

    Sub Main(ByVal args() As String)
        If args.Length < 2 OrElse (args(1) = "crear" And args.Length < 3) Then
            Console.WriteLine(Uso)
            Return
        End If
        Conexiones.cls_conexion.CadenaConexion = args(0)
        Dim e As New BaseIdeal.Estructura
        Select Case args(1)
            Case "crear"
                Llamar("CrearBase", Function() e.CrearBase(args(2)))
            Case "extensiones"
                Llamar("CrearFuncionsPostgres", Function() e.CrearFuncionsPostgres())
            Case "guardar"
                Llamar("CrearEstructuraDelIdeal", Function() e.CrearEstructuraDelIdeal())
                Llamar("GrabarDatosBasicos", Function() e.GrabarDatosBasicos())
                Llamar("GrabarFunciones", Function() e.GrabarFunciones())
                Llamar("GrabarTriggerIdeal", Function() e.GrabarTriggerIdeal(e.RecuperarTriggersBase()))
            Case "actualizar"
                ' Tables before their rows, functions before the triggers that call them.
                Llamar("CompararBaseActualConIdeal", Function() e.CompararBaseActualConIdeal())
                Llamar("CompararEstructura", Function() e.CompararEstructura())
                Llamar("CompararYActualizarFunciones", Function() e.CompararYActualizarFunciones())
                Llamar("CompararYActualizarTriggers", Function() e.CompararYActualizarTriggers())
            Case Else
                Console.WriteLine(Uso)
        End Select
    End Sub

    Private Sub Llamar(ByVal metodo As String, ByVal llamada As Func(Of Object))
        Try
            Console.WriteLine(metodo & ": " & llamada())
        Catch ex As Exception
            Console.WriteLine(metodo & ": " & ex.Message)
        End Try
    End Sub
End Module
