/*
 * Implements ITaggedItem with a tag whose every set is announced through TagChanged, plus display
 * metadata. SetTag stores the value, then calls the handlers that the event accessors combine into
 * TagChangedEvent. Display members forward to protected virtual hooks for subclasses to override,
 * and the remaining queries default to null, false or an empty string.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Windows.Controls;


namespace MideLia
{
    [Serializable]
    public class TaggedItemBase : ITaggedItem
    {
        object TagField;

        bool ModifiedField;

        /// <summary>
        /// Backing delegate for TagChanged; null while no handler is attached, and replaced as a
        /// whole by the accessors below.
        /// </summary>
        EventHandler<TagChangedEventArgs> TagChangedEvent;

        public void SetTag(object value)
        {
            // Built before the assignment so OldValue captures the previous tag; there is no
            // equality check, so setting the same value again still raises the event.
            TagChangedEventArgs TagEventArg = new TagChangedEventArgs(TagField, value);
            TagField = value;
            // Handlers run synchronously, after the field already holds the new value.
            if (TagChangedEvent != null)
            {
                TagChangedEvent(this, TagEventArg);
            }
        }

        public object GetTag()
        {
            return TagField;
        }

        public event EventHandler<TagChangedEventArgs> TagChanged
        {
            add
            {
                // Lock-free add: combine onto the delegate last read and publish only if the field
                // still holds it; otherwise CompareExchange returns the newer delegate and the
                // loop retries with that.
                EventHandler<TagChangedEventArgs> ExpectedEventHandler;
                EventHandler<TagChangedEventArgs> PreviousEventHandler = TagChangedEvent;
                do
                {
                    ExpectedEventHandler = PreviousEventHandler;
                    EventHandler<TagChangedEventArgs> CombinedEventHandler = (EventHandler<TagChangedEventArgs>)Delegate.Combine(ExpectedEventHandler, value);
                    PreviousEventHandler = System.Threading.Interlocked.CompareExchange(ref TagChangedEvent, CombinedEventHandler, ExpectedEventHandler);
                }
                while ((object)PreviousEventHandler != (object)ExpectedEventHandler);
            }
            remove
            {
                EventHandler<TagChangedEventArgs> ExpectedEventHandler;
                EventHandler<TagChangedEventArgs> PreviousEventHandler = TagChangedEvent;
                do
                {
                    ExpectedEventHandler = PreviousEventHandler;
                    // Delegate.Remove drops the last matching occurrence of value; a handler that
                    // was never added leaves the list unchanged.
                    EventHandler<TagChangedEventArgs> RemovedEventHandler = (EventHandler<TagChangedEventArgs>)Delegate.Remove(ExpectedEventHandler, value);
                    PreviousEventHandler = System.Threading.Interlocked.CompareExchange(ref TagChangedEvent, RemovedEventHandler, ExpectedEventHandler);
                }
                while ((object)PreviousEventHandler != (object)ExpectedEventHandler);
            }
        }

        protected virtual string GetDisplayName()
        {
            // Keeps the text after the last dot, e.g. "MideLia.TaggedItemBase" gives
            // "TaggedItemBase"; text without a dot is returned whole.
            return ToString().Split(".".ToCharArray()).Last();
        }
        public string DisplayName()
        {
            return GetDisplayName();
        }

        /// <summary>
        /// By default the tooltip is the same text as DisplayName.
        /// </summary>
        protected virtual object GetToolTip()
        {
            return GetDisplayName();
        }
        public object ToolTip()
        {
            return GetToolTip();
        }

        /// <summary>
        /// Null, not an empty sequence, stands for no icons, so callers iterating the result need a
        /// null check.
        /// </summary>
        protected virtual IEnumerable<Image> GetIconImages()
        {
            return null;
        }
        public IEnumerable<Image> IconImages()
        {
            return GetIconImages();
        }

        public virtual IEnumerable<string> GetTooltipInfoText()
        {
            return null;
        }

        public virtual bool HasTooltipInfoText()
        {
            return false;
        }

        public virtual bool HasDefaultProperty()
        {
            return false;
        }

        public virtual string DefaultPropertyName()
        {
            return String.Empty;
        }
    }
}
