/*
 * Tests that drive the app with text commands through TestKit's Open and Run, then check the
 * objects behind the screens directly: the flowsheet options, the property packages and the
 * preferences. Each test opens a session on its own new data folder, sometimes with features
 * marked owned so that gated choices are offered instead of refused. The global settings test
 * reuses one folder across sessions, so values written in one are read back at a later start, and
 * afterwards it resets the static chart and drawing settings those sessions changed.
 */
using System;
using System.Linq;
using Android.App;
using Plugin.InAppBilling;
using Xunit;
using static LanleFen.Tests.TestKit;

namespace LanleFen.Tests
{
    /// <summary>
    /// Flowsheet settings (J26), property packages and the flash algorithm (J31), package
    /// parameters (J32) and the global settings (J45), driven through the Device's commands.
    /// </summary>
    public class SettingsTests : IDisposable
    {
        /// <summary>
        /// xUnit builds and disposes an instance per test, and Open marks features owned without
        /// ever clearing them, so this call keeps one test's purchases out of the next.
        /// </summary>
        public void Dispose() => CrossInAppBilling.ClearOwnedForTest();

        /// <summary>
        /// Read again at each use, so it reflects whatever activity is on top at that moment; the
        /// cast assumes it is the main activity.
        /// </summary>
        internal static MainActivity Main => (MainActivity)Phone.TopActivity;

        [Fact]
        public void FlowsheetSettingsAreWrittenToTheOptions()
        {
            using (var s = Open(NewData()))
            {
                Assert.Contains("@unitsystemspinner = \"SI\" (0 of 3)", Run(s, "tap @btnSettings\nscreen"));
                // Each line of the verbatim string is one command; Run trims the leading
                // indentation. Quoted labels pick a spinner by its caption instead of an id.
                Run(s, @"type @txtName Plant A
                    select @unitsystemspinner ENG
                    select @spinner_nformat N2
                    select @spinner_nformat_frac G6
                    check @chkGrid
                    check @chk_show_props_list
                    select ""Auto-Connect Added Objects"" Smart
                    select ""Font Color"" Yellow
                    select ""Line Padding"" 6");
                // Read after the commands, so it holds what the settings screen wrote.
                var o = Main.flowsheet.FlowsheetOptions;
                Assert.Equal("Plant A", o.SimulationName);
                Assert.Equal("ENG", o.SelectedUnitSystem.Name);
                Assert.Equal("F", o.SelectedUnitSystem.temperature);
                Assert.Equal(("N2", "G6"), (o.NumberFormat, o.FractionNumberFormat));
                // Snap to grid was never touched, so it stays false: checking the grid does not
                // also switch snapping on.
                Assert.True(o.FlowsheetDisplayGrid && o.DisplayCornerPropertyList && !o.FlowsheetSnapToGrid);
                // The auto-connect choice "Smart" is stored as the number 2, while the font colour
                // is stored by name.
                Assert.Equal((2, "Yellow", 6), (o.AddObjectsWithStreams, o.DisplayCornerPropertyListFontColor, o.DisplayCornerPropertyListPadding));

                // The selector offers every object type from the start, with its defaults checked.
                Run(s, "tap @btn_select_props\nselect @VPSpinner MaterialStream");
                // Row numbers such as #5 index the latest screen dump and stay valid only while
                // that screen is unchanged.
                Assert.Contains("#5 CheckBox [x]", Run(s, "screen"));
                Run(s, "check #5\ncheck #13");
                // Assert.Equal compares the sequences in order, so the stored list must keep this
                // order, not just hold these four names.
                Assert.Equal(new[] { "PROP_MS_1", "PROP_MS_2", "PROP_MS_3", "PROP_MS_4" }, o.VisibleProperties["MaterialStream"]);
            }
        }

        /// <summary>The User unit system is offered only with userunits; Update stores the edited set.</summary>
        [Fact]
        public void UserUnitsAreGatedAndEditedBehindTheGate()
        {
            using (var s = Open(NewData()))
            {
                // User is set before the settings screen opens. Without userunits the screen
                // neither offers it nor keeps it, and the selection falls back to SI.
                Main.flowsheet.FlowsheetOptions.SelectedUnitSystem = new PortableSharedClasses.SystemsOfUnits.User();
                Assert.DoesNotContain("User", Run(s, "tap @btnSettings\nscreen"));
                Assert.Equal("SI", Main.flowsheet.FlowsheetOptions.SelectedUnitSystem.Name);
            }
            using (var s = Open(NewData(), new[] { "userunits" }))
            {
                Run(s, "tap @btnSettings\nselect @unitsystemspinner User\ntap @btnEdit");
                Assert.Contains("USER UNIT SYSTEM", Run(s, "screen"));
                // The prefs check shows that the edited unit set is also saved to the preferences
                // as JSON, not just held in memory.
                Run(s, "select Temperature C\nbutton positive");
                Assert.Equal("C", Main.flowsheet.FlowsheetOptions.SelectedUnitSystem.temperature);
                Assert.Contains("\"temperature\":\"C\"", Run(s, "prefs"));
            }
        }

        [Fact]
        public void PropertyPackagesAreAddedRenamedDeletedAndLockedOnesRefused()
        {
            using (var s = Open(NewData()))
            {
                Run(s, "tap @btnPPMgmt\nselect @propertypackagesspinner1 Raoult's Law\nselect @propertypackagesspinner1 Ideal Gas");
                Assert.Contains("in-app purchase", Run(s, "select @propertypackagesspinner1 Peng-Robinson (PR)"));
                Assert.Contains("in-app purchase", Run(s, "select @propertypackagesspinner1 NRTL"));
                // Two ungated packages were added. After the first is renamed, tapping #10 and
                // confirming removes one, so exactly the renamed Raoult's Law package remains.
                Run(s, "screen\ntype #5 Raoult A\ntap #10\nbutton positive");
                var pps = Main.flowsheet.PropertyPackages.Values.ToList();
                Assert.Single(pps);
                Assert.Equal(("Raoult's Law", "Raoult A"), (pps[0].Name, pps[0].Tag));

                // The flash algorithm is chosen by its position, and that same integer is what is
                // stored.
                Run(s, "select @flashalgospinner1 1");
                Assert.Equal(1, Main.flowsheet.FlowsheetOptions.FlashAlgorithm);
                // The three-phase note shows (it is listed with [gone] while hidden).
                string note = Run(s, "screen").Split('\n').Single(l => l.Contains("@diagramsloadmsg2")).TrimEnd();
                // EndsWith is used because the dumped row starts with its number and widget type
                // before the quoted text.
                Assert.EndsWith("\"Three-phase (VLLE) flash calculations take longer; use them only when a second liquid phase is expected.\"", note);
                // A solid algorithm is locked: the spinner goes back to VLE.
                Assert.Contains("in-app purchase", Run(s, "select @flashalgospinner1 3"));
                // A refused choice resets the stored value too, not only the spinner.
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
            using (var s = Open(NewData(), new[] { "pppack_eos" }))
            {
                // Two compounds give the single Methanol/Water pair, so the dialog has one
                // interaction row (#3 label, #4 field).
                Run(s, @"tap @BtnCompounds
                    tap Water
                    tap Methanol
                    back
                    tap @btnPPMgmt
                    select @propertypackagesspinner1 Peng-Robinson (PR)
                    screen
                    tap #6");
                var screen = Run(s, "screen");
                Assert.Contains("#3 TextView \"Methanol/Water\"", screen);
                Assert.Contains("#6 TextView \"Flash: Maximum Iterations\"", screen);
                // Single fails if more than one package exists; the new folder starts with none,
                // and only Peng-Robinson was added.
                var pp = (PortableDTL.DTL.SimulationObjects.PropertyPackages.PengRobinsonPropertyPackage)Main.flowsheet.PropertyPackages.Values.Single();
                Run(s, "type #4 0.05");
                Assert.Equal(0.05, pp.m_pr.InteractionParameters["Methanol"]["Water"].kij);
                // The package's first parameter key is taken as the one edited through #7, which
                // follows the first general-parameter label at #6.
                var key = pp.Parameters.Keys.First();
                Run(s, "type #7 150");
                Assert.Equal(150.0, Convert.ToDouble(pp.Parameters[key]));
                // "12x" does not parse, so the stored value stays at 150.
                Run(s, "type #7 12x");
                Assert.Equal(150.0, Convert.ToDouble(pp.Parameters[key]));
                // ElementAt(1) is the dialog's second EditText, the parameter field, because the
                // kij field comes first.
                var box = Phone.Dialogs.Last().View.Descendants().OfType<Android.Widget.EditText>().ElementAt(1);
                Assert.Equal(Android.Graphics.Color.Red, box.TextColor);
                Run(s, "check #14");
                Assert.Equal(new[] { "Water" }, pp.ForcedSolids);
            }
        }

        /// <summary>Every global switch is written to the preferences and read back at the next start.</summary>
        [Fact]
        public void GlobalSettingsAreReadBackAtTheNextStart()
        {
            string data = NewData();
            try
            {
                ChangeAndRestart(data);
                // The compound file is cut off mid-element, so loading it must fail.
                System.IO.File.WriteAllText(System.IO.Path.Combine(data, "comps.xml"), "<compounds><compound");
                using (var s = Open(data))
                {
                    Assert.Contains("dialog: Error", Run(s, "tap @BtnProperties\ntap \"Load XML Compound Database\"\npick " + System.IO.Path.Combine(data, "comps.xml") + "\nscreen"));
                    // After the error is dismissed, the global settings view is still on top
                    // instead of the app closing it.
                    Assert.Contains("#1 PortableGlobalSettingsView", Run(s, "button positive\nscreen"));
                }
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
                // Checking #12 opens a dialog, which button positive closes before the next
                // switches are changed.
                Run(s, @"tap @BtnProperties
                    screen
                    check #5
                    type #8 me@example.org
                    check #12
                    button positive
                    check #17
                    check #20
                    select #24 12
                    select #27 18
                    check #31
                    check #42
                    tap DEFINE CHART SCALING
                    screen
                    select #1 150");
            }
            // The statics are reset between the two sessions, so the values asserted next can only
            // come from preferences read at start-up.
            SharedOptions.ChartScale = 100;
            SharedOptions.ChartZoomable = true;
            using (var s = Open(data))
            {
                Assert.Equal((150, false), (SharedOptions.ChartScale, SharedOptions.ChartZoomable));
                Run(s, "tap @BtnProperties");
                var screen = Run(s, "screen");
                // Rows #5, #17, #31 and #42 were checked yet read back [ ], while #12 and #20 read
                // [x]: check toggles a box, and those four started out ticked.
                foreach (var row in new[] { "#5 CheckBox [ ]", "#8 EditText \"me@example.org\"", "#12 CheckBox [x]", "#17 CheckBox [ ]", "#20 CheckBox [x]",
                    "#24 Spinner = \"12\"", "#27 Spinner = \"18\"", "#31 CheckBox [ ]", "#42 CheckBox [ ]" })
                {
                    Assert.Contains(row, screen);
                }
                Run(s, "tap DEFINE CHART SCALING");
                // The chart scale of 150 picked in the first session is shown again in the scaling
                // dialog.
                Assert.Contains("NumberPicker = 150", Run(s, "screen"));
            }
        }
    }
}
