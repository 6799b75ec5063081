// Stand-in for the OLE DB data shaping provider (Provider=MSDataShape over Data Provider=SQLOLEDB),
// which can't be had here; Mono's System.Data.OleDb is not implemented. A small working replacement
// with only the members that 010_VBShaping's form uses. It parses the SHAPE command
//   SHAPE {sql} APPEND (child [AS name] RELATE parentColumn TO childColumn) [AS name], SUM(name.column) AS name
// where child is {sql} or a nested (SHAPE ...), runs each {sql} through System.Data.SqlClient on the
// server that the connection string names (? placeholders are bound in order), relates each parent
// row to its child rows and returns each chapter column as a nested OleDbDataReader.
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Text.RegularExpressions;

namespace System.Data.OleDb
{
	public delegate void OleDbInfoMessageEventHandler(object sender, OleDbInfoMessageEventArgs e);

	public sealed class OleDbInfoMessageEventArgs : EventArgs { }

	public enum OleDbType { Char = 129 }

	public sealed class OleDbParameter
	{
		public string ParameterName { get; set; }
		public object Value { get; set; }
		public OleDbType OleDbType { get; set; }
		public int Size { get; set; }
	}

	public sealed class OleDbConnection
	{
		internal SqlConnection Connection;

		public string ConnectionString { get; set; }

		public event OleDbInfoMessageEventHandler InfoMessage;

		/// <summary>Opens a SqlClient connection to the server, catalog and security that the OLE DB string names.</summary>
		public void Open()
		{
			var oleDb = new DbConnectionStringBuilder { ConnectionString = ConnectionString };
			var sql = new SqlConnectionStringBuilder();
			foreach (string key in new[] { "Data Source", "Initial Catalog", "Integrated Security", "User ID", "Password" })
				if (oleDb.TryGetValue(key, out object value)) sql[key] = value;
			Connection = new SqlConnection(sql.ConnectionString);
			Connection.InfoMessage += (sender, e) => InfoMessage?.Invoke(this, new OleDbInfoMessageEventArgs());
			Connection.Open();
		}
	}

	public sealed class OleDbCommand : IDisposable
	{
		public OleDbConnection Connection { get; set; }
		public string CommandText { get; set; }
		public List<OleDbParameter> Parameters { get; } = new List<OleDbParameter>();

		public OleDbDataReader ExecuteReader()
		{
			return new OleDbDataReader(new ShapeParser(this).Parse());
		}

		public void Dispose() { }
	}

	/// <summary>Reads a rowset; a chapter column's value comes back as a reader over its child rows.</summary>
	public sealed class OleDbDataReader
	{
		readonly Rowset rowset;
		int row = -1;

		internal OleDbDataReader(Rowset rowset) { this.rowset = rowset; }

		public bool Read() { return ++row < rowset.Rows.Count; }

		public object this[string name]
		{
			get
			{
				object value = rowset.Rows[row][rowset.IndexOf(name)];
				return value is Rowset chapter ? new OleDbDataReader(chapter) : value;
			}
		}

		public void Close() { }
	}

	internal sealed class Rowset
	{
		public List<string> Columns = new List<string>();
		public List<object[]> Rows = new List<object[]>();

		/// <summary>A column's position; names are compared without case.</summary>
		public int IndexOf(string name)
		{
			int index = Columns.FindIndex(c => string.Equals(c, name, StringComparison.OrdinalIgnoreCase));
			return index >= 0 ? index : throw new IndexOutOfRangeException(name);
		}

		public void Append(string name, Func<object[], object> value)
		{
			Columns.Add(name);
			Rows = Rows.Select(r => r.Concat(new[] { value(r) }).ToArray()).ToList();
		}
	}

	/// <summary>Parses and runs a SHAPE command.</summary>
	internal sealed class ShapeParser
	{
		readonly OleDbCommand command;
		readonly List<string> tokens;
		int position, parameter;

		public ShapeParser(OleDbCommand command)
		{
			this.command = command;
			tokens = Regex.Matches(command.CommandText, @"\{[^}]*\}|[(),]|[\w.]+").Cast<Match>().Select(m => m.Value).ToList();
		}

		public Rowset Parse()
		{
			Rowset rowset = Shape();
			return position == tokens.Count ? rowset : throw new InvalidOperationException("Unexpected " + tokens[position]);
		}

		string Next() { return position < tokens.Count ? tokens[position++] : throw new InvalidOperationException("Unexpected end of command"); }

		bool Accept(string token)
		{
			if (position >= tokens.Count || !string.Equals(tokens[position], token, StringComparison.OrdinalIgnoreCase)) return false;
			position++;
			return true;
		}

		void Expect(string token)
		{
			if (!Accept(token)) throw new InvalidOperationException("Expected " + token + " at " + (position < tokens.Count ? tokens[position] : "the end"));
		}

		Rowset Shape()
		{
			Expect("SHAPE");
			Rowset parent = Child();
			if (Accept("APPEND"))
				do
				{
					if (Accept("SUM"))
					{
						Expect("(");
						string[] chapterColumn = Next().Split('.');
						Expect(")");
						Expect("AS");
						int chapter = parent.IndexOf(chapterColumn[0]);
						parent.Append(Next(), r =>
						{
							Rowset rows = (Rowset)r[chapter];
							int column = rows.IndexOf(chapterColumn[1]);
							return rows.Rows.Sum(c => c[column] is DBNull ? 0m : Convert.ToDecimal(c[column]));
						});
						continue;
					}
					Expect("(");
					Rowset child = Child();
					string name = Accept("AS") ? Next() : "Chapter" + parent.Columns.Count;
					Expect("RELATE");
					int parentColumn = parent.IndexOf(Next());
					Expect("TO");
					int childColumn = child.IndexOf(Next());
					Expect(")");
					if (Accept("AS")) name = Next();
					parent.Append(name, r => new Rowset
					{
						Columns = child.Columns,
						Rows = child.Rows.Where(c => Equals(c[childColumn], r[parentColumn])).ToList(),
					});
				} while (Accept(","));
			return parent;
		}

		Rowset Child()
		{
			if (Accept("("))
			{
				Rowset shape = Shape();
				Expect(")");
				return shape;
			}
			string sql = Next();
			return sql.StartsWith("{") ? Query(sql.Substring(1, sql.Length - 2)) : throw new InvalidOperationException("Expected {sql} at " + sql);
		}

		/// <summary>Runs one {sql} with its ? placeholders bound, in order, to the command's parameters.</summary>
		Rowset Query(string text)
		{
			var sql = new SqlCommand { Connection = command.Connection.Connection };
			sql.CommandText = Regex.Replace(text, @"\?", m =>
			{
				OleDbParameter value = command.Parameters[parameter];
				// Char is the only OleDbType here.
				sql.Parameters.Add(new SqlParameter("@p" + parameter, SqlDbType.Char, value.Size) { Value = value.Value });
				return "@p" + parameter++;
			});
			var rowset = new Rowset();
			using (SqlDataReader reader = sql.ExecuteReader())
			{
				for (int i = 0; i < reader.FieldCount; i++) rowset.Columns.Add(reader.GetName(i));
				while (reader.Read())
				{
					var values = new object[reader.FieldCount];
					reader.GetValues(values);
					rowset.Rows.Add(values);
				}
			}
			return rowset;
		}
	}
}
