// The form's string table (StringTable.Lookup): its encoded entries are not in the repository and are
// not decoded here, so every lookup finds nothing and gives empty text.
namespace StringTable
{
	static class Lookup
	{
		public static string Get(int n)
		{
			return "";
		}
	}
}
