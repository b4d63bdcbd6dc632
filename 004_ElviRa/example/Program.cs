using System;
using System.Collections;
using System.IO;
using System.Linq;
using ElviRa.Profile;
using ElviRa.Profile.XML;
using ElviRa.Utility;

namespace ElviRa.Example
{
    /// <summary>
    /// Usage: mono ElviRa.Example.exe [profile.xml]
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            var file = args.Length > 0 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "profile.xml");

            // A system profile: baseline values from XML, read and overridden by path.
            var store = new SystemProfileStore();
            store.LoadBaseline(new XmlProfileLoader(file, "/System"));
            var board = store.RootProfile["Board"];
            Console.WriteLine("Board: " + board.Value);
            foreach (IProfile column in new EnumeratedProfile(board["Columns"]))
                Console.WriteLine("  column " + column.Name + ": " + column.Value);
            board.Value = "Scrum";
            board.Value = null;
            Console.WriteLine("Board after override and clear: " + board.Value);

            // Lenient JSON: unquoted keys and single-quoted strings.
            var sprint = (IDictionary)Lson.Default.Parse("{ name: 'Sprint 7', days: 10, teams: [Red, 'Blue Team'] }");
            Console.WriteLine("Sprint: " + sprint["name"] + ", " + sprint["days"] + " days, teams " + string.Join(" and ", ((IList)sprint["teams"]).Cast<object>()));
            return 0;
        }
    }
}
