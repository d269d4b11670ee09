/*
 * Lets the user edit a copy of an equilibrium reaction: its name, which selected compounds take
 * part and their coefficients, the base compound and the phase. The four-argument constructor
 * stores the flowsheet and clones the reaction before calling Initialize. Initialize inflates the
 * layout and adds one row (checkbox plus coefficient field) for each selected compound. It then
 * wires handlers that write straight into EditedReaction. The handlers that change components call
 * UpdateEquation, which rebuilds the equation text, checks the mass balance and recomputes the
 * reaction heat.
 */
using System;
using Android.Content;
using Android.Graphics;
using Android.OS;
using Android.Runtime;
using Android.Text;
using Android.Util;
using Android.Views;
using Android.Views.InputMethods;
using Android.Widget;
using System.Collections.Generic;
using System.Linq;
using PortableSharedClasses.BaseClasses;
using PortableInterfaces.Enums;
using PortableInterfaces;

namespace LanleFen
{
	public class EquilibriumReactionEditorView : LinearLayout
	{
		public IFlowsheet flowsheet;
		public PortableSharedClasses.BaseClasses.Reaction EditedReaction;
		/// <summary>
		/// Kept as passed in; nothing in this view writes to it.
		/// </summary>
		public PortableSharedClasses.BaseClasses.Reaction OriginalReaction;

		/// <summary>
		/// The context-only and attribute constructors leave flowsheet and EditedReaction null, so
		/// Initialize only inflates the layout and returns early.
		/// </summary>
		public EquilibriumReactionEditorView(Context context) : base(context)
		{
			Initialize();
		}

		public EquilibriumReactionEditorView(Context context, IAttributeSet attrs) : base (context, attrs)
		{
			Initialize();
		}

		public EquilibriumReactionEditorView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
		{
			Initialize();
		}

		public EquilibriumReactionEditorView (Context context, IFlowsheet fs, PortableSharedClasses.BaseClasses.Reaction reaction) : base(context)
		{
			flowsheet = fs;
			OriginalReaction = reaction;
			// Both fields must be set before Initialize, which reads flowsheet and EditedReaction
			// to build the rows.
			EditedReaction = reaction.Clone();
			Initialize();
		}
		
		void Initialize()
		{
			this.FocusableInTouchMode = true;
			this.AddView(View.Inflate(this.Context, Resource.Layout.eq_reacedit, null));
			if (EditedReaction == null) return;

			var txtName = FindViewById<EditText>(Resource.Id.reacedit_txtname);
			txtName.Text = EditedReaction.Name;
			// The name is copied on every keystroke, so EditedReaction always holds the current
			// text.
			txtName.TextChanged += delegate (object sender, Android.Text.TextChangedEventArgs e) {
				EditedReaction.Name = txtName.Text;
			};

            // Sizes below are in dp; adding 0.5 before the int cast rounds to the nearest pixel,
            // e.g. 5 dp at density 1.5 gives 7.5 + 0.5 = 8 px.
            float dpi = this.Resources.DisplayMetrics.ScaledDensity;

            foreach (var comp in flowsheet.SelectedCompounds.Values)
			{
                var chck = new CheckBox(this.Context);
                chck.Text = comp.Name;
                chck.Checked = EditedReaction.Components.ContainsKey(comp.Name);
                LayoutParams param = new LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.WrapContent, 1.0f);
                param.LeftMargin  = (int) (5 * dpi + 0.5f);
                param.RightMargin = (int) (5 * dpi + 0.5f);
                param.TopMargin = (int)(5 * dpi + 0.5f);
                param.BottomMargin = (int)(5 * dpi + 0.5f);
                param.Gravity = GravityFlags.Left;
                param.Weight = 1.0f;
                chck.LayoutParameters = param;
                chck.CheckedChange += delegate (object sender, CompoundButton.CheckedChangeEventArgs e) {
					// Checking adds the compound unless typing a coefficient already added it;
					// unchecking removes it.
					if (e.IsChecked && !EditedReaction.Components.ContainsKey(comp.Name))
					{
						// A compound added by ticking starts with coefficient 0, which
						// UpdateEquation leaves out of the equation until a value is typed.
						EditedReaction.Components.Add(comp.Name, new ReactionStoichBase(comp.Name, 0.0f, false, 0.0f, 0.0f));
					}
					else if (!e.IsChecked)
					{
						EditedReaction.Components.Remove(comp.Name);
					}
                    UpdateEquation();
                };
				var stmeter = new EditText(this.Context);
				// Shows the stored coefficient, or 0 for compounds not yet in the reaction.
				stmeter.Text = (EditedReaction.Components.ContainsKey(comp.Name)) ? EditedReaction.Components[comp.Name].StoichCoeff.ToString() : 0.0f.ToString();
				var par = new LayoutParams((int)(120 * dpi + 0.5f), ViewGroup.LayoutParams.WrapContent, 1.0f);
                par.LeftMargin = (int)(5 * dpi + 0.5f);
                par.RightMargin = (int)(10 * dpi + 0.5f);
                par.Gravity = GravityFlags.Right;
				stmeter.SetSingleLine(true);
				stmeter.LayoutParameters = par;
				stmeter.SetTextSize(Android.Util.ComplexUnitType.Dip, 11.0f);
				stmeter.Gravity = GravityFlags.Bottom | GravityFlags.Right;
				stmeter.InputType = Android.Text.InputTypes.NumberFlagDecimal | Android.Text.InputTypes.NumberFlagSigned;
				stmeter.TextChanged += delegate (object sender, TextChangedEventArgs e) 
				{
					double val = 0.0f;
					// Parsing uses the current culture. Invalid text turns red and leaves the
					// model unchanged. Valid text sets the coefficient, adding the compound to the
					// reaction if it is absent.
					if (double.TryParse(e.Text.ToString(),out val))
					{
						stmeter.SetTextColor(Color.White);
						if (!EditedReaction.Components.ContainsKey(comp.Name))
						{
							EditedReaction.Components.Add(comp.Name, new ReactionStoichBase(comp.Name, double.Parse(stmeter.Text), false, 0.0f, 0.0f));
						}
						else
						{
							EditedReaction.Components[comp.Name].StoichCoeff = double.Parse(stmeter.Text);
						}
		                UpdateEquation();
					}
					else
					{
						stmeter.SetTextColor(Color.Red);
					}
				};
                var p = new LayoutParams(ViewGroup.LayoutParams.MatchParent, (int)(40 * dpi + 0.5f));
				var ly = new LinearLayout(this.Context) { Orientation = Android.Widget.Orientation.Horizontal };
				ly.AddView(chck);
				ly.AddView(stmeter);
				ly.LayoutParameters = p;
				var layout = (LinearLayout)FindViewById (Resource.Id.reacedit_complist);
				layout.AddView (ly);
			}
		
			var comps = flowsheet.SelectedCompounds.Values.Select(x => x.Name).ToList();
			// Index 0 is a blank entry, shown when no component is flagged as base; selecting it
			// changes nothing.
			comps.Insert(0, "");

			var spcmp = FindViewById<Spinner>(Resource.Id.reacedit_spincomp);
			var adap = new ArrayAdapter(this.Context, Android.Resource.Layout.SimpleSpinnerDropDownItem, 0, comps);
			spcmp.Adapter = adap;
			var basereac = EditedReaction.Components.Values.Where(x => x.IsBaseReactant).FirstOrDefault();
			// The spinner lists names in the same order as comps, so a position maps straight to
			// comps[e.Position].
			if (basereac != null) spcmp.SetSelection(comps.IndexOf(basereac.CompName));
			else spcmp.SetSelection(0);

			spcmp.ItemSelected += delegate (object sender, AdapterView.ItemSelectedEventArgs e) 
			{
				// Only compounds already in the reaction can become base. The flag is cleared on
				// all of them first so at most one stays set. This handler does not call
				// UpdateEquation, so ReactionHeat picks up the new base on the next edit.
				if (EditedReaction.Components.ContainsKey(comps[e.Position]))
				{
					foreach (var cs in EditedReaction.Components.Values)
					{
						cs.IsBaseReactant = false;
					}
					EditedReaction.Components[comps[e.Position]].IsBaseReactant = true;
					EditedReaction.BaseReactant = comps[e.Position];
				}
			};

			var spphases = FindViewById<Spinner>(Resource.Id.reacedit_spinphase);
			var adap2 = ArrayAdapter.CreateFromResource(this.Context, Resource.Array.reacphasemodes_array, Android.Resource.Layout.SimpleSpinnerDropDownItem);
			spphases.Adapter = adap2;
			// Position 0 is vapor and 1 is liquid; reacphasemodes_array must list them in that
			// order. Any other phase keeps the spinner's default selection.
			switch (EditedReaction.ReactionPhase)
			{
				case PhaseName.Vapor:
					spphases.SetSelection(0);
					break;
				case PhaseName.Liquid:
					spphases.SetSelection(1);
					break;
			}
			spphases.ItemSelected += delegate (object sender, AdapterView.ItemSelectedEventArgs e) 
			{
				switch (e.Position)
				{
					case 0:
                        EditedReaction.ReactionPhase = PhaseName.Vapor;
                        break;
					case 1:
                        EditedReaction.ReactionPhase = PhaseName.Liquid;
                        break;
				}
			};
			
			// Fills the equation text for the reaction as loaded.
			UpdateEquation();
		}

		void UpdateEquation()
		{
			// Reactants are components with negative coefficients and products those with positive
			// ones; zero coefficients appear on neither side. A coefficient of magnitude 1 is
			// written without its number.
			var reacteq = FindViewById<TextView>(Resource.Id.reacedit_stoicheq);
			double prodmass = 0.0f, reacmass = 0.0f;
			double hpd = 0.0f, hrc = 0.0f;
			reacteq.Text = "Stoichiometry: ";
			string eq = "";
			foreach (var st in EditedReaction.Components.Values)
			{
				if (st.StoichCoeff < 0)
				{
					if (st.StoichCoeff == -1)
                        eq += flowsheet.SelectedCompounds[st.CompName].Formula + " + ";
					else
                        eq += Math.Abs(st.StoichCoeff).ToString() + flowsheet.SelectedCompounds[st.CompName].Formula + " + ";
                    // Both sums use absolute coefficients. hrc and hpd weight each enthalpy of
                    // formation by molar weight as well as by coefficient.
                    reacmass += Math.Abs(st.StoichCoeff) * flowsheet.SelectedCompounds[st.CompName].Molar_Weight;
                    hrc += Math.Abs(st.StoichCoeff) * flowsheet.SelectedCompounds[st.CompName].IG_Enthalpy_of_Formation_25C * flowsheet.SelectedCompounds[st.CompName].Molar_Weight;
                }
			}
			// Strips the trailing "+ ", e.g. "CO + H2O + " becomes "CO + H2O ", and the arrow
			// follows. With no reactants, eq is empty and stays so.
			if (eq.Length >= 2)
			{
				eq = eq.Remove(eq.Length - 2, 2);
			}
			eq += "--> ";
			foreach (var st in EditedReaction.Components.Values)
			{
				if (st.StoichCoeff > 0)
				{
					if (st.StoichCoeff == 1)
                        eq += flowsheet.SelectedCompounds[st.CompName].Formula + " + ";
					else
                        eq += Math.Abs(st.StoichCoeff).ToString() + flowsheet.SelectedCompounds[st.CompName].Formula + " + ";
                    prodmass += Math.Abs(st.StoichCoeff) * flowsheet.SelectedCompounds[st.CompName].Molar_Weight;
                    hpd += Math.Abs(st.StoichCoeff) * flowsheet.SelectedCompounds[st.CompName].IG_Enthalpy_of_Formation_25C * flowsheet.SelectedCompounds[st.CompName].Molar_Weight;
                }
			}
			// A trailing "+ " follows the last product; with no products eq ends with the arrow.
			if (eq.EndsWith("+ ")) eq = eq.Remove(eq.Length - 2, 2);
			// Heat is per unit of base compound, e.g. hpd 300, hrc 100 and base coefficient -2
			// give 100. Without a base in the reaction, ReactionHeat keeps its previous value.
			if (EditedReaction.Components.ContainsKey(EditedReaction.BaseReactant))
			{
				EditedReaction.ReactionHeat = (hpd - hrc) / Math.Abs(EditedReaction.Components[EditedReaction.BaseReactant].StoichCoeff);
			}
			reacteq.Text += eq;
			// The reaction counts as balanced when product and reactant masses differ by under
			// 0.01. For 2 H2 + O2 --> 2 H2O both sides come to about 36.03.
			if (Math.Abs(prodmass - reacmass) < 0.01)
			{
				reacteq.Text += " [OK, HR = " + EditedReaction.ReactionHeat.ToString("N2") + " kJ/kmol_BC]";
			}
			else
			{
				reacteq.Text += " [NOT OK, balance: " + (prodmass - reacmass).ToString("N") + "]";
			}
		}
	}
}
