/*
 * Attribute that tags a class with one or more subcategory names; it may be applied several times,
 * is inherited by derived classes, and fixes its name at construction.
 */
using System;

namespace BelviRen
{
    [AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = true)]
    public class GeometrySubcategoryAttribute : Attribute
    {
        private string _SubCategoryName = string.Empty;
        
        public GeometrySubcategoryAttribute(string SubCategoryName)
        {
            _SubCategoryName = SubCategoryName;
        }

        public string SubCategoryName
        {
            get { return this._SubCategoryName; }
        }
    }

}
