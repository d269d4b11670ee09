// The Device (stand-in for the phone's user): one run of the app over a data folder, driven by
// text commands (see README / GUIDE "Build and start"). Used by Program and by the tests.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Xml.Linq;
using Android.App;
using Android.Graphics;
using Android.Views;
using Android.Widget;
using AndroidHUD;
using Xamarin.Essentials;

namespace Device
{
    public sealed class Session : IDisposable
    {
        private readonly List<View> numbered = new List<View>();
        private readonly HashSet<Activity> seen = new HashSet<Activity>();
        private long clock = Environment.TickCount64;

        public Session(string dataDir = null)
        {
            DataDir = Path.GetFullPath(dataDir ?? Path.Combine(Path.GetTempPath(), "device-" + Guid.NewGuid().ToString("N").Substring(0, 8)));
        }

        public string DataDir { get; }

        /// <summary>How long a command may keep the phone busy before its output is taken anyway.</summary>
        public TimeSpan IdleTimeout { get; } = TimeSpan.FromSeconds(30);

        /// <summary>Launches the app's MainLauncher activity and returns what the start printed.</summary>
        public string Start()
        {
            Directory.CreateDirectory(DataDir);
            Phone.DataDir = DataDir;
            Environment.SetEnvironmentVariable("HOME", DataDir);
            // .NET on Unix answers SpecialFolder.Personal/MyDocuments with $HOME/Documents, and "" (so
            // paths under the working folder) while that folder is missing; the phone's personal folder always exists.
            Directory.CreateDirectory(Path.Combine(DataDir, "Documents"));
            Phone.TakeLog();
            Phone.BeginCommand();
            var launcher = Phone.LaunchMainLauncher(Assembly.Load("LanleFen"));
            var sb = new StringBuilder();
            WaitIdle(sb, TimeSpan.FromTicks(IdleTimeout.Ticks * 2));
            // a NoHistory launcher is a splash screen: the start ends when it has handed over
            var end = DateTime.UtcNow + IdleTimeout;
            while (launcher.GetCustomAttribute<ActivityAttribute>().NoHistory && Phone.TopActivity?.GetType() == launcher && DateTime.UtcNow < end) WaitIdle(sb, IdleTimeout);
            return sb.ToString();
        }

        /// <summary>Runs one command line and returns what it printed.</summary>
        public string Run(string line)
        {
            var sb = new StringBuilder();
            line = line.Trim();
            int space = line.IndexOf(' ');
            string verb = space < 0 ? line : line.Substring(0, space);
            string rest = space < 0 ? "" : line.Substring(space + 1).Trim();
            Phone.BeginCommand();
            Func<string> report = null;
            try
            {
                switch (verb)
                {
                    case "": case "quit": return "";
                    case "screen": report = Screen; break;
                    case "prefs": report = Prefs; break;
                    case "snap": report = () => Snap(rest); break;
                    case "tap": OnUi(() => Tap(Find(rest))); break;
                    case "long": OnUi(() => LongPress(Find(rest))); break;
                    case "type": { var (v, text) = Split(rest); OnUi(() => TypeText(Find(v), text)); break; }
                    case "select": { var (v, item) = Split(rest); OnUi(() => Select(Find(v), item)); break; }
                    case "check": OnUi(() => Check(Find(rest))); break;
                    case "button": OnUi(() => PressButton(rest)); break;
                    case "back": Back(); break;
                    case "canvas":
                        {
                            bool hold = rest.EndsWith(" long");
                            if (hold) rest = rest.Substring(0, rest.Length - 5);
                            var p = Numbers(rest, rest.Split(' ', StringSplitOptions.RemoveEmptyEntries).Length > 2 ? 4 : 2);
                            OnUi(() => CanvasTap(p, hold));
                            break;
                        }
                    case "drag": Drag(rest); break;
                    case "pick": Pick(rest); break;
                    case "hud": OnUi(() => { if (!AndHUD.Shared.Touch()) throw new DeviceException("no HUD is showing"); }); break;
                    case "snackbar": OnUi(() => { if (Phone.LastSnackbar == null || !Phone.LastSnackbar.PressAction()) throw new DeviceException("no snackbar action"); }); break;
                    default: throw new DeviceException("unknown command " + verb);
                }
            }
            catch (Exception ex)
            {
                sb.AppendLine("error: " + Describe(ex));
            }
            WaitIdle(sb, IdleTimeout);
            if (report != null)
            {
                try
                {
                    sb.Append(report());
                }
                catch (Exception ex)
                {
                    sb.AppendLine("error: " + Describe(ex));
                }
            }
            return sb.ToString();
        }

        /// <summary>Closes the app: dialogs, HUD, pickers and every activity.</summary>
        public void Dispose()
        {
            FilePicker.Answer(null);
            Phone.NextPick = null;
            AndHUD.Shared.Dismiss(null);
            for (int i = 0; i < 20; i++)
            {
                Phone.Invoke(() =>
                {
                    List<Dialog> showing;
                    lock (Phone.Dialogs) showing = Phone.Dialogs.ToList();
                    foreach (var d in showing) d.Dismiss();
                });
                var top = Phone.TopActivity;
                if (top == null) break;
                Phone.Invoke(top.Finish);
                Phone.RunUntilIdle(TimeSpan.FromSeconds(5));
            }
            Phone.Reset();
            // On the phone the run's process ends here, and with it the backup timer MainActivity.SetupBackup starts.
            // In one test process that timer would go on purging and writing the next run's backup folder (the
            // personal folder is read when it fires), so each run's timer body is held off by the flag it checks.
            foreach (var a in seen) a.GetType().GetField("backupbusy", BindingFlags.NonPublic | BindingFlags.Instance)?.SetValue(a, true);
        }

        private void WaitIdle(StringBuilder sb, TimeSpan timeout)
        {
            bool idle = Phone.RunUntilIdle(timeout);
            if (Phone.TopActivity != null) seen.Add(Phone.TopActivity);
            foreach (var l in Phone.TakeLog()) sb.AppendLine(OneLine(l));
            if (!idle) sb.AppendLine("busy: the phone is still working");
        }

        private static void OnUi(Action action) => Phone.Invoke(action);

        private static string Describe(Exception ex)
        {
            while ((ex is TargetInvocationException || ex is AggregateException) && ex.InnerException != null) ex = ex.InnerException;
            return ex is DeviceException ? ex.Message : ex.GetType().Name + ": " + ex.Message;
        }

        private static string OneLine(string s) => (s ?? "").Replace("\r", "").Replace("\n", "\\n");

        /// <summary>One line of at most 400 characters (long texts such as policies are cut).</summary>
        private static string Short(string s)
        {
            s = OneLine(s);
            return s.Length <= 400 ? s : s.Substring(0, 400) + "...";
        }

        // ---- finding views ----

        /// <summary>The top window's root: the topmost dialog's view, else the activity's content.</summary>
        private static View TopRoot(out Dialog dialog)
        {
            lock (Phone.Dialogs) dialog = Phone.Dialogs.LastOrDefault();
            return dialog != null ? dialog.View : Phone.TopActivity?.ContentRoot;
        }

        /// <summary>V: @idname, #n from the last screen, or a label/text (a row's label finds its editor).</summary>
        private View Find(string v)
        {
            if (v.Length > 1 && v.StartsWith("\"") && v.EndsWith("\"")) v = v.Substring(1, v.Length - 2);
            if (v.Length == 0) throw new DeviceException("which view?");
            var root = TopRoot(out var dialog);
            if (v.StartsWith("#") && int.TryParse(v.Substring(1), out int n))
            {
                if (n < 1 || n > numbered.Count) throw new DeviceException("no view " + v + " in the last screen");
                return numbered[n - 1];
            }
            if (root == null) throw new DeviceException(dialog != null ? "the top dialog shows only a message and buttons" : "nothing is showing");
            var views = root.Descendants().ToList();
            if (v.StartsWith("@"))
            {
                int id = Phone.IdOf(v.Substring(1));
                if (id == -1) throw new DeviceException("no id " + v);
                var match = views.Where(x => x.Id == id).ToList();
                if (match.Count == 0) throw new DeviceException(v + " is not in the top window");
                return match.FirstOrDefault(x => x.IsShown) ?? match[0];
            }
            var shown = views.Where(x => x.IsShown).ToList();
            var found = shown.FirstOrDefault(x => x is TextView t && t.Text == v)
                ?? shown.FirstOrDefault(x => x is TextView t && string.Equals(t.Text.Trim(), v, StringComparison.OrdinalIgnoreCase))
                ?? shown.FirstOrDefault(x => x is TextView t && string.Equals(t.Hint, v, StringComparison.OrdinalIgnoreCase))
                ?? shown.FirstOrDefault(x => x is ImageView && string.Equals(x.Tag?.ToString(), v, StringComparison.OrdinalIgnoreCase))
                ?? shown.FirstOrDefault(x => x is TextView t && t.Text.StartsWith(v, StringComparison.OrdinalIgnoreCase));
            if (found == null) throw new DeviceException("no view shows \"" + v + "\"");
            if (found.GetType() == typeof(TextView)) return EditorOf(found) ?? found;
            return found;
        }

        private static bool IsEditor(View x) => x is EditText || x is Spinner || x is CompoundButton;

        /// <summary>The first editor after the label among its parent's (or grandparent's) children.</summary>
        private static View EditorOf(View label)
        {
            View item = label;
            for (int level = 0; level < 2 && item.Parent is ViewGroup parent; level++, item = parent)
            {
                bool after = false;
                for (int i = 0; i < parent.ChildCount; i++)
                {
                    var child = parent.GetChildAt(i);
                    if (child == item) { after = true; continue; }
                    if (!after) continue;
                    var editor = child.Descendants().FirstOrDefault(x => IsEditor(x) && x.IsShown);
                    if (editor != null) return editor;
                }
            }
            return null;
        }

        private static void CheckUsable(View view)
        {
            if (!view.IsShown) throw new DeviceException("the view is not shown");
            if (!view.Enabled) throw new DeviceException("the view is disabled");
        }

        // ---- gestures ----

        private MotionEvent Event(long down, long time, MotionEventActions action, float x, float y) => MotionEvent.Obtain(down, time, action, x, y);

        private long NextGesture() => clock += 1000;

        private void Tap(View view)
        {
            CheckUsable(view);
            for (View item = view; item.Parent is View parent; item = parent)
            {
                if (parent is ListView list)
                {
                    int index = Enumerable.Range(0, list.ChildCount).First(i => list.GetChildAt(i) == item);
                    if (!list.PerformItemClick(index)) throw new DeviceException("nothing handles a tap on that row");
                    return;
                }
            }
            if (view is AdapterView) throw new DeviceException("use select for a spinner or list");
            float x = Math.Max(1, view.Width) / 2f, y = Math.Max(1, view.Height) / 2f;
            long t = NextGesture();
            bool consumed = view.DispatchTouch(Event(t, t, MotionEventActions.Down, x, y));
            consumed = view.DispatchTouch(Event(t, t + 50, MotionEventActions.Up, x, y)) || consumed;
            if (!consumed && !view.PerformClick()) throw new DeviceException("nothing handles a tap there");
        }

        private void LongPress(View view)
        {
            CheckUsable(view);
            float x = Math.Max(1, view.Width) / 2f, y = Math.Max(1, view.Height) / 2f;
            long t = NextGesture();
            bool touched = view.DispatchTouch(Event(t, t, MotionEventActions.Down, x, y));
            if (touched) view.DispatchTouch(Event(t, t + 600, MotionEventActions.Up, x, y));
            bool longClicked = view.PerformLongClick();
            if (!touched && !longClicked) throw new DeviceException("nothing handles a long press there");
        }

        private static void TypeText(View view, string text)
        {
            CheckUsable(view);
            if (!(view is TextView tv) || view is Button) throw new DeviceException("not a text field");
            tv.Text = text;
        }

        private static void Check(View view)
        {
            CheckUsable(view);
            if (!(view is CompoundButton cb)) throw new DeviceException("not a check box");
            cb.Toggle();
        }

        private static void Select(View view, string item)
        {
            CheckUsable(view);
            switch (view)
            {
                case Spinner spinner:
                    {
                        var adapter = spinner.Adapter ?? throw new DeviceException("the spinner has no items");
                        spinner.SetSelection(Position(item, adapter.Count, i => adapter.GetItem(i)?.ToString()));
                        break;
                    }
                case ListView list:
                    {
                        var adapter = list.Adapter ?? throw new DeviceException("the list has no items");
                        if (!list.PerformItemClick(Position(item, adapter.Count, i => adapter.GetItem(i)?.ToString())))
                            throw new DeviceException("nothing handles a tap on that row");
                        break;
                    }
                case NumberPicker picker:
                    picker.ChangeValue(int.Parse(item, CultureInfo.InvariantCulture));
                    break;
                default:
                    throw new DeviceException("not a spinner, list or number picker");
            }
        }

        /// <summary>N (a position) or the item's text.</summary>
        private static int Position(string item, int count, Func<int, string> text)
        {
            var items = Enumerable.Range(0, count).Select(text).ToList();
            int pos = items.IndexOf(item);
            if (pos < 0) pos = items.FindIndex(s => string.Equals(s?.Trim(), item, StringComparison.OrdinalIgnoreCase));
            if (pos < 0 && int.TryParse(item, NumberStyles.Integer, CultureInfo.InvariantCulture, out int n) && n >= 0 && n < count) pos = n;
            if (pos < 0) throw new DeviceException("no item \"" + item + "\" (" + string.Join(" | ", items) + ")");
            return pos;
        }

        private static void PressButton(string which)
        {
            Dialog top;
            lock (Phone.Dialogs) top = Phone.Dialogs.LastOrDefault();
            if (top == null) throw new DeviceException("no dialog is showing");
            int code = which switch { "positive" => -1, "negative" => -2, "neutral" => -3, _ => 0 };
            if (code == 0 && top is AlertDialog ad)
            {
                code = new[] { -1, -2, -3 }.FirstOrDefault(c => string.Equals(ad.GetButtonText(c), which, StringComparison.OrdinalIgnoreCase));
            }
            if (code == 0 || !top.PressButton(code)) throw new DeviceException("the dialog has no " + which + " button");
        }

        private static void Back()
        {
            if (FilePicker.Answer(null)) return;
            Phone.Back();
        }

        private static void Pick(string path)
        {
            if (path.Length == 0) throw new DeviceException("pick which file?");
            string full = Path.GetFullPath(path);
            if (Phone.AnswerPending(full)) return;
            if (FilePicker.Answer(full)) return;
            Phone.NextPick = full;
            Phone.AddLog("picker: next answer " + full);
        }

        // ---- the flowsheet canvas ----

        /// <summary>The flowsheet view (the child of @inviewlayout) of the top activity.</summary>
        private static View Canvas()
        {
            var root = Phone.TopActivity?.ContentRoot ?? throw new DeviceException("no activity");
            int id = Phone.IdOf("inviewlayout");
            if (!(root.FindViewById(id) is ViewGroup layout) || layout.ChildCount == 0) throw new DeviceException("no flowsheet canvas");
            return layout.GetChildAt(layout.ChildCount - 1);
        }

        /// <summary>The canvas's surface: its public fsurface, else the first public field whose value has a Zoom; null when none.</summary>
        private static object Surface(View canvas)
        {
            return Member(canvas, "fsurface") ?? canvas.GetType().GetFields(BindingFlags.Public | BindingFlags.Instance)
                .Select(f => f.GetValue(canvas)).FirstOrDefault(v => v != null && Member(v, "Zoom") != null);
        }

        /// <summary>The canvas surface's zoom, 1 when unknown.</summary>
        private static float Zoom(View canvas)
        {
            object surface = Surface(canvas);
            object zoom = surface == null ? null : Member(surface, "Zoom");
            return zoom == null ? 1f : Convert.ToSingle(zoom, CultureInfo.InvariantCulture);
        }

        private static object Member(object o, string name)
        {
            var t = o.GetType();
            var f = t.GetField(name, BindingFlags.Public | BindingFlags.Instance);
            if (f != null) return f.GetValue(o);
            return t.GetProperty(name, BindingFlags.Public | BindingFlags.Instance)?.GetValue(o);
        }

        private static void NoDialog()
        {
            lock (Phone.Dialogs)
            {
                if (Phone.Dialogs.Count > 0) throw new DeviceException("a dialog is showing");
            }
        }

        /// <summary>canvas X Y: a tap; canvas X Y X2 Y2: press at X Y, move to X2 Y2 and release there; "long" at the end holds the press 600 ms.</summary>
        private void CanvasTap(float[] p, bool hold)
        {
            NoDialog();
            var canvas = Canvas();
            float zoom = Zoom(canvas);
            long t = NextGesture();
            float x = p[p.Length - 2] * zoom, y = p[p.Length - 1] * zoom;
            canvas.DispatchTouch(Event(t, t, MotionEventActions.Down, p[0] * zoom, p[1] * zoom));
            if (p.Length > 2) canvas.DispatchTouch(Event(t, t + 50, MotionEventActions.Move, x, y));
            canvas.DispatchTouch(Event(t, t + (hold ? 600 : 100), MotionEventActions.Up, x, y));
        }

        /// <summary>drag V X Y: the palette button is pulled upwards (starting a drag) and dropped on the canvas.</summary>
        private void Drag(string rest)
        {
            int cut = rest.TrimEnd().LastIndexOf(' ');
            cut = cut > 0 ? rest.Substring(0, cut).TrimEnd().LastIndexOf(' ') : -1;
            if (cut <= 0) throw new DeviceException("usage: drag V X Y");
            var p = Numbers(rest.Substring(cut + 1), 2);
            string v = rest.Substring(0, cut).Trim();
            View canvas = null;
            float zoom = 1;
            OnUi(() =>
            {
                NoDialog();
                var button = Find(v);
                CheckUsable(button);
                canvas = Canvas();
                zoom = Zoom(canvas);
                // The finger goes down mid-button and moves up, 10 px above the button's top.
                float x = Math.Max(1, button.Width) / 2f, y = Math.Max(20, button.Height) / 2f;
                long t = NextGesture();
                button.DispatchTouch(Event(t, t, MotionEventActions.Down, x, y));
                button.DispatchTouch(Event(t, t + 100, MotionEventActions.Move, x, -y - 10));
                if (Phone.DragClip == null) throw new DeviceException("the view started no drag");
                button.DispatchTouch(Event(t, t + 150, MotionEventActions.Cancel, x, -y - 10));
            });
            Phone.DropTarget = canvas;
            try
            {
                Phone.Drop(p[0] * zoom, p[1] * zoom);
            }
            finally
            {
                Phone.DropTarget = null;
            }
        }

        private string Snap(string file)
        {
            if (file.Length == 0) throw new DeviceException("snap to which file?");
            string full = Path.GetFullPath(file);
            string size = null;
            OnUi(() =>
            {
                var bitmap = Canvas().GetDrawingCache(true);
                using (var fs = new FileStream(full, FileMode.Create))
                {
                    bitmap.Compress(Bitmap.CompressFormat.Png, 100, fs);
                }
                size = bitmap.Width + "x" + bitmap.Height;
            });
            return "snap: " + full + " " + size + Environment.NewLine;
        }

        // ---- reports ----

        private string Prefs()
        {
            var sb = new StringBuilder();
            string dir = Path.Combine(DataDir, "shared_prefs");
            if (!Directory.Exists(dir)) return "prefs: none" + Environment.NewLine;
            foreach (var file in Directory.GetFiles(dir, "*.xml").OrderBy(f => f))
            {
                string store = Path.GetFileNameWithoutExtension(file);
                foreach (var e in XDocument.Load(file).Root.Elements())
                {
                    string value = (string)e.Attribute("value") ?? e.Value;
                    sb.AppendLine(store + ": " + (string)e.Attribute("name") + " = " + OneLine(value));
                }
            }
            return sb.ToString();
        }

        private string Screen()
        {
            var sb = new StringBuilder();
            OnUi(() =>
            {
                numbered.Clear();
                var root = TopRoot(out var dialog);
                if (dialog != null)
                {
                    sb.AppendLine("dialog: " + OneLine(dialog.Title));
                    if (dialog is AlertDialog ad)
                    {
                        if (!string.IsNullOrEmpty(ad.Message)) sb.AppendLine("message: " + Short(ad.Message));
                        var buttons = new[] { (-1, "positive"), (-2, "negative"), (-3, "neutral") }
                            .Where(b => ad.GetButtonText(b.Item1) != null)
                            .Select(b => b.Item2 + " \"" + ad.GetButtonText(b.Item1) + "\"");
                        string list = string.Join(", ", buttons);
                        if (list.Length > 0) sb.AppendLine("buttons: " + list);
                    }
                }
                else
                {
                    var activity = Phone.TopActivity;
                    sb.AppendLine("activity: " + (activity == null ? "none" : activity.GetType().Name));
                }
                string hud = AndHUD.Shared.CurrentText;
                if (hud != null) sb.AppendLine("hud: " + OneLine(hud));
                if (root != null) List(root, 0, sb);
            });
            return sb.ToString();
        }

        private void List(View view, int depth, StringBuilder sb)
        {
            var group = view as ViewGroup;
            bool hidden = view.Visibility != ViewStates.Visible;
            // Plain containers (no id, no text) are not listed; their children are shown in their place.
            bool plain = group != null && !(group is AdapterView) && !(group is NumberPicker) && view.Id == -1 && !hidden
                && view.GetType().Namespace == typeof(LinearLayout).Namespace;
            if (!plain)
            {
                numbered.Add(view);
                sb.Append(new string(' ', depth * 2)).Append('#').Append(numbered.Count).Append(' ').Append(view.GetType().Name);
                string id = view.Id == -1 ? null : Phone.IdName(view.Id);
                if (id != null) sb.Append(" @").Append(id);
                sb.Append(Details(view));
                if (!view.Enabled) sb.Append(" [disabled]");
                if (view.Alpha < 1f) sb.Append(" [alpha " + view.Alpha.ToString("0.##", CultureInfo.InvariantCulture) + "]");
                if (view.Visibility == ViewStates.Gone) sb.Append(" [gone]");
                if (view.Visibility == ViewStates.Invisible) sb.Append(" [invisible]");
                sb.AppendLine();
                depth++;
            }
            if (group == null || hidden) return;
            for (int i = 0; i < group.ChildCount; i++) List(group.GetChildAt(i), depth, sb);
        }

        private static string Details(View view)
        {
            string Quote(string s) => " \"" + Short(s) + "\"";
            switch (view)
            {
                case CompoundButton cb:
                    return (cb.Checked ? " [x]" : " [ ]") + Quote(cb.Text);
                case EditText et:
                    return Quote(et.Text) + (string.IsNullOrEmpty(et.Hint) ? "" : " hint" + Quote(et.Hint));
                case TextView tv:
                    return Quote(tv.Text);
                case Spinner sp:
                    return sp.SelectedItemPosition < 0 ? " = (none)" : " =" + Quote(sp.DisplayText) + " (" + sp.SelectedItemPosition + " of " + (sp.Adapter?.Count ?? 0) + ")";
                case NumberPicker np:
                    return " = " + np.Value + " (" + np.MinValue + ".." + np.MaxValue + ")";
                case ImageView iv:
                    return iv.Tag == null ? "" : " tag" + Quote(iv.Tag.ToString());
                case OxyPlot.Xamarin.Android.PlotView pv:
                    return pv.Model == null ? " (no chart)" : Quote(pv.Model.Title) + string.Concat(pv.Model.Series.Select(SeriesText));
                default:
                    return Objects(view);
            }
        }

        /// <summary>A flowsheet canvas's objects: each one's tag and the drawing point at its centre, as "canvas X Y" takes it.</summary>
        private static string Objects(View view)
        {
            if (!(Surface(view) is object surface) || !(Member(surface, "DrawingObjects") is System.Collections.IEnumerable objects)) return "";
            int At(object o, string name) => Convert.ToInt32(Member(o, name), CultureInfo.InvariantCulture);
            return string.Join(",", objects.Cast<object>().Select(o => " " + Member(o, "Tag") + " ("
                + (At(o, "X") + At(o, "Width") / 2) + ", " + (At(o, "Y") + At(o, "Height") / 2) + ")"));
        }

        /// <summary>A chart series as the eye takes it in: title, points, first and last, and whether y only rises or only falls.</summary>
        private static string SeriesText(OxyPlot.Series.Series s)
        {
            var pts = s is OxyPlot.Series.DataPointSeries d ? d.Points.Select(p => (p.X, p.Y)).ToList()
                : s is OxyPlot.Series.ScatterSeries sc ? sc.Points.Select(p => (p.X, p.Y)).ToList() : new List<(double X, double Y)>();
            string P((double X, double Y) p) => "(" + p.X.ToString("G5", CultureInfo.InvariantCulture) + ", " + p.Y.ToString("G5", CultureInfo.InvariantCulture) + ")";
            var dy = pts.Skip(1).Select((p, i) => p.Y - pts[i].Y).ToList();
            string trend = dy.Count == 0 ? "" : dy.All(v => v > 0) ? ", y rising" : dy.All(v => v < 0) ? ", y falling" : "";
            return " | " + s.Title + ": " + pts.Count + " points" + (pts.Count == 0 ? "" : " " + P(pts[0])) + (pts.Count > 1 ? " .. " + P(pts[pts.Count - 1]) : "") + trend;
        }

        private static (string, string) Split(string rest)
        {
            rest = rest.Trim();
            if (rest.StartsWith("\""))
            {
                int end = rest.IndexOf('"', 1);
                if (end < 0) throw new DeviceException("missing closing quote");
                return (rest.Substring(1, end - 1), rest.Substring(end + 1).Trim());
            }
            int space = rest.IndexOf(' ');
            return space < 0 ? (rest, "") : (rest.Substring(0, space), rest.Substring(space + 1));
        }

        private static float[] Numbers(string text, int count)
        {
            var parts = text.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            if (parts.Length != count) throw new DeviceException("expected " + count + " numbers");
            return parts.Select(s => float.Parse(s, CultureInfo.InvariantCulture)).ToArray();
        }
    }

    /// <summary>A command the Device cannot carry out (printed as "error: message").</summary>
    public sealed class DeviceException : Exception
    {
        public DeviceException(string message) : base(message)
        {
        }
    }
}
