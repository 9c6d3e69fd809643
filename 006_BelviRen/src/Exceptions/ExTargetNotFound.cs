/*
 * Exception type with only a parameterless constructor, so it carries no custom message.
 */
using System;

namespace BelviRen.Exceptions
{
    public class ExTargetNotFound : Exception
    {
        public ExTargetNotFound()
            : base()
        {
        }
    }
}
