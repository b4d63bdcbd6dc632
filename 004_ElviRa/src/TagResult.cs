/*
 * One tag's result: its name, its color name, a count and a visible count.
 */
namespace ElviRa
{
    public class TagResult
    {
        public string tag { get; set; }

        public string colorName { get; set; }

        public int count { get; set; }

        public int visibleCount { get; set; }
    }
}
