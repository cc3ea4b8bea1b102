' Example: asks the CAF service for a CAF of a document type, then prints the LOCAL report.
Imports ControlsTPV.DocEleFacele_CAFService

Module Program
    Function Main(args() As String) As Integer
        If args.Length <> 2 Then
            Console.WriteLine("Usage: mono CafExample.exe RUT tipoDTE")
            Return 2
        End If
        Dim servicio As New CAF()
        Dim descripcion As String = Nothing
        ' Download returns an estado, 0 on success as CafTests checks, and writes its explanation
        ' into descripcion.
        Dim estado As Integer = servicio.Download(args(0), CInt(args(1)), descripcion)
        Console.WriteLine("Download: estado {0}, {1}", estado, descripcion)
        Dim contribuyente As String = args(0)
        Dim reporte() As reporteType = Nothing
        estado = servicio.Consulta(contribuyente, 0, False, ConsultaTipoConsulta.LOCAL, descripcion, reporte)
        Console.WriteLine("Consulta: estado {0}, contribuyente {1}, {2}", estado, contribuyente, descripcion)
        ' If reporte is still Nothing after the call, an empty array stands in for it, so the loop
        ' prints no rows instead of failing.
        For Each fila As reporteType In If(reporte, New reporteType() {})
            Console.WriteLine("  tipoDTE {0}: {1} folios disponibles, folios {2} a {3}", fila.tipoDTE, fila.foliosDisponibles, fila.folioInicio, fila.folioTermino)
        Next
        Return 0
    End Function
End Module
