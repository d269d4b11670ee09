// Engine stand-in: the sequential flowsheet solver. Feed streams are flashed from their spec, each
// unit operation is calculated once all its inlets are done (it calculates its outlets), recycle
// loops are iterated until the recycle block reports convergence, adjusts run as outer loops.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using PortableDTL;
using PortableDTL.DTL.SimulationObjects.Streams;
using PortableDTL.DTL.SimulationObjects.UnitOperations;
using PortableDTL.UnitOperations;
using PortableFlowsheetDrawing.GraphicObjects;
using PortableInterfaces;
using PortableInterfaces.Enums.GraphicObjects;
using PortableSharedClasses.Exceptions;

namespace PortableFlowsheetSolver
{
    /// <summary>What the solver is calculating (raised through CalculatingObject).</summary>
    public class CalculationArgs
    {
        public string Name { get; set; } = "";
        public string Tag { get; set; } = "";
        public ObjectType ObjectType { get; set; }
    }

    public static class FlowsheetSolver
    {
        public const int MaxRecycleIterations = 50;

        /// <summary>Raised (on the solver's thread) before each object is calculated.</summary>
        public static event Action<CalculationArgs> CalculatingObject;

        /// <summary>
        /// Solves the whole flowsheet. Throws OperationCanceledException when ct is cancelled, and an
        /// AggregateException whose inner exceptions carry Data["Object"] = the failing object's tag.
        /// </summary>
        public static void SolveFlowsheet(IFlowsheet fs, CancellationToken ct)
        {
            var objs = fs.SimulationObjects.Values.OfType<SimulationObjects_BaseClass>().Where(o => o.GraphicObject != null).ToList();
            var errors = new List<Exception>();
            foreach (var r in objs.OfType<Recycle>()) r.ResetIterations();

            Pass(fs, objs, ct, errors);
            if (errors.Count > 0 && PortableGlobalSettings.Settings.SolverBreakOnException) throw new AggregateException(errors);

            foreach (var adj in objs.OfType<Adjust>().Where(a => a.Active))
            {
                if (errors.Count > 0) break;
                ct.ThrowIfCancellationRequested();
                Raise(adj);
                try
                {
                    adj.SolveAdjust(() =>
                    {
                        var e2 = new List<Exception>();
                        Pass(fs, objs, ct, e2);
                        if (e2.Count > 0) throw e2[0];
                    });
                    adj.Calculate();
                }
                catch (OperationCanceledException) { throw; }
                catch (Exception ex)
                {
                    adj.Calculated = false;
                    adj.ErrorMessage = ex.Message;
                    errors.Add(Tagged(ex, adj));
                }
            }
            foreach (var adj in objs.OfType<Adjust>().Where(a => !a.Active)) { try { adj.Calculate(); } catch (Exception) { } }

            if (errors.Count > 0) throw new AggregateException(errors);
        }

        private static void Raise(SimulationObjects_BaseClass o)
        {
            CalculatingObject?.Invoke(new CalculationArgs { Name = o.Name, Tag = o.GraphicObject != null ? o.GraphicObject.Tag : o.Name, ObjectType = o.GraphicObject != null ? o.GraphicObject.ObjectType : ObjectType.GO_Invalid });
        }

        private static Exception Tagged(Exception ex, SimulationObjects_BaseClass o)
        {
            var tag = o.GraphicObject != null ? o.GraphicObject.Tag : o.Name;
            if (ex.Data["Object"] == null) ex.Data["Object"] = tag;
            var inner = ex.InnerException;
            while (inner != null) { if (inner.Data["Object"] == null) inner.Data["Object"] = tag; inner = inner.InnerException; }
            return ex;
        }

        private static bool IsRecycle(GraphicObject g) { return g.ObjectType == ObjectType.Recycle || g.ObjectType == ObjectType.OT_Reciclo; }

        private static bool IsStream(SimulationObjects_BaseClass o) { return o is MaterialStream || o is EnergyStream; }

        /// <summary>The object a stream receives from (its upstream unit operation), or null for a feed.</summary>
        private static GraphicObject Upstream(SimulationObjects_BaseClass s)
        {
            var ic = s.GraphicObject.InputConnectors;
            if (ic.Count == 0 || !ic[0].IsAttached || ic[0].AttachedConnector == null) return null;
            return ic[0].AttachedConnector.AttachedFrom;
        }

        /// <summary>Graphic objects feeding a unit operation (material and energy inlets).</summary>
        private static IEnumerable<GraphicObject> Sources(GraphicObject g)
        {
            foreach (var c in g.InputConnectors)
                if (c.IsAttached && c.AttachedConnector != null && c.AttachedConnector.AttachedFrom != null) yield return c.AttachedConnector.AttachedFrom;
            var e = g.EnergyConnector;
            if (e != null && e.IsAttached && e.AttachedConnector != null && e.AttachedConnector.AttachedFrom != null && e.AttachedConnector.AttachedFrom != g)
                yield return e.AttachedConnector.AttachedFrom;
        }

        /// <summary>Graphic objects a graphic sends to.</summary>
        private static IEnumerable<GraphicObject> Targets(GraphicObject g)
        {
            foreach (var c in g.OutputConnectors)
                if (c.IsAttached && c.AttachedConnector != null && c.AttachedConnector.AttachedTo != null) yield return c.AttachedConnector.AttachedTo;
            var e = g.EnergyConnector;
            if (e != null && e.IsAttached && e.AttachedConnector != null && e.AttachedConnector.AttachedFrom == g && e.AttachedConnector.AttachedTo != null)
                yield return e.AttachedConnector.AttachedTo;
        }

        private static void Downstream(GraphicObject start, HashSet<string> acc)
        {
            var stack = new Stack<GraphicObject>(Targets(start));
            while (stack.Count > 0)
            {
                var g = stack.Pop();
                if (!acc.Add(g.Name)) continue;
                foreach (var t in Targets(g)) stack.Push(t);
            }
        }

        /// <summary>One sequential pass over the flowsheet, iterating recycle loops.</summary>
        private static void Pass(IFlowsheet fs, List<SimulationObjects_BaseClass> objs, CancellationToken ct, List<Exception> errors)
        {
            var work = objs.Where(o => !(o is Adjust)).ToList();
            var byName = work.ToDictionary(o => o.Name);
            var done = new HashSet<string>();
            var failed = new HashSet<string>();
            foreach (var o in work) o.Calculated = false;
            foreach (var r in work.OfType<Recycle>()) r.ResetIterations();

            bool progress = true;
            while (progress)
            {
                progress = false;
                foreach (var o in work)
                {
                    if (done.Contains(o.Name) || failed.Contains(o.Name)) continue;
                    ct.ThrowIfCancellationRequested();
                    var g = o.GraphicObject;
                    if (IsStream(o))
                    {
                        var up = Upstream(o);
                        if (up != null && !IsRecycle(up))
                        {
                            // calculated by its unit operation
                            if (done.Contains(up.Name)) { done.Add(o.Name); progress = true; }
                            else if (failed.Contains(up.Name) || !byName.ContainsKey(up.Name)) failed.Add(o.Name);
                            continue;
                        }
                        if (up != null && done.Contains(up.Name)) { done.Add(o.Name); progress = true; continue; }
                        // feed stream (or a recycle's outlet before its first pass): flash from its spec
                        Raise(o);
                        try
                        {
                            if (o is MaterialStream ms) { ms.SyncCompounds(); ms.NormalizeOverallMoleComposition(); }
                            o.Calculate();
                            done.Add(o.Name);
                        }
                        catch (OperationCanceledException) { throw; }
                        catch (Exception ex)
                        {
                            o.Calculated = false; o.ErrorMessage = ex.Message;
                            errors.Add(Tagged(ex, o)); failed.Add(o.Name);
                        }
                        progress = true;
                        continue;
                    }
                    // unit operation: wait for every source
                    var srcs = Sources(g).ToList();
                    if (srcs.Any(s => failed.Contains(s.Name))) { failed.Add(o.Name); progress = true; continue; }
                    if (!srcs.All(s => done.Contains(s.Name) || !byName.ContainsKey(s.Name))) continue;
                    Raise(o);
                    try
                    {
                        o.Calculate();
                        o.Calculated = true; o.ErrorMessage = "";
                        done.Add(o.Name);
                        progress = true;
                        if (o is Recycle rec && !rec.Converged)
                        {
                            if (rec.IterationsTaken >= Math.Min(MaxRecycleIterations, Math.Max(1, rec.MaximumIterations)))
                                throw new GeneralDivergenceException("The recycle did not converge in " + rec.IterationsTaken + " iterations.");
                            // recalculate everything downstream of the recycle's outlet
                            var outlets = Targets(g).ToList();
                            var again = new HashSet<string>();
                            foreach (var t in outlets) Downstream(t, again);
                            foreach (var n in again) { done.Remove(n); failed.Remove(n); if (byName.ContainsKey(n)) byName[n].Calculated = false; }
                            foreach (var t in outlets) done.Add(t.Name);
                        }
                    }
                    catch (OperationCanceledException) { throw; }
                    catch (Exception ex)
                    {
                        o.Calculated = false; o.ErrorMessage = ex.Message;
                        errors.Add(Tagged(ex, o)); failed.Add(o.Name);
                        progress = true;
                    }
                }
            }
            // streams computed by their unit operation are calculated when it is
            foreach (var o in work)
            {
                if (done.Contains(o.Name)) o.Calculated = true;
                else if (!failed.Contains(o.Name) && !IsStream(o))
                    errors.Add(Tagged(new UnitOperationCalculationException("The object could not be calculated: an inlet is missing or is part of an unresolved loop."), o));
            }
        }
    }
}
