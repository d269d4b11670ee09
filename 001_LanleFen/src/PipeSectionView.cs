/*
 * Builds a vertical editor for one pipe section by inflating a layout, filling its fields from the
 * section, and writing user edits back into the section. Values are shown in the flowsheet's
 * selected unit system with its number format, and each edit is converted back to SI before it is
 * stored. Each label gets the unit name appended. Numeric fields are stored only when their text
 * is a valid expression.
 */
using System;

using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;

using PortableDTL;

namespace LanleFen
{
	/// <summary>
	/// Everything happens in Initialize, and only when a section is set.
	/// </summary>
	public class PipeSectionView : LinearLayout
	{

		/// <summary>
		/// Section object that the handlers below modify directly.
		/// </summary>
		public PortableDTL.UnitOperations.Auxiliary.Pipe.PipeSection section = null;
		public PortableInterfaces.IFlowsheet flowsheet = null;

		public PipeSectionView(Android.Content.Context context) : base(context)
		{
			Initialize();
		}
		public PipeSectionView(Android.Content.Context context, Android.Util.IAttributeSet attrs) : base(context, attrs)
		{
			Initialize();
		}
		public PipeSectionView(Android.Content.Context context, Android.Util.IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
		{
			Initialize();
		}
		/// <summary>
		/// Only this constructor sets a section, so only it produces a populated editor. The other
		/// constructors leave the section null, and Initialize then does nothing.
		/// </summary>
		public PipeSectionView(Android.Content.Context context, PortableInterfaces.IFlowsheet fs, PortableDTL.UnitOperations.Auxiliary.Pipe.PipeSection sec) : base(context)
		{
			this.flowsheet = fs;
			this.section = sec;
			Initialize();
		}

		void Initialize()
		{
			if (section == null) return;
			this.FocusableInTouchMode = true;
			this.Orientation = Orientation.Vertical;

			// The inflated layout is added as a child, and the views are then looked up through
			// this layout.
			this.AddView(View.Inflate(this.Context, Resource.Layout.pipesectionview, null));

			// The unit system and number format are read once here. The handlers keep using this
			// same unit system object for their conversions.
			var su = flowsheet.FlowsheetOptions.SelectedUnitSystem;
			string nf = flowsheet.FlowsheetOptions.NumberFormat;

			var txtName = (TextView)this.FindViewById(Resource.Id.txtSectionID);
			var cbType = (Spinner)this.FindViewById(Resource.Id.spSegmentType);
			var cbMaterial = (Spinner)this.FindViewById(Resource.Id.spPipeMaterial);
			var txtWallThermalConductivity = (EditText)this.FindViewById(Resource.Id.txtPipeWallConductivity);
			var txtWallRugosity = (EditText)this.FindViewById(Resource.Id.txtPipeRugosity);
			var txtIncrements = (EditText)this.FindViewById(Resource.Id.txtIncrements);
			var txtLength = (EditText)this.FindViewById(Resource.Id.txtLength);
			var txtElevation = (EditText)this.FindViewById(Resource.Id.txtElevation);
			var txtDE = (EditText)this.FindViewById(Resource.Id.txtDE);
			var txtDI = (EditText)this.FindViewById(Resource.Id.txtDI);
			var lblLength = (TextView)this.FindViewById(Resource.Id.lblLength);
			var lblElevation = (TextView)this.FindViewById(Resource.Id.lblElevation);
			var lblPipeOD = (TextView)this.FindViewById(Resource.Id.lblPipeOD);
			var lblPipeID = (TextView)this.FindViewById(Resource.Id.lblPipeID);
			var lblRugosity = (TextView)this.FindViewById(Resource.Id.lblPipeWallRugosity);
			var lblConductivity = (TextView)this.FindViewById(Resource.Id.lblPipeWallThermalConductivity);
			var lblIncrements = (TextView)this.FindViewById(Resource.Id.lblIncrements);

			// The spinners list the section's own arrays, so a spinner position is used directly
			// as an index into those arrays.
			cbType.Adapter = new ArrayAdapter(this.Context, Android.Resource.Layout.SimpleListItem1, 0, section.SectionTypes1);

			cbMaterial.Adapter = new ArrayAdapter(this.Context, Android.Resource.Layout.SimpleListItem1, 0, section.PipeMaterials);

			// Array.IndexOf gives the position of the current value in the list, or -1 if it is
			// absent.
			cbType.SetSelection(Array.IndexOf(section.SectionTypes1, section.TipoSegmento));
			cbMaterial.SetSelection(Array.IndexOf(section.PipeMaterials, section.Material));

			txtName.Text = section.Indice.ToString();
			txtIncrements.Text = section.Incrementos.ToString();

			// Stored values are in SI and converted for display. Rugosity uses the distance unit,
			// and the outer and inner diameters use the diameter unit.
			txtLength.Text = PortableSharedClasses.SystemsOfUnits.UnitsConverter.ConvertFromSI(su.distance, section.Comprimento).ToString(nf);
			txtElevation.Text = PortableSharedClasses.SystemsOfUnits.UnitsConverter.ConvertFromSI(su.distance, section.Elevacao).ToString(nf);
			txtDE.Text = PortableSharedClasses.SystemsOfUnits.UnitsConverter.ConvertFromSI(su.diameter, section.DE).ToString(nf);
			txtDI.Text = PortableSharedClasses.SystemsOfUnits.UnitsConverter.ConvertFromSI(su.diameter, section.DI).ToString(nf);
			txtWallRugosity.Text = PortableSharedClasses.SystemsOfUnits.UnitsConverter.ConvertFromSI(su.distance, section.PipeWallRugosity).ToString(nf);
			// Thermal conductivity is an expression string and is shown unconverted.
			txtWallThermalConductivity.Text = section.PipeWallThermalConductivityExpression;

			// Each label keeps its layout text and gets the unit name in parentheses appended, so
			// Initialize must run only once.
			lblLength.Text = lblLength.Text + " (" + su.distance + ")";
			lblElevation.Text = lblElevation.Text + " (" + su.distance + ")";
			lblPipeOD.Text = lblPipeOD.Text + " (" + su.diameter + ")";
			lblPipeID.Text = lblPipeID.Text + " (" + su.diameter + ")";
			lblRugosity.Text = lblRugosity.Text + " (" + su.distance + ")";
			lblConductivity.Text = lblConductivity.Text + " (" + su.thermalConductivity + ")";

			// A spinner selection writes the matching array entry back to the section.
			cbType.ItemSelected += (sender, e) =>
			{
				section.TipoSegmento = section.SectionTypes1[e.Position];
			};

			cbMaterial.ItemSelected += (sender, e) =>
			{
				section.Material = section.PipeMaterials[e.Position];
			};

			txtIncrements.TextChanged += (sender, e) =>
			{
				// The text must be a valid expression and also parse as an integer. For example,
				// "2.5" fails Int32.TryParse, so the increment count is left unchanged.
				if (e.Text.ToString().IsValidDoubleExpression() && Int32.TryParse(e.Text.ToString(), out int increments))
				{
					section.Incrementos = increments;
				}
			};

			// Invalid text is ignored, so the section keeps its last valid length while the user
			// types.
			txtLength.TextChanged += (sender, e) =>
			{
				if (e.Text.ToString().IsValidDoubleExpression())
				{
					section.Comprimento = PortableSharedClasses.SystemsOfUnits.UnitsConverter.ConvertToSI(su.distance, e.Text.ToString().ParseExpressionToDouble());
				}
			};

			txtWallThermalConductivity.TextChanged += (sender, e) =>
			{
				// Conductivity text is stored exactly as typed, without validation.
				section.PipeWallThermalConductivityExpression = e.Text.ToString();
			};

			txtElevation.TextChanged += (sender, e) =>
			{
				if (e.Text.ToString().IsValidDoubleExpression())
				{
					section.Elevacao = PortableSharedClasses.SystemsOfUnits.UnitsConverter.ConvertToSI(su.distance, e.Text.ToString().ParseExpressionToDouble());
				}
			};

			txtWallRugosity.TextChanged += (sender, e) =>
			{
				if (e.Text.ToString().IsValidDoubleExpression())
				{
					section.PipeWallRugosity = PortableSharedClasses.SystemsOfUnits.UnitsConverter.ConvertToSI(su.distance, e.Text.ToString().ParseExpressionToDouble());
				}
			};

			// The diameter fields convert with the diameter unit, not the distance unit used for
			// length, elevation and rugosity.
			txtDE.TextChanged += (sender, e) =>
			{
				if (e.Text.ToString().IsValidDoubleExpression())
				{
					section.DE = PortableSharedClasses.SystemsOfUnits.UnitsConverter.ConvertToSI(su.diameter, e.Text.ToString().ParseExpressionToDouble());
				}
			};

			txtDI.TextChanged += (sender, e) =>
			{
				if (e.Text.ToString().IsValidDoubleExpression())
				{
					section.DI = PortableSharedClasses.SystemsOfUnits.UnitsConverter.ConvertToSI(su.diameter, e.Text.ToString().ParseExpressionToDouble());
				}
			};

		}

	}
}
