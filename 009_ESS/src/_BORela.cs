/// <summary>
/// Mutable data holder with two string fields and one integer field, no behavior.
/// </summary>
public class _BORela
{
	public string Pk;
	public string Fk;
	public int Prompt;
}
