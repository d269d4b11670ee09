/*
 * Builds a scrolling settings page in code and persists each choice to the app's private
 * "prefs.txt" shared preferences the moment the user changes it. Initialize inflates the base
 * layout, then appends grouped rows: analytics, flowsheet drawing, editor font sizes, charts, user
 * compounds and backup. Each row's change handler writes one preference key, and some handlers
 * also update static settings objects. LoadCompoundsFromXML picks an XML file, parses it on
 * background tasks, merges the new compounds into the hosting MainActivity's dictionaries and the
 * saved JSON, then reports the result on the main thread. Several handlers cast Context to
 * MainActivity, so the view must be hosted by that activity.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Android.Content;
using Android.Graphics;
using Android.OS;
using Android.Util;
using Android.Views;
using Android.Widget;
using AlertDialog = AndroidX.AppCompat.App.AlertDialog;
using AndroidX.AppCompat.App;
using Xamarin.Essentials;
using Microsoft.AppCenter.Analytics;
using Microsoft.AppCenter.Crashes;
using Newtonsoft.Json;
using Color = Android.Graphics.Color;
using PortableSharedClasses.BaseClasses;
using PortableInterfaces;
using System.Xml.Linq;
using LanleFen.Code;

namespace LanleFen
{
    public class PortableGlobalSettingsView : LinearLayout
    {
        /// <summary>
        /// All three constructors run the same Initialize, so the page looks the same whether it is
        /// created from code or inflated from XML.
        /// </summary>
        public PortableGlobalSettingsView(Context context) : base(context) {
            Initialize();
        }
        public PortableGlobalSettingsView(Context context, IAttributeSet attrs) : base(context, attrs) {
            Initialize();
        }
        public PortableGlobalSettingsView(Context context, IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle) {
            Initialize();
        }

        void Initialize()
        {
            // Lets the layout itself take focus in touch mode.
            this.FocusableInTouchMode = true;

            // The layout is inflated without a root and then added as this view's only starting
            // child; the rows below are appended to the container it holds.
            this.AddView(Inflate(Context, Resource.Layout.settings_global, null));

            // Each row helper gets this view and this container id as the target for the row it
            // creates.
            int parentId = Resource.Id.globalsettingslayout;
            
            // The same file name is opened again in LoadCompoundsFromXML, so both places read and
            // write one preference store.
            var prefs = Context.GetSharedPreferences("prefs.txt", FileCreationMode.Private);

            //Analytics
            
            Shared.CreateAndAddLabelBoxRow(this, parentId, "USAGE/CRASH ANALYTICS REPORTING");
            // The row callback is left empty; saving happens in the CheckedChange handler attached
            // to the returned checkbox. Analytics is off unless the key was set before.
            var cban = Shared.CreateAndAddCheckBoxRow(this, parentId, "Enable Usage/Crash Analytics Reporting", prefs.GetBoolean("enableanalytics", false), (s, e1, control) => { });
            cban.CheckedChange += (sender, e) =>
            {
                var editor = prefs.Edit();
                editor.PutBoolean("enableanalytics", cban.Checked);
                // Apply updates the in-memory preferences at once and writes them to disk in the
                // background, so the handler never waits on storage.
                editor.Apply();
            };
            Shared.CreateAndAddDescriptionRow(this, parentId, "DWSIM Simulator can send usage analytics and error data (crash reports) automatically to the developer, so he can fix bugs faster and optimize the app for your device. No personal data which may identify you is collected whatsoever.");
            // The text is stored under "useremail" each time the row reports a change; an unset
            // key loads as an empty box.
            Shared.CreateAndAddStringEditorRow(this, parentId, "Contact e-mail (optional)", prefs.GetString("useremail", ""), (s, e1, control) =>
            {
                var editor = prefs.Edit();
                editor.PutString("useremail", control.Text);
                editor.Apply();
            });
            Shared.CreateAndAddDescriptionRow(this, parentId, "You can (optionally) inform an e-mail so the developer can contact you to get more information about abnormal app crashes and other issues.");
            

            // renderer options

            var renderidx = prefs.GetInt("renderer", 0);
            // The saved renderer value is a position in this string array, with 0 used when
            // nothing has been saved yet.
            var availrends = Resources.GetStringArray(Resource.Array.renderers_array);

            Shared.CreateAndAddLabelBoxRow(this, parentId, "PFD DESIGNER");
            // The starting state comes from the static settings object, not from prefs, while the
            // handler writes both. The in-memory flag therefore changes right away, even though
            // the dialog says the full effect comes at the next startup.
            var cbdm = Shared.CreateAndAddCheckBoxRow(this, parentId, "Dark Mode", PortableGlobalSettings.Settings.DarkMode, (s, e1, control) => { });
            cbdm.CheckedChange += (sender, e) =>
            {
                var editor = prefs.Edit();
                editor.PutBoolean("darkmode", cbdm.Checked);
                PortableGlobalSettings.Settings.DarkMode = cbdm.Checked;
                editor.Apply();
                new AlertDialog.Builder(this.Context).SetTitle("DWSIM").SetIcon(Resource.Drawable.dialog_icon).SetMessage("Enabling/Disabling Dark Mode will be fully effective on the next application startup.")
                .SetPositiveButton("OK", (sender2, e2) =>
                {                        
                }).Show();
            };          
            var rendererspinner = Shared.CreateAndAddSpinnerRow(this, parentId, "Flowsheet Renderer", availrends, renderidx, (s, e, control) => { });
            // Selecting the saved position up front means the first ItemSelected event the spinner
            // raises carries the value that is already stored.
            rendererspinner.SetSelection(renderidx);
            // Shared with the handler below: it stays false until the first ItemSelected event has
            // passed. That first event is skipped, so opening the page neither writes the renderer
            // nor shows the restart dialog. Example: with 1 stored, the first event is ignored;
            // when the user then picks 0, 0 is saved and the dialog appears.
            var loaded = false;
            rendererspinner.ItemSelected += (sender, e) =>
            {
                if (loaded)
                {
                    var editor = prefs.Edit();
                    editor.PutInt("renderer", rendererspinner.SelectedItemPosition);
                    editor.Apply();
                    new AlertDialog.Builder(this.Context).SetTitle("DWSIM").SetIcon(Resource.Drawable.dialog_icon).SetMessage("Changes to the Flowsheet Renderer will be effective on the next application startup.")
                    .SetPositiveButton("OK", (sender2, e2) =>
                    {
                    }).Show();
                }
                loaded = true;
            };
            Shared.CreateAndAddDescriptionRow(this, parentId, "Select the flowsheet renderer. 'Hardware (OpenGL)' is generally faster on newer devices.");

            // Anti-aliasing is on by default. The handler updates the static drawing flag before
            // saving, so the flowsheet picks up the change without a restart.
            var cbpfdaa = Shared.CreateAndAddCheckBoxRow(this, parentId, "Flowsheet Anti-Aliasing", prefs.GetBoolean("PFD_AA", true), (s, e1, control) => { });
            cbpfdaa.CheckedChange += (sender, e) =>
            {
                PortableGlobalSettings.Settings.DrawingAntiAlias = cbpfdaa.Checked;
                var editor = prefs.Edit();
                editor.PutBoolean("PFD_AA", cbpfdaa.Checked);
                editor.Apply();
            };
            Shared.CreateAndAddDescriptionRow(this, parentId, "Enables edge smoothing on flowsheet objects and texts. May have an impact on PFD responsiveness.");

            // Only the preference is written here; nothing in this view reads "ShowContextMenu"
            // back.
            var cbctxmenu = Shared.CreateAndAddCheckBoxRow(this, parentId, "Use Context Menu for Object Editing", prefs.GetBoolean("ShowContextMenu", false), (s, e1, control) => { });
            cbctxmenu.CheckedChange += (sender, e) =>
            {
                var editor = prefs.Edit();
                editor.PutBoolean("ShowContextMenu", cbctxmenu.Checked);
                editor.Apply();
            };
            Shared.CreateAndAddDescriptionRow(this, parentId, "Displays a context menu to edit objects when you do a long touch gesture instead of showing the panel on the bottom of the screen.");

            // editor options

            string[] fontsizes = Resources.GetStringArray(Resource.Array.fontsizes_array);
            // Font sizes are stored as strings matching entries of fontsizes_array, with defaults
            // of "8" for reports and "14" for labels.
            var editorfont1 = prefs.GetString("fontsize1", "8");
            var editorfont2 = prefs.GetString("fontsize2", "14");

            Shared.CreateAndAddLabelBoxRow(this, parentId, "EDITORS");
            // Array.IndexOf returns -1 when the stored string is not one of the array entries, and
            // that -1 is then passed as the starting selection.
            var reportfont = Shared.CreateAndAddSpinnerRow(this, parentId, "Text Report Font Size", fontsizes, Array.IndexOf(fontsizes, editorfont1), (s, e, control) => { });
            reportfont.SetSelection(Array.IndexOf(fontsizes, editorfont1));
            reportfont.ItemSelected += (sender, e) =>
            {
                // Only positions inside the array are saved, so the write never indexes past the
                // end of fontsizes.
                if (e.Position < fontsizes.Count())
                {
                    var editor = prefs.Edit();
                    editor.PutString("fontsize1", fontsizes[e.Position]);
                    editor.Apply();
                }
            };
            Shared.CreateAndAddDescriptionRow(this, parentId, "Select the size of the text on result reports.");
            var labelfont = Shared.CreateAndAddSpinnerRow(this, parentId, "Label Font Size", fontsizes, Array.IndexOf(fontsizes, editorfont2), (s, e, control) => { });
            labelfont.SetSelection(Array.IndexOf(fontsizes, editorfont2));
            labelfont.ItemSelected += (sender, e) =>
            {
                if (e.Position < fontsizes.Count())
                {
                    var editor = prefs.Edit();
                    editor.PutString("fontsize2", fontsizes[e.Position]);
                    editor.Apply();
                }
            };
            Shared.CreateAndAddDescriptionRow(this, parentId, "Select the size of the labels on general editors.");

            // chart options 

            Shared.CreateAndAddLabelBoxRow(this, parentId, "CHARTS");
            // Like dark mode, the starting state is the static chart option, and the handler keeps
            // it and the "CHARTS_Z" key in step.
            var cbzc = Shared.CreateAndAddCheckBoxRow(this, parentId, "Enable Chart Zooming/Scrolling", SharedOptions.ChartZoomable, (s, e1, control) => { });
            cbzc.CheckedChange += (sender, e) =>
            {
                var editor = prefs.Edit();
                editor.PutBoolean("CHARTS_Z", cbzc.Checked);
                SharedOptions.ChartZoomable = cbzc.Checked;
                editor.Apply();
            };
            Shared.CreateAndAddDescriptionRow(this, parentId, "Enables pinch-to-zoom and axis scrolling on charts.");
            Shared.CreateAndAddButtonRow(this, parentId, "DEFINE CHART SCALING", (s, e, control) =>
            {
                // Each button press builds a new picker inside a dialog that has no buttons, so
                // there is nothing to confirm or cancel.
                var npicker = new NumberPicker(this.Context);
                npicker.SetBackgroundColor(Color.ParseColor("#ff353c51"));
                // The scale is a percentage from 10 to 200, shown with the current static value
                // selected.
                npicker.MinValue = 10;
                npicker.MaxValue = 200;
                npicker.Value = SharedOptions.ChartScale;
                // Every step of the wheel is saved to "CHARTS_S" and copied to the static option
                // immediately. Scrolling from 100 to 120 therefore writes each value in between,
                // and closing the dialog keeps the last one.
                npicker.ValueChanged += (sender, args) =>
                {
                    var editor = prefs.Edit();
                    editor.PutInt("CHARTS_S", args.NewVal);
                    editor.Apply();
                    SharedOptions.ChartScale = args.NewVal;
                };
                new AlertDialog.Builder(this.Context).SetView(npicker).Show();
            });
            Shared.CreateAndAddDescriptionRow(this, parentId, "Defines the display scale of charts (default is 100%).");

            // user compounds

            Shared.CreateAndAddLabelBoxRow(this, parentId, "USER-DEFINED COMPOUNDS");
            Shared.CreateAndAddButtonRow(this, parentId, "Load XML Compound Database", (s, e, control) =>
            {
                LoadCompoundsFromXML();
            });
            Shared.CreateAndAddDescriptionRow(this, parentId, "Load XML compound database files, allowing the compounds on these databases to be used on any simulation on this device.");
            Shared.CreateAndAddButtonRow(this, parentId, "Clear User Compounds", (s, e, control) =>
            {
                // An empty dictionary serializes to "{}" and replaces all stored compound data.
                // The activity's in-memory dictionary is not touched, which is why the message
                // points to the next startup.
                var dict = new Dictionary<string, ConstantProperties>();
                var editor = prefs.Edit();
                editor.PutString("usercomps", JsonConvert.SerializeObject(dict));
                editor.Apply();
                ((MainActivity)Context).RunOnUiThread(() => {
                    new AlertDialog.Builder(this.Context).SetMessage("Cleared User Compound Data successfully. Changes will be effective on the next startup.").SetTitle("User Compounds")
                    .SetPositiveButton("OK", (s0, e0) =>
                    {
                    }).Show();
                });
            });
            Shared.CreateAndAddDescriptionRow(this, parentId, "Remove all previously loaded user compounds from the data storage.");

            Shared.CreateAndAddLabelBoxRow(this, parentId, "BACKUP/RECOVERY");
            // Backups are on unless the user has turned them off.
            var cbbk = Shared.CreateAndAddCheckBoxRow(this, parentId, "Enable Backup/Recovery copies", prefs.GetBoolean("enablebackup", true), (s, e1, control) => { });
            cbbk.CheckedChange += (sender, e) =>
            {
                var editor = prefs.Edit();
                editor.PutBoolean("enablebackup", cbbk.Checked);
                editor.Apply();
            };
            Shared.CreateAndAddDescriptionRow(this, parentId, "Enables saving of a backup copy for later recovery of the current simulation to avoid data loss on abnormal terminations.");
            // Deleting the files is left to the activity; this row only starts it.
            Shared.CreateAndAddButtonRow(this, parentId, "Purge Backup Folder", (s, e, control) =>
            {
                ((MainActivity)this.Context).PurgeBackupFolder();
            });
        }

        /// <summary>
        /// Lets the user pick an XML compound database and merges its compounds into the activity's
        /// user compounds, the saved "usercomps" JSON and the current flowsheet's available
        /// compounds. Results and errors appear as dialogs posted to the main thread.
        /// </summary>
        private void LoadCompoundsFromXML()
        {
            // The picker offers only files whose MIME type is "text/xml" on Android.
            var opts = new Xamarin.Essentials.PickOptions()
            {
                PickerTitle = "Load XML Compound Database",
                FileTypes = new FilePickerFileType(new Dictionary<DevicePlatform, IEnumerable<string>>() { { DevicePlatform.Android, new[] { "text/xml" } } })
            };

            try
            {
                // The continuation runs on a thread-pool thread, so the try/catch around this call
                // only sees exceptions raised while starting the pick; the continuation's own are
                // shown by the one chained after it. Xamarin.Essentials returns
                // a null result when the user cancels, which ends the load silently.
                FilePicker.PickAsync(opts).ContinueWith((tc) =>
                {
                    // If the pick task faulted, reading Result throws an AggregateException, which
                    // ends this continuation and shows up in t2.
                    if (tc.Result != null)
                    {
                        // Blocking on OpenReadAsync holds only the background thread running this
                        // continuation.
                        using (var stream = tc.Result.OpenReadAsync().GetAwaiter().GetResult())
                        {
                            string xmltext;
                            // The whole file is read into one string before the stream is closed,
                            // so parsing does not depend on the picked file staying open.
                            using (TextReader tr = new StreamReader(stream))
                            {
                                xmltext = tr.ReadToEnd();
                            }              

                            var dialog = MyProgressDialog.Show(Context, "Loading User Compound Database", "Please Wait...", true);

                            var prefs = Context.GetSharedPreferences("prefs.txt", FileCreationMode.Private);

                            // This empty array is replaced by the result of ReadComps inside the
                            // task.
                            var usercompdata = new ConstantProperties[] { };

                            // Counts only compounds that were not already loaded; the success
                            // message shows this number.
                            var counter = 0;

                            XDocument xdoc = null;

                            try
                            {
                                // A malformed file stops here: the progress dialog is dismissed,
                                // the exception text is shown, and nothing is changed or saved.
                                xdoc = XDocument.Parse(xmltext);
                            }
                            catch (Exception ex)
                            {
                                MainThread.BeginInvokeOnMainThread(() => {
                                    if (dialog != null)
                                        dialog.Dismiss();
                                    new AlertDialog.Builder(this.Context).SetMessage(ex.ToString()).SetIcon(Resource.Drawable.dialog_icon).SetTitle("Error")
                                    .SetPositiveButton("OK", (sender, e) =>
                                    {
                                    }).Show();
                                });
                                return;
                            }

                            // The task's failures do not reach t2, because this continuation
                            // returns without waiting on it; its own ContinueWith reports them
                            // instead.
                            Task.Factory.StartNew(() =>
                            {
                                usercompdata = PortableDTL.DTL.Databases.UserDB.ReadComps(xdoc);
                                foreach (var cp in usercompdata)
                                {
                                    // Compounds are matched by Name, and an existing entry is
                                    // never overwritten. Example: a file with 3 compounds, one
                                    // already loaded by name, adds 2 and sets counter to 2.
                                    if (!((MainActivity)Context).usercomps.ContainsKey(cp.Name))
                                    {
                                        ((MainActivity)Context).usercomps.Add(cp.Name, cp);
                                        counter += 1;
                                    }
                                }
                                var editor = prefs.Edit();
                                // The whole merged dictionary is saved, not only the new entries,
                                // so "usercomps" always mirrors the activity's in-memory set.
                                editor.PutString("usercomps", JsonConvert.SerializeObject(((MainActivity)Context).usercomps));
                                editor.Apply();
                                // Copies every user compound, old or new, into the flowsheet's
                                // list unless a compound with that name is already there.
                                foreach(var ucomp in ((MainActivity)Context).usercomps.Values)
                                {
                                    if (!((MainActivity)Context).flowsheet.AvailableCompounds.ContainsKey(ucomp.Name))
                                    {
                                        ((MainActivity)Context).flowsheet.AvailableCompounds.Add(ucomp.Name, ucomp);
                                    }
                                }
                            }).ContinueWith(t =>
                            {
                                // The progress dialog is dismissed on both success and failure
                                // before any message is queued.
                                MainThread.BeginInvokeOnMainThread(() => {
                                    if (dialog != null)
                                        dialog.Dismiss();
                                });
                                if(t.Exception == null)
                                {
                                    MainThread.BeginInvokeOnMainThread(() => {
                                        // The continuation starts only after the task has
                                        // finished, so counter holds the final number of added
                                        // compounds.
                                        new AlertDialog.Builder(this.Context).SetMessage("Successfully added " + counter.ToString() + " new compound(s) to the User Compound database.").SetTitle("User Compounds")
                                        .SetPositiveButton("OK", (s0, e0) =>
                                        {
                                        }).Show();
                                    });
                                }
                                else
                                {
                                    MainThread.BeginInvokeOnMainThread(() => {
                                        new AlertDialog.Builder(this.Context).SetMessage(t.Exception.ToString()).SetIcon(Resource.Drawable.dialog_icon).SetTitle("Error")
                                        .SetPositiveButton("OK", (sender, e) =>
                                        {
                                        }).Show();
                                    });
                                }
                            });
                        }
                    }
                }).ContinueWith((t2) =>
                {
                    // Catches faults from the picker or the first continuation, such as a failed
                    // file read, and shows only the exception message.
                    if (t2.Exception != null)
                    {
                        MainThread.BeginInvokeOnMainThread(() => {
                            new AlertDialog.Builder(this.Context).SetMessage(t2.Exception.Message.ToString()).SetIcon(Resource.Drawable.dialog_icon).SetTitle("Error")
                            .SetPositiveButton("OK", (sender2, e2) =>
                            {
                            }).Show();
                        });
                    }
                });
            }
            catch (Exception ex)
            {
                // Reached only for exceptions thrown while setting up the pick, before any
                // continuation runs.
                MainThread.BeginInvokeOnMainThread(() => {
                    new AlertDialog.Builder(this.Context).SetMessage(ex.Message.ToString()).SetIcon(Resource.Drawable.dialog_icon).SetTitle("Error")
                    .SetPositiveButton("OK", (sender2, e2) =>
                    {
                    }).Show();
                });
            }
        }
    }
}
