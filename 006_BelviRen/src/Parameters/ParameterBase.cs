using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;
using System.Linq;

using BelviRen.Enumerations;
using BelviRen.Autodesk.Civil.Runtime;

using BelviRen.RpnCalc;

using SybeTraUiAttributes.PropertyGrid;
using System.Xml.Serialization;
using MoreLinq;

namespace BelviRen.Parameters {
  /// <summary>
  /// Base for assembly parameters; it tracks renames so that references which use the old name can
  /// be updated later.
  /// </summary>
  [Serializable()]
  public abstract class ParameterBase : IComparable<ParameterBase> {
    private string OriginalName = string.Empty;
    private SaParamTypeEnum ParamTypeField;
    private string NameField = string.Empty;
    private string _DisplayName = string.Empty;
    private bool UpdateRequiredField = false;
    private string _Value = string.Empty;
    private bool RuntimeValueSet = false;
    private string _EnumeratedListName = string.Empty;
    private ParamDataTypeEnum ParamDataTypeField;

    /// <summary>
    /// This method gets the list of property names for the derived class that 
    /// are to be *excluded* from dynamic property generation.
    /// </summary>
    /// <returns>List of property names to exclude</returns>
    protected virtual IEnumerable<string> GetDerivedClassExcludedProperties() {
      return new string[] { };
    }


    /// <summary>
    /// This method gets the combined list of properties to exclude
    /// </summary>
    /// <returns>combined list of property names to exclude</returns>
    public IEnumerable<string> GetExcludedProperties() {
      // AllowAutoIndexedMultiTarget is always excluded, and derived classes only add to this list.
      List<string> lls = new List<string>();
      lls.Add("AllowAutoIndexedMultiTarget");
      lls.AddRange(GetDerivedClassExcludedProperties());
      return lls;
    }

    public ParameterBase(SaParamTypeEnum ParamType) {
      ParamTypeField = ParamType;
      // The first set of Name fills OriginalName and needs no update, because OriginalName is
      // still empty at this point.
      Name = "New Parameter";
      Value = string.Empty;
      Description = string.Empty;
      XRecordKeyFilter = @".+";
      LogicalGroupId = 0;
      IsTransitive = false;
    }

    /// <summary>
    /// If a name change is required (because some references
    /// exist that use the parameter name) then this method returns true
    /// so the UI layer will call methods to update that name.  Once all
    /// references are updated, the caller can call the GetOriginalName 
    /// method with *True* as the parameter value - that will notify the 
    /// method that the update is complete, update the OriginalName field
    /// and reset the UpdateRequiredField field.
    /// </summary>
    /// <returns>true if parameter name changed and ref update is needed. 
    /// False otherwise.</returns>
    public bool UpdateRequired() {
      return UpdateRequiredField;
    }

    /// <summary>
    /// Name := The Name of the parameter - this will be displayed in
    /// the Filetools Stored Analysis Details screen to the user.
    /// </summary>
    public string Name {
      get {
        return NameField;
      }
      set {
        // An original name made only of spaces also counts as new; a null OriginalName would throw
        // on Trim.
        if(OriginalName.Trim() == string.Empty) {
          // must be a new/unsaved parameter
          OriginalName = value;
          UpdateRequiredField = false;
        }
        else {
          // changes the name from the "original" this will force
          // a dialog allowing the user to update derived names.
          // If no issue, update OriginalName property so there
          // won't be a need to update anything.  
          if(!UpdateRequiredField)
          /* if UpdateRequired was false before, then we need to 
           * update this field because when you modify the current 
           * name, the previous becomes the original name and one
           * that we'll need to replace.  Otherwise, if there's an
           * intermediary modification widout an update to the references,
           * we need to use the "original" from the last un-updated change.*/
          {
            // Only the first rename after a sync saves the old name, so renaming A→B→C keeps A as
            // the name whose references must be replaced.
            OriginalName = NameField;
            UpdateRequiredField = true;
          }
        }

        NameField = value;
      }
    }

    /// <summary>
    /// DisplayName := This parameter is displayed instead of the param's "Name" 
    /// </summary>
    public string DisplayName {
      get {
        if(!string.IsNullOrEmpty(_DisplayName)) {
          return _DisplayName;
        }
        else {
          return NameField;
        }
      }
      set {
        // Setting the display name equal to Name clears it, so the display name follows later
        // renames.
        _DisplayName = (value == NameField) ? string.Empty : value;
      }
    }

    /// <summary>
    /// This method gets the name of the parameter BEFORE any changes occured.
    /// This allows the caller to retain a reference to this name so any 
    /// references to this parameter can be updated to the new name.  The caller
    /// signifies the name reference references have been updated by calling 
    /// this method with RefsUpdated = true - once the method has been called in
    /// this manner, then the calling method need not (and shouldn't) call this 
    /// method again until after another name change event. 
    /// </summary>
    /// <param name="RefsUpdated">name is returned
    /// if true then name update complete.</param>
    /// <returns></returns>
    public string GetOriginalName(bool RefsUpdated) {
      // Passing true marks the references as updated; after this, the original name and the
      // current name are the same.
      if(RefsUpdated) {
        UpdateRequiredField = false;
        OriginalName = NameField;
      }
      return OriginalName;
    }

    /// <summary>
    /// This method returns true when the parameter type of this instance
    /// is one of the target types
    /// </summary>
    /// <returns></returns>
    public bool IsTarget() {
      return IsMultiTarget() || IsSingleTarget();
    }

    /// <summary>
    /// This method returns true when the parameter type of this instance
    /// is one of the multi target types (these use the MultiTarget property grid)
    /// </summary>
    /// <returns></returns>
    public bool IsMultiTarget() {
      return ParamType == SaParamTypeEnum.MultiTarget || ParamType == SaParamTypeEnum.AutoMultiTarget;
    }

    /// <summary>
    /// This method returns true when the parameter type of this instance
    /// is one of the single target types (these use the single TargetGridEditor property grid)
    /// </summary>
    /// <returns></returns>
    public bool IsSingleTarget() {
      return ParamType == SaParamTypeEnum.AutoTarget || ParamType == SaParamTypeEnum.Target;
    }

    /// <summary>
    /// This property is needed during the installation phase - because 
    /// multi auto target params have isTransitive false when an assembly param
    /// is instantiated when we need to check it.  Autodesk assemblies depend
    /// on an execute list to pass from one assembly to another.  Each assembly 
    /// can have multiple parameter definitions for an assembly.  The istransitive
    /// property allows us to have only one single definition for that parameter
    /// that will be passed between assemblies.  The AllowAutoIndexedMultiTarget
    /// simply allows us to check for the type.
    /// </summary>
    [XmlIgnore()]
    public bool AllowAutoIndexedMultiTarget {
      get {
        return _AllowAutoIndexedMultiTarget;
      }
      set {
        _AllowAutoIndexedMultiTarget = value;
      }
    }
    private bool _AllowAutoIndexedMultiTarget = false;
    



    [XmlAttribute()]
    public SaParamTypeEnum ParamType {
      get {
        return ParamTypeField;
      }
      set {
        ParamTypeField = value;
      }
    }

    /// <summary>
    /// Value is used to feed parameters that have compiled versions for this instance
    /// of the param.  In other words, ParamType will be out of sync.  It uses the 
    /// paramType from the compiled version - as a result, we need to use a variable 
    /// for value instead of this property.  Setting of this property must route through 
    /// this property - no access to the field is used therefore.
    /// </summary>
    public string Value {
      get {
        return _Value;
      }
      set {
        _Value = value;
      }
    }

    /// <summary>
    /// This method gets the value that is the "effective" value of this parameter
    /// by checking to see if the RuntimeValue has been set - if so, returns that value.
    /// </summary>
    /// <returns>An object that is the runtime value OR the "value" if not set"</returns>
    public object GetValue() {
      // A RuntimeValue that was set and then became null counts as unset, because the setter
      // resets the flag; the empty-string branch is reached only if the field changes some other
      // way.
      return RuntimeValueSet
                  ? RuntimeValue == null ? string.Empty : RuntimeValue
                  : Value;
    }

    /// <summary>
    /// Description := For the user/administrator to document what the parameter is for.
    /// Not used in the Cogo Assembly runtime. 
    /// </summary>
    public string Description { get; set; }

    /// <summary>
    /// ParamDataType := When we pass parameter to an Autodesk Execute List Routine, we 
    /// need to know what our data has been cast to.  i.e. is it a string, integer or 
    /// double floating point value?  Need to know so we can code it as such in the 
    /// handler. 
    /// </summary>
    public ParamDataTypeEnum ParamDataType {
      get {
        return ParamDataTypeField;
      }
      set {
        ParamDataTypeField = value;
        // added to support Enumerated List Name specification under data grid view.
        if(value == ParamDataTypeEnum.Enum) {
          // Choosing the Enum type turns IsEnumeratedList on, but choosing any other type never
          // turns it back off.
          IsEnumeratedList = true;
        }
      }
    }


    /// <summary>
    /// AllowableParamDataTypeList := This property is used to constrain a parameters 
    /// data types.  Normally, we're supporting anywhere from 1 to 4 types of data 
    /// per parameter (i.e. String, Integer, Double, DateTime.)
    /// </summary>
    public ParamDataTypeEnum[] AllowableParamDataTypeList { get; set; }

    /// <summary>
    /// Method to format a text string for presenting parameter details
    /// </summary>
    /// <returns>Parameter text description</returns>
    public override string ToString() {
      return string.Format("{0} : {1}", Name, Value);
    }


    #region exception classes
    /// <summary>
    /// This exception occurs when an single property grid instance is 
    /// set to a datatype that is not in the list of "Allowable Data Type names"
    /// </summary>
    public class exInvalidDataType : Exception {
      public exInvalidDataType(string Message) : base(Message) { }
    }
    #endregion

    [XmlIgnore()]
    [SybeTraUiAttributes.PropertyGrid.Ignore()]
    public object RuntimeValue {
      get {
        return _RuntimeValue;
      }
      set {
        _RuntimeValue = value;
        // Setting null goes back to using Value in GetValue.
        RuntimeValueSet = (value == null) ? false : true;
      }
    }
    private object _RuntimeValue = null;

    /// <summary>
    /// We need to be able to get back to the deserialized parameter attribute from
    /// designer metadata in the Autodesk Civil runtime space... the parameter is instantiated
    /// in Intellafactory but the Attribute is instantiated in the Visual Designer Metadata
    /// used to create a dynamic property.
    /// </summary>
    /// <returns></returns>
    public ParamAttribute GetDynPropParamAttrib() {
      return OriginalParamAttribForDynamicProperties;
    }
    public void SetDynPropParamAttrib(ParamAttribute value) {
      OriginalParamAttribForDynamicProperties = value;
    }
    ParamAttribute OriginalParamAttribForDynamicProperties = null;
    /// <summary>
    /// This property defines the LogicalGroupId for this parameter.
    /// In other words, if several parameters are logically connected
    /// in some fashion (operate on the same data, encapsulate input 
    /// or output writing to the same "space" - like X-Records or 
    /// anything really...) then you can set the LogicalGroupId to
    /// identify a grouping pattern for the given parameter.  This 
    /// facilitates updating routines and describes to callers what
    /// other parameters may need to be inspected before certain 
    /// operations my take place.
    /// </summary>
    public int LogicalGroupId { get; set; }

    /// <summary>
    /// This property is only used at this time by the Intellassembly
    /// concept.  It allows the instantiation process to flip this 
    /// parameters istransitive flag to false because different targets
    /// for those parameter types require that flag be false.
    /// </summary>
    [IntellassemblyOnly()]
    public bool IsTransitive { get; set; }

    public string XRecordKeyFilter { get; set; }

    /// <summary>
    /// This attribute enables editing of the enumerated list name property in the property grid.
    /// </summary>
    [EnableForParamDataType(SaParamTypeEnum.Input, ParamDataTypeEnum.String)]
    public bool IsEnumeratedList { get; set; }


    [EnableForParamDataType(SaParamTypeEnum.Input, ParamDataTypeEnum.String)]
    public string EnumeratedListName {
      get {
        return _EnumeratedListName;
      }
      set {
        _EnumeratedListName = value;
      }
    }


    #region IComparable<ParameterBase> Members

    public int CompareTo(ParameterBase other) {
      // Sorts by LogicalGroupId first and then by Name, using the culture-aware string comparison;
      // a null other throws.
      if(other.LogicalGroupId != LogicalGroupId) {
        return LogicalGroupId.CompareTo(other.LogicalGroupId);
      }
      else {
        return Name.CompareTo(other.Name);
      }
    } // end CompareTo
    #endregion
  }

  [Serializable()]
  public class TargetParameter : ParameterBase {
    public TargetParameter(SaParamTypeEnum ParamType)
      : base(ParamType) {
      // An empty string counts as set, so GetValue returns "" and not Value.
      RuntimeValue = string.Empty;
      ParamDataType = ParamDataTypeEnum.String;
    }

    public TargetParameter() : this(SaParamTypeEnum.Target) { }


    public ParamLogicalNameType ParamLogicalNameType { get; set; }

    /// <summary>
    /// The target is required (as opposed to optional)
    /// </summary>
    public bool ParamTargetRequired { get; set; }

    /// <summary>
    /// This method gets the list of property names for the derived class that 
    /// are to be *excluded* from dynamic property generation.  The list has to 
    /// start with the superset of *all excluded props*... 
    /// </summary>
    /// <returns>List of property names to exclude</returns>
    protected override IEnumerable<string> GetDerivedClassExcludedProperties() {
      List<string> lls = new List<string>(base.GetDerivedClassExcludedProperties());
      // add TargetParameter derived props to be excluded....
      lls.AddRange(new string[] { "ParamDataType", "ParamType", "AllowableParamDataTypeList", "XRecordKeyFilter", "Value", "IsTransitive" });
      return lls;
    } // end GetDerivedClassExcludedProperties
  } // end c.s.TargetParameter

  #region class MultiTargetParameter
  [Serializable()]
  public class MultiTargetParameter : TargetParameter, IMultiTargetParameter {
    public MultiTargetParameter() : this(SaParamTypeEnum.MultiTarget) { }

    public MultiTargetParameter(SaParamTypeEnum ParamType)
      : base(ParamType) {
      // By default there are two slots, and the names use the "Target" prefix with numbering
      // starting at 1.
      MaxTargets = 2;
      TargetNamePrefix = @"Target";
      Base1 = true;
    }

    public int MaxTargets { get; set; }
    public bool Base1 { get; set; }
    public string TargetNamePrefix { get; set; }

    public object GetRuntimeValueAtIndex(int index) {
      // A RuntimeValue that is not a sequence of objects, such as the empty string from
      // TargetParameter, fails this test and returns null, and does not throw.
      return (RuntimeValue != null && RuntimeValue.ToString().Trim() != string.Empty
                  && index >= 0 && index < (RuntimeValue as IEnumerable<object>).Count())
          ? (RuntimeValue as IEnumerable<object>).ElementAt(index)
          : null;
    }
    public void SetRuntimeValueAtIndex(int index, object value) {
      // A missing, blank or non-sequence value is replaced by MaxTargets null slots; an index
      // outside that range is ignored without any error.
      if(RuntimeValue == null || RuntimeValue.ToString().Trim() == string.Empty || !(RuntimeValue is IEnumerable<object>)) {
        RuntimeValue = new object[this.MaxTargets];
      }

      if(index >= 0 && index < (RuntimeValue as IEnumerable<object>).Count()) {
        // The array is copied and set back, so RuntimeValue is replaced and never changed in
        // place.
        var lo = (RuntimeValue as IEnumerable<object>).ToArray();
        lo[index] = value;
        RuntimeValue = lo;
      }
    }
    public int NonNullCount() {
      // This returns 0 if RuntimeValue is not a sequence, for example the empty string left by the
      // constructor, until SetRuntimeValueAtIndex has run.
      return ((RuntimeValue as IEnumerable<object>) ?? Enumerable.Empty<object>()).Where(o => o != null).Count();
    }
    public int RawCount() {
      return ((RuntimeValue as IEnumerable<object>) ?? Enumerable.Empty<object>()).Count();
    }
  }
  #endregion class MultiTargetParameter

  [Serializable()]
  public class AutoMultiTargetParameter : MultiTargetParameter, IAutoTargetParameter {
    public AutoMultiTargetParameter()
      : base(SaParamTypeEnum.AutoMultiTarget) {
      this.TargetNamePrefix = "Unused";
      // Auto targets allow up to 99 slots, and they do not use the prefix and Base1, which are
      // hidden from the property grid.
      this.MaxTargets = 99;
      TargetProperty = @"Name";
      MatchPattern = @".+";
    }

    [AllowVarOrParamRef]
    public string TargetProperty { get; set; }
    [AllowVarOrParamRef]
    public string MatchPattern { get; set; }

    /// <summary>
    /// This method gets the list of property names for the derived class that 
    /// are to be *excluded* from dynamic property generation.  The list has to 
    /// start with the superset of *all excluded props* from the parent class 
    /// (MultiTargetParameter)... 
    /// </summary>
    /// <returns>List of property names to exclude</returns>
    protected override IEnumerable<string> GetDerivedClassExcludedProperties() {
      List<string> lls = new List<string>(base.GetDerivedClassExcludedProperties());
      // add AutoMultiTarget Parameter derived props to be excluded....
      lls.AddRange(new string[] { "TargetNamePrefix", "Base1" });
      return lls;
    } // end GetDerivedClassExcludedProperties
  } // end c.s.AutoMultiTargetParameter

  [Serializable()]
  public class AutoTargetParameter : TargetParameter, IAutoTargetParameter {
    public AutoTargetParameter() : base(SaParamTypeEnum.AutoTarget) {
      TargetProperty = @"Name";
      MatchPattern = @".+";
    }

    [AllowVarOrParamRef]
    public string TargetProperty { get; set; }
    [AllowVarOrParamRef]
    public string MatchPattern { get; set; }
  }
}
