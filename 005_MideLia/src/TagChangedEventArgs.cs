/*
 * Carries the tag values from before and after a change, exposed through methods rather than
 * properties; either value may be null.
 */
using System;


namespace MideLia
{
    public class TagChangedEventArgs : EventArgs
    {
        object OldValueField;
        object NewValueField;

        public TagChangedEventArgs(object OldValue, object NewValue)
        {
            OldValueField = OldValue;
            NewValueField = NewValue;
        }

        public object OldValue()
        {
            return OldValueField;
        }

        public object NewValue()
        {
            return NewValueField;
        }
    }
}
