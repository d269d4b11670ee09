/*
 * Builds an Android panel that shows one compound's stored constants and molecular identifiers,
 * and offers buttons that open charts of its temperature-dependent properties. Setup happens once,
 * when the view is constructed: a single-compound material stream is wired to a Raoult property
 * package, then text rows are added, then every property curve is sampled in SI and converted to
 * the flowsheet's selected units. The curves are kept as paired x/y lists in fields. The button
 * handlers read those lists later, each time a chart is opened, and turn them into an OxyPlot
 * model shown in a dialog. The view holds no other state, and the data does not refresh after
 * construction.
 */
using System;
using System.Collections.Generic;
using Android.Content;
using Android.Content.Res;
using Android.Util;
using Android.Webkit;
using Android.Widget;
using Android.Views;
using PortableDTL;
using PortableInterfaces;
using PortableDTL.DTL.SimulationObjects.PropertyPackages.Auxiliary;
using PortableDTL.DTL.SimulationObjects.PropertyPackages;
using PortableDTL.DTL.SimulationObjects.Streams;
using PortableSharedClasses.SystemsOfUnits;
using OxyPlot.Series;
using PortableSharedClasses.StaticMethods;

namespace LanleFen
{


	public class PureCompPropsView2 : LinearLayout
	{

		/// <summary>
		/// Supplies the selected unit system, number format and translated labels; Initialize and
		/// its helpers read it without a null check once a compound is present.
		/// </summary>
		public IFlowsheet flowsheet = null;
		/// <summary>
		/// Only the four-argument constructor sets this before Initialize runs, so the other three
		/// constructors leave the panel empty.
		/// </summary>
		private PortableSharedClasses.BaseClasses.ConstantProperties compound = null;
		MaterialStream MatStream;
		/// <summary>
		/// Property package that evaluates the sampled correlations; it is bound to MatStream so
		/// that name-based lookups can find the compound.
		/// </summary>
		RaoultPropertyPackage pp;
		/// <summary>
		/// Pairs of x (temperature) and y (property) lists, one pair per chart; SetupGraphicalData
		/// fills them and the button lambdas read them at click time.
		/// </summary>
		List<Double> vxCp = null, vyCp, vxPvap, vyPvap, vxVisc, vyVisc, vxDHvap, vyDHvap, vxLD, vyLD, vxSD, vySD, vxSCP, vySCP, vxVapVisc, vyVapVisc, vxVapThCond, vyVapThCond, vxLiqThCond, vyLiqThCond, vxSurfTens, vySurfTens, vxLiqCp, vyLiqCp;

		//constructors

		public PureCompPropsView2(Context context) : base(context)
		{
			Initialize();
		}

		public PureCompPropsView2(Context context, IAttributeSet attrs) : base(context, attrs)
		{
			Initialize();
		}

		public PureCompPropsView2(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
		{
			Initialize();
		}

		/// <summary>
		/// Casts the interface to the concrete ConstantProperties type, so any other implementation
		/// throws InvalidCastException here.
		/// </summary>
		public PureCompPropsView2(Context context, IFlowsheet fs, ICompoundConstantProperties cp) : base(context)
		{
			flowsheet = fs;
			compound = (PortableSharedClasses.BaseClasses.ConstantProperties)cp;
			Initialize();
		}

		/// <summary>
		/// Builds the whole panel in a fixed order: stream and package wiring, text sections, curve
		/// sampling, then chart buttons.
		/// </summary>
		private void Initialize()
		{
			// With no compound nothing is inflated or added, which keeps the XML-inflation
			// constructors from failing on the null flowsheet.
			if (compound == null) return;

			this.FocusableInTouchMode = true;

			AddView(global::Android.Views.View.Inflate(this.Context, Resource.Layout.pkg_proppack_detailview, null));

			// The same container id goes to every Shared row helper, so rows appear in the order
			// the calls are made.
			int lid = Resource.Id.content;

			pp = new RaoultPropertyPackage(true);

			// The compound is registered in every phase before EqualizeOverallComposition runs and
			// before the package gets the stream; methods such as AUX_CPi that take only a
			// compound name depend on this wiring.
			MatStream = new MaterialStream("", "");
			MatStream.SetFlowsheet(flowsheet);
			MatStream.SetPropertyPackageObject(pp);
			foreach (var phase in MatStream.Phases.Values)
			{
				phase.Compounds.Add(compound.Name, new PortableSharedClasses.BaseClasses.Compound(compound.Name, ""));
				phase.Compounds[compound.Name].ConstantProperties = compound;
			}
			MatStream.EqualizeOverallComposition();
			pp.CurrentMaterialStream = MatStream;

			LanleFen.Code.Shared.CreateAndAddLabelBoxRow(this, lid, "Constant Properties");
			AddProperties(lid);

			LanleFen.Code.Shared.CreateAndAddLabelBoxRow(this, lid, "Molecular Properties");
			AddMolecularProperties(lid);

			// This must run before the buttons below are created so that each list exists; the
			// lambdas convert the lists with ToArray only when clicked.
			SetupGraphicalData();

			// The unit system is captured once and used for axis titles; the plotted values were
			// already converted with the same system in SetupGraphicalData.
			var su = flowsheet.FlowsheetOptions.SelectedUnitSystem;

			// Salts, ions and black oils get no chart buttons at all; their lists stay empty
			// because of the matching checks in SetupGraphicalData.
			if (!(compound.IsSalt || compound.IsIon || compound.IsBlackOil))
			{
				LanleFen.Code.Shared.CreateAndAddLabelBoxRow(this, lid, "Temperature-Dependent Properties");

				LanleFen.Code.Shared.CreateAndAddLabelBoxRow(this, lid, "Liquid Phase");

				// A chart built from lists where every sample failed gets empty arrays, and
				// CreatePlotModel receives them unchanged.
				LanleFen.Code.Shared.CreateAndAddButtonRow(this, lid, "Heat Capacity", (arg1, arg2, arg3) => {
					DisplayChart(LanleFen.Code.Shared.CreatePlotModel(vxLiqCp.ToArray(), vyLiqCp.ToArray(), 
					                                                                "Heat Capacity", "", "Temperature (" + su.temperature + ")", "Heat Capacity (" + su.heatCapacityCp + ")"));
                });
				LanleFen.Code.Shared.CreateAndAddButtonRow(this, lid, "Vapor Pressure", (arg1, arg2, arg3) => {
					DisplayChart(LanleFen.Code.Shared.CreatePlotModel(vxPvap.ToArray(), vyPvap.ToArray(), 
					                                                                "Vapor Pressure", "", "Temperature (" + su.temperature + ")", "Vapor Pressure (" + su.pressure + ")"));
                });
				LanleFen.Code.Shared.CreateAndAddButtonRow(this, lid, "Heat of Vaporization", (arg1, arg2, arg3) => {
					DisplayChart(LanleFen.Code.Shared.CreatePlotModel(vxDHvap.ToArray(), vyDHvap.ToArray(), "Heat of Vaporization", "", "Temperature (" + su.temperature + ")",
										"Heat of Vaporization (" + su.enthalpy + ")"));
                });
				LanleFen.Code.Shared.CreateAndAddButtonRow(this, lid, "Density", (arg1, arg2, arg3) => {
					DisplayChart(LanleFen.Code.Shared.CreatePlotModel(vxLD.ToArray(), vyLD.ToArray(), "Density", "", "Temperature", "Density (" + su.density + ")"));
                });
				LanleFen.Code.Shared.CreateAndAddButtonRow(this, lid, "Viscosity", (arg1, arg2, arg3) => {
					DisplayChart(LanleFen.Code.Shared.CreatePlotModel(vxVisc.ToArray(), vyVisc.ToArray(), "Viscosity", "", "Temperature (" + su.temperature + ")", "Viscosity (" + su.viscosity + ")"));
				});
				LanleFen.Code.Shared.CreateAndAddButtonRow(this, lid, "Thermal Conductivity", (arg1, arg2, arg3) => {
					DisplayChart(LanleFen.Code.Shared.CreatePlotModel(vxLiqThCond.ToArray(), vyLiqThCond.ToArray(), "Thermal Conductivity", "", "Temperature", "Thermal Conductivity (" + su.thermalConductivity + ")"));
				});
				LanleFen.Code.Shared.CreateAndAddButtonRow(this, lid, "Surface Tension", (arg1, arg2, arg3) => {
					DisplayChart(LanleFen.Code.Shared.CreatePlotModel(vxSurfTens.ToArray(), vySurfTens.ToArray(), "Surface Tension", "", "Temperature (" + su.temperature + ")",
										"Surface Tension (" + su.surfaceTension + ")"));
                });

				LanleFen.Code.Shared.CreateAndAddLabelBoxRow(this, lid, "Vapor Phase");
				LanleFen.Code.Shared.CreateAndAddButtonRow(this, lid, "Ideal Gas Heat Capacity", (arg1, arg2, arg3) => {
					DisplayChart(LanleFen.Code.Shared.CreatePlotModel(vxCp.ToArray(), vyCp.ToArray(), "Ideal Gas Heat Capacity", "", "Temperature (" + su.temperature + ")",
										"Ideal Gas Heat Capacity (" + su.heatCapacityCp + ")"));
				});
				LanleFen.Code.Shared.CreateAndAddButtonRow(this, lid, "Viscosity", (arg1, arg2, arg3) => {
					DisplayChart(LanleFen.Code.Shared.CreatePlotModel(vxVapVisc.ToArray(), vyVapVisc.ToArray(), "Viscosity", "", "Temperature (" + su.temperature + ")",
										"Viscosity (" + su.viscosity + ")"));
				});
				LanleFen.Code.Shared.CreateAndAddButtonRow(this, lid, "Thermal Conductivity", (arg1, arg2, arg3) => {
					DisplayChart(LanleFen.Code.Shared.CreatePlotModel(vxVapThCond.ToArray(), vyVapThCond.ToArray(), "Thermal Conductivity", "", "Temperature (" + su.temperature + ")",
										"Thermal Conductivity (" + su.thermalConductivity + ")"));
				});

				LanleFen.Code.Shared.CreateAndAddLabelBoxRow(this, lid, "Solid Phase");
				LanleFen.Code.Shared.CreateAndAddButtonRow(this, lid, "Heat Capacity", (arg1, arg2, arg3) => {
					DisplayChart(LanleFen.Code.Shared.CreatePlotModel(vxSCP.ToArray(), vySCP.ToArray(), "Heat Capacity", "", "Temperature (" + su.temperature + ")",
										"Heat Capacity (" + su.heatCapacityCp + ")"));
				});
				LanleFen.Code.Shared.CreateAndAddButtonRow(this, lid, "Density", (arg1, arg2, arg3) => {
					DisplayChart(LanleFen.Code.Shared.CreatePlotModel(vxSD.ToArray(), vySD.ToArray(), "Density", "", "Temperature (" + su.temperature + ")",
										"Density (" + su.density + ")"));
				});

			}

		}

		/// <summary>
		/// Creates a new PlotView and AlertDialog on every click, so repeated clicks stack
		/// independent dialogs that share the same PlotModel type but not the instance.
		/// </summary>
		private void DisplayChart(OxyPlot.PlotModel model)
		{
			var pv = new OxyPlot.Xamarin.Android.PlotView(base.Context);
			pv.Model = model;
			// ChartScale is treated as a percentage: a setting of 150 scales chart items by 1.5.
			pv.Model.ScaleChartItems(SharedOptions.ChartScale / 100d);
			// Clickable is the inverse of ChartZoomable; a clickable PlotView consumes touches,
			// which disables pan and zoom.
			pv.Clickable = !SharedOptions.ChartZoomable; //SET false TO ENABLE ZOOM, SET true TO DISABLE.
			pv.LongClickable = !SharedOptions.ChartZoomable; //SET false TO ENABLE ZOOM, SET true TO DISABLE.
			pv.Visibility = Android.Views.ViewStates.Visible;
			LanleFen.Code.Shared.ConfigureColors(pv);
			// Passing true refreshes the plot data as well as redrawing it, which is needed
			// because the model was just assigned.
			pv.InvalidatePlot(true);
			Android.App.AlertDialog.Builder builder = new Android.App.AlertDialog.Builder(base.Context);
			builder.SetView(pv);
			builder.Create().Show();
		}

		/// <summary>
		/// Adds one description row per constant; values stored in SI are converted with
		/// ConvertFromSI, and the unit name is appended to the label.
		/// </summary>
		private void AddProperties(int lid)
		{
			var units = flowsheet.FlowsheetOptions.SelectedUnitSystem;
			var nf = flowsheet.FlowsheetOptions.NumberFormat;

			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, "Name", compound.Name);
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, "ID", compound.ID.ToString());
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("Database"), compound.OriginalDB);
			// Molar weight is shown without conversion and only labelled with the selected unit.
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("Massamolar") + " (" + units.molecularWeight + ")", compound.Molar_Weight.ToString(nf));
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("TemperaturaCrtica") + " (" + units.temperature + ")", UnitsConverter.ConvertFromSI(units.temperature, compound.Critical_Temperature).ToString(nf));
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("PressoCrtica") + " (" + units.pressure + ")", UnitsConverter.ConvertFromSI(units.pressure, compound.Critical_Pressure).ToString(nf));
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("VolumeCrtico") + " (" + units.molar_volume + ")", UnitsConverter.ConvertFromSI(units.molar_volume, compound.Critical_Volume).ToString(nf));
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("CompressibilidadeCrt"), compound.Critical_Compressibility.ToString(nf));
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("FatorAcntrico"), compound.Acentric_Factor.ToString(nf));
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("EntalpiadeFormaodoGs") + " (" + units.enthalpy + ")", UnitsConverter.ConvertFromSI(units.enthalpy, compound.IG_Enthalpy_of_Formation_25C).ToString(nf));
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("EnergyFlowdeGibbsdeForm2") + " (" + units.enthalpy + ")", UnitsConverter.ConvertFromSI(units.enthalpy, compound.IG_Gibbs_Energy_of_Formation_25C).ToString(nf));
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("PontoNormaldeEbulio") + " (" + units.temperature + ")", UnitsConverter.ConvertFromSI(units.temperature, compound.Normal_Boiling_Point).ToString(nf));
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("TemperatureOfFusion") + " (" + units.temperature + ")", UnitsConverter.ConvertFromSI(units.temperature, compound.TemperatureOfFusion).ToString(nf));
			// These values are shown as stored, under fixed unit labels (kJ/mol, mL/mol) that
			// ignore the selected unit system.
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("EnthalpyOfFusionAtTf") + " (kJ/mol)", compound.EnthalpyOfFusionAtTf.ToString(nf));
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("ChaoSeaderAcentricFactor"), compound.Chao_Seader_Acentricity.ToString(nf));
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("ChaoSeaderSolubilityParameter"), compound.Chao_Seader_Solubility_Parameter.ToString(nf));
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("ChaoSeaderLiquidMolarVolume") + " (mL/mol)", compound.Chao_Seader_Liquid_Molar_Volume.ToString(nf));
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("RackettCompressibility"), compound.Z_Rackett.ToString(nf));
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("PengRobinsonVolumeTranslationCoefficient"), compound.PR_Volume_Translation_Coefficient.ToString(nf));
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("SRKVolumeTranslationCoefficient"), compound.SRK_Volume_Translation_Coefficient.ToString(nf));
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, "UNIQUAC R", compound.UNIQUAC_R.ToString(nf));
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, "UNIQUAC Q", compound.UNIQUAC_Q.ToString(nf));
		}

		/// <summary>
		/// Adds identifier rows; a null Formula, SMILES or InChI is passed straight to the row
		/// helper.
		/// </summary>
		private void AddMolecularProperties(int lid)
		{

			string groups = "";

			// Builds text of the form "group count, group count" from the group dictionary. For
			// example, two entries give "A 2, B 1, " before trimming and "A 2, B 1" after. With no
			// groups the string stays empty.
			if (compound.MODFACGroups != null)
			{
				var Modfac = new Modfac();
				foreach (int k in compound.MODFACGroups.Keys)
				{
					groups += Modfac.ID2Group(k) + " " + compound.MODFACGroups[k].ToString() + ", ";
				}
				// TrimEnd removes every trailing comma and space, not just the last separator.
				groups = groups.TrimEnd(',', ' ');
			}

			var formula = compound.Formula;
			var smiles = compound.SMILES;
			var inchi = compound.InChI;

			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, flowsheet.GetTranslatedString("CASNumber"), compound.CAS_Number);
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, "Formula", formula);
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, "MODFAC Groups", groups);
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, "SMILES String", smiles);
			LanleFen.Code.Shared.CreateAndAddDescriptionRow(this, lid, "InChI String", inchi);

		}

		/// <summary>
		/// Samples each property curve in SI kelvin and stores converted (x, y) pairs in the list
		/// fields. Points whose evaluation throws are skipped, so a list can hold fewer points than
		/// were attempted.
		/// </summary>
		private void SetupGraphicalData()
		{
			// The local variable shadows the field; both refer to the same package instance.
			var pp = this.pp;

			var units = flowsheet.FlowsheetOptions.SelectedUnitSystem;
			var nf = flowsheet.FlowsheetOptions.NumberFormat;

			vxCp = new List<Double>();
			vyCp = new List<Double>();
			vxPvap = new List<Double>();
			vyPvap = new List<Double>();
			vxVisc = new List<Double>();
			vyVisc = new List<Double>();
			vxDHvap = new List<Double>();
			vyDHvap = new List<Double>();
			vxLD = new List<Double>();
			vyLD = new List<Double>();
			vxSD = new List<Double>();
			vySD = new List<Double>();
			vxSCP = new List<Double>();
			vySCP = new List<Double>();
			vxVapVisc = new List<Double>();
			vyVapVisc = new List<Double>();
			vxVapThCond = new List<Double>();
			vyVapThCond = new List<Double>();
			vxLiqThCond = new List<Double>();
			vyLiqThCond = new List<Double>();
			vxSurfTens = new List<Double>();
			vySurfTens = new List<Double>();
			vxLiqCp = new List<Double>();
			vyLiqCp = new List<Double>();

			// Black oils leave all lists empty but non-null, so the chart lambdas can still call
			// ToArray.
			if (!compound.IsBlackOil)
			{
				double T = 0, Tmin, Tmax, step;
				double npoints = 0;

				// The ideal-gas Cp curve uses a fixed 200–1500 K range with step (1500-200)/50 =
				// 26 K, ignoring any stored correlation limits.
				Tmin = 200.0;
				Tmax = 1500.0;

				step = (Tmax - Tmin) / 50; T = Tmin;
				vxCp.Clear();
				vyCp.Clear();

				// Non-short-circuit & on two bools gives the same result as &&; ions and salts
				// skip every curve.
				if (!compound.IsIon & !compound.IsSalt)
				{
					// This loop stops on T <= Tmax rather than on a point count, so the final
					// sample depends on how the repeated step additions round.
					do
					{
						try
						{
							// The catch below swallows every exception for this single point, and
							// the loop then continues with the next temperature.
							var v0 = UnitsConverter.ConvertFromSI(units.temperature, T);
							var v1 = UnitsConverter.ConvertFromSI(units.heatCapacityCp, pp.AUX_CPi(compound.Name, T));
							vxCp.Add(v0);
							vyCp.Add(v1);

						}
						catch (Exception ex)
						{

						}
						T += step;
					} while (T <= Tmax);
				}

				PortableSharedClasses.BaseClasses.ConstantProperties cprop = this.compound;

				// Only the stored minimum is tested; when it is non-zero the stored maximum is
				// used as is. Otherwise the range falls back to 0.6·Tc..Tc. For example, Tc = 500
				// K gives 300–500 K with a 4 K step.
				if (cprop.Vapor_Viscosity_Tmin != 0.0)
				{
					Tmin = 0.6 * cprop.Vapor_Viscosity_Tmin;
					Tmax = cprop.Vapor_Viscosity_Tmax;
				}
				else
				{
					Tmin = 0.6 * cprop.Critical_Temperature;
					Tmax = cprop.Critical_Temperature;
				}

				// From here on, each curve attempts exactly 51 points, T = Tmin + i·step for i =
				// 0..50, counted by npoints instead of comparing T.
				step = (Tmax - Tmin) / 50; T = Tmin;
				npoints = 0;
				vxVapVisc.Clear();
				vyVapVisc.Clear();

				if (!compound.IsIon & !compound.IsSalt)
				{
					do
					{
						try
						{
							var v0 = UnitsConverter.ConvertFromSI(units.temperature, T);
							var v1 = UnitsConverter.ConvertFromSI(units.viscosity, pp.AUX_VAPVISCi(this.compound, T));
							vxVapVisc.Add(v0);
							vyVapVisc.Add(v1);

						}
						catch (Exception ex)
						{

						}
						T += step; npoints += 1;
					} while (npoints != 51);
				}

				cprop = this.compound;

				// Each bound falls back on its own: a missing minimum becomes the normal boiling
				// point and a missing maximum becomes Tc.
				Tmin = cprop.Vapor_Thermal_Conductivity_Tmin;
				Tmax = cprop.Vapor_Thermal_Conductivity_Tmax;

				if (Tmin == 0.0)
				{
					Tmin = cprop.Normal_Boiling_Point;
				}
				if (Tmax == 0.0)
				{
					Tmax = cprop.Critical_Temperature;
				}

				step = (Tmax - Tmin) / 50; T = Tmin;
				npoints = 0;
				vxVapThCond.Clear();
				vyVapThCond.Clear();

				if (!compound.IsIon & !compound.IsSalt)
				{
					do
					{
						try
						{
							var v0 = UnitsConverter.ConvertFromSI(units.temperature, T);
							// Vapor thermal conductivity is evaluated at a fixed 101325 Pa (one
							// standard atmosphere).
							var v1 = UnitsConverter.ConvertFromSI(units.thermalConductivity, pp.AUX_VAPTHERMCONDi(this.compound, T, 101325));
							vxVapThCond.Add(v0);
							vyVapThCond.Add(v1);

						}
						catch (Exception ex)
						{

						}
						T += step; npoints += 1;
					} while (npoints != 51);
				}

				cprop = this.compound;

				// Fallback chain for the liquid range: stored Tmin, else fusion temperature, else
				// 0.6·NBP, and Tmax else 0.99·NBP. For example, NBP = 350 K with no fusion data
				// gives 210–346.5 K and a step of 2.73 K.
				Tmin = cprop.Liquid_Heat_Capacity_Tmin;
				Tmax = cprop.Liquid_Heat_Capacity_Tmax;
				if (Tmin == 0.0)
				{
					Tmin = cprop.TemperatureOfFusion;
				}
				if (Tmin == 0)
				{
					Tmin = cprop.Normal_Boiling_Point * 0.6;
				}
				if (Tmax == 0)
				{
					Tmax = cprop.Normal_Boiling_Point * 0.99;
				}

				step = (Tmax - Tmin) / 50; T = Tmin;
				npoints = 0;
				vxLiqCp.Clear();
				vyLiqCp.Clear();

				if (!compound.IsIon & !compound.IsSalt)
				{
					do
					{
						try
						{
							var v0 = UnitsConverter.ConvertFromSI(units.temperature, T);
							var v1 = UnitsConverter.ConvertFromSI(units.heatCapacityCp, pp.AUX_LIQ_Cpi(this.compound, T));
							vxLiqCp.Add(v0);
							vyLiqCp.Add(v1);

						}
						catch (Exception ex)
						{

						}
						T += step; npoints += 1;
					} while (npoints != 51);
				}

				cprop = this.compound;

				// Missing heat-of-vaporization limits become 0.6·Tc and 0.999·Tc, which keeps the
				// last point just below the critical temperature.
				Tmin = cprop.HVap_TMIN;
				Tmax = cprop.HVap_TMAX;
				if (Tmin == 0.0)
				{
					Tmin = 0.6 * cprop.Critical_Temperature;
				}

				if (Tmax == 0.0)
				{
					Tmax = cprop.Critical_Temperature * 0.999;
				}

				step = (Tmax - Tmin) / 50; T = Tmin;
				npoints = 0;
				vxDHvap.Clear();
				vyDHvap.Clear();

				if (!compound.IsIon & !compound.IsSalt)
				{
					do
					{
						try
						{
							var v0 = UnitsConverter.ConvertFromSI(units.temperature, T);
							var v1 = UnitsConverter.ConvertFromSI(units.enthalpy, pp.AUX_HVAPi(compound.Name, T));
							vxDHvap.Add(v0);
							vyDHvap.Add(v1);

						}
						catch (Exception ex)
						{

						}
						T += step; npoints += 1;
					} while (npoints != 51);
				}

				cprop = this.compound;

				// Vapor pressure falls back to 0.4·Tc..Tc, a wider low end than the other Tc-based
				// curves.
				Tmin = cprop.Vapor_Pressure_TMIN;
				Tmax = cprop.Vapor_Pressure_TMAX;
				if (Tmin == 0.0)
				{
					Tmin = 0.4 * cprop.Critical_Temperature;
				}

				if (Tmax == 0.0)
				{
					Tmax = cprop.Critical_Temperature;
				}

				step = (Tmax - Tmin) / 50; T = Tmin;
				npoints = 0;
				vxPvap.Clear();
				vyPvap.Clear();

				if (!compound.IsIon & !compound.IsSalt)
				{
					do
					{
						try
						{
							var v0 = UnitsConverter.ConvertFromSI(units.temperature, T);
							var v1 = UnitsConverter.ConvertFromSI(units.pressure, pp.AUX_PVAPi(compound.Name, T));
							vxPvap.Add(v0);
							vyPvap.Add(v1);

						}
						catch (Exception ex)
						{

						}
						T += step; npoints += 1;
					} while (npoints != 51);
				}

				cprop = this.compound;

				// Same fallback chain as liquid Cp except that the upper default is 0.999·NBP.
				Tmin = cprop.Surface_Tension_Tmin;
				Tmax = cprop.Surface_Tension_Tmax;
				if (Tmin == 0.0)
				{
					Tmin = cprop.TemperatureOfFusion;
				}
				if (Tmin == 0)
				{
					Tmin = cprop.Normal_Boiling_Point * 0.6;
				}
				if (Tmax == 0)
				{
					Tmax = cprop.Normal_Boiling_Point * 0.999;
				}

				step = (Tmax - Tmin) / 50; T = Tmin;
				npoints = 0;
				vxSurfTens.Clear();
				vySurfTens.Clear();

				if (!compound.IsIon & !compound.IsSalt)
				{
					do
					{
						try
						{
							var v0 = UnitsConverter.ConvertFromSI(units.temperature, T);
							var v1 = UnitsConverter.ConvertFromSI(units.surfaceTension, pp.AUX_SURFTi(this.compound, T));
							vxSurfTens.Add(v0);
							vySurfTens.Add(v1);

						}
						catch (Exception ex)
						{

						}
						T += step; npoints += 1;
					} while (npoints != 51);
				}

				cprop = this.compound;

				// Liquid viscosity always uses 0.6·Tc..Tc and ignores any stored correlation
				// limits, evaluated at 101325 Pa.
				Tmin = 0.6 * cprop.Critical_Temperature;
				Tmax = cprop.Critical_Temperature;
				step = (Tmax - Tmin) / 50; T = Tmin;
				npoints = 0;
				vxVisc.Clear();
				vyVisc.Clear();

				if (!compound.IsIon & !compound.IsSalt)
				{
					do
					{
						try
						{
							var v0 = UnitsConverter.ConvertFromSI(units.temperature, T);
							var v1 = UnitsConverter.ConvertFromSI(units.viscosity, pp.AUX_LIQVISCi(compound.Name, T, 101325));
							vxVisc.Add(v0);
							vyVisc.Add(v1);

						}
						catch (Exception ex)
						{

						}
						T += step; npoints += 1;
					} while (npoints != 51);
				}

				cprop = this.compound;

				// Liquid density uses the fusion temperature and then 0.6·NBP as the minimum
				// fallback, and 0.999·NBP as the maximum.
				Tmin = cprop.Liquid_Density_Tmin;
				Tmax = cprop.Liquid_Density_Tmax;
				if (Tmin == 0.0)
				{
					Tmin = cprop.TemperatureOfFusion;
				}
				if (Tmin == 0)
				{
					Tmin = cprop.Normal_Boiling_Point * 0.6;
				}
				if (Tmax == 0)
				{
					Tmax = cprop.Normal_Boiling_Point * 0.999;
				}

				step = (Tmax - Tmin) / 50; T = Tmin;
				npoints = 0;
				vxLD.Clear();
				vyLD.Clear();

				if (!compound.IsIon & !compound.IsSalt)
				{
					do
					{
						try
						{
							var v0 = UnitsConverter.ConvertFromSI(units.temperature, T);
							var v1 = UnitsConverter.ConvertFromSI(units.density, pp.AUX_LIQDENSi(this.compound, T));
							vxLD.Add(v0);
							vyLD.Add(v1);

						}
						catch (Exception ex)
						{

						}
						T += step; npoints += 1;
					} while (npoints != 51);
				}

				cprop = this.compound;

				// Liquid thermal conductivity applies the same three fallbacks as liquid density.
				Tmin = cprop.Liquid_Thermal_Conductivity_Tmin;
				Tmax = cprop.Liquid_Thermal_Conductivity_Tmax;
				if (Tmin == 0.0)
				{
					Tmin = cprop.TemperatureOfFusion;
				}
				if (Tmin == 0.0)
				{
					Tmin = cprop.Normal_Boiling_Point * 0.6;
				}
				if (Tmax == 0.0)
				{
					Tmax = cprop.Normal_Boiling_Point * 0.999;
				}

				step = (Tmax - Tmin) / 50; T = Tmin;
				npoints = 0;
				vxLiqThCond.Clear();
				vyLiqThCond.Clear();

				if (!compound.IsIon & !compound.IsSalt)
				{
					do
					{
						try
						{
							var v0 = UnitsConverter.ConvertFromSI(units.temperature, T);
							var v1 = UnitsConverter.ConvertFromSI(units.thermalConductivity, pp.AUX_LIQTHERMCONDi(this.compound, T));
							vxLiqThCond.Add(v0);
							vyLiqThCond.Add(v1);

						}
						catch (Exception ex)
						{

						}
						T += step; npoints += 1;
					} while (npoints != 51);
				}

				cprop = this.compound;

				// Solid density defaults to 50 K up to the fusion temperature.
				Tmin = cprop.Solid_Density_Tmin;
				Tmax = cprop.Solid_Density_Tmax;
				if (Tmin == 0.0)
				{
					Tmin = 50;
				}
				if (Tmax == 0.0)
				{
					Tmax = cprop.TemperatureOfFusion;
				}
				// A zero fusion temperature replaces Tmax with 0.3·NBP even when a stored maximum
				// exists. For example, NBP = 400 K gives 50–120 K with a 1.4 K step.
				if (cprop.TemperatureOfFusion == 0.0)
				{
					Tmax = cprop.Normal_Boiling_Point * 0.3;
				}

				step = (Tmax - Tmin) / 50; T = Tmin;
				npoints = 0;
				vxSD.Clear();
				vySD.Clear();

				if (!compound.IsIon & !compound.IsSalt)
				{
					do
					{
						try
						{
							var v0 = UnitsConverter.ConvertFromSI(units.temperature, T);
							var v1 = UnitsConverter.ConvertFromSI(units.density, pp.AUX_SOLIDDENSi(this.compound, T));
							vxSD.Add(v0);
							vySD.Add(v1);

						}
						catch (Exception ex)
						{

						}
						T += step; npoints += 1;
					} while (npoints != 51);
				}

				cprop = this.compound;

				// Solid heat capacity repeats the solid density range rules, including the 0.3·NBP
				// override when no fusion temperature is stored.
				Tmin = cprop.Solid_Heat_Capacity_Tmin;
				Tmax = cprop.Solid_Heat_Capacity_Tmax;
				if (Tmin == 0.0)
				{
					Tmin = 50;
				}
				if (Tmax == 0.0)
				{
					Tmax = cprop.TemperatureOfFusion;
				}
				if (cprop.TemperatureOfFusion == 0.0)
				{
					Tmax = cprop.Normal_Boiling_Point * 0.3;
				}

				step = (Tmax - Tmin) / 50; T = Tmin;
				npoints = 0;
				vxSCP.Clear();
				vySCP.Clear();

				if (!compound.IsIon & !compound.IsSalt)
				{
					do
					{
						try
						{
							var v0 = UnitsConverter.ConvertFromSI(units.temperature, T);
							var v1 = UnitsConverter.ConvertFromSI(units.heatCapacityCp, pp.AUX_SolidHeatCapacity(this.compound, T));
							vxSCP.Add(v0);
							vySCP.Add(v1);

						}
						catch (Exception ex)
						{

						}
						T += step; npoints += 1;
					} while (npoints != 51);
				}
			}
		}

	}



}
