/*
 * Holds a pair of strings: a value and its display text.
 */
namespace WinSocket
{
    public class PaperData
    {
        public string Value { get; set; }
        public string Text { get; set; }
    }
}
