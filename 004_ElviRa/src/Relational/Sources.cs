using System;
using System.Collections.Generic;
using System.Data;

namespace ElviRa.Relational
{
	public enum SourceType { Table, Select, Vector, Function }

	/// <summary>
	/// Anything a FROM clause can read: a table, a sub-select, a vector of values or a function.
	/// </summary>
	public interface Source
	{
		SourceType SourceType { get; }
	}

	/// <summary>
	/// Anything an insert can write to.
	/// </summary>
	public abstract class Target
	{
		public readonly string Name;

		protected Target(string name)
		{
			Name = name;
		}

		public override string ToString() { return Name; }
	}

	public class Table : Target, Source
	{
		public Table(string name) : base(name) {}

		SourceType Source.SourceType { get { return SourceType.Table; } }
	}

	public class TableColumn
	{
		public readonly string Name;
		public readonly DbType DbType;
		public readonly bool Unique;
		public readonly bool Identity;

		public TableColumn(string name, DbType dbtype, bool unique) : this(name, dbtype, unique, false) {}

		internal TableColumn(string name, DbType dbtype, bool unique, bool identity)
		{
			Name = name;
			DbType = dbtype;
			Unique = unique;
			Identity = identity;
		}
	}

	/// <summary>
	/// A table whose columns are defined by the batch that uses it; the data store creates it when
	/// the batch starts and drops it when the batch ends.
	/// </summary>
	public class InlineDefinedTable : Table
	{
		public readonly IList<TableColumn> Columns = new List<TableColumn>();
		public readonly IList<TableColumn> PrimaryKey = new List<TableColumn>();

		public InlineDefinedTable(string name) : base(name) {}

		public TableColumn DefineColumn(string name, DbType dbtype, bool primarykey)
		{
			TableColumn column = new TableColumn(name, dbtype, false);
			Columns.Add(column);
			if (primarykey)
				PrimaryKey.Add(column);
			return column;
		}

		public TableColumn DefineIdentityColumn(string name, bool primarykey)
		{
			TableColumn column = new TableColumn(name, DbType.Int32, false, true);
			Columns.Add(column);
			if (primarykey)
				PrimaryKey.Add(column);
			return column;
		}
	}

	public class TempTable : InlineDefinedTable
	{
		public TempTable(string name) : base(name) {}
	}

	public class TableVariable : InlineDefinedTable
	{
		public TableVariable(string name) : base(name) {}
	}

	/// <summary>
	/// A table variable shaped like a table type the schema defines.
	/// </summary>
	public class UserDefinedTableVariable : Table
	{
		public readonly string TypeName;

		public UserDefinedTableVariable(string name, string typename) : base(name)
		{
			TypeName = typename;
		}
	}

	/// <summary>
	/// A list of values read as a one-column table.
	/// </summary>
	public class Vector : Source
	{
		public readonly ListExpression Values;

		public Vector(ListExpression values)
		{
			Values = values;
		}

		public string FieldName { get { return "Value"; } }

		SourceType Source.SourceType { get { return SourceType.Vector; } }
	}
}
