/*
 * Holds the project's display name, short name, namespace string and log file name as constants.
 */
namespace VTXLS19110
{
    internal sealed class modMain
    {
        internal const string PROJECT_NAME = "XLS-19";
        internal const string PROJECT_NAME_SHORT = "XLS19";
        internal const string PROJECT_NAMESPACE = "VTXLS19110";
        internal const string LOGFILE = "OT.log";
    }
}
