public class ModOSInfo
{
    /// <summary>
    /// Reports the operating system, not the current process, so a 32-bit process on 64-bit Windows
    /// still gets true.
    /// </summary>
    public static bool Is64Bit()
    {
        return System.Environment.Is64BitOperatingSystem; //Operators: is this is a 64 bit system?
    }
}
