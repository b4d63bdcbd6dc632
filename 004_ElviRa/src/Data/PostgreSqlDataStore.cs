/*
 * Each of the three entry points opens its own connection. Execute hands a batch to the nested
 * BatchRun, which walks the statements recursively. BatchRun keeps the row count of the last
 * statement and passes it into the renderer for the next one. Rendered parameters are bound
 * positionally as p0, p1 and so on. Blob reads and writes bypass the renderer and use direct SQL
 * against the table, column and row ID that BlobInfo names.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using ElviRa.Relational;
using Npgsql;
using NpgsqlTypes;
using StatementType = ElviRa.Relational.StatementType;

namespace ElviRa.Data
{
	/// <summary>
	/// The relational store on PostgreSQL. A batch runs in one transaction on one connection: its
	/// temporary tables are created first, then its statements run one by one, each rendered with
	/// the current values of the batch's variables as parameters. Selects that assign variables
	/// set them from the last row read; other selects fill their Result. A throw statement or a
	/// server error rolls the whole batch back; a broken unique key is a UniquenessException.
	/// </summary>
	public class PostgreSqlDataStore : IDataStore
	{
		/// <summary>
		/// 1,048,576 bytes per chunk.
		/// </summary>
		private const int BlobChunkSize = 1 << 20;
		private readonly string _connectionString;

		public PostgreSqlDataStore(string connectionString)
		{
			_connectionString = connectionString;
		}

		public void Execute(Batch batch)
		{
			try
			{
				using (NpgsqlConnection connection = Open())
				using (NpgsqlTransaction transaction = connection.BeginTransaction())
				{
					BatchRun run = new BatchRun(connection, transaction);
					// Temporary tables are created before any statement runs, so every statement
					// can use them; they have no parameters and no prior row count.
					foreach (Table table in batch.TempTables)
						run.NonQuery(new PostgreSqlRenderer(0).CreateTable(table), new List<KeyValuePair<object, DbType>>());
					run.Execute(batch.Statements);
					transaction.Commit();
				}
			}
			catch (PostgresException ex) when (ex.SqlState == PostgresErrorCodes.UniqueViolation)
			{
				throw new UniquenessException(ex.MessageText, ex);
			}
		}

		/// <summary>
		/// Writes the stream to the blob column in chunks, so a large blob is never held whole.
		/// </summary>
		public void WriteBlob(BlobInfo info, Stream source)
		{
			string column = PostgreSqlRenderer.Quote(info.Column);
			byte[] buffer = new byte[BlobChunkSize];
			using (NpgsqlConnection connection = Open())
			using (NpgsqlTransaction transaction = connection.BeginTransaction())
			{
				bool first = true;
				int read;
				// An empty stream sends no UPDATE, so the column keeps its previous value.
				while ((read = ReadChunk(source, buffer)) > 0)
				{
					// The last chunk is usually shorter than the buffer, so only the bytes
					// actually read are copied into the parameter.
					byte[] chunk = new byte[read];
					Buffer.BlockCopy(buffer, 0, chunk, 0, read);
					// The first chunk replaces the column and later chunks append to it with ||. A
					// 2.5 MiB stream gives one SET followed by two appends, of 1 MiB and 0.5 MiB.
					using (NpgsqlCommand command = new NpgsqlCommand(
						"UPDATE " + PostgreSqlRenderer.QuoteQualified(info.Table) + " SET " + column + " = " + (first ? "" : column + " || ") + "@data WHERE \"ID\" = @id",
						connection, transaction))
					{
						command.Parameters.Add(new NpgsqlParameter("data", NpgsqlDbType.Bytea) { Value = chunk });
						command.Parameters.Add(new NpgsqlParameter("id", NpgsqlDbType.Integer) { Value = info.ID });
						command.ExecuteNonQuery();
					}
					first = false;
				}
				// Because all chunks share one transaction, a failure partway through leaves the
				// old value in place.
				transaction.Commit();
			}
		}

		private static int ReadChunk(Stream source, byte[] buffer)
		{
			int total = 0, read;
			// Stream.Read may return fewer bytes than asked for, so this loops until the buffer is
			// full or the stream ends. A short total therefore means end of stream.
			while (total < buffer.Length && (read = source.Read(buffer, total, buffer.Length - total)) > 0)
				total += read;
			return total;
		}

		public void ReadBlob(BlobInfo info, Stream destination)
		{
			using (NpgsqlConnection connection = Open())
			using (NpgsqlCommand command = new NpgsqlCommand(
				"SELECT " + PostgreSqlRenderer.Quote(info.Column) + " FROM " + PostgreSqlRenderer.QuoteQualified(info.Table) + " WHERE \"ID\" = @id", connection))
			{
				command.Parameters.Add(new NpgsqlParameter("id", NpgsqlDbType.Integer) { Value = info.ID });
				// The whole value is read into memory at once. A NULL column or a missing row
				// writes nothing to the destination.
				byte[] content = command.ExecuteScalar() as byte[];
				if (content != null)
					destination.Write(content, 0, content.Length);
			}
		}

		private NpgsqlConnection Open()
		{
			NpgsqlConnection connection = new NpgsqlConnection(_connectionString);
			connection.Open();
			return connection;
		}

		/// <summary>
		/// Runs the statements of one batch on the caller's connection and transaction.
		/// </summary>
		private class BatchRun
		{
			private readonly NpgsqlConnection _connection;
			private readonly NpgsqlTransaction _transaction;
			/// <summary>
			/// The row count of the last insert, update, delete or select. If and Procedure
			/// statements leave it unchanged.
			/// </summary>
			private int _rowcount;

			public BatchRun(NpgsqlConnection connection, NpgsqlTransaction transaction)
			{
				_connection = connection;
				_transaction = transaction;
			}

			public void Execute(Statement statement)
			{
				// A fresh renderer is made for each statement, seeded with the previous row count;
				// the parameters it collects are the ones bound to that statement.
				PostgreSqlRenderer renderer = new PostgreSqlRenderer(_rowcount);
				switch (statement.Type)
				{
					case StatementType.Collection:
						foreach (Statement inner in (StatementCollection)statement)
							Execute(inner);
						break;
					case StatementType.Select:
						Select((SelectStatement)statement, renderer);
						break;
					case StatementType.Insert:
						InsertStatement insert = (InsertStatement)statement;
						_rowcount = NonQuery(renderer.Insert(insert), renderer.Parameters);
						if (insert.CaptureIdentity != null)
							Assign(insert.CaptureIdentity, Scalar("SELECT lastval()", new List<KeyValuePair<object, DbType>>()));
						break;
					case StatementType.Update:
						_rowcount = NonQuery(renderer.Update((UpdateStatement)statement), renderer.Parameters);
						break;
					case StatementType.Delete:
						_rowcount = NonQuery(renderer.Delete((DeleteStatement)statement), renderer.Parameters);
						break;
					case StatementType.Procedure:
						Procedure((ProcedureStatement)statement, renderer);
						break;
					case StatementType.If:
						IfStatement ifstatement = (IfStatement)statement;
						// The condition is rendered as a scalar query, and the inner statements
						// run only when it yields 1. An empty result is null, which converts to 0,
						// so they are skipped.
						if (Convert.ToInt32(Scalar(renderer.Condition(ifstatement.Condition), renderer.Parameters)) == 1)
							Execute(ifstatement.Statements);
						break;
					case StatementType.Throw:
						throw new DataException(((ThrowStatement)statement).Message);
				}
			}

			private void Select(SelectStatement select, PostgreSqlRenderer renderer)
			{
				SimpleSelectStatement simple = select as SimpleSelectStatement;
				using (NpgsqlCommand command = Command(renderer.Select(select), renderer.Parameters))
				using (NpgsqlDataReader reader = command.ExecuteReader())
				{
					// Every row overwrites the variables by column position, so they end with the
					// last row's values. No rows leaves them untouched.
					if (simple != null && simple.Assignments.Count > 0)
					{
						int rows = 0;
						while (reader.Read())
						{
							++rows;
							for (int i = 0; i < simple.Assignments.Count; ++i)
								Assign(simple.Assignments[i].Key, reader.GetValue(i));
						}
						_rowcount = rows;
						return;
					}

					DataTable result = new DataTable();
					for (int i = 0; i < reader.FieldCount; ++i)
					{
						string name = reader.GetName(i);
						// Repeated column names get a numeric suffix starting at 2: two "ID"
						// columns become "ID" and "ID2", and a third becomes "ID3".
						for (int n = 2; result.Columns.Contains(name); ++n)
							name = reader.GetName(i) + n.ToString(CultureInfo.InvariantCulture);
						result.Columns.Add(name, reader.GetFieldType(i));
					}
					object[] values = new object[reader.FieldCount];
					while (reader.Read())
					{
						reader.GetValues(values);
						// Rows.Add copies the values into a new row, so the one array can be
						// reused for every row.
						result.Rows.Add(values);
					}
					select.Result = result;
					_rowcount = result.Rows.Count;
				}
			}

			private void Procedure(ProcedureStatement procedure, PostgreSqlRenderer renderer)
			{
				using (NpgsqlCommand command = Command(renderer.Procedure(procedure), renderer.Parameters))
				using (NpgsqlDataReader reader = command.ExecuteReader())
				{
					// Output parameters are taken by position from the first row only. If there is
					// no row, they stay unassigned.
					if (procedure.OutputParameters.Count > 0 && reader.Read())
					{
						for (int i = 0; i < procedure.OutputParameters.Count; ++i)
							Assign(procedure.OutputParameters[i], reader.GetValue(i));
					}
				}
			}

			public int NonQuery(string text, List<KeyValuePair<object, DbType>> parameters)
			{
				using (NpgsqlCommand command = Command(text, parameters))
					return command.ExecuteNonQuery();
			}

			private object Scalar(string text, List<KeyValuePair<object, DbType>> parameters)
			{
				using (NpgsqlCommand command = Command(text, parameters))
					return command.ExecuteScalar();
			}

			private NpgsqlCommand Command(string text, List<KeyValuePair<object, DbType>> parameters)
			{
				NpgsqlCommand command = new NpgsqlCommand(text, _connection, _transaction);
				for (int i = 0; i < parameters.Count; ++i)
					command.Parameters.Add(Parameter("p" + i.ToString(CultureInfo.InvariantCulture), parameters[i].Key, parameters[i].Value));
				return command;
			}

			/// <summary>
			/// A variable's value takes the .NET type of its declared DbType, as it would from a
			/// typed output parameter.
			/// </summary>
			private static void Assign(Variable variable, object value)
			{
				variable.IsAssigned = true;
				// For example, lastval() returns a bigint, so an Int32 variable receives
				// Convert.ToInt32 of that Int64.
				variable.Value = value == null || value == DBNull.Value ? DBNull.Value : ValueOf(variable.DbType, value);
			}

			private static object ValueOf(DbType dbtype, object value)
			{
				switch (dbtype)
				{
					case DbType.Boolean: return Convert.ToBoolean(value, CultureInfo.InvariantCulture);
					case DbType.Byte: return Convert.ToByte(value, CultureInfo.InvariantCulture);
					case DbType.Int16: return Convert.ToInt16(value, CultureInfo.InvariantCulture);
					case DbType.Int32: return Convert.ToInt32(value, CultureInfo.InvariantCulture);
					case DbType.Int64: return Convert.ToInt64(value, CultureInfo.InvariantCulture);
					case DbType.Double: return Convert.ToDouble(value, CultureInfo.InvariantCulture);
					case DbType.Decimal: return Convert.ToDecimal(value, CultureInfo.InvariantCulture);
					default: return value;
				}
			}

			/// <summary>
			/// Strings go untyped, so the server reads them as the type their place needs, as it
			/// would a quoted constant; flags go as 0 or 1.
			/// </summary>
			private static NpgsqlParameter Parameter(string name, object value, DbType dbtype)
			{
				NpgsqlParameter parameter = new NpgsqlParameter { ParameterName = name };
				bool isnull = value == null || value == DBNull.Value;
				switch (dbtype)
				{
					case DbType.AnsiString:
					case DbType.AnsiStringFixedLength:
					case DbType.String:
					case DbType.StringFixedLength:
						parameter.NpgsqlDbType = NpgsqlDbType.Unknown;
						// Non-string values given a string type are sent as invariant text, so 1.5
						// goes as "1.5".
						parameter.Value = isnull ? DBNull.Value : (object)Convert.ToString(value, CultureInfo.InvariantCulture);
						return parameter;
					case DbType.Object:
						// No type is set here, so Npgsql infers one from the value.
						parameter.Value = isnull ? DBNull.Value : value;
						return parameter;
				}
				parameter.NpgsqlDbType = TypeOf(dbtype);
				parameter.Value = isnull ? DBNull.Value : ValueFor(parameter.NpgsqlDbType, value);
				return parameter;
			}

			private static NpgsqlDbType TypeOf(DbType dbtype)
			{
				switch (dbtype)
				{
					// A flag maps to integer, and ValueFor turns true into 1 and false into 0.
					// UInt32 goes to bigint because its values can exceed int range.
					case DbType.Boolean: case DbType.Int32: case DbType.UInt16: return NpgsqlDbType.Integer;
					case DbType.Byte: case DbType.SByte: case DbType.Int16: return NpgsqlDbType.Smallint;
					case DbType.Int64: case DbType.UInt32: return NpgsqlDbType.Bigint;
					case DbType.Single: return NpgsqlDbType.Real;
					case DbType.Double: return NpgsqlDbType.Double;
					case DbType.Binary: return NpgsqlDbType.Bytea;
					case DbType.Date: return NpgsqlDbType.Date;
					case DbType.DateTime: case DbType.DateTime2: return NpgsqlDbType.Timestamp;
					case DbType.Guid: return NpgsqlDbType.Uuid;
					// Every DbType not listed falls here. Its value must therefore be one that
					// Convert.ToDecimal accepts.
					default: return NpgsqlDbType.Numeric;
				}
			}

			private static object ValueFor(NpgsqlDbType type, object value)
			{
				switch (type)
				{
					// Convert throws OverflowException when a value does not fit, such as an Int64
					// above int.MaxValue sent as Int32.
					case NpgsqlDbType.Integer: return Convert.ToInt32(value, CultureInfo.InvariantCulture);
					case NpgsqlDbType.Smallint: return Convert.ToInt16(value, CultureInfo.InvariantCulture);
					case NpgsqlDbType.Bigint: return Convert.ToInt64(value, CultureInfo.InvariantCulture);
					case NpgsqlDbType.Numeric: return Convert.ToDecimal(value, CultureInfo.InvariantCulture);
					default: return value;
				}
			}
		}
	}
}
