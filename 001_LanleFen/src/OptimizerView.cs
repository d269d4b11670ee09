/*
 * Builds an Android editor for a flowsheet's optimization case and runs the optimization on a
 * background task. Each widget callback writes straight into the shared OptimizationCase. On run,
 * a DotNumerics solver minimizes FunctionValue: it pushes the IND values into flowsheet objects,
 * recalculates, reads back every linked variable, and scores either a YAMP expression or the first
 * DEP variable, plus a penalty for CON variables. FunctionGradient builds forward differences from
 * repeated FunctionValue calls, with the ongradient flag muting progress updates meanwhile.
 * Maximization is done by negating the objective, since only ComputeMin is called.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.Graphics;
using Android.Views;
using Android.Widget;
using Android.Text;
using PortableFlowsheetBase.Optimization;
using PortableInterfaces.Enums;
using System.Threading;
using DotNumerics.Optimization;
using YAMP;
using System.Threading.Tasks;
using PortableFlowsheetBase;
using PortableDTL.DTL.SimulationObjects.Streams;
using LanleFen.Code;
using PortableSharedClasses.SystemsOfUnits;
using AndroidHUD;
using PortableDTL;
using PortableDTL.SimulationObjects;
using PortableGlobalSettings;
using PortableDTL.Reactors;

namespace LanleFen
{
    /// <summary>
    /// A LinearLayout that inflates the optimizer layout and appends its rows to the
    /// optimizer_layout container. It also holds the callbacks the solvers invoke.
    /// </summary>
    public class OptimizerView : LinearLayout
    {

        /// <summary>
        /// Set only by the IFlowsheet constructor. The other constructors leave it null, so
        /// Initialize returns at once and the view stays empty.
        /// </summary>
        public Flowsheet flowsheet;

        /// <summary>
        /// The same object as flowsheet.OptimizationCase, so every edit made in the widgets lands
        /// directly in the flowsheet's case.
        /// </summary>
        public OptimizationCase mycase;

        /// <summary>
        /// A single YAMP parser, reused for every objective-expression evaluation during a run.
        /// </summary>
        Parser parser = new Parser();

        /// <summary>
        /// True while FunctionGradient evaluates perturbed points, so those calls skip the HUD
        /// progress update.
        /// </summary>
        bool ongradient = false;

        /// <summary>
        /// Layout-inflation constructor. flowsheet is still null here, so Initialize adds nothing.
        /// </summary>
        public OptimizerView(Context context) : base(context)
        {
            Initialize();
        }

        public OptimizerView(Context context, Android.Util.IAttributeSet attrs) : base(context, attrs)
        {
            Initialize();
        }

        public OptimizerView(Context context, Android.Util.IAttributeSet attrs, int defStyle) : base(context, attrs, defStyle)
        {
            Initialize();
        }

        /// <summary>
        /// The cast needs the concrete Flowsheet type and throws InvalidCastException otherwise.
        /// flowsheet must be assigned before Initialize, which exits early on null.
        /// </summary>
        public OptimizerView(Context context, PortableInterfaces.IFlowsheet fs) : base(context)
        {
            this.flowsheet = (Flowsheet)fs;
            Initialize();
        }

        void Initialize()
        {
            // Reached with null by the three constructors that take no flowsheet.
            if (flowsheet == null) return;

            this.FocusableInTouchMode = true;

            this.AddView(View.Inflate(Context, Resource.Layout.optimizer, null));

            // Creates a case on first use so every editor below has an object to write into, and
            // the new case is kept on the flowsheet.
            if (flowsheet.OptimizationCase == null)
            {
                flowsheet.OptimizationCase = new OptimizationCase();
            }

            mycase = flowsheet.OptimizationCase;

            var su = flowsheet.FlowsheetOptions.SelectedUnitSystem;
            var nf = flowsheet.FlowsheetOptions.NumberFormat;

            // Object tags offered by each variable's Object spinner. The blank entry inserted at
            // index 0 means "no object", and AddVariable ignores position 0.
            var objlist = flowsheet.SimulationObjects.Values.Select(x2 => x2.GraphicObject.Tag).ToList();
            objlist.Insert(0, "");

            var parent_id = Resource.Id.optimizer_layout;

            this.CreateAndAddDescriptionRow(parent_id, "Use the optimizer to bring the flowsheet to a new 'state' regarding the maximum or minimum or value of a user-defined parameter.");

            this.CreateAndAddLabelBoxRow(parent_id, "Case Description:");

            this.CreateAndAddFullTextBoxRow(parent_id, mycase.description, (arg1, arg2, arg3) =>
            {
                mycase.description = arg3.Text;
            }).SetSingleLine(false);

            // Spinner position is cast directly to the enum. This relies on the item order
            // matching the enum numbering, and the same applies to every spinner cast below.
            this.CreateAndAddSpinnerRow(parent_id, "Optimization Type", new string[] { "Minimization", "Maximization" }, (int)mycase.type,
                (arg1, arg2, arg3) =>
                {
                    mycase.type = (OPTType)arg3.SelectedItemPosition;
                });

            this.CreateAndAddSpinnerRow(parent_id, "Objective Function", new string[] { "Variable", "Expression" }, (int)mycase.objfunctype,
                (arg1, arg2, arg3) =>
                {
                    mycase.objfunctype = (OPTObjectiveFunctionType)arg3.SelectedItemPosition;
                });

            this.CreateAndAddTextBoxRow(parent_id, nf, "Maximum Iterations", mycase.maxits, (arg1, arg2, arg3) => 
            {
                // The cast truncates, so an entry of 100.7 stores 100 iterations.
                mycase.maxits = (int)arg3.Text.ToDouble();
            });

            this.CreateAndAddTextBoxRow(parent_id, nf, "Absolute Tolerance", mycase.tolerance, (arg1, arg2, arg3) =>
            {
                mycase.tolerance = arg3.Text.ToDouble();
            });

            // Holds one inflated block per variable. It is added below the variable description
            // row, so blocks appear there.
            var varcontainer = new LinearLayout(Context);
            varcontainer.Orientation = Orientation.Vertical;
            varcontainer.LayoutParameters = new LinearLayout.LayoutParams(-1, -2);

            this.CreateAndAddLabelAndButtonRow(parent_id, "Variables", Resource.Drawable.plus, (arg1, arg2) =>
            {
                var newiv = new OPTVariable();
                // The id is a random non-negative integer as text. It keys the variables
                // dictionary and is what the delete handler removes by.
                newiv.id = new Random().Next().ToString();
                // The name search starts at the current count. For example, with var0 and var2
                // present, count is 2; "var2" is taken, so n becomes 3 and the name is "var3".
                var n = mycase.variables.Count;
                while (mycase.variables.Values.Any(v => v.name == "var" + n.ToString())) n += 1;
                newiv.name = "var" + n.ToString();
                mycase.variables.Add(newiv.id, newiv);
                AddVariable(newiv, varcontainer, objlist);
            });

            this.CreateAndAddDescriptionRow(parent_id, "Variables can be 'INDependent' (actual variables), 'AUXiliary' (for usage as a parameter in the objective function expression, if applicable), 'DEPendent' (the parameter to be minimized/maximized, if applicable) or CONstraint, if you don want it to go beyond the defined limits at the solution.");

            this.FindViewById<LinearLayout>(parent_id).AddView(varcontainer);

            // Rebuilds a block for each variable already stored in the case when the view is
            // created.
            foreach (var newiv in mycase.variables.Values)
            {
                AddVariable(newiv, varcontainer, objlist);
            }

            this.CreateAndAddLabelBoxRow(parent_id, "Expression");

            this.CreateAndAddDescriptionRow(parent_id, "Enter an expression to be minimized or maximized using IND and AUX variables as parameters, if the Objective Function is defined as 'Expression'.");

            this.CreateAndAddFullTextBoxRow(parent_id, mycase.expression, (arg1, arg2, arg3) =>
            {
                mycase.expression = arg3.Text;
            });

            this.CreateAndAddLabelBoxRow(parent_id, "Optimization Control");

            // Positions 0–5 are cast to SolvingMethod. RunOpt switches on this value to pick the
            // solver and to choose bounded or unbounded start variables.
            this.CreateAndAddSpinnerRow(parent_id, "Method", new string[] { "Simplex", "LBFGS", "Truncated Newton", "Simplex (Bounded)", "LBFGS (Bounded)", "Truncated Newton (Bounded)" }, (int)mycase.solvm,
                (arg1, arg2, arg3) =>
                {
                    mycase.solvm = (OptimizationCase.SolvingMethod)arg3.SelectedItemPosition;
                });

            //show numerical solution options

            this.CreateAndAddTextBoxRow(parent_id, "R", "Numerical derivative step", mycase.epsilon, (arg1, arg2, arg3) => 
            {
                // Used by FunctionGradient as a relative step (x·(1+epsilon)), or as the absolute
                // step when a coordinate is zero.
                mycase.epsilon = arg3.Text.ToDouble();
            });

            // Multiplies the whole CON penalty sum in ReturnPenaltyValue. Like the derivative
            // step, it is formatted with the round-trip "R" format instead of the flowsheet number
            // format.
            this.CreateAndAddTextBoxRow(parent_id, "R", "Barrier multiplier", mycase.barriermultiplier, (arg1, arg2, arg3) =>
            {
                mycase.barriermultiplier = arg3.Text.ToDouble();
            });

            //show execute button

            this.CreateAndAddButtonRow(parent_id, "RUN OPTIMIZATION", (arg1, arg2, arg3) => StartTask());

        }

        /// <summary>
        /// Adds one variable's editor block to ivcontainer. Every row is attached by container.Id,
        /// and every callback writes into newiv. Object and Property spinners cooperate through the
        /// captured spinprop, proplist and proplist2.
        /// </summary>
        void AddVariable(OPTVariable newiv, LinearLayout ivcontainer, List<string> objs)
        {

            var fsheet = this.flowsheet;
            var su = this.flowsheet.FlowsheetOptions.SelectedUnitSystem;
            var nf = this.flowsheet.FlowsheetOptions.NumberFormat;
            var proplist = new List<String>();
            var proplist2 = new List<String>();
            proplist.Add("");
            proplist2.Add("");

            var container = View.Inflate(Context, Resource.Layout.task_row_optimization, null);
            // The rows below locate their parent through this id, so it is randomized to avoid
            // clashing with other blocks.
            container.Id = new Random().Next() + mycase.variables.Count + 1;
            ivcontainer.AddView(container);
            var lp = new LinearLayout.LayoutParams(-1, -2);
            lp.SetMargins(3, 3, 3, 3);
            container.LayoutParameters = lp;

            // The helper's own click callback is empty. The real delete handler is attached below
            // to the ImageButton at child index 1, so it can capture newiv and container.
            var btndel = ivcontainer.CreateAndAddLabelAndButtonRow(container.Id, "OPTIMIZATION VARIABLE", Resource.Drawable.delete, (arg1a, arg2a) => { });

            (btndel.GetChildAt(1) as ImageButton).Click += (sender2, e2) => {
                // Removes the variable from the case and its block from the screen, so the next
                // run no longer sees it.
                mycase.variables.Remove(newiv.id);
                ivcontainer.RemoveView(container);
            };

            ivcontainer.CreateAndAddLabelBoxRow(container.Id, "Definitions");
            ivcontainer.CreateAndAddStringEditorRow(container.Id, "Name", newiv.name, (arg1b, arg2b, arg3b) => newiv.name = arg3b.Text);

            // The item order DEP, IND, AUX, CON must match the OPTVariableType numbering for the
            // cast to pick the right type.
            ivcontainer.CreateAndAddSpinnerRow(container.Id, "Type", new string[] { "DEP", "IND", "AUX", "CON" }, (int)newiv.type,
                (arg1, arg2, arg3) =>
                {
                    newiv.type = (OPTVariableType)arg3.SelectedItemPosition;
                });

            // Declared before the Object callback so that lambda captures the variable and sees
            // the spinner assigned further down.
            Spinner spinprop = null;

            int objpos = 0;

            // For a variable whose objectID is not a flowsheet key, such as a new one, objpos
            // stays 0 and the blank entry is selected.
            if (flowsheet.SimulationObjects.ContainsKey(newiv.objectID))
            {
                objpos = objs.IndexOf(flowsheet.SimulationObjects[newiv.objectID].GraphicObject.Tag);
            }

            ivcontainer.CreateAndAddLabelBoxRow(container.Id, "Flowsheet Object Property Link");

            ivcontainer.CreateAndAddSpinnerRow(container.Id, "Object", objs, objpos, (arg1c, arg2c, arg3c) =>
            {
                if (arg3c.SelectedItemPosition > 0)
                {
                    var obj = flowsheet.GetFlowsheetSimulationObject(objs[arg3c.SelectedItemPosition]);
                    newiv.objectID = obj.Name;
                    // IND variables are written by FunctionValue, so they list WR_RW properties;
                    // other types are only read and list RO_RW. The list follows the Type chosen
                    // at the moment the object is selected.
                    if (newiv.type == OPTVariableType.IND)
                    {
                        proplist = obj.GetProperties(PropertyType.WR_RW).ToList();
                    }
                    else
                    {
                        proplist = obj.GetProperties(PropertyType.RO_RW).ToList();
                    }
                    // The blank head keeps proplist (raw ids, stored in propID) and proplist2
                    // (translated, shown) index-aligned with the spinner.
                    proplist.Insert(0, "");
                    proplist2 = proplist.Select(x => flowsheet.GetTranslatedString(x)).ToList();
                    var adapter1 = new ArrayAdapter(Context, Android.Resource.Layout.SimpleSpinnerDropDownItem, 0, proplist2);
                    // Replaces the Property spinner's items. The Property callback reads proplist
                    // through the closure, so it indexes into this new list.
                    spinprop.Adapter = adapter1;
                }
                else
                {
                    // Selecting the blank object empties the Property spinner. newiv.objectID
                    // keeps its previous value.
                    spinprop.Adapter = null;
                }
            });

            int proppos = 0;

            // Prefills the property list for a variable loaded with an existing object, and
            // positions the spinner on its stored propID.
            if (flowsheet.SimulationObjects.ContainsKey(newiv.objectID))
            {
                var obj = flowsheet.SimulationObjects[newiv.objectID];
                if (newiv.type == OPTVariableType.IND)
                {
                    proplist = obj.GetProperties(PropertyType.WR_RW).ToList();
                }
                else
                {
                    proplist = obj.GetProperties(PropertyType.RO_RW).ToList();
                }
                proplist.Insert(0, "");
                proplist2 = proplist.Select(x => flowsheet.GetTranslatedString(x)).ToList();
                proppos = proplist.IndexOf(newiv.propID);
            }

            // Declared early so the Property callback can show the read value in the Initial Value
            // box created at the end of the block.
            TextView tviv = null;

            spinprop = ivcontainer.CreateAndAddSpinnerRow(container.Id, "Property", proplist2, proppos, (arg1c, arg2c, arg3c) =>
            {
                // Position 0 is the blank head, so it leaves propID, unit and initial value
                // unchanged.
                if (spinprop.SelectedItemPosition > 0)
                {
                    newiv.propID = proplist[arg3c.SelectedItemPosition];
                    // Reads the unit and current value in the flowsheet's selected unit system.
                    // The unit is then used by FunctionValue and UpdateVariableValues to convert
                    // to and from SI.
                    newiv.unit = fsheet.SimulationObjects[newiv.objectID].GetPropertyUnit(newiv.propID, su);
                    newiv.initialvalue = (double)fsheet.SimulationObjects[newiv.objectID].GetPropertyValue(newiv.propID, su);
                    tviv.Text = newiv.initialvalue.ToString(nf);
                }
            });

            ivcontainer.CreateAndAddLabelBoxRow(container.Id, "Variable Bounds");
            ivcontainer.CreateAndAddDescriptionRow(container.Id, "Bounds will be taken into account only if you use a bounded solver.");
            // An unset limit is shown as 0. Editing the box stores a value, which RunOpt passes to
            // bounded solvers and ReturnPenaltyValue uses for CON variables.
            ivcontainer.CreateAndAddTextBoxRow(container.Id, nf, "Lower Bound", newiv.lowerlimit.GetValueOrDefault(), (arg1, arg2, arg3) => newiv.lowerlimit = arg3.Text.ToDouble());
            ivcontainer.CreateAndAddTextBoxRow(container.Id, nf, "Upper Bound", newiv.upperlimit.GetValueOrDefault(), (arg1, arg2, arg3) => newiv.upperlimit = arg3.Text.ToDouble());

            ivcontainer.CreateAndAddLabelBoxRow(container.Id, "Initial Value");
            ivcontainer.CreateAndAddDescriptionRow(container.Id, "Set the initial value of the variable (IND only, other variable types will have their values read from the flowsheet).");
            // For IND variables, this value is the solver's starting point in RunOpt.
            tviv = ivcontainer.CreateAndAddTextBoxRow(container.Id, nf, "Initial Value", newiv.initialvalue, (arg1, arg2, arg3) => newiv.initialvalue = arg3.Text.ToDouble());

        }

        /// <summary>
        /// Sets the calculator flags, then runs object preparation and RunOpt on a Task. A
        /// continuation reports the outcome through the HUD or toasts.
        /// </summary>
        void StartTask()
        {

            (this.Context as MainActivity).optimizing = true;

            // Static settings read by the flowsheet calculator during every RequestCalculation
            // issued from FunctionValue.
            Settings.CalculatorActivated = true;
            Settings.SolverMode = 1;
            Settings.SolverBreakOnException = true;

            // Created unstarted so the continuation is attached before task.Start runs it.
            var task = new Task(() => {

                // The HUD's tap callback aborts the run: it dismisses the HUD, raises the stop
                // request and cancels the shared token source. Any exception from Cancel, such as
                // on a disposed source, is swallowed.
                AndHUD.Shared.Show(Context, "Optimizing flowsheet, please wait...\n" + "\n" + "(touch to abort calculation)", -1, MaskType.Black, null, () =>
                {

                    AndHUD.Shared.Dismiss(Context);

                    Settings.CalculatorStopRequested = true;

                    if (Settings.TaskCancellationTokenSource != null)
                    {
                        try
                        {
                            Settings.TaskCancellationTokenSource.Cancel();
                        }
                        catch (Exception ex)
                        {
                        }
                    }

                });

                // Prepares every object before the first evaluation. The cast throws if any object
                // is not a SimulationObjects_BaseClass, which fails the task before RunOpt.
                foreach (var fo in flowsheet.SimulationObjects.Values)
                {

                    var u = (SimulationObjects_BaseClass)fo;

                    u.PropertyPackage.StabilityTestSeverity = 0;
                    u.PropertyPackage.StabilityTestKeyCompounds = flowsheet.SelectedCompounds.Select(x => x.Key).ToArray();

                    if (u is Reactor)
                    {
                        ((Reactor)u).ReactionSetID = "DefaultSet";
                        ((Reactor)u).ReactionSetName = "DefaultSet";
                    }
                    else if (u is MaterialStream)
                    {
                        ((MaterialStream)u).NormalizeOverallMoleComposition();
                        ((MaterialStream)u).NormalizeOverallMassComposition();
                    }

                }

                // Runs synchronously inside the task, so any solver or calculation exception
                // faults the task and reaches the continuation's t.Exception.
                RunOpt();

            });

            // Runs after the task ends, whether it completed or faulted. The error display is
            // marshalled to the UI thread explicitly with RunOnUiThread.
            task.ContinueWith((t) =>
            {

                (this.Context as MainActivity).optimizing = false;

                AndHUD.Shared.Dismiss(Context);

                if (t.Exception == null)
                {

                    AndHUD.Shared.ShowSuccess(Context, "Optimization finished successfully.", MaskType.Black, TimeSpan.FromSeconds(2));

                }
                else
                {

                    (this.Context as Activity).RunOnUiThread(() =>
                    {
                        if (!flowsheet.supressmessages)
                        {

                            // Each inner exception is unwrapped to the deepest InnerException. For
                            // example, a wrapper around an OperationCanceledException shows the
                            // abort toast instead of an error.
                            foreach (var ex in t.Exception.InnerExceptions)
                            {
                                var ex2 = ex.InnerException;

                                if (ex2 != null)
                                {
                                    while (ex2.InnerException != null)
                                        ex2 = ex2.InnerException;
                                }
                                else
                                    ex2 = ex;

                                if (ex2 is OperationCanceledException)
                                {
                                    Toast.MakeText(Context, "Optimization aborted by the user.", ToastLength.Short).Show();
                                }
                                else
                                {
                                    AndHUD.Shared.ShowError(Context, "Error running optimization: " + ex2.Message, MaskType.Black, TimeSpan.FromSeconds(2));
                                }
                            }

                        }

                        // Clears the stop and busy flags and installs a fresh token source, so the
                        // next run does not start already cancelled.
                        Settings.CalculatorStopRequested = false;

                        Settings.CalculatorBusy = false;

                        Settings.TaskCancellationTokenSource = new CancellationTokenSource();

                    });

                }

            });

            task.Start();

        }

        /// <summary>
        /// Only IND variables become solver coordinates, taken in dictionary order. FunctionValue
        /// filters the same dictionary the same way, so x[i] maps back to the same variable while
        /// the case is not edited.
        /// </summary>
        void RunOpt()
        {

            var variables = mycase.variables.Values.Where(x => x.type == OPTVariableType.IND).ToList();

            var initval = new List<OptVariable>();
            var initval2 = new List<OptBoundVariable>();

            foreach (var v in variables)
            {
                initval.Add(new OptVariable(v.initialvalue));
                // Unset limits become 0 here, so a bounded solver with one side left blank is
                // bounded at zero.
                initval2.Add(new OptBoundVariable(v.initialvalue, v.lowerlimit.GetValueOrDefault(), v.upperlimit.GetValueOrDefault()));
            }

            // Unbounded methods get initval and bounded ones get initval2. Simplex needs no
            // gradient, while the others also take FunctionGradient. A value matching no case runs
            // nothing.
            switch (mycase.solvm)
            {
                case OptimizationCase.SolvingMethod.Simplex:

                    var solver = new Simplex();
                    solver.Tolerance = mycase.tolerance;
                    // maxits is passed as the solver's limit on function evaluations.
                    solver.MaxFunEvaluations = mycase.maxits;
                    solver.ComputeMin(FunctionValue, initval.ToArray());
                    break;

                case OptimizationCase.SolvingMethod.LBFGS:

                    var solver2 = new L_BFGS_B();
                    solver2.Tolerance = mycase.tolerance;
                    solver2.MaxFunEvaluations = mycase.maxits;
                    solver2.ComputeMin(FunctionValue, FunctionGradient, initval.ToArray());
                    break;

                case OptimizationCase.SolvingMethod.TruncatedNewton:

                    var solver3 = new TruncatedNewton();
                    solver3.Tolerance = mycase.tolerance;
                    solver3.MaxFunEvaluations = mycase.maxits;
                    solver3.ComputeMin(FunctionValue, FunctionGradient, initval.ToArray());
                    break;

                case OptimizationCase.SolvingMethod.SimplexBnd:

                    var solver4 = new Simplex();
                    solver4.Tolerance = mycase.tolerance;
                    solver4.MaxFunEvaluations = mycase.maxits;
                    solver4.ComputeMin(FunctionValue, initval2.ToArray());
                    break;

                case OptimizationCase.SolvingMethod.LBFGSBnd:

                    var solver5 = new L_BFGS_B();
                    solver5.Tolerance = mycase.tolerance;
                    solver5.MaxFunEvaluations = mycase.maxits;
                    solver5.ComputeMin(FunctionValue, FunctionGradient, initval2.ToArray());
                    break;

                case OptimizationCase.SolvingMethod.TruncatedNewtonBnd:

                    var solver6 = new TruncatedNewton();
                    solver6.Tolerance = mycase.tolerance;
                    solver6.MaxFunEvaluations = mycase.maxits;
                    solver6.ComputeMin(FunctionValue, FunctionGradient, initval2.ToArray());
                    break;

            }

        }

        /// <summary>
        /// Called by the solver with x in IND order. Each value is converted from the variable's
        /// unit to SI and written to its object, then the flowsheet is recalculated. The objective
        /// is computed from the refreshed current values, and the result carries the MAX sign flip.
        /// </summary>
        double FunctionValue(double[] x)
        {

            var variables = mycase.variables.Values.Where(x2 => x2.type == OPTVariableType.IND).ToList();
            var dependents = mycase.variables.Values.Where(x2 => x2.type == OPTVariableType.DEP).ToList();
            var auxiliaries = mycase.variables.Values.Where(x2 => x2.type == OPTVariableType.AUX).ToList();

            var counter = 0;

            foreach (var v in variables)
            {
                var val = x[counter];
                val = UnitsConverter.ConvertToSI(v.unit, val);
                flowsheet.SimulationObjects[v.objectID].SetPropertyValue(v.propID, val);
                counter += 1;
            }

            // Must run before UpdateVariableValues, so DEP, AUX and CON values reflect the new
            // inputs.
            flowsheet.RequestCalculation();

            UpdateVariableValues();

            double objval = 0.0;

            if (mycase.objfunctype == OPTObjectiveFunctionType.Expression)
            {
                // Names must be distinct across IND and AUX variables, because Dictionary.Add
                // throws on a duplicate key.
                var vars = new Dictionary<string, YAMP.Value>();
                foreach (var v in variables)
                {
                    vars.Add(v.name, new ScalarValue(v.currentvalue));
                }
                foreach (var v in auxiliaries)
                {
                    vars.Add(v.name, new ScalarValue(v.currentvalue));
                }
                // The expression must evaluate to a scalar for this cast to succeed.
                objval = ((ScalarValue)parser.Evaluate(mycase.expression, vars)).Value + ReturnPenaltyValue();
            }
            else
            {
                // Variable mode needs at least one DEP variable. Only the first one in dictionary
                // order is used.
                objval = dependents[0].currentvalue + ReturnPenaltyValue();
            }

            if (!ongradient)
            {
                // A copy: the closure runs later, after the sign flip below.
                var shown = objval;
                (this.Context as Activity).RunOnUiThread(() =>
                {
                    if (AndHUD.Shared.CurrentDialog != null)
                    {
                        AndHUD.Shared.statusText.Text = "Optimizing flowsheet, please wait...\n" + "\n" + "Objective Function Value: " + shown.ToString("G8") + "\n\n(touch to abort calculation)";
                    }
                });
            }

            // The solvers only minimize, so a MAX case returns −f. For example, an objective of 5
            // is returned as −5, and lower returns mean higher objectives.
            if (mycase.type == OPTType.MAX)
            {
                objval = -objval;
            }

            return objval;

        }

        /// <summary>
        /// Forward-difference gradient costing n+1 full flowsheet calculations. Each step is
        /// x_i·epsilon. For example, with x=[2, 0] and epsilon 1e-4, the probes are 2.0002 (step
        /// 0.0002) and 1e-4 (absolute step). The flowsheet is left at the last probed point.
        /// </summary>
        double[] FunctionGradient(double[] x)
        {

            ongradient = true;

            double g0, g1;

            var grad = new double[x.Length];
            var x2 = new double[x.Length - 1];

            // The base value uses the same sign convention as the probes, so the gradient matches
            // what FunctionValue returns to the solver.
            g0 = FunctionValue(x);
            int i = 0;

            for (i = 0; i < x.Length; i++)
            {
                x2 = (double[])x.Clone();
                // A zero coordinate would make the relative step zero and the quotient 0/0, so an
                // absolute step of epsilon is used instead.
                if (Math.Abs(x[i]) < double.Epsilon)
                {
                    x2[i] = mycase.epsilon;
                }
                else
                {
                    x2[i] = x[i] * (1.0 + mycase.epsilon);
                }
                g1 = FunctionValue(x2);
                grad[i] = (g1 - g0) / (x2[i] - x[i]);
            }

            ongradient = false;

            return grad;
        }

        /// <summary>
        /// This is a penalty for CON variables, added to the objective before any sign flip. A
        /// value outside its bounds adds 1e6 per unit of violation. Otherwise the
        /// inverse-distance terms apply. For example, with bounds 0..10 and value 2: 1/2 + 1/(10 -
        /// 2) = 0.625, then scaled by r. An unset limit counts as 0.
        /// </summary>
        double ReturnPenaltyValue()
        {

            var r = mycase.barriermultiplier;

            var constraints = mycase.variables.Values.Where(x2 => x2.type == OPTVariableType.CON).ToList();

            double sum = 0.0;

            foreach (var v in constraints)
            {
                // rlow < 0 means below the lower bound, and rhigh > 0 means above the upper bound.
                // Both use 0 for an unset limit.
                var rlow = v.currentvalue - v.lowerlimit.GetValueOrDefault();
                var rhigh = v.currentvalue - v.upperlimit.GetValueOrDefault();
                if (rlow < 0)
                {
                    sum += -rlow * 1000000.0;
                }
                else if (rhigh > 0)
                {
                    sum += rhigh * 1000000.0;
                }
                else
                {
                    // A value exactly on a bound gives 1/0, which is +Infinity in double
                    // arithmetic rather than an exception.
                    sum += (1 / rlow + 1 / (v.upperlimit.GetValueOrDefault() - v.currentvalue));
                }
            }

            sum *= r;

            // Replaces NaN, such as r = 0 times an infinite term, with no penalty. Infinity itself
            // passes through.
            if (double.IsNaN(sum))
                sum = 0.0;

            return sum;
        }

        /// <summary>
        /// Refreshes currentvalue for every variable linked to an object, whatever its type. Each
        /// raw value is treated as SI and converted to the variable's own unit.
        /// </summary>
        void UpdateVariableValues()
        {

            foreach (var v in mycase.variables.Values)
            {
                // Variables never linked to an object keep their old currentvalue.
                if (v.objectID != "")
                {
                    var val = (double)flowsheet.SimulationObjects[v.objectID].GetPropertyValue(v.propID);
                    v.currentvalue = UnitsConverter.ConvertFromSI(v.unit, val);
                }
            }

        }
    }
}
