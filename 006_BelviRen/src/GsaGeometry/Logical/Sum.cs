/*
 * Adds up a pipe-separated list of values and writes the total, as text, to a target variable and
 * a target parameter while geometry is generated. Each list entry is resolved through the runtime
 * parameter lookup, parsed as a double, and added to the total only if the parse succeeds. The
 * calculation runs only when the reference point exists, and in editor mode only when
 * ApplyInLayoutMode is set to yes. After the base class builds its points, every virtual point is
 * retyped as Flow_ModifyVariable. FindErrors requires at least one target name and a non-empty
 * value list.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing.Design;
using System.Linq;
using System.Windows;

using MoreLinq;

using BelviRen.Controls.TypeEditors;
using BelviRen.Controls.Views;
using BelviRen.Discovery;
using BelviRen.Enumerations;
using BelviRen.Extensions.LinqExtensions;
using BelviRen.GsaGeometry.Logical.BaseClasses;
using BelviRen.Interfaces;
using BelviRen.Models;
using BelviRen.SaGeometryBase;
using BelviRen.Serialization;
using BelviRen.Utilities;
using BelviRen.Validation;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using CdRtAppUtils.Conversion;

using BelviRen.Extensions.PropertyGridExtensions;

namespace BelviRen.GsaGeometry.Logical
{
  [Serializable]
  [GeometrySubcategory("Calculations")]
  [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
  [GeometryTypeCode(GeometryTypeCodeEnum.Sum)]
  [ObsoleteGeometryComponent(null, GeometryTypeCodeEnum.RPNCalculator)]
  public class Sum: SingleVirtualPointFlowBase
  {
    public Sum(): base()
    {
      VariableName = string.Empty;
      Values = string.Empty;
      // GetGeometry checks only the first letter, ignoring case, so this default makes the sum run
      // in editor mode too.
      ApplyInLayoutMode = "Yes";
      ParamName = string.Empty;
    }
    [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
    public string ApplyInLayoutMode { get; set; }
    [Param("Target Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
    public string VariableName { get; set; }
    [Param("Target Parameter Name", ParamAttribute.ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
    public string ParamName { get; set; }
    [Param("Values", ParamAttribute.ParamTypeEnum.MultiReference, Category = "Logical Properties")]
    public string Values { get; set; }
    public override IEnumerable<string> FindErrors()
    {
      List<string> ErrList = new List<string>();

      IEnumerable<string> ParentErrs = base.FindErrors();

      // Either target on its own is enough; only both blank is an error.
      if (this.VariableName.Trim() == string.Empty && ParamName.Trim() == string.Empty)
      {
        ErrList.Add(Properties.Resources.TargetVariableOrParamNameNotSpecified);
      }
      if (this.Values.Trim() == string.Empty)
      {
        ErrList.Add(Properties.Resources.RequiredValuesNotSpecified);
      }

      // This class's own errors come before the base class errors in the returned list.
      if (ParentErrs != null && ParentErrs.Count() > 0)
      {
        ErrList.AddRange(ParentErrs);
      }

      return ErrList;
    }

    protected override BelviRen.Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
    {
      return BelviRen.Enumerations.GeometryTypeCodeEnum.Sum;
    }
    public override bool IsGetGeometryImplemented()
    {
      return true;
    }

    /// <summary>
    /// Resolves each entry and sums those that parse. For example, entries resolving to "2", "abc"
    /// and "3.5" give "5.5". Unparseable entries are skipped rather than poisoning the total with
    /// NaN, and if none parse the result is "0". It always returns true.
    /// </summary>
    private bool CalcValue(GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out string Result)
    {
      bool RC = true;
      Result = string.Empty;

      double Side = SaRtUtils.GetSide()();
            
      double Value = 0;

      string AVal;
      double AValue;
      // Entries are passed to the lookup exactly as split on '|', with no trimming.
      foreach (string A in Values.Split("|".ToCharArray()))
      {
        // RefPoint is parsed with int.Parse on every entry, so a non-numeric RefPoint throws
        // FormatException.
        AVal = SaRtUtils.GetParamValue()(A, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), Side);
        AValue = double.NaN;
        if (ConversionUtils.TryParseDouble(AVal, out AValue))
        {
          Value = Value + AValue;
        }
      }
      // double.ToString uses the current culture, so the decimal separator of the stored text
      // follows that culture.
      Result = Value.ToString();
      return RC;
    }

    public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
    {
      bool RetVal = false;

      //A. Try to do the calc for the reference point.
      bool Exists = false;
      ISaPointBase RefPt = SaRtUtils.GetRefPoint()(RefPoint, out Exists);
      // Outside the editor the sum is always attempted; inside it, only when ApplyInLayoutMode
      // starts with "y" or "Y".
      if (Mode != SaMode.SaEditor || ApplyInLayoutMode.ToLower().StartsWith("y"))
      {
        if (Exists)
        {
          // When the host is SaS, the reference point must also report that it exists for
          // calculation.
          if (!SaRtUtils.GetHostIsSaS()() || (RefPt.ActualExistsForCalcInSaS()))
          {
            //Calculate value...
            string Result = string.Empty;
            if (CalcValue(SaRtUtils, out Result))
            {
              // The same result text is sent to both the variable and the parameter target.
              SaRtUtils.SetVariableValue()(VariableName, Result, GetParentSubassembly());
              SaRtUtils.SetParamValue()(ParamName, Result, GetParentSubassembly());
            }
          }
        }
      }

      // The base geometry is built whether or not the sum ran.
      RetVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

      //The base set's the controlling subroutine - we need to change that so it actually is in the right 
      //order in the subroutine for execution at postback - which is NOT when it is taken.
      if (Points != null && Points.Count() > 0)
      {
        foreach (ISaPointBase p in Points)
        {
          if (p.IsVirtual)
          {
            p.PointType = PointTypeEnum.Flow_ModifyVariable;
          }
        }
      }

      return RetVal;
    }

    public override bool UseGetLabelText()
    {
      return true;
    }
    public override string GetNonGeometryLabelText()
    {
      // For example, a VariableName of "Total" gives the label "Sum() => Total".
      return string.Format("Sum() => {0}", VariableName);
    }
  }
}
