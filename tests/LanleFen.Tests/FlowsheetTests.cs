using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Device;
using Plugin.InAppBilling;
using Xunit;
using static LanleFen.Tests.TestKit;

namespace LanleFen.Tests
{
    /// <summary>
    /// Issue 4: drawing, connecting, specifying and solving a flowsheet, and handling its objects,
    /// through the Device's commands. The canvas is 540 x 576 drawing units (zoom 2); a long press
    /// adds at its centre (270, 288) and a drag at the drop point.
    /// </summary>
    public class FlowsheetTests
    {
        const string Setup = "tap Compounds\ntap Benzene\ntap Toluene\nback\n" +
            "tap Models\nselect @propertypackagesspinner1 Raoult's Law\nback\ntap Add Objects\n";

        static string Run(Session s, string script) => TestKit.Run(s, script, true);

        static string Results(Session s, string xy) => Run(s, "canvas " + xy + "\ntap @btnResults\nscreen\nback");

        /// <summary>
        /// J17, J20, J35, J36, J41, J43: two feeds (one by long press, moved away, one by drag),
        /// mixer (long press), heater and vessel (drag), connected and specified (a temperature typed
        /// as an expression is evaluated, a non-numeric and an empty one are refused); the solve shows its HUD, the mixer outlet is the sum
        /// of the feeds, vapour + liquid is the vessel feed and the heater duty is the enthalpy change.
        /// </summary>
        [Fact]
        public void MixerHeaterVesselSolvesWithBalances()
        {
            App(new[] { "unitopspack1" }, s =>
            {
                Run(s, Setup + "long @BtnMaterialStream; canvas 275 292 35 52; canvas 520 420; long @BtnMixer"
                    + "; canvas 290 308 140 128; canvas 520 420; drag @BtnMaterialStream 30 200"
                    + "; drag @BtnMaterialStream 180 120; drag @BtnHeaterCooler 220 110; drag @BtnMaterialStream 280 120"
                    + "; drag @BtnOrificePlate 330 100; drag @BtnMaterialStream 420 80; drag @BtnMaterialStream 420 200"
                    + "; canvas 140 128; tap @btnConnections; select \"Inlet 1\" MSTR-001; select \"Inlet 2\" MSTR-002"
                    + "; select Outlet MSTR-003; back; canvas 235 125; tap @btnConnections; select Inlet MSTR-003"
                    + "; select Outlet MSTR-004; back; canvas 345 125; tap @btnConnections; select \"Inlet 1\" MSTR-004"
                    + "; select \"Vapor Outlet\" MSTR-005; select \"Liquid Outlet\" MSTR-006; back; canvas 40 55"
                    + "; tap @btnProperties; type \"Temperature (K)\" 300; type \"Mass Flow (kg/s)\" 1; type Benzene 0.7"
                    + "; type Toluene 0.3; tap @btnSaveClose; back; canvas 40 205; tap @btnProperties"
                    + "; type \"Temperature (K)\" 300+2*5; type \"Temperature (K)\" abc; type \"Temperature (K)\""
                    + "; type \"Mass Flow (kg/s)\" 2; type Benzene 0.2; type Toluene 0.8; tap @btnSaveClose; back"
                    + "; canvas 235 125; tap @btnProperties; type \"Outlet Temperature (K)\" 370; back");
                Assert.Equal(310, Num(Run(s, "canvas 40 205\ntap @btnProperties\nscreen\nback"), "Temperature (K)"));

                string solve = Run(s, "tap @BtnSolve");
                Assert.Contains("hud: Solving flowsheet model", solve);
                Assert.Contains("Current object: MIX-001", solve);
                Assert.Contains("hud: Flowsheet model solved successfully.", solve);

                string f1 = Results(s, "40 55"), f2 = Results(s, "40 205"), mix = Results(s, "185 125");
                string hot = Results(s, "285 125"), vap = Results(s, "425 85"), liq = Results(s, "425 205");
                string heater = Results(s, "235 125");
                Assert.Equal(3.0, Num(mix, "Mass Flow"), 6);
                Assert.Equal(Num(f1, "Molar Flow") + Num(f2, "Molar Flow"), Num(mix, "Molar Flow"), 3);
                Assert.Equal(Num(f1, "Energy Flow (Mixture)") + Num(f2, "Energy Flow (Mixture)"), Num(mix, "Energy Flow (Mixture)"), 0);
                Assert.Equal(370, Num(hot, "Temperature"), 3);
                Assert.Equal(Num(hot, "Energy Flow (Mixture)") - Num(mix, "Energy Flow (Mixture)"), Num(heater, "Heat Added"), 0);
                Assert.True(Num(vap, "Mass Flow") > 0 && Num(liq, "Mass Flow") > 0);
                Assert.Equal(3.0, Num(vap, "Mass Flow") + Num(liq, "Mass Flow"), 6);
                Assert.Equal(Num(hot, "Molar Flow"), Num(vap, "Molar Flow") + Num(liq, "Molar Flow"), 3);

                // in another unit system the flow bases show and keep the feed's flow in its units
                Run(s, "tap @btnSettings; select @unitsystemspinner ENG; back");
                foreach (var (basis, box) in new[] { ("Mass Flows", "Mass Flow (lb/h)"), ("Molar Flows", "Molar Flow (lbmol/h)") })
                {
                    double flow = Num(Run(s, "tap @BtnSolve; canvas 40 55; tap @btnProperties; screen"), box);
                    Assert.Equal(flow, Num(Run(s, "select @spinner3 " + basis + "; tap @btnSaveClose; back; canvas 40 55; tap @btnProperties; screen; back"), box), 3);
                }
            });
        }

        /// <summary>
        /// J17, J36: behind the gate every palette button adds its object by drag, and each opens
        /// its editor from the bottom panel (the reactors but the Gibbs one stop at "no reaction
        /// set"); an editor row writes its value (the energy stream's heat flow).
        /// </summary>
        [Fact]
        public void EveryPaletteObjectAddsAndOpensItsEditor()
        {
            App(new[] { "unlock_all_features" }, s =>
            {
                Run(s, Setup);
                string[] buttons = { "BtnMaterialStream", "BtnEnergyStream", "BtnMixer", "BtnSplitter", "BtnHeaterCooler", "BtnPressureChanger",
                    "BtnCPesExp", "BtnValve", "BtnHeatExchanger", "BtnPipe", "BtnOrificePlate", "BtnSolidsSeparator", "BtnCompoundSeparator",
                    "BtnShortcutColumn", "BtnFlowsheet", "BtnCustomUO", "BtnConversionReactor", "BtnEquilibriumReactor", "BtnGibbsReactor",
                    "BtnCSTR", "BtnPlugFlowReactor", "BtnAdjust", "BtnSolidsFilter", "BtnCustomCompoundProperties", "BtnAnimalFat" };
                for (int i = 0; i < buttons.Length; i++)
                {
                    string xy = (10 + 105 * (i % 5)) + " " + (10 + 110 * (i / 5)), at = (15 + 105 * (i % 5)) + " " + (15 + 110 * (i / 5));
                    Run(s, "drag @" + buttons[i] + " " + xy + "\ncanvas " + at);
                    string panel = Run(s, "screen");
                    if (i >= 23)
                    {
                        Assert.Contains("@TextEditorTypeText \"" + (i == 23 ? "Text" : "Property Table") + "\"", panel);
                        continue;
                    }
                    string editor = Run(s, "tap @btnProperties\nscreen");
                    Assert.True(editor.Contains("Object: ") || editor.Contains("Material Stream: ") || editor.Contains("AdjustEditorView"), buttons[i] + ": " + editor);
                    if (i >= 16 && i <= 20 && buttons[i] != "BtnGibbsReactor")
                    {
                        Assert.Contains("toast: Error: Please add at least one Reaction Set to continue using the Reactor.", editor);
                    }
                    if (i == 1) Run(s, "type \"Heat Flow (W)\" 2500");
                    if (buttons[i] == "BtnGibbsReactor") Run(s, "type \"Maximum Iterations\" 50.5");
                    if (editor.Contains("dialog:")) Run(s, "back");
                }
                Assert.Equal(2500, Num(Run(s, "canvas 120 15\ntap @btnProperties\nscreen\nback"), "Heat Flow (W)"));
            });
        }

        /// <summary>
        /// J36, J43 for the pressure changers and the splitter: liquid feed -> pump (+4 bar) ->
        /// valve (-2 bar) -> splitter (0.3), and a vapour feed -> compressor (+1 bar): pressures
        /// follow the specs, the pump and compressor power is the enthalpy change, the valve
        /// keeps the enthalpy and the splitter's outlets add up to its feed.
        /// </summary>
        [Fact]
        public void PumpValveSplitterCompressorSolve()
        {
            App(new[] { "unitopspack1" }, s =>
            {
                Run(s, Setup + "drag @BtnMaterialStream 20 40; drag @BtnPressureChanger 70 30; drag @BtnMaterialStream 130 40"
                    + "; drag @BtnValve 180 30; drag @BtnMaterialStream 240 40; drag @BtnSplitter 290 30"
                    + "; drag @BtnMaterialStream 380 20; drag @BtnMaterialStream 380 80; drag @BtnMaterialStream 20 240"
                    + "; drag @BtnCPesExp 70 230; drag @BtnMaterialStream 130 240; canvas 80 40; tap @btnConnections"
                    + "; select Inlet MSTR-001; select Outlet MSTR-002; back; tap @btnProperties"
                    + "; type \"Pressure Increase (Pa)\" 400000; back; canvas 190 40; tap @btnConnections"
                    + "; select Inlet MSTR-002; select Outlet MSTR-003; back; tap @btnProperties"
                    + "; type \"Pressure Drop (Pa)\" 200000; back; canvas 300 40; tap @btnConnections; select Inlet MSTR-003"
                    + "; select \"Outlet 1\" MSTR-004; select \"Outlet 2\" MSTR-005; back; tap @btnProperties"
                    + "; type \"Split Ratio Stream 1\" 0.3; type \"Split Ratio Stream 2\" 0.7; back; canvas 80 240"
                    + "; tap @btnConnections; select Inlet MSTR-006; select Outlet MSTR-007; back; tap @btnProperties"
                    + "; type \"Pressure Change (+)/(-) (Pa)\" 100000; back; canvas 25 45; tap @btnProperties"
                    + "; type \"Mass Flow (kg/s)\" 2; type Benzene 0.5; type Toluene 0.5; tap @btnSaveClose; back"
                    + "; canvas 25 245; tap @btnProperties; type \"Temperature (K)\" 420; type \"Mass Flow (kg/s)\" 0.5"
                    + "; type Benzene 1; type Toluene 0; tap @btnSaveClose; back");
                Assert.Contains("hud: Flowsheet model solved successfully.", Run(s, "tap @BtnSolve"));
                string feed = Results(s, "25 45"), pumped = Results(s, "135 45"), valved = Results(s, "245 45");
                Assert.Equal(501325, Num(pumped, "Pressure"), 1);
                Assert.Equal(Num(pumped, "Energy Flow (Mixture)") - Num(feed, "Energy Flow (Mixture)"), Num(Results(s, "80 40"), "Power"), 0);
                Assert.Equal(301325, Num(valved, "Pressure"), 1);
                Assert.Equal(Num(pumped, "Energy Flow (Mixture)"), Num(valved, "Energy Flow (Mixture)"), 0);
                Assert.Equal(0.6, Num(Results(s, "385 25"), "Mass Flow"), 6);
                Assert.Equal(1.4, Num(Results(s, "385 85"), "Mass Flow"), 6);
                string gas = Results(s, "25 245"), compressed = Results(s, "135 245");
                Assert.Equal(201325, Num(compressed, "Pressure"), 1);
                Assert.True(Num(compressed, "Temperature") > 430);
                Assert.Equal(Num(compressed, "Energy Flow (Mixture)") - Num(gas, "Energy Flow (Mixture)"), Num(Results(s, "80 240"), "Power Required"), 0);
            });
        }

        /// <summary>
        /// J36, J43 for the shortcut column and the recycle: the column splits benzene/toluene to
        /// the key specs with distillate + bottoms = feed; a mixer-splitter loop closed through a
        /// recycle converges to product = feed.
        /// </summary>
        [Fact]
        public void ShortcutColumnAndRecycleSolve()
        {
            App(new[] { "unitopspack2" }, s =>
            {
                Run(s, Setup + "drag @BtnMaterialStream 20 240; drag @BtnShortcutColumn 70 200; drag @BtnMaterialStream 200 180"
                    + "; drag @BtnMaterialStream 200 320; drag @BtnEnergyStream 20 330; drag @BtnEnergyStream 200 250"
                    + "; drag @BtnMaterialStream 20 20; drag @BtnMixer 60 10; drag @BtnMaterialStream 120 20"
                    + "; drag @BtnSplitter 160 10; drag @BtnMaterialStream 230 10; drag @BtnMaterialStream 230 60"
                    + "; drag @BtnSolidsFilter 160 100; drag @BtnMaterialStream 100 100; canvas 85 210; tap @btnConnections"
                    + "; select Feed MSTR-001; select \"Reboiler Duty (energy)\" ESTR-001; select Distillate MSTR-002"
                    + "; select Bottoms MSTR-003; select \"Condenser Duty (energy)\" ESTR-002; back; tap @btnProperties"
                    + "; select \"Light Key Compound\" Benzene; select \"Heavy Key Compound\" Toluene"
                    + "; type \"Reflux Ratio\" 3; back; canvas 25 245; tap @btnProperties; type \"Temperature (K)\" 360"
                    + "; type Benzene 0.4; type Toluene 0.6; tap @btnSaveClose; back; canvas 70 20; tap @btnConnections"
                    + "; select \"Inlet 1\" MSTR-004; select \"Inlet 2\" MSTR-008; select Outlet MSTR-005; back"
                    + "; canvas 170 20; tap @btnConnections; select Inlet MSTR-005; select \"Outlet 1\" MSTR-006"
                    + "; select \"Outlet 2\" MSTR-007; back; tap @btnProperties; type \"Split Ratio Stream 1\" 0.6"
                    + "; type \"Split Ratio Stream 2\" 0.4; back; canvas 170 110; tap @btnConnections; select Inlet MSTR-007"
                    + "; select Outlet MSTR-008; back; canvas 25 25; tap @btnProperties; type Benzene 0.5; type Toluene 0.5"
                    + "; tap @btnSaveClose; back");
                Assert.Contains("hud: Flowsheet model solved successfully.", Run(s, "tap @BtnSolve"));
                string d = Results(s, "205 185"), b = Results(s, "205 325");
                Assert.Equal(1.0, Num(d, "Mass Flow") + Num(b, "Mass Flow"), 4);
                Assert.Equal(0.99, Num(d, "Mole Fraction (Mixture) / Benzene"), 3);
                Assert.Equal(0.01, Num(b, "Mole Fraction (Mixture) / Benzene"), 3);
                Assert.Equal(1.0, Num(Results(s, "235 15"), "Mass Flow"), 4);
                Assert.Equal(0.0, Num(Results(s, "170 110"), "Mass Flow Error"), 4);
            });
        }

        /// <summary>
        /// J18, J19, J21, J22, J23: select, move, rename from the bottom panel, clone, edit the
        /// appearance, and delete after the confirmation.
        /// </summary>
        [Fact]
        public void SelectMoveRenameCloneAppearanceDelete()
        {
            App(new string[0], s =>
            {
                Run(s, Setup + "drag @BtnOrificePlate 100 100\ncanvas 110 110 210 160");
                Assert.Contains("@TextEditorTagText \"SEP-001\"", Run(s, "canvas 500 400\ncanvas 205 155\nscreen"));
                Assert.DoesNotContain("@TextEditorTagText", Run(s, "canvas 500 400\ncanvas 105 105\nscreen"));
                Run(s, "canvas 205 155\ntype @TextEditorTagText FLASH-1\ntap @btnClone\ncanvas 500 400\ncanvas 205 155");
                Assert.Contains("\"CONNECTIONS: FLASH-1\"", Run(s, "tap @btnConnections\nscreen\nback"));
                string appearance = Run(s, "tap @btnEditAppearance\ntype Width 80\ncheck \"Enable Fill\"\nselect \"Border/Fill Color\" Green\nscreen\nback");
                Assert.Contains("EDIT APPEARANCE: FLASH-1", appearance);
                Assert.Equal(80, Num(Run(s, "tap @btnEditAppearance\nscreen\nback"), "Width"));
                Run(s, "canvas 500 400\ncanvas 250 230");
                string clone = Run(s, "screen");
                Assert.DoesNotContain("\"FLASH-1\"", clone);
                Assert.Contains("@TextEditorTagText \"SEP-", clone);
                Assert.Contains("dialog: Remove SEP-", Run(s, "tap @btnRemove\nscreen"));
                Assert.Contains("toast: Object removed successfully.", Run(s, "button positive"));
                Assert.Contains("@TextEditorTagText \"FLASH-1\"", Run(s, "canvas 275 175\nscreen"));
            });
        }

        /// <summary>
        /// J24: a text and a property table are added, edited (an empty text is ignored; the table
        /// shows the checked properties under its header) and copied to the clipboard.
        /// </summary>
        [Fact]
        public void TextAndTableEditAndCopy()
        {
            App(new string[0], s =>
            {
                Run(s, Setup + "drag @BtnMaterialStream 100 200\ndrag @BtnCustomCompoundProperties 40 20\ndrag @BtnAnimalFat 300 20");
                Run(s, "canvas 50 28\ntap @btnEditText\ntype @textBox1 Feed data\ntype @textBox1 \nback");
                Assert.Contains("clipboard: Feed data", Run(s, "tap @btnCopyText\nback"));
                Run(s, "canvas 310 25\ntap @btnEditText\nselect @comboBox2 MSTR-001\ncheck Temperature\ntype @textBox1 Feed\nback");
                Assert.Contains("clipboard: Feed\\nMSTR-001\tTemperature\t298.1500\tK", Run(s, "tap @btnCopyText\nback"));
                Assert.Contains("toast: Object removed", Run(s, "canvas 50 28\ntap @btnRemoveObject\nbutton positive"));
            });
        }

        /// <summary>
        /// J25: with "Use Context Menu for Object Editing" on, a long press opens the object's menu
        /// (connections, properties, results, debug, delete) or the text's (edit, delete), and the
        /// bottom panel stays hidden.
        /// </summary>
        [Fact]
        public void ContextMenuModeOpensTheEditors()
        {
            App(new string[0], s =>
            {
                Run(s, "tap @BtnProperties\ncheck \"Use Context Menu for Object Editing\"\nback");
                Run(s, Setup + "drag @BtnMaterialStream 60 100\ndrag @BtnOrificePlate 200 100\ndrag @BtnCustomCompoundProperties 40 20");
                string menu = Run(s, "canvas 210 120 long\nscreen");
                Assert.Contains("@txtCtxObjTag \"SEP-001\"", menu);
                Assert.Contains("@insidelayout [gone]", Run(s, "back\nscreen"));
                Run(s, "canvas 210 120 long\ntap @btnOptConns\nselect \"Inlet 1\" MSTR-001\nback");
                Assert.Contains("\"Object: SEP-001\"", Run(s, "canvas 210 120 long\ntap @btnOptProps\nscreen\nback"));
                Assert.Contains("Inlet 1 MSTR-001", Run(s, "canvas 210 120 long\ntap @btnOptDebug\nscreen\nbutton positive"));
                Assert.Contains("RESULTS: SEP-001", Run(s, "canvas 210 120 long\ntap @btnOptResults\nscreen\nback"));
                Assert.Contains("@btnOptConns \"Connections\" [gone]", Run(s, "canvas 68 105 long\nscreen\nback"));
                Assert.Contains("EditTextObjView", Run(s, "canvas 50 28 long\ntap @btnOptProps\nscreen\nback"));
                Assert.Contains("toast: Object removed", Run(s, "canvas 210 120 long\ntap @btnOptDelete\nbutton positive"));
            });
        }

        /// <summary>
        /// J42, J43, J44: a vessel with no inlet fails the solve with the error HUD, a touch opens
        /// the exception view with the object and the message; the debug report of a solved vessel
        /// lists its figures.
        /// </summary>
        [Fact]
        public void FailingSolveShowsTheErrorAndDebugShowsFigures()
        {
            App(new string[0], s =>
            {
                Run(s, Setup + "drag @BtnMaterialStream 60 100\ndrag @BtnOrificePlate 200 100\ndrag @BtnMaterialStream 300 80\ndrag @BtnMaterialStream 300 180");
                string failed = Run(s, "tap @BtnSolve");
                Assert.Contains("hud: Error solving object SEP-001.", failed);
                string view = Run(s, "hud\nscreen");
                Assert.Contains("ExceptionHandlerView", view);
                Assert.Contains("An error occurred while calculating SEP-001.", view);
                Assert.Contains("No inlet stream is connected.", view);
                Run(s, "button positive; canvas 210 120; tap @btnConnections; select \"Inlet 1\" MSTR-001"
                    + "; select \"Vapor Outlet\" MSTR-002; select \"Liquid Outlet\" MSTR-003; back; canvas 68 105"
                    + "; tap @btnProperties; type \"Mass Flow (kg/s)\" 2; type Benzene 0.5; type Toluene 0.5"
                    + "; tap @btnSaveClose; back");
                Assert.Contains("hud: Flowsheet model solved successfully.", Run(s, "tap @BtnSolve"));
                string debug = Run(s, "canvas 210 120\ntap @btnRun\nscreen\nbutton positive");
                Assert.Contains("dialog: Debug Information: SEP-001", debug);
                Assert.Contains("Inlet 1 MSTR-001: T = 298.15 K, P = 101325 Pa, W = 2 kg/s", debug);
            });
        }
    }
}
