' Stand-in for the report parameter classes of the Crystal Reports runtime (CrystalDecisions.Shared),
' which no registry serves: only the members that the parameters dialog and its callers use.
Imports System.Collections.ObjectModel

Namespace CrystalDecisions.Shared

    Public Enum DiscreteOrRangeKind
        DiscreteValue
        RangeValue
    End Enum

    Public Enum ParameterValueKind
        NumberParameter
        CurrencyParameter
        BooleanParameter
        DateParameter
        StringParameter
        ''' <summary>
        ''' The enum ends here. The ParameterValueKind of Crystal Reports also has TimeParameter.
        ''' </summary>
        DateTimeParameter
    End Enum

    Public Class ParameterFields
        Inherits Collection(Of ParameterField)
    End Class

    Public Class ParameterField
        Public Property ParameterFieldName As String = ""
        Public Property ReportName As String = ""
        Public Property PromptText As String = ""
        Public Property IsOptionalPrompt As Boolean
        Public Property DiscreteOrRangeKind As DiscreteOrRangeKind
        Public Property ParameterValueKind As ParameterValueKind
        Public Property CurrentValues As New ParameterValues
        Public Property DefaultValues As New ParameterValues

        ''' <summary>The older name of ParameterValueKind.</summary>
        Public ReadOnly Property ParameterValueType As ParameterValueKind
            Get
                Return ParameterValueKind
            End Get
        End Property
    End Class

    Public Class ParameterValues
        Inherits Collection(Of ParameterValue)
    End Class

    Public MustInherit Class ParameterValue
    End Class

    Public Class ParameterDiscreteValue
        Inherits ParameterValue
        Public Property Value As Object
        Public Property Description As String
    End Class

    Public Class ParameterRangeValue
        Inherits ParameterValue
        Public Property StartValue As Object
        Public Property EndValue As Object
    End Class
End Namespace
