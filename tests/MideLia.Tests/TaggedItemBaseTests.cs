using System.Collections.Generic;
using MideLia;
using Xunit;

namespace MideLia.Tests
{
    public class TaggedItemBaseTests
    {
        class Named : TaggedItemBase
        {
            public string Text;
            public override string ToString() => Text;
        }

        [Fact]
        public void SetTag_RaisesTagChangedWithOldAndNewValue_EvenWhenUnchanged()
        {
            var item = new TaggedItemBase();
            var seen = new List<(object, object, object)>();
            item.TagChanged += (s, e) => seen.Add((s, e.OldValue(), e.NewValue()));

            item.SetTag("a");
            item.SetTag("a");

            Assert.Equal("a", item.GetTag());
            Assert.Equal(new (object, object, object)[] { (item, null, "a"), (item, "a", "a") }, seen);
        }

        [Fact]
        public void TagChanged_RemovedHandlerIsNotCalled_AndRemovingAnUnknownHandlerLeavesTheOthers()
        {
            var item = new TaggedItemBase();
            int first = 0, second = 0;
            System.EventHandler<TagChangedEventArgs> h1 = (s, e) => first++, h2 = (s, e) => second++;
            item.TagChanged += h1;
            item.TagChanged += h2;
            item.TagChanged -= h1;
            item.TagChanged -= (s, e) => { };

            item.SetTag(1);

            Assert.Equal(0, first);
            Assert.Equal(1, second);
        }

        [Fact]
        public void DisplayName_TextWithoutADotIsReturnedWhole()
        {
            Assert.Equal("NoDot", new Named { Text = "NoDot" }.DisplayName());
        }

        [Fact]
        public void DisplayNameAndToolTip_OfTheBaseClassComeFromItsTypeName()
        {
            var item = new TaggedItemBase();
            Assert.Equal("TaggedItemBase", item.DisplayName());
            Assert.Equal("TaggedItemBase", item.ToolTip());
        }
    }
}
