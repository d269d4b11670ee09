/*
 * Builds a scrollable editor for the sections of a pipe's hydraulic profile, bound to the
 * PipeProfile and IFlowsheet passed to the four-argument constructor. Initialize lays out a title,
 * an add button, a remove-all button and a vertical layout that holds one PipeSectionView per
 * section. Each add and remove changes the profile's Sections dictionary and that layout together,
 * so the model and the visible editors stay matched. Every removal asks for confirmation first.
 * Edits go straight into the shared profile object, with no separate save step.
 */
using Android.App;
using Android.Content;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using Android.OS;
using System;
using System.Linq;
using Android.Util;
using PortableDTL.UnitOperations.Auxiliary.Pipe;
using PortableSharedClasses.SystemsOfUnits;
using PortableInterfaces;
using static LanleFen.Code.Shared;

namespace LanleFen
{
    /// <summary>
    /// Editor for the sections of a PipeProfile. The Sections dictionary and the child views in
    /// sectionsLayout are kept in step on every add and remove.
    /// </summary>
    public class PipeHydraulicProfileView : LinearLayout
    {

        public PipeProfile profile;
        public IFlowsheet flowsheet;

        public PipeHydraulicProfileView(Context context) : base(context)
        {
            Initialize();
        }

        public PipeHydraulicProfileView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }

        public PipeHydraulicProfileView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }

        public PipeHydraulicProfileView(Context context, IFlowsheet fs, PipeProfile prof) : base(context)
        {
            flowsheet = fs;
            profile = prof;

            Initialize();
        }

        void Initialize()
        {
            // With no profile, for example when the view is inflated from XML through the
            // framework constructors, the view stays empty. The flowsheet is read further down, so
            // it must also be set whenever profile is.
            if (profile == null) return;

            this.FocusableInTouchMode = true;
            profile.Status = PipeEditorStatus.Autoadjusted;
            this.Orientation = Android.Widget.Orientation.Vertical;
            this.SetBackgroundColor(Android.Graphics.Color.ParseColor("#ff353c51"));

            var scroller = new ScrollView(this.Context);

            var lview = new LinearLayout(this.Context);
            lview.Orientation = Android.Widget.Orientation.Vertical;
            // The fixed Id is passed, together with this, to each row helper below. By then lview
            // is already inside the scroller, and the scroller is inside this view.
            lview.Id = 10000;

            scroller.AddView(lview);

            this.AddView(scroller);

            var su = flowsheet.FlowsheetOptions.SelectedUnitSystem;
            var nf = flowsheet.FlowsheetOptions.NumberFormat;

            var sectionsLayout = new LinearLayout(this.Context);
            sectionsLayout.Orientation = Android.Widget.Orientation.Vertical;

            CreateAndAddLabelBoxRow(this, lview.Id, "PIPE SEGMENT - HYDRAULIC PROFILE EDITOR");

            CreateAndAddButtonRow(this, lview.Id, "Add Segment", (arg1, arg2, arg3) =>
            {
                // The new key is 1 for an empty profile. Otherwise it is one more than the last
                // key in the dictionary's enumeration order, so a last key of 3 gives 4. The
                // section starts with 10 increments, length 1.0 and quantity 1.
                var ps = new PipeSection() { Indice = profile.Sections.Count == 0 ? 1 : profile.Sections.Keys.Last() + 1, Incrementos = 10, Comprimento = 1.0, Quantidade = 1 };
                profile.Sections.Add(ps.Indice, ps);
                var editor = new PipeSectionView(this.Context, flowsheet, profile.Sections[ps.Indice]);
                // The handler captures this section's key and its editor, so a confirmed removal
                // deletes exactly that pair from the dictionary and from the layout.
                editor.FindViewById<ImageButton>(Resource.Id.pipesecview_removesec).Click += (sender, e) =>
                {
                                Android.App.AlertDialog.Builder alert = new Android.App.AlertDialog.Builder(this.Context);
                                alert.SetMessage("Remove segment?");
                                alert.SetNegativeButton("No", (sender2, e2) => { });
                                alert.SetPositiveButton("Yes", (sender2, e2) => {
                                    profile.Sections.Remove(ps.Indice);
                                    sectionsLayout.RemoveView(editor);
                    });
                                alert.Create().Show();
                };
                sectionsLayout.AddView(editor);
            });

            CreateAndAddButtonRow(this, lview.Id, "Remove All Segments", (arg1, arg2, arg3) =>
            {
                Android.App.AlertDialog.Builder alert = new Android.App.AlertDialog.Builder(this.Context);
                alert.SetMessage("Remove all segments?");
                alert.SetNegativeButton("No", (sender2, e2) => { });
                alert.SetPositiveButton("Yes", (sender2, e2) => {
                    // Clearing both the dictionary and the child views keeps them matched. After
                    // this, Add Segment starts again from key 1.
                    profile.Sections.Clear();
                    sectionsLayout.RemoveAllViews();
                });
                alert.Create().Show();
            });

            lview.AddView(sectionsLayout);

            // Sections that already exist get editors in dictionary order. Each iteration's
            // section and editor are captured separately by its own remove handler.
            foreach (var section in profile.Sections.Values)
            {
                var editor = new PipeSectionView(this.Context, flowsheet, section);
                editor.FindViewById<ImageButton>(Resource.Id.pipesecview_removesec).Click += (sender, e) =>
                {
                    Android.App.AlertDialog.Builder alert = new Android.App.AlertDialog.Builder(this.Context);
                    alert.SetMessage("Remove segment?");
                    alert.SetNegativeButton("No", (sender2, e2) => { });
                    alert.SetPositiveButton("Yes", (sender2, e2) => {
                        profile.Sections.Remove(section.Indice);
                        sectionsLayout.RemoveView(editor);
                    });
                    alert.Create().Show();
                };
                sectionsLayout.AddView(editor);
            }

        }

    }
}
