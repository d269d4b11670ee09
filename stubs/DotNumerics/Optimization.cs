// Stands in for DotNumerics.Optimization (OptVariable, OptBoundVariable, Simplex, L_BFGS_B,
// TruncatedNewton). The minimising is handed on to MathNet.Numerics.
using System;
using System.Linq;
using MathNet.Numerics.LinearAlgebra;
using MathNet.Numerics.Optimization;

namespace DotNumerics.Optimization
{
    /// <summary>
    /// A free variable and its starting value.
    /// </summary>
    public class OptVariable
    {
        public double InitialGuess { get; set; }

        public OptVariable(double initialGuess)
        {
            InitialGuess = initialGuess;
        }
    }

    /// <summary>
    /// A variable kept between LowerBound and UpperBound.
    /// </summary>
    public class OptBoundVariable
    {
        public double InitialGuess { get; set; }
        public double LowerBound { get; set; }
        public double UpperBound { get; set; }

        public OptBoundVariable(double initialGuess, double lowerBound, double upperBound)
        {
            InitialGuess = initialGuess;
            LowerBound = Math.Min(lowerBound, upperBound);
            UpperBound = Math.Max(lowerBound, upperBound);
        }
    }

    /// <summary>
    /// Shared settings and plumbing of the three minimisers. Each ComputeMin returns the best
    /// point found; if the method stops without converging, the best point it evaluated. The
    /// function is evaluated at that point last, so a model it drives is left there.
    /// </summary>
    public abstract class OptimizerBase
    {
        public double Tolerance { get; set; } = 1e-5;
        public int MaxFunEvaluations { get; set; } = 1000;

        double[] best;
        double bestValue;
        Func<double[], double> function;

        protected Func<Vector<double>, double> Track(Func<double[], double> f, Func<double[], double[]> project)
        {
            best = null;
            bestValue = double.PositiveInfinity;
            function = f;
            return v =>
            {
                var x = project(v.ToArray());
                var y = f(x);
                if (best == null || y < bestValue)
                {
                    best = x;
                    bestValue = y;
                }
                return y;
            };
        }

        protected double[] Run(Func<Vector<double>> minimize, double[] start, Func<double[], double[]> project)
        {
            double[] x;
            try
            {
                x = project(minimize().ToArray());
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception ex) when (ex is OptimizationException || ex is MathNet.Numerics.NonConvergenceException)
            {
                x = best ?? start;
            }
            function(x);
            return x;
        }

        protected static double[] Clamp(double[] x, OptBoundVariable[] vars)
        {
            return x.Select((v, i) => Math.Min(Math.Max(v, vars[i].LowerBound), vars[i].UpperBound)).ToArray();
        }

        protected static double[] Same(double[] x)
        {
            return x;
        }

        protected static Vector<double> V(double[] x)
        {
            return Vector<double>.Build.DenseOfArray(x);
        }

        /// <summary>
        /// Gradient-based minimisation of f over free variables.
        /// </summary>
        protected double[] ComputeMinGradient(Func<double[], double> f, Func<double[], double[]> g, OptVariable[] variables, int memory)
        {
            var x0 = variables.Select(v => v.InitialGuess).ToArray();
            var s = Scales(x0);
            Func<double[], double[]> unscale = u => u.Select((v, i) => v * s[i]).ToArray();
            var obj = ScaledObjective(f, g, s, unscale);
            var u0 = V(x0.Select((v, i) => v / s[i]).ToArray());
            return Run(() => new LimitedMemoryBfgsMinimizer(Tolerance, Tolerance, Tolerance, memory, MaxFunEvaluations).FindMinimum(obj, u0).MinimizingPoint, x0, unscale);
        }

        /// <summary>
        /// Gradient-based minimisation of f inside the variables' bounds.
        /// </summary>
        protected double[] ComputeMinGradient(Func<double[], double> f, Func<double[], double[]> g, OptBoundVariable[] variables)
        {
            var x0 = Clamp(variables.Select(v => v.InitialGuess).ToArray(), variables);
            var s = Scales(x0);
            Func<double[], double[]> project = u => Clamp(u.Select((v, i) => v * s[i]).ToArray(), variables);
            var obj = ScaledObjective(f, g, s, project);
            var lo = V(variables.Select((v, i) => v.LowerBound / s[i]).ToArray());
            var hi = V(variables.Select((v, i) => v.UpperBound / s[i]).ToArray());
            var u0 = V(x0.Select((v, i) => v / s[i]).ToArray());
            return Run(() => new BfgsBMinimizer(Tolerance, Tolerance, Tolerance, MaxFunEvaluations).FindMinimum(obj, lo, hi, u0).MinimizingPoint, x0, project);
        }

        /// <summary>
        /// The quasi-Newton methods start with unit steps, so each variable is divided by the size
        /// of its starting value (at least 1) and they work on numbers of order one.
        /// </summary>
        static double[] Scales(double[] x0)
        {
            return x0.Select(v => Math.Max(Math.Abs(v), 1.0)).ToArray();
        }

        /// <summary>
        /// f and its gradient g over scaled variables u (x = toX(u)); the gradient scales with s.
        /// </summary>
        IObjectiveFunction ScaledObjective(Func<double[], double> f, Func<double[], double[]> g, double[] s, Func<double[], double[]> toX)
        {
            var fv = Track(f, toX);
            return ObjectiveFunction.Gradient(fv, u => V(g(toX(u.ToArray())).Select((d, i) => d * s[i]).ToArray()));
        }
    }

    /// <summary>
    /// Nelder-Mead downhill simplex. The bounded form evaluates f only at points inside the
    /// bounds (trial points outside are moved onto the nearest bound).
    /// </summary>
    public class Simplex : OptimizerBase
    {
        public double[] ComputeMin(Func<double[], double> function, OptVariable[] variables)
        {
            var x0 = variables.Select(v => v.InitialGuess).ToArray();
            var fv = Track(function, Same);
            return Run(() => new NelderMeadSimplex(Tolerance, MaxFunEvaluations).FindMinimum(ObjectiveFunction.Value(fv), V(x0)).MinimizingPoint, x0, Same);
        }

        public double[] ComputeMin(Func<double[], double> function, OptBoundVariable[] variables)
        {
            Func<double[], double[]> project = x => Clamp(x, variables);
            var x0 = project(variables.Select(v => v.InitialGuess).ToArray());
            var fv = Track(function, project);
            return Run(() => new NelderMeadSimplex(Tolerance, MaxFunEvaluations).FindMinimum(ObjectiveFunction.Value(fv), V(x0)).MinimizingPoint, x0, project);
        }
    }

    /// <summary>
    /// Quasi-Newton BFGS; bounded problems use the box-constrained BFGS-B.
    /// </summary>
    public class L_BFGS_B : OptimizerBase
    {
        public double[] ComputeMin(Func<double[], double> function, Func<double[], double[]> gradient, OptVariable[] variables)
        {
            return ComputeMinGradient(function, gradient, variables, 5);
        }

        public double[] ComputeMin(Func<double[], double> function, Func<double[], double[]> gradient, OptBoundVariable[] variables)
        {
            return ComputeMinGradient(function, gradient, variables);
        }
    }

    /// <summary>
    /// Stands in for the truncated Newton method with a longer-memory L-BFGS (unbounded) or BFGS-B
    /// (bounded); both use the same function and gradient.
    /// </summary>
    public class TruncatedNewton : OptimizerBase
    {
        public double[] ComputeMin(Func<double[], double> function, Func<double[], double[]> gradient, OptVariable[] variables)
        {
            return ComputeMinGradient(function, gradient, variables, 20);
        }

        public double[] ComputeMin(Func<double[], double> function, Func<double[], double[]> gradient, OptBoundVariable[] variables)
        {
            return ComputeMinGradient(function, gradient, variables);
        }
    }
}
