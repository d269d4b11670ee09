/*
 * An ArrayAdapter that treats the last string in its list as a hint and not as a selectable entry.
 * Count is one less than the number of values, so lists see every entry except the last.
 */
using System.Collections.Generic;
using Android.Content;
using Android.Content.Res;
using Android.Database;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;

namespace LanleFen.Code
{
    class ArrayAdapterWithHint : ArrayAdapter<string>
    {
        public ArrayAdapterWithHint(Context context, int resource, int textViewResourceId, List<string> values) : base(context, resource, textViewResourceId, values)
        {

        }

        public override View GetView(int position, View convertView, ViewGroup parent)
        {
            var view = base.GetView(position, convertView, parent);
            // Position Count is the hidden last entry: with values "A", "B" and "Pick", Count is
            // 2, and position 2 shows empty text with "Pick" as its grey hint.
            if (position == Count)
            {
                view.FindViewById<TextView>(Android.Resource.Id.Text1).Text = "";
                view.FindViewById<TextView>(Android.Resource.Id.Text1).Hint = GetItem(Count);
            }
            return view;
        }

        public override int Count
        {
            get
            {
                return base.Count - 1;
            }
        }
    }
}
