/*
 * A list type for ESDm objects, built on BOList with nothing added.
 */
using ESCore;

public class ESDms : BOList<ESDm>
{
	public ESDms()
		: base()
	{
	}
}
