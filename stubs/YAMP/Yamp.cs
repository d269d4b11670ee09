// Stands in for the YAMP expression parser (YAMP.Parser, Value, ScalarValue, YAMP.Exceptions).
// Parsing and evaluation are handed on to NCalc; only scalar expressions are supported.
using System;
using System.Collections.Generic;
using NCalc;

namespace YAMP
{
    /// <summary>
    /// Base of every value the parser takes or returns.
    /// </summary>
    public abstract class Value
    {
    }

    /// <summary>
    /// A real number.
    /// </summary>
    public class ScalarValue : YAMP.Value
    {
        public double Value { get; set; }

        public ScalarValue(double value)
        {
            Value = value;
        }

        public override string ToString()
        {
            return Value.ToString(System.Globalization.CultureInfo.InvariantCulture);
        }
    }

    /// <summary>
    /// Evaluates math expressions such as "2*x^2 + sqrt(y)" with named scalar variables.
    /// Operators + - * / ^ and parentheses; functions sin, cos, tan, asin, acos, atan, exp,
    /// log (natural), ln, log10, sqrt, pow, abs; constants pi and e.
    /// </summary>
    public class Parser
    {
        public Value Evaluate(string expression, Dictionary<string, Value> variables)
        {
            if (string.IsNullOrWhiteSpace(expression)) throw new Exceptions.YAMPParseError("empty expression");
            // YAMP writes powers with ^, which NCalc reads as exclusive or.
            var e = new Expression(expression.Replace("^", "**"), ExpressionOptions.IgnoreCaseAtBuiltInFunctions);
            e.Parameters["pi"] = Math.PI;
            e.Parameters["e"] = Math.E;
            if (variables != null)
            {
                foreach (var kv in variables)
                {
                    if (kv.Value is ScalarValue s) e.Parameters[kv.Key] = s.Value;
                }
            }
            AddFunction(e, "sin", Math.Sin);
            AddFunction(e, "cos", Math.Cos);
            AddFunction(e, "tan", Math.Tan);
            AddFunction(e, "asin", Math.Asin);
            AddFunction(e, "acos", Math.Acos);
            AddFunction(e, "atan", Math.Atan);
            AddFunction(e, "exp", Math.Exp);
            AddFunction(e, "log", Math.Log);
            AddFunction(e, "ln", Math.Log);
            AddFunction(e, "log10", Math.Log10);
            AddFunction(e, "sqrt", Math.Sqrt);
            AddFunction(e, "abs", Math.Abs);
            e.Functions["pow"] = args => Math.Pow(Convert.ToDouble(args.Evaluate(0)), Convert.ToDouble(args.Evaluate(1)));
            object result;
            try
            {
                result = e.Evaluate();
            }
            catch (Exception ex)
            {
                throw new Exceptions.YAMPParseError(ex.Message, ex);
            }
            if (result is bool b) return new ScalarValue(b ? 1.0 : 0.0);
            try
            {
                return new ScalarValue(Convert.ToDouble(result, System.Globalization.CultureInfo.InvariantCulture));
            }
            catch (Exception ex)
            {
                throw new Exceptions.YAMPParseError("the expression does not give a number", ex);
            }
        }

        static void AddFunction(Expression e, string name, Func<double, double> f)
        {
            e.Functions[name] = args => f(Convert.ToDouble(args.Evaluate(0)));
        }
    }
}

namespace YAMP.Exceptions
{
    /// <summary>
    /// Raised when an expression cannot be parsed or evaluated.
    /// </summary>
    public class YAMPParseError : Exception
    {
        public YAMPParseError(string message) : base(message) { }

        public YAMPParseError(string message, Exception inner) : base(message, inner) { }
    }
}
