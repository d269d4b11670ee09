''' <summary>
''' The flowsheet calculator: imports object properties as named variables, evaluates
''' expressions of them and exports results back to object properties. Imported values are
''' held in each variable's PropertyUnit; exported results are read as ExportedPropertyUnit.
''' </summary>
Public Class MobileSpreadsheet

    <Newtonsoft.Json.JsonIgnore>
    Public Flowsheet As IFlowsheet

    Public Active As Boolean = False
    Public UpdateBeforeSolving As Boolean = False

    Public ImportedVariables As New Dictionary(Of String, ImportedVariable)
    Public SimpleExpressions As New Dictionary(Of String, SimpleExpression)
    Public ExportedExpressions As New Dictionary(Of String, ExportedExpression)

    Public Sub New()
    End Sub

    Public Sub New(fs As IFlowsheet)
        Flowsheet = fs
    End Sub

    ''' <summary>Reads the current value of each linked imported variable from its object.</summary>
    Public Sub UpdateImported()
        If Flowsheet Is Nothing Then Exit Sub
        For Each iv In ImportedVariables.Values
            If iv.ObjectID = "" OrElse iv.ObjectProperty = "" Then Continue For
            If Not Flowsheet.SimulationObjects.ContainsKey(iv.ObjectID) Then Continue For
            Try
                Dim vsi = Convert.ToDouble(Flowsheet.SimulationObjects(iv.ObjectID).GetPropertyValue(iv.ObjectProperty))
                iv.CurrentValue = If(iv.PropertyUnit = "", vsi, UnitsConverter.ConvertFromSI(iv.PropertyUnit, vsi))
            Catch ex As Exception
                iv.CurrentValue = Double.NaN
            End Try
        Next
    End Sub

    ''' <summary>Evaluates the simple expressions in order; each sees the ones before it.</summary>
    Public Sub UpdateExpressions()
        For Each se In SimpleExpressions.Values
            Try
                se.CurrentValue = EvaluateSimpleExpression(se.ID)
            Catch ex As Exception
                se.CurrentValue = Double.NaN
            End Try
        Next
    End Sub

    ''' <summary>Refreshes imports and expressions, then writes the exported results to their objects.</summary>
    Public Sub Run()
        UpdateImported()
        UpdateExpressions()
        For Each ee In ExportedExpressions.Values
            If ee.ExportedObjectID = "" OrElse ee.ExportedObjectProperty = "" Then Continue For
            If Not Flowsheet.SimulationObjects.ContainsKey(ee.ExportedObjectID) Then Continue For
            Dim v = EvaluateExportedExpression(ee.ID)
            If ee.ExportedPropertyUnit <> "" Then v = UnitsConverter.ConvertToSI(ee.ExportedPropertyUnit, v)
            Flowsheet.SimulationObjects(ee.ExportedObjectID).SetPropertyValue(ee.ExportedObjectProperty, v)
        Next
    End Sub

    Public Function EvaluateSimpleExpression(id As String) As Double
        Dim se = SimpleExpressions(id)
        Return Evaluate(se.Expression, se.Name)
    End Function

    Public Function EvaluateExportedExpression(id As String) As Double
        Dim ee = ExportedExpressions(id)
        Return Evaluate(ee.Expression, Nothing)
    End Function

    ''' <summary>
    ''' Evaluates expr with the imported variables and the simple expressions' current values
    ''' as variables (except the expression named self).
    ''' </summary>
    Private Function Evaluate(expr As String, self As String) As Double
        Dim vars As New Dictionary(Of String, YAMP.Value)
        For Each iv In ImportedVariables.Values
            If iv.Name <> "" Then vars(iv.Name) = New YAMP.ScalarValue(iv.CurrentValue)
        Next
        For Each se In SimpleExpressions.Values
            If se.Name <> "" AndAlso se.Name <> self Then vars(se.Name) = New YAMP.ScalarValue(se.CurrentValue)
        Next
        Dim result = New YAMP.Parser().Evaluate(expr, vars)
        Return DirectCast(result, YAMP.ScalarValue).Value
    End Function

End Class

''' <summary>An object property imported into the calculator under a variable name.</summary>
Public Class ImportedVariable
    Public ID As String = ""
    Public Name As String = ""
    Public ObjectID As String = ""
    Public ObjectProperty As String = ""
    Public PropertyUnit As String = ""
    Public CurrentValue As Double = 0.0
End Class

''' <summary>A named expression of imported variables and earlier expressions.</summary>
Public Class SimpleExpression
    Public ID As String = ""
    Public Name As String = ""
    Public Expression As String = ""
    Public CurrentValue As Double = 0.0
End Class

''' <summary>An expression whose result is written to an object property in the given unit.</summary>
Public Class ExportedExpression
    Public ID As String = ""
    Public Name As String = ""
    Public Expression As String = ""
    Public ExportedObjectID As String = ""
    Public ExportedObjectProperty As String = ""
    Public ExportedPropertyUnit As String = ""
    Public ExportedPropertyUnitType As PortableInterfaces.Enums.UnitOfMeasure
End Class
