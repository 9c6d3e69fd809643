/*
 * Answers lookups over a pick-list mapping file; each method loads the whole file again and reads
 * one attribute from every Mapping element at any depth. Results are de-duplicated and sorted, and
 * a missing file gives an empty list. The overloads with a second argument first narrow the
 * elements by feature code or by placeholder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace PELTELIN.Survey.FeatureCodes.Xml
{
    public class PickListMappingXml
    {
        public static List<string> GetFeatureCodes(string filePath)
        {
            var featureCodes = new List<string>();

            if (File.Exists(filePath))
            {
                XDocument xDocument = XDocument.Load(filePath);
                // Duplicates are removed before sorting, so feature codes X, A, X become A, X;
                // each Mapping element must have a FeatureCode attribute because Value is read
                // directly.
                featureCodes = xDocument.Descendants("Mapping").Select(item => item.Attribute("FeatureCode").Value).Distinct().ToList();
                featureCodes.Sort();
            }
            
            return featureCodes;
        }

        public static List<string> GetPlaceHolders(string filePath)
        {
            var placeHolders = new List<string>();

            if (File.Exists(filePath))
            {
                XDocument xDocument = XDocument.Load(filePath);
                placeHolders = xDocument.Descendants("Mapping").Select(item => item.Attribute("PlaceHolder").Value).Distinct().ToList();
                // Sort uses the default culture-aware string comparison, while Distinct compares
                // strings ordinally.
                placeHolders.Sort();
            }

            return placeHolders;
        }

        public static List<string> GetPlaceHolders(string filePath, string featureCode)
        {
            var placeHolders = new List<string>();

            if (File.Exists(filePath))
            {
                XDocument xDocument = XDocument.Load(filePath);
                // Keeps only the placeholders of the given feature code, compared exactly and
                // case-sensitively, so codes A and a count as different.
                placeHolders = xDocument.Descendants("Mapping").Where(item => item.Attribute("FeatureCode").Value == featureCode).
                             Select(item => item.Attribute("PlaceHolder").Value).Distinct().ToList();
                placeHolders.Sort();
            }

            return placeHolders;
        }

        public static List<string> GetPickListOptions(string filePath)
        {
            var pickListOptions = new List<string>();

            if (File.Exists(filePath))
            {
                XDocument xDocument = XDocument.Load(filePath);
                pickListOptions = xDocument.Descendants("Mapping").Select(item => item.Attribute("PickList").Value).Distinct().ToList();
                pickListOptions.Sort();
            }

            return pickListOptions;
        }

        public static List<string> GetPickListOptions(string filePath, string placeHolder)
        {
            var pickListOptions = new List<string>();

            if (File.Exists(filePath))
            {
                XDocument xDocument = XDocument.Load(filePath);
                // Filters by placeholder alone, so a placeholder used under several feature codes
                // yields the union of all their pick lists.
                pickListOptions = xDocument.Descendants("Mapping").Where(item => item.Attribute("PlaceHolder").Value == placeHolder).
                                         Select(item => item.Attribute("PickList").Value).Distinct().ToList();
                pickListOptions.Sort();
            }

            return pickListOptions;
        }
    }
}
