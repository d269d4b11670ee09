/*
 * Shows a calculation exception as rows of headings and text. Initialize runs once from each
 * constructor, and only the constructor taking an exception sets the field first; the others leave
 * the view empty. The exception type selects a heading and a string resource of explanation. The
 * name of the failing object comes from the exception's Data entry "Object". Every shown exception
 * then gets its full text and a section about sending a report.
 */
using System;
using Android.Content;
using Android.Util;
using Android.Views;
using Android.Widget;
using LanleFen.Code;

namespace LanleFen
{
	public class ExceptionHandlerView : LinearLayout
	{
		Exception ex;

		public ExceptionHandlerView (Context context) : base (context)
		{
			this.Initialize ();
		}

		public ExceptionHandlerView(Context context, IAttributeSet attrs) : base(context, attrs)
		{
			this.Initialize();
		}

		public ExceptionHandlerView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
		{
			this.Initialize();
		}

		public ExceptionHandlerView (Context context, Exception exc) : base (context)
		{

			ex = exc;

			this.Initialize ();
		}

		private void Initialize ()
		{
			// The three standard constructors reach here with ex unset, so nothing is added.
			if (ex == null) return;

			AddView (View.Inflate (this.Context, Resource.Layout.listentryerrorinfo, null));

			// A missing key yields null, giving "calculating ." in the text below; a non-string
			// value makes the cast throw.
			var objectName = (string)ex.Data ["Object"];

			// Types are tested in this order and the first match wins, so an exception matching
			// several checks gets only the earliest branch.
			if (ex is PortableSharedClasses.Exceptions.FlashCalculationException) {
				Shared.CreateAndAddLabelBoxRow(this, Resource.Id.listentryerrorinfo, "Flash Calculation Error");
				Shared.CreateAndAddDescriptionRow(this, Resource.Id.listentryerrorinfo, "An error occurred while calculating " + objectName + ".");
				Shared.CreateAndAddDescriptionRow(this, Resource.Id.listentryerrorinfo, Resources.GetString(Resource.String.flashcalcerror));
			} else if (ex is PortableSharedClasses.Exceptions.MaximumFlashIterationsExceededException) {
				Shared.CreateAndAddLabelBoxRow(this, Resource.Id.listentryerrorinfo, "Maximum Flash Iterations Exceeded");
				Shared.CreateAndAddDescriptionRow(this, Resource.Id.listentryerrorinfo, "An error occurred while calculating " + objectName + ".");
				Shared.CreateAndAddDescriptionRow(this, Resource.Id.listentryerrorinfo, Resources.GetString(Resource.String.flashcalcerror2));
			} else if (ex is PortableSharedClasses.Exceptions.UnitOperationCalculationException) {
				Shared.CreateAndAddLabelBoxRow(this, Resource.Id.listentryerrorinfo, "Calculation Error");
				Shared.CreateAndAddDescriptionRow(this, Resource.Id.listentryerrorinfo, "An error occurred while calculating " + objectName + ".");
				Shared.CreateAndAddDescriptionRow(this, Resource.Id.listentryerrorinfo, Resources.GetString(Resource.String.defaultcalcerror));
			} else if (ex is PortableSharedClasses.Exceptions.GeneralDivergenceException) {
				Shared.CreateAndAddLabelBoxRow(this, Resource.Id.listentryerrorinfo, "General Divergence Error");
				Shared.CreateAndAddDescriptionRow(this, Resource.Id.listentryerrorinfo, "An error occurred while calculating " + objectName + ".");
				Shared.CreateAndAddDescriptionRow(this, Resource.Id.listentryerrorinfo, Resources.GetString(Resource.String.divergencerror));
			} else if (ex is PortableSharedClasses.Exceptions.InvalidParameterException) {
				Shared.CreateAndAddLabelBoxRow(this, Resource.Id.listentryerrorinfo, "Invalid Input Parameter");
				Shared.CreateAndAddDescriptionRow(this, Resource.Id.listentryerrorinfo, "An error occurred while calculating " + objectName + ".");
				Shared.CreateAndAddDescriptionRow(this, Resource.Id.listentryerrorinfo, Resources.GetString(Resource.String.invalidparametererror));
			} else {
				Shared.CreateAndAddLabelBoxRow(this, Resource.Id.listentryerrorinfo, "General Error");
				Shared.CreateAndAddDescriptionRow(this, Resource.Id.listentryerrorinfo, "An error occurred while calculating " + objectName + ".");
				Shared.CreateAndAddDescriptionRow(this, Resource.Id.listentryerrorinfo, Resources.GetString(Resource.String.defaultcalcerror));
			}

			// These rows follow the type-specific ones for every exception, so the full text,
			// including the stack trace from ToString, is always visible.
			Shared.CreateAndAddLabelBoxRow (this, Resource.Id.listentryerrorinfo, "Error Details");
			Shared.CreateAndAddDescriptionRow (this, Resource.Id.listentryerrorinfo, ex.ToString());
			Shared.CreateAndAddLabelBoxRow (this, Resource.Id.listentryerrorinfo, "Send a Report to the Developer");
			Shared.CreateAndAddDescriptionRow (this, Resource.Id.listentryerrorinfo, "If you believe that this error may actually be a bug in the app, you can help fixing it by sending an error report. This error report will contain a copy of this simulation and the detailed error message.");

		}

	}
}
