using System.Collections.Generic;

namespace ElviRa.Profile.Relational {
    /// <summary>
    /// A value set at a path: the names from the root down, and the value (null to remove it).
    /// </summary>
    public interface RelationalProfileChange {
        IEnumerable<string> FullPath { get; }
        string Value { get; }
    }
}
