// Phone stand-in: Android.Content (+ .PM, .Res), Android.Net and Android.OS as the app uses them.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Android.App;
using Android.Content.PM;
using Android.Content.Res;
using Android.OS;

namespace Android.Content
{
    public abstract class Context : Java.Lang.Object
    {
        public AssetManager Assets { get; } = new AssetManager();

        public Resources Resources => Resources.Instance;

        public PackageManager PackageManager { get; } = new PackageManager();

        public string PackageName => PackageManager.Manifest.PackageName;

        public ContentResolver ContentResolver { get; } = new ContentResolver();

        /// <summary>
        /// The mode is ignored here; Android uses it to set the file's access.
        /// </summary>
        public ISharedPreferences GetSharedPreferences(string name, FileCreationMode mode) => SharedPreferences.Get(name);

        /// <summary>An activity intent is queued (the activity starts on the loop); other intents are logged.</summary>
        public virtual void StartActivity(Intent intent)
        {
            if (intent.ComponentType != null)
            {
                var type = intent.ComponentType;
                Phone.Post(() => Phone.StartNow(type));
            }
            else
            {
                // Nothing here throws: Android's StartActivity raises ActivityNotFoundException
                // when no activity handles an implicit intent, but this stub only logs it.
                Phone.AddLog("intent: " + intent.Describe());
            }
        }
    }

    internal sealed class ApplicationContext : Context
    {
        internal static readonly ApplicationContext Instance = new ApplicationContext();
    }

    public enum FileCreationMode
    {
        Private = 0,
    }

    public class DialogClickEventArgs : EventArgs
    {
        public DialogClickEventArgs(int which)
        {
            Which = which;
        }

        public int Which { get; }
    }

    public class ComponentName : Java.Lang.Object
    {
        public ComponentName(string package, string className)
        {
            PackageName = package;
            ClassName = className;
        }

        public string PackageName { get; }
        public string ClassName { get; }
    }

    public class Intent : Java.Lang.Object
    {
        public const string ActionSend = "android.intent.action.SEND";
        public const string ActionView = "android.intent.action.VIEW";
        public const string ActionCreateDocument = "android.intent.action.CREATE_DOCUMENT";
        public const string ActionChooser = "android.intent.action.CHOOSER";
        public const string CategoryOpenable = "android.intent.category.OPENABLE";
        public const string ExtraEmail = "android.intent.extra.EMAIL";
        public const string ExtraSubject = "android.intent.extra.SUBJECT";
        public const string ExtraText = "android.intent.extra.TEXT";
        public const string ExtraTitle = "android.intent.extra.TITLE";
        public const string ExtraStream = "android.intent.extra.STREAM";
        public const string ExtraIntent = "android.intent.extra.INTENT";

        public Intent()
        {
        }

        public Intent(string action)
        {
            Action = action;
        }

        public Intent(string action, Android.Net.Uri uri)
        {
            Action = action;
            Data = uri;
        }

        public Intent(Context packageContext, Type type)
        {
            ComponentType = type;
        }

        public string Action { get; set; }
        public Android.Net.Uri Data { get; set; }
        public string Type { get; private set; }
        public List<string> Categories { get; } = new List<string>();
        public Dictionary<string, object> Extras { get; } = new Dictionary<string, object>();

        /// <summary>The activity class of an explicit intent.</summary>
        public Type ComponentType { get; }

        /// <summary>The intent a chooser wraps, or null.</summary>
        public Intent Inner => Extras.TryGetValue(ExtraIntent, out var inner) ? inner as Intent : null;

        public Intent PutExtra(string name, string value) => Put(name, value);
        public Intent PutExtra(string name, string[] value) => Put(name, value);
        public Intent PutExtra(string name, IParcelable value) => Put(name, value);

        private Intent Put(string name, object value)
        {
            Extras[name] = value;
            return this;
        }

        public Intent SetType(string type)
        {
            Type = type;
            return this;
        }

        public Intent SetAction(string action)
        {
            Action = action;
            return this;
        }

        public Intent AddCategory(string category)
        {
            Categories.Add(category);
            return this;
        }

        public static Intent CreateChooser(Intent target, string title)
        {
            var chooser = new Intent(ActionChooser);
            chooser.Extras[ExtraIntent] = target;
            chooser.Extras[ExtraTitle] = title;
            return chooser;
        }

        public ComponentName ResolveActivity(PackageManager pm)
        {
            // The PackageManager argument is ignored: only SEND, VIEW and CREATE_DOCUMENT resolve
            // (a chooser's wrapped intent is checked first), and the class name is the action
            // string; Android instead asks the package manager for a matching installed activity.
            var action = Inner?.Action ?? Action;
            return action == ActionCreateDocument || action == ActionSend || action == ActionView
                ? new ComponentName(PackageManager.Manifest.PackageName, action) : null;
        }

        /// <summary>One printable line: action, data, type and extras (a chooser shows the intent it wraps).</summary>
        public string Describe()
        {
            var parts = new List<string> { Action ?? ComponentType?.Name ?? "(none)" };
            if (Data != null) parts.Add("data=" + Data);
            if (Type != null) parts.Add("type=" + Type);
            foreach (var kv in Extras)
            {
                string key = kv.Key.Substring(kv.Key.LastIndexOf('.') + 1).ToLowerInvariant();
                string value = kv.Value is Intent inner ? "[" + inner.Describe() + "]"
                    : kv.Value is string[] list ? string.Join(", ", list) : kv.Value?.ToString();
                parts.Add(key + "=" + value);
            }
            return string.Join(" ", parts);
        }
    }

    public class ClipData : Java.Lang.Object
    {
        private readonly Item item;

        private ClipData(Item item)
        {
            this.item = item;
        }

        public static ClipData NewPlainText(string label, string text) => new ClipData(new Item(text));

        /// <summary>The only item (index 0).</summary>
        public Item GetItemAt(int index) => index == 0 ? item : throw new IndexOutOfRangeException();

        public class Item : Java.Lang.Object
        {
            public Item(string text)
            {
                Text = text;
            }

            public string Text { get; }
        }
    }

    public class ContentResolver : Java.Lang.Object
    {
        /// <summary>A writable stream on the file the URI names (its folder is created).</summary>
        public Stream OpenOutputStream(Android.Net.Uri uri)
        {
            // Any URI's path is used as a local file path and missing folders are created, whereas
            // Android resolves content URIs through their provider and creates no folders.
            string path = uri.Path;
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            return new FileStream(path, FileMode.Create, FileAccess.Write);
        }
    }

    public interface ISharedPreferences
    {
        string GetString(string key, string defValue);
        bool GetBoolean(string key, bool defValue);
        int GetInt(string key, int defValue);
        ISharedPreferencesEditor Edit();
    }

    public interface ISharedPreferencesEditor
    {
        ISharedPreferencesEditor PutString(string key, string value);
        ISharedPreferencesEditor PutBoolean(string key, bool value);
        ISharedPreferencesEditor PutInt(string key, int value);
        void Apply();
    }

    /// <summary>A named store kept in DataDir/shared_prefs/NAME.xml, one per name and data folder.</summary>
    internal sealed class SharedPreferences : ISharedPreferences
    {
        private static readonly Dictionary<string, SharedPreferences> stores = new Dictionary<string, SharedPreferences>();
        private readonly Dictionary<string, object> values = new Dictionary<string, object>();
        private readonly string file;

        private SharedPreferences(string file)
        {
            this.file = file;
            if (!File.Exists(file)) return;
            foreach (var e in XDocument.Load(file).Root.Elements())
            {
                string key = (string)e.Attribute("name");
                string value = (string)e.Attribute("value");
                values[key] = e.Name.LocalName switch
                {
                    "boolean" => bool.Parse(value),
                    "int" => int.Parse(value, System.Globalization.CultureInfo.InvariantCulture),
                    _ => e.Value,
                };
            }
        }

        internal static SharedPreferences Get(string name)
        {
            string file = Path.Combine(Phone.DataDir, "shared_prefs", name + ".xml");
            lock (stores)
            {
                if (!stores.TryGetValue(file, out var store)) stores[file] = store = new SharedPreferences(file);
                return store;
            }
        }

        private T Read<T>(string key, T defValue)
        {
            // A stored value of another type yields the default here; Android's getters throw
            // ClassCastException instead.
            lock (values) return values.TryGetValue(key, out var v) && v is T t ? t : defValue;
        }

        public string GetString(string key, string defValue) => Read(key, defValue);
        public bool GetBoolean(string key, bool defValue) => Read(key, defValue);
        public int GetInt(string key, int defValue) => Read(key, defValue);

        public ISharedPreferencesEditor Edit() => new Editor(this);

        private void Save()
        {
            var root = new XElement("map");
            lock (values)
            {
                foreach (var kv in values)
                {
                    root.Add(kv.Value switch
                    {
                        bool b => new XElement("boolean", new XAttribute("name", kv.Key), new XAttribute("value", b ? "true" : "false")),
                        int i => new XElement("int", new XAttribute("name", kv.Key), new XAttribute("value", i)),
                        _ => new XElement("string", new XAttribute("name", kv.Key), kv.Value),
                    });
                }
                Directory.CreateDirectory(Path.GetDirectoryName(file));
                new XDocument(root).Save(file);
            }
        }

        private sealed class Editor : ISharedPreferencesEditor
        {
            private readonly SharedPreferences owner;
            private readonly Dictionary<string, object> changes = new Dictionary<string, object>();

            public Editor(SharedPreferences owner)
            {
                this.owner = owner;
            }

            private ISharedPreferencesEditor Put(string key, object value)
            {
                changes[key] = value;
                return this;
            }

            public ISharedPreferencesEditor PutString(string key, string value) => Put(key, value);
            public ISharedPreferencesEditor PutBoolean(string key, bool value) => Put(key, value);
            public ISharedPreferencesEditor PutInt(string key, int value) => Put(key, value);

            public void Apply()
            {
                // Changes reach memory and are written to the file before Apply returns; Android's
                // apply updates memory at once but writes the file in the background.
                lock (owner.values)
                {
                    foreach (var kv in changes) owner.values[kv.Key] = kv.Value;
                    owner.Save();
                }
            }
        }
    }
}

namespace Android.Content.PM
{
    public enum PackageInfoFlags
    {
        None = 0,
    }

    public enum Permission
    {
        Denied = -1,
        Granted = 0,
    }

    public class PackageInfo : Java.Lang.Object
    {
        public string PackageName { get; internal set; }
        public string VersionName { get; internal set; }
        public int VersionCode { get; internal set; }
    }

    public class PackageManager : Java.Lang.Object
    {
        private static PackageInfo manifest;

        /// <summary>package, versionCode and versionName from Properties/AndroidManifest.xml beside the app.</summary>
        internal static PackageInfo Manifest
        {
            get
            {
                if (manifest != null) return manifest;
                string file = Path.Combine(AppContext.BaseDirectory, "Properties", "AndroidManifest.xml");
                var root = XDocument.Load(file).Root;
                XNamespace android = "http://schemas.android.com/apk/res/android";
                return manifest = new PackageInfo
                {
                    PackageName = (string)root.Attribute("package"),
                    VersionName = (string)root.Attribute(android + "versionName"),
                    VersionCode = int.Parse((string)root.Attribute(android + "versionCode") ?? "0"),
                };
            }
        }

        public PackageInfo GetPackageInfo(string packageName, PackageInfoFlags flags)
        {
            // Only the app's own package is known and the flags are ignored; Android returns
            // information for any installed package.
            if (packageName != Manifest.PackageName) throw new NameNotFoundException(packageName);
            return Manifest;
        }

        public class NameNotFoundException : Exception
        {
            public NameNotFoundException(string name) : base(name)
            {
            }
        }
    }

}

namespace Android.Content.Res
{
    public class Resources : Java.Lang.Object
    {
        internal static readonly Resources Instance = new Resources();

        /// <summary>
        /// A fresh object on each read, with ScaledDensity equal to Density as if the font scale
        /// were 1; on Android scaled density also follows the user's font size setting.
        /// </summary>
        public Android.Util.DisplayMetrics DisplayMetrics => new Android.Util.DisplayMetrics
        {
            WidthPixels = Phone.ScreenWidth,
            HeightPixels = Phone.ScreenHeight,
            Density = Phone.Density,
            ScaledDensity = Phone.Density,
        };

        public string GetString(int id) => ResourceTable.GetString(ResourceTable.NameOf("string", id) ?? throw new NotFoundException(id));

        public string[] GetStringArray(int id) => ResourceTable.GetStringArray(ResourceTable.NameOf("array", id) ?? throw new NotFoundException(id));

        public class NotFoundException : Exception
        {
            public NotFoundException(int id) : base("Resource ID #0x" + id.ToString("x"))
            {
            }

            public NotFoundException(string message) : base(message)
            {
            }
        }
    }

    public class AssetManager : Java.Lang.Object
    {
        private static string Root => Path.Combine(AppContext.BaseDirectory, "Assets");

        /// <summary>
        /// A missing asset raises .NET's FileNotFoundException here rather than
        /// Java.IO.FileNotFoundException.
        /// </summary>
        public Stream Open(string fileName) => File.OpenRead(Path.Combine(Root, fileName));

        /// <summary>The names of the files and folders under the asset path ("" = the root).</summary>
        public string[] List(string path)
        {
            string dir = Path.Combine(Root, path);
            if (!Directory.Exists(dir)) return new string[0];
            return Directory.GetFileSystemEntries(dir).Select(Path.GetFileName).OrderBy(n => n, StringComparer.Ordinal).ToArray();
        }
    }
}

namespace Android.Net
{
    public class Uri : Java.Lang.Object, IParcelable
    {
        private readonly string text;

        private Uri(string text)
        {
            this.text = text;
        }

        public static Uri Parse(string uriString) => new Uri(uriString);

        public string Scheme => text.Contains(':') ? text.Substring(0, text.IndexOf(':')) : null;

        /// <summary>The path part ("file:///a/b" gives "/a/b").</summary>
        public string Path
        {
            get
            {
                if (Scheme == "file") return System.Uri.UnescapeDataString(text.Substring("file://".Length));
                return System.Uri.TryCreate(text, UriKind.Absolute, out var u) ? u.AbsolutePath : text;
            }
        }

        public override string ToString() => text;
    }
}

namespace Android.OS
{
    public interface IParcelable
    {
    }

    public class Bundle : Java.Lang.Object
    {
    }

    public static class Build
    {
        public const string Manufacturer = "StandIn";
        public const string Model = "Phone 1080x1920";

        public static class VERSION
        {
            /// <summary>
            /// Always Q (29) here, so a check such as SdkInt &gt;= BuildVersionCodes.O passes; on
            /// Android it is the device's API level.
            /// </summary>
            public static BuildVersionCodes SdkInt => BuildVersionCodes.Q;
        }
    }

    public enum BuildVersionCodes
    {
        Lollipop = 21,
        N = 24,
        O = 26,
        Q = 29,
    }

    public static class Environment
    {
        public const string DirectoryDownloads = "Download";
        public const string DirectoryPictures = "Pictures";
        public const string DirectoryDocuments = "Documents";

        /// <summary>DataDir/public/TYPE (created).</summary>
        public static Java.IO.File GetExternalStoragePublicDirectory(string type)
        {
            string dir = Path.Combine(Phone.DataDir, "public", type);
            Directory.CreateDirectory(dir);
            return new Java.IO.File(dir);
        }
    }

    public static class StrictMode
    {
        /// <summary>
        /// Does nothing here; Android installs the given policy for the process.
        /// </summary>
        public static void SetVmPolicy(VmPolicy policy)
        {
        }

        public sealed class VmPolicy : Java.Lang.Object
        {
            public sealed class Builder : Java.Lang.Object
            {
                public VmPolicy Build() => new VmPolicy();
            }
        }
    }
}
