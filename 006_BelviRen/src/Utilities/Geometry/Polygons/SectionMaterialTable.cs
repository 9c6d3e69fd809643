/*
 * Keeps a table that maps each section material to a row of area classification codes, with one
 * entry per line code. It can load that table from a text classification table or from an XML
 * file, save it back to XML, and pick out the materials that match a set of area classifications.
 * Rows are positional: index i of every row refers to `_lineCodes[i]`, and the loaders, the saver
 * and the matcher all depend on that alignment. Both loaders call `Reset` first, so a failed load
 * leaves the table empty.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Collections;
using System.Globalization;
using MideLia;
namespace BelviRen.Utilities.Geometry.Polygons
{
	public class SectionMaterialTable
	{
		/// <summary>
		/// Ordered line codes, where each position gives the column index into every material row.
		/// </summary>
		private List<string> _lineCodes;
		/// <summary>
		/// Maps each material to its classification per line-code column.
		/// </summary>
		private Dictionary<global::BelviRen.Utilities.Geometry.Polygons.SectionMaterial, AreaClassificationType[]> _matTable;
		internal void SetLineCodes(IEnumerable<string> codeList)
		{
			_lineCodes = ((codeList??new string[]{}).ToList());
		}
		internal void AppendMaterial(global::BelviRen.Utilities.Geometry.Polygons.SectionMaterial sm, AreaClassificationType[] ClassCodes)
		{
			if((_matTable).IsNull()) {
				_matTable = new Dictionary<global::BelviRen.Utilities.Geometry.Polygons.SectionMaterial, AreaClassificationType[]>();
			}
			// Names are compared after trimming, so a name that differs only by surrounding spaces
			// replaces the earlier entry instead of adding a second one.
			var existingMat = _matTable.Keys.FirstOrDefault(smItem => ((smItem.Name.Trim()) == (sm.Name.Trim())));
			if((existingMat).IsNotNull()) {
				_matTable.Remove(existingMat);
			}
			_matTable.Add(sm,ClassCodes);
		}
		public SectionMaterialTable()
		{
			Reset();
		}
		public void Reset()
		{
			if((_lineCodes).IsNotNull()) {
				_lineCodes = null;
			}
			_lineCodes = new List<string>();
			if((_matTable).IsNotNull()) {
				_matTable = null;
			}
			_matTable = new Dictionary<global::BelviRen.Utilities.Geometry.Polygons.SectionMaterial, AreaClassificationType[]>();
		}
		public bool LoadFromFile(string fileName)
		{
			bool ret = false;
			if(File.Exists(fileName)) {
				// The text format is tried first, and XML is tried only when the text load reports
				// failure.
				ret = LoadFromCAiCEEarthworkTable(fileName);
				if(!(ret)) {
					ret = LoadFromXMLFile(fileName);
				}
			}
			return ret;
		}
		public bool LoadFromCAiCEEarthworkTable(string fileName)
		{
			Reset();
			{
				var cs = File.OpenText(fileName);
				try {
					string line;
					int lineNo = 0;
					while(((line = cs.ReadLine())) != (null)) {
						lineNo++;
						// If the first line lacks the header, reading stops with empty tables and
						// the method returns false.
						if(((((lineNo) == (1)) && (!(line.Trim().Contains("#CLASSIFICATION TABLE")))))) {
							break;
						}
						if(((line.Trim().Length) > (0)) && ((line.Trim()[0]) != ('#'))) {
							var toks = line.GetTokensSplitOnSpacesUnlessInQuotes().ToArray();
							if((toks.Count())>0) {
								// Every COLUMNS line appends its tokens after the keyword, so
								// several such lines add up to one longer column list.
								if((string.Compare(toks[0],"COLUMNS",true))==(0)) {
									var LineCodeItems = toks.Where((s,i) => ((i) > (0))).ToList();
									LineCodeItems.ForEach(s => _lineCodes.Add(s));
								}
								else if((((_lineCodes.Count)>(0)) && (((toks.Count())>=((_lineCodes.Count)+(3)))))) {
									var m = new SectionMaterial();
									m.Name = toks[0];
									m.MaterialType = toks[1].ToSectionMaterialType();
									// A scale token that is not an invariant-culture number makes
									// `double.Parse` throw.
									m.ScaleFactor = double.Parse(toks[2],CultureInfo.InvariantCulture);
									m.ShapeStyle = (((toks.Count())>((_lineCodes.Count)+(3)))) ? (toks[(_lineCodes.Count)+(3)]) : (string.Empty);
									var matRow = Enumerable.Repeat(AreaClassificationType.Any,_lineCodes.Count).ToArray();
									var inputItems = toks.Where((s,i) => (((i) > (2)) && ((i) < ((_lineCodes.Count)+(3)))));
									var inputRow = inputItems.Select(s => ((s).IsEmpty()) ? (AreaClassificationType.Any) : (s.ToAreaClassificationType())).ToArray();
									Enumerable.Range(0,_lineCodes.Count).ToList().ForEach(i => matRow[i] = inputRow[i]);
									// Assigning through the indexer lets an equal key replace its
									// earlier row instead of throwing.
									_matTable[m] = matRow;
								}
							}
						}
					}
				}
				finally {
					cs.Dispose();
				}
			}
			// Success needs at least one material and at least one line code.
			return ((_matTable.Count)>(0)) && ((_lineCodes.Count)>(0));
		}
		public bool LoadFromXMLFile(string fileName)
		{
			Reset();
			var matDefs = Serialization.Deserialize<SectionMaterialDefinitions>(ref fileName,(Window)null,(string)null,true,(IEnumerable<string>)null);
			if(MiscExtensions.IsNotNull(matDefs)) {
				// Line codes are the distinct codes used by any definition, in order of first
				// appearance. This means the `FindIndex` below always finds a column.
				_lineCodes = matDefs.MaterialDefinitionItems.SelectMany(matdef => matdef.MaterialClassificationItems.Select(cls => cls.LineCode)).Distinct().ToList();
				foreach(var matdef in matDefs.MaterialDefinitionItems) {
					var m = new SectionMaterial();
					m.Name = matdef.MaterialName;
					m.MaterialType = matdef.MaterialType;
					m.ScaleFactor = matdef.MaterialScaleFactor;
					m.ShapeStyle = matdef.MaterialShapeStyle;
					// Columns that a definition does not mention stay Any.
					var lineCategories = Enumerable.Repeat(AreaClassificationType.Any,_lineCodes.Count).ToArray();
					int ndx;
					foreach(var cls in matdef.MaterialClassificationItems) {
						ndx = _lineCodes.FindIndex(s => (s) == (cls.LineCode));
						lineCategories[ndx] = cls.Designation;
					}
					_matTable[m] = lineCategories;
				}
			}
			return ((_matTable.Count)>(0)) && ((_lineCodes.Count)>(0));
		}
		public void SaveToXMLFile(string fileName)
		{
			var matDefs = new SectionMaterialDefinitions();
			matDefs.MaterialDefinitionItems = new MaterialDefinition[_matTable.Count];
			int nMatNdx = 0;
			foreach(var sMatItem in _matTable) {
				var m = new MaterialDefinition();
				m.MaterialName = sMatItem.Key.Name;
				m.MaterialType = sMatItem.Key.MaterialType;
				m.MaterialScaleFactor = sMatItem.Key.ScaleFactor;
				m.MaterialShapeStyle = sMatItem.Key.ShapeStyle;
				// Each row is written as one item per line code, pairing `_lineCodes[i]` with
				// `row[i]`, so every row needs at least that many entries.
				m.MaterialClassificationItems = new MaterialClassificationItem[_lineCodes.Count];
				{
					int i;
					for(i = 0; (i) < (_lineCodes.Count); i++) {
						m.MaterialClassificationItems[i] = new MaterialClassificationItem();
						m.MaterialClassificationItems[i].LineCode = _lineCodes[i];
						m.MaterialClassificationItems[i].Designation = sMatItem.Value[i];
					}
				}
				matDefs.MaterialDefinitionItems[nMatNdx++] = m;
			}
			Serialization.Serialize(matDefs,ref fileName,(Window)null,"XML File|*.xml",false,true);
		}
		public IEnumerable<global::BelviRen.Utilities.Geometry.Polygons.SectionMaterial> GetMatchingMaterials(IEnumerable<AreaClassification> areaClassifications)
		{
			var retList = new List<global::BelviRen.Utilities.Geometry.Polygons.SectionMaterial>();
			// Line codes that are not given in the query default to Any, and query codes that are
			// not in the table are ignored.
			var ClassCodes = Enumerable.Repeat(AreaClassificationType.Any,_lineCodes.Count).ToArray();
			int ndx;
			foreach(var ac in areaClassifications) {
				ndx = _lineCodes.FindIndex(s => (s) == (ac.LineCode));
				if((ndx) >= (0)) {
					ClassCodes[ndx] = ac.Classification;
				}
			}
			foreach(var kvp in _matTable) {
				bool isMatch = true;
				// The loop stops at the first column that fails.
				for(int i = 0;(((i) < ((kvp.Value).Count()))) && ((isMatch) != (false));i++) {
					var matCode = kvp.Value[i];
					var lnCode = ClassCodes[i];
					// A column passes when the query is Any, or when the material code is not None
					// and is either Any or equal to the query. For example, row [Any, None]
					// matches query [X, Any] but fails for [X, Y] at column 1.
					isMatch = ((lnCode) == (AreaClassificationType.Any))||
((((matCode) != (AreaClassificationType.None))) && ((((matCode) == (AreaClassificationType.Any))) || (((matCode) == (lnCode)))));
				}
				if(isMatch) {
					retList.Add(kvp.Key);
				}
			}
			return retList;
		}
	}
}
