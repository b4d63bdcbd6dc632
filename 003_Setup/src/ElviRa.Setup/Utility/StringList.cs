using System.Collections.Generic;

namespace System.Collections
{
    /// <summary>A list of strings.</summary>
    public class StringList : List<string>
    {
    }
}
