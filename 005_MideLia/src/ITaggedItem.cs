/*
 * Declares what a tagged item offers a WPF view: a settable tag with change notification, display
 * name, tooltip, icon images and default-property queries.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;


namespace MideLia
{
    public interface ITaggedItem
    {
        void SetTag(object value);
        object GetTag();
        event EventHandler<TagChangedEventArgs> TagChanged;
        string DisplayName();
        object ToolTip();
        IEnumerable<Image> IconImages();
        IEnumerable<string> GetTooltipInfoText();
        bool HasTooltipInfoText();
        bool HasDefaultProperty();
        string DefaultPropertyName();
    }
}
