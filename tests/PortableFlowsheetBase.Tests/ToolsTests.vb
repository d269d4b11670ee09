''' <summary>
''' Runs the calculator inside RequestCalculation with a worked case. T is imported as 300 in K and
''' dT is 2^3 + 2 = 10. The exported value, T - 273.15 + dT = 36.85 in C, is converted to SI, so 310
''' K is written back to the feed. Calling EvaluateSimpleExpression directly lets a parse error
''' escape, whereas UpdateExpressions would store NaN. The calculator, the optimization case and the
''' sensitivity case are then saved and loaded into a second flowsheet, and the loaded calculator's
''' Flowsheet must point at that new flowsheet.
''' </summary>
Public Class ToolsTests

    ''' <summary>
    ''' The calculator, run before solving, reads the feed temperature, evaluates an expression
    ''' of it and writes the result (in C) back as the feed temperature; the calculator and the
    ''' optimization and sensitivity cases come back from a save and load.
    ''' </summary>
    <Fact>
    Public Sub CalculatorRunsBeforeSolvingAndToolsAreSaved()
        Dim fs As New FlowsheetBase()
        fs.Initialize().Wait()
        fs.AddCompound("Water")
        fs.AddPropertyPackage(New PortableDTL.Thermodynamics.Calculator().GetPropPackInstance("Raoult's Law", False))
        Dim feed = DirectCast(fs.SimulationObjects(fs.AddObject(ObjectType.MaterialStream, 50, 50, "")), MaterialStream)
        feed.Phases(0).Compounds("Water").MoleFraction = 1.0
        feed.SetPropertyValue("PROP_MS_0", 300.0)
        feed.SetPropertyValue("PROP_MS_1", 101325.0)
        feed.SetPropertyValue("PROP_MS_2", 1.0)

        Dim ms = fs.MobileSpreadsheet
        ms.Active = True
        ms.UpdateBeforeSolving = True
        ms.ImportedVariables.Add("1", New ImportedVariable With {.ID = "1", .Name = "T", .ObjectID = feed.Name, .ObjectProperty = "PROP_MS_0", .PropertyUnit = "K"})
        ms.SimpleExpressions.Add("2", New SimpleExpression With {.ID = "2", .Name = "dT", .Expression = "2^3 + 2"})
        ms.ExportedExpressions.Add("3", New ExportedExpression With {.ID = "3", .Expression = "T - 273.15 + dT", .ExportedObjectID = feed.Name, .ExportedObjectProperty = "PROP_MS_0", .ExportedPropertyUnit = "C"})

        fs.RequestCalculation()
        Assert.Equal(10.0, ms.SimpleExpressions("2").CurrentValue)
        Assert.Equal(310.0, CDbl(feed.GetPropertyValue("PROP_MS_0")), 6)
        ms.SimpleExpressions("2").Expression = "T +* 2"
        Assert.ThrowsAny(Of Exception)(Sub() ms.EvaluateSimpleExpression("2"))

        fs.OptimizationCase = New OptimizationCase With {.type = OPTType.MAX, .solvm = OptimizationCase.SolvingMethod.LBFGSBnd, .expression = "T^2"}
        fs.OptimizationCase.variables.Add("v", New OPTVariable With {.id = "v", .type = OPTVariableType.CON, .objectID = feed.Name, .lowerlimit = 1.0})
        fs.SensitivityAnalysisCase = New SensitivityAnalysisCase()
        fs.SensitivityAnalysisCase.iv1.points = 5
        fs.SensitivityAnalysisCase.results.Add({1.0, 2.0})

        Dim fs2 As New FlowsheetBase()
        fs2.Initialize().Wait()
        fs2.LoadFromXML(fs.SaveToXML())
        Assert.True(fs2.MobileSpreadsheet.UpdateBeforeSolving)
        Assert.Equal("T - 273.15 + dT", fs2.MobileSpreadsheet.ExportedExpressions("3").Expression)
        Assert.Same(fs2, fs2.MobileSpreadsheet.Flowsheet)
        Assert.Equal(OptimizationCase.SolvingMethod.LBFGSBnd, fs2.OptimizationCase.solvm)
        Assert.Equal(OPTVariableType.CON, fs2.OptimizationCase.variables("v").type)
        Assert.Equal(1.0, fs2.OptimizationCase.variables("v").lowerlimit)
        Assert.Equal(5, fs2.SensitivityAnalysisCase.iv1.points)
        Assert.Equal(2.0, fs2.SensitivityAnalysisCase.results(0)(1))
    End Sub

End Class
