// Phone stand-in: Android.Widget (layouts, text, buttons, spinner, list, adapters, toast).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.Graphics;
using Android.Text;
using Android.Text.Util;
using Android.Util;
using Android.Views;

namespace Android.Widget
{
    public enum Orientation
    {
        Horizontal = 0,
        Vertical = 1,
    }

    public enum ToastLength
    {
        Short = 0,
        Long = 1,
    }

    public class FrameLayout : ViewGroup
    {
        public FrameLayout(Context context) : base(context)
        {
        }

        public FrameLayout(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }
    }

    public class LinearLayout : ViewGroup
    {
        public LinearLayout(Context context) : base(context)
        {
        }

        public LinearLayout(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }

        public LinearLayout(Context context, IAttributeSet attrs, int defStyleAttr) : base(context, attrs, defStyleAttr)
        {
        }

        public Orientation Orientation { get; set; } = Orientation.Horizontal;

        public GravityFlags Gravity { get; set; }

        /// <summary>
        /// Assigns the whole Gravity value, whereas Android's setVerticalGravity replaces only the
        /// vertical bits and keeps the horizontal ones.
        /// </summary>
        public void SetVerticalGravity(GravityFlags verticalGravity) => Gravity = verticalGravity;

        public new class LayoutParams : MarginLayoutParams
        {
            public LayoutParams(int width, int height) : base(width, height)
            {
            }

            public LayoutParams(int width, int height, float weight) : base(width, height)
            {
                Weight = weight;
            }

            public GravityFlags Gravity { get; set; }
            public float Weight { get; set; }
        }
    }

    public class TableLayout : LinearLayout
    {
        public TableLayout(Context context) : base(context)
        {
            Orientation = Orientation.Vertical;
        }

        public TableLayout(Context context, IAttributeSet attrs) : this(context)
        {
        }
    }

    public class RelativeLayout : ViewGroup
    {
        public RelativeLayout(Context context) : base(context)
        {
        }

        public RelativeLayout(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }
    }

    public class ScrollView : FrameLayout
    {
        public ScrollView(Context context) : base(context)
        {
        }

        public ScrollView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }

        /// <summary>A scroll view holds one child.</summary>
        public override void AddView(View child, int index)
        {
            if (ChildCount > 0) throw new InvalidOperationException("ScrollView can host only one direct child");
            base.AddView(child, index);
        }
    }

    public class HorizontalScrollView : ScrollView
    {
        public HorizontalScrollView(Context context) : base(context)
        {
        }

        public HorizontalScrollView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }
    }

    public class TextView : View
    {
        private string text = "";

        public TextView(Context context) : base(context)
        {
        }

        public TextView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }

        /// <summary>Setting it raises TextChanged every time, as Android does.</summary>
        public string Text
        {
            get => text;
            set
            {
                string before = text;
                text = value ?? "";
                TextChanged?.Invoke(this, new TextChangedEventArgs(text, 0, before.Length, text.Length));
            }
        }

        public string Hint { get; set; }
        public float TextSize { get; set; } = 14f;
        public Typeface Typeface { get; set; }
        public InputTypes InputType { get; set; }
        public GravityFlags Gravity { get; set; }
        public MatchOptions AutoLinkMask { get; set; }
        public bool LinksClickable { get; set; }
        public Color TextColor { get; private set; } = Color.Black;
        public int Lines { get; private set; }
        public bool SingleLine { get; private set; }

        public event EventHandler<TextChangedEventArgs> TextChanged;

        public void SetSingleLine(bool singleLine) => SingleLine = singleLine;

        public void SetLines(int lines) => Lines = lines;

        /// <summary>
        /// The unit is ignored and the size is stored as given, unlike Android, which converts the
        /// size from the unit (sp, dip, px and so on) to pixels.
        /// </summary>
        public void SetTextSize(ComplexUnitType unit, float size) => TextSize = size;

        public void SetTextColor(Color color) => TextColor = color;

        public void SetTypeface(Typeface tf, TypefaceStyle style) => Typeface = Typeface.Create(tf, style);
    }

    public class EditText : TextView
    {
        public EditText(Context context) : base(context)
        {
            InputType = InputTypes.ClassText;
        }

        public EditText(Context context, IAttributeSet attrs) : this(context)
        {
        }
    }

    public class Button : TextView
    {
        public Button(Context context) : base(context)
        {
        }

        public Button(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }
    }

    public class CompoundButton : Button
    {
        private bool isChecked;

        public CompoundButton(Context context) : base(context)
        {
        }

        public CompoundButton(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }

        /// <summary>Setting a different value raises CheckedChange.</summary>
        public bool Checked
        {
            get => isChecked;
            set
            {
                if (isChecked == value) return;
                isChecked = value;
                CheckedChange?.Invoke(this, new CheckedChangeEventArgs(value));
            }
        }

        public event EventHandler<CheckedChangeEventArgs> CheckedChange;

        public void Toggle() => Checked = !Checked;

        /// <summary>A tap toggles, then runs the Click handlers.</summary>
        public override bool PerformClick()
        {
            if (!Enabled || !IsShown) return false;
            Toggle();
            CallOnClick();
            return true;
        }

        public class CheckedChangeEventArgs : EventArgs
        {
            public CheckedChangeEventArgs(bool isChecked)
            {
                IsChecked = isChecked;
            }

            public bool IsChecked { get; }
        }
    }

    public class CheckBox : CompoundButton
    {
        public CheckBox(Context context) : base(context)
        {
        }

        public CheckBox(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }
    }

    public class ImageView : View
    {
        public ImageView(Context context) : base(context)
        {
        }

        public ImageView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }

        public int ImageResource { get; private set; }

        public void SetImageResource(int resId) => ImageResource = resId;

        /// <summary>
        /// Empty body: the scale type is dropped, whereas Android stores it and uses it to scale
        /// and place the drawable.
        /// </summary>
        public void SetScaleType(ScaleType scaleType)
        {
        }

        public sealed class ScaleType : Java.Lang.Object
        {
            private ScaleType()
            {
            }

            public static ScaleType FitCenter { get; } = new ScaleType();
        }
    }

    public class ImageButton : ImageView
    {
        public ImageButton(Context context) : base(context)
        {
        }

        public ImageButton(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }
    }

    public class NumberPicker : LinearLayout
    {
        public NumberPicker(Context context) : base(context)
        {
        }

        public NumberPicker(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }

        public int MinValue { get; set; }
        public int MaxValue { get; set; }

        /// <summary>Setting it raises nothing (as Android).</summary>
        public int Value { get; set; }

        public event EventHandler<ValueChangeEventArgs> ValueChanged;

        /// <summary>Stand-in: the user turns the wheel to a value (clamped); raises ValueChanged when it changes.</summary>
        public void ChangeValue(int newValue)
        {
            newValue = Math.Max(MinValue, Math.Min(MaxValue, newValue));
            int old = Value;
            if (old == newValue) return;
            Value = newValue;
            ValueChanged?.Invoke(this, new ValueChangeEventArgs(this, old, newValue));
        }

        public class ValueChangeEventArgs : EventArgs
        {
            public ValueChangeEventArgs(NumberPicker picker, int oldVal, int newVal)
            {
                Picker = picker;
                OldVal = oldVal;
                NewVal = newVal;
            }

            public NumberPicker Picker { get; }
            public int OldVal { get; }
            public int NewVal { get; }
        }
    }

    public interface IAdapter
    {
        int Count { get; }
        Java.Lang.Object GetItem(int position);
        View GetView(int position, View convertView, ViewGroup parent);
    }

    public interface IListAdapter : IAdapter
    {
    }

    public interface ISpinnerAdapter : IAdapter
    {
    }

    public abstract class BaseAdapter : Java.Lang.Object, IListAdapter, ISpinnerAdapter
    {
        public abstract int Count { get; }
        public abstract Java.Lang.Object GetItem(int position);
        public abstract View GetView(int position, View convertView, ViewGroup parent);
    }

    public class ArrayAdapter : BaseAdapter
    {
        internal readonly List<object> Items;
        private readonly int resource;
        private readonly int textViewResourceId;

        public ArrayAdapter(Context context, int resource, IList objects) : this(context, resource, 0, objects)
        {
        }

        public ArrayAdapter(Context context, int resource, int textViewResourceId, IList objects)
        {
            Context = context;
            this.resource = resource;
            this.textViewResourceId = textViewResourceId;
            Items = objects == null ? new List<object>() : objects.Cast<object>().ToList();
        }

        public Context Context { get; }

        public override int Count => Items.Count;

        /// <summary>The item (a string comes back wrapped); null outside the list.</summary>
        public override Java.Lang.Object GetItem(int position) =>
            position >= 0 && position < Items.Count ? Java.Lang.Object.Wrap(Items[position]) : null;

        public static ArrayAdapter CreateFromResource(Context context, int textArrayResId, int textViewResId) =>
            new ArrayAdapter(context, textViewResId, context.Resources.GetStringArray(textArrayResId));

        /// <summary>
        /// Empty body: the resource is ignored, while Android inflates this layout for the
        /// drop-down item views.
        /// </summary>
        public void SetDropDownViewResource(int resource)
        {
        }

        /// <summary>The index of the first item with the same text, or -1.</summary>
        public int GetPosition(Java.Lang.Object item)
        {
            // Matches items by their ToString text, whereas Android's getPosition uses indexOf, so
            // it compares with equals.
            string text = item?.ToString();
            return Items.FindIndex(i => i?.ToString() == text);
        }

        /// <summary>The item layout with its text view (root, or textViewResourceId) showing the item's text.</summary>
        public override View GetView(int position, View convertView, ViewGroup parent)
        {
            var view = convertView ?? LayoutInflater.FromContext(Context).Inflate(resource, null);
            var text = textViewResourceId == 0 ? (TextView)view : view.FindViewById<TextView>(textViewResourceId);
            text.Text = position >= 0 && position < Items.Count ? Items[position]?.ToString() ?? "" : "";
            return view;
        }
    }

    public class ArrayAdapter<T> : ArrayAdapter
    {
        public ArrayAdapter(Context context, int resource, IList<T> objects) : this(context, resource, 0, objects)
        {
        }

        public ArrayAdapter(Context context, int resource, int textViewResourceId, IList<T> objects)
            : base(context, resource, textViewResourceId, objects?.ToList())
        {
        }

        /// <summary>
        /// A position outside the list gives default(T) here, while Android's ArrayAdapter.getItem
        /// throws IndexOutOfBoundsException.
        /// </summary>
        public new T GetItem(int position) => position >= 0 && position < Items.Count ? (T)Items[position] : default;

        public void Add(T item) => Items.Add(item);
    }

    public abstract class AdapterView : ViewGroup
    {
        protected AdapterView(Context context) : base(context)
        {
        }

        protected AdapterView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }

        public class ItemSelectedEventArgs : EventArgs
        {
            public ItemSelectedEventArgs(AdapterView parent, View view, int position, long id)
            {
                Parent = parent;
                View = view;
                Position = position;
                Id = id;
            }

            public AdapterView Parent { get; }
            public View View { get; }
            public int Position { get; }
            public long Id { get; }
        }

        public class ItemClickEventArgs : EventArgs
        {
            public ItemClickEventArgs(AdapterView parent, View view, int position, long id)
            {
                Parent = parent;
                View = view;
                Position = position;
                Id = id;
            }

            public AdapterView Parent { get; }
            public View View { get; }
            public int Position { get; }
            public long Id { get; }
        }
    }

    /// <summary>
    /// Selection is immediate; ItemSelected is posted to the UI loop, several selections before it
    /// runs give one event, it fires once after an adapter is set (even at 0) and never for an
    /// unchanged position.
    /// </summary>
    public class Spinner : AdapterView
    {
        private const int NotReported = int.MinValue;
        private ISpinnerAdapter adapter;
        private int reported = NotReported;
        private bool posted;

        public Spinner(Context context) : base(context)
        {
        }

        public Spinner(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }

        public ISpinnerAdapter Adapter
        {
            get => adapter;
            set
            {
                adapter = value;
                reported = NotReported;
                SelectedItemPosition = value == null || value.Count <= 0 ? -1 : 0;
                if (SelectedItemPosition >= 0) PostSelection();
            }
        }

        public int SelectedItemPosition { get; private set; } = -1;

        internal override int ContentHeight() => (int)(48 * Phone.Density);

        public Java.Lang.Object SelectedItem => SelectedItemPosition >= 0 ? adapter?.GetItem(SelectedItemPosition) : null;

        public event EventHandler<ItemSelectedEventArgs> ItemSelected;

        /// <summary>Positions past the end are kept (the hint adapter uses Count); negative ones are ignored.</summary>
        public void SetSelection(int position)
        {
            if (position < 0 || adapter == null) return;
            SelectedItemPosition = position;
            PostSelection();
        }

        private void PostSelection()
        {
            if (posted) return;
            posted = true;
            Phone.Post(DeliverSelection);
        }

        private void DeliverSelection()
        {
            posted = false;
            if (adapter == null || SelectedItemPosition < 0 || SelectedItemPosition == reported) return;
            reported = SelectedItemPosition;
            // The view argument is null in this stub, whereas Android passes the view of the
            // selected item.
            ItemSelected?.Invoke(this, new ItemSelectedEventArgs(this, null, reported, reported));
        }

        /// <summary>The text the closed spinner shows (the item view's text, or its hint when empty).</summary>
        public string DisplayText
        {
            get
            {
                if (adapter == null || SelectedItemPosition < 0) return "";
                var view = adapter.GetView(SelectedItemPosition, null, this);
                var text = view as TextView ?? view?.Descendants().OfType<TextView>().FirstOrDefault();
                return string.IsNullOrEmpty(text?.Text) ? text?.Hint ?? "" : text.Text;
            }
        }
    }

    /// <summary>Shows one row per adapter item (built when the adapter is set).</summary>
    public class ListView : AdapterView
    {
        private IListAdapter adapter;

        public ListView(Context context) : base(context)
        {
        }

        public ListView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
        }

        public IListAdapter Adapter
        {
            get => adapter;
            set
            {
                adapter = value;
                RemoveAllViews();
                // Builds a child view for every item at once and never reuses them, unlike
                // Android's ListView, which creates rows only as they become visible and recycles
                // them.
                for (int i = 0; value != null && i < value.Count; i++) AddView(value.GetView(i, null, this));
            }
        }

        public event EventHandler<ItemClickEventArgs> ItemClick;

        public Java.Lang.Object GetItemAtPosition(int position) => adapter?.GetItem(position);

        /// <summary>Stand-in: the user taps row `position`.</summary>
        public bool PerformItemClick(int position)
        {
            if (!Enabled || !IsShown || ItemClick == null || position < 0 || position >= ChildCount) return false;
            ItemClick(this, new ItemClickEventArgs(this, GetChildAt(position), position, position));
            return true;
        }
    }

    public class Toast : Java.Lang.Object
    {
        private readonly string text;

        private Toast(string text)
        {
            this.text = text;
        }

        /// <summary>
        /// Context and duration are ignored.
        /// </summary>
        public static Toast MakeText(Context context, string text, ToastLength duration) => new Toast(text);

        /// <summary>
        /// Nothing is drawn on screen: the text is only added to the Phone log with a "toast: "
        /// prefix.
        /// </summary>
        public void Show() => Phone.AddLog("toast: " + text);
    }
}
