/*
 * Holds compile-time string constants for the project's full and short names, its namespace and a
 * strong-name key file path.
 */
namespace PelriTia {
    internal static class modMain {
        internal const string PROJECT_NAME = "Control Library";
        internal const string PROJECT_NAME_SHORT = "Control";
        internal const string PROJECT_NAMESPACE = "PelriTia";
        internal const string PROJECT_ASSEMBLY_KEY = @"X:\VB60\Dlls\Control.snk";
    }
}
