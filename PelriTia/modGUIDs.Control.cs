/*
 * Holds fixed GUID-formatted strings as compile-time constants: one for the assembly, then a class
 * ID and interface ID pair for each of two control names.
 */
namespace PelriTia {
    internal static class modGUIDs {
        internal const string ASSEMBLY_GUID = "75CB37AC-EEF5-44EE-8DDA-027C2E86E834";

        internal const string CCTRLSignalWatchClassID = "08DF92ED-A6AA-4F6E-8110-82E36D428BDA";
        internal const string CCTRLSignalWatchInterfaceID = "80D5432D-4221-4251-A50F-B38059751059";
        internal const string CCTRLWalkForwardClassID = "CE0EE2CE-8850-45F2-A689-D5037327FB02";
        internal const string CCTRLWalkForwardInterfaceID = "75DFAC3D-7C8B-4F41-972E-8D6DCFC92573";
    }
}
