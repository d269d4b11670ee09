// Phone stand-in: the Java.* binding types the app uses (Java.Lang.Object, Java.IO.File) and the
// namespaces the app only imports.
using System;

namespace Java.Lang
{
    /// <summary>Base of the bound objects; a plain .NET object may be wrapped (strings as tags and items).</summary>
    public class Object
    {
        internal readonly object Instance;

        public Object()
        {
        }

        internal Object(object instance)
        {
            Instance = instance;
        }

        /// <summary>Wraps a value, or returns it as it is when it already is a Java object.</summary>
        internal static Object Wrap(object value) => value == null ? null : value as Object ?? new Object(value);

        public static implicit operator Object(string value) => Wrap(value);

        public static explicit operator string(Object value) => value?.ToString();

        public override string ToString() => Instance != null ? Instance.ToString() : base.ToString();
    }
}

namespace Java.IO
{
    public class File : Java.Lang.Object
    {
        public File(string path)
        {
            // GetFullPath also collapses "." and ".." segments, whereas Java's getAbsolutePath
            // only puts the working directory in front of a relative path and leaves such segments
            // as they are.
            AbsolutePath = System.IO.Path.GetFullPath(path);
        }

        public string AbsolutePath { get; }

        /// <summary>
        /// Both arguments are ignored and no permission is changed: the result only says whether a
        /// file or directory exists at the path, whereas Java sets the read permission and returns
        /// whether that worked.
        /// </summary>
        public bool SetReadable(bool readable, bool ownerOnly) => System.IO.File.Exists(AbsolutePath) || System.IO.Directory.Exists(AbsolutePath);

        public override string ToString() => AbsolutePath;
    }
}

// Namespaces the app imports without using anything from them.
namespace Java.Util { internal static class Placeholder { } }
namespace Java.Interop { internal static class Placeholder { } }
namespace Java.Security.Cert { internal static class Placeholder { } }
namespace Org.W3c.Dom { internal static class Placeholder { } }
namespace Android.Animation { internal static class Placeholder { } }
namespace Android.Database { internal static class Placeholder { } }
namespace Android.Gestures { internal static class Placeholder { } }
namespace Android.Icu.Text { internal static class Placeholder { } }
namespace Android.Systems { internal static class Placeholder { } }
namespace Android.Webkit { internal static class Placeholder { } }
namespace Android.Text.Style { internal static class Placeholder { } }
namespace Android.Views.InputMethods { internal static class Placeholder { } }
namespace Android.Views.Animations { internal static class Placeholder { } }
namespace Android.Graphics.Drawables { internal static class Placeholder { } }
namespace AndroidX.ConstraintLayout.Widget { internal static class Placeholder { } }
namespace Google.Android.Material.FloatingActionButton { internal static class Placeholder { } }

namespace Android.Runtime
{
    [AttributeUsage(AttributeTargets.Parameter | AttributeTargets.ReturnValue)]
    public sealed class GeneratedEnumAttribute : Attribute
    {
    }
}

namespace Android.Util
{
    public interface IAttributeSet
    {
    }

    public class DisplayMetrics
    {
        public int WidthPixels { get; internal set; }
        public int HeightPixels { get; internal set; }
        public float Density { get; internal set; }
        public float ScaledDensity { get; internal set; }
    }

    public enum ComplexUnitType
    {
        Px = 0,
        Dip = 1,
        Sp = 2,
    }
}

namespace Android.Text
{
    using System.Collections.Generic;

    public class TextChangedEventArgs : EventArgs
    {
        public TextChangedEventArgs(IEnumerable<char> text, int start, int beforeCount, int afterCount)
        {
            Text = text;
            Start = start;
            BeforeCount = beforeCount;
            AfterCount = afterCount;
        }

        /// <summary>The whole new text (a string, so ToString() gives it back).</summary>
        public IEnumerable<char> Text { get; }
        public int Start { get; }
        public int BeforeCount { get; }
        public int AfterCount { get; }
    }

    [Flags]
    public enum InputTypes
    {
        Null = 0,
        ClassText = 1,
        NumberFlagSigned = 4096,
        NumberFlagDecimal = 8192,
    }
}

namespace Android.Text.Util
{
    [Flags]
    public enum MatchOptions
    {
        EmailAddresses = 2,
    }
}
