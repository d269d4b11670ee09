Namespace Optimization

    ''' <summary>Kind of optimisation: the objective is minimised or maximised.</summary>
    Public Enum OPTType
        MIN = 0
        MAX = 1
    End Enum

    ''' <summary>What the objective function is: a DEP variable or an expression of IND/AUX variables.</summary>
    Public Enum OPTObjectiveFunctionType
        Variable = 0
        Expression = 1
    End Enum

    ''' <summary>Role of an optimisation variable (the editor casts list positions in this order).</summary>
    Public Enum OPTVariableType
        DEP = 0
        IND = 1
        AUX = 2
        CON = 3
    End Enum

    ''' <summary>
    ''' Settings of a flowsheet optimisation. The optimizer view runs the minimiser itself;
    ''' the case holds what the user entered and is saved with the flowsheet.
    ''' </summary>
    Public Class OptimizationCase

        ''' <summary>Minimiser to use (the editor casts list positions in this order).</summary>
        Public Enum SolvingMethod
            Simplex = 0
            LBFGS = 1
            TruncatedNewton = 2
            SimplexBnd = 3
            LBFGSBnd = 4
            TruncatedNewtonBnd = 5
        End Enum

        Public description As String = ""
        Public type As OPTType = OPTType.MIN
        Public objfunctype As OPTObjectiveFunctionType = OPTObjectiveFunctionType.Variable
        Public maxits As Integer = 100
        Public tolerance As Double = 0.0001
        Public epsilon As Double = 0.001
        Public barriermultiplier As Double = 0.1
        Public expression As String = ""
        Public solvm As SolvingMethod = SolvingMethod.Simplex
        Public variables As New Dictionary(Of String, OPTVariable)

    End Class

    ''' <summary>One variable of an optimisation case, linked to an object property.</summary>
    Public Class OPTVariable

        Public id As String = ""
        Public name As String = ""
        Public type As OPTVariableType = OPTVariableType.IND
        Public objectID As String = ""
        Public propID As String = ""
        Public unit As String = ""
        Public initialvalue As Double = 0.0
        Public lowerlimit As Nullable(Of Double)
        Public upperlimit As Nullable(Of Double)
        Public currentvalue As Double = 0.0

    End Class

End Namespace
