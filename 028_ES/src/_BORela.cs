/*
 * Plain data holder pairing Pk and Fk strings with an integer Prompt.
 */
using System.Runtime;

public class _BORela
{
    public string Pk;
    public string Fk;
    public int Prompt;
}
