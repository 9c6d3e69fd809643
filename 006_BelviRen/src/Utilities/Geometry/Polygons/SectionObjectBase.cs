/*
 * Base for section objects, holding a code string and a reference to the owning SectionData. The
 * default constructor starts with an empty code and no section, so code splitting never meets a
 * null Code there.
 */
namespace BelviRen.Utilities.Geometry.Polygons
{
    public class SectionObjectBase
    {
        public string Code { get; set; }

        internal SectionData section
        { get; set; }

        public SectionObjectBase()
        {
            section = null;
            Code = string.Empty;
        }

        public SectionObjectBase(SectionData sec, string codes)
        {
            section = sec;
            Code = codes;
        }
    }
}
