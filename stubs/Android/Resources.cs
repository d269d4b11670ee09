// Phone stand-in: resources — the framework R constants, the app's Resource class and values/*.xml,
// and the layout inflater that builds views from Resources/layout/*.xml beside the app.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using Android.App;
using Android.Content;
using Android.Util;
using Android.Widget;

namespace Android
{
    /// <summary>The framework resources the app names.</summary>
    public sealed class Resource
    {
        public sealed class Id
        {
            public const int Text1 = 16908308;
        }

        public sealed class Layout
        {
            public const int SimpleListItem1 = 17367043;
            public const int SimpleSpinnerItem = 17367048;
            public const int SimpleSpinnerDropDownItem = 17367049;
        }

        public sealed class Drawable
        {
            public const int IcDialogAlert = 17301543;
        }

        public sealed class Style
        {
            public const int ThemeNoTitleBar = 16973830;
        }
    }
}

namespace Android.App
{
    public static partial class Phone
    {
        /// <summary>The name of an id in the app's Resource.Id class, or null.</summary>
        public static string IdName(int id) => ResourceTable.NameOf("id", id);

        /// <summary>The value of Resource.Id.NAME, or -1.</summary>
        public static int IdOf(string name) => ResourceTable.IdOf("id", name);
    }
}

namespace Android.Content
{
    /// <summary>
    /// The app's Resource class (nested Layout, Id, Array, String, ...: int constants) read by
    /// reflection, and the strings and string arrays of Resources/values/*.xml.
    /// </summary>
    internal static class ResourceTable
    {
        private static readonly object gate = new object();
        private static Dictionary<string, Dictionary<int, string>> names;
        private static Dictionary<string, Dictionary<string, int>> ids;
        private static Dictionary<string, string> strings;
        private static Dictionary<string, string[]> arrays;

        internal static string BaseDir => AppContext.BaseDirectory;

        private static void LoadClass()
        {
            lock (gate)
            {
                if (names != null) return;
                var candidates = (Phone.AppAssembly != null ? new[] { Phone.AppAssembly } : new Assembly[0])
                    .Concat(AppDomain.CurrentDomain.GetAssemblies().Where(a => !a.IsDynamic && a != typeof(ResourceTable).Assembly));
                Type resource = null;
                foreach (var a in candidates)
                {
                    Type[] types;
                    try { types = a.GetTypes(); }
                    catch (ReflectionTypeLoadException ex) { types = ex.Types.Where(t => t != null).ToArray(); }
                    resource = types.FirstOrDefault(t => t.Name == "Resource" && t.GetNestedType("Layout") != null);
                    if (resource != null) break;
                }
                if (resource == null) throw new InvalidOperationException("No Resource class with a nested Layout class is loaded.");
                var n = new Dictionary<string, Dictionary<int, string>>();
                var i = new Dictionary<string, Dictionary<string, int>>();
                foreach (var nested in resource.GetNestedTypes())
                {
                    string kind = nested.Name.ToLowerInvariant();
                    var byId = n[kind] = new Dictionary<int, string>();
                    var byName = i[kind] = new Dictionary<string, int>();
                    foreach (var f in nested.GetFields(BindingFlags.Public | BindingFlags.Static).Where(f => f.FieldType == typeof(int)))
                    {
                        int value = (int)f.GetValue(null);
                        if (!byId.ContainsKey(value)) byId[value] = f.Name;
                        byName[f.Name] = value;
                    }
                }
                ids = i;
                names = n;
            }
        }

        internal static string NameOf(string kind, int id)
        {
            LoadClass();
            return names.TryGetValue(kind, out var d) && d.TryGetValue(id, out var name) ? name : null;
        }

        internal static int IdOf(string kind, string name)
        {
            LoadClass();
            return ids.TryGetValue(kind, out var d) && d.TryGetValue(name, out var id) ? id : -1;
        }

        private static void LoadValues()
        {
            lock (gate)
            {
                if (strings != null) return;
                var s = new Dictionary<string, string>();
                var a = new Dictionary<string, string[]>();
                string dir = Path.Combine(BaseDir, "Resources", "values");
                var files = Directory.Exists(dir) ? Directory.GetFiles(dir, "*.xml") : new string[0];
                foreach (var file in files)
                {
                    foreach (var e in XDocument.Load(file).Root.Elements())
                    {
                        string name = (string)e.Attribute("name");
                        if (e.Name.LocalName == "string") s[name] = e.Value;
                        else if (e.Name.LocalName == "string-array" || e.Name.LocalName == "array") a[name] = e.Elements("item").Select(x => x.Value).ToArray();
                    }
                }
                arrays = a;
                strings = s;
            }
        }

        internal static string GetString(string name)
        {
            LoadValues();
            if (!strings.TryGetValue(name, out var raw)) throw new Android.Content.Res.Resources.NotFoundException("String resource " + name);
            return Resolve(raw);
        }

        internal static string[] GetStringArray(string name)
        {
            LoadValues();
            if (!arrays.TryGetValue(name, out var raw)) throw new Android.Content.Res.Resources.NotFoundException("Array resource " + name);
            return raw.Select(Resolve).ToArray();
        }

        /// <summary>A resource value as Android shows it: @string/x resolved, quotes dropped, escapes undone.</summary>
        internal static string Resolve(string value)
        {
            if (value == null) return null;
            if (value.StartsWith("@string/")) return GetString(value.Substring(8));
            value = value.Trim();
            if (value.Length >= 2 && value[0] == '"' && value[value.Length - 1] == '"') value = value.Substring(1, value.Length - 2);
            return Regex.Replace(value, @"\\(.)", m => m.Groups[1].Value == "n" ? "\n" : m.Groups[1].Value == "t" ? "\t" : m.Groups[1].Value);
        }
    }
}

namespace Android.Views
{
    /// <summary>The attributes of one layout element, as "prefix:name" = value.</summary>
    internal sealed class AttributeSet : IAttributeSet
    {
        private readonly List<(string Name, string Value)> items = new List<(string, string)>();

        public AttributeSet(XElement element)
        {
            foreach (var a in element.Attributes().Where(a => !a.IsNamespaceDeclaration))
            {
                string prefix = a.Name.Namespace == XNamespace.None ? null : element.GetPrefixOfNamespace(a.Name.Namespace);
                items.Add((prefix == null ? a.Name.LocalName : prefix + ":" + a.Name.LocalName, a.Value));
            }
        }

        /// <summary>The value of android:NAME, or null.</summary>
        public string Android(string name) => items.FirstOrDefault(i => i.Name == "android:" + name).Value;
    }

    internal static class Inflater
    {
        private static readonly Dictionary<string, Type> types = new Dictionary<string, Type>(StringComparer.OrdinalIgnoreCase);

        internal static View Inflate(Context context, int layoutId)
        {
            // These framework layouts come back as a bare TextView with id text1, without the
            // padding and text appearance of the real framework layouts.
            if (layoutId == Resource.Layout.SimpleSpinnerItem || layoutId == Resource.Layout.SimpleSpinnerDropDownItem || layoutId == Resource.Layout.SimpleListItem1)
            {
                return new TextView(context) { Id = Resource.Id.Text1 };
            }
            string name = ResourceTable.NameOf("layout", layoutId) ?? throw new Android.Content.Res.Resources.NotFoundException(layoutId);
            string file = Path.Combine(ResourceTable.BaseDir, "Resources", "layout", name + ".xml");
            return Build(context, XDocument.Load(file).Root);
        }

        private static View Build(Context context, XElement element)
        {
            var attrs = new AttributeSet(element);
            View view;
            if (element.Name.LocalName == "include")
            {
                string layout = (string)element.Attribute("layout");
                view = Inflate(context, ResourceTable.IdOf("layout", layout.Substring(layout.IndexOf('/') + 1)));
            }
            else
            {
                var type = Resolve(element.Name.LocalName);
                var withAttrs = type.GetConstructor(new[] { typeof(Context), typeof(IAttributeSet) });
                view = withAttrs != null
                    ? (View)withAttrs.Invoke(new object[] { context, attrs })
                    : (View)Activator.CreateInstance(type, context);
            }
            Apply(view, attrs);
            // A <requestFocus/> child is skipped here, whereas Android gives the enclosing view
            // the initial focus.
            foreach (var child in element.Elements().Where(e => e.Name.LocalName != "requestFocus"))
            {
                if (view is ViewGroup group) group.AddView(Build(context, child));
            }
            return view;
        }

        /// <summary>A framework simple name (Android.Widget / Android.Views) or a full type name, any case.</summary>
        private static Type Resolve(string name)
        {
            lock (types)
            {
                if (types.TryGetValue(name, out var known)) return known;
                Type found;
                if (!name.Contains('.'))
                {
                    var mine = typeof(View).Assembly.GetTypes();
                    found = mine.FirstOrDefault(t => t.FullName.Equals("Android.Widget." + name, StringComparison.OrdinalIgnoreCase))
                        ?? mine.FirstOrDefault(t => t.FullName.Equals("Android.Views." + name, StringComparison.OrdinalIgnoreCase));
                }
                else
                {
                    found = AppDomain.CurrentDomain.GetAssemblies().Where(a => !a.IsDynamic)
                        .SelectMany(a => { try { return a.GetTypes(); } catch (ReflectionTypeLoadException ex) { return ex.Types.Where(t => t != null); } })
                        .FirstOrDefault(t => t.FullName.Equals(name, StringComparison.OrdinalIgnoreCase) && typeof(View).IsAssignableFrom(t));
                }
                if (found == null || !typeof(View).IsAssignableFrom(found)) throw new InvalidOperationException("Binary XML: error inflating class " + name);
                return types[name] = found;
            }
        }

        private static int Size(string value)
        {
            if (value == null) return ViewGroup.LayoutParams.WrapContent;
            if (value == "match_parent" || value == "fill_parent") return ViewGroup.LayoutParams.MatchParent;
            // sp is scaled by Density rather than ScaledDensity, and the result is truncated where
            // Android rounds: 1.3dp at density 2 gives 2.6, so 2 px here against 3 on a phone.
            // Units such as pt, in or mm, and references such as @dimen/x, fall back to
            // wrap_content instead of being resolved.
            var m = Regex.Match(value, @"^(-?[\d.]+)(dp|dip|sp|px)$");
            if (!m.Success) return ViewGroup.LayoutParams.WrapContent;
            float n = float.Parse(m.Groups[1].Value, System.Globalization.CultureInfo.InvariantCulture);
            return (int)(m.Groups[2].Value == "px" ? n : n * Phone.Density);
        }

        private static string Name(string reference) => reference.Substring(reference.IndexOf('/') + 1);

        private static void Apply(View view, AttributeSet a)
        {
            string id = a.Android("id");
            if (id != null)
            {
                // Only @android:id/text1 maps to a framework id. Any other @android:id/ name is
                // looked up in the app's Resource.Id and gives -1 when it is absent.
                view.Id = id == "@android:id/text1" ? Resource.Id.Text1 : ResourceTable.IdOf("id", Name(id));
            }
            if (a.Android("tag") != null) view.Tag = ResourceTable.Resolve(a.Android("tag"));
            if (a.Android("layout_width") != null || a.Android("layout_height") != null)
            {
                // This is always a LinearLayout.LayoutParams, whatever the parent is, whereas
                // Android asks the parent for its own kind. A missing width or height becomes
                // wrap_content here, whereas Android's inflater throws.
                var lp = new LinearLayout.LayoutParams(Size(a.Android("layout_width")), Size(a.Android("layout_height")));
                if (a.Android("layout_weight") != null) lp.Weight = float.Parse(a.Android("layout_weight"), System.Globalization.CultureInfo.InvariantCulture);
                view.LayoutParameters = lp;
            }
            switch (a.Android("visibility"))
            {
                case "gone": view.Visibility = ViewStates.Gone; break;
                case "invisible": view.Visibility = ViewStates.Invisible; break;
            }
            if (a.Android("enabled") == "false") view.Enabled = false;
            if (a.Android("alpha") != null) view.Alpha = float.Parse(a.Android("alpha"), System.Globalization.CultureInfo.InvariantCulture);
            if (view is LinearLayout linear && a.Android("orientation") == "vertical") linear.Orientation = Orientation.Vertical;
            if (view is TextView text)
            {
                if (a.Android("text") != null) text.Text = ResourceTable.Resolve(a.Android("text"));
                if (a.Android("hint") != null) text.Hint = ResourceTable.Resolve(a.Android("hint"));
            }
            if (view is CompoundButton check && a.Android("checked") == "true") check.Checked = true;
            // An @android:drawable/ source looks up the kind "android:drawable" in the app's table
            // and so gives -1. A colour value such as #fff is ignored here, whereas Android shows
            // it.
            if (view is ImageView image && a.Android("src") is string src && src.StartsWith("@"))
            {
                image.SetImageResource(ResourceTable.IdOf(src.Substring(1, src.IndexOf('/') - 1), Name(src)));
            }
            string entries = a.Android("entries");
            if (entries != null)
            {
                var items = ResourceTable.GetStringArray(Name(entries));
                if (view is Spinner spinner) spinner.Adapter = new ArrayAdapter(view.Context, Resource.Layout.SimpleSpinnerItem, items);
                else if (view is ListView list) list.Adapter = new ArrayAdapter(view.Context, Resource.Layout.SimpleListItem1, items);
            }
        }
    }
}
