/*
 * Lets the user choose, for each simulation object type, which of its properties are marked
 * visible in the flowsheet options. A spinner lists the type names already keyed in the options,
 * behind an empty first entry. Picking a name creates a throwaway instance of the matching type
 * from the loaded PortableDTL assembly and lists all its properties as checkboxes. Each checkbox
 * click adds or removes that property in the VisibleProperties list for the type.
 */
using System;
using System.Collections.Generic;
using Android.App;
using Android.Content;
using Android.Graphics;
using Android.Text;
using Android.Text.Style;
using Android.Util;
using Android.Views;
using Android.Views.InputMethods;
using Android.Widget;
using Java.Lang;
using Java.Util;
using Xamarin.Essentials;
using System.Reflection;
using System.Linq;

namespace LanleFen
{
    public class VisiblePropertiesSelectorView : LinearLayout
    {
        public Flowsheet flowsheet;

        public VisiblePropertiesSelectorView(Context context) : base(context)
        {
            Initialize();
        }

        public VisiblePropertiesSelectorView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }

        public VisiblePropertiesSelectorView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }

        public VisiblePropertiesSelectorView(Context context, Flowsheet fs) : base(context)
        {
            this.flowsheet = fs;
            Initialize();
        }

        private void Initialize()
        {
            // Without a flowsheet, as with the XML constructors, the view stays empty.
            if (flowsheet == null) return;

            FocusableInTouchMode = true;

            AddView(View.Inflate(Context, Resource.Layout.EditBox_VisibleProperties, null));

            var spinner = FindViewById<Spinner>(Resource.Id.VPSpinner);

            List<string> objlist = flowsheet.Options.VisibleProperties.Keys.ToList();
            // The empty entry at position 0 lets the spinner open with no type selected; the
            // selection handler ignores it.
            objlist.Insert(0, "");

            ArrayAdapter adapter = new ArrayAdapter(this.Context, Android.Resource.Layout.SimpleSpinnerDropDownItem, 0, objlist);

            spinner.Adapter = adapter;

            var ll = FindViewById<LinearLayout>(Resource.Id.EditBox_VisibleProperties_Layout);

            // Matching the name followed by a comma selects the assembly whose simple name ends in
            // PortableDTL, not one whose name merely starts with it.
            var asbly = AppDomain.CurrentDomain.GetAssemblies().Where(x => x.FullName.Contains("PortableDTL,")).FirstOrDefault();
            var aTypeList = new List<System.Type>();

            // Types are matched by the interface's full name string, which collects every type in
            // the assembly that implements ISimulationObject.
            aTypeList.AddRange(asbly.GetTypes().Where(delegate (System.Type x)
            {
                if (x.GetInterface("PortableInterfaces.ISimulationObject") == null)
                    return false;
                return true;
            }));

            spinner.ItemSelected += (sender, e) =>
            {
                string selvalue = objlist[e.Position];
                if (selvalue == "") return;
                // The selected key must equal a collected type's short Name, or First throws; the
                // type also needs a public parameterless constructor for CreateInstance.
                var o = (PortableInterfaces.ISimulationObject)Activator.CreateInstance(aTypeList.Where(x => x.Name == selvalue).First());
                // The instance only serves to list property ids, and it is tied to the flowsheet
                // before GetProperties is called.
                o.SetFlowsheet(flowsheet);
                // Clears the previous type's rows so only the current type's checkboxes remain.
                ll.RemoveAllViews();
                var proplist = o.GetProperties(PortableInterfaces.Enums.PropertyType.ALL);
                foreach (var prop in proplist)
                {
                    bool check = false;
                    if (flowsheet.FlowsheetOptions.VisibleProperties.ContainsKey(selvalue))
                    {
                        // The checkbox starts checked only if the property id is already in this
                        // type's list.
                        if (flowsheet.FlowsheetOptions.VisibleProperties[selvalue].Contains(prop)) check = true;
                    }
                    // The label shows the translated text, while the stored entry is the
                    // untranslated property id.
                    Code.Shared.CreateAndAddCheckBoxRow(this, Resource.Id.EditBox_VisibleProperties_Layout, flowsheet.GetTranslatedString(prop), check, delegate
                     {
                         // The type's list is created on the first click if the key is missing.
                         if (!flowsheet.FlowsheetOptions.VisibleProperties.ContainsKey(selvalue))
                         {
                             flowsheet.FlowsheetOptions.VisibleProperties.Add(selvalue, new List<string>());
                         }
                         // Each click toggles membership rather than reading the checkbox state: a
                         // property not in the list is added, and one already there is removed.
                         if (!flowsheet.FlowsheetOptions.VisibleProperties[selvalue].Contains(prop))
                         {
                             flowsheet.FlowsheetOptions.VisibleProperties[selvalue].Add(prop);
                         }
                         else
                         {
                             flowsheet.FlowsheetOptions.VisibleProperties[selvalue].Remove(prop);
                         }
                     });
                }
            };
        }

    }
}
