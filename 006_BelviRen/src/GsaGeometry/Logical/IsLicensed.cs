/*
 * Provides a conditional flow step that passes when a license check through SaRtUtils returns the
 * configured reply and result strings. Passing results can be cached per catalog in an XRecord,
 * encrypted with the catalog name and dated, so that later evaluations on the same day reuse them
 * instead of calling the check again. In layout mode the check is skipped and the condition
 * passes, unless CheckInLayoutMode is Yes and the host is not SaS. CheckConditionInLayoutMode
 * always returns true, which leaves the layout-mode decision to EvaluateCondition.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Markup.Primitives;
using System.Windows.Forms;
using System.Windows.Media.Media3D;
using System.Windows.Media.Animation;
using System.Windows.Ink;

//SaGraphicsExchange
using BelviRen;
using BelviRen.SaGeometryBase;
using BelviRen.Autodesk.Civil.Runtime;
using BelviRen.GsaGeometry.Logical;
using BelviRen.Enumerations;
using BelviRen.Dialogs;

//AppUtils
using SybeTraAppUtils;
using SybeTraAppUtils.Runtime;
using SybeTraAppUtils.Conversion;
using SybeTraAppUtils.Reflection;

//UiAttributes
using SybeTraUiAttributes;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable()]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.IsLicensed)]
    public class IsLicensed : ConditionalBase
    {
        const string CachedLicensePathBase = "..(CORRIDOR)";
        /// <summary>
        /// Keys of the two cached entries: DateKey holds the date of the last passing check and
        /// ResultsKey holds its result string.
        /// </summary>
        const string DateKey = "Val1";
        const string ResultsKey = "Val2";

        public IsLicensed()
        {
            CheckInLayoutMode = "No";
            CacheResults = "Yes";
            ValidResultString = string.Empty;
            HandshakeString = string.Empty;
            ValidReplyString = string.Empty;
            ModuleName = string.Empty;
            AssemblyName = "SybeTraRTLM.dll";
        }

        [Param("Check In Layout Mode", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string CheckInLayoutMode { get; set; }

        [Param("Cache Results", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string CacheResults { get; set; }

        [Param("Valid Result (String)", false, false, false, false, new ParamDataTypeEnum[] { ParamDataTypeEnum.String }, (ParamLogicalNameType[])null, Category = "Logical Properties")]
        public string ValidResultString { get; set; }

        [Param("Assembly Name", false, false, false, false, new ParamDataTypeEnum[] { ParamDataTypeEnum.String }, (ParamLogicalNameType[])null, Category = "Logical Properties")]
        public string AssemblyName { get; set; }

        [Param("Module Name", false, false, false, false, new ParamDataTypeEnum[] { ParamDataTypeEnum.String }, (ParamLogicalNameType[])null, Category = "Logical Properties")]
        public string ModuleName { get; set; }

        [Param("Handshake (String)", false, false, false, false, new ParamDataTypeEnum[] { ParamDataTypeEnum.String }, (ParamLogicalNameType[])null, Category = "Logical Properties")]
        public string HandshakeString { get; set; }

        [Param("Valid Reply (String)", false, false, false, false, new ParamDataTypeEnum[] { ParamDataTypeEnum.String }, (ParamLogicalNameType[])null, Category = "Logical Properties")]
        public string ValidReplyString { get; set; }

        protected override Boolean CheckConditionInLayoutMode()
        {
            return true;
        }

        protected override Boolean EvaluateCondition(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // chkL is false only in layout mode when the host is SaS or CheckInLayoutMode is not
            // Yes; retVal then starts true and the step passes without a check. Otherwise retVal
            // starts false and must be set by a cache hit or a passing check.
            Boolean chkL = !((Mode == SaMode.Layout) && (SaRtUtils.GetHostIsSaS().Invoke() || !CheckInLayoutMode.ToLower().StartsWith("y")));
            Boolean retVal = !chkL;
            Boolean cacheIt = CacheResults.ToLower().StartsWith("y");
            string lcdFileBase = GetParentSubassembly().GetCatalog().Name;

            // A blank ModuleName is replaced by the catalog name, and the property keeps that
            // value after this call.
            if (ModuleName.Trim() == string.Empty)
            {
                ModuleName = lcdFileBase;
            }

            if (chkL)
            {
                Boolean foundXRcd = false;
                // The cache path combines the fixed base with the catalog name, giving each
                // catalog its own entry.
                string cachedLicensePath = string.Format(@"{0}._{1}", CachedLicensePathBase, lcdFileBase);

                if (cacheIt)
                {
                    Dictionary<string, string> actualXRecData = null;
                    // The two values are read in separate calls at the current station, and both
                    // must come back non-empty to be used.
                    Dictionary<string, string> cachedVals1 = SaRtUtils.GetXRecord().Invoke(cachedLicensePath, new string[] { DateKey }, GetParentSubassembly().GetSubassemblyRuntimeUtilities().GetCurrentStation().Invoke());
                    Dictionary<string, string> cachedVals2 = SaRtUtils.GetXRecord().Invoke(cachedLicensePath, new string[] { ResultsKey }, GetParentSubassembly().GetSubassemblyRuntimeUtilities().GetCurrentStation().Invoke());

                    if ((cachedVals1 != null) && (cachedVals1.Count > 0) && (cachedVals2 != null) && cachedVals2.Count > 0)
                    {
                        actualXRecData = new Dictionary<string, string>();
                        actualXRecData.Add(DateKey, cachedVals1.ElementAt(0).Value);
                        actualXRecData.Add(ResultsKey, cachedVals2.ElementAt(0).Value);
                    }
   
                    if ((actualXRecData != null) && (actualXRecData.Keys.Contains(DateKey)) && (actualXRecData.Keys.Contains(ResultsKey)))
                    {
                        // Both values are decrypted with the catalog name as the key, matching the
                        // encryption used when writing below.
                        string date = SaRtUtils.SimpleDecrypt().Invoke(actualXRecData[DateKey], lcdFileBase);
                        string results = SaRtUtils.SimpleDecrypt().Invoke(actualXRecData[ResultsKey], lcdFileBase);

                        try
                        {
                            if (results == ValidResultString)
                            {
                                // A cached pass counts only on the day it was written, compared as
                                // short date strings in the current culture. Any other date falls
                                // through to a live check.
                                if (date == DateTime.Now.ToShortDateString())
                                {
                                    foundXRcd = true;
                                    retVal = true;
                                }
                            }
                        }
                        catch (Exception)
                        {
                            retVal = false;
                        }
                    }
                }
   
                if (!foundXRcd)
                {
                    //New RTLM Engine
                    string hs = HandshakeString;
                    // The handshake is passed by ref and may be replaced by the call. The step
                    // passes only when the returned handshake equals ValidReplyString and the
                    // returned result equals ValidResultString.
                    string hsR = SaRtUtils.CheckLicense().Invoke(AssemblyName, ModuleName, ref hs);

                    if ((hs == ValidReplyString) && (hsR == ValidResultString))
                    {
                        retVal = true;

                        //write xdata to Cache
                        if (cacheIt)
                        {
                            // Only passing results are cached, together with today's date, so a
                            // failed check is tried again on the next evaluation.
                            Dictionary<string, string> cacheThisXRcd = new Dictionary<string, string>();
                            cacheThisXRcd.Add(ResultsKey, SaRtUtils.SimpleEncrypt().Invoke(hsR, lcdFileBase));
                            cacheThisXRcd.Add(DateKey, SaRtUtils.SimpleEncrypt().Invoke(DateTime.Now.ToShortDateString(), lcdFileBase));
                            SaRtUtils.SetXRecord().Invoke(cachedLicensePath, cacheThisXRcd, GetParentSubassembly().GetSubassemblyRuntimeUtilities().GetCurrentStation().Invoke());
                        }
                    }
                }
            }

            return retVal;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.IsLicensed;
        }

        protected override string GetConditionName()
        {
            // Fixed label; the format string has no placeholders.
            return string.Format("IsLicensed?", new object[] { });
        }
    }
}
