/*
 * Immutable tree path made of a parent link and a name; the root is the only path without a
 * parent. Child paths are interned in a shared concurrent dictionary keyed on the identity of the
 * parent and of the interned name. As a result, equal paths built separately end up as the same
 * object, so reference equality stands in for value equality, as IsRoot uses. Text paths are split
 * on '/' and walked part by part, and ToString rebuilds them by recursing up to the root.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Text;

namespace ElviRa.Profile
{
    public class ProfilePath
    {
        private sealed class Comparer : IEqualityComparer<ProfilePath>
        {
            public bool Equals(ProfilePath x, ProfilePath y)
            {
                // Reference comparison is enough because the parent is itself interned and the
                // name goes through String.Intern before lookup.
                return ReferenceEquals(x._parent, y._parent) && ReferenceEquals(x._name, y._name);
            }

            public int GetHashCode(ProfilePath path)
            {
                return RuntimeHelpers.GetHashCode(path._parent)*397 ^
                       RuntimeHelpers.GetHashCode(path._name);
            }
        }

        private readonly ProfilePath _parent;
        private readonly string _name;

        public static readonly ProfilePath RootPath = new ProfilePath();
        /// <summary>
        /// The dictionary grows with each distinct path ever created; this class never removes
        /// entries.
        /// </summary>
        private static readonly ConcurrentDictionary<ProfilePath, ProfilePath> _profilePaths = new ConcurrentDictionary<ProfilePath, ProfilePath>(new Comparer());

        private static ProfilePath Intern(ProfilePath path)
        {
            // GetOrAdd returns the instance already stored when one exists, and the newly built
            // path is then discarded.
            return _profilePaths.GetOrAdd(path, path);
        }

        private ProfilePath()
        {
            _name = String.Empty;
        }

        public static ProfilePath GetAbsolute(string[] parts)
        {
            return RootPath.GetRelative(parts);
        }

        internal ProfilePath GetRelative(string[] parts)
        {
            ProfilePath path = this;
            foreach (string part in parts)
            {
                // Empty parts, from leading, trailing or doubled slashes, and "." leave the path
                // unchanged. ".." goes up but stops at the root, and any other part descends. For
                // example, "/a/./b/../c" gives /a/c.
                switch (part)
                {
                    case "":
                        continue;
                    case ".":
                        break;
                    case "..":
                        if (path.Parent != null)
                            path = path.Parent;
                        break;
                    default:
                        path = path.GetChild(part);
                        break;
                }
            }
            return path;
        }

        internal ProfilePath GetChild(string name)
        {
            return Intern(new ProfilePath(this, String.Intern(name)));
        }

        private ProfilePath(ProfilePath parent, string name)
        {
            _parent = parent;
            _name = name;
        }

        internal ProfilePath Parent
        {
            get { return _parent; }
        }

        internal string Name
        {
            get { return _name; }
        }

        internal bool IsRoot
        {
            get { return this == RootPath; }
        }

        internal ProfilePath ResolvePath(string childpath)
        {
            if (String.IsNullOrEmpty(childpath))
                return this;

            var parts = childpath.Split('/');

            return childpath[0] == '/' ? GetAbsolute(parts) : GetRelative(parts);
        }

        public override string ToString()
        {
            // The root is handled separately because its empty name would otherwise render as an
            // empty string.
            if (IsRoot)
                return "/";

            var result = new StringBuilder(1024);
            ToString(result);
            return result.ToString();
        }

        private void ToString(StringBuilder result)
        {
            // Recurses to the root first so that names are appended from root to leaf. The root's
            // empty name leaves the leading slash, giving "/a/b".
            if (_parent != null)
            {
                _parent.ToString(result);
                result.Append("/");
            }
            result.Append(_name);
        }
    }
}
