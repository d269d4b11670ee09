/*
 * Checks compound handling through the Device's commands, using the flowsheet held in
 * `Main.flowsheet`: selection and search, JSON import, the purchase-gated compound creator, and an
 * XML user database. Each session opens on its own data folder from `NewData()`. Tests that span
 * restarts open the same folder several times to see what persists between sessions. Duplicate
 * names must never replace the shipped data: an import file's `Water` leaves the shipped `Water`
 * unchanged.
 */
using System;
using System.IO;
using System.Linq;
using PortableDTL.DTL.SimulationObjects.Streams;
using Plugin.InAppBilling;
using Xunit;
using static LanleFen.Tests.SettingsTests;
using static LanleFen.Tests.TestKit;

namespace LanleFen.Tests
{
    /// <summary>
    /// Compound selection (J27), JSON import (J28), the compound creator (J29) and the user
    /// compound database (J30), driven through the Device's commands.
    /// </summary>
    public class CompoundsTests : IDisposable
    {
        /// <summary>
        /// Owned purchases are cleared after each test, so the `compoundcreator` purchase granted
        /// in the gate test does not leak into other tests.
        /// </summary>
        public void Dispose() => CrossInAppBilling.ClearOwnedForTest();

        [Fact]
        public void CompoundsAreSelectedAndEveryStreamFollows()
        {
            using (var s = Open(NewData()))
            {
                // Both streams are placed before any compound is chosen, so the test can check
                // that existing streams pick up later selections.
                Run(s, "tap @btnAddRemoveUO\ndrag @BtnMaterialStream 100 100\ndrag @BtnMaterialStream 300 100\ntap @BtnCompounds");
                // 25 is the shipped compound count on a fresh data folder; the import tests count
                // up from it.
                Assert.Contains("\"Available Compounds: 25\"", Run(s, "screen"));
                Run(s, "tap Methane\ntap Ethane\ntap Propane\ntype @edittext_searchbar ethan");
                var found = Run(s, "screen");
                // Shortest name first; the search matches inside names too.
                Assert.True(found.IndexOf("[x] \"Ethane\"") < found.IndexOf("[x] \"Methane\"") && found.IndexOf("[x] \"Methane\"") < found.IndexOf("\"Ethanol\""));
                // Propane is selected but hidden, because the search text `ethan` filters it out.
                Assert.DoesNotContain("Propane", found);
                // Tapping Ethane again removes it from the selection.
                Run(s, "tap Ethane");
                Assert.Contains("[ ] \"Ethane\"", Run(s, "screen"));

                var fs = Main.flowsheet;
                // The selection keys are compared in order, so Methane must come before Propane.
                Assert.Equal(new[] { "Methane", "Propane" }, fs.SelectedCompounds.Keys);
                var streams = fs.SimulationObjects.Values.OfType<MaterialStream>().ToList();
                Assert.Equal(2, streams.Count);
                // The phase compound keys are sorted before comparison, so only their set must
                // match, in every phase of both streams.
                Assert.All(streams.SelectMany(ms => ms.Phases.Values), p => Assert.Equal(new[] { "Methane", "Propane" }, p.Compounds.Keys.OrderBy(k => k)));
            }
        }

        [Fact]
        public void JsonCompoundIsImportedAndAnExistingNameSkipped()
        {
            string data = NewData();
            Directory.CreateDirectory(data);
            string c5 = Path.Combine(data, "c5.json"), water = Path.Combine(data, "water.json");
            File.WriteAllText(c5, "{\"Name\":\"Cyclopentane\",\"Formula\":\"C5H10\",\"Molar_Weight\":70.13,\"Critical_Temperature\":511.7,\"Critical_Pressure\":4508000,\"Acentric_Factor\":0.196,\"Normal_Boiling_Point\":322.4}");
            File.WriteAllText(water, "{\"Name\":\"Water\",\"Formula\":\"H2O\",\"Molar_Weight\":99.0}");
            using (var s = Open(data))
            {
                Run(s, "tap @BtnCompounds\ntap @btn_loadcompfromjson\npick " + c5);
                Assert.Contains("Successfully added Cyclopentane", Run(s, "screen"));
                // The positive button dismisses the success dialog. The search uses a fragment of
                // the formula, which shows that search also matches formulas.
                Run(s, "button positive\ntap @BtnCompounds\ntype @edittext_searchbar C5H");
                var screen = Run(s, "screen");
                // 26 is the 25 shipped compounds plus Cyclopentane.
                Assert.Contains("\"Available Compounds: 26\"", screen);
                Assert.Contains("\"Cyclopentane\"", screen);

                Run(s, "tap @btn_loadcompfromjson\npick " + water);
                // A name that already exists is skipped without opening any dialog.
                Assert.DoesNotContain("dialog:", Run(s, "screen"));
                Assert.Equal(26, Main.flowsheet.AvailableCompounds.Count);
                // Water keeps its shipped 18.015 rather than the 99.0 from the file.
                Assert.Equal(18.015, Main.flowsheet.AvailableCompounds["Water"].Molar_Weight);
            }
        }

        [Fact]
        public void CompoundCreatorIsGatedAndCreatesBehindTheGate()
        {
            using (var s = Open(NewData()))
            {
                Run(s, "tap @BtnCompounds");
                // Without the purchase, the button only shows a toast and does not open the
                // creator.
                Assert.Contains("toast: This item is available only through an in-app purchase", Run(s, "tap @btn_createnewcompound"));
            }
            // The second session owns `compoundcreator`, so the same button opens the creator.
            using (var s = Open(NewData(), new[] { "compoundcreator" }))
            {
                Run(s, "tap @BtnCompounds\ntap @btn_createnewcompound");
                Assert.Contains("CREATE COMPOUND", Run(s, "screen"));
                Run(s, @"type Name Cyclopentane
                    type ""Molar Mass (kg/kmol)"" 70.13
                    type ""Normal Boiling Point (K)"" 322.4
                    type ""Critical Temperature (K)"" 511.7
                    type ""Critical Pressure (Pa)"" 4508000
                    type ""Acentric Factor"" 0.196");
                Assert.Contains("toast: Compound Cyclopentane added", Run(s, "tap Create and Add Compound"));
                var c = Main.flowsheet.AvailableCompounds["Cyclopentane"];
                // The three properties are compared as one tuple, so a failure shows all of them
                // at once.
                Assert.Equal((70.13, 511.7, 4508000.0), (c.Molar_Weight, c.Critical_Temperature, c.Critical_Pressure));
                // The created compound is also written to preferences under `usercomps`.
                Assert.Contains("usercomps = {\"Cyclopentane\"", Run(s, "prefs"));
            }
        }

        /// <summary>A user XML database is merged into the device's compounds; a clear empties them from the next start.</summary>
        [Fact]
        public void UserCompoundDatabaseIsLoadedAndClearedForTheNextStart()
        {
            string data = NewData();
            Directory.CreateDirectory(data);
            string xml = Path.Combine(data, "comps.xml");
            // The XML file holds one new compound and one whose name is already shipped (`Water`),
            // with a different critical pressure.
            File.WriteAllText(xml, "<compounds><compound name=\"Cyclohexane\" formula=\"C6H12\" mw=\"84.16\" tc=\"553.6\" pc=\"4073000\" w=\"0.211\" tb=\"353.9\" />" +
                "<compound name=\"Water\" formula=\"H2O\" mw=\"18.015\" tc=\"647.1\" pc=\"22064000\" w=\"0.345\" tb=\"373.15\" /></compounds>");
            using (var s = Open(data))
            {
                Run(s, "tap @BtnProperties\ntap Load XML Compound Database\npick " + xml);
                // The message counts 2, one for each entry in the file.
                Assert.Contains("Successfully added 2 new compound(s)", Run(s, "screen"));
                Run(s, "button positive\nback");
                Assert.Equal(553.6, Main.flowsheet.AvailableCompounds["Cyclohexane"].Critical_Temperature);
                // A name the flowsheet already has keeps its shipped data.
                Assert.Equal(22055000.0, Main.flowsheet.AvailableCompounds["Water"].Critical_Pressure);
            }
            // A second start on the same folder must load the user database again without
            // re-importing it.
            using (var s = Open(data))
            {
                Run(s, "tap @BtnCompounds\ntype @edittext_searchbar cyclo");
                Assert.Contains("\"Cyclohexane\"", Run(s, "screen"));
                // Clearing does not empty the list in the running session; the effect is checked
                // at the next start.
                Run(s, "back\ntap @BtnProperties\ntap Clear User Compounds");
                Assert.Contains("Cleared User Compound Data", Run(s, "screen"));
            }
            using (var s = Open(data))
            {
                // After the clear, a fresh start is back to the 25 shipped compounds.
                Assert.Equal(25, Main.flowsheet.AvailableCompounds.Count);
                Assert.False(Main.flowsheet.AvailableCompounds.ContainsKey("Cyclohexane"));
            }
        }
    }
}
