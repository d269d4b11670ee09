/*
 * Builds small flowsheets through the Device's text commands (picking compounds, dragging objects
 * onto the canvas, wiring them on the connections screen, typing into numbered fields) and then
 * checks solved results against mass, energy and geometry balances. Each test runs inside the
 * `TestKit.App` harness, which receives the list of unit-operation packs the session needs: none
 * for the columns, `unitopspack2` or `unitopspack3` for the others. Every script follows the same
 * order: `Start`, compound taps, `Models`, object placement, connections, stream and unit
 * specifications, and finally `@BtnSolve`. Solved figures are read back with `Results` and parsed
 * with `Num`.
 */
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
    /// Issue 7: rigorous columns, pipe segments, the shell-and-tube exchanger and the Adjust,
    /// each drawn, specified and solved through the Device's commands.
    /// </summary>
    public class ColumnsPipeTests
    {
        /// <summary>
        /// Opens the compound list, so the compound taps that follow it select compounds for the
        /// flowsheet.
        /// </summary>
        const string Start = "tap Compounds\n";
        /// <summary>
        /// Leaves the compound list, picks the property package at index 1 of the spinner, and
        /// opens the object palette, so the `drag` commands that follow place objects. This must
        /// come after the compound taps and before any `drag`.
        /// </summary>
        const string Models = "back\ntap Models\nselect @propertypackagesspinner1 1\nback\ntap Add Objects\n";

        /// <summary>
        /// Selects the object drawn at canvas point `xy`, opens its results, dumps the screen and
        /// goes back. It returns `Run`'s text for that batch, which the callers search with `Num`;
        /// the point must fall inside the object's drawing, or no object is selected.
        /// </summary>
        static string Results(Session s, string xy)
        {
            return Run(s, "canvas " + xy + "\ntap @btnResults\nscreen\nback");
        }

        /// <summary>
        /// J37: n-pentane/n-hexane on 12 stages with a reflux ratio of 4 and the bottoms rate solves at
        /// the default iteration limit: the distillate is richer in n-pentane, the products add up to
        /// the feed, the estimates take the solution, and
        /// the stages can be removed and their pressures interpolated (from the grouped numbers the
        /// editor shows) before solving again.
        /// </summary>
        [Fact]
        public void DistillationColumnSolvesAndItsStagesAreEdited()
        {
            // An empty list of packs is enough here, because the distillation column needs no
            // unit-operation pack.
            App(new string[0], s =>
            {
                Run(s, Start + "tap N-pentane\ntap N-hexane\n" + Models + @"
                    drag @BtnFlowsheet 200 100
                    drag @BtnMaterialStream 50 150
                    drag @BtnMaterialStream 350 50
                    drag @BtnMaterialStream 350 250
                    drag @BtnEnergyStream 350 150
                    drag @BtnEnergyStream 100 300
                    canvas 210 110
                    tap @btnConnections
                    screen
                    select #6 MSTR-001
                    select #26 ESTR-002
                    select #29 MSTR-002
                    select #31 MSTR-003
                    select #33 ESTR-001
                    back
                    canvas 55 155
                    tap @btnProperties
                    screen
                    type #17 320
                    type #36 100
                    type #47 0.4
                    type #49 0.6
                    tap @btnSaveClose
                    back
                    canvas 210 110
                    tap @btnProperties
                    screen
                    select #20 Stage 6
                    type #36 4
                    select #41 Product Molar Flow Rate
                    type #45 60
                    select #47 mol/s
                    back");
                // The column is solved once at the default iteration limit before any results are
                // read; the later edits depend on this solution.
                Assert.Contains("solved successfully", Run(s, "tap @BtnSolve"));
                // The two products are read from the streams drawn at (350,50) and (350,250),
                // because the canvas points are offset 5 pixels into each drawing.
                string top = Results(s, "355 55"), bottom = Results(s, "355 255");
                double xd = Num(top, "Mole Fraction (Mixture) / N-pentane"), xb = Num(bottom, "Mole Fraction (Mixture) / N-pentane");
                // The assertion message carries both fractions, so a failing run shows how far the
                // separation missed.
                Assert.True(xd > 0.9 && xb < 0.1, xd + " / " + xb);
                // The two product flows must add up to 100, the total typed into the feed, to
                // three decimals.
                Assert.Equal(100.0, Num(top, "Molar Flow") + Num(bottom, "Molar Flow"), 3);
                // The n-pentane flows of both products must add up to 40, which is 0.4 of the 100
                // total typed into the feed.
                Assert.Equal(40.0, Num(top, "Molar Flow (Mixture) / N-pentane") + Num(bottom, "Molar Flow (Mixture) / N-pentane"), 2);

                // After `Update Estimates from Current Solution`, the estimates table should hold
                // the solved values.
                string est = Run(s, "canvas 210 110\ntap @btnProperties\ntap Update Estimates from Current Solution\nscreen");
                // The screen dump escapes newlines as a backslash followed by n, so the expected
                // row begins that way. Stage 1 must show the distillate temperature formatted with
                // N4 (four decimals, group separators) in the same invariant format as the table.
                Assert.Contains("\\n1 " + Num(top, "Temperature").ToString("N4", CultureInfo.InvariantCulture) + " 160.0000 ", est);
                Run(s, "back");

                // an iteration limit typed with a group separator and decimals is taken whole
                Run(s, "canvas 210 110\ntap @btnProperties\ntype \"Maximum Number of Iterations\" 1,000.5\nback");
                // The typed `1,000.5` comes back as `"1,000"`. The group separator is accepted,
                // the decimals are dropped, and the value is shown grouped.
                Assert.Contains("\"1,000\"", Run(s, "canvas 210 110\ntap @btnProperties\nscreen"));
                // Raising the count to 14 stages must keep the existing stage names; `"Stage 12"`
                // is checked on the next line.
                Run(s, "tap Define Number of Stages\nscreen\nselect #1 14\nback");
                Assert.Contains("\"Stage 12\"", Run(s, "tap Edit Stages\nscreen\nback"));
                // The count is cut to 5 stages, a pressure is typed into field #18, and the
                // pressures between are filled by interpolation. All of this happens in one batch,
                // so the editor is still open for the `screen` that follows.
                Run(s, "tap Define Number of Stages\nscreen\nselect #1 5\nback\ntap Edit Stages\nscreen\ntype #18 131325\ntap Interpolate Pressures");
                string stages = Run(s, "screen");
                // With 5 stages, field #17 holds the reboiler's name, which confirms the rows were
                // rebuilt for the new count.
                Assert.Contains("#17 EditText \"Reboiler\"", stages);
                // An interpolated stage pressure appears grouped with four decimals, as the editor
                // formats it.
                Assert.Contains("#12 EditText \"116,325.0000\"", stages);
                // The first two Backs close the stage editor and the properties, and the column is
                // solved again with the new stages.
                Assert.Contains("solved successfully", Run(s, "back\nback\ntap @BtnSolve"));
                // The bottoms must leave at the 131325 typed before interpolation, which shows the
                // new pressures reached the solver.
                Assert.Equal(131325.0, Num(Results(s, "355 255"), "Pressure"), 3);
            });
        }

        /// <summary>J37: an absorber with a gas feed (methane/propane) and a liquid one (n-octane) solves; the oil takes up the propane.</summary>
        [Fact]
        public void AbsorptionColumnSolvesWithGasAndLiquidFeeds()
        {
            // Like the distillation column, the absorber runs with no unit-operation pack.
            App(new string[0], s =>
            {
                Run(s, Start + "tap Methane\ntap Propane\ntap N-octane\n" + Models + @"
                    drag @BtnCustomUO 200 100
                    drag @BtnMaterialStream 50 50
                    drag @BtnMaterialStream 50 250
                    drag @BtnMaterialStream 350 50
                    drag @BtnMaterialStream 350 250
                    canvas 210 110
                    tap @btnConnections
                    screen
                    select #6 MSTR-001
                    select #8 MSTR-002
                    select #27 MSTR-003
                    select #29 MSTR-004
                    back
                    canvas 55 55
                    tap @btnProperties
                    screen
                    type #17 300
                    type #20 1000000
                    type #36 10
                    type #47 0.9
                    type #49 0.1
                    type #51 0
                    tap @btnSaveClose
                    back
                    canvas 55 255
                    tap @btnProperties
                    screen
                    type #17 300
                    type #20 1000000
                    type #36 20
                    type #47 0
                    type #49 0
                    type #51 1
                    tap @btnSaveClose
                    back
                    canvas 210 110
                    tap @btnProperties
                    type ""Maximum Number of Iterations"" 200.5
                    tap Edit Stages
                    screen
                    type #6 1000000
                    type #33 1000000
                    tap Interpolate Pressures
                    back
                    back");
                // The iteration limit of `200.5` and the interpolated pressures were set before
                // this solve, so it uses both.
                Assert.Contains("solved successfully", Run(s, "tap @BtnSolve"));
                string top = Results(s, "355 55"), bottom = Results(s, "355 255");
                // More than 0.95 of the propane flow must leave with the bottom product, taken up
                // by the oil fed at the bottom.
                Assert.True(Num(bottom, "Molar Flow (Mixture) / Propane") > 0.95);
                // The gas leaving at the top must be almost pure methane.
                Assert.True(Num(top, "Mole Fraction (Mixture) / Methane") > 0.99);
                // The 30 is the 10 and 20 typed into the two feeds, so the products must carry the
                // whole input.
                Assert.Equal(30.0, Num(top, "Molar Flow") + Num(bottom, "Molar Flow"), 2);
                // As in the distillation test, the decimals of the typed limit are dropped, and
                // `200.5` is shown as `"200"`.
                Assert.Contains("\"200\"", Run(s, "canvas 210 110\ntap @btnProperties\nscreen"));
            });
        }

        /// <summary>
        /// J38 (unitopspack3): a pipe of two segments loses less pressure when the diameters are
        /// wider; a defined U with warm surroundings heats the outlet.
        /// </summary>
        [Fact]
        public void PipeSegmentsGivePressureDropAndThermalProfileChangesOutletT()
        {
            // `unitopspack3` makes the pipe available for this session.
            App(new[] { "unitopspack3" }, s =>
            {
                Run(s, Start + "tap Water\n" + Models + @"
                    drag @BtnPipe 200 100
                    drag @BtnMaterialStream 50 100
                    drag @BtnMaterialStream 350 100
                    canvas 210 105
                    tap @btnConnections
                    screen
                    select #6 MSTR-001
                    select #9 MSTR-002
                    back
                    canvas 55 105
                    tap @btnProperties
                    screen
                    type #17 300
                    type #20 500000
                    type #33 3
                    type #47 1
                    tap @btnSaveClose
                    back
                    canvas 210 105
                    tap @btnProperties
                    tap Edit Hydraulic Profile
                    tap Add Segment
                    tap Add Segment
                    screen
                    type #13 100
                    type #33 50
                    back
                    back
                    tap @BtnSolve");
                // This pressure drop, with the two segments as first entered, is the baseline for
                // the wider-diameter case.
                double dp1 = Num(Results(s, "210 105"), "Pressure Drop");
                // Fields #19 and #39 both get 0.08, one for each of the two segments added
                // earlier, and the pipe is solved again.
                Run(s, "canvas 210 105\ntap @btnProperties\ntap Edit Hydraulic Profile\nscreen\ntype #19 0.08\ntype #39 0.08\nback\nback\ntap @BtnSolve");
                string r3 = Results(s, "210 105");
                double dp3 = Num(r3, "Pressure Drop");
                // Widening the pipe must cut the pressure drop by more than half; `dp1 > 0` guards
                // against a baseline that never calculated.
                Assert.True(dp1 > 0 && dp3 < 0.5 * dp1, dp1 + " " + dp3);
                // Without a thermal profile, the outlet stays at the 300 typed into the inlet.
                Assert.Equal(300.0, Num(r3, "Outlet Temperature"), 3);
                // Selecting index 0 at field #6 switches the thermal profile to a defined mode,
                // and 350 is typed above the fluid's 300, so the surroundings are warmer.
                Run(s, "canvas 210 105\ntap @btnProperties\ntap Edit Thermal Profile\nscreen\nselect #6 0\ntype #9 100\ntype #11 350\nback\nback\ntap @BtnSolve");
                string r4 = Results(s, "210 105");
                // The 0.5 margin over 300 keeps rounding alone from passing the check, and the
                // heat exchanged must be positive.
                Assert.True(Num(r4, "Outlet Temperature") > 300.5 && Num(r4, "Heat Exchanged") > 0);
                // The pipe's own outlet temperature must match the temperature of the stream
                // connected downstream of it.
                Assert.Equal(Num(r4, "Outlet Temperature"), Num(Results(s, "355 105"), "Temperature"), 3);
            });
        }

        /// <summary>J39 (unitopspack2): in shell-and-tube rating the area comes from the tubes entered, and the duty balances both sides.</summary>
        [Fact]
        public void ShellAndTubeRatingUsesTheEnteredGeometry()
        {
            // `unitopspack2` makes the heat exchanger available, and rating mode is then selected
            // on its properties screen.
            App(new[] { "unitopspack2" }, s =>
            {
                Run(s, Start + "tap Water\n" + Models + @"
                    drag @BtnHeatExchanger 200 100
                    drag @BtnMaterialStream 50 50
                    drag @BtnMaterialStream 50 200
                    drag @BtnMaterialStream 350 50
                    drag @BtnMaterialStream 350 200
                    canvas 210 105
                    tap @btnConnections
                    screen
                    select #6 MSTR-001
                    select #8 MSTR-002
                    select #11 MSTR-003
                    select #13 MSTR-004
                    back
                    canvas 55 55
                    tap @btnProperties
                    screen
                    type #17 360
                    type #20 300000
                    type #33 2
                    type #47 1
                    tap @btnSaveClose
                    back
                    canvas 55 205
                    tap @btnProperties
                    screen
                    type #17 290
                    type #20 300000
                    type #33 3
                    type #47 1
                    tap @btnSaveClose
                    back
                    canvas 210 105
                    tap @btnProperties
                    screen
                    select #14 Shell and Tube (Rating)
                    back");
                // Only field #36 is set on the shell-and-tube screen, to 20, before the exchanger
                // is solved in rating mode.
                Run(s, "canvas 210 105\ntap @btnProperties\ntap Edit Shell and Tube Properties\nscreen\ntype #36 20\nback\nback\ntap @BtnSolve");
                string r1 = Results(s, "210 105");
                // The area is expected from the geometry rather than from a design calculation;
                // the product 20 × π × 0.019 × 3.0 comes to about 3.581.
                Assert.Equal(20 * Math.PI * 0.019 * 3.0, Num(r1, "Heat Exchange Area"), 3);
                double q1 = Num(r1, "Heat Exchanged");
                const string e = "Energy Flow (Mixture)";
                // The hot duty is the hot side's inlet energy flow minus its outlet, and the cold
                // duty is the cold side's outlet minus its inlet, so both are positive when heat
                // moves from hot to cold.
                double hot = Num(Results(s, "55 55"), e) - Num(Results(s, "355 55"), e), cold = Num(Results(s, "355 205"), e) - Num(Results(s, "55 205"), e);
                // Each side's duty must agree with the exchanger's reported duty to within 0.1
                // percent of it.
                Assert.True(q1 > 0 && Math.Abs(hot - q1) < 1e-3 * q1 && Math.Abs(cold - q1) < 1e-3 * q1, q1 + " " + hot + " " + cold);
            });
        }

        /// <summary>J40 (unitopspack1 for the heater, unitopspack3 for the adjust): the adjust moves the heater duty until the outlet reaches 340 K.</summary>
        [Fact]
        public void AdjustDrivesHeaterOutletToTarget()
        {
            // The heater and the adjust come from different packs, so both are listed.
            App(new[] { "unitopspack1", "unitopspack3" }, s =>
            {
                Run(s, Start + "tap Water\n" + Models + @"
                    drag @BtnHeaterCooler 200 100
                    drag @BtnMaterialStream 50 100
                    drag @BtnMaterialStream 350 100
                    drag @BtnEnergyStream 200 250
                    drag @BtnAdjust 350 250
                    canvas 210 105
                    tap @btnConnections
                    screen
                    select #6 MSTR-001
                    select #9 MSTR-002
                    select #12 ESTR-001
                    back
                    canvas 55 105
                    tap @btnProperties
                    screen
                    type #17 300
                    type #33 1
                    type #47 1
                    tap @btnSaveClose
                    back
                    canvas 210 105
                    tap @btnProperties
                    screen
                    select #14 2
                    type #23 50000
                    back
                    canvas 355 255
                    tap @btnProperties
                    screen
                    select #17 HEAT-001
                    screen
                    select #19 Heat Added
                    select #22 MSTR-002
                    screen
                    select #24 Temperature
                    type #27 340
                    back");
                // The adjust is configured with the heater as the manipulated object and its heat
                // added as the varied value; the measured value is the temperature of `MSTR-002`
                // with a target of 340. One solve must drive that temperature to the target.
                Assert.Contains("solved successfully", Run(s, "tap @BtnSolve"));
                // The outlet stream must reach 340 to one decimal place.
                Assert.Equal(340.0, Num(Results(s, "355 105"), "Temperature"), 1);
                string heater = Results(s, "210 105");
                // A rise above 39.9 means the heater covered nearly all of the 40 degrees from the
                // 300 typed into the inlet up to the 340 target.
                Assert.True(Num(heater, "Temperature Change") > 39.9, heater);
            });
        }
    }
}
