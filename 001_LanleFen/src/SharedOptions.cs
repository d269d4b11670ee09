/*
 * Static, app-wide chart settings: scale starts at 100, zooming enabled.
 */
using LanleFen.Code;

namespace LanleFen
{
    public static class SharedOptions
    {
        public static int ChartScale = 100;
        public static bool ChartZoomable = true;
    }
}
