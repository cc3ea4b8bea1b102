Imports System.Net
Imports System.Threading
Imports ControlsTPV.DocEleFacele_CAFService
Imports Xunit

''' <summary>The CAF client against the stand-in service on a free loopback port.</summary>
Public Class CafTests
    Implements IDisposable

    Private ReadOnly _url As String
    Private ReadOnly _servicio As CafService.CafService

    Public Sub New()
        ' Port 0 makes the system pick a free loopback port. The listener is stopped at once so
        ' that the CAF service can take that same port through HttpListener.
        Dim libre As New Sockets.TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        ' The prefix keeps its trailing slash because HttpListener takes only prefixes that end in
        ' "/". The host is localhost because the CafService constructor refuses any prefix that is
        ' not loopback.
        _url = "http://localhost:" & CType(libre.LocalEndpoint, IPEndPoint).Port & "/caf/"
        libre.Stop()
        _servicio = New CafService.CafService(_url)
    End Sub

    ''' <summary>
    ''' xUnit builds a new CafTests for each test and disposes it afterwards, so each test gets its
    ''' own port and its own CAF service with no CAFs held yet.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _servicio.Stop()
    End Sub

    Private Function Cliente() As CAF
        Return New CAF With {.Url = _url}
    End Function

    <Fact>
    Public Sub DownloadThenConsultaLocalAndGlobal()
        Dim caf As CAF = Cliente()
        Dim descripcion As String = Nothing
        ' The first CAF of a type covers folios 1 to 100. The two calls after it add folios 101 to
        ' 200 for type 33 and folios 1 to 100 for type 39.
        Assert.Equal(0, caf.Download("76086428-5", 33, descripcion))
        Assert.Contains("1 a 100", descripcion)
        caf.Download("76086428-5", 33, descripcion)
        caf.Download("76086428-5", 39, descripcion)

        Dim contribuyente As String = "76086428-5"
        Dim reporte() As reporteType = Nothing
        ' The tipoDTE of 33 with True limits the LOCAL report to type 33. That report shows only
        ' the latest CAF, 101 to 200, so 100 folios are available and both folio fields are marked
        ' as present.
        Assert.Equal(0, caf.Consulta(contribuyente, 33, True, ConsultaTipoConsulta.LOCAL, descripcion, reporte))
        Assert.Equal("76086428-5", contribuyente)
        Dim fila As reporteType = Assert.Single(reporte)
        Assert.Equal({33L, 100L, 101L, 200L}, {fila.tipoDTE, fila.foliosDisponibles, fila.folioInicio, fila.folioTermino})
        Assert.True(fila.folioInicioSpecified And fila.folioTerminoSpecified)

        ' The tipoDTE of 0 with False reports every type, in ascending order. GLOBAL adds up all
        ' CAFs of a type (type 33: 100 + 100 = 200) and sends no folio range.
        Assert.Equal(0, caf.Consulta(contribuyente, 0, False, ConsultaTipoConsulta.GLOBAL, descripcion, reporte))
        Assert.Equal({33, 39}, reporte.Select(Function(r) r.tipoDTE))
        Assert.Equal({200L, 100L}, reporte.Select(Function(r) r.foliosDisponibles))
        Assert.DoesNotContain(reporte, Function(r) r.folioInicioSpecified Or r.folioTerminoSpecified)
    End Sub

    <Fact>
    Public Sub RefusedInputsGiveAnEstadoAndWhy()
        Dim caf As CAF = Cliente()
        Dim descripcion As String = Nothing
        ' A RUT of only a space counts as missing. A tipoDTE of 0 is refused as not valid.
        Assert.NotEqual(0, caf.Download(" ", 33, descripcion))
        Assert.Contains("RUT", descripcion)
        Assert.NotEqual(0, caf.Download("76086428-5", 0, descripcion))
        Dim contribuyente As String = "76086428-5"
        Dim reporte() As reporteType = Nothing
        ' The service in this test has handed out no CAF, so Consulta fails. reporte comes back as
        ' an empty array, not Nothing.
        Assert.NotEqual(0, caf.Consulta(contribuyente, 0, False, ConsultaTipoConsulta.LOCAL, descripcion, reporte))
        Assert.Contains("no tiene CAF", descripcion)
        Assert.Empty(reporte)
    End Sub

    <Fact>
    Public Sub AsyncCallsRaiseTheirCompletedEvents()
        Dim caf As CAF = Cliente()
        Dim descarga As DownloadCompletedEventArgs = Nothing
        Dim consulta As ConsultaCompletedEventArgs = Nothing
        ' Both handlers signal the same AutoResetEvent. Each WaitOne resets it, so the second wait
        ' blocks until the Consulta event arrives.
        Dim hecho As New AutoResetEvent(False)
        AddHandler caf.DownloadCompleted, Sub(s, e)
                                              descarga = e
                                              hecho.Set()
                                          End Sub
        AddHandler caf.ConsultaCompleted, Sub(s, e)
                                              consulta = e
                                              hecho.Set()
                                          End Sub
        caf.DownloadAsync("11111111-1", 52)
        ' The 10-second limit makes a completion event that never comes fail the test instead of
        ' hanging it.
        Assert.True(hecho.WaitOne(10000))
        Assert.Equal(0, descarga.Result)
        Assert.Contains("folios 1 a 100", descarga.descripcion)

        caf.ConsultaAsync("11111111-1", 0, False, ConsultaTipoConsulta.LOCAL)
        Assert.True(hecho.WaitOne(10000))
        Assert.Equal(0, consulta.Result)
        Assert.Equal("11111111-1", consulta.contribuyente)
        Assert.Equal(52, Assert.Single(consulta.reporte).tipoDTE)
    End Sub

    <Fact>
    Public Sub CancelAsyncReportsCancelled()
        Dim caf As CAF = Cliente()
        Dim consulta As ConsultaCompletedEventArgs = Nothing
        Dim hecho As New AutoResetEvent(False)
        AddHandler caf.ConsultaCompleted, Sub(s, e)
                                              consulta = e
                                              hecho.Set()
                                          End Sub
        ' This object is the userState that ties CancelAsync to this call. The completion event
        ' must still fire, with Cancelled set and the same object as UserState.
        Dim estado As New Object
        caf.ConsultaAsync("11111111-1", 0, False, ConsultaTipoConsulta.LOCAL, estado)
        caf.CancelAsync(estado)
        Assert.True(hecho.WaitOne(10000))
        Assert.True(consulta.Cancelled)
        Assert.Same(estado, consulta.UserState)
    End Sub

    <Fact>
    Public Sub DefaultCredentialsStayOnlyWhileTheEndpointIsLocal()
        Dim caf As New CAF()
        Assert.StartsWith("http://localhost:", caf.Url)
        Assert.True(caf.UseDefaultCredentials)
        ' UseDefaultCredentials stays true while the Url is a localhost one and turns false for a
        ' remote host.
        caf.Url = "http://localhost:9999/caf/"
        Assert.True(caf.UseDefaultCredentials)
        caf.Url = "http://caf.example.com/caf/"
        Assert.False(caf.UseDefaultCredentials)

        Dim fijado As New CAF()
        ' Once UseDefaultCredentials has been set by hand, a later Url change leaves it as it is.
        fijado.UseDefaultCredentials = True
        fijado.Url = "http://caf.example.com/caf/"
        Assert.True(fijado.UseDefaultCredentials)
    End Sub
End Class
