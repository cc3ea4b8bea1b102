' Stand-in for the facele CAF web service, which cannot be had here. A small working SOAP 1.1
' server (document/literal, wrapped) on System.Net.HttpListener, loopback only. The CAFs it
' hands out are held in memory while it runs.
Imports System.Net
Imports System.Xml.Linq

Public Class CafService
    Private Const Ns As String = "http://facele.cl/docele/off_line/servicios/caf"
    Private Const FoliosPorCaf As Long = 100
    Private Shared ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly _listener As New HttpListener
    ' contribuyente -> tipoDTE -> its CAFs in the order given, each {folioInicio, folioTermino}
    Private ReadOnly _cafs As New Dictionary(Of String, SortedDictionary(Of Integer, List(Of Long())))

    Public Shared Sub Main(args() As String)
        Dim prefix As String = If(args.Length > 0, args(0), New ControlsTPV.DocEleFacele_CAFService.CAF().Url)
        Dim servicio As New CafService(prefix)
        Console.WriteLine("CAF stand-in listening on " & prefix)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub New(prefix As String)
        If Not New Uri(prefix).IsLoopback Then Throw New ArgumentException("Only a localhost prefix is served: " & prefix)
        _listener.Prefixes.Add(prefix)
        _listener.Start()
        Dim servidor As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        servidor.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = _listener.GetContext()
            Catch
                Return
            End Try
            Dim respuesta As XElement
            Dim estado As Integer = 200
            Try
                respuesta = Answer(ctx.Request.Headers("SOAPAction"), XDocument.Load(ctx.Request.InputStream))
            Catch ex As Exception
                estado = 500
                respuesta = New XElement(Soap + "Fault", New XElement("faultcode", "soap:Client"), New XElement("faultstring", ex.Message))
            End Try
            Dim sobre As New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap.NamespaceName), New XElement(Soap + "Body", respuesta))
            Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(sobre.ToString(SaveOptions.DisableFormatting))
            Try
                ctx.Response.StatusCode = estado
                ctx.Response.ContentType = "text/xml; charset=utf-8"
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                ctx.Response.Close()
            Catch
                ' The caller went away, as a cancelled call does.
            End Try
        Loop
    End Sub

    Private Function Answer(accion As String, peticion As XDocument) As XElement
        Dim cuerpo As XElement = peticion.Root.Element(Soap + "Body").Elements().First()
        Dim operacion As String = cuerpo.Name.LocalName
        If cuerpo.Name.NamespaceName <> Ns OrElse If(accion, "").Trim(""""c) <> Ns & "/" & operacion Then
            Throw New InvalidOperationException("Operación desconocida: " & accion)
        End If
        Select Case operacion
            Case "Download"
                Return Download(CStr(cuerpo.Element("rutContribuyente")), CInt(cuerpo.Element("tipoDTE")))
            Case "Consulta"
                Dim tipo As XElement = cuerpo.Element("tipoDTE")
                Dim clase As String = CStr(cuerpo.Element("tipoConsulta"))
                If clase <> "LOCAL" AndAlso clase <> "GLOBAL" Then Throw New InvalidOperationException("tipoConsulta desconocido: " & clase)
                Return Consulta(If(CStr(cuerpo.Element("contribuyente")), ""), If(tipo Is Nothing, CType(Nothing, Integer?), CInt(tipo)), clase = "GLOBAL")
        End Select
        Throw New InvalidOperationException("Operación desconocida: " & operacion)
    End Function

    Private Function Download(rut As String, tipoDTE As Integer) As XElement
        If String.IsNullOrWhiteSpace(rut) Then Return Response("Download", 1, New XElement("descripcion", "Falta el RUT del contribuyente"))
        If tipoDTE <= 0 Then Return Response("Download", 2, New XElement("descripcion", "Tipo de DTE no válido: " & tipoDTE))
        If Not _cafs.ContainsKey(rut) Then _cafs(rut) = New SortedDictionary(Of Integer, List(Of Long()))
        If Not _cafs(rut).ContainsKey(tipoDTE) Then _cafs(rut)(tipoDTE) = New List(Of Long())
        Dim lista As List(Of Long()) = _cafs(rut)(tipoDTE)
        Dim inicio As Long = If(lista.Count = 0, 1, lista.Last()(1) + 1)
        Dim termino As Long = inicio + FoliosPorCaf - 1
        lista.Add({inicio, termino})
        Return Response("Download", 0, New XElement("descripcion", String.Format("CAF tipo {0} de {1}: folios {2} a {3}", tipoDTE, rut, inicio, termino)))
    End Function

    Private Function Consulta(rut As String, tipoDTE As Integer?, esGlobal As Boolean) As XElement
        Dim reportes As New List(Of XElement)
        If _cafs.ContainsKey(rut) Then
            For Each tipo In _cafs(rut).Where(Function(t) Not tipoDTE.HasValue OrElse t.Key = tipoDTE.Value)
                Dim ultimo() As Long = tipo.Value.Last()
                If esGlobal Then
                    reportes.Add(New XElement("reporte", New XElement("tipoDTE", tipo.Key), New XElement("foliosDisponibles", tipo.Value.Sum(Function(c) c(1) - c(0) + 1))))
                Else
                    reportes.Add(New XElement("reporte", New XElement("tipoDTE", tipo.Key), New XElement("foliosDisponibles", ultimo(1) - ultimo(0) + 1),
                                              New XElement("folioInicio", ultimo(0)), New XElement("folioTermino", ultimo(1))))
                End If
            Next
        End If
        If reportes.Count = 0 Then Return Response("Consulta", 3, New XElement("contribuyente", rut), New XElement("descripcion", "El contribuyente " & rut & " no tiene CAF"))
        Return Response("Consulta", 0, New XElement("contribuyente", rut), New XElement("descripcion", reportes.Count & " tipos de DTE con CAF"), reportes)
    End Function

    Private Shared Function Response(operacion As String, estado As Integer, ParamArray contenido() As Object) As XElement
        Return New XElement(XName.Get(operacion & "Response", Ns), New XElement("estado", estado), contenido)
    End Function
End Class
