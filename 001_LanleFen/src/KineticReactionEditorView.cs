/*
 * Edits one kinetic reaction against a flowsheet's selected compounds on Android. The
 * flowsheet-and-reaction constructor keeps the given reaction in rx0 and edits the object returned
 * by its Clone() in rx. Initialize inflates the layout, fills each control from rx, and wires
 * handlers that write back into rx on every keystroke or spinner pick. UpdateEquation runs after
 * each stoichiometric change and once at the end of setup to redraw the equation label and
 * recompute the reaction heat. Initialize reads flowsheet and rx, so both must be assigned before
 * it runs; the three standard view constructors leave rx null and get only the bare layout.
 */
using System;
using System.Collections.Generic;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.Graphics;
using Android.OS;
using Android.Runtime;
using Android.Text;
using Android.Util;
using Android.Views;
using Android.Widget;
using PortableInterfaces.Enums;
using System.Linq;

namespace LanleFen
{
    public class KineticReactionEditorView : LinearLayout
    {

        /// <summary>
        /// Source of SelectedCompounds, which drives the compound rows, the base-reactant list and
        /// the formulas, molar weights and formation enthalpies used in UpdateEquation; it must be
        /// set whenever rx is.
        /// </summary>
        public PortableInterfaces.IFlowsheet flowsheet;
        /// <summary>
        /// rx is the working copy that every handler in this view writes to; rx0 holds the reaction
        /// exactly as it was passed in, and this class never assigns to it after construction.
        /// </summary>
        public PortableSharedClasses.BaseClasses.Reaction rx, rx0;

        /// <summary>
        /// Layout-inflation entry point: rx is null here, so Initialize stops right after adding
        /// the layout.
        /// </summary>
        public KineticReactionEditorView(Context context) : base(context) { Initialize(); }

        public KineticReactionEditorView(Context context, IAttributeSet attrs) : base(context, attrs) { Initialize(); }

        public KineticReactionEditorView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle) { Initialize(); }

        /// <summary>
        /// Fields are assigned before Initialize because Initialize returns early when rx is null;
        /// reaction itself must be non-null since Clone is called on it.
        /// </summary>
        public KineticReactionEditorView(Context context, PortableInterfaces.IFlowsheet fs, PortableSharedClasses.BaseClasses.Reaction reaction) : base(context)
        {
            flowsheet = fs;
            rx0 = reaction;
            rx = reaction.Clone();
            Initialize();
        }

        /// <summary>
        /// Builds the whole editor in one pass: text fields, one row per compound, then four
        /// spinners. Each control gets its initial text or selection before its handler is
        /// attached, so filling the controls does not write back into rx.
        /// </summary>
        private void Initialize()
        {

            FocusableInTouchMode = true;

            // Every FindViewById below looks up views inside this inflated layout, so the
            // inflation has to come first.
            AddView(Inflate(Context, Resource.Layout.Controls_Kineticreactioneditor, null));
            if (rx == null) return;

            // The name is copied on every keystroke with no validation, so an empty field gives an
            // empty name.
            var txtName = FindViewById<EditText>(Resource.Id.ControlKineticReactionEditor_txtName);
            txtName.Text = rx.Name;
            txtName.TextChanged += (sender, e) =>
            {
                rx.Name = txtName.Text;
            };

            // Same pattern for all four Arrhenius fields: text that parses turns white and is
            // stored, and text that does not parse turns red while rx keeps its last valid value.
            // For example, typing "1e5" passes through "1" (stored), "1e" (red, 1 kept), then
            // "1e5" (stored as 100000).
            var txtDirectA = FindViewById<EditText>(Resource.Id.ControlKineticReactionEditor_txtDirectA);
            txtDirectA.Text = rx.A_Forward.ToString();
            txtDirectA.TextChanged += (sender, e) =>
            {
                double val = 0.0;
                if (double.TryParse(e.Text.ToString(), out val))
                {
                    txtDirectA.SetTextColor(Android.Graphics.Color.White);
                    rx.A_Forward = double.Parse(txtDirectA.Text);
                }
                else
                {
                    txtDirectA.SetTextColor(Android.Graphics.Color.Red);
                }
            };

            // Forward-E field, validated and stored the same way as the forward A field.
            var txtDirectE = FindViewById<EditText>(Resource.Id.ControlKineticReactionEditor_txtDirectE);
            txtDirectE.Text = rx.E_Forward.ToString();
            txtDirectE.TextChanged += (sender, e) =>
            {
                double val = 0.0;
                if (double.TryParse(e.Text.ToString(), out val))
                {
                    txtDirectE.SetTextColor(Android.Graphics.Color.White);
                    rx.E_Forward = double.Parse(txtDirectE.Text);
                }
                else
                {
                    txtDirectE.SetTextColor(Android.Graphics.Color.Red);
                }
            };

            // Reverse-A field, same white/red parse pattern, writing A_Reverse.
            var txtReverseA = FindViewById<EditText>(Resource.Id.ControlKineticReactionEditor_txtReverseA);
            txtReverseA.Text = rx.A_Reverse.ToString();
            txtReverseA.TextChanged += (sender, e) =>
            {
                double val = 0.0;
                if (double.TryParse(e.Text.ToString(), out val))
                {
                    txtReverseA.SetTextColor(Android.Graphics.Color.White);
                    rx.A_Reverse = double.Parse(txtReverseA.Text);
                }
                else
                {
                    txtReverseA.SetTextColor(Android.Graphics.Color.Red);
                }
            };

            // Reverse-E field, same pattern, writing E_Reverse.
            var txtReverseE = FindViewById<EditText>(Resource.Id.ControlKineticReactionEditor_txtReverseE);
            txtReverseE.Text = rx.E_Reverse.ToString();
            txtReverseE.TextChanged += (sender, e) =>
            {
                double val = 0.0;
                if (double.TryParse(e.Text.ToString(), out val))
                {
                    txtReverseE.SetTextColor(Android.Graphics.Color.White);
                    rx.E_Reverse = double.Parse(txtReverseE.Text);
                }
                else
                {
                    txtReverseE.SetTextColor(Android.Graphics.Color.Red);
                }
            };

            // populate compound lists
            var d = Resources.DisplayMetrics.ScaledDensity;

            // d is the scaled density, and margins convert dp to pixels with rounding by adding
            // 0.5 before truncation: at d = 2.0, 5 dp gives (int)10.5 = 10 px.
            foreach (var comp in flowsheet.SelectedCompounds.Values)
            {
                var cb = new CheckBox(Context) { Text = comp.Name };
                // A compound starts ticked only if rx already has a component under the same name.
                cb.Checked = rx.Components.ContainsKey(comp.Name);
                LinearLayout.LayoutParams lp = new LinearLayout.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.WrapContent, 1.0f);
                lp.LeftMargin = (int)(5.0f * d + 0.5f);
                lp.RightMargin = (int)(5.0f * d + 0.5f);
                lp.TopMargin = (int)(5.0f * d + 0.5f);
                lp.BottomMargin = (int)(5.0f * d + 0.5f);
                lp.Gravity = GravityFlags.Left;
                lp.Weight = 0.6f;
                cb.LayoutParameters = lp;
                cb.CheckedChange += (sender, e) =>
                {
                    // Ticking adds the compound unless a typed number already added it; unticking
                    // removes it. A newly added entry starts with a zero coefficient and zero orders.
                    if (e.IsChecked && !rx.Components.ContainsKey(comp.Name))
                    {
                        rx.Components.Add(comp.Name, new PortableSharedClasses.BaseClasses.ReactionStoichBase(comp.Name, 0.0f, false, 0.0f, 0.0f));
                    }
                    else if (!e.IsChecked)
                    {
                        rx.Components.Remove(comp.Name);
                    }
                    UpdateEquation();
                };
                // One LayoutParams object, 100 dp wide, is shared by all three numeric fields in
                // the row.
                LinearLayout.LayoutParams lp2 = new LinearLayout.LayoutParams((int)(100.0f * d + 0.5f), ViewGroup.LayoutParams.WrapContent, 1.0f);
                lp2.LeftMargin = (int)(5.0f * d + 0.5f);
                lp2.RightMargin = (int)(10.0f * d + 0.5f);
                lp2.Gravity = GravityFlags.Right;
                lp2.Weight = 0.1f;
                // A compound not yet in the reaction shows a zero coefficient.
                var sc = new EditText(Context) { Text = rx.Components.ContainsKey(comp.Name) ? rx.Components[comp.Name].StoichCoeff.ToString() : 0.0f.ToString() };
                sc.SetSingleLine(true);
                sc.LayoutParameters = lp2;
                sc.SetTextSize(ComplexUnitType.Dip, 11);
                sc.Gravity = GravityFlags.Bottom | GravityFlags.Right;
                // Signed decimal input, so negative coefficients can be typed; the sign decides
                // reactant versus product in UpdateEquation.
                sc.InputType = Android.Text.InputTypes.NumberFlagDecimal | Android.Text.InputTypes.NumberFlagSigned;
                // A valid number updates the existing entry, or adds the compound with this
                // coefficient and zero orders. Typing a coefficient therefore puts the compound in
                // the reaction even though this handler leaves the checkbox as it is.
                sc.TextChanged += (sender, e) =>
                {
                    double val = 0.0;
                    if (double.TryParse(e.Text.ToString(), out val))
                    {
                        sc.SetTextColor(Android.Graphics.Color.White);
                        if (!rx.Components.ContainsKey(comp.Name))
                        {
                            rx.Components.Add(comp.Name, new PortableSharedClasses.BaseClasses.ReactionStoichBase(comp.Name, double.Parse(sc.Text), false, 0.0f, 0.0f));
                        }
                        else
                        {
                            rx.Components[comp.Name].StoichCoeff = double.Parse(sc.Text);
                        }
                        UpdateEquation();
                    }
                    else
                    {
                        sc.SetTextColor(Android.Graphics.Color.Red);
                    }
                };
                // Forward order field: a valid entry updates DirectOrder, or adds the compound
                // with a zero coefficient and only this order set.
                var txtDirectOrder = new EditText(Context) { Text = rx.Components.ContainsKey(comp.Name) ? rx.Components[comp.Name].DirectOrder.ToString() : 0.0f.ToString() };
                txtDirectOrder.SetSingleLine(true);
                txtDirectOrder.LayoutParameters = lp2;
                txtDirectOrder.SetTextSize(ComplexUnitType.Dip, 11);
                txtDirectOrder.Gravity = GravityFlags.Bottom | GravityFlags.Right;
                txtDirectOrder.InputType = Android.Text.InputTypes.NumberFlagDecimal | Android.Text.InputTypes.NumberFlagSigned;
                txtDirectOrder.TextChanged += (sender, e) =>
                {
                    double val = 0.0;
                    if (double.TryParse(e.Text.ToString(), out val))
                    {
                        txtDirectOrder.SetTextColor(Android.Graphics.Color.White);
                        if (!rx.Components.ContainsKey(comp.Name))
                        {
                            rx.Components.Add(comp.Name, new PortableSharedClasses.BaseClasses.ReactionStoichBase(comp.Name, 0.0f, false, double.Parse(txtDirectOrder.Text), 0.0f));
                        }
                        else
                        {
                            rx.Components[comp.Name].DirectOrder = double.Parse(txtDirectOrder.Text);
                        }
                        UpdateEquation();
                    }
                    else
                    {
                        txtDirectOrder.SetTextColor(Android.Graphics.Color.Red);
                    }
                };
                // Reverse order field, the mirror of the forward one, writing ReverseOrder.
                var txtReverseOrder = new EditText(Context) { Text = rx.Components.ContainsKey(comp.Name) ? rx.Components[comp.Name].ReverseOrder.ToString() : 0.0f.ToString() };
                txtReverseOrder.SetSingleLine(true);
                txtReverseOrder.LayoutParameters = lp2;
                txtReverseOrder.SetTextSize(ComplexUnitType.Dip, 11);
                txtReverseOrder.Gravity = GravityFlags.Bottom | GravityFlags.Right;
                txtReverseOrder.InputType = Android.Text.InputTypes.NumberFlagDecimal | Android.Text.InputTypes.NumberFlagSigned;
                txtReverseOrder.TextChanged += (sender, e) =>
                {
                    double val = 0.0;
                    if (double.TryParse(e.Text.ToString(), out val))
                    {
                        txtReverseOrder.SetTextColor(Android.Graphics.Color.White);
                        if (!rx.Components.ContainsKey(comp.Name))
                        {
                            rx.Components.Add(comp.Name, new PortableSharedClasses.BaseClasses.ReactionStoichBase(comp.Name, 0.0f, false, 0.0f, double.Parse(txtReverseOrder.Text)));
                        }
                        else
                        {
                            rx.Components[comp.Name].ReverseOrder = double.Parse(txtReverseOrder.Text);
                        }
                        UpdateEquation();
                    }
                    else
                    {
                        txtReverseOrder.SetTextColor(Android.Graphics.Color.Red);
                    }
                };
                // Each row is a fixed 40 dp tall and holds the checkbox and three fields in a
                // horizontal line, appended to the stoichiometry container.
                LinearLayout.LayoutParams lp4 = new LinearLayout.LayoutParams(ViewGroup.LayoutParams.MatchParent, (int)(40.0f * d + 0.5f));
                var ll2 = new LinearLayout(Context) { Orientation = Android.Widget.Orientation.Horizontal };
                ll2.AddView(cb);
                ll2.AddView(sc);
                ll2.AddView(txtDirectOrder);
                ll2.AddView(txtReverseOrder);
                ll2.LayoutParameters = lp4;
                FindViewById<LinearLayout>(Resource.Id.KineticReactionEditorLayout_StoichView).AddView(ll2);
            }

            var comps = flowsheet.SelectedCompounds.Values.Select((x) => x.Name).ToList();

            // The leading blank keeps list positions equal to spinner positions and gives a "no
            // base reactant" choice at index 0.
            comps.Insert(0, "");

            var spinner = FindViewById<Spinner>(Resource.Id.KineticReactionEditorLayout_BaseReactant);
            var adapter = new ArrayAdapter(Context, Android.Resource.Layout.SimpleSpinnerDropDownItem,
                              0, comps);

            spinner.Adapter = adapter;

            // The first component already flagged as base reactant decides the initial selection,
            // found by name in comps.
            var baseReactant = rx.Components.Values.Where((x) => x.IsBaseReactant == true).FirstOrDefault();

            if (baseReactant != null)
            {
                spinner.SetSelection(comps.IndexOf(baseReactant.CompName));
            }
            else
            {
                spinner.SetSelection(0);
            }

            // A pick only counts if that name is already a reaction component. Choosing the blank
            // or an unused compound leaves the previous base reactant as it is. Clearing every
            // flag before setting one means this handler leaves exactly one component flagged.
            spinner.ItemSelected += (sender, e) =>
            {
                if (rx.Components.ContainsKey(comps[e.Position]))
                {
                    foreach (var comp2 in rx.Components.Values)
                    {
                        comp2.IsBaseReactant = false;
                    }
                    rx.Components[comps[e.Position]].IsBaseReactant = true;
                    rx.BaseReactant = comps[e.Position];
                }
            };

            var spinner2 = FindViewById<Spinner>(Resource.Id.KineticReactionEditorLayout_ReactionPhase);
            var adapter2 = ArrayAdapter.CreateFromResource(Context, Resource.Array.reactionphase, Android.Resource.Layout.SimpleSpinnerDropDownItem);

            spinner2.Adapter = adapter2;

            // These positions must follow the order of the reactionphase array resource: Liquid,
            // Vapor, Mixture. Any other phase leaves the spinner's default selection.
            switch (rx.ReactionPhase)
            {
                case PhaseName.Liquid:
                    spinner2.SetSelection(0);
                    break;
                case PhaseName.Vapor:
                    spinner2.SetSelection(1);
                    break;
                case PhaseName.Mixture:
                    spinner2.SetSelection(2);
                    break;
            }

            // The inverse of the mapping above. Positions outside 0 to 2 leave ReactionPhase
            // unchanged.
            spinner2.ItemSelected += (sender, e) =>
            {
                switch (e.Position)
                {
                    case 0:
                        rx.ReactionPhase = PhaseName.Liquid;
                        break;
                    case 1:
                        rx.ReactionPhase = PhaseName.Vapor;
                        break;
                    case 2:
                        rx.ReactionPhase = PhaseName.Mixture;
                        break;
                }
            };

            var spinner3 = FindViewById<Spinner>(Resource.Id.KineticReactionEditorLayout_ReactionBasis);
            var adapter3 = ArrayAdapter.CreateFromResource
                    (Context, Resource.Array.reactionbasis, Android.Resource.Layout.SimpleSpinnerDropDownItem);

            spinner3.Adapter = adapter3;

            // The seven positions must match the order of the reactionbasis array resource, and
            // the handler below uses the same table in reverse.
            switch (rx.ReactionBasis)
            {
                case ReactionBasis.Activity:
                    spinner3.SetSelection(0);
                    break;
                case ReactionBasis.Concentration:
                    spinner3.SetSelection(1);
                    break;
                case ReactionBasis.Fugacity:
                    spinner3.SetSelection(2);
                    break;
                case ReactionBasis.MassConc:
                    spinner3.SetSelection(3);
                    break;
                case ReactionBasis.MolarFrac:
                    spinner3.SetSelection(4);
                    break;
                case ReactionBasis.PartialPressure:
                    spinner3.SetSelection(5);
                    break;
                case ReactionBasis.MassFrac:
                    spinner3.SetSelection(6);
                    break;
            }

            spinner3.ItemSelected += (sender, e) =>
            {
                switch (e.Position)
                {
                    case 0:
                        rx.ReactionBasis = ReactionBasis.Activity;
                        break;
                    case 1:
                        rx.ReactionBasis = ReactionBasis.Concentration;
                        break;
                    case 2:
                        rx.ReactionBasis = ReactionBasis.Fugacity;
                        break;
                    case 3:
                        rx.ReactionBasis = ReactionBasis.MassConc;
                        break;
                    case 4:
                        rx.ReactionBasis = ReactionBasis.MolarFrac;
                        break;
                    case 5:
                        rx.ReactionBasis = ReactionBasis.PartialPressure;
                        break;
                    case 6:
                        rx.ReactionBasis = ReactionBasis.MassFrac;
                        break;
                }
            };

            // The concentration-unit choices join mass-concentration, molar-concentration and
            // molecular-flowrate units into one list, in that order.
            var u = new PortableSharedClasses.SystemsOfUnits.Units();
            var units = u.GetUnitSet(UnitOfMeasure.mass_concentration);
            units.AddRange(u.GetUnitSet(UnitOfMeasure.molar_concentration));
            units.AddRange(u.GetUnitSet(UnitOfMeasure.molecular_flowrate));

            // Inserted after the ranges are added, so the blank sits at position 0 ahead of all
            // three groups, and list indexes still match spinner positions.
            units.Insert(0, "");

            var spinner4 = FindViewById<Spinner>(Resource.Id.KineticReactionEditorLayout_ConcUnits);
            var adapter4 = new ArrayAdapter(Context, Android.Resource.Layout.SimpleSpinnerDropDownItem,
                              0, units);

            spinner4.Adapter = adapter4;

            // The selection is found by string match of the stored ConcUnit in the combined list.
            spinner4.SetSelection(units.IndexOf(rx.ConcUnit));

            spinner4.ItemSelected += (sender, e) =>
            {
                // The unit string is taken back by position, so choosing the blank entry stores
                // that blank.
                rx.ConcUnit = units[e.Position];
            };

            // The VelUnit choices come only from the molar_flow unit set, again with a leading
            // blank.
            var units2 = u.GetUnitSet(UnitOfMeasure.molar_flow);

            units2.Insert(0, "");

            var spinner5 = FindViewById<Spinner>(Resource.Id.KineticReactionEditorLayout_VolUnits);
            var adapter5 = new ArrayAdapter(Context, Android.Resource.Layout.SimpleSpinnerDropDownItem,
                              0, units2);

            spinner5.Adapter = adapter5;
            
            spinner5.SetSelection(units2.IndexOf(rx.VelUnit));

            spinner5.ItemSelected += (sender, e) =>
            {
                rx.VelUnit = units2[e.Position];
            };

            // Draws the equation once so the label is filled before any edit.
            UpdateEquation();

        }

        /// <summary>
        /// Rebuilds the label from rx.Components. Negative coefficients go to the left as reactants
        /// and positive ones to the right as products. A coefficient of magnitude 1 is written
        /// without a number, and zero-coefficient components appear nowhere. Along the way it sums
        /// |coeff| times molar weight for each side, and |coeff| times formation enthalpy times
        /// molar weight. For 2 H2 + O2 --&gt; 2 H2O with weights 2.016, 32.00 and 18.015: Mr =
        /// 36.03 and Mp = 36.03, so the check reads OK.
        /// </summary>
        void UpdateEquation()
        {
            var txt = FindViewById<TextView>(Resource.Id.KineticReactionEditorLayout_StoichEq);
            double Mr = 0, Mp = 0, DHr = 0, DHp = 0;
            // The label is reset to its prefix on each call, so repeated calls do not pile up
            // text.
            txt.Text = "Stoichiometry: ";
            var text = "";
            foreach (var comp in rx.Components.Values)
            {
                if (comp.StoichCoeff < 0)
                {
                    if (comp.StoichCoeff == -1)
                    {
                        // Formulas and properties are looked up in the flowsheet by component
                        // name, so every component in rx must be a selected compound.
                        text += flowsheet.SelectedCompounds[comp.CompName].Formula + " + ";
                    }
                    else
                    {
                        text += Math.Abs(comp.StoichCoeff).ToString() + flowsheet.SelectedCompounds[comp.CompName].Formula + " + ";
                    }
                    Mr += Math.Abs(comp.StoichCoeff) * flowsheet.SelectedCompounds[comp.CompName].Molar_Weight;
                    DHr += Math.Abs(comp.StoichCoeff) * flowsheet.SelectedCompounds[comp.CompName].IG_Enthalpy_of_Formation_25C * flowsheet.SelectedCompounds[comp.CompName].Molar_Weight;
                }
            }
            // Drops the last "+ " after the reactants: "H2 + O2 + " becomes "H2 + O2 " before "-->
            // " is appended. With no reactants the text is empty and nothing is removed.
            if (text.Length >= 2) text = text.Remove(text.Length - 2, 2);
            text += "--> ";
            foreach (var comp in rx.Components.Values)
            {
                if (comp.StoichCoeff > 0)
                {
                    if (comp.StoichCoeff == 1)
                    {
                        text += flowsheet.SelectedCompounds[comp.CompName].Formula + " + ";
                    }
                    else
                    {
                        text += Math.Abs(comp.StoichCoeff).ToString() + flowsheet.SelectedCompounds[comp.CompName].Formula + " + ";
                    }
                    Mp += Math.Abs(comp.StoichCoeff) * flowsheet.SelectedCompounds[comp.CompName].Molar_Weight;
                    DHp += Math.Abs(comp.StoichCoeff) * flowsheet.SelectedCompounds[comp.CompName].IG_Enthalpy_of_Formation_25C * flowsheet.SelectedCompounds[comp.CompName].Molar_Weight;
                }
            }
            // The text ends with "+ " after the last product, or with "--> " when there are no
            // products, which stays whole.
            if (text.EndsWith("+ ")) text = text.Remove(text.Length - 2, 2);
            // The heat is scaled per unit of the base reactant: with DHp - DHr = -500 and a base
            // coefficient of -2, ReactionHeat = -250. Without a base reactant in the components,
            // ReactionHeat keeps its previous value.
            if (rx.Components.ContainsKey(rx.BaseReactant)) rx.ReactionHeat = (DHp - DHr) / Math.Abs(rx.Components[rx.BaseReactant].StoichCoeff);
            txt.Text += text;
            // The mass balance counts as closed when the two sides differ by less than 0.01 in
            // weighted molar mass.
            if (Math.Abs(Mp - Mr) < 0.01)
            {
                // Shows the heat with two decimals in the N2 format.
                txt.Text += " [OK, HR = " + rx.ReactionHeat.ToString("N2") + " kJ/kmol_BC]";
            }
            else
            {
                // Shows the signed difference Mp - Mr, so a positive value means the product side
                // is heavier.
                txt.Text += " [NOT OK, balance: " + (Mp - Mr).ToString("N") + "]";
            }
        }

    }
}
