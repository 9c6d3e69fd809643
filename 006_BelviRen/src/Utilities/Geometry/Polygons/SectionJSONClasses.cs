/*
 * Serializable data shapes for material definitions. Each MaterialDefinition carries a name,
 * line-code classification items, a type, a scale factor and a shape style, and
 * SectionMaterialDefinitions wraps an array of them. SectionMaterial is the unserialized runtime
 * form whose Name and ShapeStyle feed end-area shape names and styles.
 */
using System;

namespace BelviRen.Utilities.Geometry.Polygons
{
    [Serializable]
    public class MaterialClassificationItem
    {
        public string LineCode { get; set; }
        public AreaClassificationType Designation { get; set; }
    }

    [Serializable]
    public class MaterialDefinition
    {
        public string MaterialName { get; set; }
        public MaterialClassificationItem[] MaterialClassificationItems { get; set; }

        public SectionMaterialType MaterialType { get; set; }

        public double MaterialScaleFactor { get; set; }

        public string MaterialShapeStyle { get; set; }
    }

    [Serializable]
    public class SectionMaterialDefinitions
    {
        public MaterialDefinition[] MaterialDefinitionItems { get; set; }
    }

    public class SectionMaterial
    {
        public string Name { get; set; }

        public SectionMaterialType MaterialType { get; set; }

        public double ScaleFactor { get; set; }

        public string ShapeStyle { get; set; }
    }

}
