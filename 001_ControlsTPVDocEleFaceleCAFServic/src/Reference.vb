' Wraps a SOAP service with two operations, Consulta and Download, in a SoapHttpClientProtocol
' client class. Each operation is offered as a blocking call and as an event-based asynchronous
' call. Blocking calls pass the input values to Invoke and unpack the returned object array into
' ByRef outputs and an integer estado return value. Asynchronous calls go through InvokeAsync; its
' completion callback wraps the raw array in ConsultaCompletedEventArgs or
' DownloadCompletedEventArgs and raises the matching event. The Url and UseDefaultCredentials
' properties share a flag, so that moving off a localhost endpoint clears only the credentials the
' constructor turned on itself.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="CAFSOAP", [Namespace]:="http://facele.cl/docele/off_line/servicios/caf")>  _
Public Class CAF
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Created on the first ConsultaAsync call and reused for every later one. InvokeAsync calls it
    ''' with an InvokeCompletedEventArgs once the request finishes.
    ''' </summary>
    Private ConsultaOperationCompleted As System.Threading.SendOrPostCallback
    
    Private DownloadOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' False only while the constructor switched default credentials on for a localhost URL. The
    ''' Url setter may then switch them off again. Any assignment through UseDefaultCredentials sets
    ''' this to True, so the caller's choice survives later Url changes.
    ''' </summary>
    Private useDefaultCredentialsSetExplicitly As Boolean
    
    Public Sub New()
        MyBase.New
        ' Assigning Me.Url goes through the shadowing setter below rather than straight to the
        ' base property.
        Me.Url = My.MySettings.Default.ControlsTPV_DocEleFacele_CAFService_CAF
        If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
            Me.UseDefaultCredentials = true
            Me.useDefaultCredentialsSetExplicitly = false
        Else
            Me.useDefaultCredentialsSetExplicitly = true
        End If
    End Sub
    
    Public Shadows Property Url() As String
        Get
            Return MyBase.Url
        End Get
        Set
            ' All three conditions must hold: the current URL is local, the credentials were
            ' turned on implicitly, and the new URL is not local. Moving from localhost:8080 to a
            ' remote host clears the credentials; a caller-set value is kept.
            If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                        AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                        AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                ' Writes the base property directly so useDefaultCredentialsSetExplicitly stays
                ' False.
                MyBase.UseDefaultCredentials = false
            End If
            MyBase.Url = value
        End Set
    End Property
    
    Public Shadows Property UseDefaultCredentials() As Boolean
        Get
            Return MyBase.UseDefaultCredentials
        End Get
        Set
            MyBase.UseDefaultCredentials = value
            Me.useDefaultCredentialsSetExplicitly = true
        End Set
    End Property
    
    Public Event ConsultaCompleted As ConsultaCompletedEventHandler
    
    Public Event DownloadCompleted As DownloadCompletedEventHandler
    
    ''' <summary>
    ''' Sends a wrapped literal request and returns the estado element. Invoke returns the return
    ''' value first, then the ByRef outputs in parameter order: index 1 is contribuyente, 2 is
    ''' descripcion and 3 is the reporte array. tipoDTESpecified is XmlIgnore'd and, by the
    ''' XmlSerializer Specified convention, decides whether tipoDTE is written.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://facele.cl/docele/off_line/servicios/caf/Consulta", RequestNamespace:="http://facele.cl/docele/off_line/servicios/caf", ResponseNamespace:="http://facele.cl/docele/off_line/servicios/caf", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function Consulta(<System.Xml.Serialization.XmlElementAttribute([Form]:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByRef contribuyente As String, <System.Xml.Serialization.XmlElementAttribute([Form]:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal tipoDTE As Integer, <System.Xml.Serialization.XmlElementAttribute([Form]:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlIgnoreAttribute()> ByVal tipoDTESpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute([Form]:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal tipoConsulta As ConsultaTipoConsulta, <System.Xml.Serialization.XmlElementAttribute([Form]:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByRef descripcion As String, <System.Xml.Serialization.XmlElementAttribute("reporte", [Form]:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByRef reporte() As reporteType) As <System.Xml.Serialization.XmlElementAttribute("estado", [Form]:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Integer
        ' Only the four input values go into the request. descripcion and reporte are ByRef purely
        ' to carry results back.
        Dim results() As Object = Me.Invoke("Consulta", New Object() {contribuyente, tipoDTE, tipoDTESpecified, tipoConsulta})
        contribuyente = CType(results(1),String)
        descripcion = CType(results(2),String)
        reporte = CType(results(3),reporteType())
        Return CType(results(0),Integer)
    End Function
    
    Public Overloads Sub ConsultaAsync(ByVal contribuyente As String, ByVal tipoDTE As Integer, ByVal tipoDTESpecified As Boolean, ByVal tipoConsulta As ConsultaTipoConsulta)
        Me.ConsultaAsync(contribuyente, tipoDTE, tipoDTESpecified, tipoConsulta, Nothing)
    End Sub
    
    ''' <summary>
    ''' userState identifies this call to CancelAsync and is handed back in the event args. Without
    ''' it, only one call can be pending at a time.
    ''' </summary>
    Public Overloads Sub ConsultaAsync(ByVal contribuyente As String, ByVal tipoDTE As Integer, ByVal tipoDTESpecified As Boolean, ByVal tipoConsulta As ConsultaTipoConsulta, ByVal userState As Object)
        If (Me.ConsultaOperationCompleted Is Nothing) Then
            Me.ConsultaOperationCompleted = AddressOf Me.OnConsultaOperationCompleted
        End If
        Me.InvokeAsync("Consulta", New Object() {contribuyente, tipoDTE, tipoDTESpecified, tipoConsulta}, Me.ConsultaOperationCompleted, userState)
    End Sub
    
    Private Sub OnConsultaOperationCompleted(ByVal arg As Object)
        ' When no handler is attached, the completed results are dropped and nothing is raised.
        If (Not (Me.ConsultaCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The raw results array is passed on as-is; the event args unpack it only when a
            ' property is read.
            RaiseEvent ConsultaCompleted(Me, New ConsultaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Same pattern as Consulta with two inputs. results(0) is the estado return value and
    ''' results(1) the descripcion output.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://facele.cl/docele/off_line/servicios/caf/Download", RequestNamespace:="http://facele.cl/docele/off_line/servicios/caf", ResponseNamespace:="http://facele.cl/docele/off_line/servicios/caf", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function Download(<System.Xml.Serialization.XmlElementAttribute([Form]:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal rutContribuyente As String, <System.Xml.Serialization.XmlElementAttribute([Form]:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal tipoDTE As Integer, <System.Xml.Serialization.XmlElementAttribute([Form]:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByRef descripcion As String) As <System.Xml.Serialization.XmlElementAttribute("estado", [Form]:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Integer
        Dim results() As Object = Me.Invoke("Download", New Object() {rutContribuyente, tipoDTE})
        descripcion = CType(results(1),String)
        Return CType(results(0),Integer)
    End Function
    
    Public Overloads Sub DownloadAsync(ByVal rutContribuyente As String, ByVal tipoDTE As Integer)
        Me.DownloadAsync(rutContribuyente, tipoDTE, Nothing)
    End Sub
    
    Public Overloads Sub DownloadAsync(ByVal rutContribuyente As String, ByVal tipoDTE As Integer, ByVal userState As Object)
        If (Me.DownloadOperationCompleted Is Nothing) Then
            Me.DownloadOperationCompleted = AddressOf Me.OnDownloadOperationCompleted
        End If
        Me.InvokeAsync("Download", New Object() {rutContribuyente, tipoDTE}, Me.DownloadOperationCompleted, userState)
    End Sub
    
    Private Sub OnDownloadOperationCompleted(ByVal arg As Object)
        If (Not (Me.DownloadCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent DownloadCompleted(Me, New DownloadCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Cancels the pending asynchronous call whose userState matches the given object.
    ''' </summary>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        MyBase.CancelAsync(userState)
    End Sub
    
    Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
        If ((url Is Nothing)  _
                    OrElse (url Is String.Empty)) Then
            Return false
        End If
        Dim wsUri As System.Uri = New System.Uri(url)
        If ((wsUri.Port >= 1024)  _
                    AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
            Return true
        End If
        Return false
    End Function
End Class

''' <summary>
''' One row of the report returned by Consulta. folioInicioSpecified and folioTerminoSpecified
''' follow the XmlSerializer Specified convention. When reading, they tell whether the element was
''' present, since a Long of 0 cannot be told apart from a missing value. When writing, the element
''' is emitted only if its flag is True.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://facele.cl/docele/off_line/servicios/caf")>  _
Public Class reporteType
    
    Private tipoDTEField As Integer
    
    Private foliosDisponiblesField As Long
    
    Private folioInicioField As Long
    
    ''' <summary>
    ''' Backs folioInicioSpecified and must be set to True by any code that builds a row and wants
    ''' folioInicio serialized.
    ''' </summary>
    Private folioInicioFieldSpecified As Boolean
    
    Private folioTerminoField As Long
    
    ''' <summary>
    ''' Backs folioTerminoSpecified, working the same way for folioTermino.
    ''' </summary>
    Private folioTerminoFieldSpecified As Boolean
    
    <System.Xml.Serialization.XmlElementAttribute([Form]:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property tipoDTE() As Integer
        Get
            Return Me.tipoDTEField
        End Get
        Set
            Me.tipoDTEField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute([Form]:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property foliosDisponibles() As Long
        Get
            Return Me.foliosDisponiblesField
        End Get
        Set
            Me.foliosDisponiblesField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute([Form]:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property folioInicio() As Long
        Get
            Return Me.folioInicioField
        End Get
        Set
            Me.folioInicioField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property folioInicioSpecified() As Boolean
        Get
            Return Me.folioInicioFieldSpecified
        End Get
        Set
            Me.folioInicioFieldSpecified = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlElementAttribute([Form]:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
    Public Property folioTermino() As Long
        Get
            Return Me.folioTerminoField
        End Get
        Set
            Me.folioTerminoField = value
        End Set
    End Property
    
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property folioTerminoSpecified() As Boolean
        Get
            Return Me.folioTerminoFieldSpecified
        End Get
        Set
            Me.folioTerminoFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' Holds the raw InvokeAsync results in the same order as the blocking Consulta: estado,
''' contribuyente, descripcion, reporte. Each getter calls RaiseExceptionIfNecessary first. After a
''' failed or cancelled call, reading any property therefore throws instead of indexing into the
''' results.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class ConsultaCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        ' The array is stored, not copied or checked; casting happens on each property read.
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As Integer
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),Integer)
        End Get
    End Property
    
    Public ReadOnly Property contribuyente() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(1),String)
        End Get
    End Property
    
    Public ReadOnly Property descripcion() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(2),String)
        End Get
    End Property
    
    Public ReadOnly Property reporte() As reporteType()
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(3),reporteType())
        End Get
    End Property
End Class

''' <summary>
''' Same pattern for Download: index 0 is estado and index 1 is descripcion. Both getters throw when
''' the call failed or was cancelled.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class DownloadCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As Integer
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),Integer)
        End Get
    End Property
    
    Public ReadOnly Property descripcion() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(1),String)
        End Get
    End Property
End Class

''' <summary>
''' Handler signature for CAF.ConsultaCompleted. sender is the CAF instance that issued the call.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
Public Delegate Sub ConsultaCompletedEventHandler(ByVal sender As Object, ByVal e As ConsultaCompletedEventArgs)

''' <summary>
''' Query scope sent as tipoConsulta. XmlSerializer writes enum members by name, so the wire values
''' are LOCAL and GLOBAL, not 0 and 1. GLOBAL is bracketed because it is a Visual Basic keyword.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://facele.cl/docele/off_line/servicios/caf")>  _
Public Enum ConsultaTipoConsulta
    
    LOCAL = 0
    
    [GLOBAL] = 1
End Enum

''' <summary>
''' Handler signature for CAF.DownloadCompleted. sender is the CAF instance that issued the call.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
Public Delegate Sub DownloadCompletedEventHandler(ByVal sender As Object, ByVal e As DownloadCompletedEventArgs)
