/*
 * A tag's text value paired with its color, both plain strings.
 */
namespace ElviRa
{
    public class Tag
    {
        public string Value { get; set; }

        public string Color { get; set; }
    }
}
