// Stand-in for the host's runtime API (Autodesk.AutoCAD.Runtime): called members only.
using System;

namespace Autodesk.AutoCAD.Runtime
{
    /// <summary>Marks a method as a command typed at the host's command line.</summary>
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public sealed class CommandMethodAttribute : Attribute
    {
        public CommandMethodAttribute(string globalName) { GlobalName = globalName; }
        public string GlobalName { get; }
    }

    /// <summary>Created and initialised by the host when a part is loaded.</summary>
    public interface IExtensionApplication
    {
        void Initialize();
        void Terminate();
    }
}

namespace Autodesk.AutoCAD.Runtime
{
    public enum ErrorStatus { OK = 0, KeyNotFound = 6, NullObjectId = 5, WasErased = 84, DuplicateRecordName = 100, FileNotFound = 117 }

    /// <summary>The host's own exception, carrying an error status.</summary>
    public class Exception : System.Exception
    {
        public Exception(ErrorStatus errorStatus) : base(errorStatus.ToString()) { ErrorStatus = errorStatus; }
        public Exception(ErrorStatus errorStatus, string message) : base(message) { ErrorStatus = errorStatus; }
        public ErrorStatus ErrorStatus { get; }
    }
}
