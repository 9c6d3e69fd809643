/*
 * Implements input and output parameters, which differ only in the type they pass to a shared
 * base. The base converts stored values to any IConvertible type by turning them into text,
 * passing that text through an overridable hook, then calling Convert.ChangeType. Text that cannot
 * be parsed falls back to a default instead of throwing.
 */
using System;

using BelviRen.Parameters;

namespace BelviRen.Parameters
{
    [Serializable]
    public abstract class NonTargetParameterBase : ParameterBase
    {
        public NonTargetParameterBase(SaParamTypeEnum ParamType)
            : base(ParamType)
        {
            // A new parameter's runtime value is empty text, so converting it to a number fails to
            // parse and gives the default, e.g. 0 for int.
            this.RuntimeValue = string.Empty;
        }

        /// <summary>
        /// Derived types can rewrite the text here before it is converted; returning null keeps the
        /// default.
        /// </summary>
        virtual protected string PreProcessValueForConvert(string valstring)
        {
            return valstring;
        }

        protected T ConvertValue<T>(IConvertible val) where T : IConvertible
        {
            return ConvertValue<T>(val, default(T));
        }
        protected T ConvertValue<T>(IConvertible val, T defaultVal) where T : IConvertible
        {
            T retval = defaultVal;

            if (val != null)
            {
                // The value is always converted from its string form, so the hook only ever sees
                // text, whatever type the value started as.
                IConvertible convVal = PreProcessValueForConvert(val.ToString());

                try
                {
                    if (convVal != null)
                    {
                        // Only FormatException is caught below, so "abc" to int gives defaultVal,
                        // but "99999999999" to int still throws OverflowException.
                        retval = (T)Convert.ChangeType(convVal, typeof(T));
                    }
                }
                catch (FormatException)
                {
                }

            }

            return retval;
        }


        public T GetRuntimeValue<T>() where T : IConvertible
        {
            // A runtime value that is not IConvertible becomes null here and yields default(T).
            return ConvertValue<T>(this.RuntimeValue as IConvertible);
        }

        public T GetValue<T>() where T : IConvertible
        {
            return ConvertValue<T>(this.Value);
        }
        public T GetCurrentValue<T>(T defaultVal) where T : IConvertible
        {
            return this.ConvertValue<T>(this.GetValue() as IConvertible, defaultVal);
        }
        public bool ValidateValue(string value)
        {
            return true;
        }
        public Type GetDataType()
        {
            return typeof(string);
        }

    }

    /// <summary>
    /// An Input Parameter for an Alignment Subassembly
    /// </summary>
    [Serializable]
    public class InputParameter : NonTargetParameterBase
    {
        public InputParameter()
            : base(SaParamTypeEnum.Input)
        {
        }
    }

    /// <summary>
    /// An Output Parameter for an Alignment Subassembly
    /// </summary>
    [Serializable()]
    public class OutputParameter : NonTargetParameterBase
    {
        public OutputParameter()
            : base(SaParamTypeEnum.Output) { }
    }
}
