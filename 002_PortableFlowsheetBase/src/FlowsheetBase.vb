''' <summary>
''' The flowsheet model: simulation objects and their graphics, compounds, property packages,
''' reactions, options and tools. The app's Flowsheet derives from it and adds what needs the
''' phone (the main view, redraws, messages as toasts).
''' </summary>
Partial Public Class FlowsheetBase
    Implements IFlowsheet

    ''' <summary>True while batch runs (analysis, benchmark) want no error pop-ups.</summary>
    Public supressmessages As Boolean = False

    ''' <summary>
    ''' Created once in the constructor and never replaced, so every drawn graphic lives here. A
    ''' simulation object's graphic has the same Name as the object's key in SimulationObjects.
    ''' </summary>
    Private _surface As Global.PortableFlowsheetBase.FlowsheetSurface

    Public Property Options As New PortableSharedClasses.FlowsheetOptions

    ''' <summary>
    ''' The interface sees the same instance as Options, so setting either one replaces both.
    ''' </summary>
    Public Property FlowsheetOptions As PortableSharedClasses.FlowsheetOptions Implements IFlowsheet.FlowsheetOptions
        Get
            Return Options
        End Get
        Set(value As PortableSharedClasses.FlowsheetOptions)
            Options = value
        End Set
    End Property

    ''' <summary>
    ''' Keyed by object Name (a prefix plus a GUID, set by CreateObject), not by the visible tag;
    ''' tag lookups scan the values.
    ''' </summary>
    Public ReadOnly Property SimulationObjects As New Dictionary(Of String, ISimulationObject) Implements IFlowsheet.SimulationObjects
    Public ReadOnly Property SelectedCompounds As New Dictionary(Of String, ICompoundConstantProperties) Implements IFlowsheet.SelectedCompounds
    ''' <summary>
    ''' Filled by Initialize from the compound database and by LoadFromXML; Reset leaves it
    ''' untouched.
    ''' </summary>
    Public ReadOnly Property AvailableCompounds As New Dictionary(Of String, ICompoundConstantProperties) Implements IFlowsheet.AvailableCompounds
    ''' <summary>Keyed by the package's UniqueID.</summary>
    Public ReadOnly Property PropertyPackages As New Dictionary(Of String, IPropertyPackage) Implements IFlowsheet.PropertyPackages
    Public ReadOnly Property ReactionSets As New Dictionary(Of String, IReactionSet) Implements IFlowsheet.ReactionSets
    Public ReadOnly Property Reactions As New Dictionary(Of String, IReaction) Implements IFlowsheet.Reactions

    Public Property OptimizationCase As Optimization.OptimizationCase
    Public Property SensitivityAnalysisCase As Optimization.SensitivityAnalysisCase
    Public Property MobileSpreadsheet As Global.PortableFlowsheetBase.MobileSpreadsheet

    Public ReadOnly Property FlowsheetSurface As Global.PortableFlowsheetBase.FlowsheetSurface
        Get
            Return _surface
        End Get
    End Property

    ''' <summary>
    ''' Runs once, before the type is first used, and installs a static hook on TableGraphic. For a
    ''' calculator expression id, the hook returns the name, the value in the flowsheet's number
    ''' format and an empty unit. It returns Nothing when the flowsheet is not a FlowsheetBase or
    ''' the id is not a key of SimpleExpressions.
    ''' </summary>
    Shared Sub New()
        ' Property tables show calculator expressions through this hook.
        TableGraphic.ExpressionRow =
            Function(fs As IFlowsheet, id As String) As String()
                Dim f = TryCast(fs, FlowsheetBase)
                If f Is Nothing OrElse Not f.MobileSpreadsheet.SimpleExpressions.ContainsKey(id) Then Return Nothing
                Dim se = f.MobileSpreadsheet.SimpleExpressions(id)
                Return {se.Name, se.CurrentValue.ToString(f.Options.NumberFormat), ""}
            End Function
    End Sub

    ''' <summary>
    ''' Both the surface and the calculator are built around this flowsheet; Reset later replaces
    ''' the calculator but keeps the surface.
    ''' </summary>
    Public Sub New()
        _surface = New Global.PortableFlowsheetBase.FlowsheetSurface(Me)
        MobileSpreadsheet = New Global.PortableFlowsheetBase.MobileSpreadsheet(Me)
    End Sub

    ''' <summary>Loads the compound database into AvailableCompounds (off the calling thread) and gives each object type its default visible properties.</summary>
    Public Async Function Initialize() As Task
        ' The database is read on a thread-pool thread. The loop after the await only adds names
        ' not yet present, so compounds already there keep their entries.
        Dim comps = Await Task.Run(Function() ConstantProperties.LoadDefaultDatabase())
        For Each c In comps
            If Not AvailableCompounds.ContainsKey(c.Name) Then AvailableCompounds.Add(c.Name, c)
        Next
        AddDefaultProperties()
    End Function

    ''' <summary>Empties the model (a new simulation); the available compounds stay.</summary>
    Public Overridable Sub Reset()
        ' Everything except AvailableCompounds and the surface object itself is emptied or
        ' replaced. Options is replaced whole, so the visible properties AddDefaultProperties
        ' wrote into the old instance go with it.
        SimulationObjects.Clear()
        SelectedCompounds.Clear()
        PropertyPackages.Clear()
        Reactions.Clear()
        ReactionSets.Clear()
        _surface.SelectedObject = Nothing
        _surface.DrawingObjects.Clear()
        Options = New PortableSharedClasses.FlowsheetOptions
        MobileSpreadsheet = New Global.PortableFlowsheetBase.MobileSpreadsheet(Me)
        OptimizationCase = Nothing
        SensitivityAnalysisCase = Nothing
    End Sub

    ''' <summary>Gives each object type the first few of its properties as visible ones, where it has none.</summary>
    Public Sub AddDefaultProperties()
        ' Every concrete public class in the engine assembly that implements ISimulationObject and
        ' has a parameterless constructor is considered.
        For Each t In EngineAssembly.GetTypes()
            If t.IsAbstract OrElse Not t.IsPublic OrElse Not GetType(ISimulationObject).IsAssignableFrom(t) Then Continue For
            If t.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For
            ' A non-empty list, whether set by the user or loaded with the options, is never
            ' overwritten. The key is the class's short name.
            If Options.VisibleProperties.ContainsKey(t.Name) AndAlso Options.VisibleProperties(t.Name).Count > 0 Then Continue For
            Dim props As List(Of String)
            Try
                ' A throwaway instance, attached to this flowsheet, only serves to ask for its
                ' property list; any failure skips that class.
                Dim o = DirectCast(Activator.CreateInstance(t), ISimulationObject)
                o.SetFlowsheet(Me)
                props = o.GetProperties(PropertyType.ALL).ToList()
            Catch ex As Exception
                Continue For
            End Try
            If props.Count = 0 Then Continue For
            ' MaterialStream gets its first four properties and other classes their first three,
            ' or fewer when they have fewer. An empty list is never stored.
            Options.VisibleProperties(t.Name) = props.Take(If(t Is GetType(MaterialStream), 4, 3)).ToList()
        Next
    End Sub

    ''' <summary>Asks for a redraw.</summary>
    Public Overridable Sub UpdateInterface()
        ' With no view attached, the callback is Nothing and nothing happens.
        Dim cb = _surface.InvalidateCallback
        If cb IsNot Nothing Then cb.Invoke()
    End Sub

    ''' <summary>Shows a message to the user: the app's Flowsheet shows it on the phone.</summary>
    Public Overridable Sub ShowMessage(text As String, mtype As IFlowsheet.MessageType) Implements IFlowsheet.ShowMessage
    End Sub

    ''' <summary>The label for a key from the Properties resource, then Strings, else the key itself.</summary>
    Public Function GetTranslatedString(text As String) As String Implements IFlowsheet.GetTranslatedString
        ' Nothing or empty text comes back unchanged.
        If String.IsNullOrEmpty(text) Then Return text
        ' Compound properties are keyed "PROP_XX_n/compound".
        Dim parts = text.Split("/"c)
        ' Only the part before the first slash is looked up. The compound name after it is kept
        ' verbatim, and anything after a second slash is dropped. Example: "PROP_MS_0/Water"
        ' becomes the label for PROP_MS_0 followed by " / Water". When the key has no label, the
        ' whole text is returned as given.
        Dim label = Lookup(parts(0))
        If label Is Nothing Then Return text
        Return If(parts.Length > 1, label & " / " & parts(1), label)
    End Function

    Private Shared Function Lookup(key As String) As String
        ' Properties is tried before Strings, and an empty string counts as missing. A missing
        ' resource file is skipped; other exceptions are not caught.
        For Each rm In {Properties.ResourceManager, Strings.ResourceManager}
            Try
                Dim s = rm.GetString(key)
                If Not String.IsNullOrEmpty(s) Then Return s
            Catch ex As Resources.MissingManifestResourceException
            End Try
        Next
        Return Nothing
    End Function

    Public Function GetSurface() As Object Implements IFlowsheet.GetSurface
        Return _surface
    End Function

    ' ---- objects ----

    ''' <summary>Engine class name and tag prefix for each object type that is a simulation object.</summary>
    Private Shared ReadOnly ObjectClasses As New Dictionary(Of ObjectType, String()) From {
        {ObjectType.MaterialStream, {"MaterialStream", "MSTR"}},
        {ObjectType.EnergyStream, {"EnergyStream", "ESTR"}},
        {ObjectType.Mixer, {"Mixer", "MIX"}},
        {ObjectType.Splitter, {"Splitter", "SPLT"}},
        {ObjectType.Heater, {"HeaterCooler", "HEAT"}},
        {ObjectType.OT_Cooler, {"HeaterCooler", "COOL"}},
        {ObjectType.Pump, {"Pump", "PUMP"}},
        {ObjectType.Valve, {"Valve", "VALV"}},
        {ObjectType.Vessel, {"Separator", "SEP"}},
        {ObjectType.ExpanderCompressor, {"AdiabaticExpanderCompressor", "CMPR"}},
        {ObjectType.OT_Expander, {"AdiabaticExpanderCompressor", "EXPN"}},
        {ObjectType.HeatExchanger, {"HeatExchanger", "HX"}},
        {ObjectType.ShortcutColumn, {"ShortcutColumn", "SCOL"}},
        {ObjectType.DistillationColumn, {"DistillationColumn", "DCOL"}},
        {ObjectType.AbsorptionColumn, {"AbsorptionColumn", "ACOL"}},
        {ObjectType.ComponentSeparator, {"ComponentSeparator", "CSEP"}},
        {ObjectType.SeparatorSectionSeparation, {"SolidsSeparator", "SSEP"}},
        {ObjectType.SolidSeparator, {"SolidsSeparator", "SSEP"}},
        {ObjectType.Pipe, {"Pipe", "PIPE"}},
        {ObjectType.Recycle, {"Recycle", "REC"}},
        {ObjectType.OT_Reciclo, {"Recycle", "REC"}},
        {ObjectType.OT_Adjust, {"Adjust", "ADJ"}},
        {ObjectType.ConversionReactor, {"Reactor_Conversion", "RC"}},
        {ObjectType.EquilibriumReactor, {"Reactor_Equilibrium", "RE"}},
        {ObjectType.GibbsReactor, {"Reactor_Gibbs", "RG"}},
        {ObjectType.CSTR, {"Reactor_CSTR", "CSTR"}},
        {ObjectType.PFR, {"Reactor_PFR", "PFR"}}
    }

    ''' <summary>
    ''' The assembly holding SimulationObjects_BaseClass; FindType, CreatePackage, EngineClass and
    ''' AddDefaultProperties search it.
    ''' </summary>
    Private Shared ReadOnly Property EngineAssembly As Assembly
        Get
            Return GetType(SimulationObjects_BaseClass).Assembly
        End Get
    End Property

    Private Shared Function EngineClass(t As ObjectType) As Type
        ' Only ObjectTypes listed in ObjectClasses can be built, so a text or table type throws
        ' ArgumentException. Several ObjectTypes share one class: Heater and OT_Cooler both build
        ' HeaterCooler, and the graphic's ObjectType is what tells them apart.
        If Not ObjectClasses.ContainsKey(t) Then Throw New ArgumentException("Not a simulation object type: " & t.ToString())
        Dim name = ObjectClasses(t)(0)
        ' The class is matched by short name, ignoring namespace, and must be a concrete subclass
        ' of SimulationObjects_BaseClass. GetTypes is scanned on every call, and the first match
        ' wins.
        Dim found = EngineAssembly.GetTypes().FirstOrDefault(
            Function(x) x.Name = name AndAlso Not x.IsAbstract AndAlso GetType(SimulationObjects_BaseClass).IsAssignableFrom(x))
        If found Is Nothing Then Throw New NotSupportedException("The engine has no " & name & " object.")
        Return found
    End Function

    ''' <summary>A free tag of the form PREFIX-001.</summary>
    Private Function NewTag(t As ObjectType) As String
        ' Types without an entry use the prefix OBJ.
        Dim prefix = If(ObjectClasses.ContainsKey(t), ObjectClasses(t)(1), "OBJ")
        ' Tags of every drawn graphic count as taken, texts and tables included.
        Dim tags = New HashSet(Of String)(_surface.DrawingObjects.Select(Function(g) g.Tag))
        Dim n = 1
        ' The lowest free number is used, so gaps get filled: with MIX-001 and MIX-003 present,
        ' the next mixer gets MIX-002. The "000" format pads to three digits and simply grows past
        ' 999.
        Do While tags.Contains(prefix & "-" & n.ToString("000"))
            n += 1
        Loop
        Return prefix & "-" & n.ToString("000")
    End Function

    ''' <summary>Creates a simulation object of type t with its graphic at (x, y); returns its Name.</summary>
    Public Function AddObject(t As ObjectType, xcoord As Integer, ycoord As Integer, tag As String) As String Implements IFlowsheet.AddObject
        Dim obj = CreateObject(t, xcoord, ycoord, tag)
        ' AddObjectsWithStreams: 1 adds streams to any object that is not a stream, recycles and
        ' adjusts included; 2 adds them only to unit operations; any other value adds none.
        Dim mode = Options.AddObjectsWithStreams
        If t <> ObjectType.MaterialStream AndAlso t <> ObjectType.EnergyStream AndAlso
           (mode = 1 OrElse (mode = 2 AndAlso IsUnitOperation(t))) Then
            AddConnectedStreams(obj.GraphicObject)
        End If
        Return obj.Name
    End Function

    Private Function CreateObject(t As ObjectType, x As Integer, y As Integer, tag As String) As SimulationObjects_BaseClass
        Dim obj = DirectCast(Activator.CreateInstance(EngineClass(t)), SimulationObjects_BaseClass)
        ' The name prefix follows the stream kind, and a new GUID keeps each name distinct for the
        ' dictionary Add below.
        obj.Name = If(t = ObjectType.MaterialStream, "MAT-", If(t = ObjectType.EnergyStream, "EN-", "UO-")) & Guid.NewGuid().ToString()
        Dim go As GraphicObject = If(t = ObjectType.OT_Adjust, New AdjustGraphic(x, y), New ShapeGraphic(t, x, y))
        go.Name = obj.Name
        ' An empty tag is replaced by the next free PREFIX-nnn.
        go.Tag = If(String.IsNullOrEmpty(tag), NewTag(t), tag)
        go.Owner = obj
        obj.GraphicObject = go
        obj.SetFlowsheet(Me)
        ' A new material stream gets every compound selected so far, keeping its list equal to
        ' SelectedCompounds; AddCompound keeps existing streams in step afterwards.
        Dim ms = TryCast(obj, MaterialStream)
        If ms IsNot Nothing Then
            For Each kv In SelectedCompounds
                ms.AddCompound(kv.Key, kv.Value)
            Next
        End If
        ' Registered in the dictionary and on the surface under the same Name.
        SimulationObjects.Add(obj.Name, obj)
        _surface.AddObject(go)
        Return obj
    End Function

    ''' <summary>
    ''' Streams, recycles and adjusts are not unit operations; any other type counts as one only if
    ''' it has an engine class.
    ''' </summary>
    Private Shared Function IsUnitOperation(t As ObjectType) As Boolean
        Select Case t
            Case ObjectType.MaterialStream, ObjectType.EnergyStream, ObjectType.Recycle, ObjectType.OT_Reciclo, ObjectType.OT_Adjust
                Return False
            Case Else
                Return ObjectClasses.ContainsKey(t)
        End Select
    End Function

    ''' <summary>Adds an inlet and an outlet material stream, and an energy stream on the energy connector, all connected.</summary>
    Private Sub AddConnectedStreams(go As GraphicObject)
        ' An inlet stream is added only when the first inlet is a material inlet (ConIn). It sits
        ' 60 left of the unit, at half the unit's height less 10. Example: a unit at (100, 200)
        ' with height 40 gets its inlet stream at (40, 210). The outlet stream goes 40 right of
        ' the unit's right edge.
        If go.InputConnectors.Count > 0 AndAlso go.InputConnectors(0).Type = ConType.ConIn Then
            Dim sin = CreateObject(ObjectType.MaterialStream, go.X - 60, go.Y + go.Height \ 2 - 10, "")
            ConnectObject(sin.GraphicObject, go, 0, 0)
        End If
        If go.OutputConnectors.Count > 0 AndAlso go.OutputConnectors(0).Type = ConType.ConOut Then
            Dim sout = CreateObject(ObjectType.MaterialStream, go.X + go.Width + 40, go.Y + go.Height \ 2 - 10, "")
            ConnectObject(go, sout.GraphicObject, 0, 0)
        End If
        ' The energy stream sits 40 below the unit. Coolers and expanders send energy out to it;
        ' every other unit receives energy from it.
        If go.EnergyConnector IsNot Nothing Then
            Dim es = CreateObject(ObjectType.EnergyStream, go.X + go.Width \ 2 - 10, go.Y + go.Height + 40, "")
            If go.ObjectType = ObjectType.OT_Cooler OrElse go.ObjectType = ObjectType.OT_Expander Then
                ConnectObject(go, es.GraphicObject, 0, 0)
            Else
                ConnectObject(es.GraphicObject, go, 0, 0)
            End If
        End If
    End Sub

    ''' <summary>Adds a text or table graphic (not a simulation object).</summary>
    Public Sub AddGraphicObject(obj As IGraphicObject) Implements IFlowsheet.AddGraphicObject
        ' The cast fails for an object that is not a GraphicObject. A graphic without a name gets
        ' a GUID. It is not added to SimulationObjects and no Owner is set here, which is how
        ' SaveToXML comes to store it under GraphicObjects.
        Dim go = DirectCast(obj, GraphicObject)
        If String.IsNullOrEmpty(go.Name) Then go.Name = Guid.NewGuid().ToString()
        Dim table = TryCast(go, TableGraphic)
        If table IsNot Nothing AndAlso table.Flowsheet Is Nothing Then table.Flowsheet = Me
        _surface.AddObject(go)
    End Sub

    Public Sub AddPropertyPackage(obj As IPropertyPackage) Implements IFlowsheet.AddPropertyPackage
        ' A package without a UniqueID gets a GUID. A package without a tag gets its name plus its
        ' future position: with two packages present, a new one named PR becomes "PR (3)". Because
        ' the indexer is used, a package with an existing UniqueID replaces the old one.
        If String.IsNullOrEmpty(obj.UniqueID) Then obj.UniqueID = Guid.NewGuid().ToString()
        If String.IsNullOrEmpty(obj.Tag) Then obj.Tag = obj.Name & " (" & (PropertyPackages.Count + 1).ToString() & ")"
        obj.Flowsheet = Me
        PropertyPackages(obj.UniqueID) = obj
    End Sub

    ''' <summary>Selects a compound: adds it to SelectedCompounds and to every material stream.</summary>
    Public Sub AddCompound(name As String)
        ' Selecting a compound twice does nothing. A name missing from AvailableCompounds throws
        ' KeyNotFoundException before anything changes.
        If SelectedCompounds.ContainsKey(name) Then Exit Sub
        SelectedCompounds.Add(name, AvailableCompounds(name))
        ' Existing material streams gain the compound here; streams created later get it from
        ' CreateObject.
        For Each ms In SimulationObjects.Values.OfType(Of MaterialStream)()
            ms.AddCompound(name, SelectedCompounds(name))
        Next
    End Sub

    ' ---- connections ----

    Private Shared Function IsStream(g As GraphicObject) As Boolean
        Return g.ObjectType = ObjectType.MaterialStream OrElse g.ObjectType = ObjectType.EnergyStream
    End Function

    ''' <summary>
    ''' Links outlet fromIdx of gobjFrom to inlet toIdx of gobjTo. An energy stream feeding a
    ''' unit goes to the unit's energy connector (or to an energy-type inlet at toIdx); a unit
    ''' feeding an energy stream leaves from its energy connector (or an energy-type outlet).
    ''' </summary>
    Public Sub ConnectObject(gobjFrom As IGraphicObject, gobjTo As IGraphicObject, Optional fromIdx As Integer = 0, Optional toIdx As Integer = 0)
        Dim f = DirectCast(gobjFrom, GraphicObject)
        Dim t = DirectCast(gobjTo, GraphicObject)
        ' Both ends are cast to GraphicObject. An object cannot link to itself, and exactly one
        ' end must be a stream, so stream-to-stream and unit-to-unit links are refused.
        If f Is t Then Throw New InvalidOperationException("An object cannot be connected to itself.")
        If IsStream(f) = IsStream(t) Then Throw New InvalidOperationException("Connections go from a stream to a unit or from a unit to a stream.")
        ' The link counts as an energy link when either end is an energy stream.
        Dim energy = f.ObjectType = ObjectType.EnergyStream OrElse t.ObjectType = ObjectType.EnergyStream

        ' Only the unit end of an energy link uses energy points. Example, energy stream to
        ' heater: the stream side gets its outlet at fromIdx. The heater side gets its inlet at
        ' toIdx if that is an energy-type point, and its energy connector otherwise.
        Dim fp = PickPoint(f.OutputConnectors, f.EnergyConnector, fromIdx, energy AndAlso Not IsStream(f))
        Dim tp = PickPoint(t.InputConnectors, t.EnergyConnector, toIdx, energy AndAlso Not IsStream(t))
        If fp Is Nothing OrElse tp Is Nothing Then Throw New InvalidOperationException("No such connector on " & If(fp Is Nothing, f.Tag, t.Tag) & ".")
        ' Every check throws before anything is attached, so a refused link leaves the flowsheet
        ' unchanged.
        If fp.IsAttached Then Throw New InvalidOperationException("The connector of " & f.Tag & " is already in use.")
        If tp.IsAttached Then Throw New InvalidOperationException("The connector of " & t.Tag & " is already in use.")

        ' A link on an energy connector stores index 0. SaveToXML therefore writes FromEnergy and
        ' ToEnergy flags, so the loader does not mistake it for outlet or inlet 0.
        Dim fi = If(fp Is f.EnergyConnector, 0, f.OutputConnectors.IndexOf(fp))
        Dim ti = If(tp Is t.EnergyConnector, 0, t.InputConnectors.IndexOf(tp))
        Attach(f, fp, fi, t, tp, ti, energy)
        ' The target's feed has changed, so the target and everything downstream of it are marked
        ' not calculated.
        DeCalculateFrom(t)
    End Sub

    ''' <summary>The connector to use: for an energy link on a unit, an energy-type one at idx or the energy connector.</summary>
    Private Shared Function PickPoint(list As List(Of ConnectionPoint), en As ConnectionPoint, idx As Integer, energyOnUnit As Boolean) As ConnectionPoint
        ' An index outside the list gives Nothing, which ConnectObject reports as "No such
        ' connector".
        Dim atIdx = If(idx >= 0 AndAlso idx < list.Count, list(idx), Nothing)
        If energyOnUnit Then
            ' For the unit end of an energy link, the result is an energy-type point at idx, else
            ' the energy connector. That connector is Nothing on units without one.
            If atIdx IsNot Nothing AndAlso atIdx.Type = ConType.ConEn Then Return atIdx
            Return en
        End If
        ' A material link may not use an energy-type point.
        If atIdx IsNot Nothing AndAlso atIdx.Type = ConType.ConEn Then Return Nothing
        Return atIdx
    End Function

    Private Shared Sub Attach(f As GraphicObject, fp As ConnectionPoint, fi As Integer, t As GraphicObject, tp As ConnectionPoint, ti As Integer, energy As Boolean)
        ' One Connector object is shared by both points, so SaveToXML, DeCalculateFrom and
        ' DisconnectObject can find the other end from either side. No check is made here for
        ' points already in use.
        Dim link As New Connector(f, t, fi, ti, energy)
        fp.IsAttached = True
        fp.AttachedConnector = link
        tp.IsAttached = True
        tp.AttachedConnector = link
    End Sub

    Private Shared Function AllPoints(g As GraphicObject) As IEnumerable(Of ConnectionPoint)
        ' Inlets, then outlets, then the energy connector if there is one; the connection walks in
        ' this class all go through this list.
        Dim pts = g.InputConnectors.Concat(g.OutputConnectors)
        If g.EnergyConnector IsNot Nothing Then pts = pts.Concat({g.EnergyConnector})
        Return pts
    End Function

    ''' <summary>Removes every link between the two objects, on both sides.</summary>
    Public Sub DisconnectObject(gobjFrom As IGraphicObject, gobjTo As IGraphicObject)
        Dim f = DirectCast(gobjFrom, GraphicObject)
        Dim t = DirectCast(gobjTo, GraphicObject)
        ' The points of both objects are checked, and a link between them is cleared whichever way
        ' it runs. ToList takes a snapshot before the points are changed.
        For Each p In AllPoints(f).Concat(AllPoints(t)).ToList()
            Dim link = p.AttachedConnector
            If link Is Nothing Then Continue For
            If (link.AttachedFrom Is f AndAlso link.AttachedTo Is t) OrElse (link.AttachedFrom Is t AndAlso link.AttachedTo Is f) Then
                p.IsAttached = False
                p.AttachedConnector = Nothing
            End If
        Next
        ' Both ends, and everything downstream of them, are marked not calculated.
        DeCalculateFrom(t)
        DeCalculateFrom(f)
    End Sub

    ''' <summary>Marks an object and everything downstream of it as not calculated.</summary>
    Private Sub DeCalculateFrom(g As GraphicObject)
        ' Depth-first walk with an explicit stack; the seen set stops it from circling forever
        ' around recycle loops. Example: A to S1 to B to S2 back to A visits each of the four once
        ' and stops when A comes up again.
        Dim todo As New Stack(Of GraphicObject)
        Dim seen As New HashSet(Of GraphicObject)
        todo.Push(g)
        Do While todo.Count > 0
            Dim x = todo.Pop()
            If Not seen.Add(x) Then Continue Do
            ' Graphics without an Owner, such as texts, are passed through without a DeCalculate.
            If x.Owner IsNot Nothing Then x.Owner.DeCalculate()
            For Each p In AllPoints(x)
                ' Only links where x is the source are followed, so the walk goes downstream only.
                If p.AttachedConnector IsNot Nothing AndAlso p.AttachedConnector.AttachedFrom Is x AndAlso p.AttachedConnector.AttachedTo IsNot Nothing Then
                    todo.Push(p.AttachedConnector.AttachedTo)
                End If
            Next
        Loop
    End Sub

    ' ---- lookups ----

    ''' <summary>The object behind the surface's selection (tag = ""), or the object with that tag.</summary>
    Public Function GetSelectedFlowsheetSimulationObject(tag As String) As ISimulationObject Implements IFlowsheet.GetSelectedFlowsheetSimulationObject
        ' A non-empty tag overrides the selection entirely.
        If Not String.IsNullOrEmpty(tag) Then Return GetFlowsheetSimulationObject(tag)
        Dim sel = _surface.SelectedObject
        If sel Is Nothing Then Return Nothing
        Dim obj As ISimulationObject = Nothing
        ' The selection is matched by graphic Name; a selected text or table is not in
        ' SimulationObjects, so the result is Nothing.
        If SimulationObjects.TryGetValue(sel.Name, obj) Then Return obj
        Return Nothing
    End Function

    Public Function GetFlowsheetSimulationObject(tag As String) As ISimulationObject Implements IFlowsheet.GetFlowsheetSimulationObject
        ' A linear scan: with duplicate tags the first in dictionary order wins, and Nothing comes
        ' back when no object has the tag.
        Return SimulationObjects.Values.FirstOrDefault(Function(o) o.GraphicObject IsNot Nothing AndAlso o.GraphicObject.Tag = tag)
    End Function

    ' ---- clone / delete / status ----

    ''' <summary>A copy of the object (same data, new name and tag), unconnected, drawn beside the original.</summary>
    Public Function CloneObject(gobj As IGraphicObject) As ISimulationObject
        ' Throws KeyNotFoundException when the graphic belongs to no simulation object.
        Dim orig = DirectCast(SimulationObjects(gobj.Name), SimulationObjects_BaseClass)
        Dim og = orig.GraphicObject
        Dim c = orig.Clone()
        Dim t = og.ObjectType
        ' The clone gets a fresh name and a new graphic 30 right and 30 down from the original.
        ' Size, rotation, flips and shape style are copied, and the tag is the next free one.
        c.Name = If(t = ObjectType.MaterialStream, "MAT-", If(t = ObjectType.EnergyStream, "EN-", "UO-")) & Guid.NewGuid().ToString()
        Dim go As GraphicObject = If(t = ObjectType.OT_Adjust, New AdjustGraphic(og.X + 30, og.Y + 30), New ShapeGraphic(t, og.X + 30, og.Y + 30))
        go.Width = og.Width
        go.Height = og.Height
        go.Rotation = og.Rotation
        go.FlippedH = og.FlippedH
        go.FlippedV = og.FlippedV
        Dim os = TryCast(og, ShapeGraphic), ns = TryCast(go, ShapeGraphic)
        If os IsNot Nothing AndAlso ns IsNot Nothing Then
            ns.LineWidth = os.LineWidth
            ns.Fill = os.Fill
            ns.OverrideColors = os.OverrideColors
            ns.LineColor = os.LineColor
            ns.FontSize = os.FontSize
        End If
        go.Name = c.Name
        go.Tag = NewTag(t)
        go.Owner = c
        c.GraphicObject = go
        c.SetFlowsheet(Me)
        ' The clone is detached from any adjust the original takes part in and starts not
        ' calculated. No Attach is made, so it also starts unconnected.
        c.IsAdjustAttached = False
        c.AttachedAdjustId = ""
        c.AdjustVarType = AdjustVarType.None
        c.DeCalculate()
        SimulationObjects.Add(c.Name, c)
        _surface.AddObject(go)
        Return c
    End Function

    ''' <summary>Removes the object (or text/table) with its connections and clears the selection.</summary>
    Public Sub DeleteSelectedObject(sender As Object, e As EventArgs, gobj As IGraphicObject, Optional confirmation As Boolean = True, Optional triggercalc As Boolean = False) Implements IFlowsheet.DeleteSelectedObject
        If gobj Is Nothing Then Exit Sub
        Dim go = DirectCast(gobj, GraphicObject)
        ' The downstream targets are collected while the links still exist, so they can be marked
        ' not calculated after the removal.
        Dim downstream = AllPoints(go).Where(Function(p) p.AttachedConnector IsNot Nothing AndAlso p.AttachedConnector.AttachedFrom Is go).
                         Select(Function(p) p.AttachedConnector.AttachedTo).Where(Function(x) x IsNot Nothing).ToList()
        ' Texts and tables skip this block and are only removed from the surface.
        If SimulationObjects.ContainsKey(go.Name) Then
            Dim obj = SimulationObjects(go.Name)
            ' Links to and from an adjust that involves this object.
            For Each o In SimulationObjects.Values
                ' Objects whose AttachedAdjustId names the deleted object lose their adjust link,
                ' so deleting an adjust frees the variables it controlled.
                If o.IsAdjustAttached AndAlso o.AttachedAdjustId = obj.Name Then
                    o.IsAdjustAttached = False
                    o.AttachedAdjustId = ""
                    o.AdjustVarType = AdjustVarType.None
                End If
            Next
            ' Adjust graphics that pointed at the deleted graphic lose that pointer, and tables
            ' stop listing the deleted object.
            For Each ag In _surface.DrawingObjects.OfType(Of AdjustGraphic)()
                If ag.ConnectedToMv Is go Then ag.ConnectedToMv = Nothing
                If ag.ConnectedToCv Is go Then ag.ConnectedToCv = Nothing
                If ag.ConnectedToRv Is go Then ag.ConnectedToRv = Nothing
            Next
            For Each tg In _surface.DrawingObjects.OfType(Of TableGraphic)()
                tg.VisibleProperties.Remove(go.Name)
            Next
            SimulationObjects.Remove(go.Name)
        End If
        _surface.RemoveObject(go)
        ' The selection is cleared whatever was deleted.
        _surface.SelectedObject = Nothing
        For Each d In downstream
            DeCalculateFrom(d)
        Next
        ' With triggercalc the flowsheet is solved at once, which can throw an AggregateException.
        If triggercalc Then RequestCalculation()
    End Sub

    ''' <summary>
    ''' An object counts as calculated only when everything feeding it is: a not-calculated
    ''' object makes everything downstream not calculated. Then redraws.
    ''' </summary>
    Public Sub CheckStatus() Implements IFlowsheet.CheckStatus
        ' Works on a snapshot, and each not-calculated object spreads its state downstream. The
        ' result does not depend on the order in which objects come.
        For Each obj In SimulationObjects.Values.ToList()
            Dim go = TryCast(obj.GraphicObject, GraphicObject)
            If go IsNot Nothing AndAlso Not obj.Calculated Then DeCalculateFrom(go)
        Next
        UpdateInterface()
    End Sub

    ' ---- solving ----

    ''' <summary>
    ''' Runs the calculator first when it is active and set to update before solving, then
    ''' solves the flowsheet (synchronously). Errors come as an AggregateException.
    ''' </summary>
    Public Sub RequestCalculation()
        Try
            ' The calculator runs only when both Active and UpdateBeforeSolving are set. If it
            ' fails, the error is wrapped in an AggregateException and the solver is not run.
            If MobileSpreadsheet.Active AndAlso MobileSpreadsheet.UpdateBeforeSolving Then
                Try
                    MobileSpreadsheet.Run()
                Catch ex As Exception
                    Throw New AggregateException(ex)
                End Try
            End If
            ' Solving uses the shared cancellation token from the global settings, and exceptions
            ' from the solver pass through as it throws them.
            PortableFlowsheetSolver.FlowsheetSolver.SolveFlowsheet(Me, PortableGlobalSettings.Settings.TaskCancellationTokenSource.Token)
        Finally
            ' The redraw happens on success and on failure alike.
            UpdateInterface()
        End Try
    End Sub

End Class
