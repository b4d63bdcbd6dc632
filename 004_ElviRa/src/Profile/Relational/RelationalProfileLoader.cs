/*
 * Reads a profile subtree from the database in one batch and hands each stored value to a callback
 * with its absolute path. Names come from ProfileName as ID-to-text pairs. Value paths in
 * ProfileValue are binary, four bytes per segment, and are turned back into name arrays with the
 * root's own segments cut off.
 */
using System.Collections.Generic;
using System.Data;
using ElviRa.Data;
using ElviRa.Relational;

namespace ElviRa.Profile.Relational {
    public class RelationalProfileLoader : ProfileLoader {
        private readonly IDataStore _ds;
        private readonly string _root;
        private readonly int _rootDepth;


        /// <summary>
        /// Root depth counts slashes, except that the bare root '/' gives 0; '/a/b' gives 2, the
        /// number of leading path segments to skip.
        /// </summary>
        public RelationalProfileLoader(IDataStore ds, string root) {
            _ds = ds;
            _root = root;
            _rootDepth = 0;
            foreach (var c in root) {
                if (c == '/' && root.Length > 1)
                    ++_rootDepth;
            }
        }


        public override void Load(ProfileLoader.LoadValueDelegate loadValue) {
            DataRowCollection names, values;
            int nameId, nameValue, valuePath, valueValue;
            FetchData(out names, out nameId, out nameValue, out values, out valuePath, out valueValue);
            // Dictionary.Add throws if two name rows share an ID.
            var lib = new Dictionary<int, string>(names.Count);
            foreach (DataRow row in names)
                lib.Add((int) row[nameId], (string) row[nameValue]);
            foreach (DataRow row in values) {
                var binPath = (byte[]) row[valuePath];
                var pathStr = (string) row[valueValue];
                // pathStr holds the row's Value column; the resolved name array, relative to the
                // root, becomes the ProfilePath.
                string[] path = ResolveBinPath(binPath, lib);
                loadValue(ProfilePath.GetAbsolute(path), pathStr);
            }
        }

        private void FetchData(
            out DataRowCollection nameRows, out int nameIdIndex, out int nameValueIndex,
            out DataRowCollection valueRows, out int valuePathIndex, out int valueValueIndex) {

            // All three steps run in one batch: every name, the root converted to binary by a
            // stored procedure, and the values under it. Column indexes are read only after
            // Execute.
            var batch = new Batch();

            SelectStatement selectNames = new SimpleSelectStatement();
            ElviRa.Relational.FromClause nameTable = selectNames.From("ProfileName");
            SelectColumn nameId = selectNames.Select(nameTable["ID"], "ID");
            SelectColumn nameValue = selectNames.Select(nameTable["Name"], "Name");
            batch.Statements.Add(selectNames);

            var rootPath = batch.InputParameter("rootPath", DbType.String, _root);
            var binRootPath = batch.Variable("binRootPath", DbType.Binary);
            var pathStrToBin = new ProcedureStatement("Profile_PathStrToBin");
            pathStrToBin.Parameter(rootPath);
            pathStrToBin.OutputParameter(binRootPath);
            batch.Statements.Add(pathStrToBin);
            var upperBound = batch.Variable("upperBound", DbType.Binary, Expression.Function("dbo.Profile_PathUpperBound", binRootPath));

            SelectStatement selectValues = new SimpleSelectStatement();
            ElviRa.Relational.FromClause valueTable = selectValues.From("ProfileValue");
            ElviRa.Relational.FromClause.Field valuePath = valueTable["Path"];
            ElviRa.Relational.FromClause.Field valueValue = valueTable["Value"];
            SelectColumn valuePathPoint = selectValues.Select(valuePath, "Path");
            SelectColumn valueValuePoint = selectValues.Select(valueValue, "Value");
            // The range from the binary root up to, but not including, the bound from
            // Profile_PathUpperBound selects the root's subtree by binary comparison.
            if (_root.Length > 1) // Small optimization since everything is in root if there's only '/'
                selectValues.Where(
                    Predicate.And(
                        Predicate.LessOrEqual(binRootPath, valuePath),
                        Predicate.LessThan(valuePath, upperBound)));
            batch.Statements.Add(selectValues);

            _ds.Execute(batch);
            nameRows = selectNames.Result.Rows;
            nameIdIndex = nameId.Index;
            nameValueIndex = nameValue.Index;
            valueRows = selectValues.Result.Rows;
            valuePathIndex = valuePathPoint.Index;
            valueValueIndex = valueValuePoint.Index;
        }

        private string[] ResolveBinPath(byte[] binPath, IDictionary<int, string> names) {
            // Each segment is a big-endian 32-bit name ID. With _rootDepth 2 and a 16-byte path,
            // segments 2 and 3 are decoded, and bytes 00 00 01 02 give ID 258. An ID absent from
            // names throws KeyNotFoundException.
            int fullDepth = binPath.Length / 4 - _rootDepth;
            var path = new string[fullDepth];
            for (int i = 0; i < fullDepth; ++i) {
                int depth = _rootDepth + i;
                int intBase = depth * 4;
                int index = (binPath[intBase] << (3*8))
                            | (binPath[intBase + 1] << (2*8))
                            | (binPath[intBase + 2] << (1*8))
                            | (binPath[intBase + 3] << (0*8));
                string name = names[index];
                path[i] = name;
            }
            return path;
        }
    }
}
