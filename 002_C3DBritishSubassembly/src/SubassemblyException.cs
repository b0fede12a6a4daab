using System;
using Autodesk.Civil.Runtime;

namespace C3DBritishSubassembly
{
    /// <summary>
    /// Exception raised by a subassembly
    /// </summary>
    public class SubassemblyException : ApplicationException
    {
        /// <summary>
        /// The type of error occured. This is used to record the error in the CorridorState.
        /// </summary>
        public CorridorError ErrorType
        {
            // Draw passes this value to RecordError.
            get;
            set;
        }
        public SubassemblyException(string msg):
            base("Subassembly level exception:" + msg)
        {
            // Errors default to GeneralError when no type is given.
            ErrorType = CorridorError.GeneralError;
        }

        public SubassemblyException(CorridorError error, string msg):
            base("Subassembly level exception:" + msg){
            ErrorType = error;
        }

    }
}
