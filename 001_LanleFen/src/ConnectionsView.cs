using System;
using System.Collections.Generic;
using System.Linq;
using Android.Content;
using Android.Util;
using Android.Views;
using Android.Widget;

using LanleFen.Code;

using PortableInterfaces;
using PortableInterfaces.Enums.GraphicObjects;
using PortableFlowsheetDrawing.GraphicObjects;

namespace LanleFen
{
    /// <summary>
    /// Connection editor of a flowsheet object. A unit operation gets one spinner per inlet,
    /// outlet and energy connector listing the streams of the right kind; a stream gets two,
    /// listing the unit operations it can come from and go to. Picking an item connects it at
    /// once, replacing what was connected there; the blank item disconnects.
    /// </summary>
    public class ConnectionsView : LinearLayout
    {

        public ISimulationObject SimObject = null;

        PortableFlowsheetBase.FlowsheetBase flowsheet;

        const int PanelId = 10000;

        public ConnectionsView(Context context) : base(context) { }

        public ConnectionsView(Context context, IAttributeSet attrs) : base(context, attrs) { }

        public ConnectionsView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle) { }

        public ConnectionsView(Context context, ISimulationObject selectedobject) : base(context)
        {
            SimObject = selectedobject;
            flowsheet = (PortableFlowsheetBase.FlowsheetBase)selectedobject.GetFlowsheet();
            Initialize();
        }

        void Initialize()
        {
            FocusableInTouchMode = true;

            var scroller = new ScrollView(Context);
            var panel = new LinearLayout(Context) { Orientation = Orientation.Vertical, Id = PanelId };
            scroller.AddView(panel);
            AddView(scroller);

            var go = (GraphicObject)SimObject.GraphicObject;

            Shared.CreateAndAddLabelBoxRow(this, PanelId, "CONNECTIONS: " + go.Tag);

            if (go.ObjectType == ObjectType.MaterialStream || go.ObjectType == ObjectType.EnergyStream)
            {
                AddStreamRow(go, "Inlet Object (source)", true);
                AddStreamRow(go, "Outlet Object (destination)", false);
                return;
            }

            if (go.InputConnectors.Count > 0) Shared.CreateAndAddLabelBoxRow(this, PanelId, "INLETS");
            for (int i = 0; i < go.InputConnectors.Count; i++)
            {
                AddUnitRow(go, go.InputConnectors[i], i, true, Caption(go.InputConnectors[i], "Inlet Stream", i));
            }
            if (go.OutputConnectors.Count > 0) Shared.CreateAndAddLabelBoxRow(this, PanelId, "OUTLETS");
            for (int i = 0; i < go.OutputConnectors.Count; i++)
            {
                AddUnitRow(go, go.OutputConnectors[i], i, false, Caption(go.OutputConnectors[i], "Outlet Stream", i));
            }
            if (go.EnergyConnector != null)
            {
                Shared.CreateAndAddLabelBoxRow(this, PanelId, "ENERGY");
                // An unattached energy connector points the way the flowsheet wires new units:
                // coolers and expanders give energy away, everything else takes it in.
                var link = go.EnergyConnector.AttachedConnector;
                bool inlet = link != null ? link.AttachedTo == go : !(go.ObjectType == ObjectType.OT_Cooler || go.ObjectType == ObjectType.OT_Expander);
                AddUnitRow(go, go.EnergyConnector, -1, inlet, "Energy Stream" + (inlet ? " (in)" : " (out)"));
            }
        }

        static string Caption(ConnectionPoint cp, string kind, int i)
        {
            var name = string.IsNullOrEmpty(cp.ConnectorName) ? kind + " " + (i + 1) : cp.ConnectorName;
            return cp.Type == ConType.ConEn ? name + " (energy)" : name;
        }

        /// <summary>
        /// The object on the other side of a connector, or null.
        /// </summary>
        static GraphicObject Other(GraphicObject go, ConnectionPoint cp)
        {
            if (!cp.IsAttached || cp.AttachedConnector == null) return null;
            return cp.AttachedConnector.AttachedFrom == go ? cp.AttachedConnector.AttachedTo : cp.AttachedConnector.AttachedFrom;
        }

        List<GraphicObject> Graphics()
        {
            return flowsheet.SimulationObjects.Values.Select(x => (GraphicObject)x.GraphicObject).Where(x => x != null).ToList();
        }

        /// <summary>
        /// One row of a unit operation: the streams of the connector's kind whose matching side
        /// is free, plus the one connected now. idx -1 is the energy connector.
        /// </summary>
        void AddUnitRow(GraphicObject unit, ConnectionPoint cp, int idx, bool inlet, string label)
        {
            var kind = cp.Type == ConType.ConEn ? ObjectType.EnergyStream : ObjectType.MaterialStream;
            var current = Other(unit, cp);
            var candidates = Graphics().Where(g => g.ObjectType == kind &&
                (g == current || !(inlet ? g.OutputConnectors : g.InputConnectors).Any(c => c.IsAttached))).ToList();
            candidates.Insert(0, null);
            var items = candidates.Select(g => g == null ? "" : g.Tag).ToList();

            Shared.CreateAndAddSpinnerRow(this, PanelId, label, items, candidates.IndexOf(current), (sender, e, spinner) =>
            {
                var chosen = candidates[e.Position];
                var now = Other(unit, cp);
                if (chosen == now) return;
                Change(() =>
                {
                    if (now != null)
                    {
                        if (inlet) flowsheet.DisconnectObject(now, unit); else flowsheet.DisconnectObject(unit, now);
                    }
                    if (chosen != null)
                    {
                        if (inlet) flowsheet.ConnectObject(chosen, unit, 0, idx); else flowsheet.ConnectObject(unit, chosen, idx, 0);
                    }
                }, () =>
                {
                    // Puts back the previous link when the new one is refused.
                    if (now != null && !cp.IsAttached)
                    {
                        if (inlet) flowsheet.ConnectObject(now, unit, 0, idx); else flowsheet.ConnectObject(unit, now, idx, 0);
                    }
                });
                spinner.SetSelection(Math.Max(0, candidates.IndexOf(Other(unit, cp))));
            });
        }

        /// <summary>
        /// One row of a stream: the unit operations with a free connector of the stream's kind
        /// on the matching side, plus the one connected now.
        /// </summary>
        void AddStreamRow(GraphicObject stream, string label, bool source)
        {
            var cp = source ? stream.InputConnectors.FirstOrDefault() : stream.OutputConnectors.FirstOrDefault();
            if (cp == null) return;
            bool energy = stream.ObjectType == ObjectType.EnergyStream;
            var current = Other(stream, cp);
            var candidates = Graphics().Where(g => g.ObjectType != ObjectType.MaterialStream && g.ObjectType != ObjectType.EnergyStream &&
                (g == current || FreeIndex(g, source, energy) != null)).ToList();
            candidates.Insert(0, null);
            var items = candidates.Select(g => g == null ? "" : g.Tag).ToList();

            Shared.CreateAndAddSpinnerRow(this, PanelId, label, items, candidates.IndexOf(current), (sender, e, spinner) =>
            {
                var chosen = candidates[e.Position];
                var now = Other(stream, cp);
                if (chosen == now) return;
                Change(() =>
                {
                    if (now != null)
                    {
                        if (source) flowsheet.DisconnectObject(now, stream); else flowsheet.DisconnectObject(stream, now);
                    }
                    if (chosen != null)
                    {
                        var i = FreeIndex(chosen, source, energy);
                        if (i == null) throw new InvalidOperationException(chosen.Tag + " has no free connector for this stream.");
                        if (source) flowsheet.ConnectObject(chosen, stream, i.Value, 0); else flowsheet.ConnectObject(stream, chosen, 0, i.Value);
                    }
                }, () =>
                {
                    var i = now != null && !cp.IsAttached ? FreeIndex(now, source, energy) : null;
                    if (i == null) return;
                    if (source) flowsheet.ConnectObject(now, stream, i.Value, 0); else flowsheet.ConnectObject(stream, now, 0, i.Value);
                });
                spinner.SetSelection(Math.Max(0, candidates.IndexOf(Other(stream, cp))));
            });
        }

        /// <summary>
        /// Index of a free connector of unit for a stream: an outlet when the unit is the source,
        /// else an inlet; for energy, an energy-type one in that list or -1 for the unit's own
        /// energy connector. Null when there is none.
        /// </summary>
        static int? FreeIndex(GraphicObject unit, bool unitIsSource, bool energy)
        {
            var list = unitIsSource ? unit.OutputConnectors : unit.InputConnectors;
            for (int i = 0; i < list.Count; i++)
            {
                if (!list[i].IsAttached && (list[i].Type == ConType.ConEn) == energy) return i;
            }
            if (energy && unit.EnergyConnector != null && !unit.EnergyConnector.IsAttached) return -1;
            return null;
        }

        void Change(Action change, Action undo)
        {
            try
            {
                change();
            }
            catch (Exception ex)
            {
                try { undo(); } catch (Exception) { }
                Toast.MakeText(Context, "Error: " + ex.Message, ToastLength.Long).Show();
            }
            flowsheet.UpdateInterface();
        }
    }
}
