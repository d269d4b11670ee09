using System;
using System.IO;
using System.Linq;
using Android.App;
using Device;
using Plugin.InAppBilling;
using Xunit;

namespace LanleFen.Tests
{
    /// <summary>
    /// Flowsheet settings (J26), property packages and the flash algorithm (J31), package
    /// parameters (J32) and the global settings (J45), driven through the Device's commands.
    /// </summary>
    public class SettingsTests
    {
        internal static string NewData(string tag) => Path.Combine(Path.GetTempPath(), "i3-" + tag + "-" + Guid.NewGuid().ToString("N"));

        /// <summary>A new data folder, the two first-run dialogs answered, optionally behind a gate.</summary>
        internal static Session Open(string data, params string[] owned)
        {
            CrossInAppBilling.ClearOwnedForTest();
            foreach (var key in owned) CrossInAppBilling.MarkOwnedForTest(key);
            var s = new Session(data);
            s.Start();
            if (s.Run("screen").Contains("dialog: Release Notes"))
            {
                s.Run("button positive");
                s.Run("button positive");
            }
            return s;
        }

        internal static MainActivity Main => (MainActivity)Phone.TopActivity;

        [Fact]
        public void FlowsheetSettingsAreWrittenToTheOptions()
        {
            using (var s = Open(NewData("fs")))
            {
                var screen = s.Run("tap @btnSettings") + s.Run("screen");
                Assert.Contains("@unitsystemspinner = \"SI\" (0 of 3)", screen);
                s.Run("type @txtName Plant A");
                s.Run("select @unitsystemspinner ENG");
                s.Run("select @spinner_nformat N2");
                s.Run("select @spinner_nformat_frac G6");
                s.Run("check @chkGrid");
                s.Run("check @chk_show_props_list");
                s.Run("select \"Auto-Connect Added Objects\" Smart");
                s.Run("select \"Font Color\" Yellow");
                s.Run("select \"Line Padding\" 6");
                var o = Main.flowsheet.FlowsheetOptions;
                Assert.Equal("Plant A", o.SimulationName);
                Assert.Equal("ENG", o.SelectedUnitSystem.Name);
                Assert.Equal("F", o.SelectedUnitSystem.temperature);
                Assert.Equal(("N2", "G6"), (o.NumberFormat, o.FractionNumberFormat));
                Assert.True(o.FlowsheetDisplayGrid && o.DisplayCornerPropertyList && !o.FlowsheetSnapToGrid);
                Assert.Equal((2, "Yellow", 6), (o.AddObjectsWithStreams, o.DisplayCornerPropertyListFontColor, o.DisplayCornerPropertyListPadding));

                // The selector offers every object type from the start, with its defaults checked.
                s.Run("tap @btn_select_props");
                s.Run("select @VPSpinner MaterialStream");
                Assert.Contains("#5 CheckBox [x]", s.Run("screen"));
                s.Run("check #5");
                s.Run("check #13");
                Assert.Equal(new[] { "PROP_MS_1", "PROP_MS_2", "PROP_MS_3", "PROP_MS_4" }, o.VisibleProperties["MaterialStream"]);
            }
        }

        /// <summary>The User unit system is offered only with userunits; Update stores the edited set.</summary>
        [Fact]
        public void UserUnitsAreGatedAndEditedBehindTheGate()
        {
            try
            {
                using (var s = Open(NewData("uu0")))
                {
                    Main.flowsheet.FlowsheetOptions.SelectedUnitSystem = new PortableSharedClasses.SystemsOfUnits.User();
                    Assert.DoesNotContain("User", s.Run("tap @btnSettings") + s.Run("screen"));
                    Assert.Equal("SI", Main.flowsheet.FlowsheetOptions.SelectedUnitSystem.Name);
                }
                using (var s = Open(NewData("uu1"), "userunits"))
                {
                    s.Run("tap @btnSettings");
                    s.Run("select @unitsystemspinner User");
                    s.Run("tap @btnEdit");
                    Assert.Contains("USER UNIT SYSTEM", s.Run("screen"));
                    s.Run("select Temperature C");
                    s.Run("button positive");
                    Assert.Equal("C", Main.flowsheet.FlowsheetOptions.SelectedUnitSystem.temperature);
                    Assert.Contains("\"temperature\":\"C\"", s.Run("prefs"));
                }
            }
            finally
            {
                CrossInAppBilling.ClearOwnedForTest();
            }
        }

        [Fact]
        public void PropertyPackagesAreAddedRenamedDeletedAndLockedOnesRefused()
        {
            using (var s = Open(NewData("pp")))
            {
                s.Run("tap @btnPPMgmt");
                s.Run("select @propertypackagesspinner1 Raoult's Law");
                s.Run("select @propertypackagesspinner1 Ideal Gas");
                Assert.Contains("in-app purchase", s.Run("select @propertypackagesspinner1 Peng-Robinson (PR)"));
                Assert.Contains("in-app purchase", s.Run("select @propertypackagesspinner1 NRTL"));
                s.Run("screen");
                s.Run("type #5 Raoult A");
                s.Run("tap #10");
                s.Run("button positive");
                var pps = Main.flowsheet.PropertyPackages.Values.ToList();
                Assert.Single(pps);
                Assert.Equal(("Raoult's Law", "Raoult A"), (pps[0].Name, pps[0].Tag));

                s.Run("select @flashalgospinner1 1");
                Assert.Equal(1, Main.flowsheet.FlowsheetOptions.FlashAlgorithm);
                Assert.DoesNotContain("@diagramsloadmsg2 \"Three-phase (VLLE) flash calculations take longer; use them only when a second liquid phase is expected.\" [gone]", s.Run("screen"));
                // A solid algorithm is locked: the spinner goes back to VLE.
                Assert.Contains("in-app purchase", s.Run("select @flashalgospinner1 3"));
                Assert.Equal(0, Main.flowsheet.FlowsheetOptions.FlashAlgorithm);
            }
        }

        /// <summary>
        /// Behind the gate: edits of a package's interaction and general parameters are written at
        /// once; a bad number turns red and is not stored.
        /// </summary>
        [Fact]
        public void PackageParametersAreEditedAndBadNumbersTurnRed()
        {
            try
            {
                using (var s = Open(NewData("pps"), "pppack_eos"))
                {
                    s.Run("tap @BtnCompounds");
                    s.Run("tap Water");
                    s.Run("tap Methanol");
                    s.Run("back");
                    s.Run("tap @btnPPMgmt");
                    s.Run("select @propertypackagesspinner1 Peng-Robinson (PR)");
                    s.Run("screen");
                    s.Run("tap #6");
                    var screen = s.Run("screen");
                    Assert.Contains("#3 TextView \"Methanol/Water\"", screen);
                    Assert.Contains("#6 TextView \"Flash: Maximum Iterations\"", screen);
                    var pp = (PortableDTL.DTL.SimulationObjects.PropertyPackages.PengRobinsonPropertyPackage)Main.flowsheet.PropertyPackages.Values.Single();
                    s.Run("type #4 0.05");
                    Assert.Equal(0.05, pp.m_pr.InteractionParameters["Methanol"]["Water"].kij);
                    var key = pp.Parameters.Keys.First();
                    s.Run("type #7 150");
                    Assert.Equal(150.0, Convert.ToDouble(pp.Parameters[key]));
                    s.Run("type #7 12x");
                    Assert.Equal(150.0, Convert.ToDouble(pp.Parameters[key]));
                    var box = Phone.Dialogs.Last().View.Descendants().OfType<Android.Widget.EditText>().ElementAt(1);
                    Assert.Equal(Android.Graphics.Color.Red, box.TextColor);
                    s.Run("check #14");
                    Assert.Equal(new[] { "Water" }, pp.ForcedSolids);
                }
            }
            finally
            {
                CrossInAppBilling.ClearOwnedForTest();
            }
        }

        /// <summary>Every global switch is written to the preferences and read back at the next start.</summary>
        [Fact]
        public void GlobalSettingsAreReadBackAtTheNextStart()
        {
            string data = NewData("gs");
            try
            {
                ChangeAndRestart(data);
            }
            finally
            {
                // The switches also set process-wide statics; later tests start from the defaults.
                (SharedOptions.ChartScale, SharedOptions.ChartZoomable) = (100, true);
                (PortableGlobalSettings.Settings.DarkMode, PortableGlobalSettings.Settings.DrawingAntiAlias) = (false, true);
            }
        }

        private static void ChangeAndRestart(string data)
        {
            using (var s = Open(data))
            {
                s.Run("tap @BtnProperties");
                s.Run("screen");
                s.Run("check #5");
                s.Run("type #8 me@example.org");
                s.Run("check #12");
                s.Run("button positive");
                s.Run("check #17");
                s.Run("check #20");
                s.Run("select #24 12");
                s.Run("select #27 18");
                s.Run("check #31");
                s.Run("check #42");
                s.Run("tap DEFINE CHART SCALING");
                s.Run("screen");
                s.Run("select #1 150");
            }
            SharedOptions.ChartScale = 100;
            SharedOptions.ChartZoomable = true;
            using (var s = Open(data))
            {
                Assert.Equal((150, false), (SharedOptions.ChartScale, SharedOptions.ChartZoomable));
                s.Run("tap @BtnProperties");
                var screen = s.Run("screen");
                foreach (var row in new[] { "#5 CheckBox [ ]", "#8 EditText \"me@example.org\"", "#12 CheckBox [x]", "#17 CheckBox [ ]", "#20 CheckBox [x]",
                    "#24 Spinner = \"12\"", "#27 Spinner = \"18\"", "#31 CheckBox [ ]", "#42 CheckBox [ ]" })
                {
                    Assert.Contains(row, screen);
                }
                s.Run("tap DEFINE CHART SCALING");
                Assert.Contains("NumberPicker = 150", s.Run("screen"));
            }
        }
    }
}
