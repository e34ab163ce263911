/*
 * Lets a type expose an error number and a description, both read-only.
 */
namespace ESBasic
{
    public interface IErrInfo
    {
        int ErrNumber { get; }

        string ErrDescription { get; }
    }
}
