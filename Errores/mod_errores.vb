''' <summary>
''' The program's error log. SaveError appends one line to errores.err in the current directory,
''' the way the library writes its .err files: the date, proyecto.clase.metodo, the line number
''' from Err.Erl, the exception's message when there is one, and detalle. It never throws.
''' </summary>
Public Module mod_errores
    Public Sub SaveError(ByVal proyecto As String, ByVal clase As String, ByVal metodo As String, Optional ByVal tipo As String = "", Optional ByVal retorno As String = "", Optional ByVal linea As Integer = 0, Optional ByVal ex As Exception = Nothing, Optional ByVal detalle As String = "")
        Try
            Dim mensaje As String = ""
            If ex IsNot Nothing Then mensaje = ex.Message
            Dim directorio As String = System.Environment.CurrentDirectory & "\errores.err"
            Dim escritor As IO.TextWriter = New IO.StreamWriter(directorio, True)
            escritor.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & "|" & proyecto & "." & clase & "." & metodo & "|" & linea & "|" & mensaje & "|" & detalle)
            escritor.Flush()
            escritor.Close()
            escritor = Nothing
        Catch
        End Try
    End Sub
End Module
