''' <summary>
''' The flowsheet's drawing surface, with the charts the flowsheet's tools draw from their
''' results.
''' </summary>
Public Class FlowsheetSurface
    Inherits PortableFlowsheetDrawing.GraphicsSurface

    ''' <summary>
    ''' The flowsheet is passed to the base surface, and Label reads it back as Flowsheet to
    ''' translate property names.
    ''' </summary>
    Public Sub New(fs As PortableInterfaces.IFlowsheet)
        MyBase.New(fs)
    End Sub

    ''' <summary>
    ''' One line per dependent variable against the independent variable, each in its own
    ''' unit (results are stored in SI, one row per point).
    ''' </summary>
    Public Function CreateSensitivityAnalysisPlotModel(title As String, sacase As SensitivityAnalysisCase) As PlotModel

        Dim iv = sacase.iv1
        Dim model As New PlotModel With {.Title = title}
        model.Legends.Add(New Legend With {.LegendPosition = LegendPosition.TopRight, .LegendPlacement = LegendPlacement.Outside})

        model.Axes.Add(New LinearAxis With {.Position = AxisPosition.Bottom, .Title = Label(iv),
                       .MajorGridlineStyle = LineStyle.Dash, .MinorGridlineStyle = LineStyle.Dot})
        model.Axes.Add(New LinearAxis With {.Position = AxisPosition.Left,
                       .MajorGridlineStyle = LineStyle.Dash, .MinorGridlineStyle = LineStyle.Dot})

        ' If results is null, n is 0, so each dependent variable still adds an empty series to the
        ' legend.
        Dim n = If(sacase.results Is Nothing, 0, sacase.results.Count)
        ' A missing limit counts as 0. The limits are taken to SI so the sweep is spaced in SI,
        ' and each x is converted back to iv.unit for the axis.
        Dim ll = UnitsConverter.ConvertToSI(iv.unit, iv.lowerlimit.GetValueOrDefault())
        Dim ul = UnitsConverter.ConvertToSI(iv.unit, iv.upperlimit.GetValueOrDefault())

        ' j is the column of the current dependent variable in each results row, so the order in
        ' which depvariables is enumerated must match the column order.
        Dim j = 0
        For Each dv In sacase.depvariables.Values
            Dim ls As New LineSeries With {.Title = Label(dv), .MarkerType = MarkerType.Circle}
            For i = 0 To n - 1
                ' A row too short for column j gives no point for this series only.
                If j >= sacase.results(i).Length Then Continue For
                ' Points are spaced over the number of stored rows, not iv1.points. With ll = 300,
                ' ul = 400 and five rows, row 2 gets x = 300 + 2 * 100 / 4 = 350. A single row
                ' sits at ll.
                Dim xsi = If(n > 1, ll + i * (ul - ll) / (n - 1), ll)
                ls.Points.Add(New DataPoint(UnitsConverter.ConvertFromSI(iv.unit, xsi),
                                            UnitsConverter.ConvertFromSI(dv.unit, sacase.results(i)(j))))
            Next
            model.Series.Add(ls)
            j += 1
        Next

        Return model

    End Function

    Private Function Label(v As SAVariable) As String
        ' Without a flowsheet, the raw propID is shown.
        Dim prop = If(Flowsheet Is Nothing, v.propID, Flowsheet.GetTranslatedString(v.propID))
        Return v.objectTAG & " / " & prop & If(String.IsNullOrEmpty(v.unit), "", " (" & v.unit & ")")
    End Function

End Class
