/*
 * Hosts the main simulator screen: it builds or reuses the flowsheet model and its drawing view,
 * wires the toolbar and panel buttons to dialogs that edit that model, and drives solving,
 * loading, saving, backups and feature unlocking. OnCreate runs start-up in a fixed order:
 * preferences and consent, feature flags, a background billing query, then flowsheet creation or
 * reuse after a configuration change, then view creation and handler wiring. The features
 * dictionary is the shared lock state. Billing results and the UUID check set its entries to true,
 * SetUnlockedContent shows them on the buttons, and CheckFlowsheetForContent rejects loaded files
 * that need locked entries. Long work runs on tasks whose continuations use RunOnUiThread or
 * MainThread to show results, and the Visible flag decides whether many of the dialogs are shown
 * at all.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading.Tasks;
using System.Xml.Linq;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.Graphics;
using Android.Graphics.Drawables;
using Android.OS;
using Android.Runtime;
using Android.Text;
using Android.Util;
using Android.Views;
using Android.Widget;
using AndroidX.AppCompat.App;
using CoolPropInterface_Xamarin;
using LanleFen.Code;
using Exception = System.Exception;
using Environment = System.Environment;
using StringReader = System.IO.StringReader;
using File = System.IO.File;
using AlertDialog = AndroidX.AppCompat.App.AlertDialog;
using Google.Android.Material.Snackbar;
using System.Threading;
using PortableFlowsheetDrawing.GraphicObjects;
using PortableFlowsheetDrawing;
using PortableInterfaces;
using AndroidHUD;
using SkiaSharp;
using PortableDTL.DTL.SimulationObjects.PropertyPackages;
using SimulationObjects_BaseClass = PortableDTL.SimulationObjects_BaseClass;
using PortableDTL.DTL.SimulationObjects.Streams;
using Xamarin.Essentials;
using PortableInterfaces.Enums;
using PortableInterfaces.Enums.GraphicObjects;
using OxyPlot.Xamarin.Android;
using Plugin.InAppBilling;
using PortableSharedClasses.BaseClasses;
using PortableFlowsheetSolver;

namespace LanleFen {
    /// <summary>
    /// MainLauncher is false, so the launcher icon does not start this activity directly; it has to
    /// be started by an Intent.
    /// </summary>
    [Activity(Label = "DWSIM Simulator", MainLauncher = false, Theme = "@style/MyTheme", Icon = "@drawable/icon")]
    public class MainActivity : AndroidX.AppCompat.App.AppCompatActivity {
        /// <summary>
        /// Request codes for StartActivityForResult. OnActivityResult matches them to decide what
        /// to write into the returned document Uri: 43 writes the flowsheet XML, 44 a PDF report
        /// and 45 a text report. It also handles the literal 71, while the e-mail chooser's code
        /// 200 has no branch there.
        /// </summary>
        static int WRITE_REQUEST_CODE = 43;
        static int WRITE_PDF_REQUEST_CODE = 44;
        static int WRITE_TXT_REQUEST_CODE = 45;

        /// <summary>
        /// Set to true in OnResume and false in OnPause. Dialog code that checks this flag skips
        /// Show while the activity is paused, so those dialogs are dropped, not deferred.
        /// </summary>
        public bool Visible = true;

        /// <summary>
        /// Lock state per purchasable feature key. OnCreate adds all ten keys as false before
        /// anything reads them. The indexer reads in SetUnlockedContent, CheckFlowsheetForContent
        /// and the unit-operation menu throw KeyNotFoundException for a key that was never added.
        /// LoadPurchasedItems and SetDeveloperMode only switch existing entries to true; nothing in
        /// this class sets an entry back to false.
        /// </summary>
        public Dictionary<string, bool> features = new Dictionary<string, bool>();

        /// <summary>
        /// User-defined compounds restored from the 'usercomps' preference as JSON after flowsheet
        /// initialization. Entries are copied into flowsheet.AvailableCompounds by name.
        /// </summary>
        public Dictionary<string, ConstantProperties> usercomps = new Dictionary<string, ConstantProperties>();

        /// <summary>
        /// Set by SetupBackup and PurgeBackupFolder to the 'backup' folder under the app's Personal
        /// folder; the backup timer writes its snapshots here.
        /// </summary>
        string backupfolder = "";

        /// <summary>
        /// Two-minute snapshot timer created by SetupBackup. OnDestroy disposes it only when the
        /// activity is finishing, not on a configuration-change restart.
        /// </summary>
        System.Timers.Timer backuptimer;

        /// <summary>
        /// Launch counter persisted as 'runs'. It is incremented once per fresh start, not when the
        /// model is reused after a configuration change, and from the fifth start on it triggers
        /// the rating prompt.
        /// </summary>
        int runs;

        /// <summary>
        /// Persisted flag set by the Rate and No, Thanks buttons of the rating prompt; once it is
        /// true the prompt is no longer shown.
        /// </summary>
        bool dontbother;

        /// <summary>
        /// Payload for request code 71. When that request returns OK, OnActivityResult serializes
        /// whatever object is in this field to indented JSON.
        /// </summary>
        public object Data;

        /// <summary>
        /// The single model this screen edits. It is either created in OnCreate or taken from the
        /// FlowsheetWrapper returned by OnRetainCustomNonConfigurationInstance, so it survives
        /// configuration changes while the views are rebuilt.
        /// </summary>
        public Flowsheet flowsheet;

        /// <summary>
        /// Drawing surface from flowsheet.GetSurface(). The handlers here read and write the
        /// selection, zoom, position and size through it.
        /// </summary>
        public GraphicsSurface surface;
        /// <summary>
        /// Either a FlowsheetDrawingView or a FlowsheetDrawingViewGL, depending on the 'renderer'
        /// preference. Code that needs fsurface or AddObject tests the concrete type before
        /// casting.
        /// </summary>
        public Android.Views.View fview;

        /// <summary>
        /// Product details filled by GetProducts: in-app products first, then subscriptions
        /// appended. It stays null if the billing connection fails on the first query.
        /// </summary>
        public IList<InAppBillingProduct> _products;

        /// <summary>
        /// Purchase list rebuilt by each LoadPurchasedItems call; its ProductId values are matched
        /// against the features keys.
        /// </summary>
        public IList<InAppBillingPurchase> _purchasedproducts;

        /// <summary>
        /// View of the open unlock dialog, kept so LoadPurchasedItems can call Update on it after
        /// purchases change. The dialog's Close button sets it back to null.
        /// </summary>
        UnlockFeaturesView productsview;

        /// <summary>
        /// Touch positions used by HandleClick, both relative to the touched button. y1 is the Y of
        /// the last Down and is reset to 0 on Up; y2 is the Y of the current event.
        /// </summary>
        float y1 = 0.0f, y2 = 0.0f;

        public ICompoundConstantProperties[] compstoexport;

        /// <summary>
        /// Guards the one subscription this instance makes to the static
        /// FlowsheetSolver.CalculatingObject event in SolveFlowsheet.
        /// </summary>
        bool eventattached;

        /// <summary>
        /// While true, the CalculatingObject handler leaves the solving HUD's status text
        /// unchanged.
        /// </summary>
        public bool optimizing;

        public bool requested;

        /// <summary>
        /// Buys one product. It returns true only when the purchase comes back in the Purchased
        /// state and its acknowledgement succeeds; a failed connection, a null purchase, any other
        /// state or any exception gives false. Whatever the outcome, the finally block disconnects
        /// and then calls LoadPurchasedItems, which reconnects, re-reads purchases and refreshes
        /// features and buttons.
        /// </summary>
        public async Task<bool> PurchaseItem(string productId, string payload)
        {
            var billing = CrossInAppBilling.Current;
            try
            {
                var connected = await billing.ConnectAsync();
                if (!connected)
                {
                    //Couldn't connect
                    return false;
                }

                //try to purchase item
                var purchase = await billing.PurchaseAsync(productId, ItemType.InAppPurchase, payload);
                if (purchase == null)
                {
                    return false;
                }
                else
                {
                    // check purchase
                    if (purchase.State == PurchaseState.Purchased)
                    {
                        // The acknowledgement result becomes the method's result, so a purchase
                        // whose token is not acknowledged reports false even though its state was
                        // Purchased.
                        var acknowledged = await billing.AcknowledgePurchaseAsync(purchase.PurchaseToken);
                        return acknowledged;
                    }
                    else
                    {
                        return false;
                    }
                }
            }
            catch (InAppBillingPurchaseException purchaseEx)
            {
                Toast.MakeText(this, "Error: " + purchaseEx.Message, Android.Widget.ToastLength.Short);
                return false;
            }
            catch (Exception ex)
            {
                Toast.MakeText(this, "Error: " + ex.Message, Android.Widget.ToastLength.Short);
                return false;
            }
            finally
            {
                // Runs after every return path above, so the purchase list and button states are
                // refreshed even after a cancelled or failed purchase.
                await billing.DisconnectAsync();
                LoadPurchasedItems();
            }

        }

        /// <summary>
        /// Rebuilds the purchase list from in-app items plus subscriptions and switches the
        /// matching features entries on. It blocks on each billing call with
        /// GetAwaiter().GetResult() instead of awaiting. If the connection fails, the early return
        /// inside the try skips SetUnlockedContent at the end and the buttons keep their state.
        /// Every other path reaches SetUnlockedContent, including the caught exceptions.
        /// </summary>
        void LoadPurchasedItems()
        {

            var billing = CrossInAppBilling.Current;

            try
            {
                var connected = billing.ConnectAsync().GetAwaiter().GetResult();
                if (!connected)
                {
                    return;
                }
                try
                {
                    // A failure reading in-app purchases leaves an empty list rather than null, so
                    // the subscription step and the loops below can still run over it.
                    _purchasedproducts = billing.GetPurchasesAsync(ItemType.InAppPurchase).GetAwaiter().GetResult().ToList();
                }
                catch (Exception)
                {
                    _purchasedproducts = new List<InAppBillingPurchase>();
                }
                try
                {
                    // Subscriptions are appended to the same list. If this query fails, the in-app
                    // purchases already gathered are kept.
                    foreach (var item in billing.GetPurchasesAsync(ItemType.Subscription).GetAwaiter().GetResult())
                    {
                        _purchasedproducts.Add(item);
                    }
                }
                catch
                {

                }

                // Refreshes the unlock dialog if it is open. Errors from the view are swallowed so
                // they can't stop the feature update below.
                if (productsview != null) {
                    try {
                        productsview.Update();
                    }
                    catch {

                    }
                }

                // Only product IDs that already exist as features keys are switched on; unknown
                // IDs are ignored. For example, a purchase of 'reactorspack' sets
                // features['reactorspack'] to true and nothing else.
                foreach (var item in _purchasedproducts)
                {
                    if (features.ContainsKey(item.ProductId))
                    {
                        features[item.ProductId] = true;
                    }
                }

                // Contains is a substring test, so any product ID that includes
                // 'unlock_all_features' unlocks every feature through SetDeveloperMode, which also
                // hides the unlock button.
                foreach (var item in _purchasedproducts)
                {
                    if (item.ProductId.Contains("unlock_all_features"))
                    {
                        SetDeveloperMode();
                    }
                }
            }
            catch (InAppBillingPurchaseException purchaseEx)
            {
                Toast.MakeText(this, "Error: " + purchaseEx.Message, Android.Widget.ToastLength.Short);
            }
            catch (Exception ex)
            {
                Toast.MakeText(this, "Error: " + ex.Message, Android.Widget.ToastLength.Short);
            }
            finally
            {
                billing.DisconnectAsync();
            }

            // Reached on every path except the early return after a failed connection, so the
            // toolbar matches features whenever billing connected.
            SetUnlockedContent();

        }

        /// <summary>
        /// Marks every feature unlocked and hides the unlock button. The keys are copied with
        /// ToList first so entries can be assigned while the loop runs.
        /// </summary>
        void SetDeveloperMode()
        {
            foreach (var key in features.Keys.ToList()) {
                features[key] = true;
            }
            FindViewById<ImageButton>(Resource.Id.BtnUnlock).Visibility = ViewStates.Gone;
        }

        /// <summary>
        /// Queries product details for every features key plus 'unlock_all_features', first as
        /// in-app products and then as subscriptions, and merges both into _products. It blocks on
        /// the billing calls and is run through Task.Run in OnCreate. The features keys must be
        /// added before it runs, since they form the query. On a failed connection it returns
        /// without touching _products.
        /// </summary>
        void GetProducts() {

            var billing = CrossInAppBilling.Current;

            var connected = billing.ConnectAsync().GetAwaiter().GetResult();
            if (!connected)
            {
                return;
            }
            var productids = features.Keys.ToList();
            productids.Add("unlock_all_features");
            _products = billing.GetProductInfoAsync(ItemType.InAppPurchase, productids.ToArray()).GetAwaiter().GetResult().ToList();
            foreach (var sub in billing.GetProductInfoAsync(ItemType.Subscription, productids.ToArray()).GetAwaiter().GetResult().ToList())
            {
                _products.Add(sub);
            }
        }

        /// <summary>
        /// Maps each feature pack to its toolbar buttons. A locked pack disables its buttons and
        /// dims them to alpha 0.3; an unlocked pack enables them at full opacity. Every indexer
        /// read needs its key already present in features. The reaction-sets button follows
        /// reactorspack only in Enabled, and the solids separator button follows solidspack only in
        /// Alpha.
        /// </summary>
        void SetUnlockedContent() {

            var BtnHeaterCooler = FindViewById<ImageButton>(Resource.Id.BtnHeaterCooler);
            var BtnCPesExp = FindViewById<ImageButton>(Resource.Id.BtnCPesExp);

            BtnHeaterCooler.Enabled = features["unitopspack1"];
            BtnCPesExp.Enabled = features["unitopspack1"];

            if (features["unitopspack1"])
            {
                BtnHeaterCooler.Alpha = 1.0f;
                BtnCPesExp.Alpha = 1.0f;
            }
            else {
                BtnHeaterCooler.Alpha = 0.3f;
                BtnCPesExp.Alpha = 0.3f;
            }

            var BtnShortcutColumn = FindViewById<ImageButton>(Resource.Id.BtnShortcutColumn);
            var BtnCompoundSeparator = FindViewById<ImageButton>(Resource.Id.BtnCompoundSeparator);
            var BtnHeatExchanger = FindViewById<ImageButton>(Resource.Id.BtnHeatExchanger);

            BtnShortcutColumn.Enabled = features["unitopspack2"];
            BtnCompoundSeparator.Enabled = features["unitopspack2"];
            BtnHeatExchanger.Enabled = features["unitopspack2"];

            if (features["unitopspack2"])
            {
                BtnShortcutColumn.Alpha = 1.0f;
                BtnCompoundSeparator.Alpha = 1.0f;
                BtnHeatExchanger.Alpha = 1.0f;
            }
            else
            {
                BtnShortcutColumn.Alpha = 0.3f;
                BtnCompoundSeparator.Alpha = 0.3f;
                BtnHeatExchanger.Alpha = 0.3f;
            }

            var BtnCSTR = FindViewById<ImageButton>(Resource.Id.BtnCSTR);
            var BtnPlugFlowReactor = FindViewById<ImageButton>(Resource.Id.BtnPlugFlowReactor);
            var BtnConversionReactor = FindViewById<ImageButton>(Resource.Id.BtnConversionReactor);
            var BtnEquilibriumReactor = FindViewById<ImageButton>(Resource.Id.BtnEquilibriumReactor);
            var BtnReactionSets = FindViewById<Button>(Resource.Id.btnReactionSetsManager);
            var BtnGibbsReactor = FindViewById<ImageButton>(Resource.Id.BtnGibbsReactor);

            BtnCSTR.Enabled = features["reactorspack"];
            BtnPlugFlowReactor.Enabled = features["reactorspack"];
            BtnConversionReactor.Enabled = features["reactorspack"];
            BtnEquilibriumReactor.Enabled = features["reactorspack"];
            BtnReactionSets.Enabled = features["reactorspack"];
            BtnGibbsReactor.Enabled = features["reactorspack"];

            if (features["reactorspack"])
            {
                BtnCSTR.Alpha = 1.0f;
                BtnPlugFlowReactor.Alpha = 1.0f;
                BtnConversionReactor.Alpha = 1.0f;
                BtnEquilibriumReactor.Alpha = 1.0f;
                BtnGibbsReactor.Alpha = 1.0f;
            }
            else
            {
                BtnCSTR.Alpha = 0.3f;
                BtnPlugFlowReactor.Alpha = 0.3f;
                BtnConversionReactor.Alpha = 0.3f;
                BtnEquilibriumReactor.Alpha = 0.3f;
                BtnGibbsReactor.Alpha = 0.3f;
            }

            var BtnPipe = FindViewById<ImageButton>(Resource.Id.BtnPipe);
            var BtnAdjust = FindViewById<ImageButton>(Resource.Id.BtnAdjust);

            BtnPipe.Enabled = features["unitopspack3"];
            BtnAdjust.Enabled = features["unitopspack3"];

            if (features["unitopspack3"])
            {
                BtnPipe.Alpha = 1.0f;
                BtnAdjust.Alpha = 1.0f;
            }
            else
            {
                BtnPipe.Alpha = 0.3f;
                BtnAdjust.Alpha = 0.3f;
            }

            var BtnSolidsSeparator = FindViewById<ImageButton>(Resource.Id.BtnSolidsSeparator);

            if (features["solidspack"])
            {
                BtnSolidsSeparator.Alpha = 1.0f;
            }
            else
            {
                BtnSolidsSeparator.Alpha = 0.3f;
            }

        }

        /// <summary>
        /// Checks a freshly loaded flowsheet against the lock state. If the flowsheet uses a locked
        /// feature, it shows a non-cancelable error that lists what is locked; pressing OK resets
        /// the flowsheet, which undoes the load. It is called from the background loading task, so
        /// the dialog is built inside RunOnUiThread. When nothing locked is used it does nothing.
        /// </summary>
        public void CheckFlowsheetForContent() {

            bool shouldabort = false;

            var str = new StringBuilder();

            str.AppendLine("The loaded simulation requires some features that are currently locked:");
            str.AppendLine();

            // Objects are counted by their graphic ObjectType. Reactors are the exception: they
            // are counted by class, so every Reactor subclass falls under reactorspack.
            var heatercoolercount = flowsheet.SimulationObjects.Values.Where((x) => x.GraphicObject.ObjectType == ObjectType.Heater).Count();
            var cprsexpndcount = flowsheet.SimulationObjects.Values.Where((x) => x.GraphicObject.ObjectType == ObjectType.Compressor).Count();
            var reactorcount = flowsheet.SimulationObjects.Values.Where((x) => x is PortableDTL.Reactors.Reactor).Count();
            var hexcount = flowsheet.SimulationObjects.Values.Where((x) => x.GraphicObject.ObjectType == ObjectType.HeatExchanger).Count();
            var scolumncount = flowsheet.SimulationObjects.Values.Where((x) => x.GraphicObject.ObjectType == ObjectType.ShortcutColumn).Count();
            var sepcount = flowsheet.SimulationObjects.Values.Where((x) => x.GraphicObject.ObjectType == ObjectType.ComponentSeparator).Count();
            var pipecount = flowsheet.SimulationObjects.Values.Where((x) => x.GraphicObject.ObjectType == ObjectType.Pipe).Count();
            var adjustcount = flowsheet.SimulationObjects.Values.Where((x) => x.GraphicObject.ObjectType == ObjectType.OT_Ajuste).Count();
            var spcount = flowsheet.SimulationObjects.Values.Where((x) => x.GraphicObject.ObjectType == ObjectType.SolidSeparator).Count();

            // A pack is tested only if it is locked and at least one of its objects is present,
            // and the message then names only the object kinds actually found. Example: pack 1
            // locked with two heaters and no compressors gives shouldabort = true and a single
            // 'Heater/Cooler UO' line.
            if (!features["unitopspack1"] && heatercoolercount + cprsexpndcount > 0)
            {
                shouldabort = true;
                if (heatercoolercount > 0)
                {
                    str.AppendLine("Heater/Cooler UO");
                }
                if (cprsexpndcount > 0)
                {
                    str.AppendLine("Compressor/Expander UO");
                }
            }

            if (!features["unitopspack2"] && hexcount + scolumncount + sepcount > 0)
            {
                shouldabort = true;
                if (hexcount > 0)
                {
                    str.AppendLine("Heat Exchanger UO");
                }
                if (scolumncount > 0)
                {
                    str.AppendLine("Shortcut Column UO");
                }
                if (sepcount > 0)
                {
                    str.AppendLine("Compound Separator UO");
                }
            }

            if (!features["unitopspack3"] && pipecount + adjustcount > 0)
            {
                shouldabort = true;
                if (pipecount > 0)
                {
                    str.AppendLine("Pipe Segment UO");
                }
                if (adjustcount > 0)
                {
                    str.AppendLine("Adjust Block");
                }
            }

            if (!features["reactorspack"] && reactorcount > 0)
            {
                shouldabort = true;
                if (reactorcount > 0)
                {
                    str.AppendLine("Reactor Model");
                }
            }

            if (!features["solidspack"] && spcount > 0)
            {
                shouldabort = true;
                if (spcount > 0)
                {
                    str.AppendLine("Solids Separator");
                }
            }

            // Only the first property package's Name is checked, by exact string comparison
            // against the listed model names; other packages in the flowsheet are not examined.
            if (flowsheet.PropertyPackages.Count > 0)
            {
                var ppname = flowsheet.PropertyPackages.Values.First().Name;
                if (!features["pppack_eos"])
                {
                    if (ppname == "Peng-Robinson (PR)" || ppname == "Soave-Redlich-Kwong (SRK)" || ppname == "GERG-2008" || ppname == "PC-SAFT")
                    {
                        shouldabort = true;
                        str.AppendLine("PR/SRK/PC-SAFT/GERG Property Package");
                    }
                }
                if (!features["pppack_ac"])
                {
                    if (ppname == "NRTL" || ppname == "UNIQUAC" || ppname == "Modified UNIFAC (Dortmund)")
                    {
                        shouldabort = true;
                        str.AppendLine("NRTL/UNIQUAC/MODFAC Property Package");
                    }
                }
            }

            // The closing text is appended inside the UI-thread callback, after every check above
            // has filled str.
            if (shouldabort)
            {
                RunOnUiThread(() => {
                    str.AppendLine();
                    str.AppendLine("Unlock/Buy these features and try again. Simulation data loading aborted.");
                    var builder = new AlertDialog.Builder(this);
                    builder.SetMessage(str.ToString());
                    builder.SetIcon(Resource.Drawable.Icon);
                    builder.SetTitle("Error");
                    // OK clears the loaded model and refreshes the interface; this is the dialog's
                    // only action.
                    builder.SetPositiveButton("OK", (s0, e0) => {
                        flowsheet.Reset();
                        flowsheet.UpdateInterface();
                    });
                    builder.SetCancelable(false);
                    if (Visible)
                    {
                        builder.Create().Show();
                    }
                });
            }

        }

        /// <summary>
        /// Downloads a remote text list asynchronously. If any line contains this install's UUID,
        /// it unlocks every feature and tells the user. OnCreate writes the UUID to preferences
        /// before this runs. The completion handler ignores download errors and swallows
        /// exceptions, so a failed check changes nothing.
        /// </summary>
        void DownloadFile()
        {
            var client = new WebClient();
            var prefs = GetSharedPreferences("prefs.txt", FileCreationMode.Private);
            var uuid = prefs.GetString("UUID", "");
            client.DownloadStringCompleted += (s, e) =>
            {
                if (e.Error == null)
                {
                    try
                    {
                        // Lines are split on '\n' only and matched with Contains, so a trailing
                        // '\r' or other text around the UUID still matches. Each matching line
                        // repeats the unlock and the dialog.
                        var lines = e.Result.Split('\n').ToList();
                        foreach (var line in lines) { 
                            if (line.Contains(uuid))
                            {
                                // SetDeveloperMode sets the flags, and LoadPurchasedItems then
                                // applies SetUnlockedContent so the toolbar picks up the change.
                                // LoadPurchasedItems never clears flags, so the developer-mode
                                // values survive it.
                                SetDeveloperMode();
                                LoadPurchasedItems();
                                RunOnUiThread(() => {
                                    var builder = new AlertDialog.Builder(this);
                                    builder.SetMessage("Valid Unique User ID (UUID) Found. All features are now unlocked and ready for use.");
                                    builder.SetIcon(Resource.Drawable.Icon);
                                    builder.SetTitle("UUID Check");
                                    builder.SetPositiveButton("OK", (s0, e0) => {
                                        LoadPurchasedItems();
                                    });
                                    if (Visible)
                                    {
                                        builder.Create().Show();
                                    }
                                });
                            }
                        }
                    }
                    catch
                    {

                    }
                }
            };
            var uri = new Uri("https://app-server.example/files/mobile/android/uuid.txt");
            client.Encoding = Encoding.UTF8;
            client.DownloadStringAsync(uri);
        }

        /// <summary>
        /// Runs the start-up sequence, and its order matters. Essentials init and the window
        /// feature request come before base.OnCreate and SetContentView. Feature keys are added
        /// before the background billing query reads them. surface is set on both paths, from the
        /// retained wrapper or a new flowsheet, before SetSecondaryButtonHandlers subscribes to its
        /// SelectionChanged event.
        /// </summary>
        protected override void OnCreate(Bundle savedInstanceState)
        {
            // Xamarin.Essentials needs the activity and bundle before its APIs are used, including
            // the permissions, file picker, sharing and main-thread helpers used later.
            Xamarin.Essentials.Platform.Init(this, savedInstanceState);

            // Android requires window features to be requested before the content view is set, so
            // this precedes SetContentView below.
            this.RequestWindowFeature(WindowFeatures.NoTitle);
            // The status-bar color APIs exist from API 21; older devices keep the theme's bar.
            if ((int)Build.VERSION.SdkInt >= 21)
            {
                this.Window.ClearFlags(WindowManagerFlags.TranslucentStatus);
                this.Window.AddFlags(WindowManagerFlags.DrawsSystemBarBackgrounds);
                this.Window.SetStatusBarColor(Color.ParseColor("#ff353c51"));
            }

            base.OnCreate(savedInstanceState);
            SetContentView(Resource.Layout.Main);

            // Every unhandled managed exception goes to HandleExceptions, which may offer to save
            // the model before the process ends.
            AppDomain.CurrentDomain.UnhandledException += (sender, e) => HandleExceptions(sender, e);

            var prefs = GetSharedPreferences("prefs.txt", FileCreationMode.Private);

            // A GUID is generated once per install and kept under 'UUID'; DownloadFile later
            // matches it against the downloaded list.
            if (prefs.GetString("UUID", "") == "")
            {
                var ed = prefs.Edit();
                ed.PutString("UUID", Guid.NewGuid().ToString());
                ed.Apply();
            }

            // Chart settings fall back to the current SharedOptions values when no preference is
            // stored.
            SharedOptions.ChartScale = prefs.GetInt("CHARTS_S", SharedOptions.ChartScale);
            SharedOptions.ChartZoomable = prefs.GetBoolean("CHARTS_Z", SharedOptions.ChartZoomable);

            // analytics, metrics and crash report initialization

            if (prefs.GetBoolean("showanalyticsmessage", true))
            {
                // The consent dialog keeps appearing on each create until its Continue button
                // stores showanalyticsmessage = false.
                ShowDataCollectingMessage();
            }
            // The consent dialog does not block, so this check reads whatever an earlier run
            // saved. Until Continue has been pressed once, the default true applies.
            if (prefs.GetBoolean("enableanalytics", true))
            {
                try
                {
                    // Start failures are swallowed so analytics problems can't stop start-up.
                    // Crash reports get the stored 'useremail' preference attached as a text file.
                    Microsoft.AppCenter.AppCenter.Start("YOUR_APPCENTER_APP_SECRET", typeof(Microsoft.AppCenter.Analytics.Analytics), typeof(Microsoft.AppCenter.Crashes.Crashes));
                    Microsoft.AppCenter.Crashes.Crashes.GetErrorAttachments = (report) => new[] { Microsoft.AppCenter.Crashes.ErrorAttachmentLog.AttachmentWithText(prefs.GetString("useremail", ""), "useremail.txt") };
                }
                catch
                {

                }
            }

            // All ten feature keys start locked; billing results and the UUID check can only
            // switch them on.
            features.Add("pppack_ac", false);
            features.Add("pppack_eos", false);
            features.Add("utilitypack", false);
            features.Add("reactorspack", false);
            features.Add("unitopspack1", false);
            features.Add("unitopspack2", false);
            features.Add("unitopspack3", false);
            features.Add("userunits", false);
            features.Add("solidspack", false);
            features.Add("compoundcreator", false);

            // GetProducts and then LoadPurchasedItems run off the UI thread because both block on
            // billing calls. This ContinueWith has no condition, so LoadPurchasedItems runs even
            // if GetProducts threw.
            Task.Run(() => {
                GetProducts();
            }).ContinueWith((t) => { LoadPurchasedItems(); });

            var inviewlayout = FindViewById<RelativeLayout>(Resource.Id.flowsheetlayout);

            // A non-null wrapper means the activity was recreated after a configuration change.
            // The previous flowsheet and its surface are reused, and the fresh-start block below
            // is skipped.
            var wrapper = (FlowsheetWrapper)LastCustomNonConfigurationInstance;
            if (wrapper != null)
            {
                flowsheet = wrapper.fs;
                surface = (GraphicsSurface)flowsheet.GetSurface();
                inviewlayout.Alpha = 1.0f;
            }

            // Dark mode is a global drawing setting, read from preferences on every create.
            PortableGlobalSettings.Settings.DarkMode = prefs.GetBoolean("darkmode", false);

            if (flowsheet == null)
            {

                // Release notes show when the installed VersionCode is higher than the one stored
                // when they were last dismissed. Example: stored 0 on first install and current
                // 120, so the notes show; after OK the stored value becomes 120 and they stay
                // hidden until a higher code is installed.
                int curversioncode = PackageManager.GetPackageInfo(PackageName, 0).VersionCode;
                int lastversioncode = prefs.GetInt("whatsnewversion", 0);
                if (curversioncode > lastversioncode)
                {
                    ShowWhatsNew();
                }

                flowsheet = new Flowsheet();
                // Initialize runs asynchronously. The Compounds button stays disabled until its
                // continuation has merged the user compounds, so the compound list can't be opened
                // half-built.
                var task1 = flowsheet.Initialize();

                Button btnCompounds = FindViewById<Button>(Resource.Id.BtnCompounds);
                btnCompounds.Enabled = false;

                task1.ContinueWith((t) => {

                    RunOnUiThread(() => {

                        try
                        {
                            // Saved user compounds are JSON keyed by name, and '{}' is the
                            // fallback when nothing is stored, so that value skips
                            // deserialization. Only names not already in AvailableCompounds are
                            // added, so existing compounds win on a name clash. Deserialization
                            // errors are swallowed and the button is re-enabled regardless.
                            var usercompsstr = prefs.GetString("usercomps", "{}");
                            if (usercompsstr != "{}")
                            {
                                Toast.MakeText(this, "Loading User Compounds, please wait...", ToastLength.Long).Show();
                                usercomps = Newtonsoft.Json.JsonConvert.DeserializeObject<Dictionary<string, PortableSharedClasses.BaseClasses.ConstantProperties>>(usercompsstr);
                                foreach (var cons in usercomps.Values)
                                {
                                    if (!flowsheet.AvailableCompounds.ContainsKey(cons.Name))
                                    {
                                        flowsheet.AvailableCompounds.Add(cons.Name, cons);
                                    }
                                }
                            }
                        }
                        catch (Exception)
                        {

                        }

                        btnCompounds.Enabled = true;
                    });
                });

                surface = (GraphicsSurface)flowsheet.GetSurface();

                // The surface can ask for a redraw from any thread. The callback moves the request
                // to the UI thread and ignores it until fview exists.
                surface.InvalidateCallback = () => {
                    RunOnUiThread(() =>
                    {
                        if (fview != null) {
                            fview.Invalidate();
                        }
                    });
                };

                // Example: a stored count of 4 becomes 5 here, so the rating prompt appears. It
                // keeps appearing on each later fresh start until dontbother is set; Maybe Later
                // does not set it.
                runs = prefs.GetInt("runs", 0);
                dontbother = prefs.GetBoolean("dontbother", false);

                runs++;

                if (!dontbother && runs >= 5)
                {
                    DisplayRatePrompt();
                }

                // The incremented count is saved whether or not the prompt was shown.
                var edr = prefs.Edit();
                edr.PutInt("runs", runs);
                edr.Apply();

                // SetupBackup may show the backup list at once if files from a previous session
                // remain in the folder.
                SetupBackup();

                DownloadFile();

            }

            var layout = FindViewById<LinearLayout>(Resource.Id.inviewlayout);

            PortableGlobalSettings.Settings.DrawingAntiAlias = prefs.GetBoolean("PFD_AA", true);

            // Renderer 0 (the default) selects the canvas view and any other value the GL view.
            // Either one registers as flowsheet.MainView and is added to the inviewlayout
            // container.
            if (prefs.GetInt("renderer", 0) == 0)
            {
                fview = new FlowsheetDrawingView(this, flowsheet);
                flowsheet.MainView = fview;
                layout.AddView(fview);
            }
            else
            {
                fview = new FlowsheetDrawingViewGL(this, flowsheet);
                flowsheet.MainView = fview;
                layout.AddView(fview);
            }

            // The handlers are wired after fview exists, because several of them invalidate,
            // measure or anchor to it.
            SetTooltips();

            SetMainButtonHandlers();

            SetSecondaryButtonHandlers();

            SetObjectButtonTouchHandlers();

            // The update check runs in the background and opens a dialog only when a newer version
            // is reported.
            DisplayUpdatePrompt();

        }

        /// <summary>
        /// Forwards permission results to Xamarin.Essentials so its pending permission requests can
        /// complete.
        /// </summary>
        public override void OnRequestPermissionsResult(int requestCode, string[] permissions, [GeneratedEnum] Android.Content.PM.Permission[] grantResults)
        {
            Xamarin.Essentials.Platform.OnRequestPermissionsResult(requestCode, permissions, grantResults);
            base.OnRequestPermissionsResult(requestCode, permissions, grantResults);
        }

        /// <summary>
        /// Unhandled-exception hook. It shows the exception text as a toast and, when the runtime
        /// is terminating, asks whether to save the model. Saving writes the flowsheet XML to the
        /// public Documents folder, named after the file path (or 'noname') followed by
        /// '_beforecrash_' and the current tick count, with no extension added.
        /// </summary>
        void HandleExceptions(object sender, UnhandledExceptionEventArgs e)
        {
            Toast.MakeText(this, "Error: " + e.ExceptionObject.ToString(), ToastLength.Long).Show();
            if (e.IsTerminating)
            {
                var builder = new AlertDialog.Builder(this);
                builder.SetMessage("DWSIM has found an unrecoverable error and needs to be closed. Do you want to save a copy of the current flowsheet/simulation on your Documents folder?");
                builder.SetTitle("App Crash!");
                builder.SetIcon(Resource.Drawable.cross);
                builder.SetNegativeButton("No", (s0, e0) => {
                });
                builder.SetPositiveButton("Yes", (s0, e0) => {
                    var xdoc = flowsheet.SaveToXML();
                    var name = flowsheet.Options.FilePath;
                    if (name == "") name = "noname";
                    name += "_beforecrash_" + DateTime.Now.Ticks.ToString();
                    var path = global::Android.OS.Environment.GetExternalStoragePublicDirectory(Android.OS.Environment.DirectoryDocuments).AbsolutePath;
                    xdoc.Save(System.IO.Path.Combine(path, name));
                });
                if (Visible)
                {
                    builder.Create().Show();
                }
            }
        }

        /// <summary>
        /// Does nothing if the 'enablebackup' preference is false (default true). Otherwise it
        /// creates the backup folder, shows BackupsView when the folder already holds files, and
        /// starts periodic XML snapshots of the flowsheet.
        /// </summary>
        void SetupBackup()
        {
            var shared = GetSharedPreferences("prefs.txt", FileCreationMode.Private);
            if (shared.GetBoolean("enablebackup", true))
            {
                // On Android, SpecialFolder.Personal maps to the app's private files directory, so
                // the snapshots stay inside app storage.
                backupfolder = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "backup");
                if (!Directory.Exists(backupfolder)) Directory.CreateDirectory(backupfolder);
                if (Directory.GetFiles(backupfolder).Count() > 0)
                {
                    var builder = new AlertDialog.Builder(this);
                    var backupsView = new BackupsView(this);
                    builder.SetView(backupsView);
                    backupsView.dialog = builder.Create();
                    backupsView.dialog.Show();
                }
                // The interval is 2 * 60 * 1000 = 120000 ms, so a snapshot is taken every two
                // minutes. Elapsed fires on a thread-pool thread.
                var t = backuptimer = new System.Timers.Timer(2 * 60 * 1000);
                t.Start();
                t.Elapsed += (sender, e) =>
                {
                    // backupbusy makes a tick that finds the previous save still running do
                    // nothing, so a slow save isn't started a second time.
                    if (!backupbusy)
                    {
                        backupbusy = true;
                        // The folder is purged before each new save, so it normally holds only the
                        // latest snapshot. OnDestroy also purges it, so files reach the next start
                        // only when the activity ended without reaching OnDestroy, which is when
                        // SetupBackup lists them.
                        PurgeBackupFolder();
                        Task.Factory.StartNew(() =>
                        {
                            var xdoc = flowsheet.SaveToXML();
                            var name = flowsheet.Options.FilePath;
                            if (name == "") name = "noname";
                            name += "_backup_" + DateTime.Now.Ticks.ToString();
                            xdoc.Save(System.IO.Path.Combine(backupfolder, name));
                        }).ContinueWith((arg) =>
                        {
                            // The continuation runs whether the save succeeded or threw, so the
                            // flag is always cleared; a failure is reported through
                            // HandleException's snackbar.
                            backupbusy = false;
                            if (arg.Exception != null)
                            {
                                HandleException(arg.Exception, "Error saving backup/recovery copy");
                            }
                        });
                    }
                };
            }
        }

        bool backupbusy = false;

        /// <summary>
        /// Deletes each file directly in the backup folder and skips files that can't be deleted;
        /// subfolders are left alone. It recomputes backupfolder itself, so it also works when
        /// SetupBackup returned early with backups disabled.
        /// </summary>
        public void PurgeBackupFolder()
        {
            backupfolder = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "backup");
            if (Directory.Exists(backupfolder))
            {
                foreach (var file in Directory.GetFiles(backupfolder).ToList())
                {
                    try
                    {
                        System.IO.File.Delete(file);
                    }
                    catch (Exception ex)
                    {
                    }
                }
            }
        }

        /// <summary>
        /// Shows the bundled release-notes asset in a non-cancelable dialog. Only pressing OK
        /// stores the current VersionCode, so if the dialog isn't shown because the activity is
        /// paused, the notes come up again on the next start.
        /// </summary>
        public void ShowWhatsNew()
        {

            int version = PackageManager.GetPackageInfo(PackageName, 0).VersionCode;

            string text = "";
            using (var sr = new System.IO.StreamReader(this.Assets.Open("WhatsNew_Android.txt")))
            {
                text = sr.ReadToEnd();
            }

            var builder = new AlertDialog.Builder(this);
            builder.SetMessage(text);
            builder.SetTitle("Release Notes / What's New");
            builder.SetCancelable(false);
            builder.SetPositiveButton("OK", (sender, e) => {
                var edr = GetSharedPreferences("prefs.txt", FileCreationMode.Private).Edit();
                edr.PutInt("whatsnewversion", version);
                edr.Apply();
            });
            if (Visible)
            {
                builder.Create().Show();
            }

        }

        /// <summary>
        /// Builds the consent dialog from label rows, a checkbox that starts checked, and the
        /// bundled privacy-policy text. The dialog is not cancelable, so Continue is the way out.
        /// Continue saves that the message was seen and whether analytics are enabled, and OnCreate
        /// reads both on later starts.
        /// </summary>
        public void ShowDataCollectingMessage()
        {
            var prefs = GetSharedPreferences("prefs.txt", FileCreationMode.Private);
            var builder = new AlertDialog.Builder(this);
            var bview = new BlankView(this);

            builder.SetView(bview);

            Shared.CreateAndAddLabelBoxRow(bview, Resource.Id.blankviewlayout, "USAGE/CRASH ANALYTICS REPORTING");
            Shared.CreateAndAddRegularLabelBoxRow(bview, Resource.Id.blankviewlayout, "DWSIM Simulator can send usage analytics and error data (crash reports) automatically to the developer, so he can fix bugs faster and optimize the app for your device. No personal data which may identify you is collected whatsoever.");
            var check = Shared.CreateAndAddCheckBoxRow(bview, Resource.Id.blankviewlayout, "Enable this feature", true, (arg1, arg2, arg3) => { });
            Shared.CreateAndAddRegularLabelBoxRow(bview, Resource.Id.blankviewlayout, "For more information, please refer to the 'Log Data' section of the Privacy Policy text below.");

            Shared.CreateAndAddLabelBoxRow(bview, Resource.Id.blankviewlayout, "Privacy Policy");

            string text = "";
            using (var sr = new System.IO.StreamReader(this.Assets.Open("PrivacyPolicy.txt")))
            {
                text = sr.ReadToEnd();
            }
            Shared.CreateAndAddRegularLabelBoxRow(bview, Resource.Id.blankviewlayout, text);

            builder.SetCancelable(false);
            builder.SetPositiveButton("Continue", (sender, e) => {
                var edr = prefs.Edit();
                edr.PutBoolean("showanalyticsmessage", false);
                edr.PutBoolean("enableanalytics", check.Checked);
                edr.Apply();
            });
            if (Visible)
            {
                builder.Create().Show();
            }
        }

        /// <summary>
        /// IsFinishing tells a real exit from a configuration-change restart, and the timer is kept
        /// for the latter. The backup folder is purged on every destroy, restarts included.
        /// </summary>
        protected override void OnDestroy()
        {
            if (IsFinishing && backuptimer != null) backuptimer.Dispose();
            PurgeBackupFolder();
            base.OnDestroy();
        }

        /// <summary>
        /// Leaves the activity through the base implementation and skips the save prompt of the
        /// override below.
        /// </summary>
        public void BackPress()
        {
            base.OnBackPressed();
        }

        /// <summary>
        /// Re-syncs the surface geometry with the toolbar and the drawing view. Views that have not
        /// been laid out yet report 0 for Height and Width, so on the very first resume these
        /// values can be 0.
        /// </summary>
        protected override void OnResume()
        {
            base.OnResume();
            Visible = true;
            var toolbarlayout = FindViewById<LinearLayout>(Resource.Id.toolbarlayout);
            surface.Top = toolbarlayout.Height;
            surface.Width = fview.Width;
            surface.Height = fview.Height;
        }

        protected override void OnPause()
        {
            base.OnPause();
            Visible = false;
        }

        /// <summary>
        /// Asks before leaving. No exits, and Cancel stays. Yes only starts the save flow: it opens
        /// the system create-document picker with code 43, OnActivityResult writes the XML, and the
        /// activity stays open.
        /// </summary>
        public override void OnBackPressed()
        {

            var builder = new AlertDialog.Builder(this);
            builder.SetMessage("Do you want to save current flowsheet data before exiting?");
            builder.SetTitle("Exit DWSIM");
            builder.SetIcon(Resource.Drawable.Icon);
            builder.SetNeutralButton("Cancel", (s0, e0) => {
                //Do nothing.
            });
            builder.SetNegativeButton("No", (s0, e0) => {
                base.OnBackPressed();
            });
            builder.SetPositiveButton("Yes", (s0, e0) => {
                //Save simulation data
                if (flowsheet.Options.SimulationName == "")
                {
                    // An unnamed simulation is titled with the current date-and-time string, which
                    // becomes the suggested file name.
                    flowsheet.Options.SimulationName = DateTime.Now.ToString();
                }
                Intent intent = new Intent(Intent.ActionCreateDocument);
                intent.AddCategory(Intent.CategoryOpenable);
                intent.SetType("text/xml");
                intent.PutExtra(Intent.ExtraTitle, flowsheet.Options.SimulationName);
                this.StartActivityForResult(Intent.CreateChooser(intent, "Save XML File"), WRITE_REQUEST_CODE);
            });
            if (Visible)
            {
                builder.Create().Show();
            }
        }

        /// <summary>
        /// Writes the flowsheet XML to '&lt;name&gt;.xml' in the app cache directory, replacing any
        /// earlier file of that name, then opens the share sheet for it. It blocks on the share
        /// request. Only share errors are caught and shown; write errors propagate to the caller.
        /// </summary>
        void SaveSimulationToFile(string simulationName)
        {
            var fileName = simulationName + ".xml";
            var documentsPath = Xamarin.Essentials.FileSystem.CacheDirectory;
            var filePath = System.IO.Path.Combine(documentsPath, fileName);
            using (var stream = new FileStream(filePath, FileMode.Create))
            {
                flowsheet.SaveToXML().Save(stream);
            }
            try
            {
                var request = new ShareFileRequest();
                request.Title = "Save DWSIM Flowsheet";
                request.File = new ShareFile(filePath);
                Xamarin.Essentials.Share.RequestAsync(request).GetAwaiter().GetResult();
            }
            catch (Exception ex)
            {
                MainThread.BeginInvokeOnMainThread(() => {
                    var builder2 = new AlertDialog.Builder(this);
                    builder2.SetMessage(ex.Message.ToString());
                    builder2.SetIcon(Resource.Drawable.Icon);
                    builder2.SetTitle("Error");
                    builder2.SetPositiveButton("OK", (sender, e) => {
                    });
                    builder2.Create().Show();
                });
            }
        }

        /// <summary>
        /// Picks an XML file, parses it, loads it into the existing flowsheet on a background task,
        /// then zooms to fit. Error handling is split across two continuations: the inner one
        /// reports failures of the load task, and the outer one reports failures of picking,
        /// opening or parsing the file. A cancelled picker gives a null result and nothing happens.
        /// </summary>
        protected void LoadSimulation() {

            var customFileType = new Xamarin.Essentials.FilePickerFileType(
                                                                            new Dictionary<DevicePlatform, IEnumerable<string>>
                                                                            {
                                                                                { DevicePlatform.Android, new[] { "text/xml" } }
                                                                }
                                                    );

            FilePicker.PickAsync(new PickOptions { PickerTitle = "Load DWSIM Flowsheet", FileTypes = customFileType }).ContinueWith((tc) =>
            {
                if (tc.Result != null)
                {
                    var stream = tc.Result.OpenReadAsync().GetAwaiter().GetResult();
                    using (stream)
                    {

                        // The whole document is parsed before the flowsheet is reset, so a
                        // malformed file throws here and leaves the current model untouched; the
                        // outer continuation shows the message.
                        var xdoc = XDocument.Load(stream);

                        // The progress dialog stays up until the inner continuation dismisses it
                        // after the load task ends.
                        var dialog = MyProgressDialog.Show(this, "Loading Flowsheet Data", "Please Wait...", true);

                        flowsheet.Reset();

                        var task = Task.Factory.StartNew(() =>
                        {
                            // CheckFlowsheetForContent may queue the locked-feature dialog, but
                            // the rest of this task still runs; the reset happens only when that
                            // dialog's OK is pressed.
                            flowsheet.LoadFromXML(xdoc);
                            CheckFlowsheetForContent();
                            flowsheet.AddDefaultProperties();
                            // Grid display and snapping are stored in the file's options and
                            // copied onto whichever drawing view is active.
                            if (fview is FlowsheetDrawingView)
                            {
                                ((FlowsheetDrawingView)fview).fsurface.ShowGrid = flowsheet.Options.FlowsheetDisplayGrid;
                                ((FlowsheetDrawingView)fview).fsurface.SnapToGrid = flowsheet.Options.FlowsheetSnapToGrid;
                            }
                            else
                            {
                                ((FlowsheetDrawingViewGL)fview).fsurface.ShowGrid = flowsheet.Options.FlowsheetDisplayGrid;
                                ((FlowsheetDrawingViewGL)fview).fsurface.SnapToGrid = flowsheet.Options.FlowsheetSnapToGrid;
                            }
                            flowsheet.UpdateInterface();
                            // Each property package is linked back to this flowsheet, and each of
                            // the three CoolProp-based package types gets a new CoolPropObject.
                            foreach (var pp in flowsheet.PropertyPackages.Values)
                            {
                                pp.Flowsheet = flowsheet;
                                if (pp is CoolPropPropertyPackage)
                                {
                                    ((CoolPropPropertyPackage)pp).CoolProp = new CoolPropObject();
                                }
                                else if (pp is CoolPropIncompressiblePurePropertyPackage)
                                {
                                    ((CoolPropIncompressiblePurePropertyPackage)pp).CoolProp = new CoolPropObject();
                                }
                                else if (pp is CoolPropIncompressibleMixturePropertyPackage)
                                {
                                    ((CoolPropIncompressibleMixturePropertyPackage)pp).CoolProp = new CoolPropObject();
                                }
                            }
                        });
                        task.ContinueWith((t) =>
                        {
                            RunOnUiThread(() =>
                            {
                                if (dialog != null) dialog.Dismiss();
                                if (t.Exception != null)
                                {
                                    var builder2 = new AlertDialog.Builder(this);
                                    builder2.SetMessage(t.Exception.Message.ToString());
                                    builder2.SetIcon(Resource.Drawable.Icon);
                                    builder2.SetTitle("Error");
                                    builder2.SetPositiveButton("OK", (sender, e) => {
                                    });
                                    builder2.Create().Show();
                                }
                                // Zoom-to-fit uses 95% of the view: a 1000 × 800 view gives
                                // ZoomAll(950, 760). An empty flowsheet keeps the current zoom.
                                if (flowsheet.SimulationObjects.Count > 0)
                                {
                                    surface.ZoomAll((int)(fview.Width * 0.95f), (int)(fview.Height * 0.95f));
                                    surface.ZoomAll((int)(fview.Width * 0.95f), (int)(fview.Height * 0.95f));
                                }
                            });
                        });

                    }
                }
            }).ContinueWith((t2) =>
            {
                if (t2.Exception != null)
                {
                    MainThread.BeginInvokeOnMainThread(() => {
                        var builder2 = new AlertDialog.Builder(this);
                        builder2.SetMessage(t2.Exception.Message.ToString());
                        builder2.SetIcon(Resource.Drawable.Icon);
                        builder2.SetTitle("Error");
                        builder2.SetPositiveButton("OK", (sender, e) => {
                        });
                        builder2.Create().Show();
                    });

                }
            });

        }

        /// <summary>
        /// Hands the model to the next instance across a configuration change; OnCreate reads it
        /// back through LastCustomNonConfigurationInstance.
        /// </summary>
        public override Java.Lang.Object OnRetainCustomNonConfigurationInstance()
        {
            return new FlowsheetWrapper()
            {
                fs = flowsheet,
            };
        }

        /// <summary>
        /// Wires the top toolbar: global settings, unlock, bug report, load, save, about with
        /// benchmark, new and solve. Each dialog is built when its button is pressed, and the main
        /// ones check Visible before showing.
        /// </summary>
        public void SetMainButtonHandlers()
        {

            var btnProperties = FindViewById<ImageButton>(Resource.Id.BtnProperties);
            var btnUnlock = FindViewById<ImageButton>(Resource.Id.BtnUnlock);
            var btnBug = FindViewById<ImageButton>(Resource.Id.BtnBug);
            var btnLoad = FindViewById<ImageButton>(Resource.Id.BtnLoad);
            var btnSave = FindViewById<ImageButton>(Resource.Id.BtnSave);
            var btnAbout = FindViewById<ImageButton>(Resource.Id.BtnAbout);
            var btnNew = FindViewById<ImageButton>(Resource.Id.BtnNew);

            btnProperties.Click += (sender, e) => {
                var builder2 = new AlertDialog.Builder(this);
                var gview = new PortableGlobalSettingsView(this);
                builder2.SetView(gview);
                if (Visible)
                {
                    builder2.Create().Show();
                }
            };

            btnUnlock.Click += (sender, e) => {
                // productsview is stored so that a purchase finishing in the background can
                // refresh this dialog through LoadPurchasedItems; Close clears it.
                productsview = new UnlockFeaturesView(this);
                var builder = new AlertDialog.Builder(this);
                builder.SetView(productsview);
                builder.SetCancelable(false);
                builder.SetPositiveButton("Close", (sender2, e2) => {
                    productsview = null;
                });
                if (Visible)
                {
                    builder.Create().Show();
                }
            };

            btnBug.Click += (sender, e) => {
                var builder = new AlertDialog.Builder(this);
                var bview = new BugReportView(this);
                builder.SetView(bview);
                if (Visible)
                {
                    builder.Create().Show();
                }
            };

            btnLoad.Click += (sender, e) => {
                // Both selection panels are hidden first, whatever answer follows.
                var insidelayout = FindViewById<LinearLayout>(Resource.Id.insidelayout);
                var toolslayout = FindViewById<LinearLayout>(Resource.Id.toolslayout);
                insidelayout.Visibility = ViewStates.Gone;
                toolslayout.Visibility = ViewStates.Gone;
                var builder = new AlertDialog.Builder(this);
                builder.SetMessage("All unsaved data will be lost. Proceed?");
                builder.SetIcon(Resource.Drawable.Icon);
                builder.SetTitle("Load Simulation Data");
                builder.SetNegativeButton("No", (s0, e0) => {
                    //Do nothing.
                });
                // Yes goes to LoadSimulation; the neutral button opens the bundled samples list
                // instead.
                builder.SetPositiveButton("Yes", (s0, e0) => {
                    //Load simulation data
                    LoadSimulation();
                });
                builder.SetNeutralButton("Open a Sample", (s0, e0) => {
                    //Load sample
                    var builder2 = new AlertDialog.Builder(this);
                    var samplesView = new SamplesView(this);
                    builder2.SetView(samplesView);
                    samplesView.dialog = builder2.Create();
                    samplesView.dialog.Show();
                });
                if (Visible)
                {
                    builder.Create().Show();
                }
            };

            btnSave.Click += (sender, e) =>
            {
                if (flowsheet.Options.SimulationName == "")
                {
                    // An unnamed simulation gets 'simulation' plus a random number from 0 to 999
                    // as its suggested file name, e.g. 'simulation417'. OnActivityResult performs
                    // the actual write under code 43.
                    flowsheet.Options.SimulationName = "simulation" + new Random().Next(0, 1000).ToString();
                }
                try
                {
                    Intent intent = new Intent(Intent.ActionCreateDocument);
                    intent.AddCategory(Intent.CategoryOpenable);
                    intent.SetType("text/xml");
                    intent.PutExtra(Intent.ExtraTitle, flowsheet.Options.SimulationName);
                    this.StartActivityForResult(Intent.CreateChooser(intent, "Save DWSIM Flowsheet"), WRITE_REQUEST_CODE);
                }
                catch (Exception ex)
                {
                    var builder2 = new AlertDialog.Builder(this);
                    builder2.SetMessage(ex.Message.ToString());
                    builder2.SetIcon(Resource.Drawable.Icon);
                    builder2.SetTitle("Error saving data");
                    builder2.SetPositiveButton("OK", (sender2, e2) => {
                    });
                    builder2.Create().Show();
                }
            };

            btnAbout.Click += (sender, e) => {
                var builder2 = new AlertDialog.Builder(this);
                var aboutView = new AboutView(this);
                builder2.SetView(aboutView);
                builder2.SetNeutralButton("Benchmark Device", (s1, e1) =>
                {
                    var builder = new AlertDialog.Builder(this);
                    builder.SetMessage("This will open all samples, solve each of them once and record the solving times. All unsaved data will be lost. Proceed?");
                    builder.SetIcon(Resource.Drawable.Icon);
                    builder.SetTitle("Run DWSIM Benchmark");
                    builder.SetNegativeButton("No", (s0, e0) => {
                        //Do nothing.
                    });
                    // RunBenchMark returns as soon as its background loop has started, so this
                    // invalidate only redraws the current state.
                    builder.SetPositiveButton("Yes", (s0, e0) => {
                        RunBenchMark();
                        fview.Invalidate();
                    });
                    builder.Create().Show();
                });
                builder2.SetPositiveButton("Close", (s0, e0) => {
                });
                if (Visible)
                {
                    builder2.Create().Show();
                }
            };

            btnNew.Click += (sender, e) => {
                var insidelayout = FindViewById<LinearLayout>(Resource.Id.insidelayout);
                var toolslayout = FindViewById<LinearLayout>(Resource.Id.toolslayout);
                insidelayout.Visibility = ViewStates.Gone;
                toolslayout.Visibility = ViewStates.Gone;
                var builder = new AlertDialog.Builder(this);
                builder.SetMessage("All unsaved data will be lost. Proceed?");
                builder.SetIcon(Resource.Drawable.Icon);
                builder.SetTitle("Create New Simulation");
                builder.SetNegativeButton("No", (s0, e0) => {
                    //Do nothing.
                });
                // Reset followed by AddDefaultProperties leaves an empty model with the default
                // property set.
                builder.SetPositiveButton("Yes", (s0, e0) => {
                    //Reset flowsheet.
                    flowsheet.Reset();
                    flowsheet.AddDefaultProperties();
                    fview.Invalidate();
                });
                if (Visible)
                {
                    builder.Create().Show();
                }
            };

            var btnSolve = FindViewById<ImageButton>(Resource.Id.BtnSolve);
            // Long-pressing Solve resets the global calculator state (activated, not busy, new
            // cancellation source) without solving. SetTooltips also hooks LongClick on this
            // button, so its tooltip toast shows too.
            btnSolve.LongClick += (sender, e) => {
                PortableGlobalSettings.Settings.CalculatorActivated = true;
                PortableGlobalSettings.Settings.CalculatorBusy = false;
                PortableGlobalSettings.Settings.TaskCancellationTokenSource = new CancellationTokenSource();
            };
            btnSolve.Click += (sender, e) => {
                SolveFlowsheet(false);
            };
        }

        /// <summary>
        /// Solves the whole flowsheet on a task. With wait = false it starts the task and returns,
        /// showing a tap-to-abort HUD and reporting the result there. With wait = true it blocks
        /// until the solve ends and reports failures through snackbars; RunBenchMark uses this
        /// mode. Both modes need at least one property package and one selected compound; otherwise
        /// a toast is shown and nothing runs.
        /// </summary>
        public void SolveFlowsheet(bool wait) {
            if (flowsheet.PropertyPackages.Count == 0)
            {
                Toast.MakeText(this, "Please select a Property Package before solving the flowsheet.", ToastLength.Long).Show();
                return;
            }
            if (flowsheet.SelectedCompounds.Count == 0)
            {
                Toast.MakeText(this, "Please add a Compound before solving the flowsheet.", ToastLength.Long).Show();
                return;
            }
            foreach (var pp in flowsheet.PropertyPackages.Values)
            {
                pp.Flowsheet = flowsheet;
            }
            // These globals are set on every solve, replacing whatever a previous run or another
            // screen left in them.
            PortableGlobalSettings.Settings.CalculatorActivated = true;
            PortableGlobalSettings.Settings.SolverMode = 1;
            PortableGlobalSettings.Settings.SolverBreakOnException = true;

            // The task is created unstarted so the continuation can be attached before it can
            // finish, and so wait mode can Start it and then Wait on it.
            var task1 = new Task(() =>
            {
                if (!wait)
                {
                    // Tapping the HUD dismisses it, requests a stop and cancels the shared token
                    // source; exceptions from Cancel are ignored.
                    AndHUD.Shared.Show(this, "Solving flowsheet model, please wait...\n\n(touch to abort calculation)", -1, MaskType.Black, null, () => {
                        AndHUD.Shared.Dismiss(this);
                        PortableGlobalSettings.Settings.CalculatorStopRequested = true;
                        if (PortableGlobalSettings.Settings.TaskCancellationTokenSource != null)
                        {
                            try
                            {
                                PortableGlobalSettings.Settings.TaskCancellationTokenSource.Cancel();
                            }
                            catch (Exception)
                            {
                            }
                        }
                    });
                    // CalculatingObject is a static event, so this instance subscribes only once.
                    // Each notification rewrites the HUD text with the tag of the object being
                    // calculated, unless the HUD is gone or optimizing is set.
                    if (!eventattached) {
                        eventattached = true;
                        FlowsheetSolver.CalculatingObject += (objinfo) => {
                                RunOnUiThread(() => {
                                    if (AndHUD.Shared.CurrentDialog != null && !optimizing) {
                                        AndHUD.Shared.statusText.Text = "Solving flowsheet model, please wait...\n\nCurrent object: " + objinfo.Tag + "\n\n(touch to abort calculation)";
                                    }
                                });
                        };
                    }
                }
                // Per-object preparation: each object's property package gets low stability-test
                // severity with all selected compounds as key compounds. Reactors without a
                // reaction set get 'DefaultSet', and material streams have their overall mole and
                // mass compositions normalized.
                foreach (var obj in flowsheet.SimulationObjects.Values)
                {
                    SimulationObjects_BaseClass so = (SimulationObjects_BaseClass)obj;
                    so.PropertyPackage.StabilityTestSeverity = StabilityTestSeverity.Low;
                    so.PropertyPackage.StabilityTestKeyCompounds = flowsheet.SelectedCompounds.Select(x => x.Key).ToArray();
                    if (so is PortableDTL.Reactors.Reactor)
                    {
                        if (((PortableDTL.Reactors.Reactor)so).ReactionSetID == "")
                        {
                            ((PortableDTL.Reactors.Reactor)so).ReactionSetID = "DefaultSet";
                            ((PortableDTL.Reactors.Reactor)so).ReactionSetName = "DefaultSet";
                        }
                    }
                    else if (so is MaterialStream)
                    {
                        ((MaterialStream)so).NormalizeOverallMoleComposition();
                        ((MaterialStream)so).NormalizeOverallMassComposition();
                    }
                }
                flowsheet.RequestCalculation();
            });
            task1.ContinueWith((t) =>
            {
                // Runs in both modes. On success the HUD shows a two-second success message only
                // when not waiting; failures are reported below unless supressmessages is set.
                AndHUD.Shared.Dismiss(this);
                if (t.Exception == null)
                {
                    if (!wait)
                    {
                        AndHUD.Shared.ShowSuccess(this, "Flowsheet model solved successfully.", MaskType.Black, TimeSpan.FromSeconds(2), null, null);
                    }
                }
                else
                {
                    RunOnUiThread(() =>
                    {
                        if (!flowsheet.supressmessages)
                        {
                            foreach (var ex in t.Exception.InnerExceptions)
                            {
                                // Each failure is reduced to its innermost exception, and an entry
                                // with no inner exception is used as it is. Example: an entry
                                // InvalidOperationException wrapping an OperationCanceledException
                                // is reported as a user abort.
                                Exception ex2 = ex.InnerException;
                                if (ex2 != null)
                                {
                                    while (ex2.InnerException != null) ex2 = ex2.InnerException;
                                }
                                else
                                {
                                    ex2 = ex;
                                }
                                if (ex2 is OperationCanceledException)
                                {
                                    Toast.MakeText(this, "Flowsheet calculation aborted by the user.", ToastLength.Short).Show();
                                }
                                else
                                {
                                    // The failing object's tag is read from the exception's
                                    // Data['Object']. Without a tag, a generic error shows for 2
                                    // s; with one, a 4 s error shows that opens the detail dialog
                                    // when tapped.
                                    var objectTag = (string)ex2.Data["Object"];
                                    if (objectTag == null)
                                    {
                                        AndHUD.Shared.ShowError(this, "Error solving flowsheet model.", MaskType.Black, TimeSpan.FromSeconds(2), null, null);
                                    }
                                    else
                                    {
                                        AndHUD.Shared.ShowError(this, "Error solving object " + objectTag + ".\n\n(touch for more details)", MaskType.Black, TimeSpan.FromSeconds(4), () =>
                                        {
                                            AndHUD.Shared.Dismiss(this);
                                            CreateExceptionAlertDialog(ex2);
                                        }, null);
                                    }
                                }
                            }
                        }
                        // Resets the stop and busy flags and the token source so the next solve
                        // starts from a clean state; this runs only on the failure path.
                        PortableGlobalSettings.Settings.CalculatorStopRequested = false;
                        PortableGlobalSettings.Settings.CalculatorBusy = false;
                        PortableGlobalSettings.Settings.TaskCancellationTokenSource = new CancellationTokenSource();
                    });
                }
            });
            // In wait mode, Wait rethrows a failure as an AggregateException, so each inner
            // exception becomes a snackbar unless messages are suppressed. The continuation above
            // is attached as well, so its own reporting also runs.
            if (wait)
            {
                try
                {
                    task1.Start();
                    task1.Wait();
                }
                catch (AggregateException ex)
                {
                    foreach (var ex2 in ex.InnerExceptions)
                    {
                        if (!flowsheet.supressmessages)
                        {
                            HandleException(ex2, "Error: " + ex2.Message);
                        }
                    }
                    PortableGlobalSettings.Settings.CalculatorBusy = false;
                    PortableGlobalSettings.Settings.TaskCancellationTokenSource = new CancellationTokenSource();
                }
                catch (Exception ex)
                {
                    if (!flowsheet.supressmessages)
                    {
                        HandleException(ex, "Error: " + ex.Message);
                    }
                    PortableGlobalSettings.Settings.CalculatorBusy = false;
                    PortableGlobalSettings.Settings.TaskCancellationTokenSource = new CancellationTokenSource();
                }
            }
            else
            {
                task1.Start();
            }
        }

        /// <summary>
        /// Shows the message in a 5-second snackbar anchored on the drawing view; its More Info
        /// action opens the full exception dialog.
        /// </summary>
        public void HandleException(Exception ex, string message)
        {
            Snackbar snackbar = Snackbar.Make(fview, message, 5000);
            snackbar.SetAction("More Info", (obj2) => {
                CreateExceptionAlertDialog(ex);
            });
            snackbar.Show();
        }

        /// <summary>
        /// Shows the exception details and offers to e-mail an error report with the current model
        /// attached as XML.
        /// </summary>
        public void CreateExceptionAlertDialog(Exception ex)
        {
            var builder = new AlertDialog.Builder(this);
            builder.SetView(new ExceptionHandlerView(this, ex));
            builder.SetNeutralButton("Send Error Report", (s1, e1) =>
            {
                var dialog = new AlertDialog.Builder(this);
                dialog.SetTitle("Send Error Report");
                dialog.SetMessage("This will open your default e-mail client to send an e-mail with the error details and the current simulation state as an attachment. You can remove the attachment if your simulation contains sensitive info. Proceed?");
                dialog.SetPositiveButton("Yes", (s11, e11) =>
                {
                    if ((int)Build.VERSION.SdkInt >= 26)
                    {
                        Android.OS.StrictMode.SetVmPolicy(new Android.OS.StrictMode.VmPolicy.Builder().Build());
                    }
                    // The model is saved to a temp path whose extension is changed to .xml, made
                    // readable to other apps, and passed as the e-mail stream extra, with the
                    // exception text in the body. Code 200 has no branch in OnActivityResult, so
                    // the mail app's result is ignored.
                    var xdoc = flowsheet.SaveToXML();
                    var path = System.IO.Path.ChangeExtension(System.IO.Path.GetTempFileName(), "xml");
                    new Java.IO.File(path).SetReadable(true, false);
                    using (var stream = new FileStream(path, FileMode.OpenOrCreate, FileAccess.ReadWrite))
                    {
                        xdoc.Save(stream);
                    }
                    var intent = new Android.Content.Intent(Intent.ActionSend);
                    intent.SetType("vnd.android.cursor.dir/email");
                    String to = "support@app-server.example";
                    intent.PutExtra(Intent.ExtraEmail, new string[] { to });
                    intent.PutExtra(Intent.ExtraStream, Android.Net.Uri.Parse("file://" + path));
                    intent.PutExtra(Intent.ExtraSubject, "DWSIM for Android error event");
                    intent.PutExtra(Intent.ExtraText, "Please put additional info here if you think it could help further.\n\n" + ex.ToString());
                    StartActivityForResult(Intent.CreateChooser(intent, "Send e-mail..."), 200);
                });
                dialog.SetNegativeButton("No", (s22, e22) =>
                {
                    //do nothing
                });
                dialog.Create().Show();
            });
            builder.SetPositiveButton("Close", (s0, e0) =>
            {
                //Do nothing.
            });
            if (Visible)
            {
                builder.Create().Show();
            }
        }

        /// <summary>
        /// Wires the panels that act on the current selection, the model-level dialogs, and the
        /// SelectionChanged handler that decides which panel is visible. It needs surface to be
        /// set, which OnCreate does on both of its paths.
        /// </summary>
        public void SetSecondaryButtonHandlers()
        {

            var btnEditText = FindViewById<Button>(Resource.Id.btnEditText);
            var btnCopyText = FindViewById<Button>(Resource.Id.btnCopyText);
            var btnSettings = FindViewById<Button>(Resource.Id.btnSettings);
            var btnCompounds = FindViewById<Button>(Resource.Id.BtnCompounds);
            var btnPPMgmt = FindViewById<Button>(Resource.Id.btnPPMgmt);
            var btnReactionSetsManager = FindViewById<Button>(Resource.Id.btnReactionSetsManager);
            var btnTools = FindViewById<Button>(Resource.Id.btnTools);
            var btnUtilities = FindViewById<Button>(Resource.Id.btnUtilities);
            var btnAddRemoveUO = FindViewById<Button>(Resource.Id.btnAddRemoveUO);

            btnEditText.Click += (sender, e) => {
                // A table gets the table editor bound to the whole flowsheet; any other selection
                // gets the text-object editor.
                if (surface.SelectedObject != null)
                {
                    var builder = new AlertDialog.Builder(this);
                    if (surface.SelectedObject.ObjectType == ObjectType.Table)
                    {
                        builder.SetView(new EditTableObjView(this, flowsheet));
                    }
                    else
                    {
                        builder.SetView(new EditTextObjView(this, surface.SelectedObject));
                    }
                    if (Visible)
                    {
                        builder.Create().Show();
                    }
                }
            };

            btnCopyText.Click += (sender, e) => {
                if (surface.SelectedObject != null)
                {
                    var builder = new AlertDialog.Builder(this);
                    // The casts expect the selection to be a table or a text object;
                    // SelectionChanged shows the tools panel only for those two types. The
                    // clipboard writes are started without awaiting.
                    if (surface.SelectedObject.ObjectType == ObjectType.Table)
                    {
                        Xamarin.Essentials.Clipboard.SetTextAsync(((TableGraphic)surface.SelectedObject).ClipboardData);
                        Toast.MakeText(this, "Table data copied to clipboard.", ToastLength.Short).Show();
                    }
                    else
                    {
                        Xamarin.Essentials.Clipboard.SetTextAsync(((TextGraphic)surface.SelectedObject).Text);
                        Toast.MakeText(this, "Text copied to clipboard.", ToastLength.Short).Show();
                    }
                    if (Visible)
                    {
                        builder.Create().Show();
                    }
                }
            };

            var tageditor = FindViewById<EditText>(Resource.Id.TextEditorTagText);

            // Each keystroke writes the tag straight into the selected object and redraws.
            // SelectionChanged also sets this editor's text, which fires this handler and writes
            // the same tag back.
            tageditor.TextChanged += (sender, e) =>
            {
                if (surface.SelectedObject != null)
                {
                    surface.SelectedObject.Tag = tageditor.Text;
                    fview.Invalidate();
                }
            };

            btnSettings.Click += (sender, e) => {
                var builder2 = new AlertDialog.Builder(this);
                var settingsView = new SettingsView(this, flowsheet);
                builder2.SetView(settingsView);
                if (Visible)
                {
                    builder2.Create().Show();
                }
            };

            // The compounds view receives its own dialog so it can dismiss itself.
            btnCompounds.Click += (sender, e) => {
                var builder = new AlertDialog.Builder(this);
                var compoundsView = new CompoundsView(this, flowsheet);
                builder.SetView(compoundsView);
                compoundsView.dialog = builder.Create();
                compoundsView.dialog.Show();
            };

            btnPPMgmt.Click += (sender, e) => {
                var builder = new AlertDialog.Builder(this);
                var modelsView = new ModelsView(this, flowsheet);
                builder.SetView(modelsView);
                if (Visible)
                {
                    builder.Create().Show();
                }
            };

            btnReactionSetsManager.Click += (sender, e) => {
                var builder = new AlertDialog.Builder(this);
                var reactionsView = new ReactionsManagerView(this, flowsheet);
                builder.SetView(reactionsView);
                if (Visible)
                {
                    builder.Create().Show();
                }
            };

            btnTools.Click += (sender, e) => {
                var builder = new AlertDialog.Builder(this);
                var toolsView = new ToolsView(this, flowsheet);
                builder.SetView(toolsView);
                if (Visible)
                {
                    builder.Create().Show();
                }
            };

            btnUtilities.Click += (sender, e) => {
                var builder = new AlertDialog.Builder(this);
                var utilitiesView = new UtilitiesView(this, flowsheet);
                builder.SetView(utilitiesView);
                if (Visible)
                {
                    builder.Create().Show();
                }
            };

            // Toggles the secondary menu. Each time it opens, the second inner menu is cleared,
            // and while any of the three unit-operation packs or the reactor pack is locked, an
            // 'Unlock more Unit Operations' button row is created that opens the unlock dialog.
            btnAddRemoveUO.Click += (sender, e) => {
                RunOnUiThread(() =>
                {
                    var menu = FindViewById<LinearLayout>(Resource.Id.secondarymenu);
                    if (menu.Visibility == ViewStates.Gone)
                    {

                        menu.Visibility = ViewStates.Visible;

                        var btnpack1 = FindViewById<LinearLayout>(Resource.Id.secondaryinnermenu);
                        var btnpack2 = FindViewById<LinearLayout>(Resource.Id.secondaryinnermenu2);

                        btnpack2.RemoveAllViews();

                        if (!features["unitopspack1"] || !features["unitopspack2"] || !features["unitopspack3"]
                            || !features["reactorspack"])
                        {
                            {
                                Shared.CreateAndAddButtonRow(btnpack1, Resource.Id.secondaryinnermenu2, "Unlock more Unit Operations", (_1, _t, _u) =>
                                {
                                    productsview = new UnlockFeaturesView(this);
                                    var builder = new AlertDialog.Builder(this);
                                    builder.SetView(productsview);
                                    builder.SetCancelable(false);
                                    builder.SetPositiveButton("Close", (sender2, e2) => {
                                        productsview = null;
                                    });
                                    if (Visible)
                                    {
                                        builder.Create().Show();
                                    }
                                });
                            }
                        }

                    }
                    else
                    {
                        menu.Visibility = ViewStates.Gone;
                    }

                });
            };

            var btnConnections = FindViewById<Button>(Resource.Id.btnConnections);

            btnConnections.Click += (sender, e) => {
                if (surface.SelectedObject != null)
                {
                    var builder = new AlertDialog.Builder(this);
                    builder.SetView(new ConnectionsView(this, flowsheet.GetSelectedFlowsheetSimulationObject("")));
                    if (Visible)
                    {
                        builder.Create().Show();
                    }
                    fview.Invalidate();
                }
            };

            var prefs = GetSharedPreferences("prefs.txt", FileCreationMode.Private);

            // Switches panels on selection, but only while the 'ShowContextMenu' preference is
            // false, its default. No selection hides both panels. A table or text shows the tools
            // panel with its type label. Any other object shows the object panel with its tag, and
            // hides Connections for material and energy streams.
            surface.SelectionChanged += (sender, e) => {
                if (!prefs.GetBoolean("ShowContextMenu", false))
                {
                    var insidelayout = FindViewById<LinearLayout>(Resource.Id.insidelayout);
                    var textlayout = FindViewById<LinearLayout>(Resource.Id.toolslayout);
                    if (surface.SelectedObject == null)
                    {
                        insidelayout.Visibility = ViewStates.Gone;
                        textlayout.Visibility = ViewStates.Gone;
                    }
                    else
                    {
                        if (surface.SelectedObject.ObjectType == ObjectType.Table || surface.SelectedObject.ObjectType == ObjectType.Text)
                        {
                            var txtType = FindViewById<TextView>(Resource.Id.TextEditorTypeText);
                            if (surface.SelectedObject.ObjectType == ObjectType.Text)
                            {
                                txtType.Text = "Text";
                            }
                            else
                            {
                                txtType.Text = "Property Table";
                            }
                            insidelayout.Visibility = ViewStates.Gone;
                            textlayout.Visibility = ViewStates.Visible;
                        }
                        else
                        {
                            if (surface.SelectedObject.ObjectType == ObjectType.EnergyStream || surface.SelectedObject.ObjectType == ObjectType.MaterialStream)
                            {
                                btnConnections.Visibility = ViewStates.Gone;
                            }
                            else
                            {
                                btnConnections.Visibility = ViewStates.Visible;
                            }
                            var tage = FindViewById<EditText>(Resource.Id.TextEditorTagText);
                            tage.Text = surface.SelectedObject.Tag;
                            insidelayout.Visibility = ViewStates.Visible;
                            textlayout.Visibility = ViewStates.Gone;
                        }
                    }
                }
            };

            var btnRun = FindViewById<Button>(Resource.Id.btnRun);
            btnRun.Click += (sender, e) => {
                // The debug run gets a fresh cancellation source, so a token cancelled by an
                // earlier abort doesn't affect it.
                PortableGlobalSettings.Settings.TaskCancellationTokenSource = new CancellationTokenSource();

                // Debugs the selected simulation object on its own, with the same stability
                // settings and default reaction set as a full solve. Exceptions from
                // GetDebugReport become the report text instead of escaping.
                var obj = (SimulationObjects_BaseClass)flowsheet.GetSelectedFlowsheetSimulationObject("");

                if (obj == null)
                {
                    return;
                }

                if (obj.PropertyPackage == null)
                {
                    Toast.MakeText(this, "Please add at least one Property Package before trying to debug an Unit Operation.", ToastLength.Long).Show();
                    return;
                }

                obj.PropertyPackage.StabilityTestSeverity = StabilityTestSeverity.Low;
                obj.PropertyPackage.StabilityTestKeyCompounds = flowsheet.SelectedCompounds.Select(x => x.Key).ToArray();

                if (obj is PortableDTL.Reactors.Reactor)
                {
                    if (((PortableDTL.Reactors.Reactor)obj).ReactionSetID == "")
                    {
                        ((PortableDTL.Reactors.Reactor)obj).ReactionSetID = "DefaultSet";
                        ((PortableDTL.Reactors.Reactor)obj).ReactionSetName = "DefaultSet";
                    }
                }

                AlertDialog.Builder builder = new AlertDialog.Builder(this);
                string text = "";
                try
                {
                    text = obj.GetDebugReport();
                }
                catch (Exception ex)
                {
                    text = "Error getting debug report: " + ex.ToString();
                }
                builder.SetMessage(text);
                builder.SetTitle("Debug Information: " + flowsheet.GetSelectedFlowsheetSimulationObject("").GraphicObject.Tag);
                builder.SetPositiveButton("Close", (s0, e0) => {
                    //Do nothing.
                });
                if (Visible)
                {
                    builder.Create().Show();
                }
            };

            var btnClone = FindViewById<Button>(Resource.Id.btnClone);

            btnClone.Click += (sender, e) => {
                var obj = (SimulationObjects_BaseClass)flowsheet.GetSelectedFlowsheetSimulationObject("");
                flowsheet.CloneObject(obj.GraphicObject);
                flowsheet.UpdateInterface();
                flowsheet.UpdateInterface();
            };

            var btnRemove = FindViewById<Button>(Resource.Id.btnRemove);

            // Removes the simulation object behind the selection, found through
            // GetSelectedFlowsheetSimulationObject. btnRemoveObject below passes
            // surface.SelectedObject itself to the same delete call.
            btnRemove.Click += (sender, e) => {
                if (surface.SelectedObject != null)
                {
                    var builder = new AlertDialog.Builder(this);
                    builder.SetMessage("Are you sure you want to remove this object from the flowsheet?");
                    builder.SetIcon(Resource.Drawable.Icon);
                    builder.SetTitle("Remove " + flowsheet.GetSelectedFlowsheetSimulationObject("").GraphicObject.Tag + "?");
                    builder.SetNegativeButton("No", (s0, e0) => {
                        //Do nothing.
                    });
                    builder.SetPositiveButton("Yes", (s0, e0) => {
                        //Remove object
                        try
                        {
                            // Deletion errors become a toast, and the view is redrawn either way.
                            flowsheet.DeleteSelectedObject(this, new EventArgs(), flowsheet.GetSelectedFlowsheetSimulationObject("").GraphicObject, false, false);
                            Toast.MakeText(this, "Object removed successfully.", ToastLength.Short).Show();
                        }
                        catch (Exception ex)
                        {
                            Toast.MakeText(this, "Error removing object from the flowsheet: " + ex.Message.ToString(), ToastLength.Long).Show();
                        }
                        fview.Invalidate();
                    });
                    if (Visible)
                    {
                        builder.Create().Show();
                    }
                }
            };

            var btnRemoveObject = FindViewById<Button>(Resource.Id.btnRemoveObject);

            btnRemoveObject.Click += (sender, e) => {
                if (surface.SelectedObject != null)
                {
                    var builder = new AlertDialog.Builder(this);
                    builder.SetMessage("Are you sure you want to remove this object from the flowsheet?");
                    builder.SetIcon(Resource.Drawable.Icon);
                    builder.SetTitle("Remove object");
                    builder.SetNegativeButton("No", (s0, e0) => {
                        //Do nothing.
                    });
                    builder.SetPositiveButton("Yes", (s0, e0) => {
                        //Remove object
                        try
                        {
                            flowsheet.DeleteSelectedObject(this, new EventArgs(), surface.SelectedObject, false, false);
                            Toast.MakeText(this, "Object removed successfully.", ToastLength.Short).Show();
                        }
                        catch (Exception ex)
                        {
                            Toast.MakeText(this, "Error removing object from the flowsheet: " + ex.Message.ToString(), ToastLength.Long).Show();
                        }
                        fview.Invalidate();
                    });
                    if (Visible)
                    {
                        builder.Create().Show();
                    }
                }
            };

            var btnProperties = FindViewById<Button>(Resource.Id.btnProperties);

            btnProperties.Click += (sender, e) => {
                if (surface.SelectedObject != null)
                {
                    // Editing input properties needs a property package. Material streams get
                    // their own input view; other objects get the generic one.
                    if (flowsheet.PropertyPackages.Count == 0)
                    {
                        Toast.MakeText(this, "Please add at least one Property Package before continuing.", ToastLength.Long).Show();
                        return;
                    }
                    var builder = new AlertDialog.Builder(this);
                    if (flowsheet.GetSelectedFlowsheetSimulationObject("") is MaterialStream)
                    {
                        builder.SetView(new InputPropertiesMaterialStreamView(this, flowsheet.GetSelectedFlowsheetSimulationObject("")));
                    }
                    else
                    {
                        builder.SetView(new InputPropertiesView(this, flowsheet.GetSelectedFlowsheetSimulationObject("")));
                    }
                    if (Visible)
                    {
                        builder.Create().Show();
                    }
                    fview.Invalidate();
                }
            };

            var btnResults = FindViewById<Button>(Resource.Id.btnResults);

            btnResults.Click += (sender, e) => {
                if (surface.SelectedObject != null)
                {
                    var builder = new AlertDialog.Builder(this);
                    builder.SetView(new ResultsView(this, flowsheet.GetSelectedFlowsheetSimulationObject("")));
                    if (Visible)
                    {
                        builder.Create().Show();
                    }
                }
            };

            var btnSaveReport = FindViewById<Button>(Resource.Id.btnSaveReport);

            btnSaveReport.Click += (sender, e) => {
                var builder = new AlertDialog.Builder(this);
                builder.SetView(new ReportsView(this, flowsheet));
                if (Visible)
                {
                    builder.Create().Show();
                }
            };

            var btnEditAppearance = FindViewById<Button>(Resource.Id.btnEditAppearance);

            btnEditAppearance.Click += (sender, e) => {
                if (surface.SelectedObject != null)
                {
                    SimulationObjects_BaseClass obj = (SimulationObjects_BaseClass)flowsheet.GetSelectedFlowsheetSimulationObject("");
                    var builder = new AlertDialog.Builder(this);
                    // The appearance editor expects the object's graphic to be a ShapeGraphic.
                    builder.SetView(new EditObjectAppearanceView(this, (ShapeGraphic)obj.GraphicObject));
                    if (Visible)
                    {
                        builder.Create().Show();
                    }
                    fview.Invalidate();
                }
            };
        }

        /// <summary>
        /// Long-press toasts naming each toolbar action. They are extra LongClick subscriptions, so
        /// on Solve they run alongside the reset handler from SetMainButtonHandlers.
        /// </summary>
        public void SetTooltips()
        {

            var BtnNew = FindViewById<ImageButton>(Resource.Id.BtnNew);
            var BtnLoad = FindViewById<ImageButton>(Resource.Id.BtnLoad);
            var BtnSave = FindViewById<ImageButton>(Resource.Id.BtnSave);
            var BtnSolve = FindViewById<ImageButton>(Resource.Id.BtnSolve);
            var BtnProperties = FindViewById<ImageButton>(Resource.Id.BtnProperties);
            var BtnAbout = FindViewById<ImageButton>(Resource.Id.BtnAbout);
            var BtnBug = FindViewById<ImageButton>(Resource.Id.BtnBug);
            var BtnUnlock = FindViewById<ImageButton>(Resource.Id.BtnUnlock);

            BtnNew.LongClick += (sender, e) =>
            {
                Toast.MakeText(this, "Create New Simulation", ToastLength.Short).Show();
            };
            BtnLoad.LongClick += (sender, e) =>
            {
                Toast.MakeText(this, "Load Simulation Data", ToastLength.Short).Show();
            };
            BtnSave.LongClick += (sender, e) =>
            {
                Toast.MakeText(this, "Save Simulation Data", ToastLength.Short).Show();
            };
            BtnSolve.LongClick += (sender, e) =>
            {
                Toast.MakeText(this, "Solve Flowsheet", ToastLength.Short).Show();
            };
            BtnProperties.LongClick += (sender, e) =>
            {
                Toast.MakeText(this, "Edit Global Settings", ToastLength.Short).Show();
            };
            BtnAbout.LongClick += (sender, e) =>
            {
                Toast.MakeText(this, "About DWSIM", ToastLength.Short).Show();
            };
            BtnBug.LongClick += (sender, e) =>
            {
                Toast.MakeText(this, "Report a Bug", ToastLength.Short).Show();
            };
            BtnUnlock.LongClick += (sender, e) =>
            {
                Toast.MakeText(this, "Unlock Additional Features", ToastLength.Short).Show();
            };

        }

        /// <summary>
        /// Routes touches on the object palette buttons to HandleClick, which depends on each
        /// button's Tag holding the object-type name. Android calls a touch listener only while the
        /// view is enabled, so buttons disabled by SetUnlockedContent never reach HandleClick.
        /// </summary>
        public void SetObjectButtonTouchHandlers()
        {

            var BtnMaterialStream = FindViewById<ImageButton>(Resource.Id.BtnMaterialStream);
            var BtnEnergyStream = FindViewById<ImageButton>(Resource.Id.BtnEnergyStream);
            var BtnOrificePlate = FindViewById<ImageButton>(Resource.Id.BtnOrificePlate);
            var BtnMixer = FindViewById<ImageButton>(Resource.Id.BtnMixer);
            var BtnSplitter = FindViewById<ImageButton>(Resource.Id.BtnSplitter);
            var BtnHeaterCooler = FindViewById<ImageButton>(Resource.Id.BtnHeaterCooler);
            var BtnShortcutColumn = FindViewById<ImageButton>(Resource.Id.BtnShortcutColumn);
            var BtnCustomCompoundProperties = FindViewById<ImageButton>(Resource.Id.BtnCustomCompoundProperties);
            var BtnAnimalFat = FindViewById<ImageButton>(Resource.Id.BtnAnimalFat);
            var BtnPressureChanger = FindViewById<ImageButton>(Resource.Id.BtnPressureChanger);
            var BtnCPesExp = FindViewById<ImageButton>(Resource.Id.BtnCPesExp);
            var BtnCompoundSeparator = FindViewById<ImageButton>(Resource.Id.BtnCompoundSeparator);
            var BtnCSTR = FindViewById<ImageButton>(Resource.Id.BtnCSTR);
            var BtnPlugFlowReactor = FindViewById<ImageButton>(Resource.Id.BtnPlugFlowReactor);
            var BtnConversionReactor = FindViewById<ImageButton>(Resource.Id.BtnConversionReactor);
            var BtnEquilibriumReactor = FindViewById<ImageButton>(Resource.Id.BtnEquilibriumReactor);
            var BtnHeatExchanger = FindViewById<ImageButton>(Resource.Id.BtnHeatExchanger);
            var BtnValve = FindViewById<ImageButton>(Resource.Id.BtnValve);
            var BtnFlowsheet = FindViewById<ImageButton>(Resource.Id.BtnFlowsheet);
            var BtnPipe = FindViewById<ImageButton>(Resource.Id.BtnPipe);
            var BtnCustomUO = FindViewById<ImageButton>(Resource.Id.BtnCustomUO);
            var BtnSolidsFilter = FindViewById<ImageButton>(Resource.Id.BtnSolidsFilter);
            var BtnAdjust = FindViewById<ImageButton>(Resource.Id.BtnAdjust);
            var BtnSolidsSeparator = FindViewById<ImageButton>(Resource.Id.BtnSolidsSeparator);
            var BtnGibbsReactor = FindViewById<ImageButton>(Resource.Id.BtnGibbsReactor);

            BtnMaterialStream.Touch += HandleClick;
            BtnEnergyStream.Touch += HandleClick;
            BtnOrificePlate.Touch += HandleClick;
            BtnMixer.Touch += HandleClick;
            BtnSplitter.Touch += HandleClick;
            BtnHeaterCooler.Touch += HandleClick;
            BtnShortcutColumn.Touch += HandleClick;
            BtnCustomCompoundProperties.Touch += HandleClick;
            BtnAnimalFat.Touch += HandleClick;
            BtnPressureChanger.Touch += HandleClick;
            BtnCPesExp.Touch += HandleClick;
            BtnCompoundSeparator.Touch += HandleClick;
            BtnCSTR.Touch += HandleClick;
            BtnPlugFlowReactor.Touch += HandleClick;
            BtnConversionReactor.Touch += HandleClick;
            BtnEquilibriumReactor.Touch += HandleClick;
            BtnHeatExchanger.Touch += HandleClick;
            BtnValve.Touch += HandleClick;
            BtnFlowsheet.Touch += HandleClick;
            BtnPipe.Touch += HandleClick;
            BtnCustomUO.Touch += HandleClick;
            BtnSolidsFilter.Touch += HandleClick;
            BtnAdjust.Touch += HandleClick;
            BtnSolidsSeparator.Touch += HandleClick;
            BtnGibbsReactor.Touch += HandleClick;

        }

        /// <summary>
        /// Interprets a touch on a palette button. Dragging up past the button's top starts a
        /// drag-and-drop carrying the object type; a press held for the long-press timeout adds the
        /// object to the flowsheet; a shorter tap shows the type name as a toast.
        /// </summary>
        public void HandleClick(object sender, View.TouchEventArgs e)
        {
            DisplayMetrics displaymetrics = Resources.DisplayMetrics;
            // The surface size is set to the full display size on every touch event, before any
            // object is added.
            surface.Size = new SKSize(displaymetrics.WidthPixels, displaymetrics.HeightPixels);

            if (e.Event.Action == MotionEventActions.Down)
            {
                y1 = e.Event.GetY();
            }
            else if (e.Event.Action == MotionEventActions.Up)
            {
                y1 = 0.0f;
            }
            y2 = e.Event.GetY();
            // y1 > 0 requires a Down to have been seen, and (-y2 - y1) > 4 means y2 < -(y1 + 4).
            // Example: pressed at y1 = 20, the drag starts once a Move reports y2 below -24, that
            // is, more than 24 px above the button's top edge.
            if (y1 > 0.0f && (-y2 - y1) > 4 && e.Event.Action == MotionEventActions.Move)
            {
                var b = (ImageButton)sender;
                // StartDragAndDrop exists from API 24, and older versions use StartDrag. Either
                // way the drop receives the button's Tag as plain text labelled 'objtype'.
                if ((int)Build.VERSION.SdkInt >= 24)
                {
                    b.StartDragAndDrop(ClipData.NewPlainText("objtype", b.Tag.ToString()), new View.DragShadowBuilder(b), null, 0);
                }
                else
                {
                    b.StartDrag(ClipData.NewPlainText("objtype", b.Tag.ToString()), new View.DragShadowBuilder(b), null, 0);
                }
            }
            else
            {
                if (e.Event.Action == MotionEventActions.Up)
                {
                    // Press duration is EventTime − DownTime in milliseconds. At or above the
                    // system long-press timeout, the object is added at the view centre scaled by
                    // zoom: a 1080 px wide view at zoom 2 gives x = 1080 / 2 / 2 = 270.
                    long difference = e.Event.EventTime - e.Event.DownTime;
                    if (difference >= ViewConfiguration.LongPressTimeout)
                    {
                        if (fview is FlowsheetDrawingView)
                        {
                            ((FlowsheetDrawingView)fview).AddObject((string)((ImageButton)sender).Tag, (int)(fview.Width / 2 / surface.Zoom), (int)(fview.Height / 2 / surface.Zoom));
                        }
                        else
                        {
                            ((FlowsheetDrawingViewGL)fview).AddObject((string)((ImageButton)sender).Tag, (int)(fview.Width / 2 / surface.Zoom), (int)(fview.Height / 2 / surface.Zoom));
                        }
                    }
                    else
                    {
                        var b = (ImageButton)sender;
                        Toast.MakeText(this, b.Tag.ToString(), ToastLength.Short).Show();
                    }
                }
            }

        }

        /// <summary>
        /// Rating prompt. Rate and No, Thanks both set dontbother so the prompt stops appearing,
        /// while Maybe Later sets nothing. Rate opens the store app's details page and, if no
        /// activity can handle that link, the web store page instead.
        /// </summary>
        public void DisplayRatePrompt()
        {
            var builder = new AlertDialog.Builder(this);
            builder.SetTitle("Rate DWSIM Simulator");
            builder.SetMessage("Please take a minute to rate this app on the Play Store. Your opinion is much appreciated!");
            builder.SetIcon(Resource.Drawable.Icon);
            builder.SetNeutralButton("Maybe Later", (sender, e) => { });
            builder.SetPositiveButton("Rate", (sender, e) =>
            {
                var prefs = GetSharedPreferences("prefs.txt", FileCreationMode.Private);
                var edr = prefs.Edit();
                edr.PutBoolean("dontbother", true);
                edr.Apply();
                string packageName = "com.example.simulator";
                try
                {
                    StartActivity(new Intent(Intent.ActionView, Android.Net.Uri.Parse("market://details?id=" + packageName)));
                }
                catch
                {
                    StartActivity(new Intent(Intent.ActionView, Android.Net.Uri.Parse("https://play.google.com/store/apps/details?id=" + packageName)));
                }

            });
            builder.SetNegativeButton("No, Thanks", (sender, e) =>
            {
                var prefs = GetSharedPreferences("prefs.txt", FileCreationMode.Private);
                var edr = prefs.Edit();
                edr.PutBoolean("dontbother", true);
                edr.Apply();
            });
            builder.Show();
        }

        /// <summary>
        /// Loads, solves and times each .xml asset at the asset root in turn on a background task,
        /// then shows per-file and total times. Messages are suppressed during the run, and
        /// SolveFlowsheet(true) catches solve errors, so a sample that fails to solve is still
        /// timed and the loop moves on. A load failure ends the loop, but the continuation still
        /// shows what was gathered. The model is reset at the end.
        /// </summary>
        void RunBenchMark()
        {
            var dialog = MyProgressDialog.Show(this, "Running Device Benchmark", "Please Wait...", true);
            var partials = new List<TimeSpan>();
            var dt0 = DateTime.Now;
            var str = new StringBuilder();
            DateTime dp0, dpf, dtf;
            TimeSpan totaltime;
            str.AppendLine("Device Model: " + getDeviceName());
            flowsheet.supressmessages = true;

            Task.Factory.StartNew(() =>
            {
                // Each file adds a line with its wall-clock time to two decimals. Example:
                // 'pipe.xml' taking 1.234 s adds 'pipe: 1.23 s'; 'N2' follows the current
                // culture's separators.
                foreach (var file in Assets.List("").Where((arg) => arg.ToLower().EndsWith(".xml", StringComparison.Ordinal)))
                {
                    dp0 = DateTime.Now;
                    flowsheet.Reset();
                    using (var stream = Assets.Open(file))
                    {
                        var xdoc = XDocument.Load(stream);
                        flowsheet.LoadFromXML(xdoc);
                    }
                    SolveFlowsheet(true);
                    dpf = DateTime.Now;
                    partials.Add(dpf - dp0);
                    str.AppendLine(System.IO.Path.GetFileNameWithoutExtension(file) + ": " + (dpf - dp0).TotalSeconds.ToString("N2") + " s");
                }
            }).ContinueWith((arg) =>
            {
                RunOnUiThread(() =>
                {
                    if (dialog != null) dialog.Dismiss();
                    flowsheet.Reset();
                    flowsheet.supressmessages = false;
                    dtf = DateTime.Now;
                    // The total runs from before the task started to this UI callback, so it
                    // includes loading and scheduling time as well as solving.
                    totaltime = dtf - dt0;
                    str.AppendLine("Total solving time: " + totaltime.TotalSeconds.ToString("N2") + " s");
                    var builder = new AlertDialog.Builder(this);
                    builder.SetTitle("Benchmark Results");
                    builder.SetMessage(str.ToString());
                    builder.SetPositiveButton("OK", (sender, e) => { });
                    builder.SetNeutralButton("Share", (sender, e) =>
                    {
                        Shared.ShareText(this, str.ToString(), "DWSIM Benchmark Results");
                    });
                    if (Visible)
                    {
                        builder.Create().Show();
                    }
                });
            });
        }

        /// <summary>
        /// Avoids repeating the manufacturer: manufacturer 'Maker' with model 'Maker Z5' gives
        /// 'Maker Z5', and with model 'Z5' gives 'Maker Z5'. The prefix test is ordinal and
        /// case-sensitive, so model 'maker Z5' gives 'Maker maker Z5'.
        /// </summary>
        public string getDeviceName()
        {
            string manufacturer = Build.Manufacturer;
            string model = Build.Model;
            if (model.StartsWith(manufacturer, StringComparison.Ordinal))
            {
                return model;
            }
            return manufacturer + " " + model;
        }

        /// <summary>
        /// Downloads the published version string synchronously and compares it with the installed
        /// VersionName as System.Version values. Trailing newlines and whitespace are trimmed, so
        /// '2.1.3\n' against an installed 2.1.2 gives true. An empty reply, a network error or an
        /// unparsable reply gives false. The installed VersionName is parsed before the try, so it
        /// has to be in dotted-number form.
        /// </summary>
        public bool CheckForUpdates()
        {
            var client = new WebClient();
            var uri = new Uri("http://app-server.example/update/android.txt");
            string result = "";
            var version = new Version(PackageManager.GetPackageInfo(PackageName, 0).VersionName);
            try
            {
                result = client.DownloadString(uri);
                if (result == "") return false;
                result = result.TrimEnd('\n').TrimEnd();
                if (new System.Version(result) > version)
                {
                    //update available!
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Runs the update check on a task. ExecuteSynchronously keeps the continuation on the
        /// thread that finished the check, so the dialog is posted with RunOnUiThread, and a
        /// failure of Show becomes a toast.
        /// </summary>
        public void DisplayUpdatePrompt()
        {
            Task.Factory.StartNew(() => CheckForUpdates()).ContinueWith((t) =>
            {
                if (t.Result)
                {
                    RunOnUiThread(() => {
                        var builder = new AlertDialog.Builder(this);
                        builder.SetTitle("Update Available");
                        builder.SetMessage("An updated version is available to download from the Play Store. Update DWSIM Simulator to fix bugs, crashes and take advantage of new app features.");
                        builder.SetIcon(Resource.Drawable.Icon);
                        builder.SetPositiveButton("Update", (sender, e) =>
                        {
                            string packageName = "com.example.simulator";
                            try
                            {
                                StartActivity(new Intent(Intent.ActionView, Android.Net.Uri.Parse("market://details?id=" + packageName)));
                            }
                            catch
                            {
                                StartActivity(new Intent(Intent.ActionView, Android.Net.Uri.Parse("https://play.google.com/store/apps/details?id=" + packageName)));
                            }
                        });
                        builder.SetNegativeButton("Later", (sender, e) => { });
                        try
                        {
                            builder.Show();
                        }
                        catch (Exception ex)
                        {
                            Toast.MakeText(this, "Erro: " + ex.Message, ToastLength.Long).Show();
                        }
                    });
                }
            }, TaskContinuationOptions.ExecuteSynchronously);
        }

        /// <summary>
        /// Completes the document-creation flows. Each request code writes a different payload into
        /// the Uri the user chose, and only Result.Ok is acted on: 43 writes the flowsheet XML, 44
        /// a PDF report of all simulation objects, 45 a text report, and 71 the JSON of Data.
        /// </summary>
        protected override void OnActivityResult(int requestCode, [GeneratedEnum] Result resultCode, Intent data)
        {
            if (requestCode == WRITE_REQUEST_CODE && resultCode == Result.Ok)
            {
                if (data != null)
                {
                    try
                    {
                        var doc = flowsheet.SaveToXML();
                        using (var stream = ContentResolver.OpenOutputStream(data.Data))
                        {
                            doc.Save(stream);
                            Toast.MakeText(this, "Simulation data saved successfully.", ToastLength.Short).Show();
                        }
                    }
                    catch (Exception ex)
                    {
                        var builder2 = new AlertDialog.Builder(this);
                        builder2.SetMessage(ex.ToString());
                        builder2.SetIcon(Resource.Drawable.Icon);
                        builder2.SetTitle("Error");
                        builder2.SetPositiveButton("OK", (sender, e) => {
                        });
                        if (Visible)
                        {
                            builder2.Create().Show();
                        }
                    }
                }
            }
            if (requestCode == WRITE_PDF_REQUEST_CODE && resultCode == Result.Ok)
            {
                // Errors from PDF generation are shown in a dialog, and the output stream is
                // closed by the using block either way.
                using (var stream = ContentResolver.OpenOutputStream(data.Data))
                {
                    try
                    {
                        flowsheet.GenerateReport(flowsheet.SimulationObjects.Values.ToList(), ReportFormat.PDF, stream);
                        var builder2 = new AlertDialog.Builder(this);
                        builder2.SetMessage("Simulation report saved successfully.");
                        builder2.SetIcon(Resource.Drawable.Icon);
                        builder2.SetTitle("DWSIM");
                        builder2.SetPositiveButton("OK", (sender, e) => {
                        });
                        if (Visible)
                        {
                            builder2.Create().Show();
                        }
                    }
                    catch (Exception ex)
                    {
                        var builder2 = new AlertDialog.Builder(this);
                        builder2.SetMessage(ex.Message.ToString());
                        builder2.SetIcon(Resource.Drawable.Icon);
                        builder2.SetTitle("Error generating report");
                        builder2.SetPositiveButton("OK", (sender, e) => {
                        });
                        builder2.Create().Show();
                    }
                }
            }
            if (requestCode == WRITE_TXT_REQUEST_CODE && resultCode == Result.Ok)
            {
                using (var stream = ContentResolver.OpenOutputStream(data.Data))
                {
                    flowsheet.GenerateReport(flowsheet.SimulationObjects.Values.ToList(), ReportFormat.Text, stream);
                    var builder2 = new AlertDialog.Builder(this);
                    builder2.SetMessage("Simulation report saved successfully.");
                    builder2.SetIcon(Resource.Drawable.Icon);
                    builder2.SetTitle("DWSIM");
                    builder2.SetPositiveButton("OK", (sender, e) => {
                    });
                    if (Visible)
                    {
                        builder2.Create().Show();
                    }
                }
            }
            if (requestCode == 71 && resultCode == Result.Ok)
            {
                using (var writer = new StreamWriter(ContentResolver.OpenOutputStream(data.Data)))
                {
                    // Json.NET serializes Data with indentation, and StreamWriter writes UTF-8 by
                    // default.
                    writer.Write(Newtonsoft.Json.JsonConvert.SerializeObject(Data, Newtonsoft.Json.Formatting.Indented));
                    Toast.MakeText(this, "Compound data saved successfully.", ToastLength.Short).Show();
                }
            }
        }
    }
}
