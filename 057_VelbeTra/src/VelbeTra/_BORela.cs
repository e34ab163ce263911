/*
 * Plain data class with two string fields and an integer Prompt.
 */
namespace VelbeTra
{
	public class _BORela
	{
		public string Pk;
		public string Fk;       // [Pk].[fldName]
		public int Prompt;
	}
}
