/*
 * Restore is a stub that always returns false without doing anything.
 */
namespace ClipCfgMan
{
    class ClipCfgManRestore
    {
        static bool Restore()
        {
            return false;
        }
    }
}
