/*
 * Declares a plugin interface executed with a CIO and offline flag, plus a struct of short arrays
 * and boolean flags.
 */
namespace LANNOTRA
{

    public interface IPlugin
    {
        void Execute(CIO io, bool ifOffline);
    }

    public struct SearchTrace
    {
        public short[] baud;
        public short[] protocol;
        public bool checksmDisable, checkEnable, n81, e81, o81, n82;
    }
}
