/*
 * Writes profile changes to a relational data store as stored-procedure batches. Update builds one
 * batch with two sections. The first section resolves each distinct path name into a binary batch
 * variable through Profile_ResolveName. The second calls Profile_SaveValue with the concatenated
 * ids of a change's full path and its value. The resolve section is added to the batch before the
 * save section. Delete runs Profile_DeleteValues for a single full path in a batch of its own.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using ElviRa.Data;
using ElviRa.Relational;

namespace ElviRa.Profile.Relational
{
	public sealed class NamespaceInfo
	{
		public static string Namespace { get { return typeof(NamespaceInfo).Namespace; } }
	}

	internal class RelationalProfileUpdater
	{
		private readonly IDataStore _dataStore;

		public RelationalProfileUpdater(IDataStore dataStore)
		{
			_dataStore = dataStore;
		}

		public void Update(IEnumerable<RelationalProfileChange> changes)
		{
			var updaterBatch = new UpdaterBatch();
			// An empty change set sends nothing to the data store.
			if (updaterBatch.SaveChanges(changes))
				_dataStore.Execute(updaterBatch);
		}

		public void Delete(string fullPath)
		{
			var batch = new Batch();
			batch.Statements.Add(DeleteValues(fullPath));
			_dataStore.Execute(batch);
		}

		private static Statement DeleteValues(string fullPath)
		{
			var pathArg = Expression.Literal(fullPath, DbType.StringFixedLength).DoNotParameterize();
			// Literal, non-parameterized arguments are passed, and the procedure statement is
			// marked with NoErrorChecking.
			var proc = new ProcedureStatement("Profile_DeleteValues").NoErrorChecking();
			proc.Parameter(pathArg);
			return proc;
		}

		internal class UpdaterBatch : Batch
		{
			private readonly StatementCollection _resolveNameStatements;
			private readonly StatementCollection _saveValueStatements;
			private readonly AliasGenerator _generate;
			private readonly Dictionary<string, Variable> _resolvedNames;

			public UpdaterBatch()
			{
				_resolveNameStatements = new StatementCollection();
				Statements.Add(_resolveNameStatements);

				_saveValueStatements = new StatementCollection();
				Statements.Add(_saveValueStatements);

				_generate = AliasGenerator.Create();
				_resolvedNames = new Dictionary<string, Variable>();
			}

			public bool SaveChanges(IEnumerable<RelationalProfileChange> changes)
			{
				int changeCount = 0;
				foreach (var change in changes)
				{
					++changeCount;
					SaveValue(change.FullPath, change.Value);
				}
				return changeCount > 0;
			}

			private void SaveValue(IEnumerable<string> pathNames, string value)
			{
				// The path's id is the concatenation of each name's resolved id, in path order.
				var namedIds = from pathName in pathNames select ResolveName(pathName);
				var id = Expression.Concatenation(namedIds);
				// A null value is passed as SQL NULL rather than as a string literal.
				var pathValue = (value != null)
				                ? Expression.Literal(value, DbType.String).DoNotParameterize()
				                : Expression.Null();

				var proc = new ProcedureStatement("Profile_SaveValue").NoErrorChecking();
				proc.Parameter(id);
				proc.Parameter(pathValue);

				_saveValueStatements.Add(proc);
			}

			private Variable ResolveName(string name)
			{
				Variable variable;
				// Each distinct name is resolved once per batch, and repeated names reuse the same
				// variable. Changes to /a/b and /a/c therefore resolve "a" only once.
				if (!_resolvedNames.TryGetValue(name, out variable))
				{
					var nameArg = Expression.Literal(name, DbType.StringFixedLength).DoNotParameterize();

					// The variable's alias comes from this batch's alias generator, seeded with
					// the name.
					variable = Variable(_generate.Alias(name), DbType.Binary);
					var proc = new ProcedureStatement("Profile_ResolveName").NoErrorChecking();
					proc.Parameter(nameArg);
					proc.OutputParameter(variable);

					_resolveNameStatements.Add(proc);
					_resolvedNames.Add(name, variable);
				}
				return variable;
			}
		}
	}
}
