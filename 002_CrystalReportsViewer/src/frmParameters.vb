' Collects Crystal Reports parameter values before a report runs. The constructor clears every
' field's current values and fills the fields named in the command-line arguments. For each
' remaining field without a ReportName it builds a label and one or two input controls, records
' them in _valores, and counts them in _parameters so the Load handler can size the form. When Ok
' is pressed, CompleteData reads each control back, checks required values and writes discrete or
' range values into the same ParameterField objects that were passed in. If every field succeeds
' it clears IsCancel and closes the form.
Imports CrystalDecisions.Shared
Imports ControlsSAP
Imports ControlsSAP.Controls
Public Class frmParameters

    ''' <summary>
    ''' AddControls increments this before placing each row, so row n sits at y = 30 + 16·n, and the
    ''' Load handler uses the final count for the form height.
    ''' </summary>
    Private _parameters As Integer = 0
    ''' <summary>
    ''' Holds one ParameterControl per prompted field, pairing the field with its input control and,
    ''' for ranges, with the end-value control. CompleteData walks it in the order the rows were
    ''' added.
    ''' </summary>
    Private _valores As ParameterControlCollection
    ''' <summary>
    ''' Assigned only after every field has been processed, so it holds the same collection whose
    ''' current values the constructor cleared or filled.
    ''' </summary>
    Private _parFields As CrystalDecisions.Shared.ParameterFields
    ''' <summary>
    ''' Stays True unless CompleteData gets through every field without throwing, so closing the
    ''' form any other way reports a cancel.
    ''' </summary>
    Public IsCancel As Boolean = True

    ''' <summary>
    ''' Callable only inside the class; callers must use the overload that receives the parameter
    ''' fields.
    ''' </summary>
    Private Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' CmdArgs is read as a flat list in which a parameter name is followed by its value, or by a
    ''' start and an end value for a range field. For example, {"Qty","5"} gives a discrete number
    ''' field named Qty the Integer 5.
    ''' </summary>
    Public Sub New(ByVal p As ParameterFields, ByVal connexio As System.Data.Odbc.OdbcConnection, ByVal CmdArgs() As String)
        Dim i As Integer
        Dim ParamValorigen As Boolean
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add initialization code after the call to InitializeComponent
        log("New ParameterControlCollection..")
        _valores = New ParameterControlCollection
        Me.Text = Traduce(2755, "Parámetros necesarios")
        Me.btnOk.Text = Traduce(275, "Ok")
        log("New ParameterControlCollection..ok")

        log("bucle por los parametros..")
        ' Current values are cleared before anything else, so values left on the fields by a
        ' previous run never survive here.
        For i = 0 To p.Count - 1
            log("Tratando parametro " & i.ToString)
            p(i).CurrentValues.Clear()
            log("  Después de p.Item(I).CurrentValues.Clear")
            If Not CmdArgs Is Nothing Then
                ' Marks whether this field got its value from the arguments; a matched field gets
                ' no on-screen row.
                ParamValorigen = False
                For I2 As Integer = 0 To CmdArgs.GetUpperBound(0)
                    ' Both names are trimmed before comparing. Fields with a non-empty ReportName
                    ' are never matched, and Exit For stops at the first matching argument.
                    If p(i).ParameterFieldName.Trim = CmdArgs(I2).Trim And
                        p(i).ReportName = "" Then
                        'encontró nombre de parametro
                        ParamValorigen = True
                        Select Case p(i).DiscreteOrRangeKind
                            Case DiscreteOrRangeKind.DiscreteValue
                                log("  DiscreteOrRangeKind.DiscreteValue..")
                                Dim discreteVal As New ParameterDiscreteValue
                                Select Case p(i).ParameterValueType
                                    Case ParameterValueKind.NumberParameter
                                        ' The argument after the name is converted according to
                                        ' the field's value type: CInt for numbers, CDbl for
                                        ' currency, and the raw string otherwise. A non-numeric
                                        ' value, or a name that is the last argument, throws out
                                        ' of the constructor.
                                        discreteVal.Value = CInt(CmdArgs(I2 + 1))
                                    Case ParameterValueKind.CurrencyParameter
                                        discreteVal.Value = CDbl(CmdArgs(I2 + 1))
                                    Case Else
                                        discreteVal.Value = CmdArgs(I2 + 1)
                                End Select
                                log("  DiscreteOrRangeKind.DiscreteValue..CurrentValues.Add")
                                p(i).CurrentValues.Add(discreteVal)
                                log("  DiscreteOrRangeKind.DiscreteValue..ok")
                                I2 = I2 + 1
                            Case DiscreteOrRangeKind.RangeValue
                                log("  DiscreteOrRangeKind.RangeValue..")
                                Dim rangeVal As New ParameterRangeValue
                                Select Case p(i).ParameterValueType
                                    Case ParameterValueKind.NumberParameter
                                        ' Range fields consume two arguments after the name, start
                                        ' then end. For example, {"Qty","1","9"} gives the range 1
                                        ' to 9, with each end converted the same way as a discrete
                                        ' value.
                                        rangeVal.StartValue = CInt(CmdArgs(I2 + 1))
                                    Case ParameterValueKind.CurrencyParameter
                                        rangeVal.StartValue = CDbl(CmdArgs(I2 + 1))
                                    Case Else
                                        rangeVal.StartValue = CmdArgs(I2 + 1)
                                End Select
                                Select Case p(i).ParameterValueType
                                    Case ParameterValueKind.NumberParameter
                                        rangeVal.EndValue = CInt(CmdArgs(I2 + 2))
                                    Case ParameterValueKind.CurrencyParameter
                                        rangeVal.EndValue = CDbl(CmdArgs(I2 + 2))
                                    Case Else
                                        rangeVal.EndValue = CmdArgs(I2 + 2)
                                End Select
                                log("  DiscreteOrRangeKind.RangeValue..CurrentValues.Add")
                                p(i).CurrentValues.Add(rangeVal)
                                log("  DiscreteOrRangeKind.RangeValue..ok")
                                I2 = I2 + 2
                        End Select
                        Exit For
                    End If
                Next
            End If
            log("bucle por los parametros..fin")

            ' Only fields that were not filled from the arguments and have no ReportName get a
            ' prompt row.
            If ParamValorigen = False And p(i).ReportName = "" Then
                AddControls(connexio, p.Item(i))
            End If
        Next
        _parFields = p
    End Sub
    Private Function Traduce(ByVal numero As Integer, ByVal valorDef As String) As String
        Return idioma.Tradueix(CStr(numero), valorDef)
    End Function
    ''' <summary>
    ''' Zero when no field needed a row, for example when the arguments filled every prompted field.
    ''' </summary>
    Public ReadOnly Property NecessaryParameters() As Integer
        Get
            Return _parameters
        End Get
    End Property
    Private Sub frmParameters_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' For 3 rows and a 23-pixel button, the height is 3·16 + 16 + 50 + 23 = 137.
        Me.Height = (_parameters * 16) + 16 + 50 + btnOk.Height
        'La altura es igual que el número de parámetros por 16 + 16 de separación de los rótulos + 50 que darán de ancho del formulario
        Me.SelectNextControl(Me, True, True, True, False)
        ' Setting the minimum and maximum to the computed size keeps the user from resizing the
        ' form.
        Me.MinimumSize = Me.Size
        Me.MaximumSize = Me.Size
    End Sub

    ''' <summary>
    ''' Picks the control by kind: a check box for booleans, a list box when the field has default
    ''' values, and a text box otherwise. A range field also gets an end control and a second label.
    ''' </summary>
    Private Sub AddControls(ByVal connexio As System.Data.Odbc.OdbcConnection, ByVal p As CrystalDecisions.Shared.ParameterField)
        Dim lbl2 As SAPLabel
        Dim t As Object
        Dim t2 As Object
        Dim lbl As New SAPLabel
        Select Case p.ParameterValueKind
            Case ParameterValueKind.BooleanParameter
                t = New SAPCheckBox
            Case Else
                If p.DefaultValues.Count <> 0 Then
                    t = New SAPListBox
                Else
                    t = New SAPTextBox
                End If
        End Select

        _parameters += 1
        ' The first prompted field gets alt = 30 + 16 = 46, the second 62, and the label and its
        ' controls share that y.
        Dim alt As Integer = 30 + (16 * _parameters)
        lbl.Location = New System.Drawing.Point(16, alt)
        If p.PromptText <> "" Then
            lbl.Text = p.PromptText
        Else
            lbl.Text = p.ParameterFieldName
        End If
        ' The Tag keeps the real field name, so label_MouseDown can show it even when the prompt
        ' text is displayed.
        lbl.Tag = p.ParameterFieldName
        AddHandler lbl.MouseDown, AddressOf label_MouseDown
        Me.Controls.Add(lbl)

        ' t is declared as Object, so these member calls are late-bound and resolved on whichever
        ' SAP control was created above.
        t.Location = New Point(136, alt)
        t.Text = ""
        If p.ParameterValueType <> ParameterValueKind.BooleanParameter Then
            If p.DefaultValues.Count <> 0 Then
                Dim query As String = ""
                ' Default values also act as directives. -DM or -VM, in any case, names the
                ' display or value column through the Description. -SQL runs the Description as a
                ' query on the ODBC connection and binds the result. Any other value is added as a
                ' row, shown with its Description, or with the value itself when the description
                ' is empty.
                For Each dv As ParameterDiscreteValue In p.DefaultValues
                    Dim sDefValue As String = CStr(dv.Value)
                    sDefValue = sDefValue.Trim
                    If sDefValue <> "" And sDefValue IsNot Nothing Then
                        Select Case sDefValue.ToUpper
                            Case "-DM"
                                t.DisplayMember = dv.Description
                            Case "-VM"
                                t.ValueMember = dv.Description
                            Case "-SQL"
                                query = dv.Description
                                Try
                                    Dim ds1 As New DataSet
                                    Dim da As System.Data.Odbc.OdbcDataAdapter
                                    da = New System.Data.Odbc.OdbcDataAdapter(query, connexio)
                                    da.Fill(ds1, "SQL")
                                    t.DataSource = ds1.Tables("SQL")
                                Catch ex As Exception
                                    ' A failing query is rethrown with the query text added, which
                                    ' ends the constructor.
                                    Throw New Exception("Error en la consulta " & query & vbCrLf & ex.Message)
                                End Try
                            Case Else
                                Dim Desc As String = dv.Description
                                If Desc = "" Then
                                    Desc = dv.Value
                                End If
                                t.InsertRow(sDefValue, Desc)
                        End Select
                    End If
                Next
                ' The bound table must contain both named columns, so a -VM or -DM name that is
                ' not among the query's columns stops the form with an error naming that column.
                Dim Taula As DataTable = CType(t, SAPListBox).DataSource
                If Taula.Columns.IndexOf(t.ValueMember) = -1 Then
                    Throw New Exception("La columna " & t.ValueMember & " no existe en la consulta " & query)
                End If
                If Taula.Columns.IndexOf(t.DisplayMember) = -1 Then
                    Throw New Exception("La columna " & t.DisplayMember & " no existe en la consulta " & query)
                End If
            End If
        End If
        Me.Controls.Add(t)
        ' The end control sits to the right of the start control. Text boxes get 16 pixels more
        ' gap than list boxes, and the "A" label is placed inside that gap.
        If p.DiscreteOrRangeKind = CrystalDecisions.Shared.DiscreteOrRangeKind.RangeValue Then
            If p.DefaultValues.Count <> 0 Then
                t2 = New SAPListBox
                t2.Location = New Point(136 + t.Width + 20, alt)
            Else
                t2 = New SAPTextBox
                t2.Location = New Point(136 + t.Width + 36, alt)
            End If
            t2.Text = ""
            If p.DefaultValues.Count <> 0 Then
                ' Applies the same directives as the start control, but a failing query here
                ' propagates without the query text added.
                For Each dv As ParameterDiscreteValue In p.DefaultValues
                    Dim sDefValue As String = CStr(dv.Value)
                    sDefValue = sDefValue.Trim
                    If sDefValue <> "" And sDefValue IsNot Nothing Then
                        Select Case sDefValue.ToUpper
                            Case "-DM"
                                t2.DisplayMember = dv.Description
                            Case "-VM"
                                t2.ValueMember = dv.Description
                            Case "-SQL"
                                Dim query As String = dv.Description
                                Dim ds2 As New DataSet
                                Dim da As System.Data.Odbc.OdbcDataAdapter
                                da = New System.Data.Odbc.OdbcDataAdapter(query, connexio)
                                da.Fill(ds2, "SQL")
                                t2.DataSource = ds2.Tables("SQL")
                            Case Else
                                Dim sDefDesc As String = dv.Description
                                If sDefDesc = "" Then
                                    sDefDesc = dv.Value
                                End If
                                t2.InsertRow(sDefValue, sDefDesc)
                        End Select
                    End If
                Next
            End If
            Me.Controls.Add(t2)
            _valores.Add(New ParameterControl(p, t, t2))
            ' A range row then reads as the prompt followed by "De", the start control, "A" and
            ' the end control.
            lbl.Text += Traduce(1479, "De")
            lbl2 = New SAPLabel
            If p.DefaultValues.Count <> 0 Then
                lbl2.Location = New Point(136 + t.Width, alt)
            Else
                lbl2.Location = New Point(136 + t.Width + 16, alt)
            End If
            lbl2.Text = Traduce(1108, "A")
            Me.Controls.Add(lbl2)

            ' For a 100-pixel control the width is 136 + 100 + 20 + 136 + 50 = 442. Each call
            ' overwrites the width, so the last row added decides it.
            Me.Width = 136 + t.Width + 20 + 136 + 50
        Else
            Me.Width = 136 + t.Width + 20 + 136 + 50
            _valores.Add(New ParameterControl(p, t))
        End If
        ' Date fields switch the start control, and for ranges also the end control, to date mode,
        ' prefilled with today's date.
        If p.ParameterValueKind = ParameterValueKind.DateTimeParameter Or p.ParameterValueKind = ParameterValueKind.DateParameter Then
            t.DataType = SAPTextBox.DataTypes.Date
            t.text = Today
            If p.DiscreteOrRangeKind = CrystalDecisions.Shared.DiscreteOrRangeKind.RangeValue Then
                t2.DataType = SAPTextBox.DataTypes.Date
                t2.text = Today
            End If
        End If
    End Sub
    ''' <summary>
    ''' A double click with both Shift and Ctrl held replaces the label's text with its Tag, showing
    ''' the field name instead of the prompt.
    ''' </summary>
    Private Sub label_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        'El tag ha de incluir el nombre del parámetro
        'para doble click + shift + control, hemos de colocar en su control el tag
        If e.Button = MouseButtons.Left And e.Clicks = 2 And Control.ModifierKeys = (Keys.Shift Or Keys.Control) Then
            sender.Text = sender.Tag
        End If
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Try
            ' A validation error is shown in a message box; the form stays open and IsCancel stays
            ' True, so the user can correct the value and press Ok again.
            CompleteData()
        Catch ex As Exception
            SAPMsg.Show(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the controls in _valores order. The first required field without a value throws, so
    ''' fields after it keep the values they had before this click.
    ''' </summary>
    Private Sub CompleteData()
        Dim p As ParameterField
        Dim dv As ParameterDiscreteValue
        Dim rv As ParameterRangeValue
        For Each ctl As ParameterControl In _valores
            p = ctl.ParameterField
            ' A value added by an earlier Ok that stopped at a missing value is not added twice.
            p.CurrentValues.Clear()
            Dim val1 As Object = Nothing
            Dim esCheckboxInicio As Boolean = False
            Dim esCheckboxFin As Boolean = False
            If p.ParameterValueKind = ParameterValueKind.BooleanParameter Then
                val1 = DirectCast(ctl.Control, SAPCheckBox).Checked
                esCheckboxInicio = True
            Else
                If p.DefaultValues.Count <> 0 Then
                    ' A list box yields its SelectedValue, which comes from the ValueMember
                    ' column, not from the displayed text.
                    val1 = DirectCast(ctl.Control, SAPListBox).SelectedValue
                Else
                    val1 = ctl.Control.Text
                End If
            End If
            ' Only non-optional fields are checked; an empty optional field falls through to get
            ' no value, or default bounds for a range.
            If ctl.ParameterField.IsOptionalPrompt = False And String.IsNullOrEmpty(val1) Then
                Throw New Exception(Traduce(18, "Falta informar un valor para") & " " & ctl.ParameterField.PromptText)
            End If
            Dim val2 As Object = Nothing
            If p.DiscreteOrRangeKind = CrystalDecisions.Shared.DiscreteOrRangeKind.RangeValue Then
                If p.ParameterValueKind = ParameterValueKind.BooleanParameter Then
                    val2 = DirectCast(ctl.Control2, SAPCheckBox).Checked
                    esCheckboxFin = True
                Else
                    If p.DefaultValues.Count <> 0 Then
                        val2 = DirectCast(ctl.Control2, SAPListBox).SelectedValue
                    Else
                        val2 = ctl.Control2.Text
                    End If
                End If
                If ctl.ParameterField.IsOptionalPrompt = False And String.IsNullOrEmpty(val2) Then
                    Throw New Exception(Traduce(18, "Falta informar el valor final para") & " " & ctl.ParameterField.PromptText)
                End If

            End If
            Select Case p.DiscreteOrRangeKind
                Case CrystalDecisions.Shared.DiscreteOrRangeKind.DiscreteValue
                    ' An empty optional text adds no current value. The value is tested as text,
                    ' so a zero or an unchecked box (False) is still added.
                    If Not String.IsNullOrEmpty(val1) Or esCheckboxInicio = True Then
                        dv = New ParameterDiscreteValue
                        dv.Value = val1
                        p.CurrentValues.Add(dv)
                    End If
                Case CrystalDecisions.Shared.DiscreteOrRangeKind.RangeValue
                    rv = New ParameterRangeValue
                    ' An empty start gets the lowest bound for its kind: a fixed early date,
                    ' Integer.MinValue, or "-" for strings. Other kinds leave StartValue unset.
                    If String.IsNullOrEmpty(val1) Then
                        Select Case p.ParameterValueKind
                            Case ParameterValueKind.DateParameter, ParameterValueKind.DateTimeParameter
                                rv.StartValue = #1/1/1800#
                            Case ParameterValueKind.NumberParameter
                                rv.StartValue = Integer.MinValue
                            Case ParameterValueKind.StringParameter
                                rv.StartValue = "-"
                        End Select
                    Else
                        rv.StartValue = val1
                    End If
                    ' Start and end are tested as text, so a zero or an unchecked box (False) keeps
                    ' its value and gets no default bound.
                    If String.IsNullOrEmpty(val2) And esCheckboxFin = False Then
                        Select Case p.ParameterValueKind
                            Case ParameterValueKind.DateParameter, ParameterValueKind.DateTimeParameter
                                rv.EndValue = #12/31/9000#
                            Case ParameterValueKind.NumberParameter
                                rv.EndValue = Integer.MaxValue
                            Case ParameterValueKind.StringParameter
                                rv.EndValue = "zzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzzz"
                        End Select
                    Else
                        rv.EndValue = val2
                    End If
                    p.CurrentValues.Add(rv)
            End Select

        Next
        ' Cleared only after every field has received its values, just before the form closes.
        IsCancel = False
        Me.Close()
    End Sub
End Class
