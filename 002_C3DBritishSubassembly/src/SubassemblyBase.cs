using System;
using System.Collections.Generic;
using System.Reflection;

using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.Runtime;

namespace C3DBritishSubassembly
{
    /// <summary>
    ///  Base class for all subassembly, every subassembly (link,shape group) should derive from it.
    /// </summary>
    public abstract class SubassemblyBase
    {
        private List<FieldInfo> inputFieldList;
        /// <summary>
        /// Every comment here is taken from the current document's corridor state at construction,
        /// so an instance stays tied to that document.
        /// </summary>
        protected CorridorState ContextCorridorState; 
 
        // CONSTRUCTOR
        public SubassemblyBase()
        {
            ContextCorridorState  = CivilApplication.ActiveDocument.CorridorState;
        }

        // METHODS
        /// <summary>
        /// Each sub-class implement their own draw algorithm here.
        /// </summary>
        protected abstract void DrawImplement();
        virtual public void GetOutputParameters() { }
        virtual public void GetLogicalNames() { }

        /// <summary>
        /// Write the value of all input file back to the Runtime library.
        /// </summary>
        public void GetInputParameters()
        {
            // Initializa the ParamFieldList for first run.
            if (inputFieldList == null)
            {
                // The reflected field list is built once per instance and reused by both the
                // write-back and the read passes.
                inputFieldList = new List<FieldInfo>();
                InitializeInputParameterList();
            }

            ParamLongCollection paramdata = ContextCorridorState.ParamsLong;
            ParamDoubleCollection paramdatadouble = ContextCorridorState.ParamsDouble;
            ParamStringCollection paramdatastring = ContextCorridorState.ParamsString;

            // Each InputParameter field registers its default under its ATC name, so a field whose
            // name string differs from the definition file is published under the wrong key.
            foreach (FieldInfo fi in inputFieldList)
            {
                Type paramType =  fi.FieldType;
                object paramObj = fi.GetValue(this);
                // InputParameter has a single type argument, so index 0 is the wrapped value type.
                Type paramTypeContent = paramType.GetGenericArguments()[0];

                // Get the ATC name
                FieldInfo _atcNameField = paramType.GetField("_atcName", BindingFlags.NonPublic | BindingFlags.Instance);
                string atcName = _atcNameField.GetValue(paramObj) as string;

                // Get the default value
                FieldInfo _defaultValue = paramType.GetField("_defaultValue", BindingFlags.NonPublic | BindingFlags.Instance);
                object paramValue = _defaultValue.GetValue(paramObj);
                
                // Only int, double, string and enum values are supported; any other wrapped type
                // throws.
                if (paramTypeContent == typeof(int))
                {
                    paramdata.Add(atcName, (int)paramValue);
                }

                else if (paramTypeContent == typeof(double))
                {
                    paramdatadouble.Add(atcName, (double)paramValue);
                }

                else if (paramTypeContent == typeof(string))
                {
                    paramdatastring.Add(atcName, (string)paramValue);
                }

                // Enum class
                else if (paramTypeContent.BaseType == typeof(System.Enum))
                {
                    paramdata.Add(atcName, (int)paramValue);
                }

                else
                {
                    throw new SubassemblyException("Wrong in execution Input parameter and atc mapping, make sure you typed exactly the same string for parameter definition and atc file");
                }
            }
        }

        /// <summary>
        /// Read the CorridorState file and initializa the corrsponding parameter. Must be called during draw phase to retrieve user input.
        /// </summary>
        private void InitInputParameters()
        {
            // Initializa the ParamFieldList for first run.
            if (inputFieldList == null)
            {
                inputFieldList = new List<FieldInfo>();
                InitializeInputParameterList();
            }

            ParamLongCollection paramdata = ContextCorridorState.ParamsLong;
            ParamDoubleCollection paramdatadouble = ContextCorridorState.ParamsDouble;
            ParamStringCollection paramdatastring = ContextCorridorState.ParamsString;

            // Values are read back by ATC name and pushed through the Value setter, which also
            // writes each value back to the corridor state.
            foreach (FieldInfo fi in inputFieldList)
            {
                Type paramType =  fi.FieldType;
                object paramObj = fi.GetValue(this);
                PropertyInfo  _value = paramType.GetProperty("Value");
                Type paramTypeContent = paramType.GetGenericArguments()[0];

                FieldInfo _atcNameField = paramType.GetField("_atcName", BindingFlags.NonPublic | BindingFlags.Instance );
                string atcName = _atcNameField.GetValue(paramObj) as string;

                object obj = null;

                if (paramTypeContent == typeof(int))
                {
                    obj = paramdata.Value(atcName); 
                }

                else if (paramTypeContent == typeof (double)) 
                {
                    obj = paramdatadouble.Value(atcName); 
                }
                else if (paramTypeContent == typeof (string)) {
                    obj= paramdatastring.Value(atcName); 
                }
                        
                // Enum class
                else if (paramTypeContent.BaseType == typeof(System.Enum))
                {
                    obj = paramdata.Value(atcName);
                }
                else
                {
                    throw new SubassemblyException("Wrong in execution Input parameter and atc mapping, make sure you typed exactly the same string for parameter definition and atc file");
                }

                // Setting Value with reflection runs the same write-back path as an assignment in
                // code.
                _value.SetValue(paramObj, obj, null);
            }
        }


        /// <summary>
        /// Initializing the field information list by obtaining all of the member variables in the subassembly that has a generic time InputParameter.
        /// </summary>
        private void InitializeInputParameterList()
        {
            Type subType = this.GetType();
            // Only non-public instance fields are scanned, so an InputParameter field declared
            // public is never registered.
            FieldInfo[] allFields = subType.GetFields(BindingFlags.NonPublic | BindingFlags.Instance);

            foreach (FieldInfo fd in allFields)
            {
                // Dummy statement to suppress error
                Type parameterType = typeof(InputParameter<>).GetGenericTypeDefinition();
                try
                {
                    // GetGenericTypeDefinition throws InvalidOperationException for non-generic
                    // field types, and the catch below skips those fields.
                    if( fd.FieldType.GetGenericTypeDefinition() == typeof(InputParameter<>))
                        inputFieldList.Add(fd);
                }

                // This IGeniricType is not a Generic type.
                catch (InvalidOperationException){}
            }
        }

        /// <summary>
        /// This method includes all of the drawing algorithm and can be called by the custum subassembly class.
        /// </summary>
        public void Draw()
        {
            // Inputs are read before drawing, so DrawImplement always sees the current corridor
            // values.
            try
            {
                InitInputParameters();
                DrawImplement();        // Yes, this is the way I want to call virtual method
            }
            catch (SubassemblyException sex)
            {
                RecordError(sex.ErrorType, sex.Message);
            }
            catch   (Autodesk.Civil.CivilException civilEx)
            {
                RecordError(CorridorError.GeneralError, "An internal error of Civil3D occured:" + civilEx.Message);
            }
            catch (Exception ex)
            {
                RecordError(CorridorError.GeneralError,  ex.Message);
            }
        }

        protected void RecordWarning(CorridorError errorType, string msg)
        {
            ContextCorridorState.RecordError(errorType, CorridorErrorLevel.Warning, msg, this.GetType().ToString(), true);
        }

        protected void RecordError(CorridorError errorType, string msg)
        {
            ContextCorridorState.RecordError(errorType, CorridorErrorLevel.Error, msg, this.GetType().ToString(), true);
        }
    }
}
