' Saving and loading the flowsheet as XML, and the simulation report.
Partial Public Class FlowsheetBase

    ''' <summary>
    ''' Shared by ToJson and FromJson, so both directions follow the same rules. Newtonsoft skips a
    ''' property that would point back to an object already on the current serialization path
    ''' instead of failing on the loop. Numbers and dates are written and read with the invariant
    ''' culture, so a file saved on a device that uses comma decimals loads on any other.
    ''' </summary>
    Private Shared ReadOnly JsonSettings As New JsonSerializerSettings With {
        .ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
        .Culture = CultureInfo.InvariantCulture
    }

    ''' <summary>
    ''' Turns a model part into a JSON string, which becomes the text content of its XML element;
    ''' FromJson reverses it with the same settings.
    ''' </summary>
    Private Shared Function ToJson(o As Object) As String
        Return JsonConvert.SerializeObject(o, JsonSettings)
    End Function

    ''' <summary>
    ''' Returns an instance of t, or Nothing for the JSON text "null". Callers pass the type
    ''' recorded in the element's Type attribute where there is one, and cast the result themselves.
    ''' </summary>
    Private Shared Function FromJson(s As String, t As Type) As Object
        Return JsonConvert.DeserializeObject(s, t, JsonSettings)
    End Function

    ''' <summary>A type of the engine or of this assembly by full name.</summary>
    Private Shared Function FindType(fullName As String) As Type
        ' Tries the engine assembly, then this assembly, then Type.GetType, which for a name
        ' without an assembly only searches the calling assembly and the core library. The first
        ' hit wins, so a name present in two assemblies resolves to the engine's type. Nothing
        ' comes back when none of them knows the name.
        Return If(EngineAssembly.GetType(fullName), If(GetType(FlowsheetBase).Assembly.GetType(fullName), Type.GetType(fullName)))
    End Function

    ''' <summary>
    ''' Decides whether a value is stored as one plain text value or as JSON. Nullable is unwrapped
    ''' first, so Integer? counts like Integer. Primitives, enums, String and Decimal are simple;
    ''' anything else, DateTime included, goes to JSON.
    ''' </summary>
    Private Shared Function IsSimple(t As Type) As Boolean
        Dim u = If(Nullable.GetUnderlyingType(t), t)
        Return u.IsPrimitive OrElse u.IsEnum OrElse u Is GetType(String) OrElse u Is GetType(Decimal)
    End Function

    ''' <summary>The whole model: options, compounds, packages, reactions, objects with graphics and links, tools.</summary>
    Public Function SaveToXML() As XDocument

        Dim root As New XElement("Flowsheet", New XAttribute("Version", "1"))

        Dim opts As New XElement("Options")
        ' Only properties that can be both read and written are saved, since LoadFromXML sets each
        ' one back by name. A Nothing value writes no element, so on load that property keeps
        ' whatever the fresh FlowsheetOptions holds.
        For Each p In GetType(PortableSharedClasses.FlowsheetOptions).GetProperties()
            If Not p.CanRead OrElse Not p.CanWrite Then Continue For
            Dim v = p.GetValue(Options)
            If v Is Nothing Then Continue For
            If IsSimple(p.PropertyType) Then
                ' Written as invariant text, so 0.5 is always "0.5". An enum is written by its
                ' name, which LoadFromXML parses back with Enum.Parse.
                opts.Add(New XElement(p.Name, Convert.ToString(v, CultureInfo.InvariantCulture)))
            Else
                ' The runtime class name goes with the JSON, so a value whose class derives from
                ' the declared property type is rebuilt as that class on load.
                opts.Add(New XElement(p.Name, New XAttribute("Type", v.GetType().FullName), ToJson(v)))
            End If
        Next
        root.Add(opts)

        ' Each selected compound is stored as JSON with its class name; LoadFromXML keys them
        ' again by their Name.
        root.Add(New XElement("Compounds",
            SelectedCompounds.Values.Select(Function(c) New XElement("Compound", New XAttribute("Type", c.GetType().FullName), ToJson(c)))))

        ' Packages are not stored as JSON. Name, tag and UniqueID go in attributes, with Nothing
        ' written as "", and PackageData holds their plain and collection properties. This is
        ' because loading first builds a fresh package through CreatePackage and then fills it.
        root.Add(New XElement("PropertyPackages",
            PropertyPackages.Values.Select(Function(pp) New XElement("PropertyPackage",
                New XAttribute("Type", pp.GetType().FullName), New XAttribute("Name", If(pp.Name, "")),
                New XAttribute("Tag", If(pp.Tag, "")), New XAttribute("UniqueID", If(pp.UniqueID, "")), PackageData(pp)))))

        ' Reactions and reaction sets are stored as JSON with class names. On load each is keyed
        ' by its ID, so two entries with the same ID leave only the later one.
        root.Add(New XElement("Reactions",
            Reactions.Values.Select(Function(r) New XElement("Reaction", New XAttribute("Type", r.GetType().FullName), ToJson(r)))))
        root.Add(New XElement("ReactionSets",
            ReactionSets.Values.Select(Function(r) New XElement("ReactionSet", New XAttribute("Type", r.GetType().FullName), ToJson(r)))))

        Dim objs As New XElement("SimulationObjects")
        ' Only values deriving from SimulationObjects_BaseClass are written, since that class
        ' supplies SaveData and LoadData. Each object is saved as its graphic's attributes plus
        ' its own Data element.
        For Each o In SimulationObjects.Values.OfType(Of SimulationObjects_BaseClass)()
            Dim g = o.GraphicObject
            ' XAttribute formats numbers and Booleans the XML way ("true", invariant digits),
            ' which matches the CInt and CBool conversions on load. ObjectType is stored as its
            ' integer, and on load that integer decides whether an AdjustGraphic or a ShapeGraphic
            ' is built.
            Dim ge As New XElement("Graphic",
                New XAttribute("Type", g.GetType().FullName), New XAttribute("ObjectType", CInt(g.ObjectType)),
                New XAttribute("Tag", If(g.Tag, "")), New XAttribute("X", g.X), New XAttribute("Y", g.Y),
                New XAttribute("Width", g.Width), New XAttribute("Height", g.Height), New XAttribute("Rotation", g.Rotation),
                New XAttribute("FlippedH", g.FlippedH), New XAttribute("FlippedV", g.FlippedV), New XAttribute("Active", g.Active))
            Dim sg = TryCast(g, ShapeGraphic)
            If sg IsNot Nothing Then
                ' Style of shape graphics. FontSize uses the "R" round-trip format, so
                ' Double.Parse on load gives back exactly the same double.
                ge.Add(New XAttribute("LineWidth", sg.LineWidth), New XAttribute("Fill", sg.Fill),
                       New XAttribute("OverrideColors", sg.OverrideColors), New XAttribute("LineColor", sg.LineColorName),
                       New XAttribute("FontSize", sg.FontSize.ToString("R", CultureInfo.InvariantCulture)))
            End If
            ' Adjust links are saved as the Names of the target graphics, because a target may not
            ' exist yet while loading. LoadFromXML resolves them in a second pass, after every
            ' graphic has been added.
            Dim ag = TryCast(g, Shapes.AdjustGraphic)
            If ag IsNot Nothing Then
                If ag.ConnectedToMv IsNot Nothing Then ge.Add(New XAttribute("ConnectedToMv", ag.ConnectedToMv.Name))
                If ag.ConnectedToCv IsNot Nothing Then ge.Add(New XAttribute("ConnectedToCv", ag.ConnectedToCv.Name))
                If ag.ConnectedToRv IsNot Nothing Then ge.Add(New XAttribute("ConnectedToRv", ag.ConnectedToRv.Name))
            End If
            objs.Add(New XElement("SimulationObject", New XAttribute("Type", o.GetType().FullName), ge, New XElement("Data", o.SaveData())))
        Next
        root.Add(objs)

        Dim links As New XElement("Connections")
        ' Each link is written once, from its source. A connection point is taken only when its
        ' connector starts at g and has a target, and only when the point is one of g's outlets or
        ' its energy connector. The same connector also sits on the target's inlet, but there
        ' AttachedFrom is not the target, so it is skipped.
        For Each g In _surface.DrawingObjects
            For Each p In AllPoints(g)
                Dim c = p.AttachedConnector
                If c Is Nothing OrElse c.AttachedFrom IsNot g OrElse c.AttachedTo Is Nothing Then Continue For
                ' FromEnergy and ToEnergy tell the loader to use the energy connector instead of
                ' the outlet or inlet at the stored index. ToEnergy is true only when the target's
                ' energy connector holds this very connector. Example: a stream feeding a heater's
                ' energy connector through ConnectObject saves FromEnergy false, ToEnergy true and
                ' ToIndex 0.
                If g.OutputConnectors.Contains(p) OrElse p Is g.EnergyConnector Then
                    links.Add(New XElement("Connection", New XAttribute("From", g.Name), New XAttribute("To", c.AttachedTo.Name),
                        New XAttribute("FromIndex", c.AttachedFromConnectorIndex), New XAttribute("ToIndex", c.AttachedToConnectorIndex),
                        New XAttribute("FromEnergy", p Is g.EnergyConnector),
                        New XAttribute("ToEnergy", c.AttachedTo.EnergyConnector IsNot Nothing AndAlso c.AttachedTo.EnergyConnector.AttachedConnector Is c),
                        New XAttribute("Energy", c.IsEnergyConnector)))
                End If
            Next
        Next
        root.Add(links)

        ' Only graphics without an Owner, such as texts and tables added through AddGraphicObject,
        ' are stored whole as JSON. Owned graphics are rebuilt from their SimulationObject
        ' entries.
        root.Add(New XElement("GraphicObjects",
            _surface.DrawingObjects.Where(Function(g) g.Owner Is Nothing).Select(
                Function(g) New XElement("GraphicObject", New XAttribute("Type", g.GetType().FullName), ToJson(g)))))

        ' The calculator is always written, but the optimization and sensitivity cases only when
        ' set. On load, an absent element leaves the current value in place.
        root.Add(New XElement("Calculator", ToJson(MobileSpreadsheet)))
        If OptimizationCase IsNot Nothing Then root.Add(New XElement("OptimizationCase", ToJson(OptimizationCase)))
        If SensitivityAnalysisCase IsNot Nothing Then root.Add(New XElement("SensitivityAnalysisCase", ToJson(SensitivityAnalysisCase)))

        Return New XDocument(root)

    End Function

    ''' <summary>The package's public read/write simple and collection members (not links to other objects).</summary>
    Private Shared Function PackageData(pp As IPropertyPackage) As XElement
        Dim data As New XElement("Data")
        For Each p In pp.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
            ' Indexers and properties that cannot be both read and written are skipped. So are
            ' Name, Tag and UniqueID (saved as attributes) and anything marked JsonIgnore. Of the
            ' rest, only simple types and IEnumerable ones such as lists and dictionaries are
            ' kept, so a property holding a single non-collection object is left out.
            If Not p.CanRead OrElse Not p.CanWrite OrElse p.GetIndexParameters().Length > 0 Then Continue For
            If p.Name = "Name" OrElse p.Name = "Tag" OrElse p.Name = "UniqueID" OrElse p.IsDefined(GetType(JsonIgnoreAttribute)) Then Continue For
            If Not IsSimple(p.PropertyType) AndAlso Not GetType(Collections.IEnumerable).IsAssignableFrom(p.PropertyType) Then Continue For
            ' A getter that throws, or a value that fails to serialize, leaves that property out
            ' of the file; a Nothing value is left out too.
            Try
                Dim v = p.GetValue(pp)
                If v IsNot Nothing Then data.Add(New XElement(p.Name, If(IsSimple(p.PropertyType), Convert.ToString(v, CultureInfo.InvariantCulture), ToJson(v))))
            Catch ex As Exception
            End Try
        Next
        Return data
    End Function

    Private Shared Sub LoadPackageData(pp As IPropertyPackage, data As XElement)
        ' Without a Data element the package keeps the values it was created with.
        If data Is Nothing Then Exit Sub
        For Each el In data.Elements()
            ' Elements are matched to public instance properties by exact name; an unknown or
            ' read-only name is ignored.
            Dim p = pp.GetType().GetProperty(el.Name.LocalName, BindingFlags.Public Or BindingFlags.Instance)
            If p Is Nothing OrElse Not p.CanWrite Then Continue For
            Try
                ' Conversion mirrors PackageData: enums come from their names, other simple types
                ' from invariant text, and everything else from JSON of the declared property
                ' type, since no class name is stored here. Any failure leaves that one property
                ' as the new package had it, and the loop moves on.
                Dim u = If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)
                Dim v As Object
                If u.IsEnum Then
                    v = [Enum].Parse(u, el.Value)
                ElseIf IsSimple(u) Then
                    v = Convert.ChangeType(el.Value, u, CultureInfo.InvariantCulture)
                Else
                    v = FromJson(el.Value, p.PropertyType)
                End If
                p.SetValue(pp, v)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>A new package of the named model from the engine's calculator, else of the saved type.</summary>
    Private Shared Function CreatePackage(typeName As String, name As String) As IPropertyPackage
        ' The engine's calculator is asked first, by display name, through
        ' GetPropPackInstance(name, False) on a new calculator instance. A missing type or method,
        ' a Nothing result or any exception falls through to creating the saved class with its
        ' parameterless constructor. That includes an error raised inside the call and wrapped by
        ' Invoke.
        Dim calcType = EngineAssembly.GetType("PortableDTL.Thermodynamics.Calculator")
        If calcType IsNot Nothing Then
            Try
                Dim m = calcType.GetMethod("GetPropPackInstance")
                If m IsNot Nothing Then
                    Dim pp = TryCast(m.Invoke(Activator.CreateInstance(calcType), {name, False}), IPropertyPackage)
                    If pp IsNot Nothing Then Return pp
                End If
            Catch ex As Exception
            End Try
        End If
        ' Nothing comes back when the class is unknown or is not an IPropertyPackage; LoadFromXML
        ' then skips that package.
        Dim t = FindType(typeName)
        If t Is Nothing Then Return Nothing
        Return TryCast(Activator.CreateInstance(t), IPropertyPackage)
    End Function

    ''' <summary>Replaces the model with the one in xdoc (call Reset first).</summary>
    Public Sub LoadFromXML(xdoc As XDocument)

        ' Sections are read in a fixed order: options, compounds, packages and reactions first,
        ' then objects with their graphics. Next come the links that look graphics up by name
        ' (adjust targets, connections), and last the free graphics and tools. Entries are only
        ' added or overwritten here, never cleared, which is why Reset is needed first.
        Dim root = xdoc.Root

        Dim opts = root.Element("Options")
        If opts IsNot Nothing Then
            For Each el In opts.Elements()
                ' Public properties are matched by exact element name. Unknown names and read-only
                ' properties are ignored, and a value that fails to convert leaves the property
                ' unchanged.
                Dim p = GetType(PortableSharedClasses.FlowsheetOptions).GetProperty(el.Name.LocalName)
                If p Is Nothing OrElse Not p.CanWrite Then Continue For
                Try
                    If IsSimple(p.PropertyType) Then
                        Dim u = If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)
                        p.SetValue(Options, If(u.IsEnum, [Enum].Parse(u, el.Value), Convert.ChangeType(el.Value, u, CultureInfo.InvariantCulture)))
                    Else
                        ' The saved class is preferred; if it cannot be found, the declared
                        ' property type is used instead.
                        Dim t = If(FindType(CStr(el.Attribute("Type"))), p.PropertyType)
                        p.SetValue(Options, FromJson(el.Value, t))
                    End If
                Catch ex As Exception
                End Try
            Next
        End If

        For Each el In root.Elements("Compounds").Elements("Compound")
            ' An unknown class name falls back to ConstantProperties. A selected compound replaces
            ' any same-named one, but the available list only gains names it lacks, so a database
            ' entry loaded by Initialize stays there.
            Dim c = DirectCast(FromJson(el.Value, If(FindType(CStr(el.Attribute("Type"))), GetType(ConstantProperties))), ICompoundConstantProperties)
            If c Is Nothing Then Continue For
            SelectedCompounds(c.Name) = c
            If Not AvailableCompounds.ContainsKey(c.Name) Then AvailableCompounds.Add(c.Name, c)
        Next

        For Each el In root.Elements("PropertyPackages").Elements("PropertyPackage")
            ' CreatePackage gets the saved class name and the package's display name.
            Dim pp = CreatePackage(CStr(el.Attribute("Type")), CStr(el.Attribute("Name")))
            If pp Is Nothing Then Continue For
            LoadPackageData(pp, el.Element("Data"))
            ' Tag and UniqueID are set after the data, so they override anything LoadPackageData
            ' did. An empty or missing value lets AddPropertyPackage make a new GUID or a "Name
            ' (n)" tag, and the package is keyed by the resulting UniqueID.
            pp.Tag = CStr(el.Attribute("Tag"))
            pp.UniqueID = CStr(el.Attribute("UniqueID"))
            AddPropertyPackage(pp)
        Next

        For Each el In root.Elements("Reactions").Elements("Reaction")
            Dim r = TryCast(FromJson(el.Value, If(FindType(CStr(el.Attribute("Type"))), GetType(Reaction))), IReaction)
            If r IsNot Nothing Then Reactions(r.ID) = r
        Next
        For Each el In root.Elements("ReactionSets").Elements("ReactionSet")
            Dim r = TryCast(FromJson(el.Value, If(FindType(CStr(el.Attribute("Type"))), GetType(ReactionSet))), IReactionSet)
            If r IsNot Nothing Then ReactionSets(r.ID) = r
        Next

        For Each el In root.Elements("SimulationObjects").Elements("SimulationObject")
            Dim t = FindType(CStr(el.Attribute("Type")))
            ' Unlike every other section, an unknown object class stops the load with an
            ' exception, and whatever was already loaded stays in place.
            If t Is Nothing Then Throw New InvalidOperationException("Unknown object type " & CStr(el.Attribute("Type")) & ".")
            Dim obj = DirectCast(Activator.CreateInstance(t), SimulationObjects_BaseClass)
            ' The object is attached to this flowsheet before it reads its data.
            obj.SetFlowsheet(Me)
            obj.LoadData(el.Element("Data").Elements().ToList())
            Dim ge = el.Element("Graphic")
            ' The graphic class follows the saved ObjectType, as in CreateObject: OT_Adjust gets
            ' an AdjustGraphic, anything else a ShapeGraphic.
            Dim ot = CType(CInt(ge.Attribute("ObjectType")), ObjectType)
            Dim x = CInt(ge.Attribute("X")), y = CInt(ge.Attribute("Y"))
            Dim go As GraphicObject = If(ot = ObjectType.OT_Adjust, New Shapes.AdjustGraphic(x, y), New ShapeGraphic(ot, x, y))
            go.Tag = CStr(ge.Attribute("Tag"))
            go.Width = CInt(ge.Attribute("Width"))
            go.Height = CInt(ge.Attribute("Height"))
            go.Rotation = CInt(ge.Attribute("Rotation"))
            go.FlippedH = CBool(ge.Attribute("FlippedH"))
            go.FlippedV = CBool(ge.Attribute("FlippedV"))
            ' Active is optional; when it is absent, the constructor's value stays.
            If ge.Attribute("Active") IsNot Nothing Then go.Active = CBool(ge.Attribute("Active"))
            Dim sg = TryCast(go, ShapeGraphic)
            ' The shape style is read only when LineWidth is present, and then all five style
            ' attributes are expected.
            If sg IsNot Nothing AndAlso ge.Attribute("LineWidth") IsNot Nothing Then
                sg.LineWidth = CInt(ge.Attribute("LineWidth"))
                sg.Fill = CBool(ge.Attribute("Fill"))
                sg.OverrideColors = CBool(ge.Attribute("OverrideColors"))
                sg.LineColorName = CStr(ge.Attribute("LineColor"))
                sg.FontSize = Double.Parse(CStr(ge.Attribute("FontSize")), CultureInfo.InvariantCulture)
            End If
            ' The graphic takes the object's Name as set by LoadData. This keeps surface lookups,
            ' the SimulationObjects key and the names used in the Connections and adjust entries
            ' in agreement.
            go.Name = obj.Name
            go.Owner = obj
            obj.GraphicObject = go
            ' The indexer is used, so a duplicate name replaces the earlier object in the
            ' dictionary.
            SimulationObjects(obj.Name) = obj
            _surface.AddObject(go)
        Next

        ' Adjust links, once every graphic exists.
        For Each el In root.Elements("SimulationObjects").Elements("SimulationObject")
            Dim ge = el.Element("Graphic")
            ' The graphic is found again through the Name element of the object's saved data,
            ' which is the name go.Name received in the first pass. Objects that are not adjusts
            ' are skipped.
            Dim name = el.Element("Data").Elements("Name").Select(Function(n) n.Value).FirstOrDefault()
            Dim ag = TryCast(_surface.FindObjectWithName(name), Shapes.AdjustGraphic)
            If ag Is Nothing Then Continue For
            If ge.Attribute("ConnectedToMv") IsNot Nothing Then ag.ConnectedToMv = _surface.FindObjectWithName(CStr(ge.Attribute("ConnectedToMv")))
            If ge.Attribute("ConnectedToCv") IsNot Nothing Then ag.ConnectedToCv = _surface.FindObjectWithName(CStr(ge.Attribute("ConnectedToCv")))
            If ge.Attribute("ConnectedToRv") IsNot Nothing Then ag.ConnectedToRv = _surface.FindObjectWithName(CStr(ge.Attribute("ConnectedToRv")))
        Next

        For Each el In root.Elements("Connections").Elements("Connection")
            ' Connections whose ends cannot be found are dropped.
            Dim f = _surface.FindObjectWithName(CStr(el.Attribute("From")))
            Dim t = _surface.FindObjectWithName(CStr(el.Attribute("To")))
            If f Is Nothing OrElse t Is Nothing Then Continue For
            Dim fi = CInt(el.Attribute("FromIndex")), ti = CInt(el.Attribute("ToIndex"))
            ' The energy flags select the energy connector; otherwise the stored index must lie
            ' inside the outlet or inlet list. Example: FromIndex 2 on an object with two outlets
            ' gives Nothing, and the link is dropped.
            Dim fp = If(CBool(el.Attribute("FromEnergy")), f.EnergyConnector, If(fi < f.OutputConnectors.Count, f.OutputConnectors(fi), Nothing))
            Dim tp = If(CBool(el.Attribute("ToEnergy")), t.EnergyConnector, If(ti < t.InputConnectors.Count, t.InputConnectors(ti), Nothing))
            If fp Is Nothing OrElse tp Is Nothing Then Continue For
            ' Attach is called directly, so unlike ConnectObject there are no IsAttached checks
            ' and no de-calculation here.
            Attach(f, fp, fi, t, tp, ti, CBool(el.Attribute("Energy")))
        Next

        For Each el In root.Elements("GraphicObjects").Elements("GraphicObject")
            Dim t = FindType(CStr(el.Attribute("Type")))
            If t Is Nothing Then Continue For
            ' Free graphics are restored whole from JSON by class name; unknown classes and values
            ' that are not GraphicObjects are skipped.
            Dim g = TryCast(FromJson(el.Value, t), GraphicObject)
            If g Is Nothing Then Continue For
            Dim tg = TryCast(g, TableGraphic)
            ' A table is linked back to this flowsheet.
            If tg IsNot Nothing Then tg.Flowsheet = Me
            _surface.AddObject(g)
        Next

        Dim calc = root.Element("Calculator")
        If calc IsNot Nothing Then
            ' The calculator replaces the one from Reset or the constructor and is pointed back to
            ' this flowsheet. Without a Calculator element, the current one stays.
            MobileSpreadsheet = DirectCast(FromJson(calc.Value, GetType(Global.PortableFlowsheetBase.MobileSpreadsheet)), Global.PortableFlowsheetBase.MobileSpreadsheet)
            MobileSpreadsheet.Flowsheet = Me
        End If
        Dim oc = root.Element("OptimizationCase")
        If oc IsNot Nothing Then OptimizationCase = DirectCast(FromJson(oc.Value, GetType(Optimization.OptimizationCase)), Optimization.OptimizationCase)
        Dim sa = root.Element("SensitivityAnalysisCase")
        If sa IsNot Nothing Then SensitivityAnalysisCase = DirectCast(FromJson(sa.Value, GetType(Optimization.SensitivityAnalysisCase)), Optimization.SensitivityAnalysisCase)

    End Sub

    ' ---- report ----

    ''' <summary>The report as lines: each object's properties in the flowsheet's units.</summary>
    Private Function GetReportLines(objects As List(Of ISimulationObject)) As List(Of String)
        ' Units and number format come from Options, so the report shows values the way the
        ' flowsheet is set to display them.
        Dim su = Options.SelectedUnitSystem
        Dim nf = Options.NumberFormat
        Dim lines As New List(Of String)
        lines.Add("Simulation Report" & If(String.IsNullOrEmpty(Options.SimulationName), "", ": " & Options.SimulationName))
        ' Local device time, in a fixed invariant format.
        lines.Add("Date: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture))
        lines.Add("System of units: " & su.Name)
        lines.Add("Compounds: " & String.Join(", ", SelectedCompounds.Keys))
        lines.Add("Property packages: " & String.Join(", ", PropertyPackages.Values.Select(Function(pp) pp.Tag)))
        For Each obj In objects
            lines.Add("")
            ' An object without a graphic is headed by its Name instead of a tag.
            Dim tag = If(obj.GraphicObject Is Nothing, obj.Name, obj.GraphicObject.Tag)
            lines.Add(tag & " (" & obj.GetDisplayName() & ")" & If(obj.Calculated, "", " - not calculated"))
            lines.Add(New String("-"c, 60))
            ' Every property the object lists is reported. A Double is formatted with
            ' Options.NumberFormat; anything else goes through Convert.ToString, which turns
            ' Nothing into an empty string.
            For Each prop In obj.GetProperties(PropertyType.ALL)
                Dim value As String
                Dim unit As String = ""
                Try
                    Dim v = obj.GetPropertyValue(prop, su)
                    value = If(TypeOf v Is Double, DirectCast(v, Double).ToString(nf), Convert.ToString(v))
                    unit = obj.GetPropertyUnit(prop, su)
                Catch ex As Exception
                    ' If reading the value or its unit throws, the line is still written with a
                    ' blank value, so one bad property does not stop the report.
                    value = ""
                End Try
                ' Fixed columns suit monospaced output: the label is padded to 40 characters and
                ' the value right-aligned in 16. Longer texts are not cut; they push the rest of
                ' the line to the right.
                lines.Add(GetTranslatedString(prop).PadRight(40) & " " & value.PadLeft(16) & " " & unit)
            Next
        Next
        Return lines
    End Function

    ''' <summary>Writes the report of the objects to the stream (left open).</summary>
    Public Sub GenerateReport(objects As List(Of ISimulationObject), format As ReportFormat, stream As IO.Stream)
        Dim lines = GetReportLines(objects)
        ' Only Text gives plain text; every other format value gives a PDF.
        If format = ReportFormat.Text Then
            ' UTF-8 without a byte-order mark, and leaveOpen True, so disposing the writer flushes
            ' it without closing the caller's stream.
            Using w As New IO.StreamWriter(stream, New UTF8Encoding(False), 4096, True)
                For Each l In lines
                    w.WriteLine(l)
                Next
            End Using
        Else
            ' A4 pages of monospaced lines.
            Dim doc As New Global.OxyPlot.PortableDocument With {.Title = "Simulation Report"}
            Const fontSize As Double = 8, margin As Double = 40, lineHeight As Double = 10
            Dim y = 0.0
            For i = 0 To lines.Count - 1
                ' i = 0 forces the first page, and the font is set again on every new page.
                If i = 0 OrElse y < margin Then
                    doc.AddPage(Global.OxyPlot.PageSize.A4, Global.OxyPlot.PageOrientation.Portrait)
                    doc.SetFont("Courier", fontSize)
                    y = doc.PageHeight - margin
                End If
                doc.DrawText(margin, y, lines(i))
                y -= lineHeight
            Next
            doc.Save(stream)
        End If
    End Sub

End Class
