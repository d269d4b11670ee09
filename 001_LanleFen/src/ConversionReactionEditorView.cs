/*
 * Builds a scrolling form over the clone rx: a name row, the stoichiometry rows, the phase
 * spinner, the conversion expression and the temperature limits. Each handler writes into rx as
 * soon as its text or selection is valid. AddStoichiometryRows, AddPhaseRow and UpdateEquation are
 * static and take the host view, panel id and reaction as arguments, so another editor can build
 * the same rows. Every coefficient or base reactant change rebuilds the equation line through
 * UpdateEquation, which also stores the heat of reaction in rx.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Content;
using Android.Graphics;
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
    /// Editor of a conversion reaction: name, stoichiometric coefficients (negative for
    /// reactants, positive for products, zero leaves the compound out), base reactant, phase,
    /// the conversion of the base reactant in % (a number or an expression of T in K) and the
    /// temperature range. Edits go to the clone rx; the reaction passed in, rx0, is untouched.
    /// </summary>
    public class ConversionReactionEditorView : LinearLayout
    {

        public IFlowsheet flowsheet;
        /// <summary>
        /// Every edit goes to rx, while rx0 keeps the reaction the form was opened with.
        /// </summary>
        public Reaction rx, rx0;

        const int PanelId = 10000;

        public ConversionReactionEditorView(Context context) : base(context) { }

        public ConversionReactionEditorView(Context context, IAttributeSet attrs) : base(context, attrs) { }

        public ConversionReactionEditorView(Context context, IFlowsheet fs, Reaction reaction) : base(context)
        {
            flowsheet = fs;
            rx0 = reaction;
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

            var su = flowsheet.FlowsheetOptions.SelectedUnitSystem;
            var nf = flowsheet.FlowsheetOptions.NumberFormat;

            Shared.CreateAndAddLabelBoxRow(this, PanelId, "CONVERSION REACTION");

            // The name is stored untrimmed on every change.
            Shared.CreateAndAddStringEditorRow(this, PanelId, "Name", rx.Name, (s, e, box) => rx.Name = box.Text);

            AddStoichiometryRows(this, PanelId, flowsheet, rx, false);

            AddPhaseRow(this, PanelId, rx);

            Shared.CreateAndAddLabelBoxRow(this, PanelId, "CONVERSION");

            Shared.CreateAndAddStringEditorRow(this, PanelId, "Base Reactant Conversion (%)", rx.Expression, (s, e, box) =>
            {
                // A number or an expression of T (K), checked at 298.15 K.
                try
                {
                    // T is fixed at 298.15 K only for this check; rx keeps the expression text
                    // itself.
                    var vars = new Dictionary<string, YAMP.Value> { { "T", new YAMP.ScalarValue(298.15) } };
                    // A result that is not a scalar throws on the cast and lands in the catch, the
                    // same as a parse error.
                    var x = ((YAMP.ScalarValue)new YAMP.Parser().Evaluate(box.Text, vars)).Value;
                    // A value outside 0 to 100 turns the text red, but the expression is still
                    // stored; only one that fails to evaluate is not. For example, "50 + 0.01*T"
                    // gives 52.98 at 298.15 K and turns white.
                    box.SetTextColor(x >= 0 && x <= 100 ? Color.White : Color.Red);
                    rx.Expression = box.Text;
                }
                catch (Exception)
                {
                    box.SetTextColor(Color.Red);
                }
            });
            Shared.CreateAndAddDescriptionRow(this, PanelId, "A number from 0 to 100, or an expression of the temperature T in K, e.g. 50 + 0.01*T.");

            // The limits are shown in the flowsheet's temperature unit and stored in K; text that
            // is not a number leaves the stored limit unchanged.
            Shared.CreateAndAddTextBoxRow(this, PanelId, nf, "Minimum Temperature (" + su.temperature + ")", UnitsConverter.ConvertFromSI(su.temperature, rx.Tmin), (s, e, box) =>
            {
                if (Shared.IsValidDouble(box.Text)) rx.Tmin = UnitsConverter.ConvertToSI(su.temperature, double.Parse(box.Text));
            });
            Shared.CreateAndAddTextBoxRow(this, PanelId, nf, "Maximum Temperature (" + su.temperature + ")", UnitsConverter.ConvertFromSI(su.temperature, rx.Tmax), (s, e, box) =>
            {
                if (Shared.IsValidDouble(box.Text)) rx.Tmax = UnitsConverter.ConvertToSI(su.temperature, double.Parse(box.Text));
            });
        }

        /// <summary>
        /// Adds a coefficient row per selected compound (and a direct order row when
        /// withOrders), the base reactant spinner and the equation line.
        /// Shared with HetCatReactionEditorView.
        /// </summary>
        internal static void AddStoichiometryRows(Android.Views.View host, int panelId, IFlowsheet fs, Reaction rx, bool withOrders)
        {
            Shared.CreateAndAddLabelBoxRow(host, panelId, "STOICHIOMETRY");
            Shared.CreateAndAddDescriptionRow(host, panelId, "Negative coefficients for reactants, positive for products; 0 leaves the compound out.");

            // eq is created after all the rows so it sits below them; update checks for null so a
            // call made before then does nothing.
            TextView eq = null;
            // Orders typed before a compound has a coefficient are kept for when it gets one.
            var orders = rx.Components.Values.ToDictionary(c => c.CompName, c => c.DirectOrder);
            Action update = () => { if (eq != null) eq.Text = UpdateEquation(fs, rx); };

            foreach (var comp in fs.SelectedCompounds.Values)
            {
                var name = comp.Name;
                // A compound with no component in rx starts at coefficient 0, meaning it is
                // absent.
                var coeff = rx.Components.ContainsKey(name) ? rx.Components[name].StoichCoeff : 0.0;
                // "R" is the round-trip format, so the box shows the coefficient without losing
                // digits.
                Shared.CreateAndAddTextBoxRow(host, panelId, "R", "Coefficient: " + name, coeff, (s, e, box) =>
                {
                    if (!Shared.IsValidDouble(box.Text))
                    {
                        box.SetTextColor(Color.Red);
                        return;
                    }
                    box.SetTextColor(Color.White);
                    var v = double.Parse(box.Text);
                    // Zero removes the component and its order with it, but the order stays in
                    // orders and comes back if the compound gets a coefficient again.
                    if (v == 0)
                    {
                        rx.Components.Remove(name);
                    }
                    else if (rx.Components.ContainsKey(name))
                    {
                        rx.Components[name].StoichCoeff = v;
                    }
                    else
                    {
                        // A new component is flagged as base reactant when its name matches the
                        // current one, and takes any order typed or loaded earlier, else 0.
                        rx.Components.Add(name, new ReactionStoichBase(name, v, rx.BaseReactant == name, orders.ContainsKey(name) ? orders[name] : 0.0, 0.0));
                    }
                    // The equation and heat are rebuilt on every valid coefficient, zero included.
                    update();
                });
                if (withOrders)
                {
                    var order = rx.Components.ContainsKey(name) ? rx.Components[name].DirectOrder : 0.0;
                    Shared.CreateAndAddTextBoxRow(host, panelId, "R", "Reaction Order: " + name, order, (s, e, box) =>
                    {
                        if (!Shared.IsValidDouble(box.Text))
                        {
                            box.SetTextColor(Color.Red);
                            return;
                        }
                        box.SetTextColor(Color.White);
                        // The order is remembered even when the compound has no coefficient yet,
                        // and is applied only if its component exists.
                        orders[name] = double.Parse(box.Text);
                        if (rx.Components.ContainsKey(name)) rx.Components[name].DirectOrder = orders[name];
                    });
                }
            }

            var comps = fs.SelectedCompounds.Values.Select(x => x.Name).ToList();
            // The blank first item lets the base reactant be cleared.
            comps.Insert(0, "");
            // A base reactant missing from the list gives -1 from IndexOf, and Math.Max turns that
            // into the blank item.
            Shared.CreateAndAddSpinnerRow(host, panelId, "Base Reactant", comps, Math.Max(0, comps.IndexOf(rx.BaseReactant)), (s, e, spinner) =>
            {
                rx.BaseReactant = comps[e.Position];
                // Only components whose name matches keep the flag, so choosing the blank item
                // clears it on all of them.
                foreach (var c in rx.Components.Values)
                {
                    c.IsBaseReactant = c.CompName == rx.BaseReactant;
                }
                update();
            });

            eq = Shared.CreateAndAddDescriptionRow2(host, panelId, "");
            // The equation line is filled once so it shows the loaded reaction before any edit.
            update();
        }

        /// <summary>
        /// Adds the reaction phase spinner: Vapor, Liquid, Mixture.
        /// </summary>
        internal static void AddPhaseRow(Android.Views.View host, int panelId, Reaction rx)
        {
            // The spinner lists these phases in this order, so e.Position indexes the list
            // directly.
            var phases = new List<PhaseName> { PhaseName.Vapor, PhaseName.Liquid, PhaseName.Mixture };
            Shared.CreateAndAddSpinnerRow(host, panelId, "Reaction Phase", phases.Select(p => p.ToString()).ToList(), phases.IndexOf(rx.ReactionPhase), (s, e, spinner) =>
            {
                rx.ReactionPhase = phases[e.Position];
            });
        }

        /// <summary>
        /// The equation "A + 2B --> C" with the mass balance check and the heat of reaction per
        /// kmol of base reactant (stored in rx.ReactionHeat).
        /// </summary>
        internal static string UpdateEquation(IFlowsheet fs, Reaction rx)
        {
            double mr = 0, mp = 0, hr = 0, hp = 0;
            var reactants = new List<string>();
            var products = new List<string>();
            foreach (var c in rx.Components.Values)
            {
                // A zero coefficient or a compound no longer selected is left out of the text, the
                // balance and the heat.
                if (c.StoichCoeff == 0 || !fs.SelectedCompounds.ContainsKey(c.CompName)) continue;
                var cp = fs.SelectedCompounds[c.CompName];
                var n = Math.Abs(c.StoichCoeff);
                // A coefficient of 1 is left off, so -2 on H2 shows as "2H2"; the formula is used
                // when present, else the name.
                var term = (n == 1 ? "" : n.ToString()) + (string.IsNullOrEmpty(cp.Formula) ? cp.Name : cp.Formula);
                // Formation enthalpies are per kg; times the molar mass they are per kmol.
                if (c.StoichCoeff < 0)
                {
                    reactants.Add(term);
                    // Reactant and product masses of the written equation are summed for the
                    // balance check below.
                    mr += n * cp.Molar_Weight;
                    hr += n * cp.IG_Enthalpy_of_Formation_25C * cp.Molar_Weight;
                }
                else
                {
                    products.Add(term);
                    mp += n * cp.Molar_Weight;
                    hp += n * cp.IG_Enthalpy_of_Formation_25C * cp.Molar_Weight;
                }
            }
            var text = "Stoichiometry: " + string.Join(" + ", reactants) + " --> " + string.Join(" + ", products);
            // The heat is recomputed only when the base reactant has a nonzero coefficient;
            // otherwise rx.ReactionHeat keeps its earlier value, which the OK text still shows.
            if (rx.Components.ContainsKey(rx.BaseReactant) && rx.Components[rx.BaseReactant].StoichCoeff != 0)
            {
                // This is products minus reactants, divided by the base reactant's coefficient;
                // for 2H2 + O2 --> 2H2O with H2 as base, it is per kmol of H2, half the equation's
                // total.
                rx.ReactionHeat = (hp - hr) / Math.Abs(rx.Components[rx.BaseReactant].StoichCoeff);
            }
            // For 2H2 + O2 --> 2H2O with molar masses 2.016, 31.999 and 18.015, reactants give
            // 36.031 and products 36.030, within 0.01, so the check passes.
            if (Math.Abs(mp - mr) < 0.01)
            {
                return text + " [OK, HR = " + rx.ReactionHeat.ToString("N2") + " kJ/kmol_BC]";
            }
            // The difference is products minus reactants, so a positive number means the products
            // weigh more.
            return text + " [NOT OK, balance: " + (mp - mr).ToString("N") + "]";
        }
    }
}
