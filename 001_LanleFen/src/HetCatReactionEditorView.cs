/*
 * Builds a scrolling form whose rows edit the reaction clone rx. Each row's callback writes
 * straight into rx as the user edits. The stoichiometry, order and phase rows come from the static
 * helpers of ConversionReactionEditorView. Next come the reaction basis, the forward A and E of k
 * = A exp(-E/RT), and spinners for the concentration or pressure unit and the rate unit.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Content;
using Android.Util;
using Android.Widget;

using LanleFen.Code;

using PortableInterfaces;
using PortableInterfaces.Enums;
using PortableSharedClasses.BaseClasses;
using PortableSharedClasses.SystemsOfUnits;

namespace LanleFen
{
    /// <summary>
    /// Editor of a heterogeneous catalytic reaction: name, stoichiometry with reaction orders,
    /// base reactant, phase, basis, the rate constant k = A exp(-E/RT) and the units of the
    /// concentrations and of the rate. Edits go to the clone rx; the
    /// reaction passed in, rx0, is untouched.
    /// </summary>
    public class HetCatReactionEditorView : LinearLayout
    {

        public IFlowsheet flowsheet;
        /// <summary>
        /// rx receives every edit; rx0 keeps the reference passed in.
        /// </summary>
        public Reaction rx, rx0;

        const int PanelId = 10000;

        /// <summary>
        /// These constructors leave flowsheet, rx and rx0 null and build no form.
        /// </summary>
        public HetCatReactionEditorView(Context context) : base(context) { }

        public HetCatReactionEditorView(Context context, IAttributeSet attrs) : base(context, attrs) { }

        public HetCatReactionEditorView(Context context, IFlowsheet fs, Reaction reaction) : base(context)
        {
            flowsheet = fs;
            rx0 = reaction;
            // The clone must exist before Initialize, because every row reads its starting value
            // from rx.
            rx = reaction.Clone();
            Initialize();
        }

        void Initialize()
        {
            FocusableInTouchMode = true;

            var scroller = new ScrollView(Context);
            var panel = new LinearLayout(Context) { Orientation = Orientation.Vertical, Id = PanelId };
            scroller.AddView(panel);
            AddView(scroller);

            Shared.CreateAndAddLabelBoxRow(this, PanelId, "HETEROGENEOUS CATALYTIC REACTION");

            Shared.CreateAndAddStringEditorRow(this, PanelId, "Name", rx.Name, (s, e, box) => rx.Name = box.Text);

            ConversionReactionEditorView.AddStoichiometryRows(this, PanelId, flowsheet, rx, true);

            ConversionReactionEditorView.AddPhaseRow(this, PanelId, rx);

            // Positions follow the ReactionBasis values, as in the kinetic editor.
            var bases = Enum.GetValues(typeof(ReactionBasis)).Cast<ReactionBasis>().ToList();
            Shared.CreateAndAddSpinnerRow(this, PanelId, "Reaction Basis", Resources.GetStringArray(Resource.Array.reactionbasis), bases.IndexOf(rx.ReactionBasis), (s, e, spinner) =>
            {
                rx.ReactionBasis = bases[e.Position];
            });

            Shared.CreateAndAddLabelBoxRow(this, PanelId, "RATE CONSTANT: k = A exp(-E/RT)");

            // Text that is not a valid number is ignored, so rx keeps its last valid A; the same
            // holds for E below.
            Shared.CreateAndAddTextBoxRow(this, PanelId, "G6", "A (rate units)", rx.A_Forward, (s, e, box) =>
            {
                if (Shared.IsValidDouble(box.Text)) rx.A_Forward = double.Parse(box.Text);
            });
            Shared.CreateAndAddTextBoxRow(this, PanelId, "G6", "E (J/mol)", rx.E_Forward, (s, e, box) =>
            {
                if (Shared.IsValidDouble(box.Text)) rx.E_Forward = double.Parse(box.Text);
            });

            var u = new Units();
            // A single list joins molar concentration, mass concentration and pressure units, so
            // one spinner offers all three kinds.
            var concunits = u.GetUnitSet(UnitOfMeasure.molar_concentration);
            concunits.AddRange(u.GetUnitSet(UnitOfMeasure.mass_concentration));
            concunits.AddRange(u.GetUnitSet(UnitOfMeasure.pressure));
            Shared.CreateAndAddSpinnerRow(this, PanelId, "Concentration/Pressure Units", concunits, concunits.IndexOf(rx.ConcUnit), (s, e, spinner) =>
            {
                // The spinner position indexes the same joined list, so the unit string stored
                // matches the label chosen.
                rx.ConcUnit = concunits[e.Position];
            });

            var rateunits = u.GetUnitSet(UnitOfMeasure.reac_rate);
            // The starting position comes from looking up the current rate unit in the list of
            // reaction rate units.
            Shared.CreateAndAddSpinnerRow(this, PanelId, "Rate Units", rateunits, rateunits.IndexOf(rx.VelUnit), (s, e, spinner) =>
            {
                rx.VelUnit = rateunits[e.Position];
            });
        }
    }
}
