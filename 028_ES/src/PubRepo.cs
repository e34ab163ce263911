/// <summary>
/// The shared repository that ESStd2dBarCodeRepo joins to its connection, so that its work commits
/// or rolls back with the bar code's save.
/// </summary>
public class PubRepo : BOSet
{
}
