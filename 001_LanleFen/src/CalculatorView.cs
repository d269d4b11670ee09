/*
 * Builds the Android editing screen for a flowsheet's calculator, held in the concrete Flowsheet's
 * MobileSpreadsheet: two checkboxes, then three growing lists of imported variables, simple
 * expressions and exported expressions. The screen is built only when a flowsheet is passed
 * through the two-argument constructor that takes one. Each Add method inflates a card, adds it to
 * its list container, and fills it with rows whose callbacks write straight into the model object.
 * Each card's delete button removes both the dictionary entry and the card. The Object spinners
 * rebuild the Property spinner's list, and a blank entry at position 0 means nothing is selected.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.OS;
using Android.Text;
using Android.Util;
using Android.Views;
using Android.Widget;
using static Android.Views.ViewGroup;
using PortableInterfaces.Interfaces.Flowsheet;
using LanleFen.Code;
using PortableFlowsheetBase.Optimization;
using static Xamarin.Essentials.Permissions;
using Newtonsoft.Json.Linq;
using PortableInterfaces.Enums;
using Android.Gestures;
using Microsoft.AppCenter.Analytics;
using PortableFlowsheetSolver;
using System.IO;
using Android.Graphics.Drawables;
using Android.Icu.Text;
using SkiaSharp;
using Path = System.IO.Path;
using InputTypes = Android.Text.InputTypes;
using PortableInterfaces.Interfaces.UnitOfMeasure;
using PortableFlowsheetBase;
using System.Xml.Linq;
using Microsoft.AppCenter.Crashes;

namespace LanleFen
{
	public class CalculatorView : LinearLayout
	{

		/// <summary>
		/// Must be set before Initialize runs, and only the constructor taking an IFlowsheet
		/// assigns it first, so the other constructors produce an empty layout.
		/// </summary>
		public PortableInterfaces.IFlowsheet flowsheet;

		public CalculatorView(Android.Content.Context context) : base(context)
		{
			Initialize();
		}

		public CalculatorView(Android.Content.Context context, IAttributeSet attrs) : base(context, attrs)
		{
			Initialize();
		}

		public CalculatorView(Android.Content.Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
		{
			Initialize();
		}

		public CalculatorView(Android.Content.Context context, PortableInterfaces.IFlowsheet fs) : base(context)
		{
			flowsheet = fs;
			Initialize();
		}

		private void Initialize()
		{
			// The three framework constructors always stop here, because the field is still null
			// while Initialize runs from them.
			if (flowsheet == null) return;

			this.FocusableInTouchMode = true;

			// MobileSpreadsheet is reached only through the concrete Flowsheet type, so the cast
			// throws InvalidCastException for any other IFlowsheet implementation.
			var fsheet = (Flowsheet)flowsheet;

			// These run before any row is built, so every value and expression the rows show comes
			// after both updates.
			fsheet.MobileSpreadsheet.UpdateImported();
			fsheet.MobileSpreadsheet.UpdateExpressions();

			var su = flowsheet.FlowsheetOptions.SelectedUnitSystem;
			var numberformat = flowsheet.FlowsheetOptions.NumberFormat;

			this.AddView(View.Inflate(Context, Resource.Layout.flowsheet_generic_view, null));

			var idcont = Resource.Id.linearlayout_flowsheet_generic_container;

			var container = (LinearLayout)this.FindViewById(idcont);

			// Each Shared helper gets this view and the container id, so the rows stack inside the
			// inflated container in call order.
			Shared.CreateAndAddDescriptionRow(this, idcont, "Use the Calculator to import variables from the flowsheet, perform calculations with them and export the results back to flowsheet object properties.");

			Shared.CreateAndAddCheckBoxRow(this, idcont, "Calculator Active", fsheet.MobileSpreadsheet.Active, (o, e, re1) =>
			{
				fsheet.MobileSpreadsheet.Active = re1.Checked;
			});

			Shared.CreateAndAddDescriptionRow(this, idcont, "Check/uncheck to activate/deactivate the Calculator.");

			Shared.CreateAndAddCheckBoxRow(this, idcont, "Update before solving flowsheet", fsheet.MobileSpreadsheet.UpdateBeforeSolving, (o, e, re1) =>
			{
				fsheet.MobileSpreadsheet.UpdateBeforeSolving = re1.Checked;
			});

			Shared.CreateAndAddDescriptionRow(this, idcont, "If checked, Calculator operations will run before solving the flowsheet.");

			//IMPORTED VARIABLES

			var ivcontainer = new LinearLayout(Context);
			ivcontainer.Orientation = Orientation.Vertical;
			// One LayoutParams instance is given to all three list containers.
			LayoutParams p = new LinearLayout.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.WrapContent);
			ivcontainer.LayoutParameters = p;

			// Object tags with a blank first entry, so Object spinner position 0 means no object.
			// This one list is shared by every imported and exported card, so a position means the
			// same tag in all of them.
			var objs = flowsheet.SimulationObjects.Values.Select(x2 => x2.GraphicObject.Tag).ToList();
			objs.Insert(0, "");

			foreach(var newiv in fsheet.MobileSpreadsheet.ImportedVariables.Values)
			{
				AddImportedVariable(newiv, ivcontainer, objs);
			}

			Shared.CreateAndAddLabelAndButtonRow(this, idcont, "Imported Variables", Resource.Drawable.plus, (s, re2) =>
			{
				var newiv = new ImportedVariable();
				// The key is a random integer as text, and the default name counts the existing
				// entries: with two variables present the new one is named "var2".
				newiv.ID = new Random().Next().ToString();
				newiv.Name = "var" + fsheet.MobileSpreadsheet.ImportedVariables.Count.ToString();
				fsheet.MobileSpreadsheet.ImportedVariables.Add(newiv.ID, newiv);
				AddImportedVariable(newiv, ivcontainer, objs);
			});

			Shared.CreateAndAddDescriptionRow(this, idcont, "Imported variables are properties from flowsheet objects.");

			// The list container is attached after its header and description rows, so existing
			// and added cards appear below them.
			container.AddView(ivcontainer);

			//SIMPLE EXPRESSIONS

			var secontainer = new LinearLayout(Context);
			secontainer.Orientation = Orientation.Vertical;
			secontainer.LayoutParameters = p;

			foreach (var newse in fsheet.MobileSpreadsheet.SimpleExpressions.Values)
			{
				AddSimpleExpression(newse, secontainer);
			}

			Shared.CreateAndAddLabelAndButtonRow(this, idcont, "Simple Expressions", Resource.Drawable.plus, (s, re2) =>
			{
				var newse = new SimpleExpression();
				newse.ID = new Random().Next().ToString();
				newse.Name = "expr" + fsheet.MobileSpreadsheet.SimpleExpressions.Count.ToString();
				fsheet.MobileSpreadsheet.SimpleExpressions.Add(newse.ID, newse);
				AddSimpleExpression(newse, secontainer);
			});

			Shared.CreateAndAddDescriptionRow(this, idcont, "Simple expressions are math expressions which use imported variables to produce a number.");

			container.AddView(secontainer);

			//EXPORTED EXPRESSIONS

			var eecontainer = new LinearLayout(Context);
			eecontainer.Orientation = Orientation.Vertical;
			eecontainer.LayoutParameters = p;

			foreach (var newee in fsheet.MobileSpreadsheet.ExportedExpressions.Values)
			{
				AddExportedExpression(newee, eecontainer, objs);
			}

			Shared.CreateAndAddLabelAndButtonRow(this, idcont, "Exported Expressions", Resource.Drawable.plus, (s, re2) =>
			{
				var newee = new ExportedExpression();
				newee.ID = new Random().Next().ToString();
				newee.Name = "eexpr" + fsheet.MobileSpreadsheet.ExportedExpressions.Count.ToString();
				fsheet.MobileSpreadsheet.ExportedExpressions.Add(newee.ID, newee);
				AddExportedExpression(newee, eecontainer, objs);
			});

			Shared.CreateAndAddDescriptionRow(this, idcont, "Exported expressions are math expressions which use imported variables and simple expression results to produce a number which can be exported back to the flowsheet as an object property.");

			container.AddView(eecontainer);

		}

		/// <summary>
		/// Builds one card for an imported variable. proplist holds raw property names and
		/// proplist2 their translated labels at the same positions. Both start with a blank entry
		/// so that spinner positions line up with the raw names.
		/// </summary>
		private void AddImportedVariable(ImportedVariable newiv, LinearLayout ivcontainer, List<string> objs)
		{
			var fsheet = (Flowsheet)flowsheet;
			var su = flowsheet.FlowsheetOptions.SelectedUnitSystem;
			var numberformat = flowsheet.FlowsheetOptions.NumberFormat;
			List<string> proplist = new List<string>();
			List<string> proplist2 = new List<string>();
			proplist.Add("");
			proplist2.Add("");

			var container = View.Inflate(Context, Resource.Layout.generic_editornumber_row, null);

			// A random number plus the entry count plus one. The rows below are created through
			// ivcontainer with this Id as their target, so the card must be added to ivcontainer
			// first.
			container.Id = new Random().Next() + fsheet.MobileSpreadsheet.ImportedVariables.Count + 1;

			ivcontainer.AddView(container);

			LinearLayout.LayoutParams p = new LinearLayout.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.WrapContent);
			p.SetMargins(3, 3, 3, 3);

			container.LayoutParameters = p;

			((ImageButton)Shared.CreateAndAddLabelAndButtonRow(ivcontainer, container.Id, "Variable", Resource.Drawable.delete_icon1, (o, re2) =>
			{
			}).GetChildAt(1)).Click += (sender2, e2) => {

				// The label-and-button helper's own callback is empty, and deletion is wired to
				// the Click of the row's second child, the ImageButton. The entry is removed by ID
				// and the card view is dropped.
				fsheet.MobileSpreadsheet.ImportedVariables.Remove(newiv.ID);
				ivcontainer.RemoveView(container);

			};

			Shared.CreateAndAddStringEditorRow(ivcontainer, container.Id, "Name", newiv.Name, (o, e, re1) =>
			{
				newiv.Name = re1.Text;
			});

			// Declared before the Object spinner so its callback can reach the Property spinner,
			// which is assigned further down.
			Spinner spinprop = null;
			int index = 0;
			// When ObjectID names an existing object, its tag's position in objs preselects it;
			// otherwise position 0, the blank entry, is shown.
			if (flowsheet.SimulationObjects.ContainsKey(newiv.ObjectID))
			{
				index = objs.IndexOf(flowsheet.SimulationObjects[newiv.ObjectID].GraphicObject.Tag);
			}

			Shared.CreateAndAddSpinnerRow(ivcontainer, container.Id, "Object", objs, index, (o, e, re1) =>
			{
				if (re1.SelectedItemPosition > 0)
				{
					// The tag picked in the spinner finds the object, and ObjectID stores its
					// Name, which is the key the ContainsKey checks use.
					var obj = flowsheet.GetFlowsheetSimulationObject(objs[re1.SelectedItemPosition]);
					newiv.ObjectID = obj.Name;
					// Reassigning proplist here changes the variable the Property callback
					// captured, so later selections index into the new list, not the initial one.
					proplist = obj.GetProperties(PropertyType.ALL).ToList();
					proplist.Insert(0, "");
					proplist2 = proplist.Select(x => flowsheet.GetTranslatedString(x)).ToList();
					var spinadapter = new ArrayAdapter(this.Context, Android.Resource.Layout.SimpleSpinnerDropDownItem, 0, proplist2);
					spinprop.Adapter = spinadapter;
				}
				else
				{
					// Picking the blank entry clears the property choices but leaves ObjectID
					// unchanged.
					spinprop.Adapter = null;
				}
			});

			// Prefills the property list for a saved object so the Property spinner opens on the
			// saved property. IndexOf yields -1 when that property is not in the list.
			int index2 = 0;
			if (flowsheet.SimulationObjects.ContainsKey(newiv.ObjectID))
			{
				var obj = flowsheet.SimulationObjects[newiv.ObjectID];
				proplist = obj.GetProperties(PropertyType.ALL).ToList();
				proplist.Insert(0, "");
				proplist2 = proplist.Select(x => flowsheet.GetTranslatedString(x)).ToList();
				index2 = proplist.IndexOf(newiv.ObjectProperty);
			}

			// Assigned only at the end of the method, and the Property callback reads it through
			// its closure.
			TextView tvunits = null;

			spinprop = Shared.CreateAndAddSpinnerRow(ivcontainer, container.Id, "Property", proplist2,
				index2, (o, e, re1) =>
			{
				// Position 0 is the blank entry and is ignored.
				if (spinprop.SelectedItemPosition > 0)
				{
					// The position maps through proplist, not proplist2, so the model keeps the
					// untranslated name. For example, position 3 stores proplist[3] while the user
					// saw proplist2[3].
					newiv.ObjectProperty = proplist[re1.SelectedItemPosition];
					newiv.PropertyUnit = fsheet.SimulationObjects[newiv.ObjectID].GetPropertyUnit(newiv.ObjectProperty, su);
					// Unit and value are both read in the selected unit system su, and the boxed
					// value is cast to double.
					newiv.CurrentValue = (double)fsheet.SimulationObjects[newiv.ObjectID].GetPropertyValue(newiv.ObjectProperty, su);
					tvunits.Text = "Current Value: " + newiv.CurrentValue.ToString(numberformat) + " " + newiv.PropertyUnit;
				}
			});

			tvunits = Shared.CreateAndAddRegularLabelBoxRow(ivcontainer, container.Id, "Current Value: " + newiv.CurrentValue.ToString(numberformat) + " " + newiv.PropertyUnit);

		}

		/// <summary>
		/// Builds one card for a simple expression: name, expression text, an Evaluate button and a
		/// read-only result box.
		/// </summary>
		private void AddSimpleExpression(SimpleExpression newse, LinearLayout secontainer)
		{

			var fsheet = (Flowsheet)flowsheet;
			var ms = fsheet.MobileSpreadsheet;
			var su = flowsheet.FlowsheetOptions.SelectedUnitSystem;
			var numberformat = flowsheet.FlowsheetOptions.NumberFormat;

			var container = View.Inflate(Context, Resource.Layout.generic_editornumber_row, null);

			container.Id = new Random().Next() + fsheet.MobileSpreadsheet.SimpleExpressions.Count + 1;

			secontainer.AddView(container);

			LinearLayout.LayoutParams p = new LinearLayout.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.WrapContent);
			p.SetMargins(3, 3, 3, 3);

			container.LayoutParameters = p;

			((ImageButton)Shared.CreateAndAddLabelAndButtonRow(secontainer, container.Id, "Simple Expression", Resource.Drawable.delete_icon1, (o, re2) =>
			{
			}).GetChildAt(1)).Click += (sender2, e2) => {

				// Removes the entry through the same spreadsheet reference that holds
				// SimpleExpressions.
				ms.SimpleExpressions.Remove(newse.ID);
				secontainer.RemoveView(container);

			};

			Shared.CreateAndAddStringEditorRow(secontainer, container.Id, "Name", newse.Name, (o, e, re1) =>
			{
				newse.Name = re1.Text;
			});

			Shared.CreateAndAddRegularLabelBoxRow(secontainer, container.Id, "Expression:");

			// Each text change is written to newse.Expression, so Evaluate always uses the latest
			// text.
			Shared.CreateAndAddFullTextBoxRow(secontainer, container.Id, newse.Expression, (o, e, re1) =>
			{
				newse.Expression = re1.Text;
			});

			EditText etresult = null;

			// Evaluates once while building to fill the result box. If the first call throws, the
			// second is skipped, CurrentValue keeps its old value, and the box shows "Error: "
			// plus the message.
			string resstring = "";
			try
			{
				resstring = ms.EvaluateSimpleExpression(newse.ID).ToString(numberformat);
				newse.CurrentValue = ms.EvaluateSimpleExpression(newse.ID);
			}
			catch (Exception ex)
			{
				resstring = "Error: " + ex.Message;
			}

			// Re-runs the same evaluation on demand and writes into etresult, which the closure
			// reads after it is assigned below.
			Shared.CreateAndAddButtonRow(secontainer, container.Id, "Evaluate Expression", (o, e, re1) =>
			{

				try
				{
					resstring = ms.EvaluateSimpleExpression(newse.ID).ToString(numberformat);
					newse.CurrentValue = ms.EvaluateSimpleExpression(newse.ID);
				}
				catch (Exception ex)
				{
					resstring = "Error: " + ex.Message;
				}

				etresult.Text = resstring;

			});

			// This row's change callback is empty, and the box is then disabled, so it only shows
			// results.
			etresult = Shared.CreateAndAddFullTextBoxRow(secontainer, container.Id, resstring, (o, e, re1) =>
			{

			});

			etresult.Enabled = false;

		}

		/// <summary>
		/// Builds one card for an exported expression. It is like the imported card, but lists
		/// properties of PropertyType.WR, stores the target object and property, and adds
		/// expression, evaluation and unit rows.
		/// </summary>
		private void AddExportedExpression(ExportedExpression newee, LinearLayout eecontainer, List<string> objs)
		{
			var fsheet = (Flowsheet)flowsheet;
			var su = flowsheet.FlowsheetOptions.SelectedUnitSystem;
			var numberformat = flowsheet.FlowsheetOptions.NumberFormat;
			List<string> proplist = new List<string>();
			List<string> proplist2 = new List<string>();
			proplist.Add("");
			proplist2.Add("");

			var container = View.Inflate(Context, Resource.Layout.generic_editornumber_row, null);

			container.Id = new Random().Next() + fsheet.MobileSpreadsheet.ExportedExpressions.Count + 1;

			eecontainer.AddView(container);

			LinearLayout.LayoutParams p = new LinearLayout.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.WrapContent);
			p.SetMargins(3, 3, 3, 3);

			container.LayoutParameters = p;

			((ImageButton)Shared.CreateAndAddLabelAndButtonRow(eecontainer, container.Id, "Exported Expression", Resource.Drawable.delete_icon1, (o, re2) =>
			{
			}).GetChildAt(1)).Click += (sender2, e2) => {

				fsheet.MobileSpreadsheet.ExportedExpressions.Remove(newee.ID);
				eecontainer.RemoveView(container);

			};

			Shared.CreateAndAddStringEditorRow(eecontainer, container.Id, "Name", newee.Name, (o, e, re1) =>
			{
				newee.Name = re1.Text;
			});

			Spinner spinprop = null;
			int index = 0;
			if (flowsheet.SimulationObjects.ContainsKey(newee.ExportedObjectID))
			{
				index = objs.IndexOf(flowsheet.SimulationObjects[newee.ExportedObjectID].GraphicObject.Tag);
			}

			Shared.CreateAndAddSpinnerRow(eecontainer, container.Id, "Object", objs, index, (o, e, re1) =>
			{
				if (re1.SelectedItemPosition > 0)
				{
					var obj = flowsheet.GetFlowsheetSimulationObject(objs[re1.SelectedItemPosition]);
					// ExportedObjectID uses the same Name key that the ContainsKey checks below
					// use.
					newee.ExportedObjectID = obj.Name;
					// As in the imported card, reassigning proplist updates the list the Property
					// callback captured.
					proplist = obj.GetProperties(PropertyType.WR).ToList();
					proplist.Insert(0, "");
					proplist2 = proplist.Select(x => flowsheet.GetTranslatedString(x)).ToList();
					var spinadapter = new ArrayAdapter(this.Context, Android.Resource.Layout.SimpleSpinnerDropDownItem, 0, proplist2);
					spinprop.Adapter = spinadapter;
				}
				else
				{
					spinprop.Adapter = null;
				}
			});

			int index2 = 0;
			if (flowsheet.SimulationObjects.ContainsKey(newee.ExportedObjectID))
			{
				var obj = flowsheet.SimulationObjects[newee.ExportedObjectID];
				proplist = obj.GetProperties(PropertyType.WR).ToList();
				proplist.Insert(0, "");
				proplist2 = proplist.Select(x => flowsheet.GetTranslatedString(x)).ToList();
				index2 = proplist.IndexOf(newee.ExportedObjectProperty);
			}

			spinprop = Shared.CreateAndAddSpinnerRow(eecontainer, container.Id, "Property", proplist2,
				index2, (o, e, re1) =>
			{
				if (spinprop.SelectedItemPosition > 0)
				{
					// Only the property name and its unit in su are stored here; no current value
					// is read.
					newee.ExportedObjectProperty = proplist[re1.SelectedItemPosition];
					newee.ExportedPropertyUnit = fsheet.SimulationObjects[newee.ExportedObjectID].GetPropertyUnit(newee.ExportedObjectProperty, su);
				}
			});

			Shared.CreateAndAddRegularLabelBoxRow(eecontainer, container.Id, "Expression:");

			Shared.CreateAndAddFullTextBoxRow(eecontainer, container.Id, newee.Expression, (o, e, re1) =>
			{
				newee.Expression = re1.Text;
			});


			EditText etresult = null;

			string resstring = "";
			try
			{
				// Unlike simple expressions, evaluating here sets no CurrentValue on the model,
				// and a failure only fills the result text.
				resstring = fsheet.MobileSpreadsheet.EvaluateExportedExpression(newee.ID).ToString(numberformat);
			}
			catch (Exception ex)
			{
				resstring = "Error: " + ex.Message;
			}

			Shared.CreateAndAddButtonRow(eecontainer, container.Id, "Evaluate Expression", (o, e, re1) =>
			{

				try
				{
					resstring = fsheet.MobileSpreadsheet.EvaluateExportedExpression(newee.ID).ToString(numberformat);
				}
				catch (Exception ex)
				{
					resstring = "Error: " + ex.Message;
				}

				etresult.Text = resstring;
					
			});

			etresult = Shared.CreateAndAddFullTextBoxRow(eecontainer, container.Id, resstring, (o, e, re1) =>
			{

			});

			etresult.Enabled = false;

			Spinner spinner2 = null;

			// Enum.GetNames and Enum.GetValues return the members in the same order, so spinner
			// position i maps to uvalues.GetValue(i).
			var unittypes = Enum.GetNames(typeof(PortableInterfaces.Enums.UnitOfMeasure)).ToList();
			var uvalues = Enum.GetValues(typeof(PortableInterfaces.Enums.UnitOfMeasure));

			// Preselects the saved unit type by matching its name in the list.
			Shared.CreateAndAddSpinnerRow(eecontainer, container.Id, "Exported Unit Type", unittypes, unittypes.IndexOf(newee.ExportedPropertyUnitType.ToString()), (o, e, re1) =>
			{
			   ((Android.App.Activity)Context).RunOnUiThread(() =>
			   {
				   // Stores the new unit type, then swaps the unit value row for one listing that
				   // type's unit set from su.
				   newee.ExportedPropertyUnitType = (PortableInterfaces.Enums.UnitOfMeasure)uvalues.GetValue(re1.SelectedItemPosition);
				   var units = su.GetUnitSet(newee.ExportedPropertyUnitType);
				   // Removes the whole row that holds the old unit spinner, the spinner's parent
				   // layout, from that row's own parent before the new row is created.
				   var linear = (LinearLayout)spinner2.Parent;
				   var container2 = (LinearLayout)linear.Parent;
				   container2.RemoveView(linear);
				   // The saved unit stays selected only if it is in the new set; otherwise IndexOf
				   // gives -1. The new callback captures this units list.
				   spinner2 = Shared.CreateAndAddSpinnerRow(eecontainer, container.Id, "Exported Unit Value", units, units.IndexOf(newee.ExportedPropertyUnit), (o2, e2, re2) =>
				   {
					   newee.ExportedPropertyUnit = units[re2.SelectedItemPosition];
				   });
			   });
			});

			// The first unit value row is built from the saved unit type, and the unit type
			// callback replaces it on every change.
			var units2 = su.GetUnitSet(newee.ExportedPropertyUnitType);
			spinner2 = Shared.CreateAndAddSpinnerRow(eecontainer, container.Id, "Exported Unit Value", units2, units2.IndexOf(newee.ExportedPropertyUnit), (o, e, re1) =>
			{
				newee.ExportedPropertyUnit = units2[re1.SelectedItemPosition];
			});

		}

	}

}
