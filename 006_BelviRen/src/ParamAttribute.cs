/*
 * Describes, for each property it is placed on, how a parameter may be shown, edited and
 * referenced: its display name, whether it is read-only, which kinds of reference it accepts,
 * which data types it may hold and which target kinds it may bind to. The three-argument
 * constructor maps each ParamTypeEnum value to one preset through the private SetValues chain. The
 * other constructors either delegate to that one or pass every setting explicitly as a Custom
 * parameter. A few presets also fill a fixed list of choices from an enum's members. Callers read
 * the settings back through the getters and the Is... predicates, most of which test ParamType
 * alone rather than the stored flags.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using BelviRen.Exceptions;
using BelviRen.Equations;
using BelviRen.Autodesk.Civil.Runtime;
using BelviRen.Enumerations;

namespace BelviRen
{
    /// <summary>
    /// AllowMultiple is not set, so it defaults to false and a property carries at most one
    /// ParamAttribute.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class ParamAttribute : Attribute
    {
        /// <summary>
        /// Each member selects a preset in the three-argument constructor, and every named member
        /// has its own case there. Custom is rejected by that constructor and is set only by the
        /// explicit-settings constructor. Ignore skips SetValues. IsConditonalParam matches members
        /// by the text of their names, so renaming a member, or adding one whose name starts with
        /// "Condition", changes its result.
        /// </summary>
        public enum ParamTypeEnum
        {
            Ignore,
            Custom,
            PointId,
            LinkId,
            ShapeId,
            LinkIdList,
            PointIdList,
            CodeList,
            TargetSurface,
            TargetAlignment,
            OffsetTarget,
            ElevationTarget,
            Elevation,
            DeltaElevation,
            Distance,
            DeltaDistance,
            Slope,
            MarkedPointName,
            LayoutDeltaOffset,
            LayoutDeltaElevation,
            LayoutDistance,
            GeometryId,
            ConditionalTestValue,
            ConditionalCompareMethod,
            ConditionalDefaultPath,
            ConditionalTolerance,
            Condition,
            Superelevation,
            Side,
            PointCodeOut,
            PointOffsetOut,
            PointElevationOut,
            SlopeOut,
            ParamName,
            VarName,
            NewParamValue,
            BoolYesNo,
            Angle,
            MessageText,
            PipeOffsetTarget,
            PipeElevationTarget,
            WidthOut,
            HeightOut,
            AllDoubleAndSuper,
            BasicArithmeticOperator,
            LabelProperties,
            HighestLowest,
            FirstLast,
            CatalogSubassembly,
            MySubassemblyName,
            Filename,
            InvokedSubassemblyPointId,
            AnyMultiTarget,
            GenericString,
            XRecordKey,
            XRecordPath,
            MultiReference,
            MultiPostbackMapping,
            IntegerLiteral,
            XYPairArray,
            RpnStack,
            BoolRightLeft,
            AnyBool,
            AnyTargetParam,
            AnySingleOrMultiTargetParam,
            Any,
            NullableLinkIdList,
        }

        /// <summary>
        /// Set first by every constructor. Most predicates below compare against it directly, so
        /// assigning it after construction changes their answers without touching the stored flags
        /// or arrays.
        /// </summary>
        public ParamTypeEnum ParamType { get; set; }

        /// <summary>
        /// Display name and flags start empty or false, and an Ignore attribute keeps these values
        /// because its case never calls SetValues.
        /// </summary>
        private string DisplayNameField = "";
        private bool IsReadOnlyField = false;
        private bool AllowInternalVarRefField = false;
        private bool AllowPointRefField = false;
        private bool AllowExternalParamRefField = false;
        private bool IsMultiTargetField = false;
        private bool IsSingleOrMultiTargetField = false;
        /// <summary>
        /// Starts as an empty array, and SetValues replaces it only when a non-null array is
        /// passed. Presets that pass null for targets therefore leave TargetsAllowed false and
        /// never expose a null array.
        /// </summary>
        private ParamLogicalNameType[] AllowableTargetTypeValuesField = new ParamLogicalNameType[] { };
        /// <summary>
        /// Same rule for data types: a null argument keeps this empty array and leaves
        /// CurrentParamTypeInfo at its default. This happens for Condition, LabelProperties,
        /// HighestLowest, FirstLast, CatalogSubassembly, MySubassemblyName, RpnStack and Filename.
        /// </summary>
        private ParamDataTypeEnum[] AllowableParamTypeInfoValuesField = new ParamDataTypeEnum[]{ };
        /// <summary>
        /// Fixed choices, filled only by SetStaticChoices. Among the presets, only
        /// BasicArithmeticOperator, HighestLowest and FirstLast call it. HasStaticChoices and
        /// IsEnumeratedList depend on its count.
        /// </summary>
        private List<string> MyChoices = new List<string>();
        /// <summary>
        /// Stays String.Empty unless the filename constructor sets it.
        /// </summary>
        private string FilenameFilterSettingNameField = String.Empty;
        /// <summary>
        /// No constructor sets this, so it is false unless given as a named argument where the
        /// attribute is applied.
        /// </summary>
        public bool AllListItemsTokenAllowed { get; set; }
        /// <summary>
        /// The chained three-argument constructor runs first, and its SetValues call resets
        /// IsMultiTargetField to false; this body runs afterwards, so the caller's value wins.
        /// Example: ("X", AnyTargetParam, false, true) applies the AnyTargetParam preset, and then
        /// IsMultiTarget() returns true.
        /// </summary>
        public ParamAttribute(string DisplayName, ParamTypeEnum ParamType, bool IsReadOnly, bool IsMultiTarget)
            : this(DisplayName, ParamType, IsReadOnly)
        {
            IsMultiTargetField = IsMultiTarget;
        }

        /// <summary>
        /// No constructor sets the category, so it stays String.Empty unless it is assigned as a
        /// named argument or later.
        /// </summary>
        private string CategoryField = String.Empty;
        public string Category
        {
            get { return CategoryField; }
            set { CategoryField = value;}
        }

        /// <summary>
        /// No constructor sets this, so it is false unless given as a named argument.
        /// </summary>
        public bool ForceDefaultValueOnNew { get; set; }
        /// <summary>
        /// Applies the preset with IsReadOnly false.
        /// </summary>
        public ParamAttribute(string DisplayName, ParamTypeEnum ParamType)
            : this(DisplayName, ParamType, false)
        {
        }

        /// <summary>
        /// Always applies the Filename preset, which allows no references and passes null for both
        /// arrays. It then records the setting name that GetFilenameFilterSettingName returns; the
        /// other constructors leave that name empty.
        /// </summary>
        public ParamAttribute(string DisplayName, string FilenameFilterSettingName)
            : this(DisplayName, ParamTypeEnum.Filename, false)
        {
            FilenameFilterSettingNameField = FilenameFilterSettingName;
        }

        /// <summary>
        /// Each case calls SetValues with, in order: display name, read-only, internal variable
        /// reference, external parameter reference, point reference, allowed data types and allowed
        /// target kinds. For Distance this gives all three reference flags true, the AllDistance
        /// data types and no targets. CurrentParamTypeInfo becomes the first AllDistance entry if
        /// that list is non-empty.
        /// </summary>
        public ParamAttribute(string DisplayName, ParamTypeEnum ParamType, bool IsReadOnly)
        {
            this.ParamType = ParamType;

            switch (ParamType)
            {
                case ParamTypeEnum.XYPairArray:
                    SetValues(DisplayName, IsReadOnly, true, true, false, ParamDataTypeHelper.AllString(), null);
                    break;
                case ParamTypeEnum.Custom:
                    // Custom needs explicit settings, so this constructor throws
                    // ArgumentException; such attributes must use the explicit-settings
                    // constructor.
                    throw new ArgumentException("'Custom' ParamType not allowed");
                case ParamTypeEnum.CodeList:
                    // Differs from XYPairArray above only in also allowing point references.
                    SetValues(DisplayName, IsReadOnly, true, true, true, ParamDataTypeHelper.AllString(), null);
                    break;

                case ParamTypeEnum.Distance:
                    SetValues(DisplayName, IsReadOnly, true, true, true, ParamDataTypeHelper.AllDistance(), null);
                    break;
                case ParamTypeEnum.DeltaDistance:
                    SetValues(DisplayName, IsReadOnly, true, true, true, ParamDataTypeHelper.AllDistance(), null);
                    break;

                case ParamTypeEnum.Elevation:
                    SetValues(DisplayName, IsReadOnly, true, true, true, ParamDataTypeHelper.AllGenericDouble(), null);
                    break;

                case ParamTypeEnum.DeltaElevation:
                    SetValues(DisplayName, IsReadOnly, true, true, true, ParamDataTypeHelper.AllGenericDouble(), null);
                    break;
                case ParamTypeEnum.ElevationTarget:
                    // Target presets allow only external parameter references and store the
                    // permitted target kinds. Here an elevation target may be either an
                    // ElevationTarget or an ElevationTargetPipe.
                    SetValues(DisplayName, IsReadOnly, false, true, false, ParamDataTypeHelper.AllString(), new ParamLogicalNameType[]{ParamLogicalNameType.ElevationTarget, ParamLogicalNameType.ElevationTargetPipe});
                    break;
                case ParamTypeEnum.PointId:
                    // Id presets accept no references of any kind and only IntNonNegative, which
                    // also becomes CurrentParamTypeInfo.
                    SetValues(DisplayName, IsReadOnly, false, false, false, new ParamDataTypeEnum[]{ ParamDataTypeEnum.IntNonNegative}, null);
                    break;
                case ParamTypeEnum.LinkId:
                    SetValues(DisplayName, IsReadOnly, false, false, false, new ParamDataTypeEnum[] { ParamDataTypeEnum.IntNonNegative }, null);
                    break;
                case ParamTypeEnum.ShapeId:
                    SetValues(DisplayName, IsReadOnly, false, false, false, new ParamDataTypeEnum[] { ParamDataTypeEnum.IntNonNegative }, null);
                    break;
                case ParamTypeEnum.LinkIdList:
                    SetValues(DisplayName, IsReadOnly, false, false, false, ParamDataTypeHelper.AllString(), null);
                    break;
                case ParamTypeEnum.OffsetTarget:
                    SetValues(DisplayName, IsReadOnly, false, true, false, ParamDataTypeHelper.AllString(), new ParamLogicalNameType[] { ParamLogicalNameType.OffsetTarget, ParamLogicalNameType.OffsetTargetPipe });
                    break;
                case ParamTypeEnum.PointIdList:
                    SetValues(DisplayName, IsReadOnly, false, false, false, ParamDataTypeHelper.AllString(), null);
                    break;
                case ParamTypeEnum.Side:
                    SetValues(DisplayName, IsReadOnly, true, true, false, new ParamDataTypeEnum[]{ ParamDataTypeEnum.BoolRightLeft}, null);
                    break;
                case ParamTypeEnum.Slope:
                    SetValues(DisplayName, IsReadOnly, true, true, true, ParamDataTypeHelper.AllGradeOrSlope(), null);
                    break;
                case ParamTypeEnum.Superelevation:
                    SetValues(DisplayName, IsReadOnly, true, true, false, ParamDataTypeHelper.AllSuperelevation(), null);
                    break;
                case ParamTypeEnum.TargetAlignment:
                    SetValues(DisplayName, IsReadOnly, false, true, false, ParamDataTypeHelper.AllString(), new ParamLogicalNameType[] { ParamLogicalNameType.Alignment });
                    break;
                case ParamTypeEnum.TargetSurface:
                    SetValues(DisplayName, IsReadOnly, false, true, false, ParamDataTypeHelper.AllString(), new ParamLogicalNameType[] { ParamLogicalNameType.Surface });
                    break;

                case ParamTypeEnum.MarkedPointName:
                    // new ParamDataTypeEnum[1] is a one-element array holding the enum's default
                    // value. AllowableParamTypeInfoValues therefore has length one, and that
                    // default becomes CurrentParamTypeInfo.
                    SetValues(DisplayName, IsReadOnly, true, true,
                              false, new ParamDataTypeEnum[1], null);
                    break;
                case ParamTypeEnum.LayoutDeltaOffset:
                    SetValues(DisplayName, IsReadOnly, true, true, true, ParamDataTypeHelper.AllDistance(), null);
                    break;
                case ParamTypeEnum.LayoutDeltaElevation:
                    SetValues(DisplayName, IsReadOnly, true, true, true, ParamDataTypeHelper.AllElevation(), null);
                    break;
                case ParamTypeEnum.LayoutDistance:
                    SetValues(DisplayName, IsReadOnly, true, true, true, ParamDataTypeHelper.AllDistance(), null);
                    break;
                case ParamTypeEnum.GeometryId:
                    SetValues(DisplayName, IsReadOnly, false, false, false, new ParamDataTypeEnum[]{ ParamDataTypeEnum.IntNonNegative}, null);
                    break;
                case ParamTypeEnum.ConditionalTestValue:
                    SetValues(DisplayName, IsReadOnly, true, true, true, ParamDataTypeHelper.All(), null);
                    break;
                case ParamTypeEnum.ConditionalCompareMethod:
                    SetValues(DisplayName, IsReadOnly, false, false, false, new ParamDataTypeEnum[1], null);
                    break;
                case ParamTypeEnum.ConditionalDefaultPath:
                    SetValues(DisplayName, IsReadOnly, true, true, false, new ParamDataTypeEnum[] {ParamDataTypeEnum.Bool}, null);
                    break;
                case ParamTypeEnum.ConditionalTolerance:
                    SetValues(DisplayName, IsReadOnly, true, true, false, ParamDataTypeHelper.AllGenericDouble(), null);
                    break;
                case ParamTypeEnum.Condition:
                    // Null for both arrays keeps the empty initial arrays, so Condition has no
                    // allowed data types and no targets.
                    SetValues(DisplayName, IsReadOnly, false, false, false, null, null);
                    break;
 
                case ParamTypeEnum.PointCodeOut:
                    // This case and the other ...Out presets allow external parameter references
                    // only. IsOutputParam recognises the same six types.
                    SetValues(DisplayName, IsReadOnly, false, true, false, new ParamDataTypeEnum[1], null);
                    break;
                case ParamTypeEnum.PointOffsetOut:
                    SetValues(DisplayName, IsReadOnly, false, true, false, ParamDataTypeHelper.AllGenericDouble(), null);
                    break;
                case ParamTypeEnum.PointElevationOut:
                    SetValues(DisplayName, IsReadOnly, false, true, false, ParamDataTypeHelper.AllGenericDouble(), null);
                    break;
                case ParamTypeEnum.SlopeOut:
                    SetValues(DisplayName, IsReadOnly, false, true, false, ParamDataTypeHelper.AllGradeOrSlope(), null);
                    break;
                case ParamTypeEnum.ParamName:
                    SetValues(DisplayName, IsReadOnly, false, false, false, ParamDataTypeHelper.All(), null);
                    break;
                case ParamTypeEnum.VarName:
                    SetValues(DisplayName, IsReadOnly, false, false, false, ParamDataTypeHelper.All(), null);
                    break;
                case ParamTypeEnum.NewParamValue:
                    SetValues(DisplayName, IsReadOnly, true, true, true, ParamDataTypeHelper.All(), null);
                    break;
                case ParamTypeEnum.BoolYesNo:
                    SetValues(DisplayName, IsReadOnly, false, false, false, new ParamDataTypeEnum[] {ParamDataTypeEnum.BoolYesNo}, null);
                    break;
                case ParamTypeEnum.BoolRightLeft:
                    SetValues(DisplayName, IsReadOnly, false, false, false, new ParamDataTypeEnum[]{ParamDataTypeEnum.BoolRightLeft}, null);
                    break;
                


                case ParamTypeEnum.Angle:
                    SetValues(DisplayName, IsReadOnly, true, true, false, new ParamDataTypeEnum[]{ParamDataTypeEnum.DoubleAngle}, null);
                    break;
                case ParamTypeEnum.MessageText:
                    // Passes false instead of the IsReadOnly argument, so a MessageText attribute
                    // is never read-only, whatever the caller asked.
                    SetValues(DisplayName, false, true, true, false, ParamDataTypeHelper.AllString(), null);
                    break;
                case ParamTypeEnum.PipeOffsetTarget:
                    SetValues(DisplayName, IsReadOnly, false, true, false, ParamDataTypeHelper.AllString(), new ParamLogicalNameType[] { ParamLogicalNameType.OffsetTargetPipe });
                    break;
                case ParamTypeEnum.PipeElevationTarget:
                    SetValues(DisplayName, IsReadOnly, false, true, false, ParamDataTypeHelper.AllString(), new ParamLogicalNameType[] { ParamLogicalNameType.ElevationTargetPipe });
                    break;
                case ParamTypeEnum.HeightOut:
                    SetValues(DisplayName, IsReadOnly, false, true, false, ParamDataTypeHelper.AllGenericDouble(), null);
                    break;
                case ParamTypeEnum.WidthOut:
                    SetValues(DisplayName, IsReadOnly, false, true, false, ParamDataTypeHelper.AllGenericDouble(), null);
                    break;
                case ParamTypeEnum.AllDoubleAndSuper:
                    // Union merges the two lists without duplicates and keeps AllDouble's entries
                    // first. CurrentParamTypeInfo is therefore the first AllDouble entry when that
                    // list is non-empty.
                    SetValues(DisplayName, IsReadOnly, true, true, true, ParamDataTypeHelper.AllDouble().Union(ParamDataTypeHelper.AllSuperelevation()).ToArray(), null);
                    break;
                case ParamTypeEnum.BasicArithmeticOperator:
                    SetValues(DisplayName, IsReadOnly, false, false, false, ParamDataTypeHelper.AllGenericDouble(), null);
                    // Besides the data-type preset, this fills the fixed choices from
                    // OperatorTypeEnum. HasStaticChoices and IsEnumeratedList then return true,
                    // provided that enum has members.
                    SetStaticChoices(typeof(OperatorTypeEnum));
                    break;
                case ParamTypeEnum.LabelProperties:
                    SetValues(DisplayName, IsReadOnly, false, false, false, null, null);
                    break;
                case ParamTypeEnum.HighestLowest:
                    SetValues(DisplayName, IsReadOnly, false, false, false, null, null);
                    SetStaticChoices(typeof(HighestLowestEnum));
                    break;
                case ParamTypeEnum.FirstLast:
                    SetValues(DisplayName, IsReadOnly, false, false, false, null, null);
                    SetStaticChoices(typeof(FirstLastEnum));
                    break;
                case ParamTypeEnum.CatalogSubassembly:
                    SetValues(DisplayName, IsReadOnly, false, false, false, null, null);
                    break;
                case ParamTypeEnum.MySubassemblyName:
                    SetValues(DisplayName, IsReadOnly, false, false, false, null, null);
                    break;
                case ParamTypeEnum.InvokedSubassemblyPointId:
                    SetValues(DisplayName, IsReadOnly, false, false, false, new ParamDataTypeEnum[]{ ParamDataTypeEnum.IntNonNegative}, null);
                    break;
                case ParamTypeEnum.AnyMultiTarget:
                    SetValues(DisplayName, IsReadOnly, false, true, false, ParamDataTypeHelper.AllString(),
                              new ParamLogicalNameType[]
                              {
                                  ParamLogicalNameType.Surface,
                                  ParamLogicalNameType.Alignment,
                                  ParamLogicalNameType.ElevationTarget,
                                  ParamLogicalNameType.ElevationTargetPipe,
                                  ParamLogicalNameType.OffsetTarget,
                                  ParamLogicalNameType.OffsetTargetPipe,
                                  ParamLogicalNameType.Profile
                              });
                    // Must come after SetValues, which always resets IsMultiTargetField to false;
                    // set before that call, the flag would be lost.
                    IsMultiTargetField = true;
                    break;
                case ParamTypeEnum.GenericString:
                    SetValues(DisplayName, IsReadOnly, true, true, true, ParamDataTypeHelper.AllString(), null);
                    break;
                    case ParamTypeEnum.XRecordKey:
                    SetValues(DisplayName, IsReadOnly, true, true, false, new ParamDataTypeEnum[]{ ParamDataTypeEnum.XRecordKey}, null);
                    break;
                case ParamTypeEnum.XRecordPath:
                    SetValues(DisplayName, IsReadOnly, true, false, false, ParamDataTypeHelper.AllString(), null);
                    break;
                case ParamTypeEnum.MultiReference:
                    SetValues(DisplayName, IsReadOnly, true, true, true, ParamDataTypeHelper.All(), null);
                    break;
                case ParamTypeEnum.MultiPostbackMapping:
                    SetValues(DisplayName, IsReadOnly, false, false, false, ParamDataTypeHelper.All(), null);
                    break;
                case ParamTypeEnum.IntegerLiteral:
                    SetValues(DisplayName, IsReadOnly, false, false, false, ParamDataTypeHelper.AllInt(), null);
                    break;
                case ParamTypeEnum.RpnStack:
                    SetValues(DisplayName, IsReadOnly, false, false, false, null, null);
                    break;
                case ParamTypeEnum.AnyBool:
                    // Like MessageText, this ignores the IsReadOnly argument, so the attribute is
                    // never read-only.
                    SetValues(DisplayName, false, true, true, false, ParamDataTypeHelper.AllBool(), null);
                    break;
                case ParamTypeEnum.AnyTargetParam:
                    // Same target kinds as AnyMultiTarget, but no multi-target flag is set.
                    // IsMultiTarget() stays false unless the four-argument constructor passes
                    // true.
                    SetValues(DisplayName, IsReadOnly, false, true, false, ParamDataTypeHelper.AllString(),
                              new ParamLogicalNameType[]
                              {
                                  ParamLogicalNameType.Surface,
                                  ParamLogicalNameType.Alignment,
                                  ParamLogicalNameType.ElevationTarget,
                                  ParamLogicalNameType.ElevationTargetPipe,
                                  ParamLogicalNameType.OffsetTarget,
                                  ParamLogicalNameType.OffsetTargetPipe,
                                  ParamLogicalNameType.Profile
                              });
                    break;
                case ParamTypeEnum.AnySingleOrMultiTargetParam:
                    SetValues(DisplayName, IsReadOnly, false, true, false, ParamDataTypeHelper.AllString(),
                            new ParamLogicalNameType[]
                              {
                                  ParamLogicalNameType.Surface,
                                  ParamLogicalNameType.Alignment,
                                  ParamLogicalNameType.ElevationTarget,
                                  ParamLogicalNameType.ElevationTargetPipe,
                                  ParamLogicalNameType.OffsetTarget,
                                  ParamLogicalNameType.OffsetTargetPipe,
                                  ParamLogicalNameType.Profile
                              });
                    // Sets a separate flag that SetValues never touches, so
                    // IsSingleOrMultiTarget() returns true while IsMultiTarget() stays false.
                    IsSingleOrMultiTargetField = true;
                    break;
                case ParamTypeEnum.Any:
                    SetValues(DisplayName, IsReadOnly, true, true, true, ParamDataTypeHelper.All(), null);
                    break;
                case ParamTypeEnum.Ignore:
                    // Leaves the display name empty, both arrays empty and every flag false.
                    break;
                case ParamTypeEnum.Filename:
                    SetValues(DisplayName, IsReadOnly, false, false, false, null, null);
                    break;
                case ParamTypeEnum.NullableLinkIdList:
                    SetValues(DisplayName, IsReadOnly, false, false, false, ParamDataTypeHelper.AllString(), null);
                    break;
                // Reached only by values outside the named members, such as an integer cast to the
                // enum; as with Ignore, nothing is set.
                default:
                    break;
            }
        }
        public string GetFilenameFilterSettingName()
        {
            return FilenameFilterSettingNameField;
        }

        /// <summary>
        /// Replaces the choices with one string per enum member. A member carrying
        /// EnumDisplayValueOverrideAttribute contributes the first string of that attribute's
        /// override text. A member without the attribute, or whose override text is null or empty,
        /// contributes its own name. A non-enum type leaves the list empty.
        /// </summary>
        private void SetStaticChoices(Type t)
        {
            MyChoices.Clear();
            if (t.IsEnum)
            {
                // Public plus Static selects the enum's member fields and leaves out the instance
                // field that holds an enum value's underlying number.
                foreach (FieldInfo F in t.GetFields(BindingFlags.Public | BindingFlags.Static | BindingFlags.GetField))
                {
                    IEnumerable<EnumDisplayValueOverrideAttribute> Attribs =
                        F.GetCustomAttributes(typeof(EnumDisplayValueOverrideAttribute), true).Cast
                            <EnumDisplayValueOverrideAttribute>();
                    IEnumerable<string> DisplayValue = null;
                    if (Attribs != null && Attribs.Count() > 0)
                    {
                        // If several override attributes are present, only the first is consulted,
                        // and below only the first string of its text is kept.
                        DisplayValue = Attribs.First().GetOverrideText();
                    }

                    if (DisplayValue == null || DisplayValue.Count() == 0)
                    {
                        MyChoices.Add(F.Name);
                    }
                    else
                    {
                        MyChoices.Add(DisplayValue.First());
                    }
                }
            }
        }

        /// <summary>
        /// Replaces the choices with the given strings, duplicates included. Null or empty input
        /// leaves the list empty.
        /// </summary>
        private void SetStaticChoices(IEnumerable<string> choices)
        {
            MyChoices.Clear();
            if (choices != null && choices.Count() > 0)
            {
                MyChoices.AddRange(choices);
            }
        }
        
        /// <summary>
        /// SetValues sets this to the first allowed data type when that array is non-empty;
        /// otherwise it keeps its previous value, which is the enum default for a new attribute. It
        /// is publicly settable, and nothing here checks that a new value is among
        /// AllowableParamTypeInfoValues.
        /// </summary>
        public ParamDataTypeEnum CurrentParamTypeInfo { get; set; }

        /// <summary>
        /// Marks the attribute Custom and stores the given flags and arrays as passed. The targets
        /// argument defaults to null, which keeps the empty target array, and both multi-target
        /// flags stay false.
        /// </summary>
        public ParamAttribute(string DisplayName, bool IsReadOnly,
            bool AllowInternalVarRef, bool AllowExternalParamRef, bool AllowPointRef, 
            ParamDataTypeEnum[] AllowableParamTypeInfoValues, ParamLogicalNameType[] AllowableTargetTypeValues = null)
        {
            ParamType = ParamAttribute.ParamTypeEnum.Custom;
            SetValues(DisplayName, IsReadOnly, 
                      AllowInternalVarRef, AllowExternalParamRef, AllowPointRef, 
                      AllowableParamTypeInfoValues, AllowableTargetTypeValues);
        }

        /// <summary>
        /// Used by every preset. It always passes false for IsMultiTarget, which is why
        /// multi-target settings are applied after calling it.
        /// </summary>
        private void SetValues(string DisplayName, bool IsReadOnly, bool AllowInternalVarRef, bool AllowExternalParamRef, bool AllowPointRef, ParamDataTypeEnum[] AllowableParamTypeInfoValues, ParamLogicalNameType[] AllowableTargetTypeValues = null)
        {
            SetValues(DisplayName, IsReadOnly, AllowInternalVarRef, 
                        AllowExternalParamRef, AllowPointRef,
                        AllowableParamTypeInfoValues, AllowableTargetTypeValues, false);
        }
        /// <summary>
        /// Every call overwrites the read-only flag, display name, the three reference flags and
        /// the multi-target flag. Each array is replaced only when its argument is non-null. Arrays
        /// are stored by reference, and the getters below return that same reference.
        /// </summary>
        private void SetValues(string DisplayName, bool IsReadOnly, bool AllowInternalVarRef, bool AllowExternalParamRef, bool AllowPointRef, ParamDataTypeEnum[] AllowableParamTypeInfoValues, ParamLogicalNameType[] AllowableTargetTypeValues, bool IsMultiTarget)
        {
            IsReadOnlyField = IsReadOnly;
            DisplayNameField = DisplayName;
            if (AllowableTargetTypeValues != null)
            {
                AllowableTargetTypeValuesField = AllowableTargetTypeValues;
            }
            AllowInternalVarRefField = AllowInternalVarRef;
            AllowPointRefField = AllowPointRef;
            AllowExternalParamRefField = AllowExternalParamRef;
            IsMultiTargetField = IsMultiTarget;
            if (AllowableParamTypeInfoValues != null)
            {
                AllowableParamTypeInfoValuesField = AllowableParamTypeInfoValues;
                // An empty array still replaces the field but leaves CurrentParamTypeInfo
                // unchanged, so element 0 is read only when it exists.
                if (AllowableParamTypeInfoValuesField.Count() > 0)
                {
                    CurrentParamTypeInfo = AllowableParamTypeInfoValuesField[0];
                }
            }
        }


        /// <summary>
        /// True when any one of the three reference kinds is allowed; for example, a Distance
        /// attribute gives true and a PointId attribute gives false.
        /// </summary>
        public bool AllowPointOrVariableRefs()
        {
            return AllowExternalParamRefField || AllowInternalVarRefField || AllowPointRefField;
        }



        public bool IsMultiTarget()
        {
            return IsMultiTargetField;
        }

        public bool IsSingleOrMultiTarget()
        {
            return IsSingleOrMultiTargetField;
        }

        /// <summary>
        /// Tests ParamType only, so a Custom attribute never counts as an output parameter,
        /// whatever its flags are.
        /// </summary>
        public bool IsOutputParam()
        {
            return this.ParamType == ParamTypeEnum.PointCodeOut
                || this.ParamType == ParamTypeEnum.PointElevationOut
                || this.ParamType == ParamTypeEnum.PointOffsetOut
                || this.ParamType == ParamTypeEnum.SlopeOut
                || this.ParamType == ParamTypeEnum.HeightOut
                || this.ParamType == ParamTypeEnum.WidthOut;
        }

        /// <summary>
        /// Matches on the enum name's text, so it is true for Condition and the four Conditional...
        /// members and false for Custom.
        /// </summary>
        public bool IsConditonalParam()
        {
            bool RetVal = false;
            RetVal = ParamType.ToString().StartsWith("Condition");
            return RetVal;
        }

        public bool IsCondition()
        {
            bool RetVal = false;
            RetVal = this.ParamType == ParamTypeEnum.Condition;
            return RetVal;
        }

        /// <summary>
        /// Returns the value last passed to SetValues, which for MessageText and AnyBool is always
        /// false.
        /// </summary>
        public bool IsReadOnly()
        {
            return IsReadOnlyField;
        }

        /// <summary>
        /// The setter lets callers replace the name after construction; Ignore attributes start
        /// with an empty name.
        /// </summary>
        public string DisplayName
        {
            get { return DisplayNameField; }
            set { DisplayNameField = value; }
        }

        /// <summary>
        /// Lists only the six single-kind target types. AnyMultiTarget, AnyTargetParam and
        /// AnySingleOrMultiTargetParam store target kinds but return false here; TargetsAllowed
        /// answers whether any target kind is permitted.
        /// </summary>
        public bool IsTarget()
        {
            return ParamType == ParamTypeEnum.ElevationTarget
                || ParamType == ParamTypeEnum.OffsetTarget
                || ParamType == ParamTypeEnum.TargetAlignment
                || ParamType == ParamTypeEnum.TargetSurface
                || ParamType == ParamTypeEnum.PipeOffsetTarget
                || ParamType == ParamTypeEnum.PipeElevationTarget;
        }

        public ParamLogicalNameType[] AllowableTargetTypeValues
        {
            get { return AllowableTargetTypeValuesField; }
        }

        /// <summary>
        /// True exactly when a non-empty target array was stored. It is false for every preset
        /// without a target list and for Custom attributes given null.
        /// </summary>
        public bool TargetsAllowed()
        {
            return AllowableTargetTypeValuesField.Count() > 0;
        }

        public ParamDataTypeEnum[] AllowableParamTypeInfoValues
        {
            get { return AllowableParamTypeInfoValuesField; }
        }

        public bool AllowInternalVarRef
        {
            get { return AllowInternalVarRefField;  }
        }

        public bool AllowPointRef
        {
            get { return AllowPointRefField; }
        }

        public bool AllowExternalParamRef
        {
            get { return AllowExternalParamRefField; }
        }

        // Lists
        public bool IsCatalogSubassemblyList()
        {
            return ParamType == ParamTypeEnum.CatalogSubassembly;
        }

        /// <summary>
        /// With IncludeShape false, a ShapeId attribute gives false; with true, ShapeId counts
        /// alongside PointId and LinkId. GeometryId and InvokedSubassemblyPointId are never
        /// included.
        /// </summary>
        public bool IsId(bool IncludeShape)
        {
            return this.ParamType == ParamTypeEnum.PointId || this.ParamType == ParamTypeEnum.LinkId || (IncludeShape && this.ParamType == ParamTypeEnum.ShapeId);
        }

        /// <summary>
        /// Covers all three list types. NullableLinkIdList also counts in IsLinkIdList, and
        /// IsNullableList is the one that singles it out.
        /// </summary>
        public bool IsIdList()
        {
            return this.ParamType == ParamTypeEnum.PointIdList || this.ParamType == ParamTypeEnum.LinkIdList 
                   || this.ParamType == ParamTypeEnum.NullableLinkIdList;
        }
        public bool IsPointId()
        {
            return this.ParamType == ParamTypeEnum.PointId;
        }
        public bool IsLinkId()
        {
            return this.ParamType == ParamTypeEnum.LinkId;
        }
        public bool IsShapeId()
        {
            return this.ParamType == ParamTypeEnum.ShapeId;
        }
        public bool IsCodeList()
        {
            return this.ParamType == ParamTypeEnum.CodeList;
        }

        public bool IsPointIdList()
        {
            return this.ParamType == ParamTypeEnum.PointIdList;
        }

        public bool IsLinkIdList()
        {
            return this.ParamType == ParamTypeEnum.LinkIdList 
                || this.ParamType == ParamTypeEnum.NullableLinkIdList;
        }

        public bool IsNullableList()
        {
            return this.ParamType == ParamTypeEnum.NullableLinkIdList;
        }

        /// <summary>
        /// True only after SetStaticChoices has added at least one string. Among the presets, this
        /// happens for BasicArithmeticOperator, HighestLowest and FirstLast when their enums have
        /// members.
        /// </summary>
        public bool HasStaticChoices()
        {
            return GetChoices().Count() > 0;
        }

        /// <summary>
        /// Returns the stored list itself as IEnumerable&lt;string&gt;, so it reflects any later
        /// SetStaticChoices call.
        /// </summary>
        public IEnumerable<string> GetChoices()
        {
            return MyChoices;
        }

        /// <summary>
        /// True for point, link and code lists, for catalog subassembly parameters and for any
        /// attribute with fixed choices. Single ids are not included.
        /// </summary>
        public bool IsEnumeratedList()
        {
            return IsLinkIdList() || IsPointIdList() || IsCodeList() 
                   || HasStaticChoices() || IsCatalogSubassemblyList();
        }

        public bool IsMessageText()
        {
            return this.ParamType == ParamTypeEnum.MessageText;
        }

        public bool IsLabelProperties()
        {
            return this.ParamType == ParamTypeEnum.LabelProperties;
        }

        public bool IsXRecordKey() 
        { 
            return this.ParamType == ParamTypeEnum.XRecordKey;
        }
        public bool IsXRecordPath()
        {
            return this.ParamType == ParamTypeEnum.XRecordPath;
        }
        public bool IsMultiReference()
        {
            return ParamType == ParamTypeEnum.MultiReference;
        }

        public bool IsRpnStack()
        {
            return this.ParamType == ParamTypeEnum.RpnStack;
        }
    }
}
