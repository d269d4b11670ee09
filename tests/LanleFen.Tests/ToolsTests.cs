using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Device;
using Xunit;
using static LanleFen.Tests.TestKit;

namespace LanleFen.Tests
{
    /// <summary>
    /// Issue 9: the tools (sensitivity analysis, optimizer, calculator, petroleum characterization)
    /// on a solved flowsheet of ungated objects: a water/methane feed (350 K, 5 bar, 1 kg/s) through
    /// a valve with a 1 bar pressure drop; flashing makes the outlet colder as the drop grows.
    /// </summary>
    public class ToolsTests
    {
        const string Flowsheet = "tap @BtnCompounds\ntap Water\ntap Methane\nback\n" +
            "tap @btnPPMgmt\nselect @propertypackagesspinner1 1\nback\n" +
            "tap @btnAddRemoveUO\ndrag @BtnMaterialStream 50 100\ndrag @BtnValve 200 100\ndrag @BtnMaterialStream 350 100\n" +
            "canvas 210 110\ntap @btnConnections\nselect Inlet MSTR-001\nselect Outlet MSTR-002\nback\n" +
            "canvas 60 110\ntap @btnProperties\ntype Water 0.5\ntype Methane 0.5\nscreen\ntype #17 350\ntype #20 500000\ntap @btnSaveClose\nback\n" +
            "canvas 210 110\ntap @btnProperties\nscreen\ntype #20 100000\nback\ntap @BtnSolve\n";

        /// <summary>Optimizer with a first IND variable dp (valve pressure drop, 0..400000 Pa from 1 bar).</summary>
        const string Optimizer = "tap @btnTools\ntap @btnOptimizer\nscreen\ntap #15\nscreen\n" +
            "type #22 dp\nselect #27 VALV-001\nselect #29 Pressure Drop\ntype #33 0\ntype #35 400000\ntype #39 100000\n";

        /// <summary>The outlet stream's results.</summary>
        static string Outlet(Session s) => Run(s, "canvas 360 110\ntap @btnResults\nscreen\nback");

        static void App(Action<Session> body) => TestKit.App(new string[0], s =>
        {
            Run(s, Flowsheet);
            body(s);
        });

        /// <summary>
        /// Valve pressure drop 0..4 bar in 5 points against the outlet temperature: one table row a
        /// point, the 1 bar row equal to the solved flowsheet, colder with more drop; the flowsheet
        /// is restored afterwards and Save writes the header and five rows.
        /// </summary>
        [Fact]
        public void SensitivityAnalysisSweepsRestoresAndSaves()
        {
            App(s =>
            {
                double t1 = Num(Outlet(s), "Temperature");
                string r = Run(s, "tap @btnTools\ntap @btnSensAnalysis\nselect @spinner1 VALV-001\nselect @spinner2 Pressure Drop\n" +
                    "type @iv1_entry1 0\ntype @iv1_entry2 400000\ntype @iv1_entry3 5\ntap @imageButtonAddDepVar\nscreen\n" +
                    "select #12 MSTR-002\nselect #13 Temperature\ntap @btnRunAnalysis\nscreen");
                var table = r.Substring(r.LastIndexOf("#1 PlotView")).Split('\n').Where(l => l.Contains("TextView")).Select(l => l.Split('"')[1]).ToList();
                Assert.Equal("VALV-001 Pressure Drop (Pa)", table[0]);
                var rows = Enumerable.Range(0, 5).Select(i => table.Skip(2 + 2 * i).Take(2).Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray()).ToList();
                Assert.Equal(new[] { 0.0, 100000, 200000, 300000, 400000 }, rows.Select(x => x[0]));
                Assert.Equal(350.0, rows[0][1], 1);
                Assert.Equal(t1, rows[1][1], 2);
                for (int i = 1; i < 5; i++) Assert.True(rows[i][1] < rows[i - 1][1]);

                Assert.Contains("Sensitivity_Analysis_Results.txt", Run(s, "tap Save"));
                var lines = File.ReadAllLines(Path.Combine(s.DataDir, "public", "Documents", "Sensitivity_Analysis_Results.txt"));
                Assert.Equal(6, lines.Length);
                Assert.StartsWith("VALV-001 Pressure Drop (Pa); MSTR-002 Temperature (K)", lines[0]);
                Run(s, "back\nback\nback");
                Assert.Equal(t1, Num(Outlet(s), "Temperature"), 3);

                // One point is the lower limit alone; a run that fails on an unset dependent variable restores the drop still.
                r = Run(s, "tap @btnTools\ntap @btnSensAnalysis\ntype @iv1_entry3 1\ntap @btnRunAnalysis\nscreen\nback\ntap @imageButtonAddDepVar\ntap @btnRunAnalysis\nback\nback");
                Assert.Contains("1 points (0, 350)", r);
                Assert.Contains("toast: Error", r);
                Assert.Equal(t1, Num(Outlet(s), "Temperature"), 3);
            });
        }

        /// <summary>
        /// Minimising (T - 340)^2 over the pressure drop (T the outlet temperature, an AUX variable)
        /// with the simplex leaves the flowsheet at the optimum; a later solve shows its progress again.
        /// </summary>
        [Fact]
        public void OptimizerMinimisesAnExpression()
        {
            App(s =>
            {
                Run(s, Optimizer + "select #9 Expression\ntap #15\nscreen\ntype #45 T\nselect #47 AUX\nselect #50 MSTR-002\nselect #52 Temperature\ntype #65 (T-340)^2\n");
                Assert.Contains("Optimization finished successfully.", Run(s, "select #68 Simplex\ntap RUN OPTIMIZATION"));
                string o = Run(s, "back\nback") + Outlet(s);
                Assert.Equal(340.0, Num(o, "Temperature"), 1);
                Assert.Contains("Current object: VALV-001", Run(s, "tap @BtnSolve"));

                // A CON on the vapour fraction (0..0.56): its barrier keeps the optimum inside, a little warmer, not on the bound (336.9 K).
                Run(s, "tap @btnTools\ntap @btnOptimizer\nscreen\ntap #15\nscreen\ntype #68 VF\nselect #70 CON\nselect #73 MSTR-002\nselect #75 Vapor Phase Mole Fraction\n" +
                    "type #79 0\ntype #81 0.56\nselect #91 Simplex (Bounded)\ntap RUN OPTIMIZATION\nback\nback");
                Assert.InRange(Num(Outlet(s), "Temperature"), 340.0, 342.0);
            });
        }

        /// <summary>
        /// Minimising the outlet temperature alone drives the drop to its 4 bar bound (vapour
        /// fraction 0.575); a CON on the vapour fraction (0..0.56, barrier multiplier 0.001) holds it at 0.56, also with a
        /// gradient method, for which a violation under one unit used to go unpunished. Maximising
        /// the vapour fraction with the drop bounded to 3 bar ends at that bound.
        /// </summary>
        [Fact]
        public void OptimizerHonoursAConstraintAndMaximises()
        {
            App(s =>
            {
                Run(s, Optimizer + "tap #15\nscreen\ntype #45 T\nselect #47 DEP\nselect #50 MSTR-002\nselect #52 Temperature\n" +
                    "tap #15\nscreen\ntype #68 VF\nselect #70 CON\nselect #73 MSTR-002\nselect #75 Vapor Phase Mole Fraction\ntype #79 0\ntype #81 0.56\n" +
                    "select #91 LBFGS (Bounded)\ntype #95 0.001\ntap RUN OPTIMIZATION\nback\nback");
                string o = Outlet(s);
                Assert.InRange(Num(o, "Vapor Phase Mole Fraction"), 0.555, 0.5600);
                Assert.True(Num(o, "Pressure") > 150000);

                Run(s, "tap @btnTools\ntap @btnOptimizer\nscreen\ntap #65\ntap #42\nscreen\nselect #7 Maximization\ntype #35 300000\n" +
                    "tap #15\nscreen\ntype #45 VF\nselect #47 DEP\nselect #50 MSTR-002\nselect #52 Vapor Phase Mole Fraction\n" +
                    "select #68 Simplex (Bounded)\ntap RUN OPTIMIZATION\nback\nback");
                Assert.Equal(200000.0, Num(Outlet(s), "Pressure"), 0);
            });
        }

        /// <summary>
        /// The calculator imports the feed and outlet temperatures, evaluates their difference, and
        /// exports half of it in bar as the valve's pressure drop before solving; a wrong expression
        /// shows the parser's error; a property table lists the expression.
        /// </summary>
        [Fact]
        public void CalculatorImportsEvaluatesAndExportsBeforeSolving()
        {
            App(s =>
            {
                string r = Run(s, "tap @btnTools\ntap @btnCalcs\nscreen\ncheck #5\ncheck #8\ntap #11\ntap #11\nscreen\n" +
                    "type #17 Tin\nselect #19 MSTR-001\nselect #21 Temperature\ntype #27 Tout\nselect #29 MSTR-002\nselect #31 Temperature\n" +
                    "tap #34\nscreen\ntype #40 dT\ntype #42 Tin +* 2\ntap #43\nscreen\ntype #42 Tin - Tout\ntap #43\ntap #46\nscreen\n" +
                    "select #54 VALV-001\nselect #56 Pressure Drop\ntype #58 dT/2\nselect #62 pressure\nscreen\nselect #64 bar\ntap #59\nscreen");
                Assert.Contains("#44 EditText \"Error: Error parsing the expression.\"", r);
                Assert.Contains("#44 EditText \"3.1391\"", r);
                Assert.Contains("#60 EditText \"1.5695\"", r);

                Run(s, "back\nback\ntap @BtnSolve");
                Assert.InRange(Num(Outlet(s), "Pressure"), 343045.0, 343046.0);

                Run(s, "drag @BtnAnimalFat 100 300\ncanvas 110 310\ntap @btnEditText\nselect @comboBox2 Calculator Expression\nscreen\ncheck #7\nback");
                Assert.Contains("Calculator\tdT\t3.1391", Run(s, "tap @btnCopyText"));
            });
        }

        /// <summary>
        /// Bulk C7+ (MW 180 in four cuts: their mean molar mass is the bulk one) and a true boiling
        /// point curve (four equal-volume cuts boiling at the curve's mid-slice temperatures) add
        /// selected compounds; a feed of them solves with the expected molar mass. A curve out of
        /// order is refused.
        /// </summary>
        [Fact]
        public void CharacterizationsAddCompoundsUsableInAStream()
        {
            App(s =>
            {
                string r = Run(s, "tap @btnTools\ntap @btnExDataRegression\nscreen\ntype #8 180\ntype #10 0.82\ntype #14 4\ntap Characterize\nscreen\nback\nback\n" +
                    "tap @btnTools\ntap @btnDistCurvePCharacterization\nscreen\ntype #5 10;400 5;380\ntap Characterize\n" +
                    "type #5 0;350 30;420 50;470 70;530 100;650\ntype #9 0.8\ntype #11 4\ntap Characterize\nscreen\nback\nback");
                Assert.Contains("toast: Please enter at least two curve points", r);
                var mws = new[] { "C7+_1", "C7+_2", "C7+_3", "C7+_4" }.Select(n => double.Parse(r.Split(n + "; ")[1].Split(';')[0], CultureInfo.InvariantCulture)).ToArray();
                Assert.Equal(180.0, mws.Average(), 0);
                foreach (var n in new[] { "NBP_379; ", "NBP_439; ", "NBP_508; ", "NBP_600; " }) Assert.Contains(n, r);

                string c = Run(s, "tap @BtnCompounds\nscreen\nback");
                Assert.Contains("[x] \"C7+_4\"", c);
                Assert.Contains("[x] \"NBP_600\"", c);

                Run(s, "canvas 60 110\ntap @btnProperties\ntype Water 0.2\ntype Methane 0.3\ntype C7+_1 0.25\ntype C7+_2 0\ntype C7+_3 0\ntype C7+_4 0.25\n" +
                    "type NBP_379 0\ntype NBP_439 0\ntype NBP_508 0\ntype NBP_600 0\ntap @btnSaveClose\nback\ntap @BtnSolve");
                double mw = 0.2 * 18.015 + 0.3 * 16.043 + 0.25 * (mws[0] + mws[3]);
                Assert.InRange(Num(Outlet(s), "Molar Weight (Mixture)"), mw - 0.05, mw + 0.05);
            });
        }
    }
}
