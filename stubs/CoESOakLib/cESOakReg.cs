// Stand-in for the COM licence library CoESOakLib, which is not in the repo. Its registration
// check stays in force: s1() always refuses, with the reason in errNumber and errDescription.
namespace CoESOakLib
{
    public class cESOakReg
    {
        public int errNumber { get; private set; }
        public string errDescription { get; private set; } = "";

        /// <summary>The registration check: refuses, since no licence can be had here.</summary>
        public bool s1()
        {
            errNumber = -1;
            errDescription = "CoESOakLib stand-in: no licence is registered on this machine.";
            return false;
        }
    }
}
