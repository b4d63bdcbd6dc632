/*
 * A TagResult that also carries a message string.
 */
namespace ElviRa
{
    public class InvalidTagResult : TagResult
    {
        public string message { get; set; }
    }
}
