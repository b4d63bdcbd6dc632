/*
 * File-system steps whose effects can be undone. EnsureFolder removes on rollback only a folder it
 * created itself. UninstallFolder renames a folder aside on Execute, so that rollback can rename
 * it back and commit deletes it. Files.AsideName picks that aside name, and CopyTree copies a
 * directory tree recursively, overwriting files.
 */
using System.IO;

namespace ElviRa.Setup.Install
{
    public class EnsureFolder : InstallStep
    {
        readonly string _folder;
        bool _created;

        public EnsureFolder(string folder) { _folder = folder; }

        public override string Description { get { return "Create folder " + _folder; } }

        protected override void Execute()
        {
            // Recorded before CreateDirectory, which does nothing for an existing folder, so an
            // existing folder is never deleted on rollback.
            _created = !Directory.Exists(_folder);
            Directory.CreateDirectory(_folder);
        }

        protected override void Rollback()
        {
            // Deletes recursively, including anything placed in the folder since it was created.
            if (_created && Directory.Exists(_folder))
                Directory.Delete(_folder, true);
        }
    }

    /// <summary>Moves the folder aside when run, and deletes it on commit.</summary>
    public class UninstallFolder : InstallStep
    {
        readonly string _dir;
        string _aside;

        public UninstallFolder(string dir) { _dir = dir; }

        public override string Description { get { return "Remove folder " + _dir; } }

        protected override void Execute()
        {
            // For a missing folder, _aside stays null, so rollback and commit do nothing.
            if (!Directory.Exists(_dir))
                return;
            _aside = Files.AsideName(_dir);
            Directory.Move(_dir, _aside);
        }

        protected override void Rollback()
        {
            if (_aside != null && Directory.Exists(_aside))
                Directory.Move(_aside, _dir);
        }

        protected override void Commit()
        {
            if (_aside != null)
                Directory.Delete(_aside, true);
        }
    }

    static class Files
    {
        /// <summary>A free name beside path, for keeping it until commit.</summary>
        public static string AsideName(string path)
        {
            // For C:\web\Prod\ this gives C:\web\Prod.setup-old. If that name is taken by a folder
            // or file, the loop tries .setup-old1, .setup-old2 and so on.
            string aside = path.TrimEnd(Path.DirectorySeparatorChar) + ".setup-old";
            for (int i = 1; Directory.Exists(aside) || File.Exists(aside); i++)
                aside = path.TrimEnd(Path.DirectorySeparatorChar) + ".setup-old" + i;
            return aside;
        }

        public static void CopyTree(string source, string target)
        {
            Directory.CreateDirectory(target);
            // Files are overwritten, and each subfolder is copied by a recursive call.
            foreach (string file in Directory.GetFiles(source))
                File.Copy(file, Path.Combine(target, Path.GetFileName(file)), true);
            foreach (string dir in Directory.GetDirectories(source))
                CopyTree(dir, Path.Combine(target, Path.GetFileName(dir)));
        }
    }
}
