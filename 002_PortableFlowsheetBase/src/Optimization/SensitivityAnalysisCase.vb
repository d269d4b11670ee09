Namespace Optimization

    ''' <summary>
    ''' A one-variable sweep: the independent variable iv1 runs from lowerlimit to upperlimit
    ''' in points steps; results holds, per step, the SI values of the dependent variables.
    ''' </summary>
    Public Class SensitivityAnalysisCase

        Public iv1 As New SAVariable
        Public depvariables As New Dictionary(Of String, SAVariable)
        Public results As New List(Of Double())

    End Class

    ''' <summary>A variable of a sensitivity analysis, linked to an object property.</summary>
    Public Class SAVariable

        Public id As String = ""
        Public objectID As String = ""
        Public objectTAG As String = ""
        Public propID As String = ""
        Public unit As String = ""
        Public lowerlimit As Nullable(Of Double)
        Public upperlimit As Nullable(Of Double)
        Public points As Integer = 10
        Public currentvalue As Double = 0.0

    End Class

End Namespace
