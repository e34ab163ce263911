/*
 * Keeps one constant string that code in ClESRule can share.
 */
namespace ClESRule
{
    static class SampleConstants
    {
        public const string HelloWorldText = "hello world";
    }
}
