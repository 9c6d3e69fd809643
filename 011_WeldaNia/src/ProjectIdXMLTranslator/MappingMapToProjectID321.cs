/*
 * Converts an XML document whose root is a PELTELINProjectID element into a new document with a
 * root of the same name. Along the way it copies, renames, reorders and in places retypes the
 * source attributes and child values. Run loads the source into a DOM, wraps that DOM as a node
 * for the main sequence, and lets the DOM writer pull the output from that sequence. Each private
 * class is a sequence whose enumerator steps through fixed states in MoveNext, yields one
 * attribute or element per call, and passes an element's content down as an instance of another
 * class. Missing source parts are skipped by jumping to the next state, so they leave no output.
 */
namespace ProjectIdXMLTranslator {
using System;
using System.Linq;
using System.Xml;
using Altova.Xml;
using System.Collections;
using System.Collections.Generic;
using Altova.Types;
using Core = Altova.Functions.Core;

/// <summary>
/// Entry point for the conversion. Apart from the two Run overloads, it holds only the loaded
/// source document and the flag that decides whether the stream-based Run closes its input and
/// output at the end. Progress messages go through the inherited WriteTrace.
/// </summary>
public class MappingMapToProjectID321 : Altova.TraceProvider {
	/// <summary>
	/// Defaults to true. When it is false, the stream-based Run leaves the output open after
	/// saving, so a caller that passed in its own Output can keep using it. The input is closed
	/// right after loading whatever this flag says.
	/// </summary>
	public bool CloseObjectsAfterRun {
		get {
			return runDoesCloseAll;
		}
		set {
			runDoesCloseAll = value;
		}
	}
	
	/// <summary>
	/// Holds the document loaded by the latest Run. It stays set after Run returns and is replaced
	/// by the next call, so one instance should not run two conversions at the same time.
	/// </summary>
	protected XmlNode m_ProjectID403Instance;
	private bool runDoesCloseAll = true;

	
	/// <summary>
	/// Wraps the two paths in file input and output objects and hands them to the stream-based
	/// overload, which does the loading, mapping and saving. When that call returns, this method
	/// closes both underlying streams itself, whatever CloseObjectsAfterRun says. The Saving trace
	/// is written after the document has already been saved inside the other overload, so it marks
	/// the last step rather than announcing it.
	/// </summary>
	public void Run(string ProjectID403SourceFilename, string ProjectID3213TargetFilename)
	{
		WriteTrace("Loading " + ProjectID403SourceFilename + "...\n");
		Altova.IO.Input ProjectID403Source = new Altova.IO.FileInput(ProjectID403SourceFilename);
		Altova.IO.Output ProjectID3213Target = new Altova.IO.FileOutput(ProjectID3213TargetFilename);
		// All real work happens in this call. An exception from it skips both stream closes below,
		// so on failure the file streams are not closed here.
		Run(ProjectID403Source, ProjectID3213Target);
		ProjectID403Source.Stream.Close();
		WriteTrace("Saving " + ProjectID3213TargetFilename + "...\n");
		ProjectID3213Target.Stream.Close();
	}
	
	/// <summary>
	/// Loads the whole source into an XmlDocument and closes the input at once, because everything
	/// after that reads only from the in-memory tree. The result goes into the target's own
	/// XmlDocument when the output is of that type, and into a fresh document otherwise.
	/// SaveDocument then writes it with UTF-8 encoding. An exception in loading, mapping or saving
	/// leaves the method before the closing block, so that block runs only on success.
	/// </summary>
	public void Run(Altova.IO.Input ProjectID403Source, Altova.IO.Output ProjectID3213Target)
	{
		XmlDocument rootDoc = Altova.Xml.XmlTreeOperations.LoadDocument(ProjectID403Source);
		// Kept in a field as well as passed on directly, so the loaded tree stays reachable from
		// the instance after the run.
		m_ProjectID403Instance = rootDoc;
		ProjectID403Source.Close();
		// Using the target's document here lets a caller that asked for XmlDocument output read
		// the result from that object afterwards, instead of from a stream.
		XmlDocument result = (ProjectID3213Target.Type == Altova.IO.Output.OutputType.XmlDocument) ?
			ProjectID3213Target.Document : new XmlDocument();
		// The source tree is adapted to the node interface that every sequence class reads from,
		// and the source file name goes along with it. The writer then enumerates the main
		// sequence and builds matching nodes into result, so nothing is mapped before this call
		// runs.
		Altova.Mapforce.MFDomWriter.Write(new main(
			new Altova.Mapforce.DOMDocumentNodeAsMFNodeAdapter(m_ProjectID403Instance, ProjectID403Source.Filename)), result);
		// Saving comes only after the writer has finished, so an exception during mapping means
		// SaveDocument is never reached and no text is written to the target.
		Altova.Xml.XmlTreeOperations.SaveDocument(result, ProjectID3213Target, "UTF-8", false, false, true);
		// The output is closed only through this branch, so when the flag is false the caller owns
		// closing it. The input was already closed after loading and is closed again here.
		if (runDoesCloseAll) {
			ProjectID403Source.Close();
			ProjectID3213Target.Close();
		}
	}
	

/// <summary>
/// Top-level sequence. It yields exactly one item: the output root element named PELTELINProjectID,
/// whose content comes from seq1_seq_. It keeps the adapted source document node that Run hands in.
/// </summary>
private class main : IEnumerable {
	/// <summary>
	/// Source document node. The source root element is searched for below it, so this must be the
	/// document node rather than the root element itself.
	/// </summary>
	Altova.Mapforce.IMFNode var1_instance_ProjectID40;
	
	public main (Altova.Mapforce.IMFNode var1_instance_ProjectID40)
	{
		this.var1_instance_ProjectID40 = var1_instance_ProjectID40;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	/// <summary>
	/// State 2 is the start and 0 means done. MoveNext goes from 2 to 0 in one call, which is why
	/// the sequence has a single item.
	/// </summary>
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			/// <summary>
			/// The value 2 matters only because it is the one case label in the switch below. Any
			/// other starting value would fall to the default branch and yield nothing.
			/// </summary>
			private int state = 2;
			private main closure;
		
		public Enumerator(main closure) {
			this.closure = closure;
		}
		private Altova.Types.QName var2_create_qname;
		private System.Collections.IEnumerable var3_filter_elements;

		/// <summary>
		/// Setting state to 0 does not rewind. The switch treats 0 as finished, so after Reset this
		/// enumerator yields no further items. Every Reset in this file works the same way, since
		/// no MoveNext here has a case 0.
		/// </summary>
		public void Reset() { state = 0; pos = 0; }

		/// <summary>
		/// Counts the items yielded so far, which is 1 after the root element has been produced.
		/// </summary>
		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Builds the root name once and finds the source elements with that name below the
		/// document node. It then yields one element of the same name whose content is a seq1_seq_
		/// over those matches. The output root is created even when the source has no such element;
		/// its content then consists only of the attribute that seq1_seq_ always writes first.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 2: {
					// The state is set to 0 before any work, so a later call returns false even if
					// building the element threw part way.
					state = 0;
					// One name object serves both the source search and the output element, so the
					// input and output roots always share their name.
					var2_create_qname = Altova.Functions.Core.CreateQName("PELTELINProjectID", "");
					// The root is taken from the source element named PELTELINProjectID and
					// cached, so the later checks do not search the source again.
					var3_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var2_create_qname, closure.var1_instance_ProjectID40));
						current = Core.CreateElement(var2_create_qname, new seq1_seq_(var3_filter_elements));
						pos++;
					return true;
				}
			}
		}
		
		/// <summary>
		/// Nothing to release: this enumerator keeps no child enumerator open between calls.
		/// </summary>
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Content of the output root. Attributes come first, then one element for each top-level source
/// part that is present, in a fixed order that does not follow the source order. It receives the
/// cached list of matching source roots and reads only the first of them.
/// </summary>
private class seq1_seq_ : IEnumerable {
	/// <summary>
	/// Cached matches for the source root. The same cache serves the existence test and the First
	/// call, so the document is searched once.
	/// </summary>
	System.Collections.IEnumerable var1_filter_elements;
	public seq1_seq_(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	/// <summary>
	/// The states run 1, 2, 6, 7, 8, 11, 14, 17, 20, 23, 26 and then 0. Every name and sub-list
	/// fetched on the way is kept in a field, because each step runs in a separate MoveNext call
	/// and later steps read what state 2 set up.
	/// </summary>
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			/// <summary>
			/// The numbering has gaps, but the code only jumps between the case labels that exist,
			/// so the gaps have no effect.
			/// </summary>
			private int state = 1;
			private seq1_seq_ closure;
		
		public Enumerator(seq1_seq_ closure) {
			this.closure = closure;
		}
		private Altova.Types.QName var2_create_qname;
		private Altova.Types.QName var3_create_qname;
		private Altova.Types.QName var4_create_qname;
		private Altova.Types.QName var5_create_qname;
		private Altova.Types.QName var6_create_qname;
		private Altova.Types.QName var7_create_qname;
		/// <summary>
		/// First source root element. State 2 sets it and state 6 reads it again, so state 6 must
		/// never run before state 2 has passed its existence test.
		/// </summary>
		private Altova.Mapforce.IMFNode var8_filter_elements;
		private System.Collections.IEnumerable var9_filter_elements;
		private System.Collections.IEnumerable var10_filter_elements;
		/// <summary>
		/// Matches of the optional SoftwareVersion attribute on the source root, cached so the
		/// existence test and the value read share one search.
		/// </summary>
		private System.Collections.IEnumerable var11_filter_attributes;
		private System.Collections.IEnumerable var12_filter_elements;
		private System.Collections.IEnumerable var13_filter_elements;
		private System.Collections.IEnumerable var14_filter_elements;
		private System.Collections.IEnumerable var15_filter_elements;
		private System.Collections.IEnumerable var16_filter_elements;
		private Altova.Types.QName var17_create_qname;
		private Altova.Types.QName var18_create_qname;
		private Altova.Types.QName var19_create_qname;
		private Altova.Types.QName var20_create_qname;
		private Altova.Mapforce.IMFNode var21_filter_elements;
		private System.Collections.IEnumerable var22_filter_elements;
		private System.Collections.IEnumerable var23_filter_elements;
		private System.Collections.IEnumerable var24_filter_elements;
		private System.Collections.IEnumerable var25_filter_elements;
		private System.Collections.IEnumerable var26_filter_elements;
		private Altova.Types.QName var27_create_qname;
		private Altova.Types.QName var28_create_qname;
		private Altova.Types.QName var29_create_qname;
		private Altova.Mapforce.IMFNode var30_filter_elements;
		private System.Collections.IEnumerable var31_filter_elements;
		private System.Collections.IEnumerable var32_filter_elements;
		private System.Collections.IEnumerable var33_filter_elements;
		private Altova.Types.QName var34_create_qname;
		private Altova.Types.QName var35_create_qname;
		private Altova.Types.QName var36_create_qname;
		private Altova.Types.QName var37_create_qname;
		private Altova.Types.QName var38_create_qname;
		private Altova.Types.QName var39_create_qname;
		private Altova.Types.QName var40_create_qname;
		private Altova.Types.QName var41_create_qname;
		private Altova.Types.QName var42_create_qname;
		private Altova.Types.QName var43_create_qname;
		private Altova.Types.QName var44_create_qname;
		private Altova.Types.QName var45_create_qname;
		private Altova.Types.QName var46_create_qname;
		private Altova.Types.QName var47_create_qname;
		private Altova.Types.QName var48_create_qname;
		private Altova.Types.QName var49_create_qname;
		private Altova.Types.QName var50_create_qname;
		private Altova.Types.QName var51_create_qname;
		private Altova.Types.QName var52_create_qname;
		private Altova.Types.QName var53_create_qname;
		private Altova.Types.QName var54_create_qname;
		private Altova.Types.QName var55_create_qname;
		private Altova.Types.QName var56_create_qname;
		private Altova.Types.QName var57_create_qname;
		private Altova.Types.QName var58_create_qname;
		private Altova.Types.QName var59_create_qname;
		private Altova.Types.QName var60_create_qname;
		private Altova.Types.QName var61_create_qname;
		private Altova.Mapforce.IMFNode var62_filter_elements;
		private System.Collections.IEnumerable var63_filter_elements;
		private System.Collections.IEnumerable var64_filter_elements;
		private System.Collections.IEnumerable var65_filter_elements;
		private System.Collections.IEnumerable var66_filter_elements;
		private System.Collections.IEnumerable var67_filter_elements;
		private System.Collections.IEnumerable var68_filter_elements;
		private System.Collections.IEnumerable var69_filter_elements;
		private System.Collections.IEnumerable var70_filter_elements;
		private System.Collections.IEnumerable var71_filter_elements;
		private System.Collections.IEnumerable var72_filter_elements;
		private System.Collections.IEnumerable var73_filter_elements;
		private System.Collections.IEnumerable var74_filter_elements;
		private System.Collections.IEnumerable var75_filter_elements;
		private System.Collections.IEnumerable var76_filter_elements;
		private System.Collections.IEnumerable var77_filter_elements;
		private System.Collections.IEnumerable var78_filter_elements;
		private System.Collections.IEnumerable var79_filter_elements;
		private System.Collections.IEnumerable var80_filter_elements;
		private System.Collections.IEnumerable var81_filter_elements;
		private System.Collections.IEnumerable var82_filter_elements;
		private System.Collections.IEnumerable var83_filter_elements;
		private System.Collections.IEnumerable var84_filter_elements;
		private System.Collections.IEnumerable var85_filter_elements;
		private System.Collections.IEnumerable var86_filter_elements;
		private System.Collections.IEnumerable var87_filter_elements;
		private System.Collections.IEnumerable var88_filter_elements;
		private System.Collections.IEnumerable var89_filter_elements;
		private Altova.Types.QName var90_create_qname;
		private Altova.Types.QName var91_create_qname;
		private Altova.Types.QName var92_create_qname;
		private Altova.Types.QName var93_create_qname;
		private Altova.Mapforce.IMFNode var94_filter_elements;
		private System.Collections.IEnumerable var95_filter_elements;
		private System.Collections.IEnumerable var96_filter_elements;
		private System.Collections.IEnumerable var97_filter_elements;
		private Altova.Types.QName var98_create_qname;
		private Altova.Types.QName var99_create_qname;
		private Altova.Mapforce.IMFNode var100_filter_elements;
		private System.Collections.IEnumerable var101_filter_elements;
		private System.Collections.IEnumerable var102_filter_elements;
		private System.Collections.IEnumerable var103_filter_elements;
		private Altova.Types.QName var104_create_qname;
		private System.Collections.IEnumerable var105_filter_elements;

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Returns one item per call, and attributes are yielded before any child element. Each
		/// child state tests its own source part. When that part is absent, it uses goto to fall
		/// through to the next state within the same call, so one MoveNext may pass over several
		/// empty states before it finds something to yield or reaches the end.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					// The state is advanced before the item is built. The same pattern holds in
					// every state below, so each goto and each return leaves the enumerator
					// pointing at the step that should run next.
					state = 2;
					// The schema location attribute is always the first item, so the root element
					// carries it even when the source has no PELTELINProjectID element.
					current = Core.CreateAttribute(Core.CreateQName("xsi:noNamespaceSchemaLocation", "http://www.w3.org/2001/XMLSchema-instance"), Core.Box("H:/SourceCode/ALTOVA~1/PEDDS/ProjectID321.xsd"));
					pos++;
					return true;
				}
				case 2: {
					// State 6 is stored first. If the root exists but the SoftwareVersion
					// attribute is missing, the goto below lands on the same step that a later
					// call would otherwise have reached.
					state = 6;
					// With no PELTELINProjectID element in the source, the root ends here with
					// only the schema location attribute and no children.
					if (!Core.Exists(closure.var1_filter_elements)) {
						state = 0;
						return false;
					}
					// These six names are created once and used both to search the source and to
					// name the output elements, which is why these output children keep their
					// source names.
					var2_create_qname = Altova.Functions.Core.CreateQName("Identification", "");
					var3_create_qname = Altova.Functions.Core.CreateQName("Disciplines", "");
					var4_create_qname = Altova.Functions.Core.CreateQName("LocationAddress", "");
					var5_create_qname = Altova.Functions.Core.CreateQName("Management", "");
					var6_create_qname = Altova.Functions.Core.CreateQName("Description", "");
					var7_create_qname = Altova.Functions.Core.CreateQName("Location", "");
					// Only the first PELTELINProjectID element is read. Any later ones with the
					// same name are ignored.
					var8_filter_elements = (Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements);
					// Each child part of the first source root is looked up once and cached here.
					// The states that follow test these caches with Exists and read their first
					// element, so all of the lookups must finish before state 2 returns.
					var9_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var2_create_qname, var8_filter_elements));
					var10_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var6_create_qname, var8_filter_elements));
					// SoftwareVersion is read as an attribute, not as a child element. Its first
					// match becomes the Version attribute of the output.
					var11_filter_attributes = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterAttributes(Altova.Functions.Core.CreateQName("SoftwareVersion", ""), var8_filter_elements));
					var12_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var5_create_qname, var8_filter_elements));
					// The Bridges name is built inline because only this search uses it. The
					// output wrapper for this part gets a different name, BridgeIdentification.
					var13_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(Altova.Functions.Core.CreateQName("Bridges", ""), var8_filter_elements));
					var14_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var7_create_qname, var8_filter_elements));
					var15_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var4_create_qname, var8_filter_elements));
					var16_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var3_create_qname, var8_filter_elements));
					// Without SoftwareVersion no Version attribute is written, and the jump
					// carries on to the ProjectType step within this same call.
					if (!Core.Exists(var11_filter_attributes)) goto case 6;
						// The attribute text is the string value of the first SoftwareVersion
						// match, copied unchanged.
						current = Core.CreateAttribute(Core.CreateQName("Version", ""), Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(var11_filter_attributes))));
						pos++;
					return true;
				}
				case 6: {
					state = 7;
						// ProjectType is written with no existence test. It takes the first
						// ApplicationMode attribute of the source root, so the source root is
						// expected to carry that attribute.
						current = Core.CreateAttribute(Core.CreateQName("ProjectType", ""), Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(Altova.Functions.Core.FilterAttributes(Altova.Functions.Core.CreateQName("ApplicationMode", ""), var8_filter_elements)))));
						pos++;
					return true;
				}
				case 7: {
					state = 8;
					// A fixed text that is the same for every input and is always written as the
					// last attribute.
					current = Core.CreateAttribute(Core.CreateQName("Application", ""), Core.Box("ProjectID Translator"));
					pos++;
					return true;
				}
				case 8: {
					state = 11;
					// With no Identification in the source, no Identification element is written
					// and the chain moves on to Location.
					if (!Core.Exists(var9_filter_elements)) goto case 11;
					var17_create_qname = Altova.Functions.Core.CreateQName("Financial", "");
					var18_create_qname = Altova.Functions.Core.CreateQName("Usage", "");
					var19_create_qname = Altova.Functions.Core.CreateQName("Contract", "");
					var20_create_qname = Altova.Functions.Core.CreateQName("FederalAidNumber", "");
					// Only the first Identification is read. Its five sub-parts are handed to
					// seq2_seq_ as pairs of a cached list and the name its output element gets.
					// ProjectKey comes last and without a name, because seq2_seq_ names that
					// element itself.
					var21_filter_elements = (Altova.Mapforce.IMFNode)Core.First(var9_filter_elements);
					var22_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(Altova.Functions.Core.CreateQName("ProjectKey", ""), var21_filter_elements));
					var23_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var18_create_qname, var21_filter_elements));
					var24_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var19_create_qname, var21_filter_elements));
					var25_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var20_create_qname, var21_filter_elements));
					var26_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var17_create_qname, var21_filter_elements));
						current = Core.CreateElement(var2_create_qname, new seq2_seq_(var26_filter_elements, var17_create_qname, var25_filter_elements, var20_create_qname, var24_filter_elements, var19_create_qname, var23_filter_elements, var18_create_qname, var22_filter_elements));
						pos++;
					return true;
				}
				case 11: {
					state = 14;
					// Location is written second, although its lookup above comes after those for
					// Description, Management, Bridges and LocationAddress. The output order is
					// set by this chain of states, not by the order of the lookups.
					if (!Core.Exists(var14_filter_elements)) goto case 14;
					var27_create_qname = Altova.Functions.Core.CreateQName("Segments", "");
					var28_create_qname = Altova.Functions.Core.CreateQName("Designation", "");
					var29_create_qname = Altova.Functions.Core.CreateQName("StateRoads", "");
					// Designation, StateRoads and Segments of the first Location are cached, then
					// passed to seq8_seq_ in the reverse order: Segments, StateRoads, Designation,
					// which is the order they are written.
					var30_filter_elements = (Altova.Mapforce.IMFNode)Core.First(var14_filter_elements);
					var31_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var28_create_qname, var30_filter_elements));
					var32_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var29_create_qname, var30_filter_elements));
					var33_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var27_create_qname, var30_filter_elements));
						current = Core.CreateElement(var7_create_qname, new seq8_seq_(var33_filter_elements, var27_create_qname, var32_filter_elements, var29_create_qname, var31_filter_elements, var28_create_qname));
						pos++;
					return true;
				}
				case 14: {
					state = 17;
					// The Disciplines element is written whenever the source has a Disciplines
					// element, even if none of its 28 possible children are present. In that case
					// it is written empty.
					if (!Core.Exists(var16_filter_elements)) goto case 17;
					// Twenty-eight names, one per discipline. Each one is used both for the source
					// search and for the output element.
					var34_create_qname = Altova.Functions.Core.CreateQName("Construction", "");
					var35_create_qname = Altova.Functions.Core.CreateQName("Utilities", "");
					var36_create_qname = Altova.Functions.Core.CreateQName("Specifications", "");
					var37_create_qname = Altova.Functions.Core.CreateQName("Roadway", "");
					var38_create_qname = Altova.Functions.Core.CreateQName("Planning", "");
					var39_create_qname = Altova.Functions.Core.CreateQName("Lighting", "");
					var40_create_qname = Altova.Functions.Core.CreateQName("Estimates", "");
					var41_create_qname = Altova.Functions.Core.CreateQName("Administration", "");
					var42_create_qname = Altova.Functions.Core.CreateQName("Structures", "");
					var43_create_qname = Altova.Functions.Core.CreateQName("Shop", "");
					var44_create_qname = Altova.Functions.Core.CreateQName("ProjectManagement", "");
					var45_create_qname = Altova.Functions.Core.CreateQName("Maintenance", "");
					var46_create_qname = Altova.Functions.Core.CreateQName("Geotechnical", "");
					var47_create_qname = Altova.Functions.Core.CreateQName("Contracts", "");
					var48_create_qname = Altova.Functions.Core.CreateQName("Survey", "");
					var49_create_qname = Altova.Functions.Core.CreateQName("Signalization", "");
					var50_create_qname = Altova.Functions.Core.CreateQName("QualityAssurance", "");
					var51_create_qname = Altova.Functions.Core.CreateQName("SigningMarking", "");
					var52_create_qname = Altova.Functions.Core.CreateQName("Landscaping", "");
					var53_create_qname = Altova.Functions.Core.CreateQName("Drainage", "");
					var54_create_qname = Altova.Functions.Core.CreateQName("Architectural", "");
					var55_create_qname = Altova.Functions.Core.CreateQName("RightOfWay", "");
					var56_create_qname = Altova.Functions.Core.CreateQName("TrafficOperations", "");
					var57_create_qname = Altova.Functions.Core.CreateQName("Soils", "");
					var58_create_qname = Altova.Functions.Core.CreateQName("Permits", "");
					var59_create_qname = Altova.Functions.Core.CreateQName("MOT", "");
					var60_create_qname = Altova.Functions.Core.CreateQName("Environmental", "");
					var61_create_qname = Altova.Functions.Core.CreateQName("AsBuilt", "");
					// Twenty-seven of the disciplines are searched and cached here. Soils is not;
					// the Disciplines node itself is passed on instead, so seq12_seq_ searches it
					// for Soils when that step runs.
					var62_filter_elements = (Altova.Mapforce.IMFNode)Core.First(var16_filter_elements);
					var63_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var35_create_qname, var62_filter_elements));
					var64_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var42_create_qname, var62_filter_elements));
					var65_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var41_create_qname, var62_filter_elements));
					var66_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var58_create_qname, var62_filter_elements));
					var67_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var34_create_qname, var62_filter_elements));
					var68_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var37_create_qname, var62_filter_elements));
					var69_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var50_create_qname, var62_filter_elements));
					var70_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var56_create_qname, var62_filter_elements));
					var71_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var36_create_qname, var62_filter_elements));
					var72_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var54_create_qname, var62_filter_elements));
					var73_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var48_create_qname, var62_filter_elements));
					var74_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var59_create_qname, var62_filter_elements));
					var75_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var53_create_qname, var62_filter_elements));
					var76_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var49_create_qname, var62_filter_elements));
					var77_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var43_create_qname, var62_filter_elements));
					var78_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var46_create_qname, var62_filter_elements));
					var79_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var47_create_qname, var62_filter_elements));
					var80_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var61_create_qname, var62_filter_elements));
					var81_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var44_create_qname, var62_filter_elements));
					var82_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var52_create_qname, var62_filter_elements));
					var83_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var45_create_qname, var62_filter_elements));
					var84_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var40_create_qname, var62_filter_elements));
					var85_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var60_create_qname, var62_filter_elements));
					var86_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var55_create_qname, var62_filter_elements));
					var87_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var38_create_qname, var62_filter_elements));
					var88_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var51_create_qname, var62_filter_elements));
					var89_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var39_create_qname, var62_filter_elements));
						// The arguments follow the order in which seq12_seq_ writes its elements,
						// each cached list followed by its name, with Soils given as its name
						// followed by the parent node. The arguments and the states of seq12_seq_
						// must stay in step, because a shift would attach one discipline's value
						// to another discipline's name.
						current = Core.CreateElement(var3_create_qname, new seq12_seq_(var65_filter_elements, var41_create_qname, var72_filter_elements, var54_create_qname, var80_filter_elements, var61_create_qname, var67_filter_elements, var34_create_qname, var79_filter_elements, var47_create_qname, var75_filter_elements, var53_create_qname, var85_filter_elements, var60_create_qname, var84_filter_elements, var40_create_qname, var78_filter_elements, var46_create_qname, var82_filter_elements, var52_create_qname, var89_filter_elements, var39_create_qname, var83_filter_elements, var45_create_qname, var88_filter_elements, var51_create_qname, var74_filter_elements, var59_create_qname, var66_filter_elements, var58_create_qname, var87_filter_elements, var38_create_qname, var81_filter_elements, var44_create_qname, var69_filter_elements, var50_create_qname, var86_filter_elements, var55_create_qname, var68_filter_elements, var37_create_qname, var77_filter_elements, var43_create_qname, var76_filter_elements, var49_create_qname, var57_create_qname, var62_filter_elements, var71_filter_elements, var36_create_qname, var64_filter_elements, var42_create_qname, var73_filter_elements, var48_create_qname, var70_filter_elements, var56_create_qname, var63_filter_elements, var35_create_qname));
						pos++;
					return true;
				}
				case 17: {
					state = 20;
					// When Bridges is present, a BridgeIdentification element is written even if
					// the first Bridges holds no Bridge children; it is then empty.
					if (!Core.Exists(var13_filter_elements)) goto case 20;
					var90_create_qname = Altova.Functions.Core.CreateQName("Bridge", "");
						// Unlike the other parts, the whole Bridges match list is handed down
						// together with the Bridge name. seq40_map_filter_elements takes the first
						// Bridges and loops over every Bridge inside it.
						current = Core.CreateElement(Altova.Functions.Core.CreateQName("BridgeIdentification", ""), new seq40_map_filter_elements(var90_create_qname, var13_filter_elements));
					pos++;
					return true;
				}
				case 20: {
					state = 23;
					// Description is written fifth, and only when the source has one.
					if (!Core.Exists(var10_filter_elements)) goto case 23;
					var91_create_qname = Altova.Functions.Core.CreateQName("Comments", "");
					var92_create_qname = Altova.Functions.Core.CreateQName("KeyWords", "");
					var93_create_qname = Altova.Functions.Core.CreateQName("General", "");
					// Comments, General and KeyWords of the first Description are cached and
					// passed on in that order, which is also their output order.
					var94_filter_elements = (Altova.Mapforce.IMFNode)Core.First(var10_filter_elements);
					var95_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var92_create_qname, var94_filter_elements));
					var96_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var93_create_qname, var94_filter_elements));
					var97_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var91_create_qname, var94_filter_elements));
						current = Core.CreateElement(var6_create_qname, new seq42_seq_(var97_filter_elements, var91_create_qname, var96_filter_elements, var93_create_qname, var95_filter_elements, var92_create_qname));
						pos++;
					return true;
				}
				case 23: {
					state = 26;
					// Management is optional and comes sixth in the output.
					if (!Core.Exists(var12_filter_elements)) goto case 26;
					var98_create_qname = Altova.Functions.Core.CreateQName("ProjectBy", "");
					var99_create_qname = Altova.Functions.Core.CreateQName("PELTELINManager", "");
					// The lookups for the first Management element are cached here.
					// ProfessionalsOfRecord gets no output name, because seq43_seq_ writes its
					// items under names it builds itself.
					var100_filter_elements = (Altova.Mapforce.IMFNode)Core.First(var12_filter_elements);
					var101_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var99_create_qname, var100_filter_elements));
					var102_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(Altova.Functions.Core.CreateQName("ProfessionalsOfRecord", ""), var100_filter_elements));
					var103_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var98_create_qname, var100_filter_elements));
						// ProjectBy maps to the Management child named by var98,
						// ProfessionalsOfRecord expands to a list, and PELTELINManager is copied
						// as is.
						current = Core.CreateElement(var5_create_qname, new seq43_seq_(var103_filter_elements, var98_create_qname, var102_filter_elements, var101_filter_elements, var99_create_qname));
						pos++;
					return true;
				}
				case 26: {
					state = 0;
					// This is the last state. It sets 0 before testing, so the next call reports
					// the end whether or not LocationAddress exists.
					if (!Core.Exists(var15_filter_elements)) return false;
					var104_create_qname = Altova.Functions.Core.CreateQName("Address", "");
					// Only the first LocationAddress is searched for Address children. When none
					// are found, seq46_cond_create_element yields nothing and LocationAddress is
					// written empty.
					var105_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var104_create_qname, (Altova.Mapforce.IMFNode)Core.First(var15_filter_elements)));
						current = Core.CreateElement(var4_create_qname, new seq46_cond_create_element(var105_filter_elements, var104_create_qname));
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Content of Identification: Financial, FederalAidNumber, Contract, Usage and PeddsKey, each
/// written only when its source part exists. Each match-list field is followed by the field holding
/// its output name. The exception is var33, the ProjectKey list, whose element is named PeddsKey
/// inside MoveNext.
/// </summary>
private class seq2_seq_ : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	Altova.Types.QName var13_create_qname;
	System.Collections.IEnumerable var14_filter_elements;
	Altova.Types.QName var22_create_qname;
	System.Collections.IEnumerable var23_filter_elements;
	Altova.Types.QName var30_create_qname;
	System.Collections.IEnumerable var31_filter_elements;
	Altova.Types.QName var32_create_qname;
	System.Collections.IEnumerable var33_filter_elements;
	public seq2_seq_(System.Collections.IEnumerable var1_filter_elements, Altova.Types.QName var13_create_qname, System.Collections.IEnumerable var14_filter_elements, Altova.Types.QName var22_create_qname, System.Collections.IEnumerable var23_filter_elements, Altova.Types.QName var30_create_qname, System.Collections.IEnumerable var31_filter_elements, Altova.Types.QName var32_create_qname, System.Collections.IEnumerable var33_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
		this.var13_create_qname = var13_create_qname;
		this.var14_filter_elements = var14_filter_elements;
		this.var22_create_qname = var22_create_qname;
		this.var23_filter_elements = var23_filter_elements;
		this.var30_create_qname = var30_create_qname;
		this.var31_filter_elements = var31_filter_elements;
		this.var32_create_qname = var32_create_qname;
		this.var33_filter_elements = var33_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	/// <summary>
	/// The states are 1, 4, 7, 10 and 13, then 0. The fields below hold names and sub-lists for the
	/// nested elements, built only for the parts that exist.
	/// </summary>
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq2_seq_ closure;
		
		public Enumerator(seq2_seq_ closure) {
			this.closure = closure;
		}
		private Altova.Types.QName var2_create_qname;
		private Altova.Types.QName var3_create_qname;
		private Altova.Types.QName var4_create_qname;
		private Altova.Types.QName var5_create_qname;
		private Altova.Types.QName var6_create_qname;
		private Altova.Mapforce.IMFNode var7_filter_elements;
		private System.Collections.IEnumerable var8_filter_elements;
		private System.Collections.IEnumerable var9_filter_elements;
		private System.Collections.IEnumerable var10_filter_elements;
		private System.Collections.IEnumerable var11_filter_elements;
		private System.Collections.IEnumerable var12_filter_elements;
		private Altova.Types.QName var15_create_qname;
		private Altova.Types.QName var16_create_qname;
		private Altova.Types.QName var17_create_qname;
		private Altova.Mapforce.IMFNode var18_filter_elements;
		private System.Collections.IEnumerable var19_filter_elements;
		private System.Collections.IEnumerable var20_filter_elements;
		private System.Collections.IEnumerable var21_filter_elements;
		private Altova.Types.QName var24_create_qname;
		private Altova.Types.QName var25_create_qname;
		private Altova.Mapforce.IMFNode var26_filter_elements;
		private System.Collections.IEnumerable var27_filter_elements;
		private System.Collections.IEnumerable var28_filter_elements;
		private System.Collections.IEnumerable var29_filter_elements;

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Each state tests one source part and either yields its element or jumps ahead. State 13
		/// ends the sequence whether or not ProjectKey is present, so a source Identification with
		/// only Usage yields a single Usage element.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 4;
					// Financial's name set and its five child lookups are built only when
					// Financial exists.
					if (!Core.Exists(closure.var1_filter_elements)) goto case 4;
					var2_create_qname = Altova.Functions.Core.CreateQName("Sequence", "");
					var3_create_qname = Altova.Functions.Core.CreateQName("Item", "");
					var4_create_qname = Altova.Functions.Core.CreateQName("Segment", "");
					var5_create_qname = Altova.Functions.Core.CreateQName("PhaseGroup", "");
					var6_create_qname = Altova.Functions.Core.CreateQName("PhaseType", "");
					// Five children of the first Financial are cached and passed to seq3_seq_ as
					// Sequence, PhaseType, PhaseGroup, Segment and Item, which is the order they
					// are written.
					var7_filter_elements = (Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements);
					var8_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var3_create_qname, var7_filter_elements));
					var9_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var4_create_qname, var7_filter_elements));
					var10_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var5_create_qname, var7_filter_elements));
					var11_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var6_create_qname, var7_filter_elements));
					var12_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var2_create_qname, var7_filter_elements));
						current = Core.CreateElement(closure.var13_create_qname, new seq3_seq_(var12_filter_elements, var2_create_qname, var11_filter_elements, var6_create_qname, var10_filter_elements, var5_create_qname, var9_filter_elements, var4_create_qname, var8_filter_elements, var3_create_qname));
						pos++;
					return true;
				}
				case 4: {
					state = 7;
					if (!Core.Exists(closure.var14_filter_elements)) goto case 7;
					var15_create_qname = Altova.Functions.Core.CreateQName("FANType", "");
					var16_create_qname = Altova.Functions.Core.CreateQName("FANRoute", "");
					var17_create_qname = Altova.Functions.Core.CreateQName("FANImprovement", "");
					// FANType, FANImprovement and FANRoute of the first FederalAidNumber are
					// passed in that output order. FANType is the value that seq4_seq_ cuts down.
					var18_filter_elements = (Altova.Mapforce.IMFNode)Core.First(closure.var14_filter_elements);
					var19_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var16_create_qname, var18_filter_elements));
					var20_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var17_create_qname, var18_filter_elements));
					var21_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var15_create_qname, var18_filter_elements));
						current = Core.CreateElement(closure.var22_create_qname, new seq4_seq_(var21_filter_elements, var15_create_qname, var20_filter_elements, var17_create_qname, var19_filter_elements, var16_create_qname));
						pos++;
					return true;
				}
				case 7: {
					state = 10;
					if (!Core.Exists(closure.var23_filter_elements)) goto case 10;
					var24_create_qname = Altova.Functions.Core.CreateQName("Date", "");
					var25_create_qname = Altova.Functions.Core.CreateQName("Number", "");
					// Contract's children are handed over in a different arrangement: the Date
					// name comes before its list, and InHouse goes last with no name, because
					// seq5_seq_ writes it as Consultant.
					var26_filter_elements = (Altova.Mapforce.IMFNode)Core.First(closure.var23_filter_elements);
					var27_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(Altova.Functions.Core.CreateQName("InHouse", ""), var26_filter_elements));
					var28_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var25_create_qname, var26_filter_elements));
					var29_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var24_create_qname, var26_filter_elements));
						current = Core.CreateElement(closure.var30_create_qname, new seq5_seq_(var24_create_qname, var29_filter_elements, var28_filter_elements, var25_create_qname, var27_filter_elements));
						pos++;
					return true;
				}
				case 10: {
					state = 13;
					if (!Core.Exists(closure.var31_filter_elements)) goto case 13;
						// Usage is copied as the text of its first match, under the name Usage.
						current = Core.CreateElement(closure.var32_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var31_filter_elements))));
						pos++;
					return true;
				}
				case 13: {
					state = 0;
					if (!Core.Exists(closure.var33_filter_elements)) return false;
						// The first ProjectKey match becomes an element named PeddsKey with the
						// same text.
						current = Core.CreateElement(Altova.Functions.Core.CreateQName("PeddsKey", ""), Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var33_filter_elements))));
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Content of Financial: up to five plain text copies, each named after its source element. The
/// fields come in pairs of a cached match list and the name to write it under, in output order.
/// </summary>
private class seq3_seq_ : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	Altova.Types.QName var2_create_qname;
	System.Collections.IEnumerable var3_filter_elements;
	Altova.Types.QName var4_create_qname;
	System.Collections.IEnumerable var5_filter_elements;
	Altova.Types.QName var6_create_qname;
	System.Collections.IEnumerable var7_filter_elements;
	Altova.Types.QName var8_create_qname;
	System.Collections.IEnumerable var9_filter_elements;
	Altova.Types.QName var10_create_qname;
	public seq3_seq_(System.Collections.IEnumerable var1_filter_elements, Altova.Types.QName var2_create_qname, System.Collections.IEnumerable var3_filter_elements, Altova.Types.QName var4_create_qname, System.Collections.IEnumerable var5_filter_elements, Altova.Types.QName var6_create_qname, System.Collections.IEnumerable var7_filter_elements, Altova.Types.QName var8_create_qname, System.Collections.IEnumerable var9_filter_elements, Altova.Types.QName var10_create_qname)
	{
		this.var1_filter_elements = var1_filter_elements;
		this.var2_create_qname = var2_create_qname;
		this.var3_filter_elements = var3_filter_elements;
		this.var4_create_qname = var4_create_qname;
		this.var5_filter_elements = var5_filter_elements;
		this.var6_create_qname = var6_create_qname;
		this.var7_filter_elements = var7_filter_elements;
		this.var8_create_qname = var8_create_qname;
		this.var9_filter_elements = var9_filter_elements;
		this.var10_create_qname = var10_create_qname;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	/// <summary>
	/// A straight chain of states 1, 4, 7, 10 and 13. No field is needed beyond the closure,
	/// because every value is read straight from the cached lists.
	/// </summary>
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq3_seq_ closure;
		
		public Enumerator(seq3_seq_ closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Each state copies the text of the first match of one list, or skips that list when it is
		/// empty. For example, a Financial holding only Segment and Item yields two elements,
		/// Segment then Item.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 4;
					if (!Core.Exists(closure.var1_filter_elements)) goto case 4;
						current = Core.CreateElement(closure.var2_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements))));
						pos++;
					return true;
				}
				case 4: {
					state = 7;
					if (!Core.Exists(closure.var3_filter_elements)) goto case 7;
						current = Core.CreateElement(closure.var4_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var3_filter_elements))));
						pos++;
					return true;
				}
				case 7: {
					state = 10;
					if (!Core.Exists(closure.var5_filter_elements)) goto case 10;
						current = Core.CreateElement(closure.var6_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var5_filter_elements))));
						pos++;
					return true;
				}
				case 10: {
					state = 13;
					if (!Core.Exists(closure.var7_filter_elements)) goto case 13;
						current = Core.CreateElement(closure.var8_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var7_filter_elements))));
						pos++;
					return true;
				}
				// The final state resets to 0 before testing, so an empty Item list ends the
				// sequence without yielding anything.
				case 13: {
					state = 0;
					if (!Core.Exists(closure.var9_filter_elements)) return false;
						current = Core.CreateElement(closure.var10_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var9_filter_elements))));
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Content of FederalAidNumber: FANType cut down to a substring, then FANImprovement and FANRoute
/// copied as text. Each of the three is skipped when absent.
/// </summary>
private class seq4_seq_ : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	Altova.Types.QName var3_create_qname;
	System.Collections.IEnumerable var4_filter_elements;
	Altova.Types.QName var5_create_qname;
	System.Collections.IEnumerable var6_filter_elements;
	Altova.Types.QName var7_create_qname;
	public seq4_seq_(System.Collections.IEnumerable var1_filter_elements, Altova.Types.QName var3_create_qname, System.Collections.IEnumerable var4_filter_elements, Altova.Types.QName var5_create_qname, System.Collections.IEnumerable var6_filter_elements, Altova.Types.QName var7_create_qname)
	{
		this.var1_filter_elements = var1_filter_elements;
		this.var3_create_qname = var3_create_qname;
		this.var4_filter_elements = var4_filter_elements;
		this.var5_create_qname = var5_create_qname;
		this.var6_filter_elements = var6_filter_elements;
		this.var7_create_qname = var7_create_qname;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq4_seq_ closure;
		
		public Enumerator(seq4_seq_ closure) {
			this.closure = closure;
		}
		/// <summary>
		/// The double 1.0, used as both the start and the length of the substring, so at most one
		/// character of FANType is kept.
		/// </summary>
		private double var2_;

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 4;
					if (!Core.Exists(closure.var1_filter_elements)) goto case 4;
					// DecimalToDouble turns the decimal literal into the double that the substring
					// call takes. The value is computed only when FANType exists.
					var2_ = Altova.CoreTypes.DecimalToDouble(1);
						// Only the first FANType is used. An empty FANType text gives an empty
						// element, since a substring of empty text is empty.
						current = Core.CreateElement(closure.var3_create_qname, Core.Box(Core.Substring(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)), var2_, var2_)));
						pos++;
					return true;
				}
				// FANImprovement is copied unchanged from its first match.
				case 4: {
					state = 7;
					if (!Core.Exists(closure.var4_filter_elements)) goto case 7;
						current = Core.CreateElement(closure.var5_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var4_filter_elements))));
						pos++;
					return true;
				}
				case 7: {
					state = 0;
					if (!Core.Exists(closure.var6_filter_elements)) return false;
						current = Core.CreateElement(closure.var7_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var6_filter_elements))));
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Content of Contract: a Date element that is always written, then Number, then Consultant derived
/// from InHouse. The fields keep the caller's order: the Date name, the Date list, Number's list
/// and name, and the InHouse list.
/// </summary>
private class seq5_seq_ : IEnumerable {
	Altova.Types.QName var1_create_qname;
	System.Collections.IEnumerable var2_filter_elements;
	System.Collections.IEnumerable var3_filter_elements;
	Altova.Types.QName var4_create_qname;
	System.Collections.IEnumerable var5_filter_elements;
	public seq5_seq_(Altova.Types.QName var1_create_qname, System.Collections.IEnumerable var2_filter_elements, System.Collections.IEnumerable var3_filter_elements, Altova.Types.QName var4_create_qname, System.Collections.IEnumerable var5_filter_elements)
	{
		this.var1_create_qname = var1_create_qname;
		this.var2_filter_elements = var2_filter_elements;
		this.var3_filter_elements = var3_filter_elements;
		this.var4_create_qname = var4_create_qname;
		this.var5_filter_elements = var5_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq5_seq_ closure;
		
		public Enumerator(seq5_seq_ closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 2;
						// Date has no existence test. When the source Contract lacks a Date,
						// seq6_cond_seq_ yields nothing and the output Date element is empty.
						current = Core.CreateElement(closure.var1_create_qname, new seq6_cond_seq_(closure.var2_filter_elements));
						pos++;
					return true;
				}
				// Number is copied as text from its first match, or skipped.
				case 2: {
					state = 5;
					if (!Core.Exists(closure.var3_filter_elements)) goto case 5;
						current = Core.CreateElement(closure.var4_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var3_filter_elements))));
						pos++;
					return true;
				}
				case 5: {
					state = 0;
					if (!Core.Exists(closure.var5_filter_elements)) return false;
						// seq7_if_cast yields NO for a true InHouse and YES for a false one, so
						// InHouse true gives Consultant NO. Its single string is taken with First
						// and cast back to string.
						current = Core.CreateElement(Altova.Functions.Core.CreateQName("Consultant", ""), Core.Box((string)Core.First(new seq7_if_cast(closure.var5_filter_elements))));
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Splits a date into Year, Month and Day elements, or yields nothing when the source list is
/// empty. The parsed date is kept in a field between calls, so the text is parsed once for all
/// three parts.
/// </summary>
private class seq6_cond_seq_ : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq6_cond_seq_(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq6_cond_seq_ closure;
		
		public Enumerator(seq6_cond_seq_ closure) {
			this.closure = closure;
		}
		/// <summary>
		/// Set in state 1 and read in states 3 and 4. Those states are reached only after state 1
		/// has stored it.
		/// </summary>
		private Altova.Types.DateTime var2_cast;

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// The states run 1, 3 and 4, then 0. The early return in state 1 is the only way to yield
		/// nothing.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 3;
					if (!Core.Exists(closure.var1_filter_elements)) {
						state = 0;
						return false;
					}
					// Only the first Date match is parsed; any later Date elements are ignored.
					var2_cast = Altova.CoreTypes.ParseDate(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)));
						// Each part goes from int to long to decimal to string, so numbers are
						// written without leading zeros. Month 3 is written as 3, not 03.
						current = Core.CreateElement(Altova.Functions.Core.CreateQName("Year", ""), Core.Box(Altova.CoreTypes.DecimalToString(Altova.CoreTypes.LongToDecimal(Altova.CoreTypes.IntToLong(Altova.Functions.Lang.YearFromDatetime(var2_cast))))));
						pos++;
					return true;
				}
				case 3: {
					state = 4;
						current = Core.CreateElement(Altova.Functions.Core.CreateQName("Month", ""), Core.Box(Altova.CoreTypes.DecimalToString(Altova.CoreTypes.LongToDecimal(Altova.CoreTypes.IntToLong(Altova.Functions.Lang.MonthFromDatetime(var2_cast))))));
						pos++;
					return true;
				}
				// Day is the last of the three parts, so the state goes to 0 here.
				case 4: {
					state = 0;
						current = Core.CreateElement(Altova.Functions.Core.CreateQName("Day", ""), Core.Box(Altova.CoreTypes.DecimalToString(Altova.CoreTypes.LongToDecimal(Altova.CoreTypes.IntToLong(Altova.Functions.Lang.DayFromDatetime(var2_cast))))));
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Turns InHouse into text: a value that parses as boolean true gives NO, and false gives YES. This
/// mapping is reversed from the one in the seq13_if_cast to seq39_if_cast classes, which give YES
/// for true.
/// </summary>
private class seq7_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq7_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq7_if_cast closure;
		
		public Enumerator(seq7_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Exactly one string is yielded per enumeration, since both branches set state 0.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					// ParseBoolean reads the text of the first InHouse. For true the NO branch
					// below runs; for false the goto reaches case 2 and YES is yielded.
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "NO";
						pos++;
					return true;
				}
				// Reached only through that goto; a fresh enumerator never starts here.
				case 2: {
					state = 0;
						current = "YES";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Content of Location: Segments as a list of Segment elements, StateRoads as a list of SRNumber
/// elements, then Designation copied as text. Each is written only when its source part exists.
/// </summary>
private class seq8_seq_ : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	Altova.Types.QName var3_create_qname;
	System.Collections.IEnumerable var4_filter_elements;
	Altova.Types.QName var5_create_qname;
	System.Collections.IEnumerable var6_filter_elements;
	Altova.Types.QName var7_create_qname;
	public seq8_seq_(System.Collections.IEnumerable var1_filter_elements, Altova.Types.QName var3_create_qname, System.Collections.IEnumerable var4_filter_elements, Altova.Types.QName var5_create_qname, System.Collections.IEnumerable var6_filter_elements, Altova.Types.QName var7_create_qname)
	{
		this.var1_filter_elements = var1_filter_elements;
		this.var3_create_qname = var3_create_qname;
		this.var4_filter_elements = var4_filter_elements;
		this.var5_create_qname = var5_create_qname;
		this.var6_filter_elements = var6_filter_elements;
		this.var7_create_qname = var7_create_qname;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq8_seq_ closure;
		
		public Enumerator(seq8_seq_ closure) {
			this.closure = closure;
		}
		private Altova.Types.QName var2_create_qname;

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// The states are 1, 4 and 7, then 0. Only state 1 builds a name of its own, and it keeps
		/// that name in a field.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 4;
					if (!Core.Exists(closure.var1_filter_elements)) goto case 4;
					// The Segment name is built only when Segments exists. It is used both to find
					// the source Segment children and to name each output Segment.
					var2_create_qname = Altova.Functions.Core.CreateQName("Segment", "");
						current = Core.CreateElement(closure.var3_create_qname, new seq9_map_filter_elements(var2_create_qname, closure.var1_filter_elements));
						pos++;
					return true;
				}
				case 4: {
					state = 7;
					if (!Core.Exists(closure.var4_filter_elements)) goto case 7;
						// StateRoads passes no name here, because seq11_map_filter_elements builds
						// the StateRoad, Number and SRNumber names itself.
						current = Core.CreateElement(closure.var5_create_qname, new seq11_map_filter_elements(closure.var4_filter_elements));
						pos++;
					return true;
				}
				case 7: {
					state = 0;
					// Designation is copied unchanged from its first match and ends the Location
					// content.
					if (!Core.Exists(closure.var6_filter_elements)) return false;
						current = Core.CreateElement(closure.var7_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var6_filter_elements))));
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Maps each Segment below the first Segments element to an output Segment, one per MoveNext call.
/// It keeps a live enumerator over the source Segments between calls, which is why it releases that
/// enumerator at the end and in Dispose.
/// </summary>
private class seq9_map_filter_elements : IEnumerable {
	Altova.Types.QName var1_create_qname;
	System.Collections.IEnumerable var2_filter_elements;
	public seq9_map_filter_elements(Altova.Types.QName var1_create_qname, System.Collections.IEnumerable var2_filter_elements)
	{
		this.var1_create_qname = var1_create_qname;
		this.var2_filter_elements = var2_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq9_map_filter_elements closure;
		
		public Enumerator(seq9_map_filter_elements closure) {
			this.closure = closure;
		}
		/// <summary>
		/// Open enumerator over the source Segment children. It is null before the first call and
		/// again after the end.
		/// </summary>
		private System.Collections.IEnumerator var3_filter_elements;
		private Altova.Types.QName var4_create_qname;
		private Altova.Types.QName var5_create_qname;
		private System.Collections.IEnumerable var6_filter_elements;
		private System.Collections.IEnumerable var7_filter_elements;
		private System.Collections.IEnumerable var8_filter_elements;
		private System.Collections.IEnumerable var9_filter_elements;

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// State 1 opens the loop and state 2 resumes it. Both paths go through the label, so each
		/// call advances the source enumerator exactly once. When the enumerator runs out, the
		/// state goes to 0 and the enumerator is released before false is returned.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: break; 
				case 2: goto LABEL_2;
				case 3: goto LABEL_3;
			}
			state = 2;
			// Only the first Segments element is searched, so Segment children of any later
			// Segments are not mapped.
			var3_filter_elements = Altova.Functions.Core.FilterElements(closure.var1_create_qname, (Altova.Mapforce.IMFNode)Core.First(closure.var2_filter_elements)).GetEnumerator();
			LABEL_2:
			
			state = 2;
			// State 2 is kept, so the next call resumes at this test.
			if (!var3_filter_elements.MoveNext()) goto LABEL_3;
			// The names and the four child lookups are redone for each Segment, reading from the
			// current source node. Three source Segment elements give three output Segment
			// elements, each with its own cached children.
			var4_create_qname = Altova.Functions.Core.CreateQName("EndMilePost", "");
			var5_create_qname = Altova.Functions.Core.CreateQName("BegMilePost", "");
			var6_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(Altova.Functions.Core.CreateQName("CountyCode", ""), (Altova.Mapforce.IMFNode)var3_filter_elements.Current));
			var7_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(Altova.Functions.Core.CreateQName("Section", ""), (Altova.Mapforce.IMFNode)var3_filter_elements.Current));
			var8_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var5_create_qname, (Altova.Mapforce.IMFNode)var3_filter_elements.Current));
			var9_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var4_create_qname, (Altova.Mapforce.IMFNode)var3_filter_elements.Current));
				// The current Segment node is passed on as well, because seq10_seq_ searches it
				// for SubSection only after it has found a Section.
				current = Core.CreateElement(closure.var1_create_qname, new seq10_seq_(var9_filter_elements, var4_create_qname, var8_filter_elements, var5_create_qname, var7_filter_elements, (Altova.Mapforce.IMFNode)var3_filter_elements.Current, var6_filter_elements));
				pos++;
			return true;
			LABEL_3:
			
			state = 0;
			// The field is cleared after disposal, so the later Dispose call passes null rather
			// than the finished enumerator.
			Altova.Mapforce.MFEnumerator.Dispose(var3_filter_elements); var3_filter_elements = null;
				return false;
		}
		
		/// <summary>
		/// Releases the source enumerator if the loop was left before it reached its end.
		/// </summary>
		public void	Dispose() {
			Altova.Mapforce.MFEnumerator.Dispose(var3_filter_elements); var3_filter_elements = null;
			
		}
	}
}

/// <summary>
/// Content of one Segment: EndMilePost and BegMilePost as decimals, SectionSubSection joined from
/// two source texts, and County as an integer. var6_current is the source Segment node itself.
/// </summary>
private class seq10_seq_ : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	Altova.Types.QName var2_create_qname;
	System.Collections.IEnumerable var3_filter_elements;
	Altova.Types.QName var4_create_qname;
	System.Collections.IEnumerable var5_filter_elements;
	Altova.Mapforce.IMFNode var6_current;
	System.Collections.IEnumerable var8_filter_elements;
	public seq10_seq_(System.Collections.IEnumerable var1_filter_elements, Altova.Types.QName var2_create_qname, System.Collections.IEnumerable var3_filter_elements, Altova.Types.QName var4_create_qname, System.Collections.IEnumerable var5_filter_elements, Altova.Mapforce.IMFNode var6_current, System.Collections.IEnumerable var8_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
		this.var2_create_qname = var2_create_qname;
		this.var3_filter_elements = var3_filter_elements;
		this.var4_create_qname = var4_create_qname;
		this.var5_filter_elements = var5_filter_elements;
		this.var6_current = var6_current;
		this.var8_filter_elements = var8_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq10_seq_ closure;
		
		public Enumerator(seq10_seq_ closure) {
			this.closure = closure;
		}
		/// <summary>
		/// SubSection matches, looked up only once Section is known to exist.
		/// </summary>
		private System.Collections.IEnumerable var7_filter_elements;

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// The states are 1, 4, 7 and 12, then 0. EndMilePost is written before BegMilePost, the
		/// reverse of the order in which they were looked up.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 4;
					if (!Core.Exists(closure.var1_filter_elements)) goto case 4;
						// The text is parsed as a decimal and written back as a decimal string, so
						// this value must be numeric text.
						current = Core.CreateElement(closure.var2_create_qname, Core.Box(Altova.CoreTypes.DecimalToString(Altova.CoreTypes.ParseDecimal(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements))))));
						pos++;
					return true;
				}
				case 4: {
					state = 7;
					if (!Core.Exists(closure.var3_filter_elements)) goto case 7;
						// BegMilePost goes through the same decimal round trip as EndMilePost.
						current = Core.CreateElement(closure.var4_create_qname, Core.Box(Altova.CoreTypes.DecimalToString(Altova.CoreTypes.ParseDecimal(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var3_filter_elements))))));
						pos++;
					return true;
				}
				case 7: {
					state = 12;
					// SectionSubSection needs both parts. Without Section, SubSection is never
					// searched, and without SubSection nothing is written even when Section
					// exists.
					if (!Core.Exists(closure.var5_filter_elements)) goto case 12;
					var7_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(Altova.Functions.Core.CreateQName("SubSection", ""), closure.var6_current));
					if (!Core.Exists(var7_filter_elements)) goto case 12;
						// The two texts are joined with nothing between them, so Section 12 and
						// SubSection A give 12A.
						current = Core.CreateElement(Altova.Functions.Core.CreateQName("SectionSubSection", ""), Core.Box(Core.Concat(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var5_filter_elements)), Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(var7_filter_elements)))));
						pos++;
					return true;
				}
				case 12: {
					state = 0;
					if (!Core.Exists(closure.var8_filter_elements)) return false;
						// CountyCode is parsed as a decimal, turned into an integer and passed
						// through long and int before it is written, so leading zeros drop and 007
						// becomes 7.
						current = Core.CreateElement(Altova.Functions.Core.CreateQName("County", ""), Core.Box(Altova.CoreTypes.DecimalToString(Altova.CoreTypes.LongToDecimal(Altova.CoreTypes.IntToLong(Altova.CoreTypes.LongToInt(Altova.CoreTypes.DecimalToLong(Altova.CoreTypes.DecimalToInteger(Altova.CoreTypes.ParseDecimal(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var8_filter_elements)))))))))));
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Flattens a two-level list. For every StateRoad below the first StateRoads, and every Number
/// below that StateRoad, it yields one SRNumber element holding that Number's text. Two StateRoad
/// elements with two and one Number children give three SRNumber elements, in the order they are
/// found.
/// </summary>
private class seq11_map_filter_elements : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq11_map_filter_elements(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq11_map_filter_elements closure;
		
		public Enumerator(seq11_map_filter_elements closure) {
			this.closure = closure;
		}
		/// <summary>
		/// Outer enumerator over StateRoad elements. It stays open across calls until the last
		/// StateRoad is done.
		/// </summary>
		private System.Collections.IEnumerator var2_filter_elements;
		/// <summary>
		/// Inner enumerator over the Number children of the current StateRoad. It is replaced for
		/// each StateRoad.
		/// </summary>
		private System.Collections.IEnumerator var3_filter_elements;

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// State 2 resumes the outer loop and state 4 resumes the inner one. When an inner loop
		/// ends, it is released and control goes back to the outer loop within the same call. A
		/// StateRoad with no Number is therefore passed over without returning, and each call
		/// yields at most one SRNumber.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: break; 
				case 2: goto LABEL_2;
				case 3: goto LABEL_3;
				case 4: goto LABEL_4;
				case 5: goto LABEL_5;
			}
			state = 2;
			// Only the first StateRoads element is searched.
			var2_filter_elements = Altova.Functions.Core.FilterElements(Altova.Functions.Core.CreateQName("StateRoad", ""), (Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)).GetEnumerator();
			LABEL_2:
			
			state = 4;
			// From here the state is 4, because the next value will come from the inner loop.
			if (!var2_filter_elements.MoveNext()) goto LABEL_3;
			var3_filter_elements = Altova.Functions.Core.FilterElements(Altova.Functions.Core.CreateQName("Number", ""), (Altova.Mapforce.IMFNode)var2_filter_elements.Current).GetEnumerator();
			// Enters the inner loop directly for the StateRoad that was just reached.
			goto LABEL_4;
			LABEL_3:
			
			state = 0;
			// The outer enumerator is released and cleared before the final false.
			Altova.Mapforce.MFEnumerator.Dispose(var2_filter_elements); var2_filter_elements = null;
				return false;
			LABEL_4:
			
			state = 4;
			// The state stays 4 while Number children remain, so the next call resumes here.
			if (!var3_filter_elements.MoveNext()) goto LABEL_5;
				current = Core.CreateElement(Altova.Functions.Core.CreateQName("SRNumber", ""), Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)var3_filter_elements.Current)));
				pos++;
			return true;
			LABEL_5:
			
			state = 2;
			// The inner enumerator is released before the outer loop moves on, so at most one
			// inner enumerator is open at a time.
			Altova.Mapforce.MFEnumerator.Dispose(var3_filter_elements); var3_filter_elements = null;
			goto LABEL_2;
		}
		
		/// <summary>
		/// Releases inner before outer, so both are freed if enumeration stops part way through.
		/// </summary>
		public void	Dispose() {
			Altova.Mapforce.MFEnumerator.Dispose(var3_filter_elements); var3_filter_elements = null;
			Altova.Mapforce.MFEnumerator.Dispose(var2_filter_elements); var2_filter_elements = null;
			
		}
	}
}

/// <summary>
/// Content of Disciplines: one YES or NO element for each discipline present in the source, up to
/// 28, in a fixed order. The constructor takes pairs of cached match list and name, except for
/// Soils, which gets its name and the Disciplines node, since Soils is searched only when its state
/// runs.
/// </summary>
private class seq12_seq_ : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	Altova.Types.QName var2_create_qname;
	System.Collections.IEnumerable var3_filter_elements;
	Altova.Types.QName var4_create_qname;
	System.Collections.IEnumerable var5_filter_elements;
	Altova.Types.QName var6_create_qname;
	System.Collections.IEnumerable var7_filter_elements;
	Altova.Types.QName var8_create_qname;
	System.Collections.IEnumerable var9_filter_elements;
	Altova.Types.QName var10_create_qname;
	System.Collections.IEnumerable var11_filter_elements;
	Altova.Types.QName var12_create_qname;
	System.Collections.IEnumerable var13_filter_elements;
	Altova.Types.QName var14_create_qname;
	System.Collections.IEnumerable var15_filter_elements;
	Altova.Types.QName var16_create_qname;
	System.Collections.IEnumerable var17_filter_elements;
	Altova.Types.QName var18_create_qname;
	System.Collections.IEnumerable var19_filter_elements;
	Altova.Types.QName var20_create_qname;
	System.Collections.IEnumerable var21_filter_elements;
	Altova.Types.QName var22_create_qname;
	System.Collections.IEnumerable var23_filter_elements;
	Altova.Types.QName var24_create_qname;
	System.Collections.IEnumerable var25_filter_elements;
	Altova.Types.QName var26_create_qname;
	System.Collections.IEnumerable var27_filter_elements;
	Altova.Types.QName var28_create_qname;
	System.Collections.IEnumerable var29_filter_elements;
	Altova.Types.QName var30_create_qname;
	System.Collections.IEnumerable var31_filter_elements;
	Altova.Types.QName var32_create_qname;
	System.Collections.IEnumerable var33_filter_elements;
	Altova.Types.QName var34_create_qname;
	System.Collections.IEnumerable var35_filter_elements;
	Altova.Types.QName var36_create_qname;
	System.Collections.IEnumerable var37_filter_elements;
	Altova.Types.QName var38_create_qname;
	System.Collections.IEnumerable var39_filter_elements;
	Altova.Types.QName var40_create_qname;
	System.Collections.IEnumerable var41_filter_elements;
	Altova.Types.QName var42_create_qname;
	System.Collections.IEnumerable var43_filter_elements;
	Altova.Types.QName var44_create_qname;
	/// <summary>
	/// Soils name. It sits between the Signalization pair and the Specifications pair, and that
	/// position sets where Soils appears in the output.
	/// </summary>
	Altova.Types.QName var45_create_qname;
	/// <summary>
	/// The source Disciplines node, kept only for the Soils lookup.
	/// </summary>
	Altova.Mapforce.IMFNode var46_filter_elements;
	System.Collections.IEnumerable var47_filter_elements;
	Altova.Types.QName var48_create_qname;
	System.Collections.IEnumerable var49_filter_elements;
	Altova.Types.QName var50_create_qname;
	System.Collections.IEnumerable var51_filter_elements;
	Altova.Types.QName var52_create_qname;
	System.Collections.IEnumerable var53_filter_elements;
	Altova.Types.QName var54_create_qname;
	System.Collections.IEnumerable var55_filter_elements;
	Altova.Types.QName var56_create_qname;
	public seq12_seq_(System.Collections.IEnumerable var1_filter_elements, Altova.Types.QName var2_create_qname, System.Collections.IEnumerable var3_filter_elements, Altova.Types.QName var4_create_qname, System.Collections.IEnumerable var5_filter_elements, Altova.Types.QName var6_create_qname, System.Collections.IEnumerable var7_filter_elements, Altova.Types.QName var8_create_qname, System.Collections.IEnumerable var9_filter_elements, Altova.Types.QName var10_create_qname, System.Collections.IEnumerable var11_filter_elements, Altova.Types.QName var12_create_qname, System.Collections.IEnumerable var13_filter_elements, Altova.Types.QName var14_create_qname, System.Collections.IEnumerable var15_filter_elements, Altova.Types.QName var16_create_qname, System.Collections.IEnumerable var17_filter_elements, Altova.Types.QName var18_create_qname, System.Collections.IEnumerable var19_filter_elements, Altova.Types.QName var20_create_qname, System.Collections.IEnumerable var21_filter_elements, Altova.Types.QName var22_create_qname, System.Collections.IEnumerable var23_filter_elements, Altova.Types.QName var24_create_qname, System.Collections.IEnumerable var25_filter_elements, Altova.Types.QName var26_create_qname, System.Collections.IEnumerable var27_filter_elements, Altova.Types.QName var28_create_qname, System.Collections.IEnumerable var29_filter_elements, Altova.Types.QName var30_create_qname, System.Collections.IEnumerable var31_filter_elements, Altova.Types.QName var32_create_qname, System.Collections.IEnumerable var33_filter_elements, Altova.Types.QName var34_create_qname, System.Collections.IEnumerable var35_filter_elements, Altova.Types.QName var36_create_qname, System.Collections.IEnumerable var37_filter_elements, Altova.Types.QName var38_create_qname, System.Collections.IEnumerable var39_filter_elements, Altova.Types.QName var40_create_qname, System.Collections.IEnumerable var41_filter_elements, Altova.Types.QName var42_create_qname, System.Collections.IEnumerable var43_filter_elements, Altova.Types.QName var44_create_qname, Altova.Types.QName var45_create_qname, Altova.Mapforce.IMFNode var46_filter_elements, System.Collections.IEnumerable var47_filter_elements, Altova.Types.QName var48_create_qname, System.Collections.IEnumerable var49_filter_elements, Altova.Types.QName var50_create_qname, System.Collections.IEnumerable var51_filter_elements, Altova.Types.QName var52_create_qname, System.Collections.IEnumerable var53_filter_elements, Altova.Types.QName var54_create_qname, System.Collections.IEnumerable var55_filter_elements, Altova.Types.QName var56_create_qname)
	{
		this.var1_filter_elements = var1_filter_elements;
		this.var2_create_qname = var2_create_qname;
		this.var3_filter_elements = var3_filter_elements;
		this.var4_create_qname = var4_create_qname;
		this.var5_filter_elements = var5_filter_elements;
		this.var6_create_qname = var6_create_qname;
		this.var7_filter_elements = var7_filter_elements;
		this.var8_create_qname = var8_create_qname;
		this.var9_filter_elements = var9_filter_elements;
		this.var10_create_qname = var10_create_qname;
		this.var11_filter_elements = var11_filter_elements;
		this.var12_create_qname = var12_create_qname;
		this.var13_filter_elements = var13_filter_elements;
		this.var14_create_qname = var14_create_qname;
		this.var15_filter_elements = var15_filter_elements;
		this.var16_create_qname = var16_create_qname;
		this.var17_filter_elements = var17_filter_elements;
		this.var18_create_qname = var18_create_qname;
		this.var19_filter_elements = var19_filter_elements;
		this.var20_create_qname = var20_create_qname;
		this.var21_filter_elements = var21_filter_elements;
		this.var22_create_qname = var22_create_qname;
		this.var23_filter_elements = var23_filter_elements;
		this.var24_create_qname = var24_create_qname;
		this.var25_filter_elements = var25_filter_elements;
		this.var26_create_qname = var26_create_qname;
		this.var27_filter_elements = var27_filter_elements;
		this.var28_create_qname = var28_create_qname;
		this.var29_filter_elements = var29_filter_elements;
		this.var30_create_qname = var30_create_qname;
		this.var31_filter_elements = var31_filter_elements;
		this.var32_create_qname = var32_create_qname;
		this.var33_filter_elements = var33_filter_elements;
		this.var34_create_qname = var34_create_qname;
		this.var35_filter_elements = var35_filter_elements;
		this.var36_create_qname = var36_create_qname;
		this.var37_filter_elements = var37_filter_elements;
		this.var38_create_qname = var38_create_qname;
		this.var39_filter_elements = var39_filter_elements;
		this.var40_create_qname = var40_create_qname;
		this.var41_filter_elements = var41_filter_elements;
		this.var42_create_qname = var42_create_qname;
		this.var43_filter_elements = var43_filter_elements;
		this.var44_create_qname = var44_create_qname;
		this.var45_create_qname = var45_create_qname;
		this.var46_filter_elements = var46_filter_elements;
		this.var47_filter_elements = var47_filter_elements;
		this.var48_create_qname = var48_create_qname;
		this.var49_filter_elements = var49_filter_elements;
		this.var50_create_qname = var50_create_qname;
		this.var51_filter_elements = var51_filter_elements;
		this.var52_create_qname = var52_create_qname;
		this.var53_filter_elements = var53_filter_elements;
		this.var54_create_qname = var54_create_qname;
		this.var55_filter_elements = var55_filter_elements;
		this.var56_create_qname = var56_create_qname;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq12_seq_ closure;
		
		public Enumerator(seq12_seq_ closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// The states go from 1 up to 82 in steps of 3. Each state yields its discipline element if
		/// present, or jumps on. A Disciplines holding only Roadway true and Survey false yields
		/// Roadway YES, then Survey NO.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 4;
					if (!Core.Exists(closure.var1_filter_elements)) goto case 4;
						// The if_cast class yields a single string. First takes it and the cast
						// restores its type, so the element text is exactly YES or NO.
						current = Core.CreateElement(closure.var2_create_qname, Core.Box((string)Core.First(new seq13_if_cast(closure.var1_filter_elements))));
						pos++;
					return true;
				}
				case 4: {
					state = 7;
					if (!Core.Exists(closure.var3_filter_elements)) goto case 7;
						current = Core.CreateElement(closure.var4_create_qname, Core.Box((string)Core.First(new seq14_if_cast(closure.var3_filter_elements))));
						pos++;
					return true;
				}
				case 7: {
					state = 10;
					if (!Core.Exists(closure.var5_filter_elements)) goto case 10;
						current = Core.CreateElement(closure.var6_create_qname, Core.Box((string)Core.First(new seq15_if_cast(closure.var5_filter_elements))));
						pos++;
					return true;
				}
				case 10: {
					state = 13;
					if (!Core.Exists(closure.var7_filter_elements)) goto case 13;
						current = Core.CreateElement(closure.var8_create_qname, Core.Box((string)Core.First(new seq16_if_cast(closure.var7_filter_elements))));
						pos++;
					return true;
				}
				case 13: {
					state = 16;
					if (!Core.Exists(closure.var9_filter_elements)) goto case 16;
						current = Core.CreateElement(closure.var10_create_qname, Core.Box((string)Core.First(new seq17_if_cast(closure.var9_filter_elements))));
						pos++;
					return true;
				}
				case 16: {
					state = 19;
					if (!Core.Exists(closure.var11_filter_elements)) goto case 19;
						current = Core.CreateElement(closure.var12_create_qname, Core.Box((string)Core.First(new seq18_if_cast(closure.var11_filter_elements))));
						pos++;
					return true;
				}
				case 19: {
					state = 22;
					if (!Core.Exists(closure.var13_filter_elements)) goto case 22;
						current = Core.CreateElement(closure.var14_create_qname, Core.Box((string)Core.First(new seq19_if_cast(closure.var13_filter_elements))));
						pos++;
					return true;
				}
				case 22: {
					state = 25;
					if (!Core.Exists(closure.var15_filter_elements)) goto case 25;
						current = Core.CreateElement(closure.var16_create_qname, Core.Box((string)Core.First(new seq20_if_cast(closure.var15_filter_elements))));
						pos++;
					return true;
				}
				case 25: {
					state = 28;
					if (!Core.Exists(closure.var17_filter_elements)) goto case 28;
						current = Core.CreateElement(closure.var18_create_qname, Core.Box((string)Core.First(new seq21_if_cast(closure.var17_filter_elements))));
						pos++;
					return true;
				}
				case 28: {
					state = 31;
					if (!Core.Exists(closure.var19_filter_elements)) goto case 31;
						current = Core.CreateElement(closure.var20_create_qname, Core.Box((string)Core.First(new seq22_if_cast(closure.var19_filter_elements))));
						pos++;
					return true;
				}
				case 31: {
					state = 34;
					if (!Core.Exists(closure.var21_filter_elements)) goto case 34;
						current = Core.CreateElement(closure.var22_create_qname, Core.Box((string)Core.First(new seq23_if_cast(closure.var21_filter_elements))));
						pos++;
					return true;
				}
				case 34: {
					state = 37;
					if (!Core.Exists(closure.var23_filter_elements)) goto case 37;
						current = Core.CreateElement(closure.var24_create_qname, Core.Box((string)Core.First(new seq24_if_cast(closure.var23_filter_elements))));
						pos++;
					return true;
				}
				case 37: {
					state = 40;
					if (!Core.Exists(closure.var25_filter_elements)) goto case 40;
						current = Core.CreateElement(closure.var26_create_qname, Core.Box((string)Core.First(new seq25_if_cast(closure.var25_filter_elements))));
						pos++;
					return true;
				}
				case 40: {
					state = 43;
					if (!Core.Exists(closure.var27_filter_elements)) goto case 43;
						current = Core.CreateElement(closure.var28_create_qname, Core.Box((string)Core.First(new seq26_if_cast(closure.var27_filter_elements))));
						pos++;
					return true;
				}
				case 43: {
					state = 46;
					if (!Core.Exists(closure.var29_filter_elements)) goto case 46;
						current = Core.CreateElement(closure.var30_create_qname, Core.Box((string)Core.First(new seq27_if_cast(closure.var29_filter_elements))));
						pos++;
					return true;
				}
				case 46: {
					state = 49;
					if (!Core.Exists(closure.var31_filter_elements)) goto case 49;
						current = Core.CreateElement(closure.var32_create_qname, Core.Box((string)Core.First(new seq28_if_cast(closure.var31_filter_elements))));
						pos++;
					return true;
				}
				case 49: {
					state = 52;
					if (!Core.Exists(closure.var33_filter_elements)) goto case 52;
						current = Core.CreateElement(closure.var34_create_qname, Core.Box((string)Core.First(new seq29_if_cast(closure.var33_filter_elements))));
						pos++;
					return true;
				}
				case 52: {
					state = 55;
					if (!Core.Exists(closure.var35_filter_elements)) goto case 55;
						current = Core.CreateElement(closure.var36_create_qname, Core.Box((string)Core.First(new seq30_if_cast(closure.var35_filter_elements))));
						pos++;
					return true;
				}
				case 55: {
					state = 58;
					if (!Core.Exists(closure.var37_filter_elements)) goto case 58;
						current = Core.CreateElement(closure.var38_create_qname, Core.Box((string)Core.First(new seq31_if_cast(closure.var37_filter_elements))));
						pos++;
					return true;
				}
				case 58: {
					state = 61;
					if (!Core.Exists(closure.var39_filter_elements)) goto case 61;
						current = Core.CreateElement(closure.var40_create_qname, Core.Box((string)Core.First(new seq32_if_cast(closure.var39_filter_elements))));
						pos++;
					return true;
				}
				case 61: {
					state = 64;
					if (!Core.Exists(closure.var41_filter_elements)) goto case 64;
						current = Core.CreateElement(closure.var42_create_qname, Core.Box((string)Core.First(new seq33_if_cast(closure.var41_filter_elements))));
						pos++;
					return true;
				}
				// Signalization uses seq34_if_cast, and the Soils step after it uses the same
				// class.
				case 64: {
					state = 67;
					if (!Core.Exists(closure.var43_filter_elements)) goto case 67;
						current = Core.CreateElement(closure.var44_create_qname, Core.Box((string)Core.First(new seq34_if_cast(closure.var43_filter_elements))));
						pos++;
					return true;
				}
				case 67: {
					state = 70;
					// Soils is searched directly on the Disciplines node, once for the test and
					// again for the value, rather than from a cache.
					if (!Core.Exists(Altova.Functions.Core.FilterElements(closure.var45_create_qname, closure.var46_filter_elements))) goto case 70;
						current = Core.CreateElement(closure.var45_create_qname, Core.Box((string)Core.First(new seq34_if_cast(Altova.Functions.Core.FilterElements(closure.var45_create_qname, closure.var46_filter_elements)))));
						pos++;
					return true;
				}
				case 70: {
					state = 73;
					if (!Core.Exists(closure.var47_filter_elements)) goto case 73;
						current = Core.CreateElement(closure.var48_create_qname, Core.Box((string)Core.First(new seq35_if_cast(closure.var47_filter_elements))));
						pos++;
					return true;
				}
				case 73: {
					state = 76;
					if (!Core.Exists(closure.var49_filter_elements)) goto case 76;
						current = Core.CreateElement(closure.var50_create_qname, Core.Box((string)Core.First(new seq36_if_cast(closure.var49_filter_elements))));
						pos++;
					return true;
				}
				case 76: {
					state = 79;
					if (!Core.Exists(closure.var51_filter_elements)) goto case 79;
						current = Core.CreateElement(closure.var52_create_qname, Core.Box((string)Core.First(new seq37_if_cast(closure.var51_filter_elements))));
						pos++;
					return true;
				}
				case 79: {
					state = 82;
					if (!Core.Exists(closure.var53_filter_elements)) goto case 82;
						current = Core.CreateElement(closure.var54_create_qname, Core.Box((string)Core.First(new seq38_if_cast(closure.var53_filter_elements))));
						pos++;
					return true;
				}
				// Utilities is the last discipline; this state ends the sequence whether or not
				// Utilities is present.
				case 82: {
					state = 0;
					if (!Core.Exists(closure.var55_filter_elements)) return false;
						current = Core.CreateElement(closure.var56_create_qname, Core.Box((string)Core.First(new seq39_if_cast(closure.var55_filter_elements))));
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for the Administration element of Disciplines: YES when the first Administration
/// text parses as boolean true, NO when it parses as false.
/// </summary>
private class seq13_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq13_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq13_if_cast closure;
		
		public Enumerator(seq13_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Case 1 sets state 0 before testing, so whichever branch runs, its string is the only
		/// item this enumerator yields.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					// Only the first Administration match is read. A false value jumps to case 2,
					// which yields NO.
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				// Reached only by the goto above, never as a starting state.
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for Architectural: YES for a true first Architectural text, NO for false.
/// </summary>
private class seq14_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq14_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq14_if_cast closure;
		
		public Enumerator(seq14_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// A single-item sequence. Both branches end in state 0, so the caller's First always gets
		/// exactly one string.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					// The goto to case 2 runs within this same call, so the NO result is produced
					// without a second MoveNext.
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for AsBuilt: YES when its first text parses as true, NO when it parses as false.
/// </summary>
private class seq15_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq15_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq15_if_cast closure;
		
		public Enumerator(seq15_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Yields once: state 1 leads to a single return of true, and every later call returns
		/// false through the default branch.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for Construction: YES for a true first Construction text, otherwise NO.
/// </summary>
private class seq16_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq16_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq16_if_cast closure;
		
		public Enumerator(seq16_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Case 1 decides between the two strings, and case 2 serves only as the target for the
		/// false branch.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for the Contracts discipline element: YES for true, NO for false, read from the
/// first Contracts match.
/// </summary>
private class seq17_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq17_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq17_if_cast closure;
		
		public Enumerator(seq17_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Sets state 0 first, so a second call never repeats the value even if the caller asks.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for Drainage: YES when the first Drainage text parses as true, NO when false.
/// </summary>
private class seq18_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq18_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq18_if_cast closure;
		
		public Enumerator(seq18_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// The single result is held in current until the enumerator is discarded.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for Environmental: YES for a true first value, NO for false.
/// </summary>
private class seq19_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq19_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq19_if_cast closure;
		
		public Enumerator(seq19_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Same one-shot pattern as the other discipline classes: one boolean test, one string,
		/// then the end.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for Estimates: YES when its first text parses as true, NO when false.
/// </summary>
private class seq20_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq20_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq20_if_cast closure;
		
		public Enumerator(seq20_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Both branches increment pos, so Position reads 1 after the single string.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for Geotechnical: YES for true, NO for false, from the first Geotechnical match
/// only.
/// </summary>
private class seq21_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq21_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq21_if_cast closure;
		
		public Enumerator(seq21_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Only the first match matters; later Geotechnical elements in the same Disciplines are
		/// ignored.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for Landscaping: YES when the first Landscaping text parses as true, NO when it
/// parses as false.
/// </summary>
private class seq22_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq22_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq22_if_cast closure;
		
		public Enumerator(seq22_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// The boolean test runs once, in state 1, and the state is already 0 when it does.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for Lighting: YES for true, NO for false.
/// </summary>
private class seq23_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq23_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq23_if_cast closure;
		
		public Enumerator(seq23_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Exactly one of YES or NO is produced per enumeration.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for Maintenance: YES for a true first value, NO for false.
/// </summary>
private class seq24_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq24_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq24_if_cast closure;
		
		public Enumerator(seq24_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Case 2 is the false branch of case 1 and is not entered as a state of its own.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for SigningMarking: YES when the first SigningMarking text parses as true, NO
/// when false.
/// </summary>
private class seq25_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq25_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq25_if_cast closure;
		
		public Enumerator(seq25_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// This value is written before MOT in the Disciplines output, because seq12_seq_ runs its
		/// state first.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for MOT: YES for a true first value, NO for false.
/// </summary>
private class seq26_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq26_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq26_if_cast closure;
		
		public Enumerator(seq26_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// One boolean test on the first MOT text, one string, then the end.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for Permits: YES when its first text parses as true, NO when false.
/// </summary>
private class seq27_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq27_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq27_if_cast closure;
		
		public Enumerator(seq27_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Sets state 0 before the test, so both outcomes leave the enumerator finished.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for Planning: YES for true, NO for false, from the first Planning match.
/// </summary>
private class seq28_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq28_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq28_if_cast closure;
		
		public Enumerator(seq28_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// A false value jumps to case 2; a true value returns YES at once.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for ProjectManagement: YES when the first text parses as true, NO when false.
/// </summary>
private class seq29_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq29_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq29_if_cast closure;
		
		public Enumerator(seq29_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Single-item sequence; the caller reads it with First.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for QualityAssurance: YES for a true first value, NO for false.
/// </summary>
private class seq30_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq30_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq30_if_cast closure;
		
		public Enumerator(seq30_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// One test and one string. Position is 1 after it.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for RightOfWay: YES when the first RightOfWay text parses as true, NO when
/// false.
/// </summary>
private class seq31_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq31_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq31_if_cast closure;
		
		public Enumerator(seq31_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Case 1 sets state 0 and case 2 sets it again, so whichever branch yields, the next call
		/// ends the sequence.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for Roadway: YES for true, NO for false.
/// </summary>
private class seq32_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq32_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq32_if_cast closure;
		
		public Enumerator(seq32_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// A Roadway text of true gives YES, and false gives NO.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for Shop: YES when its first text parses as true, NO when false.
/// </summary>
private class seq33_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq33_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq33_if_cast closure;
		
		public Enumerator(seq33_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// One-shot: state 1 is the only starting state, and both branches finish it.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields YES or NO from the first element of whatever list it is given. seq12_seq_ uses it for
/// both Signalization and Soils, so a change here affects both elements.
/// </summary>
private class seq34_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq34_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq34_if_cast closure;
		
		public Enumerator(seq34_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// For Soils the list comes from a fresh search on the Disciplines node; for Signalization
		/// it comes from a cached list. The logic is the same for both.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					// A true first value gives YES, and the goto on false gives NO.
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for Specifications: YES for a true first value, NO for false.
/// </summary>
private class seq35_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq35_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq35_if_cast closure;
		
		public Enumerator(seq35_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Both branches set state 0, so only one string comes out.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for Structures: YES when the first Structures text parses as true, NO when
/// false.
/// </summary>
private class seq36_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq36_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq36_if_cast closure;
		
		public Enumerator(seq36_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Same single test as the other discipline classes, applied to Structures.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for Survey: YES for true, NO for false.
/// </summary>
private class seq37_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq37_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq37_if_cast closure;
		
		public Enumerator(seq37_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// A Survey text of false takes the goto and yields NO.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for TrafficOperations: YES when its first text parses as true, NO when false.
/// </summary>
private class seq38_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq38_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq38_if_cast closure;
		
		public Enumerator(seq38_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// One boolean test and one string, then state 0.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the text for Utilities, the last discipline: YES for a true first value, NO for false.
/// </summary>
private class seq39_if_cast : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	public seq39_if_cast(System.Collections.IEnumerable var1_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq39_if_cast closure;
		
		public Enumerator(seq39_if_cast closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Once this string is taken, the Disciplines content is complete.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					if (!Altova.CoreTypes.ParseBoolean(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements)))) goto case 2;
						current = "YES";
						pos++;
					return true;
				}
				case 2: {
					state = 0;
						current = "NO";
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Maps each Bridge below the first Bridges element to an output Bridge with Over, On and Number
/// copied as text. It uses the same loop shape as seq9_map_filter_elements and keeps a source
/// enumerator open between calls.
/// </summary>
private class seq40_map_filter_elements : IEnumerable {
	Altova.Types.QName var1_create_qname;
	System.Collections.IEnumerable var2_filter_elements;
	public seq40_map_filter_elements(Altova.Types.QName var1_create_qname, System.Collections.IEnumerable var2_filter_elements)
	{
		this.var1_create_qname = var1_create_qname;
		this.var2_filter_elements = var2_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq40_map_filter_elements closure;
		
		public Enumerator(seq40_map_filter_elements closure) {
			this.closure = closure;
		}
		/// <summary>
		/// Open enumerator over the source Bridge elements. It is released when the loop ends or in
		/// Dispose.
		/// </summary>
		private System.Collections.IEnumerator var3_filter_elements;
		private Altova.Types.QName var4_create_qname;
		private Altova.Types.QName var5_create_qname;
		private Altova.Types.QName var6_create_qname;
		private System.Collections.IEnumerable var7_filter_elements;
		private System.Collections.IEnumerable var8_filter_elements;
		private System.Collections.IEnumerable var9_filter_elements;

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// State 1 opens the loop and state 2 resumes it, so each call advances to one more Bridge.
		/// The end sets state 0 and releases the enumerator before returning false.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: break; 
				case 2: goto LABEL_2;
				case 3: goto LABEL_3;
			}
			state = 2;
			// Only the first Bridges element is searched, so Bridge elements under any later
			// Bridges are not mapped.
			var3_filter_elements = Altova.Functions.Core.FilterElements(closure.var1_create_qname, (Altova.Mapforce.IMFNode)Core.First(closure.var2_filter_elements)).GetEnumerator();
			LABEL_2:
			
			state = 2;
			if (!var3_filter_elements.MoveNext()) goto LABEL_3;
			// The three names and their lookups are rebuilt for each Bridge and read from the
			// current source node.
			var4_create_qname = Altova.Functions.Core.CreateQName("Over", "");
			var5_create_qname = Altova.Functions.Core.CreateQName("On", "");
			var6_create_qname = Altova.Functions.Core.CreateQName("Number", "");
			var7_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var6_create_qname, (Altova.Mapforce.IMFNode)var3_filter_elements.Current));
			var8_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var5_create_qname, (Altova.Mapforce.IMFNode)var3_filter_elements.Current));
			var9_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var4_create_qname, (Altova.Mapforce.IMFNode)var3_filter_elements.Current));
				// Arguments follow the output order Over, On, Number, the reverse of the lookup
				// order above.
				current = Core.CreateElement(closure.var1_create_qname, new seq41_seq_(var9_filter_elements, var4_create_qname, var8_filter_elements, var5_create_qname, var7_filter_elements, var6_create_qname));
				pos++;
			return true;
			LABEL_3:
			
			state = 0;
			// The field is cleared after disposal, so the later Dispose receives null.
			Altova.Mapforce.MFEnumerator.Dispose(var3_filter_elements); var3_filter_elements = null;
				return false;
		}
		
		/// <summary>
		/// Covers the case where the writer stops before the last Bridge has been read.
		/// </summary>
		public void	Dispose() {
			Altova.Mapforce.MFEnumerator.Dispose(var3_filter_elements); var3_filter_elements = null;
			
		}
	}
}

/// <summary>
/// Content of one Bridge: Over, On and Number, each copied as the text of its first match and
/// skipped when absent.
/// </summary>
private class seq41_seq_ : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	Altova.Types.QName var2_create_qname;
	System.Collections.IEnumerable var3_filter_elements;
	Altova.Types.QName var4_create_qname;
	System.Collections.IEnumerable var5_filter_elements;
	Altova.Types.QName var6_create_qname;
	public seq41_seq_(System.Collections.IEnumerable var1_filter_elements, Altova.Types.QName var2_create_qname, System.Collections.IEnumerable var3_filter_elements, Altova.Types.QName var4_create_qname, System.Collections.IEnumerable var5_filter_elements, Altova.Types.QName var6_create_qname)
	{
		this.var1_filter_elements = var1_filter_elements;
		this.var2_create_qname = var2_create_qname;
		this.var3_filter_elements = var3_filter_elements;
		this.var4_create_qname = var4_create_qname;
		this.var5_filter_elements = var5_filter_elements;
		this.var6_create_qname = var6_create_qname;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq41_seq_ closure;
		
		public Enumerator(seq41_seq_ closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// The states are 1, 4 and 7, then 0, one per child. For example, a Bridge with only Number
		/// yields one element.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 4;
					if (!Core.Exists(closure.var1_filter_elements)) goto case 4;
						current = Core.CreateElement(closure.var2_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements))));
						pos++;
					return true;
				}
				case 4: {
					state = 7;
					if (!Core.Exists(closure.var3_filter_elements)) goto case 7;
						current = Core.CreateElement(closure.var4_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var3_filter_elements))));
						pos++;
					return true;
				}
				case 7: {
					state = 0;
					if (!Core.Exists(closure.var5_filter_elements)) return false;
						current = Core.CreateElement(closure.var6_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var5_filter_elements))));
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Content of Description: Comments, General and KeyWords, each the text of its first match and
/// each skipped when absent.
/// </summary>
private class seq42_seq_ : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	Altova.Types.QName var2_create_qname;
	System.Collections.IEnumerable var3_filter_elements;
	Altova.Types.QName var4_create_qname;
	System.Collections.IEnumerable var5_filter_elements;
	Altova.Types.QName var6_create_qname;
	public seq42_seq_(System.Collections.IEnumerable var1_filter_elements, Altova.Types.QName var2_create_qname, System.Collections.IEnumerable var3_filter_elements, Altova.Types.QName var4_create_qname, System.Collections.IEnumerable var5_filter_elements, Altova.Types.QName var6_create_qname)
	{
		this.var1_filter_elements = var1_filter_elements;
		this.var2_create_qname = var2_create_qname;
		this.var3_filter_elements = var3_filter_elements;
		this.var4_create_qname = var4_create_qname;
		this.var5_filter_elements = var5_filter_elements;
		this.var6_create_qname = var6_create_qname;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq42_seq_ closure;
		
		public Enumerator(seq42_seq_ closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Three optional text copies in a fixed order. An empty Description yields nothing, and
		/// its element is written empty.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 4;
					if (!Core.Exists(closure.var1_filter_elements)) goto case 4;
						current = Core.CreateElement(closure.var2_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements))));
						pos++;
					return true;
				}
				case 4: {
					state = 7;
					if (!Core.Exists(closure.var3_filter_elements)) goto case 7;
						current = Core.CreateElement(closure.var4_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var3_filter_elements))));
						pos++;
					return true;
				}
				case 7: {
					state = 0;
					if (!Core.Exists(closure.var5_filter_elements)) return false;
						current = Core.CreateElement(closure.var6_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var5_filter_elements))));
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Content of Management: a ProjectBy element, then one ProfessionalOfRecord for each entry below
/// the first ProfessionalsOfRecord, then PELTELINManager. It mixes switch cases with labels: case 1
/// handles ProjectBy, case 4 breaks out to the code after the switch that starts the loop, and
/// states 6, 7 and 9 re-enter that code at its labels.
/// </summary>
private class seq43_seq_ : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	/// <summary>
	/// Output name for ProjectBy; the source and output names match.
	/// </summary>
	Altova.Types.QName var5_create_qname;
	System.Collections.IEnumerable var6_filter_elements;
	/// <summary>
	/// PELTELINManager matches, read in the last step.
	/// </summary>
	System.Collections.IEnumerable var13_filter_elements;
	Altova.Types.QName var14_create_qname;
	public seq43_seq_(System.Collections.IEnumerable var1_filter_elements, Altova.Types.QName var5_create_qname, System.Collections.IEnumerable var6_filter_elements, System.Collections.IEnumerable var13_filter_elements, Altova.Types.QName var14_create_qname)
	{
		this.var1_filter_elements = var1_filter_elements;
		this.var5_create_qname = var5_create_qname;
		this.var6_filter_elements = var6_filter_elements;
		this.var13_filter_elements = var13_filter_elements;
		this.var14_create_qname = var14_create_qname;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq43_seq_ closure;
		
		public Enumerator(seq43_seq_ closure) {
			this.closure = closure;
		}
		/// <summary>
		/// First source ProjectBy node, used only for its two child lookups.
		/// </summary>
		private Altova.Mapforce.IMFNode var2_filter_elements;
		private System.Collections.IEnumerable var3_filter_elements;
		private System.Collections.IEnumerable var4_filter_elements;
		private Altova.Types.QName var7_create_qname;
		/// <summary>
		/// Open enumerator over the ProfessionalOfRecord elements. It is released at the end of the
		/// loop or in Dispose.
		/// </summary>
		private System.Collections.IEnumerator var8_filter_elements;
		private Altova.Types.QName var9_create_qname;
		private Altova.Types.QName var10_create_qname;
		private System.Collections.IEnumerable var11_filter_elements;
		private System.Collections.IEnumerable var12_filter_elements;

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Each call yields one item. The ProfessionalOfRecord loop yields one element per call,
		/// and when the list is exhausted the same call carries on to the manager step. An empty
		/// list is skipped by the test after the switch.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 4;
					// When ProjectBy is missing, the goto lands on case 4, whose break drops out
					// of the switch into the ProfessionalsOfRecord code.
					if (!Core.Exists(closure.var1_filter_elements))
						goto case 4;
					else
						{
						var2_filter_elements = (Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements);
						var3_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(Altova.Functions.Core.CreateQName("FirmName", ""), var2_filter_elements));
						var4_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(Altova.Functions.Core.CreateQName("VendorNumber", ""), var2_filter_elements));
						// VendorNumber and FirmName are passed in that order, which is also the
						// output order: Vendor, then Firm.
						current = Core.CreateElement(closure.var5_create_qname, new seq44_seq_(var4_filter_elements, var3_filter_elements));
						pos++;
						return true;
					}
				}
				// Case 4 only breaks, so execution continues after the switch. It is reached both
				// after a yielded ProjectBy and from the goto above.
				case 4: break; 
				case 6: goto LABEL_6;
				case 7: goto LABEL_7;
				case 9: goto LABEL_9;
			}
			// State 6 is set before the test, so the first ProfessionalOfRecord resumes at the
			// label on the next call.
			state = 6;
			// With no ProfessionalsOfRecord this goes straight to the PELTELINManager step, so
			// only the optional manager can follow.
			if (!Core.Exists(closure.var6_filter_elements)) { state = 9; goto LABEL_9; }
			var7_create_qname = Altova.Functions.Core.CreateQName("ProfessionalOfRecord", "");
			// Only the first ProfessionalsOfRecord is searched for ProfessionalOfRecord children.
			// The same name object later names each output element.
			var8_filter_elements = Altova.Functions.Core.FilterElements(var7_create_qname, (Altova.Mapforce.IMFNode)Core.First(closure.var6_filter_elements)).GetEnumerator();
			LABEL_6:
			
			state = 6;
			// Each call moves to the next ProfessionalOfRecord. Name and AreaOfResponsibility are
			// looked up on it and written in that order.
			if (!var8_filter_elements.MoveNext()) goto LABEL_7;
			var9_create_qname = Altova.Functions.Core.CreateQName("Name", "");
			var10_create_qname = Altova.Functions.Core.CreateQName("AreaOfResponsibility", "");
			var11_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var10_create_qname, (Altova.Mapforce.IMFNode)var8_filter_elements.Current));
			var12_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var9_create_qname, (Altova.Mapforce.IMFNode)var8_filter_elements.Current));
				// The items are written straight into Management with no wrapper, so three source
				// entries give three ProfessionalOfRecord siblings.
				current = Core.CreateElement(var7_create_qname, new seq45_seq_(var12_filter_elements, var9_create_qname, var11_filter_elements, var10_create_qname));
				pos++;
			return true;
			LABEL_7:
			
			state = 9;
			// When the list ends, state 9 is set and the enumerator is released, then control
			// falls into the manager step within this same call.
			Altova.Mapforce.MFEnumerator.Dispose(var8_filter_elements); var8_filter_elements = null;
			LABEL_9:
			
			state = 0;
			// PELTELINManager is last and is copied as text from its first match.
			if (!Core.Exists(closure.var13_filter_elements)) { state = 0; return false; }
				// The final item; state is already 0, so the next call ends the sequence.
				current = Core.CreateElement(closure.var14_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var13_filter_elements))));
				pos++;
			return true;
		}
		
		/// <summary>
		/// Frees the loop enumerator if the writer stops while the loop is still open.
		/// </summary>
		public void	Dispose() {
			Altova.Mapforce.MFEnumerator.Dispose(var8_filter_elements); var8_filter_elements = null;
			
		}
	}
}

/// <summary>
/// Content of ProjectBy: Vendor from VendorNumber, then Firm from FirmName, each skipped when
/// absent. The output names differ from the source names.
/// </summary>
private class seq44_seq_ : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	System.Collections.IEnumerable var2_filter_elements;
	public seq44_seq_(System.Collections.IEnumerable var1_filter_elements, System.Collections.IEnumerable var2_filter_elements)
	{
		this.var1_filter_elements = var1_filter_elements;
		this.var2_filter_elements = var2_filter_elements;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq44_seq_ closure;
		
		public Enumerator(seq44_seq_ closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// The states are 1 and 4, then 0. With neither child present, ProjectBy is written empty.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 4;
					if (!Core.Exists(closure.var1_filter_elements)) goto case 4;
						// The first VendorNumber text is copied unchanged under the name Vendor.
						current = Core.CreateElement(Altova.Functions.Core.CreateQName("Vendor", ""), Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements))));
						pos++;
					return true;
				}
				case 4: {
					state = 0;
					if (!Core.Exists(closure.var2_filter_elements)) return false;
						// The first FirmName text is copied unchanged under the name Firm.
						current = Core.CreateElement(Altova.Functions.Core.CreateQName("Firm", ""), Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var2_filter_elements))));
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Content of one ProfessionalOfRecord: Name, then AreaOfResponsibility, each the text of its first
/// match and skipped when absent.
/// </summary>
private class seq45_seq_ : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	Altova.Types.QName var2_create_qname;
	System.Collections.IEnumerable var3_filter_elements;
	Altova.Types.QName var4_create_qname;
	public seq45_seq_(System.Collections.IEnumerable var1_filter_elements, Altova.Types.QName var2_create_qname, System.Collections.IEnumerable var3_filter_elements, Altova.Types.QName var4_create_qname)
	{
		this.var1_filter_elements = var1_filter_elements;
		this.var2_create_qname = var2_create_qname;
		this.var3_filter_elements = var3_filter_elements;
		this.var4_create_qname = var4_create_qname;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq45_seq_ closure;
		
		public Enumerator(seq45_seq_ closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// Two optional copies in states 1 and 4, then 0.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 4;
					if (!Core.Exists(closure.var1_filter_elements)) goto case 4;
						current = Core.CreateElement(closure.var2_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements))));
						pos++;
					return true;
				}
				case 4: {
					state = 0;
					if (!Core.Exists(closure.var3_filter_elements)) return false;
						current = Core.CreateElement(closure.var4_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var3_filter_elements))));
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields a single Address element built from the first source Address, or nothing when there is
/// none. Its seven child lookups run only when an Address exists.
/// </summary>
private class seq46_cond_create_element : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	/// <summary>
	/// The Address name, used for the output element. The caller built the same name for its source
	/// search.
	/// </summary>
	Altova.Types.QName var17_create_qname;
	public seq46_cond_create_element(System.Collections.IEnumerable var1_filter_elements, Altova.Types.QName var17_create_qname)
	{
		this.var1_filter_elements = var1_filter_elements;
		this.var17_create_qname = var17_create_qname;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq46_cond_create_element closure;
		
		public Enumerator(seq46_cond_create_element closure) {
			this.closure = closure;
		}
		private Altova.Types.QName var2_create_qname;
		private Altova.Types.QName var3_create_qname;
		private Altova.Types.QName var4_create_qname;
		private Altova.Types.QName var5_create_qname;
		private Altova.Types.QName var6_create_qname;
		private Altova.Types.QName var7_create_qname;
		private Altova.Types.QName var8_create_qname;
		private Altova.Mapforce.IMFNode var9_filter_elements;
		private System.Collections.IEnumerable var10_filter_elements;
		private System.Collections.IEnumerable var11_filter_elements;
		private System.Collections.IEnumerable var12_filter_elements;
		private System.Collections.IEnumerable var13_filter_elements;
		private System.Collections.IEnumerable var14_filter_elements;
		private System.Collections.IEnumerable var15_filter_elements;
		private System.Collections.IEnumerable var16_filter_elements;

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// One state only. The state goes to 0 before the test, so this sequence yields at most one
		/// element.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 0;
					// With no Address, the LocationAddress element above is left empty.
					if (!Core.Exists(closure.var1_filter_elements)) return false;
					var2_create_qname = Altova.Functions.Core.CreateQName("Address1", "");
					var3_create_qname = Altova.Functions.Core.CreateQName("Address2", "");
					var4_create_qname = Altova.Functions.Core.CreateQName("City", "");
					var5_create_qname = Altova.Functions.Core.CreateQName("ZipCode", "");
					var6_create_qname = Altova.Functions.Core.CreateQName("Address3", "");
					var7_create_qname = Altova.Functions.Core.CreateQName("State", "");
					var8_create_qname = Altova.Functions.Core.CreateQName("County", "");
					// Later Address elements below the same LocationAddress are ignored.
					var9_filter_elements = (Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements);
					var10_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var7_create_qname, var9_filter_elements));
					var11_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var5_create_qname, var9_filter_elements));
					var12_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var6_create_qname, var9_filter_elements));
					var13_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var2_create_qname, var9_filter_elements));
					var14_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var3_create_qname, var9_filter_elements));
					var15_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var4_create_qname, var9_filter_elements));
					var16_filter_elements = new Altova.Functions.Core.SequenceCache(Altova.Functions.Core.FilterElements(var8_create_qname, var9_filter_elements));
						// Arguments follow the output order Address1, Address2, Address3, City,
						// County, State and ZipCode, not the order of the lookups above.
						current = Core.CreateElement(closure.var17_create_qname, new seq47_seq_(var13_filter_elements, var2_create_qname, var14_filter_elements, var3_create_qname, var12_filter_elements, var6_create_qname, var15_filter_elements, var4_create_qname, var16_filter_elements, var8_create_qname, var10_filter_elements, var7_create_qname, var11_filter_elements, var5_create_qname));
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Content of Address: a Street element holding one space, always written first, then Address1,
/// Address2, Address3, City, County, State and ZipCode, each copied as text when present.
/// </summary>
private class seq47_seq_ : IEnumerable {
	System.Collections.IEnumerable var1_filter_elements;
	Altova.Types.QName var2_create_qname;
	System.Collections.IEnumerable var3_filter_elements;
	Altova.Types.QName var4_create_qname;
	System.Collections.IEnumerable var5_filter_elements;
	Altova.Types.QName var6_create_qname;
	System.Collections.IEnumerable var7_filter_elements;
	Altova.Types.QName var8_create_qname;
	System.Collections.IEnumerable var9_filter_elements;
	Altova.Types.QName var10_create_qname;
	System.Collections.IEnumerable var11_filter_elements;
	Altova.Types.QName var12_create_qname;
	System.Collections.IEnumerable var13_filter_elements;
	Altova.Types.QName var14_create_qname;
	public seq47_seq_(System.Collections.IEnumerable var1_filter_elements, Altova.Types.QName var2_create_qname, System.Collections.IEnumerable var3_filter_elements, Altova.Types.QName var4_create_qname, System.Collections.IEnumerable var5_filter_elements, Altova.Types.QName var6_create_qname, System.Collections.IEnumerable var7_filter_elements, Altova.Types.QName var8_create_qname, System.Collections.IEnumerable var9_filter_elements, Altova.Types.QName var10_create_qname, System.Collections.IEnumerable var11_filter_elements, Altova.Types.QName var12_create_qname, System.Collections.IEnumerable var13_filter_elements, Altova.Types.QName var14_create_qname)
	{
		this.var1_filter_elements = var1_filter_elements;
		this.var2_create_qname = var2_create_qname;
		this.var3_filter_elements = var3_filter_elements;
		this.var4_create_qname = var4_create_qname;
		this.var5_filter_elements = var5_filter_elements;
		this.var6_create_qname = var6_create_qname;
		this.var7_filter_elements = var7_filter_elements;
		this.var8_create_qname = var8_create_qname;
		this.var9_filter_elements = var9_filter_elements;
		this.var10_create_qname = var10_create_qname;
		this.var11_filter_elements = var11_filter_elements;
		this.var12_create_qname = var12_create_qname;
		this.var13_filter_elements = var13_filter_elements;
		this.var14_create_qname = var14_create_qname;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private seq47_seq_ closure;
		
		public Enumerator(seq47_seq_ closure) {
			this.closure = closure;
		}

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// The states are 1, 2, 5, 8, 11, 14 and 17, then 20 and 0. Only state 1 yields without a
		/// test.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: {
					state = 2;
						// The Street text is a fixed single space rather than a source value, and
						// it is written even when every other field is absent.
						current = Core.CreateElement(Altova.Functions.Core.CreateQName("Street", ""), Core.Box(" "));
						pos++;
					return true;
				}
				case 2: {
					state = 5;
					// From here on each field copies the first match of its list, or jumps to the
					// next state when that list is empty.
					if (!Core.Exists(closure.var1_filter_elements)) goto case 5;
						current = Core.CreateElement(closure.var2_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var1_filter_elements))));
						pos++;
					return true;
				}
				case 5: {
					state = 8;
					if (!Core.Exists(closure.var3_filter_elements)) goto case 8;
						current = Core.CreateElement(closure.var4_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var3_filter_elements))));
						pos++;
					return true;
				}
				case 8: {
					state = 11;
					if (!Core.Exists(closure.var5_filter_elements)) goto case 11;
						current = Core.CreateElement(closure.var6_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var5_filter_elements))));
						pos++;
					return true;
				}
				case 11: {
					state = 14;
					if (!Core.Exists(closure.var7_filter_elements)) goto case 14;
						current = Core.CreateElement(closure.var8_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var7_filter_elements))));
						pos++;
					return true;
				}
				case 14: {
					state = 17;
					if (!Core.Exists(closure.var9_filter_elements)) goto case 17;
						current = Core.CreateElement(closure.var10_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var9_filter_elements))));
						pos++;
					return true;
				}
				case 17: {
					state = 20;
					if (!Core.Exists(closure.var11_filter_elements)) goto case 20;
						current = Core.CreateElement(closure.var12_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var11_filter_elements))));
						pos++;
					return true;
				}
				case 20: {
					state = 0;
					// ZipCode is the last field; an empty list ends the sequence here.
					if (!Core.Exists(closure.var13_filter_elements)) return false;
						current = Core.CreateElement(closure.var14_create_qname, Core.Box(Altova.CoreTypes.NodeToString((Altova.Mapforce.IMFNode)Core.First(closure.var13_filter_elements))));
						pos++;
					return true;
				}
			}
		}
		
		public void	Dispose() {
			
		}
	}
}

/// <summary>
/// Yields the same items as main, forwarding each one from main's enumerator. It releases that
/// enumerator once it is exhausted.
/// </summary>
private class Outer : IEnumerable {
	Altova.Mapforce.IMFNode var1_instance_ProjectID40;
	public Outer(Altova.Mapforce.IMFNode var1_instance_ProjectID40)
	{
		this.var1_instance_ProjectID40 = var1_instance_ProjectID40;
	}
	
	public System.Collections.IEnumerator GetEnumerator() { return new Enumerator(this); }
	private class Enumerator : Altova.Mapforce.IMFEnumerator {
		private object current;
		private int pos;
		
			private int state = 1;
			private Outer closure;
		
		public Enumerator(Outer closure) {
			this.closure = closure;
		}
		/// <summary>
		/// Enumerator over main's single item. It is held open between calls and cleared once
		/// finished.
		/// </summary>
		private System.Collections.IEnumerator var2_create_element;

		public void Reset() { state = 0; pos = 0; }

		public int Position => pos;

		public object Current => current;

		/// <summary>
		/// State 1 creates main's enumerator and state 2 resumes it. Each call forwards one item,
		/// and the end releases the inner enumerator before returning false.
		/// </summary>
		public bool MoveNext()
		{
			switch (state) {
				default: return false;
				case 1: break; 
				case 2: goto LABEL_2;
				case 3: goto LABEL_3;
			}
			state = 2;
			// A new main sequence is built over the same source node, so it searches the source
			// again rather than reusing any earlier result.
			var2_create_element = new main(closure.var1_instance_ProjectID40).GetEnumerator();
			LABEL_2:
			
			state = 2;
			// The state stays 2 while main still has items.
			if (!var2_create_element.MoveNext()) goto LABEL_3;
				current = var2_create_element.Current;
				pos++;
			return true;
			LABEL_3:
			
			state = 0;
			// The field is cleared after disposal, so the later Dispose receives null.
			Altova.Mapforce.MFEnumerator.Dispose(var2_create_element); var2_create_element = null;
				return false;
		}
		
		/// <summary>
		/// Releases main's enumerator if the caller stops before the end.
		/// </summary>
		public void	Dispose() {
			Altova.Mapforce.MFEnumerator.Dispose(var2_create_element); var2_create_element = null;
			
		}
	}
}
}
}
