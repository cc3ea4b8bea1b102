' Example: does the part of a report viewer that shows the parameters dialog. It builds the
' parameters a report would hand over, takes values from its command line, asks for the rest and
' prints what the dialog gives back.
' Usage: mono ParametersExample.exe FILE.db [name value [value]]...
Imports CrystalDecisions.Shared
Imports CrystalReportsViewer

Module Program
    <STAThread>
    Function Main(args() As String) As Integer
        If args.Length = 0 Then
            Console.WriteLine("Usage: mono ParametersExample.exe FILE.db [name value [value]]...")
            Return 2
        End If
        Dim campos As New ParameterFields
        ' These default values are not choices for the user. "-SQL" gives a query, "-VM" its value
        ' column and "-DM" its display column, and ListsComeFromDefaultValuesOrFromSql expects the
        ' list to be filled from that query.
        campos.Add(Campo("Cliente", ParameterValueKind.StringParameter, DiscreteOrRangeKind.DiscreteValue,
                         Valor("-SQL", "SELECT codigo, nombre FROM clientes ORDER BY nombre"), Valor("-VM", "codigo"), Valor("-DM", "nombre")))
        campos.Add(Campo("Importe", ParameterValueKind.NumberParameter, DiscreteOrRangeKind.RangeValue))
        campos.Add(Campo("Fecha", ParameterValueKind.DateParameter, DiscreteOrRangeKind.DiscreteValue))
        campos.Add(Campo("Detallado", ParameterValueKind.BooleanParameter, DiscreteOrRangeKind.DiscreteValue))
        Dim serie As ParameterField = Campo("Serie", ParameterValueKind.StringParameter, DiscreteOrRangeKind.DiscreteValue, Valor("A", "Serie A"), Valor("B", "Serie B"))
        ' Serie offers two listed values and may be left empty.
        serie.IsOptionalPrompt = True
        campos.Add(serie)
        Dim empresa As ParameterField = Campo("Empresa", ParameterValueKind.StringParameter, DiscreteOrRangeKind.DiscreteValue)
        ' Going by CommandLineValuesGetNoRow, a parameter with a ReportName gets no value from the
        ' command line and no row in the dialog.
        empresa.ReportName = "Cabecera"
        campos.Add(empresa)

        ' The connection stays open while the dialog is shown, because the "-SQL" list of Cliente
        ' is read through it.
        Using connexio As New System.Data.Odbc.OdbcConnection("Driver=SQLite3;Database=" & args(0))
            connexio.Open()
            ' The arguments after the file are parameter names, each followed by its value, or by
            ' two values for a range such as Importe.
            Dim frm As New frmParameters(campos, connexio, args.Skip(1).ToArray())
            frm.ShowDialog()
            Console.WriteLine("IsCancel: {0}", frm.IsCancel)
            ' The tests expect NecessaryParameters to count the parameters that got a row in the
            ' dialog.
            Console.WriteLine("NecessaryParameters: {0}", frm.NecessaryParameters)
        End Using
        For Each campo As ParameterField In campos
            Dim valores As New List(Of String)
            For Each v As ParameterValue In campo.CurrentValues
                ' A range prints as start .. end. Any other value is taken as discrete.
                If TypeOf v Is ParameterRangeValue Then
                    valores.Add(CStr(CType(v, ParameterRangeValue).StartValue) & " .. " & CStr(CType(v, ParameterRangeValue).EndValue))
                Else
                    valores.Add(CStr(CType(v, ParameterDiscreteValue).Value))
                End If
            Next
            Console.WriteLine("{0}: {1}", campo.ParameterFieldName, String.Join(", ", valores))
        Next
        Return 0
    End Function

    Private Function Campo(nombre As String, tipo As ParameterValueKind, clase As DiscreteOrRangeKind, ParamArray defecto() As ParameterDiscreteValue) As ParameterField
        Dim p As New ParameterField With {.ParameterFieldName = nombre, .PromptText = nombre, .ParameterValueKind = tipo, .DiscreteOrRangeKind = clase}
        For Each v As ParameterDiscreteValue In defecto
            p.DefaultValues.Add(v)
        Next
        Return p
    End Function

    Private Function Valor(valorText As String, descripcion As String) As ParameterDiscreteValue
        Return New ParameterDiscreteValue With {.Value = valorText, .Description = descripcion}
    End Function
End Module
