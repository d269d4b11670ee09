''' <summary>
''' Tests FlowsheetBase on a shared heater flowsheet that each test builds afresh. HeaterFlowsheet
''' adds water with one Raoult's Law package and turns on AddObjectsWithStreams, so adding the
''' heater also adds its inlet, outlet and energy streams. It finds the feed and product through the
''' heater's connectors, then sets the feed to 300 K with PROP_MS_1 at 101325 and PROP_MS_2 at 1.0,
''' and the heater outlet to 350 K. The tests check that solving gives matching duty and energy
''' flow, and that a clone takes the next stream tag and starts unconnected. They also check
''' disconnecting and deleting, the XML round trip, and that translation falls back to the key.
''' </summary>
Public Class FlowsheetBaseTests

    ''' <summary>Water, one ideal package, and a heater added with its inlet, outlet and energy streams.</summary>
    Private Shared Function HeaterFlowsheet(ByRef heater As HeaterCooler, ByRef feed As MaterialStream, ByRef product As MaterialStream) As FlowsheetBase
        Dim fs As New FlowsheetBase()
        fs.Initialize().Wait()
        fs.AddCompound("Water")
        fs.AddPropertyPackage(New PortableDTL.Thermodynamics.Calculator().GetPropPackInstance("Raoult's Law", False))
        fs.Options.AddObjectsWithStreams = 1
        heater = DirectCast(fs.SimulationObjects(fs.AddObject(ObjectType.Heater, 100, 100, "")), HeaterCooler)
        Dim go = heater.GraphicObject
        feed = DirectCast(fs.SimulationObjects(go.InputConnectors(0).AttachedConnector.AttachedFrom.Name), MaterialStream)
        product = DirectCast(fs.SimulationObjects(go.OutputConnectors(0).AttachedConnector.AttachedTo.Name), MaterialStream)
        feed.Phases(0).Compounds("Water").MoleFraction = 1.0
        feed.SetPropertyValue("PROP_MS_0", 300.0)
        feed.SetPropertyValue("PROP_MS_1", 101325.0)
        feed.SetPropertyValue("PROP_MS_2", 1.0)
        heater.OutletTemperature = 350.0
        Return fs
    End Function

    <Fact>
    Public Sub AddObjectWithStreamsAndSolveHeater()
        Dim heater As HeaterCooler = Nothing, feed As MaterialStream = Nothing, product As MaterialStream = Nothing
        Dim fs = HeaterFlowsheet(heater, feed, product)

        Assert.Equal(4, fs.SimulationObjects.Count)
        Assert.Equal("HEAT-001", heater.GraphicObject.Tag)
        Assert.Equal("MSTR-001", feed.GraphicObject.Tag)
        Assert.NotNull(heater.GetEnergyStream())

        fs.RequestCalculation()

        Assert.True(heater.Calculated)
        Assert.Equal(350.0, CDbl(product.GetPropertyValue("PROP_MS_0")), 3)
        Assert.Equal(1.0, CDbl(product.GetPropertyValue("PROP_MS_2")), 6)
        ' Heating liquid water by 50 K takes about 4.2 kJ/kg/K.
        Assert.InRange(heater.DeltaQ, 150000.0, 260000.0)
        Assert.Equal(heater.DeltaQ, heater.GetEnergyStream().EnergyFlow.Value, 3)
    End Sub

    <Fact>
    Public Sub DeleteCloneAndDisconnect()
        Dim heater As HeaterCooler = Nothing, feed As MaterialStream = Nothing, product As MaterialStream = Nothing
        Dim fs = HeaterFlowsheet(heater, feed, product)
        Dim surface = DirectCast(fs.GetSurface(), PortableFlowsheetDrawing.GraphicsSurface)

        Dim clone = fs.CloneObject(feed.GraphicObject)
        Assert.Equal("MSTR-003", clone.GraphicObject.Tag)
        Assert.False(clone.GraphicObject.OutputConnectors(0).IsAttached)
        Assert.Equal(1.0, DirectCast(clone, MaterialStream).Phases(0).Compounds("Water").MoleFraction.Value)

        fs.DisconnectObject(heater.GraphicObject, product.GraphicObject)
        Assert.False(product.GraphicObject.InputConnectors(0).IsAttached)
        Assert.False(heater.GraphicObject.OutputConnectors(0).IsAttached)
        fs.ConnectObject(heater.GraphicObject, product.GraphicObject, 0, 0)
        Assert.Throws(Of InvalidOperationException)(Sub() fs.ConnectObject(clone.GraphicObject, heater.GraphicObject, 0, 0))

        surface.SelectedObject = heater.GraphicObject
        Assert.Same(heater, fs.GetSelectedFlowsheetSimulationObject(""))
        fs.DeleteSelectedObject(Nothing, EventArgs.Empty, heater.GraphicObject, False, False)
        Assert.False(fs.SimulationObjects.ContainsKey(heater.Name))
        Assert.DoesNotContain(heater.GraphicObject, surface.DrawingObjects)
        Assert.Null(surface.SelectedObject)
        Assert.False(feed.GraphicObject.OutputConnectors(0).IsAttached)
        Assert.False(product.GraphicObject.InputConnectors(0).IsAttached)
    End Sub

    <Fact>
    Public Sub SaveAndLoadKeepObjectsLinksAndValues()
        Dim heater As HeaterCooler = Nothing, feed As MaterialStream = Nothing, product As MaterialStream = Nothing
        Dim fs = HeaterFlowsheet(heater, feed, product)
        fs.Options.SimulationName = "heater test"
        Dim xdoc = fs.SaveToXML()

        Dim fs2 As New FlowsheetBase()
        fs2.LoadFromXML(XDocument.Parse(xdoc.ToString()))

        Assert.Equal("heater test", fs2.Options.SimulationName)
        Assert.Equal(1, fs2.PropertyPackages.Count)
        Assert.True(fs2.SelectedCompounds.ContainsKey("Water"))
        Dim h2 = DirectCast(fs2.GetFlowsheetSimulationObject("HEAT-001"), HeaterCooler)
        Assert.Equal(350.0, h2.OutletTemperature)
        Assert.Equal(feed.Name, h2.GraphicObject.InputConnectors(0).AttachedConnector.AttachedFrom.Name)
        Assert.NotNull(h2.GetEnergyStream())
        Dim f2 = DirectCast(fs2.SimulationObjects(feed.Name), MaterialStream)
        Assert.Equal(300.0, CDbl(f2.GetPropertyValue("PROP_MS_0")), 6)

        fs2.RequestCalculation()
        Assert.Equal(350.0, CDbl(fs2.SimulationObjects(product.Name).GetPropertyValue("PROP_MS_0")), 3)
    End Sub

    <Fact>
    Public Sub TranslatedStringsComeFromTheResources()
        Dim fs As New FlowsheetBase()
        Assert.Equal("Critical Temperature", fs.GetTranslatedString("TemperaturaCrtica"))
        Assert.Equal("Temperature", fs.GetTranslatedString("PROP_MS_0"))
        Assert.Equal("NoSuchKey", fs.GetTranslatedString("NoSuchKey"))
    End Sub

End Class
