/*
 * Builds an Android settings panel for one property package of a flowsheet. Each row shows a
 * current value from the package and writes edits straight back into it. All the work happens
 * once, in Initialize. It inflates a base layout, then adds sections chosen by the package's Name
 * string, then general numeric parameters, forced solids and, when there are entries, a message
 * log viewer. Before showing compound or interaction parameters it adds missing entries for the
 * flowsheet's selected compounds, so opening the panel can change the package even when nothing is
 * edited. Edits land in the package as each text, checkbox or spinner event fires.
 */
using System;
using System.Linq;
using Android.Text;
using Android.Content;
using Android.Util;
using Android.Views;
using Android.Widget;

using System.Collections.Generic;

using LanleFen.Code;

using Xamarin.Essentials;

using Color = Android.Graphics.Color;
using PortableDTL.DTL.SimulationObjects.PropertyPackages;
using PortableInterfaces;
using PortableDTL.DTL.SimulationObjects.PropertyPackages.Auxiliary;
using PortableDTL;

namespace LanleFen
{
	/// <summary>
	/// A vertical list of setting rows, one per editable item. The rows are built from the package
	/// held in pp and the compounds of flowsheet.
	/// </summary>
	public class PropertyPackageSettingsView : LinearLayout
	{

		/// <summary>
		/// Must be set before Initialize runs, which in practice means through the four-argument
		/// constructor. Assigning it later does not rebuild the rows.
		/// </summary>
		public IFlowsheet flowsheet;
		public PropertyPackage pp;
		
		/// <summary>
		/// With this constructor and the next two, flowsheet is still null, so Initialize returns
		/// at once and the view stays empty.
		/// </summary>
		public PropertyPackageSettingsView(Context context) : base(context)
		{
			Initialize();
		}

		public PropertyPackageSettingsView(Context context, IAttributeSet attrs) : base(context, attrs)
		{
			Initialize();
		}

		public PropertyPackageSettingsView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
		{
			Initialize();
		}

		/// <summary>
		/// The only constructor that yields a populated panel, because it assigns both fields
		/// before calling Initialize.
		/// </summary>
		public PropertyPackageSettingsView(Context context, IFlowsheet fs, PropertyPackage ppack) : base(context)
		{
			flowsheet = fs;
			pp = ppack;
			Initialize();
		}

		/// <summary>
		/// Rows appear in the order the CreateAndAdd helpers are called on this view, so reordering
		/// the calls reorders the screen. Only flowsheet is checked for null; pp must also be
		/// non-null or the first Name comparison throws.
		/// </summary>
		void Initialize()
		{
			if (flowsheet == null) return;
			// Serves only as the out target of every Double.TryParse in the handlers below. Those
			// handlers parse the text again to get the value they store.
			double val;

			this.FocusableInTouchMode = true;

			// The inflated dialog layout becomes the first child. Every row added afterwards is
			// placed after it.
			AddView(View.Inflate(Context, Resource.Layout.dialog_pp_settings, null));

			// compnames and casnumbers come from the same Values enumeration, so position i refers
			// to the same compound in both lists.
			var compnames = flowsheet.SelectedCompounds.Values.Select(x => x.Name).ToList();
			// Numeric format string handed to the model-specific text rows. It is the standard
			// .NET four-decimal numeric format.
			var def = "N4";
			var casnumbers = flowsheet.SelectedCompounds.Values.Select(x => x.CAS_Number).ToList();
			// Position counter into compnames for the PC-SAFT seeding loop. It is shared with the
			// CAS list because both lists are built from the same enumeration.
			int i = 0;

			// PC-SAFT is handled here and again in the switch below. A PC-SAFT package therefore
			// gets its compound and association sections first, then its interaction parameters.
			if (pp.Name == "PC-SAFT")
			{
				// The cast is chosen by Name alone. A package whose Name is "PC-SAFT" but of
				// another type throws InvalidCastException here.
				PCSAFT2PropertyPackage pcs = (PCSAFT2PropertyPackage)pp;

				this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "About");

				// Opens the information page in whatever app handles a view intent for that
				// address.
				this.CreateAndAddButtonRow(Resource.Drawable.peng_robinson, "PC-SAFT Information", delegate
				{
					Context.StartActivity(new Intent(Intent.ActionView, Android.Net.Uri.Parse("https://www.th.bci.tu-dortmund.de/cms/de/Aktuelles/PC-SAFT/index.html")));
				});

				this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "Lee-Kesler Model Overrides");

				this.CreateAndAddDescriptionRow2(Resource.Drawable.peng_robinson, "Enthalpy, Entropy and Heat Capacity calculations are based on numerical derivatives and may show some instability (= erratic, physically wrong values). The Lee-Kesler model is used to calculate these properties by default, but you can change this behavior by using the switches below.");

				// Each checkbox starts from the package flag and writes the new state back on
				// every change.
				this.CreateAndAddCheckBoxRow(Resource.Drawable.peng_robinson, "Enthalpy/Entropy", pcs.UseLeeKeslerEnthalpy, delegate (object sender, CompoundButton.CheckedChangeEventArgs e, CheckBox element)
				{
					pcs.UseLeeKeslerEnthalpy = element.Checked;
				});

				this.CreateAndAddCheckBoxRow(Resource.Drawable.peng_robinson, "Heat Capacities (Cp and Cv)", pcs.UseLeeKeslerCpCv, delegate (object sender, CompoundButton.CheckedChangeEventArgs e, CheckBox element)
				{
					pcs.UseLeeKeslerCpCv = element.Checked;
				});


				this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "Compound Parameters");

				// Adds default parameters for any selected compound whose CAS number has no entry
				// yet. i advances for every CAS number, existing ones included, so compnames[i]
				// stays matched to casno.
				foreach (var casno in casnumbers)
				{
					if (!pcs.CompoundParameters.ContainsKey(casno))
					{
						// The molar weight is looked up by compound name in SelectedCompounds. The
						// name comes from compnames at the same position.
						var param = new PCSParam() { compound = compnames[i], casno = casno, mw = flowsheet.SelectedCompounds[compnames[i]].Molar_Weight };
						// The default follows the three-line format shown to the user further
						// down: a site count of 2 and two all-zero 2x2 matrices.
						param.associationparams = "2\n[0 0; 0 0]\n[0 0; 0 0]";
						pcs.CompoundParameters.Add(casno, param);
					}
					i++;
				}

				// Parameters stored for compounds that are no longer selected stay in the
				// dictionary, but the CAS filter keeps them off screen.
				foreach (var par in pcs.CompoundParameters.Values)
				{
					if (casnumbers.Contains(par.casno))
					{
						this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, FirstCharToUpper(par.compound));

						this.CreateAndAddTextBoxRow(Resource.Drawable.peng_robinson, def, "Segments per Chain", par.m, delegate (object sender, Android.Text.TextChangedEventArgs e, EditText element)
						{
							// Only text that passes IsValidDoubleExpression is stored. Any other
							// text leaves m at its previous value and gives no visual feedback.
							if (element.Text.IsValidDoubleExpression()) par.m = element.Text.ParseExpressionToDouble();
						});

						this.CreateAndAddTextBoxRow(Resource.Drawable.peng_robinson, def, "Segment Diameter (A)", par.sigma, delegate (object sender, Android.Text.TextChangedEventArgs e, EditText element)
						{
							if (element.Text.IsValidDoubleExpression()) par.sigma = element.Text.ParseExpressionToDouble();
						});

						this.CreateAndAddTextBoxRow(Resource.Drawable.peng_robinson, def, "Depth of Pair Potential (K)", par.epsilon, delegate (object sender, Android.Text.TextChangedEventArgs e, EditText element)
						{
							if (element.Text.IsValidDoubleExpression()) par.epsilon = element.Text.ParseExpressionToDouble();
						});

					}
				}

				this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "Associating Compound Parameters");

				this.CreateAndAddDescriptionRow2(Resource.Drawable.peng_robinson, "Enter one parameter per line per compound, using the folowing format/notation:\n\nLine 1 - Number of association sites\nLine 2 - Effective association volume matrix\nLine 3 - Association energy (K) matrix\n\nExample(Water):\n\n2\n[0 0.03487; 0.03487 0]\n[0 2515.7;2515.7 0]\n\nUse the dot(.) as decimal separator, space as number separator and semicolon(;) as matrix line separator.");

				foreach (var par in pcs.CompoundParameters.Values)
				{
					if (casnumbers.Contains(par.casno))
					{
						this.CreateAndAddRegularLabelBoxRow(Resource.Drawable.peng_robinson, FirstCharToUpper(par.compound));

						// The association text is stored verbatim on every change, without
						// checking it against the described format.
						this.CreateAndAddFullMultilineTextBoxRow(Resource.Drawable.peng_robinson, par.associationparams, delegate (object sender, Android.Text.TextChangedEventArgs e, EditText element)
						{
							par.associationparams = element.Text;
						});

					}
				}

			}
			// Each case from here to CoolProp seeds missing pair entries first, then adds one text
			// row per stored pair. Cases whose Name matches nothing add no model-specific rows.
			switch (pp.Name)
			{
				case "NRTL":

					var ipnrtl = ((NRTLPropertyPackage)pp).m_uni.InteractionParameters;

					this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "Interaction Parameters");

					// Seeding stores each unordered pair once, under the compound listed later
					// when neither direction exists yet. Example with compnames [Water, Ethanol]
					// and an empty dictionary: Water gets an empty inner dictionary, but
					// Water→Ethanol is skipped because Ethanol has no key yet. Ethanol then gets a
					// key, Water exists and lacks Ethanol, so Ethanol→Water is added. One set of
					// rows, "Ethanol/Water", results.
					foreach (var comp in compnames)
					{
						if (!ipnrtl.ContainsKey(comp))
							ipnrtl.Add(comp, new Dictionary<string, NRTL_IPData>());
						foreach (var comp2 in compnames)
						{
							if (comp != comp2)
							{
								if (!ipnrtl[comp].ContainsKey(comp2))
								{
									if (ipnrtl.ContainsKey(comp2))
									{
										if (!ipnrtl[comp2].ContainsKey(comp))
										{
											ipnrtl[comp].Add(comp2, new NRTL_IPData());
										}
									}
								}
							}
						}
					}

					// Every comp has an inner dictionary after the seeding loop, so the indexer
					// here cannot miss. Where both directions were already stored, both pairs get
					// their own rows.
					foreach (var comp in compnames)
					{
						foreach (var comp2 in compnames)
						{
							if (comp != comp2)
							{
								if (ipnrtl[comp].ContainsKey(comp2))
								{
									var ip = ipnrtl[comp][comp2];

									this.CreateAndAddTextBoxRow(Resource.Drawable.peng_robinson, def, comp + "/" + comp2 + " A12", ip.A12, delegate (object arg1, Android.Text.TextChangedEventArgs arg2, EditText arg3)
									{
										// Double.TryParse uses the current culture, unlike the
										// expression parser in the PC-SAFT rows. Valid text turns
										// white and is stored. Invalid text turns red and the
										// model keeps its last valid value.
										if (Double.TryParse(arg2.Text.ToString(), out val))
										{
											arg3.SetTextColor(Color.White);
											ip.A12 = Double.Parse(arg3.Text);
										}
										else
										{
											arg3.SetTextColor(Color.Red);
										}
									});
									this.CreateAndAddTextBoxRow(Resource.Drawable.peng_robinson, def, comp + "/" + comp2 + " A21", ip.A21, delegate (object arg1, Android.Text.TextChangedEventArgs arg2, EditText arg3)
									{
										if (Double.TryParse(arg2.Text.ToString(), out val))
										{
											arg3.SetTextColor(Color.White);
											ip.A21 = Double.Parse(arg3.Text);
										}
										else
										{
											arg3.SetTextColor(Color.Red);
										}
									});
									this.CreateAndAddTextBoxRow(Resource.Drawable.peng_robinson, def, comp + "/" + comp2 + " alpha12", ip.alpha12, delegate (object arg1, Android.Text.TextChangedEventArgs arg2, EditText arg3)
									{
										if (Double.TryParse(arg2.Text.ToString(), out val))
										{
											arg3.SetTextColor(Color.White);
											ip.alpha12 = Double.Parse(arg3.Text);
										}
										else
										{
											arg3.SetTextColor(Color.Red);
										}
									});

								}
							}
						}
					}

					break;
				case "UNIQUAC":

					// UNIQUAC uses the same seeding and display scheme as NRTL, but has only the
					// A12 and A21 rows, with no alpha12.
					var ipuniquac = ((UNIQUACPropertyPackage)pp).m_uni.InteractionParameters;

					this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "Interaction Parameters");

					foreach (var comp in compnames)
					{
						if (!ipuniquac.ContainsKey(comp))
							ipuniquac.Add(comp, new Dictionary<string, UNIQUAC_IPData>());
						foreach (var comp2 in compnames)
						{
							if (comp != comp2)
							{
								if (!ipuniquac[comp].ContainsKey(comp2))
								{
									if (ipuniquac.ContainsKey(comp2))
									{
										if (!ipuniquac[comp2].ContainsKey(comp))
										{
											ipuniquac[comp].Add(comp2, new UNIQUAC_IPData());
										}
									}
								}
							}
						}
					}

					foreach (var comp in compnames)
					{
						foreach (var comp2 in compnames)
						{
							if (comp != comp2)
							{
								if (ipuniquac[comp].ContainsKey(comp2))
								{
									var ip = ipuniquac[comp][comp2];

									this.CreateAndAddTextBoxRow(Resource.Drawable.peng_robinson, def, comp + "/" + comp2 + " A12", ip.A12, delegate (object arg1, Android.Text.TextChangedEventArgs arg2, EditText arg3)
									{
										if (Double.TryParse(arg2.Text.ToString(), out val))
										{
											arg3.SetTextColor(Color.White);
											ip.A12 = Double.Parse(arg3.Text);
										}
										else
										{
											arg3.SetTextColor(Color.Red);
										}
									});
									this.CreateAndAddTextBoxRow(Resource.Drawable.peng_robinson, def, comp + "/" + comp2 + " A21", ip.A21, delegate (object arg1, Android.Text.TextChangedEventArgs arg2, EditText arg3)
									{
										if (Double.TryParse(arg2.Text.ToString(), out val))
										{
											arg3.SetTextColor(Color.White);
											ip.A21 = Double.Parse(arg3.Text);
										}
										else
										{
											arg3.SetTextColor(Color.Red);
										}
									});
								}
							}
						}
					}

					break;
				case "Peng-Robinson (PR)":

					// Peng-Robinson, PC-SAFT, SRK and Lee-Kesler-Plöcker each show a single kij
					// row per stored pair. The label is just "comp/comp2".
					var prInteractionParameters = ((PengRobinsonPropertyPackage)pp).m_pr.InteractionParameters;

					this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "Interaction Parameters");

					foreach (var comp in compnames)
					{
						if (!prInteractionParameters.ContainsKey(comp))
							prInteractionParameters.Add(comp, new Dictionary<string, PR_IPData>());
						foreach (var comp2 in compnames)
						{
							if (comp != comp2)
							{
								if (!prInteractionParameters[comp].ContainsKey(comp2))
								{
									if (prInteractionParameters.ContainsKey(comp2))
									{
										if (!prInteractionParameters[comp2].ContainsKey(comp))
										{
											prInteractionParameters[comp].Add(comp2, new PR_IPData());
										}
									}
								}
							}
						}
					}

					foreach (var comp in compnames)
					{
						foreach (var comp2 in compnames)
						{
							if (comp != comp2)
							{
								if (prInteractionParameters[comp].ContainsKey(comp2))
								{
									var ip = prInteractionParameters[comp][comp2];

									this.CreateAndAddTextBoxRow(Resource.Drawable.peng_robinson, def, comp + "/" + comp2, ip.kij, delegate (object arg1, Android.Text.TextChangedEventArgs arg2, EditText arg3)
									{
										if (Double.TryParse(arg2.Text.ToString(), out val))
										{
											arg3.SetTextColor(Color.White);
											ip.kij = Double.Parse(arg3.Text);
										}
										else
										{
											arg3.SetTextColor(Color.Red);
										}
									});
								}
							}
						}
					}

					break;

				case "PC-SAFT":

					// For PC-SAFT the pair table sits directly on the package, not on an inner
					// model object as in the other cases.
					var pcsaft2interactionParameters = ((PCSAFT2PropertyPackage)pp).InteractionParameters;

					this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "Interaction Parameters");

					foreach (var comp in compnames)
					{
						if (!pcsaft2interactionParameters.ContainsKey(comp))
							pcsaft2interactionParameters.Add(comp, new Dictionary<string, PCSIP>());
						foreach (var comp2 in compnames)
						{
							if (comp != comp2)
							{
								if (!pcsaft2interactionParameters[comp].ContainsKey(comp2))
								{
									if (pcsaft2interactionParameters.ContainsKey(comp2))
									{
										if (!pcsaft2interactionParameters[comp2].ContainsKey(comp))
										{
											pcsaft2interactionParameters[comp].Add(comp2, new PCSIP());
										}
									}
								}
							}
						}
					}

					foreach (var comp in compnames)
					{
						foreach (var comp2 in compnames)
						{
							if (comp != comp2)
							{
								if (pcsaft2interactionParameters[comp].ContainsKey(comp2))
								{
									var ip = pcsaft2interactionParameters[comp][comp2];

									this.CreateAndAddTextBoxRow(Resource.Drawable.peng_robinson, def, comp + "/" + comp2, ip.kij, delegate (object arg1, Android.Text.TextChangedEventArgs arg2, EditText arg3)
									{
										if (Double.TryParse(arg2.Text.ToString(), out val))
										{
											arg3.SetTextColor(Color.White);
											ip.kij = Double.Parse(arg3.Text);
										}
										else
										{
											arg3.SetTextColor(Color.Red);
										}
									});
								}
							}
						}
					}

					break;

				case "Soave-Redlich-Kwong (SRK)":

					// The SRK package keeps its table in a member named m_pr and reuses PR_IPData
					// as the pair type, so its entries have the same shape as the Peng-Robinson
					// ones.
					var srkInteractionParameters = ((SoaveRedlichKwongPropertyPackage)pp).m_pr.InteractionParameters;

					this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "Interaction Parameters");

					foreach (var comp in compnames)
					{
						if (!srkInteractionParameters.ContainsKey(comp))
							srkInteractionParameters.Add(comp, new Dictionary<string, PR_IPData>());
						foreach (var comp2 in compnames)
						{
							if (comp != comp2)
							{
								if (!srkInteractionParameters[comp].ContainsKey(comp2))
								{
									if (srkInteractionParameters.ContainsKey(comp2))
									{
										if (!srkInteractionParameters[comp2].ContainsKey(comp))
										{
											srkInteractionParameters[comp].Add(comp2, new PR_IPData());
										}
									}
								}
							}
						}
					}

					foreach (var comp in compnames)
					{
						foreach (var comp2 in compnames)
						{
							if (comp != comp2)
							{
								if (srkInteractionParameters[comp].ContainsKey(comp2))
								{
									var ip = srkInteractionParameters[comp][comp2];

									this.CreateAndAddTextBoxRow(Resource.Drawable.peng_robinson, def, comp + "/" + comp2, ip.kij, delegate (object arg1, Android.Text.TextChangedEventArgs arg2, EditText arg3)
									{
										if (Double.TryParse(arg2.Text.ToString(), out val))
										{
											arg3.SetTextColor(Color.White);
											ip.kij = Double.Parse(arg3.Text);
										}
										else
										{
											arg3.SetTextColor(Color.Red);
										}
									});

								}
							}
						}
					}

					break;
				case "Lee-Kesler-Plöcker":

					var lkp = ((LKPPropertyPackage)pp).m_lk.InteractionParameters;

					this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "Interaction Parameters");

					foreach (var comp in compnames)
					{
						if (!lkp.ContainsKey(comp))
							lkp.Add(comp, new Dictionary<string, LKP_IPData>());
						foreach (var comp2 in compnames)
						{
							if (comp != comp2)
							{
								if (!lkp[comp].ContainsKey(comp2))
								{
									if (lkp.ContainsKey(comp2))
									{
										if (!lkp[comp2].ContainsKey(comp))
										{
											lkp[comp].Add(comp2, new LKP_IPData());
										}
									}
								}
							}
						}
					}

					foreach (var comp in compnames)
					{
						foreach (var comp2 in compnames)
						{
							if (comp != comp2)
							{
								if (lkp[comp].ContainsKey(comp2))
								{
									var ip = lkp[comp][comp2];

									this.CreateAndAddTextBoxRow(Resource.Drawable.peng_robinson, def, comp + "/" + comp2, ip.kij, delegate (object arg1, Android.Text.TextChangedEventArgs arg2, EditText arg3)
									{
										if (Double.TryParse(arg2.Text.ToString(), out val))
										{
											arg3.SetTextColor(Color.White);
											ip.kij = Double.Parse(arg3.Text);
										}
										else
										{
											arg3.SetTextColor(Color.Red);
										}
									});
								}
							}
						}
					}

					break;
				case "CoolProp (Incompressible Fluids)":

					this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "Compound Mapping");

					var ppcif = (CoolPropIncompressiblePurePropertyPackage)pp;

					// The spinner offers every key of FluidDataList. Choosing an item stores that
					// key as FluidName.
					var fluids = ppcif.FluidDataList.Keys.ToList();

					// The initial position comes from IndexOf on the stored FluidName.
					this.CreateAndAddSpinnerRow(Resource.Drawable.peng_robinson, "Fluid", fluids, fluids.IndexOf(ppcif.FluidName), (arg1, arg2, arg3) =>
					{
						ppcif.FluidName = fluids[arg3.SelectedItemPosition];
					});

					this.CreateAndAddButtonRow(Resource.Drawable.peng_robinson, "View Fluid Information", (arg1, arg2, arg3) => {

						// Opens the fluid list page in the browser through Xamarin.Essentials.
						Browser.OpenAsync("http://coolprop.org/fluid_properties/Incompressibles.html#the-different-fluids");

					});

					break;
				case "CoolProp (Incompressible Mixtures)":

					this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "Compound Mapping");

					var ppcim = (CoolPropIncompressibleMixturePropertyPackage)pp;

					var solutes = ppcim.SolutionDataList.Keys.ToList();

					// Compound names come from the package's own flowsheet when it has one,
					// otherwise from the flowsheet given to this view.
					var compounds = (ppcim.Flowsheet ?? flowsheet).SelectedCompounds.Keys.ToList();

					// When the stored solvent is not among the current compounds, the spinner
					// starts at position 0 instead of the stored name. The package value changes
					// only once the user selects an item.
					if (compounds.Contains(ppcim.SolventCompound))
					{
						this.CreateAndAddSpinnerRow(Resource.Drawable.peng_robinson, "Solvent (DWSIM)", compounds, compounds.IndexOf(ppcim.SolventCompound), (arg1, arg2, arg3) =>
						{
							ppcim.SolventCompound = compounds[arg3.SelectedItemPosition];
						});
					}
					else
					{
						this.CreateAndAddSpinnerRow(Resource.Drawable.peng_robinson, "Solvent (DWSIM)", compounds, 0, (arg1, arg2, arg3) =>
						{
							ppcim.SolventCompound = compounds[arg3.SelectedItemPosition];
						});
					}

					// The solute spinner uses the same fallback to position 0 as the solvent
					// spinner above.
					if (compounds.Contains(ppcim.SoluteCompound))
					{
						this.CreateAndAddSpinnerRow(Resource.Drawable.peng_robinson, "Solute (DWSIM)", compounds, compounds.IndexOf(ppcim.SoluteCompound), (arg1, arg2, arg3) =>
						{
							ppcim.SoluteCompound = compounds[arg3.SelectedItemPosition];
						});
					}
					else
					{
						this.CreateAndAddSpinnerRow(Resource.Drawable.peng_robinson, "Solute (DWSIM)", compounds, 0, (arg1, arg2, arg3) =>
						{
							ppcim.SoluteCompound = compounds[arg3.SelectedItemPosition];
						});
					}

					// This spinner maps the solute to a key of SolutionDataList, separately from
					// the compound chosen above.
					this.CreateAndAddSpinnerRow(Resource.Drawable.peng_robinson, "Solute (CoolProp)", solutes, solutes.IndexOf(ppcim.SoluteName), (arg1, arg2, arg3) =>
					{
						ppcim.SoluteName = solutes[arg3.SelectedItemPosition];
					});

					this.CreateAndAddButtonRow(Resource.Drawable.peng_robinson, "View Fluid Information", (arg1, arg2, arg3) => {

						Browser.OpenAsync("http://coolprop.org/fluid_properties/Incompressibles.html#the-different-fluids");

					});

					break;
			}
			// GERG-2008 gets only informational rows: a link and a fixed list of supported
			// compound names. It has no editable model settings here.
			if (pp.Name == "GERG-2008")
            {
				this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "About");

				this.CreateAndAddButtonRow(Resource.Drawable.peng_robinson, "GERG-2008 Information", delegate
				{
					Context.StartActivity(new Intent(Intent.ActionView, Android.Net.Uri.Parse("https://pubs.acs.org/doi/10.1021/je300655b")));
				});

				this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "Supported Compounds");

				this.CreateAndAddDescriptionRow2(Resource.Drawable.peng_robinson, "Nitrogen\nCarbon monoxide\nCarbon dioxide\nMethane\nEthane\nPropane\nIsobutane\nn-Butane\nIsopentane\nn-Pentane\nn-Hexane\nn-Heptane\nn-Octane\nn-Nonane\nn-Decane\nHydrogen\nOxygen\nWater\nHydrogen sulfide\nHelium\nArgon");
			}

			// The key list is copied first, so the write-back in each handler updates values
			// without changing the collection being enumerated.
			var parms = pp.Parameters.Keys.ToList();

			this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "General Settings");

			foreach (var par in parms)
			{
				// Each stored value is turned into a string and parsed as a double for display, so
				// every entry of Parameters must be convertible that way. The row label is the
				// flowsheet's translation of the key.
				this.CreateAndAddTextBoxRow(Resource.Drawable.peng_robinson, "R", flowsheet.GetTranslatedString(par), Double.Parse(pp.Parameters[par].ToString()), delegate (object arg1, Android.Text.TextChangedEventArgs arg2, EditText arg3)
				{
					if (Double.TryParse(arg2.Text.ToString(), out val))
					{
						arg3.SetTextColor(Color.White);
						// Stored back as a double, whatever type the entry held before.
						pp.Parameters[par] = Double.Parse(arg3.Text);
					}
					else
					{
						arg3.SetTextColor(Color.Red);
					}
				});
			}

			this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "Forced Solids");

			this.CreateAndAddDescriptionRow(Resource.Drawable.peng_robinson, "Select the compounds which will be forcedly put into the solid phase.");

			this.CreateAndAddDescriptionRow(Resource.Drawable.peng_robinson, "This setting will work only with the SVLE/SVLLE Flash Algorithms.");

			// The forced-solids loop below reads compounds through pp.Flowsheet. Attaching this
			// view's flowsheet when the package has none keeps that loop from hitting null.
			if (pp.Flowsheet == null)
			{
				pp.Flowsheet = flowsheet;
			}

			foreach (var comp in pp.Flowsheet.SelectedCompounds.Values)
			{
				// Each checkbox starts checked when the name is already in ForcedSolids.
				this.CreateAndAddCheckBoxRow(Resource.Drawable.peng_robinson, comp.Name, pp.ForcedSolids.Contains(comp.Name), delegate (object arg1, CompoundButton.CheckedChangeEventArgs arg2, CheckBox arg3)
				{
					// The Contains checks keep ForcedSolids free of duplicate names, whatever
					// order checkbox events arrive in.
					if (arg3.Checked)
					{
						if (!pp.ForcedSolids.Contains(comp.Name))
						{
							pp.ForcedSolids.Add(comp.Name);
						}
					}
					else
					{
						if (pp.ForcedSolids.Contains(comp.Name))
						{
							pp.ForcedSolids.Remove(comp.Name);
						}
					}
				});
			}

			// The section appears only when the log already has entries at build time. Aggregate
			// throws on an empty sequence, and this guard keeps it from running on one.
			if (pp.TraceLog != null && pp.TraceLog.Count > 0)
			{
				this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "Message Log");

				this.CreateAndAddDescriptionRow(Resource.Drawable.peng_robinson, "View the Property Package Message Log, which is populated as calculations are requested by the flowsheet solver.");

				this.CreateAndAddButtonRow(Resource.Drawable.peng_robinson, "View Log", delegate
				{

					var messageDialog = new Android.App.AlertDialog.Builder(this.Context);
					// Joins all log lines with newlines into one message. For example, ["a", "b",
					// "c"] becomes "a\nb\nc".
					messageDialog.SetMessage(pp.TraceLog.Aggregate((i, j) => i + "\n" + j));
					messageDialog.SetTitle(pp.Tag + " - Message Log");
					// The dialog cannot be dismissed by back press or an outside touch, only by
					// the Close button.
					messageDialog.SetCancelable(false);
					messageDialog.SetPositiveButton("Close", delegate (object sender, DialogClickEventArgs e) { });
					messageDialog.Create().Show();

				});

			}

			this.CreateAndAddLabelBoxRow(Resource.Drawable.peng_robinson, "");

		}

		/// <summary>
		/// Uppercases only the first character, using the current culture, and leaves the rest as
		/// it is. For example, "water" becomes "Water" and "n-Butane" stays "n-Butane".
		/// </summary>
		public static string FirstCharToUpper(string s)
		{

			// A null or empty name yields an empty string rather than throwing, so a row label is
			// still produced.
			if (String.IsNullOrEmpty(s))
				return string.Empty;

			return s.First().ToString().ToUpper() + s.Substring(1);
		}

	}

}
