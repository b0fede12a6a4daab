using System;

using Autodesk.Civil.Runtime;
namespace C3DBritishSubassembly
{
    /// <summary>
    /// This generic class contains a parameter that can be used in any subassembly.
    /// 
    /// As a by product, we are also writing back value to Runtime library
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class InputParameter<T>
    {
        /// <summary>
        /// Holds one named corridor input, with its default, its current value and the corridor
        /// state it writes to.
        /// </summary>
        CorridorState _cs;
        T _defaultValue;
        T _paramValue;
        string _atcName;
        
        public T DefaultValue
        {
            get { return _defaultValue; }
        }

        public T Value
        {
            get { return _paramValue; }

            // Set the value means set back to the Corridor state, ie. write back!
            set
            {
                // Every assignment is written back to the corridor state as well as stored
                // locally.
                _paramValue = value;
                WriteBackValue(value);
            }
        }

        public InputParameter(string atcName, T defaultValue, CorridorState cs)
        {
            _atcName = atcName;
            _defaultValue = defaultValue;
            _cs = cs;
        }

        /// <summary>
        /// Override the implicit conversion operator to enable implict conversion
        /// </summary>
        /// <param name="type"></param>
        /// <returns></returns>
        public static implicit operator T(InputParameter<T> type)
        {
            // Converts implicitly to the current value, not the default; the value stays at
            // default(T) until it has been read or assigned.
            return type._paramValue;
        }

       
        // METHODS
        /// <summary>
        /// Set the value back to default
        /// </summary>
        public void SetToDefault()
        {
            Value = _defaultValue;
        }

        #region Private Methods
        /// <summary>
        /// This is the function to write the value back to the Runtime
        /// </summary>
        /// <param name="newValue"></param>
        private void WriteBackValue(T newValue)
        {
            ParamLongCollection paramdata = _cs.ParamsLong;
            ParamDoubleCollection paramdatadouble = _cs.ParamsDouble;
            ParamStringCollection paramdatastring = _cs.ParamsString;

            // The parameter type selects the collection. An enum has an Int32 type code, so its
            // cast through IConvertible runs for enums too. Any type that is not double, string or
            // int-based is stored locally only and never written back.
            IConvertible thisT = newValue as IConvertible;
            Type t = typeof(T);
            TypeCode tc =  Type.GetTypeCode(t);  
                switch(tc)
                {
		            case TypeCode.Double:
                        double newdouble = (Double)thisT;
			            paramdatadouble.Add(_atcName, newdouble);
			            break;

		            case TypeCode.String:
                        string newString = (string)thisT;
			            paramdatastring.Add(_atcName, newString);
			            break;

		            case TypeCode.Int32:
                        int newInt = (int)thisT;
                        paramdata.Add(_atcName, newInt);
			            break;
                    }
        }
        #endregion
    }
}
