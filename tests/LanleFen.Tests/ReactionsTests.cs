/*
 * Tests the reaction editors, the reaction sets and the reactors by driving a Device session with
 * text commands, then checking both the screen dumps and the MainActivity flowsheet model that the
 * editors write into. Open sets up each session (reactors pack owned, fresh temp folder, compounds
 * and property package), Reactor lays out and wires a feed-reactor-product row and specifies the
 * feed, Property edits one reactor row, Solve runs the flowsheet and Flow reads one compound's
 * molar flow from a stream's results view. The coordinates tie these together: a row built at x
 * puts the feed at x, the reactor at x + 200 and the product at x + 400. Dispose drops the owned
 * item and deletes the folder Open made.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Android.App;
using Device;
using Plugin.InAppBilling;
using PortableSharedClasses.BaseClasses;
using Xunit;

namespace LanleFen.Tests
{
    /// <summary>
    /// Reactions (J33), reaction sets (J34) and the reactors' rows (J36) with their calculation
    /// (J43). Everything here sits behind the reactors pack: each test marks it owned before the
    /// session starts and gives it back at the end.
    /// </summary>
    public class ReactionsTests : IDisposable
    {
        /// <summary>
        /// Temp folder of the current session, assigned inside Open so Dispose can delete it.
        /// </summary>
        string data;

        public void Dispose()
        {
            CrossInAppBilling.ClearOwnedForTest();
            try { Directory.Delete(data, true); } catch (IOException) { }
        }

        /// <summary>
        /// The activity on top, read by the tests to reach the flowsheet model and check what an
        /// editor actually stored.
        /// </summary>
        static MainActivity Main => (MainActivity)Phone.TopActivity;

        /// <summary>
        /// Runs the commands in order through the checked Run, so the first command whose output
        /// contains "error:" fails the test.
        /// </summary>
        static void Do(Session s, params string[] commands)
        {
            foreach (var c in commands) Run(s, c);
        }

        /// <summary>Runs a Device command that must not fail.</summary>
        static string Run(Session s, string command)
        {
            var r = s.Run(command);
            // The failure message carries both the command and its output.
            Assert.False(r.Contains("error:"), command + ": " + r);
            return r;
        }

        /// <summary>Started behind the gate, first-run dialogs answered, the compounds picked and Raoult's Law added.</summary>
        Session Open(params string[] compounds)
        {
            // Clears purchases left from earlier tests before marking the reactors pack owned, so
            // only that pack is unlocked when the session starts.
            CrossInAppBilling.ClearOwnedForTest();
            CrossInAppBilling.MarkOwnedForTest("reactorspack");
            var s = new Session(data = Path.Combine(Path.GetTempPath(), "i6-" + Guid.NewGuid().ToString("N")));
            s.Start();
            // Two positive answers close the first-run dialogs before the compounds view is
            // opened.
            Do(s, "button positive", "button positive", "tap @BtnCompounds");
            foreach (var c in compounds) Run(s, "tap \"" + c + "\"");
            // Picks the first entry of the property package spinner, by index.
            Do(s, "back", "tap @btnPPMgmt", "select @propertypackagesspinner1 0", "back");
            return s;
        }

        /// <summary>A feed stream at (x, 100) into a reactor dragged from button btn, out to a product stream; the feed is specified.</summary>
        static void Reactor(Session s, string btn, int x, string feedT, params string[] feed)
        {
            // Opens the palette only when the material stream button isn't already on screen, so a
            // second row doesn't tap the toggle again.
            if (!Run(s, "screen").Contains("@BtnMaterialStream")) Run(s, "tap @btnAddRemoveUO");
            Do(s, "drag @BtnMaterialStream " + x + " 100", "drag " + btn + " " + (x + 200) + " 100", "drag @BtnMaterialStream " + (x + 400) + " 100");
            // Takes the tags of the last three simulation objects, which this relies on being the
            // feed, reactor and product just dropped, in that order.
            var names = Main.flowsheet.SimulationObjects.Values.TakeLast(3).Select(o => o.GraphicObject.Tag).ToArray();
            // With x = 100 the reactor sits at 300, so this tap at 310, 110 lands on it; the feed
            // is tapped at 105 and the product at 505.
            Do(s, "canvas " + (x + 210) + " 110", "tap @btnConnections");
            Run(s, "select Inlet " + names[0]);
            // CSTR and plug flow reactors have a single Outlet row; the other reactors take the
            // product on their vapour outlet.
            Run(s, "select " + (btn == "@BtnCSTR" || btn == "@BtnPlugFlowReactor" ? "Outlet " : "\"Vapor Outlet\" ") + names[2]);
            Do(s, "back", "canvas " + (x + 5) + " 105", "tap @btnProperties");
            Run(s, "type \"Temperature (K)\" " + feedT);
            // With 1 mol/s in total, each fraction typed below is also that compound's flow in
            // mol/s, which the Flow assertions rely on.
            Run(s, "type \"Molar Flow (mol/s)\" 1");
            // feed holds compound, value pairs and is read two at a time.
            for (int i = 0; i < feed.Length; i += 2) Run(s, "type \"" + feed[i] + "\" " + feed[i + 1]);
            Do(s, "tap @btnSaveClose", "back");
        }

        /// <summary>Solves and returns the molar flow (mol/s) of a compound in a stream, read from its results view.</summary>
        static double Flow(Session s, int x, string compound)
        {
            // Does not solve; callers run Solve first. The stream at x is tapped and its results
            // view read.
            Run(s, "canvas " + x + " 105");
            var screen = Run(s, "tap @btnResults") + Run(s, "screen");
            Run(s, "back");
            // Matches the compound's molar flow label followed by the next TextView, capturing the
            // number before "mol/s".
            var m = Regex.Match(screen, "\"Molar Flow \\(Mixture\\) / " + compound + "\"\\s*#\\d+ TextView \"([-0-9.,]+) mol/s\"");
            Assert.True(m.Success, screen);
            // Invariant culture with NumberStyles.Any accepts commas as thousands separators, so
            // "1,234.5" reads as 1234.5.
            return double.Parse(m.Groups[1].Value, NumberStyles.Any, CultureInfo.InvariantCulture);
        }

        static void Solve(Session s)
        {
            var r = Run(s, "tap @BtnSolve");
            Assert.True(r.Contains("solved successfully"), r);
        }

        static void Property(Session s, int x, string row, string value)
        {
            Do(s, "canvas " + x + " 110", "tap @btnProperties");
            // Rows whose label starts with "Calculation" are spinners and get a select; every
            // other row is typed.
            Run(s, (row.StartsWith("Calculation") ? "select \"" : "type \"") + row + "\" " + value);
            Run(s, "back");
        }

        [Fact]
        public void ReactionsAreAddedEditedAndRemovedThroughTheirEditors()
        {
            using (var s = Open("Water", "Methane", "Ethane", "Methanol", "Oxygen", "Carbon dioxide", "Hydrogen", "Carbon monoxide", "Ethylene"))
            {
                var fs = Main.flowsheet;
                Run(s, "tap @btnReactionSetsManager");

                // conversion: a wrong stoichiometry shows NOT OK, the balanced one OK with the heat of reaction
                Do(s, "tap @btn_add_conv", "type Name Combustion", "type \"Coefficient: Methane\" -1", "select \"Base Reactant\" Methane",
                    "type \"Coefficient: Oxygen\" -2", "type \"Coefficient: Carbon dioxide\" 1");
                // Without water the stoichiometry is unbalanced and shows NOT OK; typing water's
                // coefficient of 2 below balances it.
                Assert.Contains("\"Stoichiometry: CH4 + 2O2 --> CO2 [NOT OK, balance: -36.03]\"", Run(s, "screen"));
                Do(s, "type \"Coefficient: Water\" 2", "type \"Base Reactant Conversion (%)\" 60");
                Assert.Contains("\"Stoichiometry: CH4 + 2O2 --> CO2 + 2H2O [OK, HR = -802,629.98 kJ/kmol_BC]\"", Run(s, "screen"));
                Run(s, "button positive");

                // equilibrium: water-gas shift (rows: checkbox, coefficient per compound)
                Do(s, "tap @btn_add_eq", "screen", "type @reacedit_txtname WGS", "type #19 -1", "select @reacedit_spincomp Carbon monoxide",
                    "type #5 -1", "type #15 1");
                Assert.Contains("CO + H2O --> CO2  [NOT OK, balance: -2.02]", Run(s, "screen"));
                Run(s, "type #17 1");
                Run(s, "check #4"); // ticking Water's box after its coefficient was typed keeps Water
                var eqs = Run(s, "screen"); Assert.True(eqs.Contains("\"Stoichiometry: CO + H2O --> CO2 + H2  [OK, HR = -41,160.00 kJ/kmol_BC]\""), eqs);
                Run(s, "button positive");

                // kinetic: ethylene hydrogenation (rows: checkbox, coefficient, direct order, reverse order);
                // a reverse order typed before the coefficient stays the reverse order; ticking H2's box after its
                // coefficient was typed keeps H2
                Do(s, "tap @btn_add_kin", "screen", "type @ControlKineticReactionEditor_txtName Hydrogenation", "type #37 -1",
                    "select @KineticReactionEditorLayout_BaseReactant Ethylene", "type #38 1", "type #29 -1", "type #30 1", "type #15 0.5",
                    "type #13 1", "check #28", "type @ControlKineticReactionEditor_txtDirectA 1000", "type @ControlKineticReactionEditor_txtDirectE 50000");
                var kins = Run(s, "screen"); Assert.True(kins.Contains("\"Stoichiometry: C2H4 + H2 --> C2H6  [OK, HR = -136,330.00 kJ/kmol_BC]\""), kins);
                Run(s, "button positive");

                // heterogeneous catalytic: methanol synthesis
                Do(s, "tap @btn_add_hetcat", "type Name MeOH", "type \"Coefficient: Carbon monoxide\" -1",
                    "type \"Reaction Order: Carbon monoxide\" 1", "type \"Coefficient: Hydrogen\" -2", "type \"Coefficient: Methanol\" 1",
                    "select \"Base Reactant\" Carbon monoxide", "type \"A (rate units)\" 0.01");
                Assert.Contains("\"Stoichiometry: CO + 2H2 --> CH4O [OK, HR = -90,409.99 kJ/kmol_BC]\"", Run(s, "screen"));
                Run(s, "button positive");

                var list = Run(s, "screen");
                foreach (var row in new[] { "[C] Combustion", "[E] WGS", "[K] Hydrogenation", "[H] MeOH" })
                    Assert.Contains("[x] \"" + row + "\"", list);
                var kin = fs.Reactions.Values.Cast<Reaction>().Single(r => r.Name == "Hydrogenation");
                // Ethane's direct order stays 0 and its reverse order keeps the 0.5 typed earlier.
                Assert.Equal((0.0, 0.5), (kin.Components["Ethane"].DirectOrder, kin.Components["Ethane"].ReverseOrder));
                var cat = fs.Reactions.Values.Cast<Reaction>().Single(r => r.Name == "MeOH");
                Assert.Equal((-2.0, 1.0, 0.01), (cat.Components["Hydrogen"].StoichCoeff, cat.Components["Carbon monoxide"].DirectOrder, cat.A_Forward));

                // edit: Update replaces the reaction under the same ID
                var id = fs.Reactions.Values.Single(r => r.Name == "Combustion").ID;
                // Reopens Combustion's editor; the assertion below checks that its ID is unchanged
                // and that the conversion is stored as the text "80".
                Do(s, "tap #9", "type \"Base Reactant Conversion (%)\" 80", "type Name Combustion80", "button positive");
                Assert.Equal(("Combustion80", "80"), (fs.Reactions[id].Name, ((Reaction)fs.Reactions[id]).Expression));

                // remove (after the confirmation) from the reactions and the default set
                Assert.Contains("\"[C] Combustion80\"", Run(s, "screen"));
                Assert.Contains("dialog: Remove MeOH?", Run(s, "tap #22") + Run(s, "screen"));
                Run(s, "button positive");
                Assert.DoesNotContain("MeOH", Run(s, "screen"));
                // The removed reaction must be gone from both the reaction list and the default
                // set, leaving three of the four.
                Assert.False(fs.Reactions.ContainsKey(cat.ID) || fs.ReactionSets["DefaultSet"].Reactions.ContainsKey(cat.ID));
                Assert.Equal(3, fs.Reactions.Count);
            }
        }

        [Fact]
        public void ReactionSetsAreAddedRenamedToggledRankedAndRemoved()
        {
            using (var s = Open("Methane", "Oxygen", "Carbon dioxide", "Water"))
            {
                var fs = Main.flowsheet;
                // No set exists yet; the default set used below comes only after reactions are
                // added through the manager.
                Assert.Empty(fs.ReactionSets);
                Run(s, "tap @btnReactionSetsManager");
                foreach (var n in new[] { "A", "B" })
                {
                    Run(s, "tap @btn_add_conv");
                    Run(s, "type Name " + n);
                    Run(s, "button positive");
                }
                var a = fs.Reactions.Values.Single(r => r.Name == "A").ID;
                var b = fs.Reactions.Values.Single(r => r.Name == "B").ID;

                // the list's check box toggles the reaction in the default set
                Run(s, "check \"[C] A\"");
                // A starts active in the default set; ticking its list box turns it off.
                Assert.False(fs.ReactionSets["DefaultSet"].Reactions[a].IsActive);

                // the default set's popup (the pinned blankviewlayout container) has no name or Remove
                Run(s, "screen");
                var def = Run(s, "tap #18") + Run(s, "screen");
                Assert.Contains("@blankviewlayout", def);
                Assert.Contains("\"Reaction: A\"", def);
                Assert.DoesNotContain("\"Remove\"", def);
                Assert.DoesNotContain("\"Name\"", def);
                // Sets B's rank in the default set to 2, read straight back from the model.
                Run(s, "select #13 2");
                Assert.Equal(2, fs.ReactionSets["DefaultSet"].Reactions[b].Rank);
                Run(s, "back");

                // a new set: renamed, B active with rank 3, A left out
                Run(s, "tap @btn_add_rs");
                Assert.Contains("\"NewReactionSet\"", Run(s, "screen"));
                // Opens the new set, renames it, ticks B and gives it rank 3; A stays unticked, so
                // the set never holds it.
                Do(s, "tap #20", "screen", "type Name Second", "type Description only B", "check #15", "select #17 3", "back");
                Assert.Contains("TextView \"Second\"", Run(s, "screen"));
                var set = fs.ReactionSets.Values.Single(x => x.Name == "Second");
                Assert.Equal("only B", set.Description);
                Assert.False(set.Reactions.ContainsKey(a));
                Assert.Equal((true, 3), (set.Reactions[b].IsActive, set.Reactions[b].Rank));

                // reopened it shows what was stored; Remove drops it
                var again = Run(s, "tap #20") + Run(s, "screen");
                // The reopened editor shows B still ticked and rank 3 in the spinner.
                Assert.Contains("#15 CheckBox [x]", again);
                Assert.Contains("#17 Spinner = \"3\"", again);
                Run(s, "tap Remove");
                Assert.False(fs.ReactionSets.ContainsKey(set.ID));
                Assert.DoesNotContain("Second", Run(s, "screen"));
            }
        }

        [Fact]
        public void ConversionReactorConvertsTheGivenFractionOfTheActiveReaction()
        {
            using (var s = Open("Water", "Methane", "Oxygen", "Carbon dioxide"))
            {
                Do(s, "tap @btnReactionSetsManager", "tap @btn_add_conv", "type \"Coefficient: Methane\" -1", "select \"Base Reactant\" Methane",
                    "type \"Coefficient: Oxygen\" -2", "type \"Coefficient: Carbon dioxide\" 1", "type \"Coefficient: Water\" 2",
                    "type \"Base Reactant Conversion (%)\" 60", "button positive", "back");
                // 600 K feed of CH4 0.2, O2 0.5, CO2 0.3 mol/s; at 60 % conversion 0.12 mol/s of
                // methane reacts, leaving 0.08 and raising CO2 to 0.3 + 0.12 = 0.42.
                Reactor(s, "@BtnConversionReactor", 100, "600", "Methane", "0.2", "Oxygen", "0.5", "Carbon dioxide", "0.3");
                Solve(s);
                Assert.Equal(0.08, Flow(s, 505, "Methane"), 4);
                Assert.Equal(0.42, Flow(s, 505, "Carbon dioxide"), 4);
                // the isothermal reactor takes out the heat of combustion (0.12 mol/s x -802.6 kJ/mol and a little sensible heat)
                var q = ((PortableDTL.Reactors.Reactor)Main.flowsheet.SimulationObjects.Values.ElementAt(1)).DeltaQ;
                Assert.InRange(q, -100000, -90000);

                // with the reaction unticked in the default set nothing converts
                Do(s, "tap @btnReactionSetsManager", "check \"[C] NewConvReac\"", "back");
                Solve(s);
                Assert.Equal(0.2, Flow(s, 505, "Methane"), 4);
            }
        }

        [Fact]
        public void CstrAndPfrConvertBesideAnIdleReaction()
        {
            using (var s = Open("Ethane", "Hydrogen", "Ethylene", "Water", "Ethanol"))
            {
                Do(s, "tap @btnReactionSetsManager", "tap @btn_add_kin", "screen", "type #13 -1",
                    "select @KineticReactionEditorLayout_BaseReactant Ethylene", "type #14 1", "type #9 -1", "type #10 1", "type #5 1",
                    "type @ControlKineticReactionEditor_txtDirectA 1000", "type @ControlKineticReactionEditor_txtDirectE 50000", "button positive");
                // a catalytic hydration in the same set, idle: the feed has no water or ethanol
                Do(s, "tap @btn_add_hetcat", "type \"Coefficient: Ethylene\" -1", "type \"Coefficient: Water\" -1", "type \"Reaction Order: Water\" 1",
                    "type \"Coefficient: Ethanol\" 1", "select \"Base Reactant\" Ethylene", "type \"A (rate units)\" 1", "button positive", "back");
                var feed = new[] { "Ethylene", "0.4", "Hydrogen", "0.4", "Ethane", "0.2" };
                // Same feed for both rows: the CSTR at 300 with its product at 505, the plug flow
                // reactor at 900 with its product at 1105.
                Reactor(s, "@BtnCSTR", 100, "500", feed);
                Reactor(s, "@BtnPlugFlowReactor", 700, "500", feed);
                // Both reactors get 0.1 m3, so the comparison below holds the volume fixed.
                Property(s, 310, "Reactor Volume (m3)", "0.1");
                Property(s, 910, "Reactor Volume (m3)", "0.1");
                Solve(s);
                double c = Flow(s, 505, "Ethylene"), p = Flow(s, 1105, "Ethylene");
                Assert.True(p < c && c < 0.4, "a plug flow converts more than a mixed tank of the same volume: " + p + " " + c);
                // One mole of ethane forms per mole of ethylene used, so ethane = 0.2 + (0.4 - c).
                Assert.Equal(0.2 + (0.4 - c), Flow(s, 505, "Ethane"), 4);
                // With no water in the feed the hydration reaction has nothing to convert.
                Assert.Equal(0.0, Flow(s, 505, "Ethanol"), 6);
            }
        }

        [Fact]
        public void EquilibriumReactorConvertsAtTheOutletTemperature()
        {
            using (var s = Open("Methanol", "Hydrogen", "Carbon monoxide"))
            {
                Do(s, "tap @btnReactionSetsManager", "tap @btn_add_eq", "screen", "type #9 -1", "select @reacedit_spincomp Carbon monoxide",
                    "type #7 -2", "type #5 1", "button positive", "back");
                Reactor(s, "@BtnEquilibriumReactor", 100, "500", "Carbon monoxide", "0.3333", "Hydrogen", "0.6667");
                // Raises the feed to 5 MPa before the reactor is set to a fixed 500 K outlet.
                Do(s, "canvas 105 105", "tap @btnProperties", "type \"Pressure (Pa)\" 5000000", "tap @btnSaveClose", "back");
                Property(s, 310, "Calculation Mode", "Outlet Temperature");
                Property(s, 310, "Outlet Temperature (K)", "500");
                // iteration limits typed with decimals are taken whole
                Property(s, 310, "Maximum Internal Iterations", "50.5");
                Property(s, 310, "Maximum External Iterations", "50.5");
                Do(s, "canvas 310 110", "tap @btnProperties");
                // Both iteration limits read back as 50.0000.
                Assert.Equal(2, Regex.Matches(Run(s, "screen"), "EditText \"50.0000\"").Count);
                Run(s, "back");
                Solve(s);
                double m500 = Flow(s, 505, "Methanol");
                // Each mole of CO that reacts gives one of methanol, so their sum equals the
                // 0.3333 mol/s of CO fed.
                Assert.Equal(0.3333, m500 + Flow(s, 505, "Carbon monoxide"), 4);
                Assert.True(m500 > 0.2, m500.ToString());
            }
        }

        [Fact]
        public void ReactorWithNoReactionSetShowsTheMessage()
        {
            using (var s = Open("Methane", "Oxygen"))
            {
                Do(s, "tap @btnAddRemoveUO", "drag @BtnCSTR 300 100", "canvas 310 110");
                var shown = Run(s, "tap @btnProperties") + Run(s, "screen");
                Assert.Contains("Please add at least one Reaction Set to continue using the Reactor.", shown);
                // Apart from the message, no "Reaction Set" text appears, so the editor offers no
                // set selector yet.
                Assert.DoesNotContain("Reaction Set", shown.Replace("Please add at least one Reaction Set", ""));
                Run(s, "back");

                // the reactions manager makes the default set, which the reactor then offers
                Do(s, "tap @btnReactionSetsManager", "back", "canvas 310 110", "tap @btnProperties");
                // Opening and closing the manager creates the default set, which the reactor now
                // lists as its only choice.
                Assert.Contains("Spinner = \"Default Set\" (0 of 1)", Run(s, "screen"));
            }
        }
    }
}
