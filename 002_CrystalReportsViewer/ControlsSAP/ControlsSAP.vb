' The form and controls that the report viewer's dialogs are built from.

Namespace Forms
    Public Class FormSAP
        Inherits Form
    End Class
End Namespace

Namespace Controls
    Public Class SAPButton
        Inherits Button
    End Class

    Public Class SAPLabel
        Inherits Label

        Public Sub New()
            AutoSize = True
        End Sub
    End Class

    Public Class SAPCheckBox
        Inherits CheckBox
    End Class

    Public Class SAPTextBox
        Inherits TextBox

        Public Enum DataTypes
            Text
            [Date]
        End Enum

        Public Property DataType As DataTypes = DataTypes.Text

        ''' <summary>A date box is not left while its text is not a date.</summary>
        Protected Overrides Sub OnValidating(e As CancelEventArgs)
            If DataType = DataTypes.Date AndAlso Text <> "" AndAlso Not IsDate(Text) Then e.Cancel = True
            MyBase.OnValidating(e)
        End Sub
    End Class

    ''' <summary>A drop-down list, one 16-pixel row high, bound to a DataTable.</summary>
    Public Class SAPListBox
        Inherits ComboBox

        Private _files As DataTable

        Public Sub New()
            DropDownStyle = ComboBoxStyle.DropDownList
            ItemHeight = 16
            Width = 100
        End Sub

        ''' <summary>Adds a row to the list's own Valor / Descripcion table, which becomes its DataSource.</summary>
        Public Sub InsertRow(valor As Object, descripcion As String)
            If _files Is Nothing Then
                _files = New DataTable("Files")
                _files.Columns.Add("Valor")
                _files.Columns.Add("Descripcion")
                If DisplayMember = "" Then DisplayMember = "Descripcion"
                If ValueMember = "" Then ValueMember = "Valor"
                DataSource = _files
            End If
            _files.Rows.Add(valor, descripcion)
        End Sub
    End Class
End Namespace

Public Class SAPMsg
    Public Shared Sub Show(ex As Exception)
        MessageBox.Show(ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub
End Class
