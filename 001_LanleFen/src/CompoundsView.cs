/*
 * Shows the flowsheet's compounds as a searchable checklist and keeps the flowsheet's compound
 * selection in step with taps on it. CompoundsView builds one Compound row object for each entry
 * in AvailableCompounds, with selected ones first, and hands that list to MyCustomAdapter. The
 * adapter fills recycled list_row views through a ViewHolder. A tap flips the row's Checked flag
 * and adds the compound to, or removes it from, both SelectedCompounds and every phase of every
 * material stream. Typing in the search bar installs a new adapter over a filtered list that
 * shares the same Compound objects, so ticks survive filtering. Two buttons close the host dialog
 * and then load a compound from a JSON file or open the feature-gated compound creator.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Graphics.Drawables;
using Android.App;
using Android.Content;
using Android.Content.Res;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using Android.Util;

using PortableDTL.DTL.UnitOperations;
using PortableInterfaces.Enums.GraphicObjects;
using System.Threading.Tasks;
using LanleFen.Code;
using PortableDTL.DTL.SimulationObjects.Streams;
using PortableInterfaces;
using Java.Security.Cert;

using Xamarin.Essentials;
using System.IO;
using Newtonsoft.Json;
using PortableSharedClasses.BaseClasses;

namespace LanleFen
{
    /// <summary>
    /// Row model for one compound. It derives from Java.Lang.Object so it can be stored as a view
    /// Tag and returned by ListView.GetItemAtPosition.
    /// </summary>
    public class Compound : Java.Lang.Object
    {
        /// <summary>
        /// Display copy of whether the compound is in SelectedCompounds; the item click handler
        /// flips it alongside the flowsheet change.
        /// </summary>
        public bool Checked = false;
        public string Name = "";
        /// <summary>
        /// Shown in the second text column and filled from ConstantProperties.OriginalDB.
        /// </summary>
        public string DB = "";
        public string Formula = "";

        public Compound(string name, bool check, string db, string formula)
        {
            Name = name;
            Checked = check;
            DB = db;
            Formula = formula;
        }
    }

    /// <summary>
    /// Binds Compound rows to list_row views and reuses inflated rows through a ViewHolder kept in
    /// each view's Tag.
    /// </summary>
    public class MyCustomAdapter : ArrayAdapter<Compound>
    {

        List<Compound> complist;
        public IFlowsheet flowsheet;

        public MyCustomAdapter(Context context, int textViewResourceId,
            List<Compound> complist) : base(context, textViewResourceId, complist)
        {
            // Copies the references into its own list. The base adapter keeps the caller's list,
            // and both lists hold the same Compound objects, so a Checked change made through
            // GetItemAtPosition shows here on the next GetView.
            this.complist = new List<Compound>();
            this.complist.AddRange(complist);
        }

        public override View GetView(int position, View convertView, ViewGroup parent)
        {

            ViewHolder holder = null;

            // A null convertView means no recycled row is available, so a new row is inflated and
            // its three child views are looked up once and cached in the holder.
            if (convertView == null)
            {
                convertView = LayoutInflater.FromContext(this.Context).
                 Inflate(Resource.Layout.list_row, null);

                holder = new ViewHolder();
                holder.chkbox =
                        (CheckBox)convertView.FindViewById(Resource.Id.checkBox1);

                holder.txtview =
                        (TextView)convertView.FindViewById(Resource.Id.textView1);

                holder.txtviewf =
                        (TextView)convertView.FindViewById(Resource.Id.textView2);

                convertView.Tag = holder;

            }
            else
            {
                // A recycled row already carries its holder, which avoids repeating the
                // FindViewById calls.
                holder = (ViewHolder)convertView.Tag;
            }

            // Every bound field is reassigned here because a recycled row still shows the values
            // of the compound it last displayed.
            Compound c = complist[position];
            holder.chkbox.Text = c.Name;
            holder.chkbox.Checked = c.Checked;
            // The checkbox Tag points at the bound Compound, so code holding only the CheckBox can
            // reach the row's data.
            holder.chkbox.Tag = c;

            holder.txtview.Text = c.DB;

            holder.txtviewf.Text = c.Formula;

            return convertView;
        }

        /// <summary>
        /// Holds a row's child views; it is a Java.Lang.Object so it can be assigned to View.Tag.
        /// </summary>
        class ViewHolder : Java.Lang.Object
        {
            public CheckBox chkbox;
            public TextView txtview;
            public TextView txtviewf;
        }

    }

    public class CompoundsView : LinearLayout
    {
        public Android.App.Dialog dialog;
        public IFlowsheet flowsheet;
        MyCustomAdapter dataAdapter;

        public CompoundsView(Context context) : base(context)
        {
            Initialize();
        }

        public CompoundsView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }

        public CompoundsView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }

        public CompoundsView(Context context, IFlowsheet fs) : base(context)
        {
            flowsheet = fs;
            Initialize();
        }

        void Initialize()
        {
            // Without a flowsheet there is nothing to list. The three constructors that take no
            // IFlowsheet therefore leave the view empty; only the fourth sets the field before
            // this runs.
            if (flowsheet == null) return;
            this.FocusableInTouchMode = true;
            this.AddView(Android.Views.View.Inflate(this.Context, Resource.Layout.compoundsview, null));

            // The hosting context must be MainActivity, because its features flags and _products
            // decide whether the compound creator opens.
            var mw = (MainActivity)this.Context;

            var basecomps = flowsheet.AvailableCompounds.Values.ToList();

            var label_avail = FindViewById<TextView>(Resource.Id.labelcompsavail);
            // Counts every available compound, selected or not.
            label_avail.Text = "Available Compounds: " + basecomps.Count();

            FindViewById<Button>(Resource.Id.btn_loadcompfromjson).Click += (sender, e) =>
            {
                // The dialog field is only assigned from outside; when it is set, the host dialog
                // is closed before the file picker opens.
                if (dialog != null)
                {
                    // close the compounds popup window
                    dialog.Dismiss();
                }
                LoadCompoundFromJSON();
            };

            FindViewById<Button>(Resource.Id.btn_createnewcompound).Click += (sender, e) =>
            {
                // Without the compoundcreator feature only a toast is shown. A null _products
                // selects the message about failing to reach the store; otherwise the purchase
                // hint is shown.
                if (!mw.features["compoundcreator"])
                {
                    if (mw._products == null)
                    {
                        Toast.MakeText(this.Context, "This item is currently locked and DWSIM was unable to connect to the Play Store, please try again later.", ToastLength.Long).Show();
                    }
                    else
                    {
                        Toast.MakeText(this.Context, "This item is available only through an in-app purchase. Touch on the orange lock button on the upper right corner for more details.", ToastLength.Long).Show();
                    }
                    return;
                }
                if (dialog != null)
                {
                    // close the compounds popup window
                    dialog.Dismiss();
                }
                var builder = new AlertDialog.Builder(this.Context);
                // The creator needs the concrete Flowsheet type, so the IFlowsheet is cast. The
                // created dialog is handed to the creator view after Create.
                var creatorview = new CompoundCreatorView(this.Context, (Flowsheet)flowsheet);
                builder.SetView(creatorview);
                var creatordialog = builder.Create();
                creatorview.dialog = creatordialog;
                creatordialog.Show();
            };

            // generate list
            
            var list = new List<Compound>();
            
            // Two passes over the same list put selected compounds first and unselected ones
            // after, each group in AvailableCompounds order. For available A, B, C with only B
            // selected, the list is B, A, C.
            foreach (ConstantProperties constprop in basecomps)
            {
                if (flowsheet.SelectedCompounds.ContainsKey(constprop.Name))
                {
                    // selected as well
                    var comp = new Compound(constprop.Name, true, constprop.OriginalDB, constprop.Formula);
                    list.Add(comp);
                }
            }
            foreach (ConstantProperties constprop in basecomps)
            {
                if (!flowsheet.SelectedCompounds.ContainsKey(constprop.Name))
                {
                    // not selected
                    var comp = new Compound(constprop.Name, false, constprop.OriginalDB, constprop.Formula);
                    list.Add(comp);
                }
            }

            // The click handler reads rows through listView.GetItemAtPosition, so it follows
            // whichever adapter the search handler installed last.
            dataAdapter = new MyCustomAdapter(this.Context, Resource.Layout.list_row, list);
            var listView = (ListView)FindViewById(Resource.Id.listviewcomps);
            dataAdapter.flowsheet = flowsheet;
            listView.Adapter = dataAdapter;

            listView.ItemClick += (sender, e) =>
            {
                var item = (Compound)listView.GetItemAtPosition(e.Position);
                // The row's checkbox and Checked flag are flipped only when the tapped view and
                // its checkbox are found; the flowsheet change below runs either way.
                if (e.View != null)
                {
                    CheckBox checkbox = (CheckBox)e.View.FindViewById(Resource.Id.checkBox1);
                    if (checkbox != null)
                    {
                        item.Checked = !item.Checked;
                        checkbox.Checked = item.Checked;
                    }
                }
                // The branch follows SelectedCompounds membership rather than item.Checked, so the
                // flowsheet state decides whether this tap selects or unselects.
                if (flowsheet.SelectedCompounds.ContainsKey(item.Name))
                {
                    // unselect
                    flowsheet.SelectedCompounds.Remove(item.Name);
                    // remove compound entry from each stream
                    foreach (MaterialStream ms in flowsheet.SimulationObjects.Values.Where(x => {
                        return x.GraphicObject.ObjectType == ObjectType.MaterialStream;
                    }))
                    {
                        // Removing the name from every phase's Compounds keeps each material
                        // stream in line with SelectedCompounds.
                        foreach (var p in ms.Phases.Values)
                        {
                            p.Compounds.Remove(item.Name);
                        }
                    }
                }
                else
                {
                    // select
                    flowsheet.SelectedCompounds.Add(item.Name, flowsheet.AvailableCompounds[item.Name]);
                    // add compound entry to each stream
                    foreach (MaterialStream ms in flowsheet.SimulationObjects.Values.Where(x => {
                        return x.GraphicObject.ObjectType == ObjectType.MaterialStream;
                    }))
                    {
                        foreach (var p in ms.Phases.Values)
                        {
                            // Each phase of each material stream gets a new Compound entry built
                            // with an empty second argument. Its ConstantProperties then points at
                            // the entry just added to SelectedCompounds, which was taken from
                            // AvailableCompounds[item.Name].
                            p.Compounds.Add(item.Name, new PortableSharedClasses.BaseClasses.Compound(item.Name, ""));
                            p.Compounds[item.Name].ConstantProperties = flowsheet.SelectedCompounds[item.Name];
                        }
                    }
                }
            };

            var txtEdit = FindViewById<EditText>(Resource.Id.edittext_searchbar); 
            txtEdit.TextChanged += (sender, e) =>
            {
                // Matching is case-insensitive on name, formula or database, and results are
                // sorted by name length, so typing meth puts Methane (7 chars) before Methanol
                // (8). OrderBy is stable, so names of equal length keep the selected-first order.
                // The filtered list holds the same Compound objects as list, so ticks made while
                // filtering remain after the text is cleared.
                if (txtEdit.Text != "")
                {
                    dataAdapter = new MyCustomAdapter(this.Context, Resource.Layout.list_row,
                        list.Where(x => x.Name.ToLower().Contains(txtEdit.Text.ToLower())
                        || x.Formula.ToLower().Contains(txtEdit.Text.ToLower())
                        || x.DB.ToLower().Contains(txtEdit.Text.ToLower())).OrderBy(x => x.Name.Length).ToList());
                }
                else
                {
                    // Empty text restores the full list in its original order.
                    dataAdapter = new MyCustomAdapter(this.Context, Resource.Layout.list_row, list);
                }
                dataAdapter.flowsheet = flowsheet;
                listView.Adapter = dataAdapter;
            };

        }

        /// <summary>
        /// Lets the user pick a JSON file and adds the compound it describes to AvailableCompounds.
        /// The catch covers only exceptions raised while starting the picker. Failures inside the
        /// continuations stay in those tasks, except a file that fails to deserialize, which shows an error.
        /// </summary>
        void LoadCompoundFromJSON()
        {
            // Limits the picker on Android to files with the application/json MIME type.
            var customFileType = new FilePickerFileType(new Dictionary<DevicePlatform, IEnumerable<string>>
                {
                    { DevicePlatform.Android, new[] {"application/json" } }
                });

            var options = new PickOptions()
            {
                PickerTitle = "Load Compound from JSON",
                FileTypes = customFileType
            };
            try
            {
                // The continuation runs as a task off the UI thread, so each dialog it shows goes
                // through RunOnUiThread.
                FilePicker.PickAsync(options).ContinueWith((tc) =>
                {

                    // A null result means no file was picked, and nothing further happens.
                    if (tc.Result != null)
                    {
                        // The stream is opened by blocking on OpenReadAsync inside the
                        // continuation, and the whole file is read as one string.
                        using (var stream = tc.Result.OpenReadAsync().GetAwaiter().GetResult())
                        {

                            var jsonstring = "";
                            using (TextReader tr = new StreamReader(stream))
                            {
                                jsonstring = tr.ReadToEnd();
                            }

                            // Deserialization runs on a further task, whose continuation either
                            // reports the failure or adds the compound.
                            Task.Factory.StartNew<ConstantProperties>(() =>
                            {
                                return JsonConvert.DeserializeObject<ConstantProperties>(jsonstring);
                            }).ContinueWith(t =>
                            {
                                // A file holding JSON null deserializes to null and is skipped; one that fails to
                                // deserialize shows the error.
                                if (t.Exception != null)
                                {
                                    ((Activity)this.Context).RunOnUiThread(() =>
                                    {
                                        var alert = new AlertDialog.Builder(this.Context);
                                        alert.SetMessage(t.Exception.Message.ToString());
                                        alert.SetIcon(Resource.Drawable.ic_warning_black_24dp);
                                        alert.SetTitle("Error");
                                        alert.SetPositiveButton("OK", (sender, e) => { });
                                        alert.Create().Show();
                                    });
                                }
                                else if (t.Result != null)
                                {
                                    // A compound whose Name is already a key is skipped without
                                    // any message; only a new name is added and reported. The list
                                    // shown by this view was built in Initialize and is not
                                    // rebuilt here.
                                    if (!flowsheet.AvailableCompounds.ContainsKey(t.Result.Name))
                                    {
                                        flowsheet.AvailableCompounds.Add(t.Result.Name, t.Result);
                                        ((Activity)this.Context).RunOnUiThread(() =>
                                        {
                                            AlertDialog.Builder alert = new AlertDialog.Builder(this.Context);
                                            alert.SetMessage("Successfully added " + t.Result.Name + " to the list of available compounds.");
                                            alert.SetTitle("Compounds");
                                            alert.SetPositiveButton("OK", (senderAlert, args) => { });
                                            alert.Create().Show();
                                        });
                                    }
                                }
                            });
                        }
                    }
                });
            }
            catch (Exception ex)
            {
                // Shows the exception's message in an error dialog on the main thread.
                MainThread.BeginInvokeOnMainThread(() =>
                {
                    var alert = new AlertDialog.Builder(this.Context);
                    alert.SetMessage(ex.Message.ToString());
                    alert.SetIcon(Resource.Drawable.ic_warning_black_24dp);
                    alert.SetTitle("Error");
                    alert.SetPositiveButton("OK", (sender, e) => { });
                    alert.Create().Show();
                });
            }
        }
    }
}
