/*
 * Builds a parameter object holding systolic and diastolic integers read from a late-bound source
 * object. FromJavascriptObject creates an instance and calls Populate, which lets the base class
 * populate itself first and then fetches Systolic and Diastolic by name, storing -1 for a database
 * null.
 */
using System;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace calvovio.library
{
    public class attach_params_bp : attach_params_abstract
    {
        private int _Systolic;
        private int _Diastolic;

        public attach_params_bp() 
        {
        }

        public int Systolic 
        {
            get 
            {
                return _Systolic;
            }
            set 
            {
                _Systolic = value;
            }
        }

        public int Diastolic 
        {
            get 
            {
                return _Diastolic;
            }
            set 
            {
                _Diastolic = value;
            }
        }

        protected override void Populate(object source)
        {
            if (source == null)
            {
                throw new ArgumentNullException("source");
            }

            base.Populate(RuntimeHelpers.GetObjectValue(source));
            // Each property is looked up by name at run time and read twice when present. DBNull
            // becomes -1, and any other value goes through Conversions.ToInteger, so "120" gives
            // 120 and a non-numeric value throws.
            this.Systolic = Conversions.ToInteger(Information.IsDBNull(RuntimeHelpers.GetObjectValue(NewLateBinding.LateGet(source, null, "Systolic", new object[0], null, null, null))) ? (object)(-1) : NewLateBinding.LateGet(source, null, "Systolic", new object[0], null, null, null));
            this.Diastolic = Conversions.ToInteger(Information.IsDBNull(RuntimeHelpers.GetObjectValue(NewLateBinding.LateGet(source, null, "Diastolic", new object[0], null, null, null))) ? (object)(-1) : NewLateBinding.LateGet(source, null, "Diastolic", new object[0], null, null, null));
        }

        /// <summary>
        /// Factory entry point: a null source throws ArgumentNullException before any instance is
        /// built.
        /// </summary>
        public static attach_params_bp FromJavascriptObject(object source)
        {
            if (source == null)
            {
                throw new ArgumentNullException("source");
            }
            attach_params_bp oParams = new attach_params_bp();
            oParams.Populate(RuntimeHelpers.GetObjectValue(source));
            return oParams;
        }
    }
}
