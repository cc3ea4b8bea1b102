Imports System.Data.Odbc
Imports System.IO
Imports System.Threading
Imports ControlsSAP.Controls
Imports CrystalDecisions.Shared
Imports Xunit

''' <summary>frmParameters as a report viewer creates it, on a SQLite file through ODBC, under Xvfb.</summary>
Public Class ParametersTests
    Implements IDisposable

    ''' <summary>
    ''' GetTempFileName creates an empty file, which the SQLite driver opens as a new, empty
    ''' database.
    ''' </summary>
    Private ReadOnly _fitxer As String = Path.GetTempFileName()
    Private ReadOnly _connexio As New OdbcConnection("Driver=SQLite3;Database=" & _fitxer)
    Private _frm As frmParameters

    Public Sub New()
        _connexio.Open()
        ' Beta is inserted ahead of Alfa, so that only ORDER BY nombre can put Alfa (C1) first in
        ' the list.
        For Each sql As String In {"CREATE TABLE clientes (codigo TEXT, nombre TEXT)", "INSERT INTO clientes VALUES ('C2', 'Beta'), ('C1', 'Alfa')"}
            Using cmd As New OdbcCommand(sql, _connexio)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The form is disposed before the connection it was given.
        If _frm IsNot Nothing Then _frm.Dispose()
        _connexio.Dispose()
        File.Delete(_fitxer)
    End Sub

    ''' <summary>A parameter; defecto holds its default values as value, description pairs.</summary>
    Private Shared Function Campo(nombre As String, tipo As ParameterValueKind, Optional clase As DiscreteOrRangeKind = DiscreteOrRangeKind.DiscreteValue, Optional defecto() As String = Nothing) As ParameterField
        Dim p As New ParameterField With {.ParameterFieldName = nombre, .ParameterValueKind = tipo, .DiscreteOrRangeKind = clase}
        ' defecto is read two items at a time, a value and then its description. If(defecto, {})
        ' makes a missing array run no loop, so an array with an odd count would index past its
        ' end.
        For i As Integer = 0 To If(defecto, {}).Length - 1 Step 2
            p.DefaultValues.Add(New ParameterDiscreteValue With {.Value = defecto(i), .Description = defecto(i + 1)})
        Next
        Return p
    End Function

    Private Function Abrir(campos() As ParameterField, ParamArray args() As String) As frmParameters
        Dim p As New ParameterFields
        For Each c As ParameterField In campos
            p.Add(c)
        Next
        ' Keeping the form in _frm lets Dispose close it even when an assertion fails.
        _frm = New frmParameters(p, _connexio, args)
        _frm.Show()
        ' One DoEvents pass lets the shown form handle its pending messages before the test reads
        ' its controls.
        Application.DoEvents()
        Return _frm
    End Function

    ''' <summary>The rows' controls, row by row and left to right, as "Type:Text".</summary>
    Private Shared Function Filas(frm As Form) As String()
        ' Sorting by Top and then by Left gives a range row as label, start box, end label and end
        ' box. btnOk is left out because it belongs to no row.
        Return frm.Controls.Cast(Of Control).Where(Function(c) c.Name <> "btnOk").OrderBy(Function(c) c.Top).ThenBy(Function(c) c.Left) _
            .Select(Function(c) c.GetType().Name & ":" & c.Text).ToArray()
    End Function

    Private Shared Function Valor(p As ParameterField) As Object
        ' Assert.Single fails unless the parameter holds exactly one value.
        Return CType(Assert.Single(p.CurrentValues), ParameterDiscreteValue).Value
    End Function

    ''' <summary>Clicks Ok; True when that showed a message box, which is then closed.</summary>
    Private Shared Function PulsarOk(frm As Form) As Boolean
        Dim aviso As Boolean = False
        ' PerformClick runs the Ok handler synchronously. If that handler opens a modal message
        ' box, the box's message loop fires this tick, which closes the first open form other than
        ' frm. If no box appears, no messages are pumped, and the timer is disposed before it can
        ' tick.
        Using rellotge As New Windows.Forms.Timer With {.Interval = 50}
            AddHandler rellotge.Tick, Sub()
                                          rellotge.Stop()
                                          aviso = True
                                          Application.OpenForms.Cast(Of Form).First(Function(f) f IsNot frm).Close()
                                      End Sub
            rellotge.Start()
            CType(frm.Controls("btnOk"), Button).PerformClick()
        End Using
        Return aviso
    End Function

    ''' <summary>A real double click on the control through the X server, with the keys held down.</summary>
    Private Shared Sub DobleClic(c As Control, teclas As String)
        ' The point is 2 pixels inside the control, turned into screen coordinates, which is what
        ' xdotool moves to.
        Dim punt As Drawing.Point = c.PointToScreen(New Drawing.Point(2, 2))
        Xdotool("mousemove " & punt.X & " " & punt.Y)
        c.FindForm().Activate()
        ' The keys are pressed before the two clicks and released after them, so both clicks
        ' arrive with the modifiers held.
        If teclas <> "" Then Xdotool("keydown " & teclas)
        Xdotool("click --repeat 2 --delay 50 1")
        If teclas <> "" Then Xdotool("keyup " & teclas)
    End Sub

    Private Shared Sub Xdotool(args As String)
        ' xdotool is an external program and needs a running X display. Twenty DoEvents passes, 10
        ' ms apart, give the form about 200 ms to receive the events.
        Process.Start("xdotool", args).WaitForExit()
        For i As Integer = 1 To 20
            Application.DoEvents()
            Thread.Sleep(10)
        Next
    End Sub

    <Fact>
    Public Sub CommandLineValuesGetNoRow()
        Dim codigo As ParameterField = Campo("Codigo", ParameterValueKind.NumberParameter)
        Dim importe As ParameterField = Campo("Importe", ParameterValueKind.NumberParameter, DiscreteOrRangeKind.RangeValue)
        Dim tasa As ParameterField = Campo("Tasa", ParameterValueKind.CurrencyParameter)
        Dim serie As ParameterField = Campo("Serie", ParameterValueKind.StringParameter)
        Dim empresa As ParameterField = Campo("Empresa", ParameterValueKind.StringParameter)
        empresa.ReportName = "Cabecera"
        Dim frm As frmParameters = Abrir({codigo, importe, tasa, Campo("Nombre", ParameterValueKind.StringParameter), serie, empresa},
                                         "Importe", "10", "20", "Codigo", "7", "Tasa", "3", "Serie", "B", "Empresa", "X")
        ' Equal(Of Object) compares types as well as values: the Number parameter is expected as
        ' Integer 7, the Currency one as Double 3.0, and the range as Integers 10 and 20.
        Assert.Equal(Of Object)(7, Valor(codigo))
        Dim rango As ParameterRangeValue = CType(Assert.Single(importe.CurrentValues), ParameterRangeValue)
        Assert.Equal(Of Object)({10, 20}, {rango.StartValue, rango.EndValue})
        Assert.Equal(Of Object)(3.0R, Valor(tasa))
        Assert.Equal(Of Object)("B", Valor(serie))
        ' Empresa has a ReportName, so its "X" is not stored. Only Nombre, absent from the command
        ' line, gets a row, hence NecessaryParameters is 1.
        Assert.Empty(empresa.CurrentValues)
        Assert.Equal(1, frm.NecessaryParameters)
        Assert.Equal({"SAPLabel:Nombre", "SAPTextBox:"}, Filas(frm))
    End Sub

    <Fact>
    Public Sub EachParameterGetsItsRowOfControls()
        Dim frm As frmParameters = Abrir({Campo("Nombre", ParameterValueKind.StringParameter), Campo("Detallado", ParameterValueKind.BooleanParameter),
                                          Campo("Serie", ParameterValueKind.StringParameter, defecto:={"A", "Serie A"}),
                                          Campo("Importe", ParameterValueKind.NumberParameter, DiscreteOrRangeKind.RangeValue), Campo("Fecha", ParameterValueKind.DateParameter)})
        ' With no PromptText, a label shows the field name. A range label adds "De", and its end
        ' label reads "A". The list shows its first description, and the date box starts at
        ' today's date.
        Assert.Equal({"SAPLabel:Nombre", "SAPTextBox:", "SAPLabel:Detallado", "SAPCheckBox:", "SAPLabel:Serie", "SAPListBox:Serie A",
                      "SAPLabel:ImporteDe", "SAPTextBox:", "SAPLabel:A", "SAPTextBox:", "SAPLabel:Fecha", "SAPTextBox:" & CStr(Today)}, Filas(frm))
        ' Rows start at Top 30 and are 16 px apart, so Importe, the fifth row, sits at 30 + 16 * 4
        ' = 94.
        Dim importe() As Control = frm.Controls.Cast(Of Control).Where(Function(c) c.Top = 30 + 16 * 4).OrderBy(Function(c) c.Left).ToArray()
        Assert.Equal({16, 136, 252, 272}, importe.Select(Function(c) c.Left))
        ' The height is 5 rows * 16 + 16 + 50 + 20 = 166 pixels. The width is fixed at 442.
        Assert.Equal(New Drawing.Size(442, 5 * 16 + 16 + 50 + 20), frm.Size)
        Assert.Equal(5, frm.NecessaryParameters)

        ' Fecha's box is the last control in Controls, being the last one added.
        Dim fecha As Control = frm.Controls.Cast(Of Control).Last()
        fecha.Text = "no es fecha"
        ' A date SAPTextBox cancels its Validating event while its text is not a date, so
        ' ValidateChildren returns False.
        Assert.False(frm.ValidateChildren())
        fecha.Text = CStr(Today)
        Assert.True(frm.ValidateChildren())
    End Sub

    <Fact>
    Public Sub ListsComeFromDefaultValuesOrFromSql()
        ' A value with an empty description, such as "B", is listed with its value as the
        ' description.
        Dim frm As frmParameters = Abrir({Campo("Serie", ParameterValueKind.StringParameter, defecto:={"A", "Serie A", "B", ""}),
                                          Campo("Cliente", ParameterValueKind.StringParameter, defecto:={"-SQL", "SELECT codigo, nombre FROM clientes ORDER BY nombre", "-VM", "codigo", "-DM", "nombre"})})
        Dim listas() As SAPListBox = frm.Controls.OfType(Of SAPListBox).OrderBy(Function(c) c.Top).ToArray()
        Assert.Equal({"A|Serie A", "B|B"}, CType(listas(0).DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(r) r(0) & "|" & r(1)))
        Assert.Equal("A", listas(0).SelectedValue)
        Assert.Equal(2, CType(listas(1).DataSource, DataTable).Rows.Count)
        ' ORDER BY nombre puts Alfa first, and the list starts with it selected: codigo C1 as its
        ' value and nombre Alfa as its text.
        Assert.Equal({"C1", "Alfa"}, {listas(1).SelectedValue, listas(1).Text})

        ' Assert.Throws(Of Exception) passes only if the thrown exception is exactly
        ' System.Exception, not a subclass.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() Abrir({Campo("Cliente", ParameterValueKind.StringParameter, defecto:={"-SQL", "SELECT codigo FROM clientes", "-VM", "codigo", "-DM", "nombre"})}))
        Assert.StartsWith("La columna nombre no existe", ex.Message)
        ex = Assert.Throws(Of Exception)(Sub() Abrir({Campo("Cliente", ParameterValueKind.StringParameter, defecto:={"-SQL", "SELECT * FROM proveedores"})}))
        Assert.StartsWith("Error en la consulta SELECT * FROM proveedores", ex.Message)
    End Sub

    <Fact>
    Public Sub OkStoresTheValuesOnceTheRequiredOnesAreGiven()
        Dim importe As ParameterField = Campo("Importe", ParameterValueKind.NumberParameter, DiscreteOrRangeKind.RangeValue)
        ' Importe is optional and the Detallado check box always holds a value, so only Nombre is
        ' required.
        importe.IsOptionalPrompt = True
        Dim detallado As ParameterField = Campo("Detallado", ParameterValueKind.BooleanParameter)
        Dim nombre As ParameterField = Campo("Nombre", ParameterValueKind.StringParameter)
        Dim frm As frmParameters = Abrir({importe, detallado, nombre})
        ' The boxes in order are Importe's start, Importe's end and Nombre. The check box is not a
        ' SAPTextBox.
        Dim cajas() As SAPTextBox = frm.Controls.OfType(Of SAPTextBox).OrderBy(Function(c) c.Top).ThenBy(Function(c) c.Left).ToArray()
        cajas(0).Text = "10"
        ' With Nombre empty, Ok shows a message, leaves the form open with IsCancel still set, and
        ' stores nothing.
        Assert.True(PulsarOk(frm))
        Assert.True(frm.IsCancel And frm.Visible)
        Assert.Empty(nombre.CurrentValues)

        cajas(2).Text = "Ana"
        Assert.False(PulsarOk(frm))
        Assert.False(frm.IsCancel Or frm.Visible)
        Assert.Equal(Of Object)("Ana", Valor(nombre))
        Assert.Equal(Of Object)(False, Valor(detallado))
        Dim rango As ParameterRangeValue = CType(Assert.Single(importe.CurrentValues), ParameterRangeValue)
        ' The start is stored as the box's text "10". The empty end box becomes Integer.MaxValue.
        Assert.Equal(Of Object)({"10", Integer.MaxValue}, {rango.StartValue, rango.EndValue})
    End Sub

    <Fact>
    Public Sub ShiftCtrlDoubleClickShowsTheParameterName()
        Dim importe As ParameterField = Campo("ImpTotal", ParameterValueKind.NumberParameter)
        importe.PromptText = "Importe total"
        Dim rotulo As SAPLabel = Abrir({importe}).Controls.OfType(Of SAPLabel).Single()
        ' A plain double click leaves the PromptText in place. Only shift+ctrl swaps it for the
        ' ParameterFieldName.
        DobleClic(rotulo, "")
        Assert.Equal("Importe total", rotulo.Text)
        DobleClic(rotulo, "shift+ctrl")
        Assert.Equal("ImpTotal", rotulo.Text)
    End Sub

    <Fact>
    Public Sub TextsComeFromTheLanguageTableAndProgressGoesToTheLog()
        Dim tabla As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "idioma.txt")
        ' idioma.txt is read from the program's own folder. Entry 2755 replaces the form title and
        ' entry 1108 the end label of a range. The file is deleted in Finally so that other tests
        ' see the default texts.
        File.WriteAllLines(tabla, {"2755=Parameters needed", "1108=to"})
        Try
            Dim frm As frmParameters = Abrir({Campo("Importe", ParameterValueKind.NumberParameter, DiscreteOrRangeKind.RangeValue)})
            Assert.Equal("Parameters needed", frm.Text)
            Assert.Equal({"SAPLabel:ImporteDe", "SAPTextBox:", "SAPLabel:to", "SAPTextBox:"}, Filas(frm))
        Finally
            File.Delete(tabla)
        End Try
        ' log appends to CrystalReportsViewer.log in the program's folder. The dialog is expected
        ' to note its work on parameter 0 there.
        Assert.Contains("Tratando parametro 0", File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CrystalReportsViewer.log")))
    End Sub
End Class
