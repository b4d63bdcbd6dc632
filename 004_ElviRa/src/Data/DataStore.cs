using System;
using System.IO;
using ElviRa.Relational;

namespace ElviRa.Data
{
	/// <summary>
	/// Runs batches of statements against the relational store and streams blob columns.
	/// </summary>
	public interface IDataStore
	{
		void Execute(Batch batch);
		void WriteBlob(BlobInfo info, Stream source);
		void ReadBlob(BlobInfo info, Stream destination);
	}

	public interface Blob
	{
		void ReadTo(Stream destination);
		Stream Data { get; }
		int Size { get; }
		string CacheKey { get; }
		string ContentType { get; set; }
	}

	/// <summary>
	/// Where a blob lives: the column of the row with the given ID, and the size read with it. The
	/// store reaches the blob by the row's ID, so the handle read with it is not kept.
	/// </summary>
	public class BlobInfo
	{
		public readonly string Table;
		public readonly string Column;
		public readonly int ID;
		public readonly int Size;

		public BlobInfo(string table, string column, int id, object handle, int size)
		{
			Table = table;
			Column = column;
			ID = id;
			Size = size;
		}
	}

	/// <summary>
	/// The string store: each distinct string is kept once in the String table and known by its ID.
	/// </summary>
	public class StringStoreModel
	{
		public static string ValueColumn { get { return "Value"; } }

		public virtual string Table { get { return "String"; } }

		/// <summary>
		/// Assigns the ID of the string to key, adding the string first when it is not stored yet.
		/// </summary>
		public virtual Statement StringToKey(Batch batch, AliasGenerator generate, Variable key, string value)
		{
			Variable valuevar = batch.InputParameter(generate.Alias("string"), System.Data.DbType.String, value);
			StatementCollection statements = new StatementCollection();

			SimpleSelectStatement find = new SimpleSelectStatement();
			FromClause strings = find.From(Table);
			strings.OnFieldEqual(ValueColumn, valuevar);
			find.Assign(key, strings["ID"]);
			statements.Add(find);

			InsertStatement insert = new InsertStatement(Table, key);
			insert.Insert(ValueColumn, valuevar);
			statements.Add(new IfStatement(Predicate.IsNull(key), insert));
			return statements;
		}
	}

	/// <summary>
	/// The blob store: rows of the Blob table hold the content, its SHA-1 hash and the string ID of
	/// its content type.
	/// </summary>
	public class BlobStoreModel : StringStoreModel
	{
		public static string HashColumn { get { return "Hash"; } }

		public override string Table { get { return "Blob"; } }

		/// <summary>
		/// Adds a row holding the given content and assigns its new ID to key.
		/// </summary>
		public override Statement StringToKey(Batch batch, AliasGenerator generate, Variable key, string value)
		{
			InsertStatement insert = new InsertStatement(Table, key);
			insert.Insert(ValueColumn, System.Text.Encoding.UTF8.GetBytes(value));
			return insert;
		}

		/// <summary>
		/// Keys the row by the hash of its content and sets its content type.
		/// </summary>
		public Statement StringToKey(Batch batch, AliasGenerator generate, int id, byte[] hash, string contentType)
		{
			Variable contentTypeKey = batch.Variable(generate.Alias("contenttype"), System.Data.DbType.Int32);
			StatementCollection statements = new StatementCollection();
			statements.Add(new StringStoreModel().StringToKey(batch, generate, contentTypeKey, contentType));

			UpdateStatement update = new UpdateStatement(Table);
			update.Update(HashColumn, hash);
			update.Update("ContentType", contentTypeKey);
			update.WhereFieldEqual("ID", id);
			statements.Add(update);
			return statements;
		}

		public Statement GetBlobHandleStatement(Variable id, Variable handle)
		{
			SimpleSelectStatement select = new SimpleSelectStatement();
			FromClause blobs = select.From(Table);
			blobs.OnFieldEqual("ID", id);
			select.Assign(handle, Expression.BlobHandle(blobs[ValueColumn]));
			return select;
		}
	}
}
