// Stand-in for the host's architecture namespace (Autodesk.Aec): the parts import it and call
// nothing of it.
namespace Autodesk.Aec
{
    internal static class Placeholder { }
}
