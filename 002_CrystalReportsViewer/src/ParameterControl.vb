Imports CrystalDecisions.Shared

''' <summary>A parameter of the dialog with the control that holds its value, and the end control of a range.</summary>
Public Class ParameterControl
    Public ReadOnly Property ParameterField As ParameterField
    Public ReadOnly Property Control As Control
    Public ReadOnly Property Control2 As Control

    Public Sub New(ByVal field As ParameterField, ByVal control As Control)
        Me.New(field, control, Nothing)
    End Sub

    Public Sub New(ByVal field As ParameterField, ByVal control As Control, ByVal control2 As Control)
        Me.ParameterField = field
        Me.Control = control
        Me.Control2 = control2
    End Sub
End Class

Public Class ParameterControlCollection
    Inherits System.Collections.ObjectModel.Collection(Of ParameterControl)
End Class
