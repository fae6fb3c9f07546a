/*
 * Groups the project name, the assembly GUID and the manager GUID as string constants, so that
 * callers share one definition of each.
 */
namespace VTRTManager110
{

    static class modGUIDs
    {

        public const string PROJECT_NAME                            = "VTRTManager50";
        public const string ASSEMBLY_GUID                           = "7F5CBAC6-51D6-42C5-890A-0E5FD14287A4";
        public const string RTMANAGER_GUID                          = "973E84FE-D258-467E-AA63-90F801873DC6";

    }


}
