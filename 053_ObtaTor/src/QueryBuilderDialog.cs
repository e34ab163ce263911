/*
 * Nested private types the dialog uses: query clause kinds, field descriptors, grid positions and
 * numbered column properties.
 */
using ObtaTor;

internal partial class QueryBuilderDialog : BaseDialogForm
{
	private enum QueryClauseKind
	{
		Table = 0,
		Fields = 1,
		All = 2,
		Group = 3,
		Order = 4
	}

	private struct FieldDescriptor
	{
		public FieldKind Kind;
		public string Name;
		public string Alias;
		public string Expression;
	}

	private struct Location
	{
		public int Row;
		public int Column;
	}

	// Column settings
	private enum ColumnProperty
	{
		/// <summary>
		/// Starts at 1, so SheetName is 2 and OldTabName is 11.
		/// </summary>
		TableName = 1,
		SheetName,
		Created,
		Style,
		ExtDown,
		ExtRight,
		Hidden,
		AliasName,
		Required,
		TableId,
		OldTabName
	}
}
