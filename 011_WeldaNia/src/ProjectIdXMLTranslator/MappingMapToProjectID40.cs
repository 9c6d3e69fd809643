/*
 * Converts one XML document into another with a different layout. Run loads the source into a DOM,
 * wraps it as an IMFNode, and hands the sequence from main to MFDomWriter, which fills a target
 * XmlDocument that is then saved as UTF-8. Each nested private class is an IEnumerable whose
 * enumerator is a switch-based state machine: MoveNext yields one attribute, element or text item
 * per call, and builds child content by passing cached, filtered source sequences down to the next
 * class. Source children that are missing are mostly skipped rather than written empty. Nothing is
 * computed until the writer enumerates, so the source DOM must stay loaded until MFDomWriter.Write
 * returns.
 */
namespace ProjectIdXMLTranslator {

using Altova;
using Altova.Xml;
using Altova.Types;
using CoreTypes = Altova.CoreTypes;
using Functions = Altova.Functions.Core;
using Altova.Mapforce;

#pragma warning disable 183

	/// <summary>
	/// Entry point for the conversion. WriteTrace, inherited from TraceProvider, reports the load
	/// and save steps. An instance can be run more than once, and each run replaces
	/// m_ProjectID3212Instance.
	/// </summary>
	public class MappingMapToProjectID40 : TraceProvider
	{
		/// <summary>
		/// Source document loaded by the latest stream Run. The whole mapping reads from it through
		/// an adapter, and the field keeps referring to it after Run returns.
		/// </summary>
		protected System.Xml.XmlNode m_ProjectID3212Instance;
		
		/// <summary>
		/// When true, which is the default held in runDoesCloseAll, Run(Input, Output) closes both
		/// the input and the output after saving. When false, the output stays open for the caller.
		/// The input is still closed right after it is parsed, because that close does not check
		/// this flag.
		/// </summary>
		public bool CloseObjectsAfterRun
		{
			get { return runDoesCloseAll; }
			set { runDoesCloseAll = value; }
		}
		
		/// <summary>
		/// File-path overload. It opens a FileInput and a FileOutput, runs the stream overload, and
		/// then closes both underlying streams itself, so the files are released whatever
		/// CloseObjectsAfterRun is set to.
		/// </summary>
		public void Run(string ProjectID3212SourceFilename, string ProjectID402TargetFilename)
		{
			WriteTrace("Loading " + ProjectID3212SourceFilename + "...\n");
			Altova.IO.Input ProjectID3212Source = new Altova.IO.FileInput(ProjectID3212SourceFilename);
			Altova.IO.Output ProjectID402Target = new Altova.IO.FileOutput(ProjectID402TargetFilename);
			// All parsing, mapping and writing happens in this call. The streams are closed only
			// after it returns, because the stream overload reads and writes through them.
			Run(ProjectID3212Source, ProjectID402Target);
			ProjectID3212Source.Stream.Close();
			WriteTrace("Saving " + ProjectID402TargetFilename + "...\n");
			ProjectID402Target.Stream.Close();
		}
		
		/// <summary>
		/// Core conversion: parse, map, save. The input is fully parsed into an XmlDocument before
		/// any output is produced, so the whole source is held in memory. The target is the
		/// XmlDocument carried by the Output when its type is XmlDocument. Otherwise a new document
		/// is filled and then serialised to the Output.
		/// </summary>
		public void Run(Altova.IO.Input ProjectID3212Source, Altova.IO.Output ProjectID402Target)
		{
			System.Xml.XmlDocument ProjectID3212SourceDoc = XmlTreeOperations.LoadDocument(ProjectID3212Source);
			// Stored so the adapter built below reads from this DOM. After this point nothing
			// reads the input stream again, which is why it can be closed next.
			m_ProjectID3212Instance = ProjectID3212SourceDoc;
			// The input is closed as soon as it is parsed. The mapping only touches the in-memory
			// DOM from here on.
			ProjectID3212Source.Close();
			
			// For an XmlDocument output, the caller's own document is filled in place. For other
			// output types, a fresh document acts as a buffer that SaveDocument writes out.
			System.Xml.XmlDocument ProjectID402TargetDoc = ProjectID402Target.Type == Altova.IO.Output.OutputType.XmlDocument ? ProjectID402Target.Document : new System.Xml.XmlDocument();
			// Enumerating main drives every nested enumerator in this file in document order,
			// while MFDomWriter copies each yielded item into the target document. The adapter is
			// given the input's Filename along with the source DOM.
			MFDomWriter.Write(new main(new DOMDocumentNodeAsMFNodeAdapter(m_ProjectID3212Instance, ProjectID3212Source.Filename)), ProjectID402TargetDoc);
			// Writes the filled document to the Output with UTF-8 encoding. The remaining flags
			// are passed to XmlTreeOperations as they stand.
			XmlTreeOperations.SaveDocument(ProjectID402TargetDoc, ProjectID402Target, "UTF-8", false, false, true);
			
			// Skipped when CloseObjectsAfterRun is false, so a caller can keep using the Output
			// afterwards, for example to read back its XmlDocument or stream.
			if (runDoesCloseAll)
			{
				ProjectID3212Source.Close();
				ProjectID402Target.Close();
			}
		}
		
		/// <summary>
		/// Backing field for CloseObjectsAfterRun. It starts as true, so a plain Run releases its
		/// input and output.
		/// </summary>
		private bool runDoesCloseAll = true;
		
		/// <summary>
		/// No setup is needed, because all per-run state arrives through Run.
		/// </summary>
		public MappingMapToProjectID40()
		{
		}
		
		/// <summary>
		/// Top of the mapping: a sequence of exactly one item, the output root element. It is built
		/// from the adapted source document node, and MFDomWriter writes what it yields.
		/// </summary>
		private class main : System.Collections.IEnumerable
			{
				/// <summary>
				/// The source document node. PELTELINProjectID is looked for among its element
				/// children, which means the source root element.
				/// </summary>
				IMFNode var1_instance_ProjectID321;
			
				public main(IMFNode var1_instance_ProjectID321)
				{
					this.var1_instance_ProjectID321 = var1_instance_ProjectID321;
				}
			
				/// <summary>
				/// Each call returns a new enumerator that starts from the beginning. All
				/// enumerators read the same source node.
				/// </summary>
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				/// <summary>
				/// State machine whose only working state is 2, with 0 meaning finished. The field
				/// current holds the last yielded item and pos counts items yielded so far; every
				/// enumerator in this file uses the same layout.
				/// </summary>
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private main closure;
					
					private QName var2_create_qname;
					private System.Collections.IEnumerable var3_filter_elements;
					
					public Enumerator(main closure)
					{
						this.closure = closure;
						// Starts at 2, its only working state. The number is just a label for the
						// switch.
						this.state = 2;
					}
			
					/// <summary>
					/// Sets the state to 0, which MoveNext treats as finished, so no items follow a
					/// Reset. To walk the sequence again, get a new enumerator from GetEnumerator.
					/// Every Reset in this file behaves the same way.
					/// </summary>
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					/// <summary>
					/// Count of items yielded so far: 1 after the first successful MoveNext, and
					/// left unchanged when the sequence ends.
					/// </summary>
					public int Position
					{
						get { return this.pos; }
					}
			
					/// <summary>
					/// Item from the last successful MoveNext. It is null before the first call and
					/// keeps its last value after the end.
					/// </summary>
					public object Current
					{
						get { return current; }
					}
			
					/// <summary>
					/// Yields exactly one element and then reports the end. The state is set to 0
					/// before true is returned, so the second call skips the while loop and returns
					/// false.
					/// </summary>
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 2:
									state = 0;
									// The same QName is used to find the source root and to name
									// the output root, so the output root is also called
									// PELTELINProjectID.
									var2_create_qname = Functions.CreateQName("PELTELINProjectID", "");
									// Wrapped in a SequenceCache because seq1_seq_ reads this
									// sequence more than once: first to test whether it exists,
									// then to take its first element.
									var3_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var2_create_qname, closure.var1_instance_ProjectID321));
									// The root's content is not built here. seq1_seq_ runs only
									// when the writer enumerates this element, so the source has
									// to remain loaded until then.
									current = Functions.CreateElement(var2_create_qname, new seq1_seq_(var3_filter_elements));
									pos++;
									return true;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
					}
				} 
			} 
		
		/// <summary>
		/// Content of the output root: a schema-location attribute, an optional ApplicationMode
		/// attribute, then up to seven sections in a fixed order: Identification, Location,
		/// Disciplines, Bridges, Description, Management and LocationAddress. This order differs
		/// from the order in which the source children are looked up. Each section is written only
		/// when its source child exists.
		/// </summary>
		private class seq1_seq_ : System.Collections.IEnumerable
			{
				/// <summary>
				/// All PELTELINProjectID elements found under the source document node.
				/// </summary>
				System.Collections.IEnumerable var1_filter_elements;
			
				public seq1_seq_(System.Collections.IEnumerable var1_filter_elements)
				{
					this.var1_filter_elements = var1_filter_elements;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				/// <summary>
				/// States run 1, 2, 6, 9, 12, 15, 18, 21, 24 and then 0. Each state emits at most
				/// one item. When its source child is missing, a state jumps with goto case to the
				/// next state in the same call, so no empty item is returned.
				/// </summary>
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq1_seq_ closure;
					
					/// <summary>
					/// The QNames and filters from var2 to var16 are filled in state 2 and read by
					/// the later states, so state 2 must run before them. The remaining fields are
					/// filled by the state that uses them.
					/// </summary>
					private QName var2_create_qname;
					private QName var3_create_qname;
					private QName var4_create_qname;
					private QName var5_create_qname;
					private QName var6_create_qname;
					private QName var7_create_qname;
					private IMFNode var8_filter_elements;
					private System.Collections.IEnumerable var9_filter_elements;
					private System.Collections.IEnumerable var10_filter_elements;
					private System.Collections.IEnumerable var11_filter_elements;
					private System.Collections.IEnumerable var12_filter_attributes;
					private System.Collections.IEnumerable var13_filter_elements;
					private System.Collections.IEnumerable var14_filter_elements;
					private System.Collections.IEnumerable var15_filter_elements;
					private System.Collections.IEnumerable var16_filter_elements;
					private QName var17_create_qname;
					private QName var18_create_qname;
					private QName var19_create_qname;
					private QName var20_create_qname;
					private IMFNode var21_filter_elements;
					private System.Collections.IEnumerable var22_filter_elements;
					private System.Collections.IEnumerable var23_filter_elements;
					private System.Collections.IEnumerable var24_filter_elements;
					private System.Collections.IEnumerable var25_filter_elements;
					private System.Collections.IEnumerable var26_filter_elements;
					private QName var27_create_qname;
					private QName var28_create_qname;
					private QName var29_create_qname;
					private IMFNode var30_filter_elements;
					private System.Collections.IEnumerable var31_filter_elements;
					private System.Collections.IEnumerable var32_filter_elements;
					private System.Collections.IEnumerable var33_filter_elements;
					private QName var34_create_qname;
					private QName var35_create_qname;
					private QName var36_create_qname;
					private QName var37_create_qname;
					private QName var38_create_qname;
					private QName var39_create_qname;
					private QName var40_create_qname;
					private QName var41_create_qname;
					private QName var42_create_qname;
					private QName var43_create_qname;
					private QName var44_create_qname;
					private QName var45_create_qname;
					private QName var46_create_qname;
					private QName var47_create_qname;
					private QName var48_create_qname;
					private QName var49_create_qname;
					private QName var50_create_qname;
					private QName var51_create_qname;
					private QName var52_create_qname;
					private QName var53_create_qname;
					private QName var54_create_qname;
					private QName var55_create_qname;
					private QName var56_create_qname;
					private QName var57_create_qname;
					private QName var58_create_qname;
					private QName var59_create_qname;
					private QName var60_create_qname;
					private QName var61_create_qname;
					private IMFNode var62_filter_elements;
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
					private System.Collections.IEnumerable var90_filter_elements;
					private QName var91_create_qname;
					private QName var92_create_qname;
					private QName var93_create_qname;
					private QName var94_create_qname;
					private IMFNode var95_filter_elements;
					private System.Collections.IEnumerable var96_filter_elements;
					private System.Collections.IEnumerable var97_filter_elements;
					private System.Collections.IEnumerable var98_filter_elements;
					private QName var99_create_qname;
					private QName var100_create_qname;
					private QName var101_create_qname;
					private IMFNode var102_filter_elements;
					private System.Collections.IEnumerable var103_filter_elements;
					private System.Collections.IEnumerable var104_filter_elements;
					private QName var105_create_qname;
					
					/// <summary>
					/// Each enumerator gets its own copy of the working fields and shares only the
					/// closure.
					/// </summary>
					public Enumerator(seq1_seq_ closure)
					{
						this.closure = closure;
						// Starts at state 1, which yields the schema-location attribute without
						// checking the source.
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					/// <summary>
					/// Each case first sets state to the label of the case that should follow, so
					/// after a return the next call resumes there. A missing source either jumps
					/// straight to that label in the same call or, in the last state, returns false
					/// with state already 0.
					/// </summary>
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1:
									state = 2;
									// The namespace argument makes this an xsi-qualified
									// attribute. Its value is a fixed schema path that does not
									// depend on the source.
									current = Functions.CreateAttribute(Functions.CreateQName("xsi:noNamespaceSchemaLocation", "http://www.w3.org/2001/XMLSchema-instance"), Functions.Box("H:/SourceCode/ALTOVA~1/PEDDS/ProjectID40.xsd"));
									pos++;
									return true;
								case 2:
									// Preset to 6, so that after ApplicationMode is yielded the
									// next call continues with Identification.
									state = 6;
									// Without a PELTELINProjectID element, only the
									// schema-location attribute is produced, and the root element
									// is left otherwise empty.
									if (!Functions.Exists(closure.var1_filter_elements))
									{
										state = 0;
										return false;
									}
									
									// These QNames serve both as the names to look for among the
									// source children and, for most sections, as the names of the
									// output elements, so most sections keep their source names.
									var2_create_qname = Functions.CreateQName("Management", "");
									
									var3_create_qname = Functions.CreateQName("Disciplines", "");
									
									var4_create_qname = Functions.CreateQName("Identification", "");
									
									var5_create_qname = Functions.CreateQName("Location", "");
									
									var6_create_qname = Functions.CreateQName("Description", "");
									
									var7_create_qname = Functions.CreateQName("LocationAddress", "");
									
									// Only the first PELTELINProjectID is mapped. Any further ones
									// are ignored, and the same first-match rule applies to every
									// single-valued child read below.
									var8_filter_elements = (IMFNode)Functions.First(closure.var1_filter_elements);
									
									// Each source child is looked up once here and cached, because
									// later states read each one at least twice: once for Exists
									// and once for First or for a nested builder.
									var9_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var4_create_qname, var8_filter_elements));
									
									// BridgeIdentification has no QName variable because its
									// output element is named Bridges instead.
									var10_filter_elements = new Functions.SequenceCache(Functions.FilterElements(Functions.CreateQName("BridgeIdentification", ""), var8_filter_elements));
									
									var11_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var5_create_qname, var8_filter_elements));
									
									// ProjectType is read as an attribute of the source root, not
									// as a child element. Its value becomes the output attribute
									// ApplicationMode.
									var12_filter_attributes = new Functions.SequenceCache(Functions.FilterAttributes(Functions.CreateQName("ProjectType", ""), var8_filter_elements));
									
									var13_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var7_create_qname, var8_filter_elements));
									
									var14_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var3_create_qname, var8_filter_elements));
									
									var15_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var2_create_qname, var8_filter_elements));
									
									var16_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var6_create_qname, var8_filter_elements));
									
									// With no ProjectType attribute, no ApplicationMode attribute
									// is written, and processing moves on to Identification in the
									// same call.
									if (!Functions.Exists(var12_filter_attributes))
									{
										state = 6;
										goto case 6;
									}
									
									// The string value of the first ProjectType attribute is
									// copied unchanged.
									current = Functions.CreateAttribute(Functions.CreateQName("ApplicationMode", ""), Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(var12_filter_attributes))));
									pos++;
									return true;
								case 6:
									// Identification section. The first source Identification
									// supplies PeddsKey, Financial, FederalAidNumber, Contract and
									// Usage, which seq2_seq_ writes in that order.
									state = 9;
									if (!Functions.Exists(var9_filter_elements))
									{
										state = 9;
										goto case 9;
									}
									
									var17_create_qname = Functions.CreateQName("Usage", "");
									
									var18_create_qname = Functions.CreateQName("Contract", "");
									
									var19_create_qname = Functions.CreateQName("FederalAidNumber", "");
									
									var20_create_qname = Functions.CreateQName("Financial", "");
									
									// Only the first Identification is read; later ones are
									// ignored.
									var21_filter_elements = (IMFNode)Functions.First(var9_filter_elements);
									
									var22_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var18_create_qname, var21_filter_elements));
									
									var23_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var19_create_qname, var21_filter_elements));
									
									var24_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var20_create_qname, var21_filter_elements));
									
									// PeddsKey is looked up under this name, but seq2_seq_ writes
									// it as ProjectKey.
									var25_filter_elements = new Functions.SequenceCache(Functions.FilterElements(Functions.CreateQName("PeddsKey", ""), var21_filter_elements));
									
									var26_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var17_create_qname, var21_filter_elements));
									
									// Argument order matters. seq2_seq_ pairs each filter with the
									// QName that follows it and writes the pairs in the order
									// given. PeddsKey has no QName after it, because its output
									// name is fixed inside seq2_seq_.
									current = Functions.CreateElement(var4_create_qname, new seq2_seq_(var25_filter_elements, var24_filter_elements, var20_create_qname, var23_filter_elements, var19_create_qname, var22_filter_elements, var18_create_qname, var26_filter_elements, var17_create_qname));
									pos++;
									return true;
								case 9:
									// Location section. Designation, Segments and StateRoads from
									// the first Location are written in that order by seq6_seq_.
									state = 12;
									if (!Functions.Exists(var11_filter_elements))
									{
										state = 12;
										goto case 12;
									}
									
									var27_create_qname = Functions.CreateQName("Designation", "");
									
									var28_create_qname = Functions.CreateQName("StateRoads", "");
									
									var29_create_qname = Functions.CreateQName("Segments", "");
									
									// Only the first Location is read.
									var30_filter_elements = (IMFNode)Functions.First(var11_filter_elements);
									
									var31_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var29_create_qname, var30_filter_elements));
									
									var32_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var28_create_qname, var30_filter_elements));
									
									var33_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var27_create_qname, var30_filter_elements));
									
									// Designation is a plain text copy. Segments and StateRoads
									// become wrappers around repeated children.
									current = Functions.CreateElement(var5_create_qname, new seq6_seq_(var33_filter_elements, var27_create_qname, var31_filter_elements, var29_create_qname, var32_filter_elements, var28_create_qname));
									pos++;
									return true;
								case 12:
									// Disciplines section: 28 flags, each looked up under its own
									// name in the first Disciplines child and converted to true or
									// false by seq10_seq_.
									state = 15;
									if (!Functions.Exists(var14_filter_elements))
									{
										state = 15;
										goto case 15;
									}
									
									var34_create_qname = Functions.CreateQName("Administration", "");
									
									var35_create_qname = Functions.CreateQName("Landscaping", "");
									
									var36_create_qname = Functions.CreateQName("Permits", "");
									
									var37_create_qname = Functions.CreateQName("Maintenance", "");
									
									var38_create_qname = Functions.CreateQName("MOT", "");
									
									var39_create_qname = Functions.CreateQName("Lighting", "");
									
									var40_create_qname = Functions.CreateQName("Utilities", "");
									
									var41_create_qname = Functions.CreateQName("TrafficOperations", "");
									
									var42_create_qname = Functions.CreateQName("Survey", "");
									
									var43_create_qname = Functions.CreateQName("Specifications", "");
									
									var44_create_qname = Functions.CreateQName("SigningMarking", "");
									
									var45_create_qname = Functions.CreateQName("Shop", "");
									
									var46_create_qname = Functions.CreateQName("RightOfWay", "");
									
									var47_create_qname = Functions.CreateQName("ProjectManagement", "");
									
									var48_create_qname = Functions.CreateQName("Estimates", "");
									
									var49_create_qname = Functions.CreateQName("Structures", "");
									
									var50_create_qname = Functions.CreateQName("Soils", "");
									
									var51_create_qname = Functions.CreateQName("Signalization", "");
									
									var52_create_qname = Functions.CreateQName("Roadway", "");
									
									var53_create_qname = Functions.CreateQName("QualityAssurance", "");
									
									var54_create_qname = Functions.CreateQName("Planning", "");
									
									var55_create_qname = Functions.CreateQName("Geotechnical", "");
									
									var56_create_qname = Functions.CreateQName("Environmental", "");
									
									var57_create_qname = Functions.CreateQName("AsBuilt", "");
									
									var58_create_qname = Functions.CreateQName("Contracts", "");
									
									var59_create_qname = Functions.CreateQName("Drainage", "");
									
									var60_create_qname = Functions.CreateQName("Architectural", "");
									
									var61_create_qname = Functions.CreateQName("Construction", "");
									
									// Only the first Disciplines element is read.
									var62_filter_elements = (IMFNode)Functions.First(var14_filter_elements);
									
									var63_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var60_create_qname, var62_filter_elements));
									
									var64_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var40_create_qname, var62_filter_elements));
									
									var65_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var41_create_qname, var62_filter_elements));
									
									var66_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var51_create_qname, var62_filter_elements));
									
									var67_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var46_create_qname, var62_filter_elements));
									
									var68_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var47_create_qname, var62_filter_elements));
									
									var69_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var35_create_qname, var62_filter_elements));
									
									var70_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var57_create_qname, var62_filter_elements));
									
									var71_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var38_create_qname, var62_filter_elements));
									
									var72_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var37_create_qname, var62_filter_elements));
									
									var73_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var45_create_qname, var62_filter_elements));
									
									var74_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var42_create_qname, var62_filter_elements));
									
									var75_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var52_create_qname, var62_filter_elements));
									
									var76_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var53_create_qname, var62_filter_elements));
									
									var77_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var58_create_qname, var62_filter_elements));
									
									var78_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var39_create_qname, var62_filter_elements));
									
									var79_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var55_create_qname, var62_filter_elements));
									
									var80_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var48_create_qname, var62_filter_elements));
									
									var81_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var49_create_qname, var62_filter_elements));
									
									var82_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var43_create_qname, var62_filter_elements));
									
									var83_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var44_create_qname, var62_filter_elements));
									
									var84_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var54_create_qname, var62_filter_elements));
									
									var85_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var36_create_qname, var62_filter_elements));
									
									var86_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var56_create_qname, var62_filter_elements));
									
									var87_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var61_create_qname, var62_filter_elements));
									
									var88_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var50_create_qname, var62_filter_elements));
									
									var89_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var34_create_qname, var62_filter_elements));
									
									var90_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var59_create_qname, var62_filter_elements));
									
									// The 56 arguments are 28 (filter, name) pairs in alphabetical
									// order of the name, and seq10_seq_ emits the flags in exactly
									// that order. Adding a discipline means adding a QName and a
									// filter here, a pair in this call, two fields and constructor
									// slots there, and one more state case.
									current = Functions.CreateElement(var3_create_qname, new seq10_seq_(var89_filter_elements, var34_create_qname, var63_filter_elements, var60_create_qname, var70_filter_elements, var57_create_qname, var87_filter_elements, var61_create_qname, var77_filter_elements, var58_create_qname, var90_filter_elements, var59_create_qname, var86_filter_elements, var56_create_qname, var80_filter_elements, var48_create_qname, var79_filter_elements, var55_create_qname, var69_filter_elements, var35_create_qname, var78_filter_elements, var39_create_qname, var72_filter_elements, var37_create_qname, var71_filter_elements, var38_create_qname, var85_filter_elements, var36_create_qname, var84_filter_elements, var54_create_qname, var68_filter_elements, var47_create_qname, var76_filter_elements, var53_create_qname, var67_filter_elements, var46_create_qname, var75_filter_elements, var52_create_qname, var73_filter_elements, var45_create_qname, var66_filter_elements, var51_create_qname, var83_filter_elements, var44_create_qname, var88_filter_elements, var50_create_qname, var82_filter_elements, var43_create_qname, var81_filter_elements, var49_create_qname, var74_filter_elements, var42_create_qname, var65_filter_elements, var41_create_qname, var64_filter_elements, var40_create_qname));
									pos++;
									return true;
								case 15:
									// Bridges section. Here the output name differs from the
									// source name. The whole BridgeIdentification sequence is
									// passed on; seq11_map_filter_elements takes its first element
									// and repeats for each Bridge child.
									state = 18;
									if (!Functions.Exists(var10_filter_elements))
									{
										state = 18;
										goto case 18;
									}
									
									var91_create_qname = Functions.CreateQName("Bridge", "");
									
									// The Bridges wrapper is written whenever a
									// BridgeIdentification exists, even if it has no Bridge
									// children, in which case it is empty.
									current = Functions.CreateElement(Functions.CreateQName("Bridges", ""), new seq11_map_filter_elements(var91_create_qname, var10_filter_elements));
									pos++;
									return true;
								case 18:
									// Description section. General, KeyWords and Comments from the
									// first Description are copied as text.
									state = 21;
									if (!Functions.Exists(var16_filter_elements))
									{
										state = 21;
										goto case 21;
									}
									
									var92_create_qname = Functions.CreateQName("General", "");
									
									var93_create_qname = Functions.CreateQName("Comments", "");
									
									var94_create_qname = Functions.CreateQName("KeyWords", "");
									
									// Only the first Description is read.
									var95_filter_elements = (IMFNode)Functions.First(var16_filter_elements);
									
									var96_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var92_create_qname, var95_filter_elements));
									
									var97_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var93_create_qname, var95_filter_elements));
									
									var98_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var94_create_qname, var95_filter_elements));
									
									// The output order General, KeyWords, Comments comes from the
									// argument order, not from the order of the lookups above.
									current = Functions.CreateElement(var6_create_qname, new seq13_seq_(var96_filter_elements, var92_create_qname, var98_filter_elements, var94_create_qname, var97_filter_elements, var93_create_qname));
									pos++;
									return true;
								case 21:
									// Management section. The first Management node itself is
									// passed on along with its PELTELINManager and ProjectBy
									// children, because seq14_seq_ searches that node again for
									// every ProfessionalOfRecord.
									state = 24;
									if (!Functions.Exists(var15_filter_elements))
									{
										state = 24;
										goto case 24;
									}
									
									var99_create_qname = Functions.CreateQName("ProfessionalOfRecord", "");
									
									var100_create_qname = Functions.CreateQName("PELTELINManager", "");
									
									var101_create_qname = Functions.CreateQName("ProjectBy", "");
									
									// Only the first Management is read.
									var102_filter_elements = (IMFNode)Functions.First(var15_filter_elements);
									
									var103_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var100_create_qname, var102_filter_elements));
									
									var104_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var101_create_qname, var102_filter_elements));
									
									// The QNames follow the filters they name, except
									// ProfessionalOfRecord, which has no filter here because
									// seq14_seq_ searches the Management node directly.
									current = Functions.CreateElement(var2_create_qname, new seq14_seq_(var103_filter_elements, var100_create_qname, var99_create_qname, var102_filter_elements, var104_filter_elements, var101_create_qname));
									pos++;
									return true;
								case 24:
									// Last state. It sets 0 first, so the sequence ends after
									// LocationAddress, or right away if there is none.
									state = 0;
									if (!Functions.Exists(var13_filter_elements))
									{
										state = 0;
										return false;
									}
									
									var105_create_qname = Functions.CreateQName("Address", "");
									
									// Each Address child of the first LocationAddress becomes one
									// Address element inside the LocationAddress wrapper.
									current = Functions.CreateElement(var7_create_qname, new seq20_map_filter_elements(var105_create_qname, var13_filter_elements));
									pos++;
									return true;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
					}
				} 
			} 
		
		/// <summary>
		/// Identification content: ProjectKey, Financial, FederalAidNumber, Contract and Usage,
		/// each written only when its source element exists. The filters hold the source children
		/// found under the first Identification.
		/// </summary>
		private class seq2_seq_ : System.Collections.IEnumerable
			{
				/// <summary>
				/// PeddsKey children. Their text is written as ProjectKey.
				/// </summary>
				System.Collections.IEnumerable var1_filter_elements;
				/// <summary>
				/// Financial children. var14_create_qname holds the output name Financial.
				/// </summary>
				System.Collections.IEnumerable var2_filter_elements;
				QName var14_create_qname;
				/// <summary>
				/// FederalAidNumber children. var23_create_qname holds their output name.
				/// </summary>
				System.Collections.IEnumerable var15_filter_elements;
				QName var23_create_qname;
				/// <summary>
				/// Contract children. var31_create_qname holds their output name.
				/// </summary>
				System.Collections.IEnumerable var24_filter_elements;
				QName var31_create_qname;
				/// <summary>
				/// Usage children. var33_create_qname holds their output name.
				/// </summary>
				System.Collections.IEnumerable var32_filter_elements;
				QName var33_create_qname;
			
				public seq2_seq_(System.Collections.IEnumerable var1_filter_elements, System.Collections.IEnumerable var2_filter_elements, QName var14_create_qname, System.Collections.IEnumerable var15_filter_elements, QName var23_create_qname, System.Collections.IEnumerable var24_filter_elements, QName var31_create_qname, System.Collections.IEnumerable var32_filter_elements, QName var33_create_qname)
				{
					this.var1_filter_elements = var1_filter_elements;
					this.var2_filter_elements = var2_filter_elements;
					this.var14_create_qname = var14_create_qname;
					this.var15_filter_elements = var15_filter_elements;
					this.var23_create_qname = var23_create_qname;
					this.var24_filter_elements = var24_filter_elements;
					this.var31_create_qname = var31_create_qname;
					this.var32_filter_elements = var32_filter_elements;
					this.var33_create_qname = var33_create_qname;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				/// <summary>
				/// States run 1, 4, 7, 10, 13 and then 0. The fields hold the QNames and cached
				/// filters built in the Financial, FederalAidNumber and Contract states; the nested
				/// builders keep references to them.
				/// </summary>
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq2_seq_ closure;
					
					private QName var3_create_qname;
					private QName var4_create_qname;
					private QName var5_create_qname;
					private QName var6_create_qname;
					private QName var7_create_qname;
					private IMFNode var8_filter_elements;
					private System.Collections.IEnumerable var9_filter_elements;
					private System.Collections.IEnumerable var10_filter_elements;
					private System.Collections.IEnumerable var11_filter_elements;
					private System.Collections.IEnumerable var12_filter_elements;
					private System.Collections.IEnumerable var13_filter_elements;
					private QName var16_create_qname;
					private QName var17_create_qname;
					private QName var18_create_qname;
					private IMFNode var19_filter_elements;
					private System.Collections.IEnumerable var20_filter_elements;
					private System.Collections.IEnumerable var21_filter_elements;
					private System.Collections.IEnumerable var22_filter_elements;
					private QName var25_create_qname;
					private QName var26_create_qname;
					private IMFNode var27_filter_elements;
					private System.Collections.IEnumerable var28_filter_elements;
					private System.Collections.IEnumerable var29_filter_elements;
					private System.Collections.IEnumerable var30_filter_elements;
					
					public Enumerator(seq2_seq_ closure)
					{
						this.closure = closure;
						// Starting at state 1 makes ProjectKey the first candidate.
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1:
									state = 4;
									// With no PeddsKey, processing skips to Financial in the same
									// call, so no empty ProjectKey is written.
									if (!Functions.Exists(closure.var1_filter_elements))
									{
										state = 4;
										goto case 4;
									}
									
									// ProjectKey gets the text of the first PeddsKey. Further
									// PeddsKey elements are dropped.
									current = Functions.CreateElement(Functions.CreateQName("ProjectKey", ""), Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var1_filter_elements))));
									pos++;
									return true;
								case 4:
									// Financial state. Its five children are looked up in the
									// first Financial and copied by seq3_seq_.
									state = 7;
									if (!Functions.Exists(closure.var2_filter_elements))
									{
										state = 7;
										goto case 7;
									}
									
									var3_create_qname = Functions.CreateQName("Item", "");
									
									var4_create_qname = Functions.CreateQName("Sequence", "");
									
									var5_create_qname = Functions.CreateQName("PhaseType", "");
									
									var6_create_qname = Functions.CreateQName("PhaseGroup", "");
									
									var7_create_qname = Functions.CreateQName("Segment", "");
									
									// Only the first Financial is read.
									var8_filter_elements = (IMFNode)Functions.First(closure.var2_filter_elements);
									
									var9_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var5_create_qname, var8_filter_elements));
									
									var10_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var7_create_qname, var8_filter_elements));
									
									var11_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var6_create_qname, var8_filter_elements));
									
									var12_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var3_create_qname, var8_filter_elements));
									
									var13_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var4_create_qname, var8_filter_elements));
									
									// The output order Item, Segment, PhaseGroup, PhaseType,
									// Sequence follows the pairs passed here, and seq3_seq_ copies
									// all five as plain text.
									current = Functions.CreateElement(closure.var14_create_qname, new seq3_seq_(var12_filter_elements, var3_create_qname, var10_filter_elements, var7_create_qname, var11_filter_elements, var6_create_qname, var9_filter_elements, var5_create_qname, var13_filter_elements, var4_create_qname));
									pos++;
									return true;
								case 7:
									// FederalAidNumber state. FANRoute, FANType and FANImprovement
									// are read from the first FederalAidNumber.
									state = 10;
									if (!Functions.Exists(closure.var15_filter_elements))
									{
										state = 10;
										goto case 10;
									}
									
									var16_create_qname = Functions.CreateQName("FANRoute", "");
									
									var17_create_qname = Functions.CreateQName("FANType", "");
									
									var18_create_qname = Functions.CreateQName("FANImprovement", "");
									
									// Only the first FederalAidNumber is read.
									var19_filter_elements = (IMFNode)Functions.First(closure.var15_filter_elements);
									
									var20_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var18_create_qname, var19_filter_elements));
									
									var21_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var16_create_qname, var19_filter_elements));
									
									var22_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var17_create_qname, var19_filter_elements));
									
									// Financial-aid fields are written as FANRoute,
									// FANImprovement, FANType. Only FANType is transformed.
									current = Functions.CreateElement(closure.var23_create_qname, new seq4_seq_(var21_filter_elements, var16_create_qname, var20_filter_elements, var18_create_qname, var22_filter_elements, var17_create_qname));
									pos++;
									return true;
								case 10:
									// Contract state. Number is copied as text, InHouse is derived
									// from Consultant, and Date is assembled from Year, Month and
									// Day by seq5_seq_.
									state = 13;
									if (!Functions.Exists(closure.var24_filter_elements))
									{
										state = 13;
										goto case 13;
									}
									
									var25_create_qname = Functions.CreateQName("Number", "");
									
									var26_create_qname = Functions.CreateQName("Date", "");
									
									// Only the first Contract is read.
									var27_filter_elements = (IMFNode)Functions.First(closure.var24_filter_elements);
									
									var28_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var25_create_qname, var27_filter_elements));
									
									var29_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var26_create_qname, var27_filter_elements));
									
									// Consultant has no QName variable because its output name,
									// InHouse, is fixed inside seq5_seq_.
									var30_filter_elements = new Functions.SequenceCache(Functions.FilterElements(Functions.CreateQName("Consultant", ""), var27_filter_elements));
									
									// The arguments are Number and its name, then Consultant, then
									// Date and its name, in that order.
									current = Functions.CreateElement(closure.var31_create_qname, new seq5_seq_(var28_filter_elements, var25_create_qname, var30_filter_elements, var29_filter_elements, var26_create_qname));
									pos++;
									return true;
								case 13:
									// Last state: Usage.
									state = 0;
									if (!Functions.Exists(closure.var32_filter_elements))
									{
										state = 0;
										return false;
									}
									
									// Usage keeps its name and the text of the first Usage.
									current = Functions.CreateElement(closure.var33_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var32_filter_elements))));
									pos++;
									return true;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
					}
				} 
			} 
		
		/// <summary>
		/// Five optional text copies, in the order given to the constructor. Each output element
		/// takes the string value of the first matching source element and drops further matches.
		/// Used for the Financial content.
		/// </summary>
		private class seq3_seq_ : System.Collections.IEnumerable
			{
				System.Collections.IEnumerable var1_filter_elements;
				QName var2_create_qname;
				System.Collections.IEnumerable var3_filter_elements;
				QName var4_create_qname;
				System.Collections.IEnumerable var5_filter_elements;
				QName var6_create_qname;
				System.Collections.IEnumerable var7_filter_elements;
				QName var8_create_qname;
				System.Collections.IEnumerable var9_filter_elements;
				QName var10_create_qname;
			
				/// <summary>
				/// Each filter is paired with the QName after it, which is both the source name and
				/// the output name.
				/// </summary>
				public seq3_seq_(System.Collections.IEnumerable var1_filter_elements, QName var2_create_qname, System.Collections.IEnumerable var3_filter_elements, QName var4_create_qname, System.Collections.IEnumerable var5_filter_elements, QName var6_create_qname, System.Collections.IEnumerable var7_filter_elements, QName var8_create_qname, System.Collections.IEnumerable var9_filter_elements, QName var10_create_qname)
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
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				/// <summary>
				/// States run 1, 4, 7, 10, 13 and then 0, one per pair. A missing source skips to
				/// the next state in the same call.
				/// </summary>
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq3_seq_ closure;
					
					public Enumerator(seq3_seq_ closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1:
									state = 4;
									// A missing first element skips straight to the second pair.
									// The same pattern repeats for each state below.
									if (!Functions.Exists(closure.var1_filter_elements))
									{
										state = 4;
										goto case 4;
									}
									
									// Only the text of the node is kept. Attributes and nested
									// elements of the source are not copied.
									current = Functions.CreateElement(closure.var2_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var1_filter_elements))));
									pos++;
									return true;
								case 4:
									state = 7;
									if (!Functions.Exists(closure.var3_filter_elements))
									{
										state = 7;
										goto case 7;
									}
									
									current = Functions.CreateElement(closure.var4_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var3_filter_elements))));
									pos++;
									return true;
								case 7:
									state = 10;
									if (!Functions.Exists(closure.var5_filter_elements))
									{
										state = 10;
										goto case 10;
									}
									
									current = Functions.CreateElement(closure.var6_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var5_filter_elements))));
									pos++;
									return true;
								case 10:
									state = 13;
									if (!Functions.Exists(closure.var7_filter_elements))
									{
										state = 13;
										goto case 13;
									}
									
									current = Functions.CreateElement(closure.var8_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var7_filter_elements))));
									pos++;
									return true;
								case 13:
									// Last state. It is set to 0 before the check, so the sequence
									// ends here whether or not the fifth element exists.
									state = 0;
									if (!Functions.Exists(closure.var9_filter_elements))
									{
										state = 0;
										return false;
									}
									
									current = Functions.CreateElement(closure.var10_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var9_filter_elements))));
									pos++;
									return true;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
					}
				} 
			} 
		
		/// <summary>
		/// FederalAidNumber content, in the order FANRoute, FANImprovement, FANType. Each is
		/// written only if present, and only FANType goes through vmf1_inputtoresult.
		/// </summary>
		private class seq4_seq_ : System.Collections.IEnumerable
			{
				System.Collections.IEnumerable var1_filter_elements;
				QName var2_create_qname;
				System.Collections.IEnumerable var3_filter_elements;
				QName var4_create_qname;
				System.Collections.IEnumerable var5_filter_elements;
				QName var6_create_qname;
			
				public seq4_seq_(System.Collections.IEnumerable var1_filter_elements, QName var2_create_qname, System.Collections.IEnumerable var3_filter_elements, QName var4_create_qname, System.Collections.IEnumerable var5_filter_elements, QName var6_create_qname)
				{
					this.var1_filter_elements = var1_filter_elements;
					this.var2_create_qname = var2_create_qname;
					this.var3_filter_elements = var3_filter_elements;
					this.var4_create_qname = var4_create_qname;
					this.var5_filter_elements = var5_filter_elements;
					this.var6_create_qname = var6_create_qname;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				/// <summary>
				/// States run 1, 4, 7 and then 0.
				/// </summary>
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq4_seq_ closure;
					
					public Enumerator(seq4_seq_ closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1:
									state = 4;
									// With no FANRoute, processing continues with FANImprovement
									// in the same call.
									if (!Functions.Exists(closure.var1_filter_elements))
									{
										state = 4;
										goto case 4;
									}
									
									// FANRoute is copied as text, unchanged.
									current = Functions.CreateElement(closure.var2_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var1_filter_elements))));
									pos++;
									return true;
								case 4:
									state = 7;
									if (!Functions.Exists(closure.var3_filter_elements))
									{
										state = 7;
										goto case 7;
									}
									
									// FANImprovement is copied as text, unchanged.
									current = Functions.CreateElement(closure.var4_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var3_filter_elements))));
									pos++;
									return true;
								case 7:
									state = 0;
									if (!Functions.Exists(closure.var5_filter_elements))
									{
										state = 0;
										return false;
									}
									
									// The FANType text is passed through the lookup, and
									// the first result is written. Casting that result to string
									// assumes the lookup yields at least one string.
									current = Functions.CreateElement(closure.var6_create_qname, Functions.Box((string)Functions.First(vmf.vmf1_inputtoresult.Create(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var5_filter_elements))))));
									pos++;
									return true;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
					}
				} 
			} 
		
		/// <summary>
		/// Contract content: Number, InHouse and Date, each optional. InHouse is a boolean derived
		/// from Consultant, and Date is built from three numeric parts.
		/// </summary>
		private class seq5_seq_ : System.Collections.IEnumerable
			{
				/// <summary>
				/// Number children. var2_create_qname is their output name.
				/// </summary>
				System.Collections.IEnumerable var1_filter_elements;
				QName var2_create_qname;
				/// <summary>
				/// Consultant children, written as InHouse.
				/// </summary>
				System.Collections.IEnumerable var3_filter_elements;
				/// <summary>
				/// Date children. var9_create_qname is their output name.
				/// </summary>
				System.Collections.IEnumerable var4_filter_elements;
				QName var9_create_qname;
			
				public seq5_seq_(System.Collections.IEnumerable var1_filter_elements, QName var2_create_qname, System.Collections.IEnumerable var3_filter_elements, System.Collections.IEnumerable var4_filter_elements, QName var9_create_qname)
				{
					this.var1_filter_elements = var1_filter_elements;
					this.var2_create_qname = var2_create_qname;
					this.var3_filter_elements = var3_filter_elements;
					this.var4_filter_elements = var4_filter_elements;
					this.var9_create_qname = var9_create_qname;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq5_seq_ closure;
					
					/// <summary>
					/// The first Date node and its Year, Month and Day children. They are set only
					/// in the Date state.
					/// </summary>
					private IMFNode var5_filter_elements;
					private System.Collections.IEnumerable var6_filter_elements;
					private System.Collections.IEnumerable var7_filter_elements;
					private System.Collections.IEnumerable var8_filter_elements;
					
					public Enumerator(seq5_seq_ closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1:
									state = 4;
									// With no Number, processing continues with InHouse in the
									// same call.
									if (!Functions.Exists(closure.var1_filter_elements))
									{
										state = 4;
										goto case 4;
									}
									
									current = Functions.CreateElement(closure.var2_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var1_filter_elements))));
									pos++;
									return true;
								case 4:
									state = 7;
									if (!Functions.Exists(closure.var3_filter_elements))
									{
										state = 7;
										goto case 7;
									}
									
									// InHouse is true only when the Consultant text is exactly
									// "NO". Any other text, including "no" or "No", gives false,
									// because C# string equality is ordinal and case-sensitive.
									current = Functions.CreateElement(Functions.CreateQName("InHouse", ""), Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var3_filter_elements)) == "NO")));
									pos++;
									return true;
								case 7:
									// Date is written only when the first Date has a Year, a Month
									// and a Day. If any of them is missing, the sequence ends
									// without a Date, and since this is the last state nothing
									// else is skipped.
									state = 0;
									if (!Functions.Exists(closure.var4_filter_elements))
									{
										state = 0;
										return false;
									}
									
									var5_filter_elements = (IMFNode)Functions.First(closure.var4_filter_elements);
									
									var6_filter_elements = new Functions.SequenceCache(Functions.FilterElements(Functions.CreateQName("Year", ""), var5_filter_elements));
									
									if (!Functions.Exists(var6_filter_elements))
									{
										state = 0;
										return false;
									}
									
									var7_filter_elements = new Functions.SequenceCache(Functions.FilterElements(Functions.CreateQName("Month", ""), var5_filter_elements));
									
									if (!Functions.Exists(var7_filter_elements))
									{
										state = 0;
										return false;
									}
									
									var8_filter_elements = new Functions.SequenceCache(Functions.FilterElements(Functions.CreateQName("Day", ""), var5_filter_elements));
									
									if (!Functions.Exists(var8_filter_elements))
									{
										state = 0;
										return false;
									}
									
									// Each part is parsed as a decimal and converted to a whole
									// number, which is then used to build a datetime with its time
									// parts set to zero. Only the date part of that datetime is
									// written. The fixed last argument of DatetimeFromParts is
									// passed through as it stands.
									current = Functions.CreateElement(closure.var9_create_qname, Functions.Box(CoreTypes.DateToString(Altova.Functions.Lang.DateFromDatetime(Altova.Functions.Lang.DatetimeFromParts(CoreTypes.LongToInt(CoreTypes.DecimalToLong(CoreTypes.DecimalToInteger(CoreTypes.ParseDecimal(CoreTypes.NodeToString((IMFNode)Functions.First(var6_filter_elements)))))), CoreTypes.LongToInt(CoreTypes.DecimalToLong(CoreTypes.DecimalToInteger(CoreTypes.ParseDecimal(CoreTypes.NodeToString((IMFNode)Functions.First(var7_filter_elements)))))), CoreTypes.LongToInt(CoreTypes.DecimalToLong(CoreTypes.DecimalToInteger(CoreTypes.ParseDecimal(CoreTypes.NodeToString((IMFNode)Functions.First(var8_filter_elements)))))), 0, 0, 0, decimal.Zero, -32768)))));
									pos++;
									return true;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
					}
				} 
			} 
		
		/// <summary>
		/// Location content: Designation as text, then Segments and StateRoads as wrappers around
		/// repeated children, each written only if its source exists.
		/// </summary>
		private class seq6_seq_ : System.Collections.IEnumerable
			{
				/// <summary>
				/// Designation children and their output name.
				/// </summary>
				System.Collections.IEnumerable var1_filter_elements;
				QName var2_create_qname;
				/// <summary>
				/// Segments children and their output name. There is no var4 field because the
				/// Segment QName is created in the enumerator.
				/// </summary>
				System.Collections.IEnumerable var3_filter_elements;
				QName var5_create_qname;
				/// <summary>
				/// StateRoads children and their output name.
				/// </summary>
				System.Collections.IEnumerable var6_filter_elements;
				QName var7_create_qname;
			
				public seq6_seq_(System.Collections.IEnumerable var1_filter_elements, QName var2_create_qname, System.Collections.IEnumerable var3_filter_elements, QName var5_create_qname, System.Collections.IEnumerable var6_filter_elements, QName var7_create_qname)
				{
					this.var1_filter_elements = var1_filter_elements;
					this.var2_create_qname = var2_create_qname;
					this.var3_filter_elements = var3_filter_elements;
					this.var5_create_qname = var5_create_qname;
					this.var6_filter_elements = var6_filter_elements;
					this.var7_create_qname = var7_create_qname;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq6_seq_ closure;
					
					/// <summary>
					/// QName Segment, used by seq7_map_filter_elements both to find and to name
					/// each segment.
					/// </summary>
					private QName var4_create_qname;
					
					public Enumerator(seq6_seq_ closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1:
									state = 4;
									// With no Designation, processing continues with Segments in
									// the same call.
									if (!Functions.Exists(closure.var1_filter_elements))
									{
										state = 4;
										goto case 4;
									}
									
									current = Functions.CreateElement(closure.var2_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var1_filter_elements))));
									pos++;
									return true;
								case 4:
									state = 7;
									if (!Functions.Exists(closure.var3_filter_elements))
									{
										state = 7;
										goto case 7;
									}
									
									var4_create_qname = Functions.CreateQName("Segment", "");
									
									// Segments becomes one element wrapping a Segment element for
									// each Segment child of the first Segments.
									current = Functions.CreateElement(closure.var5_create_qname, new seq7_map_filter_elements(var4_create_qname, closure.var3_filter_elements));
									pos++;
									return true;
								case 7:
									state = 0;
									if (!Functions.Exists(closure.var6_filter_elements))
									{
										state = 0;
										return false;
									}
									
									// StateRoads wraps one StateRoad for each SRNumber found under
									// the first StateRoads. The names StateRoad and Number are
									// fixed inside seq9_map_filter_elements.
									current = Functions.CreateElement(closure.var7_create_qname, new seq9_map_filter_elements(closure.var6_filter_elements));
									pos++;
									return true;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
					}
				} 
			} 
		
		/// <summary>
		/// Repeating mapping. For each Segment child of the first Segments element, it yields one
		/// Segment element whose content comes from seq8_seq_. It keeps an open source enumerator
		/// between calls and disposes of it at the end or in Dispose.
		/// </summary>
		private class seq7_map_filter_elements : System.Collections.IEnumerable
			{
				/// <summary>
				/// Segment QName, used both to find the source children and to name each output
				/// element.
				/// </summary>
				QName var1_create_qname;
				/// <summary>
				/// The Segments sequence. Only its first element is searched.
				/// </summary>
				System.Collections.IEnumerable var2_filter_elements;
			
				public seq7_map_filter_elements(QName var1_create_qname, System.Collections.IEnumerable var2_filter_elements)
				{
					this.var1_create_qname = var1_create_qname;
					this.var2_filter_elements = var2_filter_elements;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq7_map_filter_elements closure;
					
					/// <summary>
					/// Live enumerator over the Segment children. It is null before the first
					/// MoveNext and is set back to null at the end.
					/// </summary>
					private System.Collections.IEnumerator var3_filter_elements;
					private QName var4_create_qname;
					private QName var5_create_qname;
					private System.Collections.IEnumerable var6_filter_elements;
					private System.Collections.IEnumerable var7_filter_elements;
					private System.Collections.IEnumerable var8_filter_elements;
					private System.Collections.IEnumerable var9_filter_elements;
					
					public Enumerator(seq7_map_filter_elements closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1: // Iteration start
									state = 2;
									// Takes the first element of the Segments sequence. seq6_seq_
									// creates this object only after checking that the sequence
									// exists, so it has a first element here.
									var3_filter_elements = Functions.FilterElements(closure.var1_create_qname, (IMFNode)Functions.First(closure.var2_filter_elements)).GetEnumerator();
									goto case 2;
								case 2: // Iteration loop
									// The state stays 2 while children remain, so each call
									// advances the source enumerator by one and yields one
									// Segment.
									state = 2;
									if (!var3_filter_elements.MoveNext())
									{
										state = 3;
										goto case 3;
									}
									
									// Fresh QNames and filters are built for each Segment.
									// seq8_seq_ receives these references when it is constructed,
									// so overwriting the fields for the next Segment does not
									// change the content of one already yielded.
									var4_create_qname = Functions.CreateQName("EndMilePost", "");
									
									var5_create_qname = Functions.CreateQName("BegMilePost", "");
									
									var6_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var4_create_qname, (IMFNode)var3_filter_elements.Current));
									
									var7_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var5_create_qname, (IMFNode)var3_filter_elements.Current));
									
									var8_filter_elements = new Functions.SequenceCache(Functions.FilterElements(Functions.CreateQName("SectionSubSection", ""), (IMFNode)var3_filter_elements.Current));
									
									var9_filter_elements = new Functions.SequenceCache(Functions.FilterElements(Functions.CreateQName("County", ""), (IMFNode)var3_filter_elements.Current));
									
									// Output order: CountyCode and CountyName from County, Section
									// and SubSection from SectionSubSection, then BegMilePost and
									// EndMilePost.
									current = Functions.CreateElement(closure.var1_create_qname, new seq8_seq_(var9_filter_elements, var8_filter_elements, var7_filter_elements, var5_create_qname, var6_filter_elements, var4_create_qname));
									pos++;
									return true;
								case 3: // Iteration end
									state = 0;
									// Ends the sequence, releases the child enumerator and drops
									// the reference.
									Altova.Mapforce.MFEnumerator.Dispose(var3_filter_elements);
									var3_filter_elements = null;
									return false;
								default: break;
							}
						}
			
						return false;
					}
					
					/// <summary>
					/// Runs when the consumer stops early. It releases the child enumerator that
					/// MoveNext opened.
					/// </summary>
					public void Dispose()
					{
						Altova.Mapforce.MFEnumerator.Dispose(var3_filter_elements);
						var3_filter_elements = null;
					}
				} 
			} 
		
		/// <summary>
		/// Content of one output Segment. Each value comes from the first matching child of the
		/// source Segment, and most are derived: County gives CountyCode and CountyName,
		/// SectionSubSection is split into Section and SubSection, and the mileposts are rewritten
		/// as decimals.
		/// </summary>
		private class seq8_seq_ : System.Collections.IEnumerable
			{
				/// <summary>
				/// County children of this Segment.
				/// </summary>
				System.Collections.IEnumerable var1_filter_elements;
				/// <summary>
				/// SectionSubSection children. Their text is split into two parts.
				/// </summary>
				System.Collections.IEnumerable var4_filter_elements;
				/// <summary>
				/// BegMilePost children. var8_create_qname is their output name.
				/// </summary>
				System.Collections.IEnumerable var7_filter_elements;
				QName var8_create_qname;
				/// <summary>
				/// EndMilePost children. var10_create_qname is their output name.
				/// </summary>
				System.Collections.IEnumerable var9_filter_elements;
				QName var10_create_qname;
			
				public seq8_seq_(System.Collections.IEnumerable var1_filter_elements, System.Collections.IEnumerable var4_filter_elements, System.Collections.IEnumerable var7_filter_elements, QName var8_create_qname, System.Collections.IEnumerable var9_filter_elements, QName var10_create_qname)
				{
					this.var1_filter_elements = var1_filter_elements;
					this.var4_filter_elements = var4_filter_elements;
					this.var7_filter_elements = var7_filter_elements;
					this.var8_create_qname = var8_create_qname;
					this.var9_filter_elements = var9_filter_elements;
					this.var10_create_qname = var10_create_qname;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq8_seq_ closure;
					
					/// <summary>
					/// Values computed in one state and read in the next: the normalised county
					/// code and its lookup result, and the substring length and SectionSubSection
					/// text used for both substrings.
					/// </summary>
					private string var2_cast;
					private System.Collections.IEnumerable var3_vmf2_inputtoresult;
					private double var5_;
					private string var6_cast;
					
					public Enumerator(seq8_seq_ closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1:
									// Preset to 3 so that CountyName follows CountyCode. Without a
									// County, the code jumps to 7 and skips state 3, which must
									// not run because it reads the lookup result that is set only
									// here.
									state = 3;
									if (!Functions.Exists(closure.var1_filter_elements))
									{
										state = 7;
										goto case 7;
									}
									
									// Normalises the county code by parsing it as a decimal,
									// truncating to an integer and writing it back as text of at
									// least two digits, like the keys of vmf2_inputtoresult. For
									// example, "7" and "07" give "07" and "12.0" gives "12". The same
									// normalised text is used for CountyCode and as the lookup key
									// for CountyName, so the two always agree.
									var2_cast = CoreTypes.DecimalToString(CoreTypes.LongToDecimal(CoreTypes.IntToLong(CoreTypes.LongToInt(CoreTypes.DecimalToLong(CoreTypes.DecimalToInteger(CoreTypes.ParseDecimal(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var1_filter_elements))))))))).PadLeft(2, '0');
									
									// Cached because state 3 reads it twice. An empty result means
									// no CountyName element is written.
									var3_vmf2_inputtoresult = new Functions.SequenceCache(vmf.vmf2_inputtoresult.Create(var2_cast));
									
									current = Functions.CreateElement(Functions.CreateQName("CountyCode", ""), Functions.Box(var2_cast));
									pos++;
									return true;
								case 3:
									state = 7;
									// A county code with no lookup result still gets its
									// CountyCode; only CountyName is left out.
									if (!Functions.Exists(var3_vmf2_inputtoresult))
									{
										state = 7;
										goto case 7;
									}
									
									// The first lookup result is written as CountyName. The cast
									// to string expects the lookup to yield strings.
									current = Functions.CreateElement(Functions.CreateQName("CountyName", ""), Functions.Box((string)Functions.First(var3_vmf2_inputtoresult)));
									pos++;
									return true;
								case 7:
									// Preset to 9 so that SubSection follows Section. Without a
									// SectionSubSection, both are skipped by jumping to 11,
									// because state 9 reads values set only here.
									state = 9;
									if (!Functions.Exists(closure.var4_filter_elements))
									{
										state = 11;
										goto case 11;
									}
									
									// The length 3 used for both substrings, held as a double
									// because Functions.Substring takes double positions and
									// lengths.
									var5_ = CoreTypes.DecimalToDouble(new decimal(3));
									
									var6_cast = CoreTypes.NodeToString((IMFNode)Functions.First(closure.var4_filter_elements));
									
									// Section is the 3 characters starting at position 1.
									// SubSection starts at position 4. With 1-based positions,
									// "123456" gives "123" and "456".
									current = Functions.CreateElement(Functions.CreateQName("Section", ""), Functions.Box(Functions.Substring(var6_cast, CoreTypes.DecimalToDouble(decimal.One), var5_)));
									pos++;
									return true;
								case 9:
									state = 11;
									
									// SubSection has no existence check of its own: it is written
									// whenever Section is, from the same text.
									current = Functions.CreateElement(Functions.CreateQName("SubSection", ""), Functions.Box(Functions.Substring(var6_cast, CoreTypes.DecimalToDouble(new decimal(4)), var5_)));
									pos++;
									return true;
								case 11:
									state = 14;
									if (!Functions.Exists(closure.var7_filter_elements))
									{
										state = 14;
										goto case 14;
									}
									
									// BegMilePost is parsed as a decimal and written back as
									// decimal text, so the source value has to be numeric.
									current = Functions.CreateElement(closure.var8_create_qname, Functions.Box(CoreTypes.DecimalToString(CoreTypes.ParseDecimal(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var7_filter_elements))))));
									pos++;
									return true;
								case 14:
									// Last state: EndMilePost, with the same numeric rewrite. The
									// sequence ends after it, or at once if it is missing.
									state = 0;
									if (!Functions.Exists(closure.var9_filter_elements))
									{
										state = 0;
										return false;
									}
									
									current = Functions.CreateElement(closure.var10_create_qname, Functions.Box(CoreTypes.DecimalToString(CoreTypes.ParseDecimal(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var9_filter_elements))))));
									pos++;
									return true;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
					}
				} 
			} 
		
		/// <summary>
		/// For each SRNumber child of the first StateRoads element, yields a StateRoad element
		/// containing a Number element that holds the SRNumber text.
		/// </summary>
		private class seq9_map_filter_elements : System.Collections.IEnumerable
			{
				System.Collections.IEnumerable var1_filter_elements;
			
				public seq9_map_filter_elements(System.Collections.IEnumerable var1_filter_elements)
				{
					this.var1_filter_elements = var1_filter_elements;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq9_map_filter_elements closure;
					
					/// <summary>
					/// Live enumerator over the SRNumber children. It is null before the first
					/// MoveNext and after the end.
					/// </summary>
					private System.Collections.IEnumerator var2_filter_elements;
					
					public Enumerator(seq9_map_filter_elements closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1: // Iteration start
									state = 2;
									// Takes the first element of the StateRoads sequence, which
									// seq6_seq_ has already checked is non-empty.
									var2_filter_elements = Functions.FilterElements(Functions.CreateQName("SRNumber", ""), (IMFNode)Functions.First(closure.var1_filter_elements)).GetEnumerator();
									goto case 2;
								case 2: // Iteration loop
									state = 2;
									if (!var2_filter_elements.MoveNext())
									{
										state = 3;
										goto case 3;
									}
									
									// The Number element is boxed and passed as the StateRoad
									// content, so each StateRoad holds exactly one child element.
									current = Functions.CreateElement(Functions.CreateQName("StateRoad", ""), Functions.Box(Functions.CreateElement(Functions.CreateQName("Number", ""), Functions.Box(CoreTypes.NodeToString((IMFNode)var2_filter_elements.Current)))));
									pos++;
									return true;
								case 3: // Iteration end
									state = 0;
									// Ends the sequence and releases the SRNumber enumerator.
									Altova.Mapforce.MFEnumerator.Dispose(var2_filter_elements);
									var2_filter_elements = null;
									return false;
								default: break;
							}
						}
			
						return false;
					}
					
					/// <summary>
					/// Releases the open enumerator when enumeration stops before the end.
					/// </summary>
					public void Dispose()
					{
						Altova.Mapforce.MFEnumerator.Dispose(var2_filter_elements);
						var2_filter_elements = null;
					}
				} 
			} 
		
		/// <summary>
		/// Disciplines content: 28 optional flags, one state each, in the order of the constructor
		/// pairs. A flag is true only when the first matching source element's text is exactly
		/// "YES"; "yes", "Y" or any other text gives false. A missing source element gives no
		/// output element.
		/// </summary>
		private class seq10_seq_ : System.Collections.IEnumerable
			{
				/// <summary>
				/// Fields come in pairs: a filtered source sequence followed by the output QName
				/// for it, from var1/var2 through var55/var56.
				/// </summary>
				System.Collections.IEnumerable var1_filter_elements;
				QName var2_create_qname;
				System.Collections.IEnumerable var3_filter_elements;
				QName var4_create_qname;
				System.Collections.IEnumerable var5_filter_elements;
				QName var6_create_qname;
				System.Collections.IEnumerable var7_filter_elements;
				QName var8_create_qname;
				System.Collections.IEnumerable var9_filter_elements;
				QName var10_create_qname;
				System.Collections.IEnumerable var11_filter_elements;
				QName var12_create_qname;
				System.Collections.IEnumerable var13_filter_elements;
				QName var14_create_qname;
				System.Collections.IEnumerable var15_filter_elements;
				QName var16_create_qname;
				System.Collections.IEnumerable var17_filter_elements;
				QName var18_create_qname;
				System.Collections.IEnumerable var19_filter_elements;
				QName var20_create_qname;
				System.Collections.IEnumerable var21_filter_elements;
				QName var22_create_qname;
				System.Collections.IEnumerable var23_filter_elements;
				QName var24_create_qname;
				System.Collections.IEnumerable var25_filter_elements;
				QName var26_create_qname;
				System.Collections.IEnumerable var27_filter_elements;
				QName var28_create_qname;
				System.Collections.IEnumerable var29_filter_elements;
				QName var30_create_qname;
				System.Collections.IEnumerable var31_filter_elements;
				QName var32_create_qname;
				System.Collections.IEnumerable var33_filter_elements;
				QName var34_create_qname;
				System.Collections.IEnumerable var35_filter_elements;
				QName var36_create_qname;
				System.Collections.IEnumerable var37_filter_elements;
				QName var38_create_qname;
				System.Collections.IEnumerable var39_filter_elements;
				QName var40_create_qname;
				System.Collections.IEnumerable var41_filter_elements;
				QName var42_create_qname;
				System.Collections.IEnumerable var43_filter_elements;
				QName var44_create_qname;
				System.Collections.IEnumerable var45_filter_elements;
				QName var46_create_qname;
				System.Collections.IEnumerable var47_filter_elements;
				QName var48_create_qname;
				System.Collections.IEnumerable var49_filter_elements;
				QName var50_create_qname;
				System.Collections.IEnumerable var51_filter_elements;
				QName var52_create_qname;
				System.Collections.IEnumerable var53_filter_elements;
				QName var54_create_qname;
				System.Collections.IEnumerable var55_filter_elements;
				QName var56_create_qname;
			
				public seq10_seq_(System.Collections.IEnumerable var1_filter_elements, QName var2_create_qname, System.Collections.IEnumerable var3_filter_elements, QName var4_create_qname, System.Collections.IEnumerable var5_filter_elements, QName var6_create_qname, System.Collections.IEnumerable var7_filter_elements, QName var8_create_qname, System.Collections.IEnumerable var9_filter_elements, QName var10_create_qname, System.Collections.IEnumerable var11_filter_elements, QName var12_create_qname, System.Collections.IEnumerable var13_filter_elements, QName var14_create_qname, System.Collections.IEnumerable var15_filter_elements, QName var16_create_qname, System.Collections.IEnumerable var17_filter_elements, QName var18_create_qname, System.Collections.IEnumerable var19_filter_elements, QName var20_create_qname, System.Collections.IEnumerable var21_filter_elements, QName var22_create_qname, System.Collections.IEnumerable var23_filter_elements, QName var24_create_qname, System.Collections.IEnumerable var25_filter_elements, QName var26_create_qname, System.Collections.IEnumerable var27_filter_elements, QName var28_create_qname, System.Collections.IEnumerable var29_filter_elements, QName var30_create_qname, System.Collections.IEnumerable var31_filter_elements, QName var32_create_qname, System.Collections.IEnumerable var33_filter_elements, QName var34_create_qname, System.Collections.IEnumerable var35_filter_elements, QName var36_create_qname, System.Collections.IEnumerable var37_filter_elements, QName var38_create_qname, System.Collections.IEnumerable var39_filter_elements, QName var40_create_qname, System.Collections.IEnumerable var41_filter_elements, QName var42_create_qname, System.Collections.IEnumerable var43_filter_elements, QName var44_create_qname, System.Collections.IEnumerable var45_filter_elements, QName var46_create_qname, System.Collections.IEnumerable var47_filter_elements, QName var48_create_qname, System.Collections.IEnumerable var49_filter_elements, QName var50_create_qname, System.Collections.IEnumerable var51_filter_elements, QName var52_create_qname, System.Collections.IEnumerable var53_filter_elements, QName var54_create_qname, System.Collections.IEnumerable var55_filter_elements, QName var56_create_qname)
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
					this.var45_filter_elements = var45_filter_elements;
					this.var46_create_qname = var46_create_qname;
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
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				/// <summary>
				/// States run from 1 up to 82 in steps of 3, one per flag, and then 0. The gaps
				/// between the numbers are just labels.
				/// </summary>
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq10_seq_ closure;
					
					public Enumerator(seq10_seq_ closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1:
									state = 4;
									// With no Administration element, processing moves on to the
									// next flag in the same call. Every later state follows the
									// same pattern.
									if (!Functions.Exists(closure.var1_filter_elements))
									{
										state = 4;
										goto case 4;
									}
									
									// The comparison is an ordinal, case-sensitive string match,
									// and the boolean is written through BooleanToString. Every
									// later flag uses the same conversion.
									current = Functions.CreateElement(closure.var2_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var1_filter_elements)) == "YES")));
									pos++;
									return true;
								case 4:
									state = 7;
									if (!Functions.Exists(closure.var3_filter_elements))
									{
										state = 7;
										goto case 7;
									}
									
									current = Functions.CreateElement(closure.var4_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var3_filter_elements)) == "YES")));
									pos++;
									return true;
								case 7:
									state = 10;
									if (!Functions.Exists(closure.var5_filter_elements))
									{
										state = 10;
										goto case 10;
									}
									
									current = Functions.CreateElement(closure.var6_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var5_filter_elements)) == "YES")));
									pos++;
									return true;
								case 10:
									state = 13;
									if (!Functions.Exists(closure.var7_filter_elements))
									{
										state = 13;
										goto case 13;
									}
									
									current = Functions.CreateElement(closure.var8_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var7_filter_elements)) == "YES")));
									pos++;
									return true;
								case 13:
									state = 16;
									if (!Functions.Exists(closure.var9_filter_elements))
									{
										state = 16;
										goto case 16;
									}
									
									current = Functions.CreateElement(closure.var10_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var9_filter_elements)) == "YES")));
									pos++;
									return true;
								case 16:
									state = 19;
									if (!Functions.Exists(closure.var11_filter_elements))
									{
										state = 19;
										goto case 19;
									}
									
									current = Functions.CreateElement(closure.var12_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var11_filter_elements)) == "YES")));
									pos++;
									return true;
								case 19:
									state = 22;
									if (!Functions.Exists(closure.var13_filter_elements))
									{
										state = 22;
										goto case 22;
									}
									
									current = Functions.CreateElement(closure.var14_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var13_filter_elements)) == "YES")));
									pos++;
									return true;
								case 22:
									state = 25;
									if (!Functions.Exists(closure.var15_filter_elements))
									{
										state = 25;
										goto case 25;
									}
									
									current = Functions.CreateElement(closure.var16_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var15_filter_elements)) == "YES")));
									pos++;
									return true;
								case 25:
									state = 28;
									if (!Functions.Exists(closure.var17_filter_elements))
									{
										state = 28;
										goto case 28;
									}
									
									current = Functions.CreateElement(closure.var18_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var17_filter_elements)) == "YES")));
									pos++;
									return true;
								case 28:
									state = 31;
									if (!Functions.Exists(closure.var19_filter_elements))
									{
										state = 31;
										goto case 31;
									}
									
									current = Functions.CreateElement(closure.var20_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var19_filter_elements)) == "YES")));
									pos++;
									return true;
								case 31:
									state = 34;
									if (!Functions.Exists(closure.var21_filter_elements))
									{
										state = 34;
										goto case 34;
									}
									
									current = Functions.CreateElement(closure.var22_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var21_filter_elements)) == "YES")));
									pos++;
									return true;
								case 34:
									state = 37;
									if (!Functions.Exists(closure.var23_filter_elements))
									{
										state = 37;
										goto case 37;
									}
									
									current = Functions.CreateElement(closure.var24_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var23_filter_elements)) == "YES")));
									pos++;
									return true;
								case 37:
									state = 40;
									if (!Functions.Exists(closure.var25_filter_elements))
									{
										state = 40;
										goto case 40;
									}
									
									current = Functions.CreateElement(closure.var26_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var25_filter_elements)) == "YES")));
									pos++;
									return true;
								case 40:
									state = 43;
									if (!Functions.Exists(closure.var27_filter_elements))
									{
										state = 43;
										goto case 43;
									}
									
									current = Functions.CreateElement(closure.var28_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var27_filter_elements)) == "YES")));
									pos++;
									return true;
								case 43:
									state = 46;
									if (!Functions.Exists(closure.var29_filter_elements))
									{
										state = 46;
										goto case 46;
									}
									
									current = Functions.CreateElement(closure.var30_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var29_filter_elements)) == "YES")));
									pos++;
									return true;
								case 46:
									state = 49;
									if (!Functions.Exists(closure.var31_filter_elements))
									{
										state = 49;
										goto case 49;
									}
									
									current = Functions.CreateElement(closure.var32_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var31_filter_elements)) == "YES")));
									pos++;
									return true;
								case 49:
									state = 52;
									if (!Functions.Exists(closure.var33_filter_elements))
									{
										state = 52;
										goto case 52;
									}
									
									current = Functions.CreateElement(closure.var34_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var33_filter_elements)) == "YES")));
									pos++;
									return true;
								case 52:
									state = 55;
									if (!Functions.Exists(closure.var35_filter_elements))
									{
										state = 55;
										goto case 55;
									}
									
									current = Functions.CreateElement(closure.var36_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var35_filter_elements)) == "YES")));
									pos++;
									return true;
								case 55:
									state = 58;
									if (!Functions.Exists(closure.var37_filter_elements))
									{
										state = 58;
										goto case 58;
									}
									
									current = Functions.CreateElement(closure.var38_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var37_filter_elements)) == "YES")));
									pos++;
									return true;
								case 58:
									state = 61;
									if (!Functions.Exists(closure.var39_filter_elements))
									{
										state = 61;
										goto case 61;
									}
									
									current = Functions.CreateElement(closure.var40_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var39_filter_elements)) == "YES")));
									pos++;
									return true;
								case 61:
									state = 64;
									if (!Functions.Exists(closure.var41_filter_elements))
									{
										state = 64;
										goto case 64;
									}
									
									current = Functions.CreateElement(closure.var42_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var41_filter_elements)) == "YES")));
									pos++;
									return true;
								case 64:
									state = 67;
									if (!Functions.Exists(closure.var43_filter_elements))
									{
										state = 67;
										goto case 67;
									}
									
									current = Functions.CreateElement(closure.var44_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var43_filter_elements)) == "YES")));
									pos++;
									return true;
								case 67:
									state = 70;
									if (!Functions.Exists(closure.var45_filter_elements))
									{
										state = 70;
										goto case 70;
									}
									
									current = Functions.CreateElement(closure.var46_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var45_filter_elements)) == "YES")));
									pos++;
									return true;
								case 70:
									state = 73;
									if (!Functions.Exists(closure.var47_filter_elements))
									{
										state = 73;
										goto case 73;
									}
									
									current = Functions.CreateElement(closure.var48_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var47_filter_elements)) == "YES")));
									pos++;
									return true;
								case 73:
									state = 76;
									if (!Functions.Exists(closure.var49_filter_elements))
									{
										state = 76;
										goto case 76;
									}
									
									current = Functions.CreateElement(closure.var50_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var49_filter_elements)) == "YES")));
									pos++;
									return true;
								case 76:
									state = 79;
									if (!Functions.Exists(closure.var51_filter_elements))
									{
										state = 79;
										goto case 79;
									}
									
									current = Functions.CreateElement(closure.var52_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var51_filter_elements)) == "YES")));
									pos++;
									return true;
								case 79:
									state = 82;
									if (!Functions.Exists(closure.var53_filter_elements))
									{
										state = 82;
										goto case 82;
									}
									
									current = Functions.CreateElement(closure.var54_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var53_filter_elements)) == "YES")));
									pos++;
									return true;
								case 82:
									// Last flag. The state is set to 0 first, so the sequence ends
									// here either way.
									state = 0;
									if (!Functions.Exists(closure.var55_filter_elements))
									{
										state = 0;
										return false;
									}
									
									current = Functions.CreateElement(closure.var56_create_qname, Functions.Box(CoreTypes.BooleanToString(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var55_filter_elements)) == "YES")));
									pos++;
									return true;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
					}
				} 
			} 
		
		/// <summary>
		/// Bridges content: one Bridge element for each Bridge child of the first
		/// BridgeIdentification, each filled by seq12_seq_ with Number, On and Over.
		/// </summary>
		private class seq11_map_filter_elements : System.Collections.IEnumerable
			{
				QName var1_create_qname;
				System.Collections.IEnumerable var2_filter_elements;
			
				public seq11_map_filter_elements(QName var1_create_qname, System.Collections.IEnumerable var2_filter_elements)
				{
					this.var1_create_qname = var1_create_qname;
					this.var2_filter_elements = var2_filter_elements;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq11_map_filter_elements closure;
					
					/// <summary>
					/// Live enumerator over the Bridge children. It is null before the first
					/// MoveNext and after the end.
					/// </summary>
					private System.Collections.IEnumerator var3_filter_elements;
					private QName var4_create_qname;
					private QName var5_create_qname;
					private QName var6_create_qname;
					private System.Collections.IEnumerable var7_filter_elements;
					private System.Collections.IEnumerable var8_filter_elements;
					private System.Collections.IEnumerable var9_filter_elements;
					
					public Enumerator(seq11_map_filter_elements closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1: // Iteration start
									state = 2;
									// Takes the first element of the BridgeIdentification
									// sequence, which seq1_seq_ checked was non-empty before
									// building this object.
									var3_filter_elements = Functions.FilterElements(closure.var1_create_qname, (IMFNode)Functions.First(closure.var2_filter_elements)).GetEnumerator();
									goto case 2;
								case 2: // Iteration loop
									state = 2;
									if (!var3_filter_elements.MoveNext())
									{
										state = 3;
										goto case 3;
									}
									
									// Fresh QNames and filters for each Bridge, captured by the
									// seq12_seq_ built below, so each Bridge reads only its own
									// children.
									var4_create_qname = Functions.CreateQName("Number", "");
									
									var5_create_qname = Functions.CreateQName("Over", "");
									
									var6_create_qname = Functions.CreateQName("On", "");
									
									var7_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var5_create_qname, (IMFNode)var3_filter_elements.Current));
									
									var8_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var6_create_qname, (IMFNode)var3_filter_elements.Current));
									
									var9_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var4_create_qname, (IMFNode)var3_filter_elements.Current));
									
									// The output order is Number, On, Over, which differs from the
									// lookup order above.
									current = Functions.CreateElement(closure.var1_create_qname, new seq12_seq_(var9_filter_elements, var4_create_qname, var8_filter_elements, var6_create_qname, var7_filter_elements, var5_create_qname));
									pos++;
									return true;
								case 3: // Iteration end
									state = 0;
									// Ends the sequence and releases the Bridge enumerator.
									Altova.Mapforce.MFEnumerator.Dispose(var3_filter_elements);
									var3_filter_elements = null;
									return false;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
						Altova.Mapforce.MFEnumerator.Dispose(var3_filter_elements);
						var3_filter_elements = null;
					}
				} 
			} 
		
		/// <summary>
		/// Three optional text copies, in constructor order. Used for the Bridge content.
		/// </summary>
		private class seq12_seq_ : System.Collections.IEnumerable
			{
				System.Collections.IEnumerable var1_filter_elements;
				QName var2_create_qname;
				System.Collections.IEnumerable var3_filter_elements;
				QName var4_create_qname;
				System.Collections.IEnumerable var5_filter_elements;
				QName var6_create_qname;
			
				public seq12_seq_(System.Collections.IEnumerable var1_filter_elements, QName var2_create_qname, System.Collections.IEnumerable var3_filter_elements, QName var4_create_qname, System.Collections.IEnumerable var5_filter_elements, QName var6_create_qname)
				{
					this.var1_filter_elements = var1_filter_elements;
					this.var2_create_qname = var2_create_qname;
					this.var3_filter_elements = var3_filter_elements;
					this.var4_create_qname = var4_create_qname;
					this.var5_filter_elements = var5_filter_elements;
					this.var6_create_qname = var6_create_qname;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq12_seq_ closure;
					
					public Enumerator(seq12_seq_ closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1:
									state = 4;
									// With no Number, processing continues with On in the same
									// call.
									if (!Functions.Exists(closure.var1_filter_elements))
									{
										state = 4;
										goto case 4;
									}
									
									current = Functions.CreateElement(closure.var2_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var1_filter_elements))));
									pos++;
									return true;
								case 4:
									state = 7;
									if (!Functions.Exists(closure.var3_filter_elements))
									{
										state = 7;
										goto case 7;
									}
									
									current = Functions.CreateElement(closure.var4_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var3_filter_elements))));
									pos++;
									return true;
								case 7:
									state = 0;
									if (!Functions.Exists(closure.var5_filter_elements))
									{
										state = 0;
										return false;
									}
									
									current = Functions.CreateElement(closure.var6_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var5_filter_elements))));
									pos++;
									return true;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
					}
				} 
			} 
		
		/// <summary>
		/// Three optional text copies, in constructor order. Used for the Description content.
		/// </summary>
		private class seq13_seq_ : System.Collections.IEnumerable
			{
				System.Collections.IEnumerable var1_filter_elements;
				QName var2_create_qname;
				System.Collections.IEnumerable var3_filter_elements;
				QName var4_create_qname;
				System.Collections.IEnumerable var5_filter_elements;
				QName var6_create_qname;
			
				public seq13_seq_(System.Collections.IEnumerable var1_filter_elements, QName var2_create_qname, System.Collections.IEnumerable var3_filter_elements, QName var4_create_qname, System.Collections.IEnumerable var5_filter_elements, QName var6_create_qname)
				{
					this.var1_filter_elements = var1_filter_elements;
					this.var2_create_qname = var2_create_qname;
					this.var3_filter_elements = var3_filter_elements;
					this.var4_create_qname = var4_create_qname;
					this.var5_filter_elements = var5_filter_elements;
					this.var6_create_qname = var6_create_qname;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq13_seq_ closure;
					
					public Enumerator(seq13_seq_ closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1:
									state = 4;
									// With no General, processing continues with KeyWords in the
									// same call.
									if (!Functions.Exists(closure.var1_filter_elements))
									{
										state = 4;
										goto case 4;
									}
									
									current = Functions.CreateElement(closure.var2_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var1_filter_elements))));
									pos++;
									return true;
								case 4:
									state = 7;
									if (!Functions.Exists(closure.var3_filter_elements))
									{
										state = 7;
										goto case 7;
									}
									
									current = Functions.CreateElement(closure.var4_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var3_filter_elements))));
									pos++;
									return true;
								case 7:
									state = 0;
									if (!Functions.Exists(closure.var5_filter_elements))
									{
										state = 0;
										return false;
									}
									
									current = Functions.CreateElement(closure.var6_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var5_filter_elements))));
									pos++;
									return true;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
					}
				} 
			} 
		
		/// <summary>
		/// Management content in a fixed order: PELTELINManager when present, ProfessionalsOfRecord
		/// always, and ProjectBy when present.
		/// </summary>
		private class seq14_seq_ : System.Collections.IEnumerable
			{
				/// <summary>
				/// PELTELINManager children of the Management node.
				/// </summary>
				System.Collections.IEnumerable var1_filter_elements;
				QName var4_create_qname;
				/// <summary>
				/// Name of the repeated children collected under ProfessionalsOfRecord. It is used
				/// both to find and to name them.
				/// </summary>
				QName var5_create_qname;
				/// <summary>
				/// The Management source node itself, searched directly rather than through a
				/// filtered sequence.
				/// </summary>
				IMFNode var6_filter_elements;
				/// <summary>
				/// ProjectBy children. var11_create_qname is their output name.
				/// </summary>
				System.Collections.IEnumerable var7_filter_elements;
				QName var11_create_qname;
			
				public seq14_seq_(System.Collections.IEnumerable var1_filter_elements, QName var4_create_qname, QName var5_create_qname, IMFNode var6_filter_elements, System.Collections.IEnumerable var7_filter_elements, QName var11_create_qname)
				{
					this.var1_filter_elements = var1_filter_elements;
					this.var4_create_qname = var4_create_qname;
					this.var5_create_qname = var5_create_qname;
					this.var6_filter_elements = var6_filter_elements;
					this.var7_filter_elements = var7_filter_elements;
					this.var11_create_qname = var11_create_qname;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq14_seq_ closure;
					
					/// <summary>
					/// The first manager node and its xsi:nil attributes, followed by the first
					/// ProjectBy node with its Vendor and Firm children.
					/// </summary>
					private IMFNode var2_filter_elements;
					private System.Collections.IEnumerable var3_filter_attributes;
					private IMFNode var8_filter_elements;
					private System.Collections.IEnumerable var9_filter_elements;
					private System.Collections.IEnumerable var10_filter_elements;
					
					public Enumerator(seq14_seq_ closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1:
									state = 4;
									if (!Functions.Exists(closure.var1_filter_elements))
									{
										state = 4;
										goto case 4;
									}
									
									// Only the first PELTELINManager is read.
									var2_filter_elements = (IMFNode)Functions.First(closure.var1_filter_elements);
									
									// Looks for an xsi:nil attribute on the manager. The attribute
									// is matched by its namespace as well as its local name.
									var3_filter_attributes = new Functions.SequenceCache(Functions.FilterAttributes(Functions.CreateQName("nil", "http://www.w3.org/2001/XMLSchema-instance"), var2_filter_elements));
									
									// The manager element is always written when a PELTELINManager
									// exists. Its content depends on the nil check in
									// seq15_if_if_exists.
									current = Functions.CreateElement(closure.var4_create_qname, new seq15_if_if_exists(var3_filter_attributes, var2_filter_elements));
									pos++;
									return true;
								case 4:
									// State 4 has no existence check, so ProfessionalsOfRecord is
									// written even when there are no ProfessionalOfRecord
									// children, in which case it is empty.
									state = 5;
									
									current = Functions.CreateElement(Functions.CreateQName("ProfessionalsOfRecord", ""), new seq17_map_filter_elements(closure.var5_create_qname, closure.var6_filter_elements));
									pos++;
									return true;
								case 5:
									state = 0;
									if (!Functions.Exists(closure.var7_filter_elements))
									{
										state = 0;
										return false;
									}
									
									// Only the first ProjectBy is read. Its Firm and Vendor
									// children become FirmName and VendorNumber.
									var8_filter_elements = (IMFNode)Functions.First(closure.var7_filter_elements);
									
									var9_filter_elements = new Functions.SequenceCache(Functions.FilterElements(Functions.CreateQName("Vendor", ""), var8_filter_elements));
									
									var10_filter_elements = new Functions.SequenceCache(Functions.FilterElements(Functions.CreateQName("Firm", ""), var8_filter_elements));
									
									// seq19_seq_ takes Firm first, so FirmName comes before
									// VendorNumber.
									current = Functions.CreateElement(closure.var11_create_qname, new seq19_seq_(var10_filter_elements, var9_filter_elements));
									pos++;
									return true;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
					}
				} 
			} 
		
		/// <summary>
		/// Content of the manager element. It is empty when the xsi:nil attribute parses as true;
		/// otherwise it is the whole string value of the source manager element, as one text item.
		/// </summary>
		private class seq15_if_if_exists : System.Collections.IEnumerable
			{
				System.Collections.IEnumerable var1_filter_attributes;
				IMFNode var2_filter_elements;
			
				public seq15_if_if_exists(System.Collections.IEnumerable var1_filter_attributes, IMFNode var2_filter_elements)
				{
					this.var1_filter_attributes = var1_filter_attributes;
					this.var2_filter_elements = var2_filter_elements;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq15_if_if_exists closure;
					
					public Enumerator(seq15_if_if_exists closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1:
									state = 0;
									// seq16_if_exists always yields exactly one boolean, so First
									// never sees an empty sequence and the cast to bool holds. For
									// example, nil "true" ends the sequence with no content, while
									// a missing nil attribute goes on to state 2.
									if (!(bool)Functions.First(new seq16_if_exists(closure.var1_filter_attributes)))
									{
										state = 2;
										goto case 2;
									}
									
									// Reached only when nil is true. The state is already 0, so
									// later calls also return false.
									return false;
								case 2:
									state = 0;
									// The node's string value is written as text; the manager's
									// child elements are not copied as elements.
									current = CoreTypes.NodeToString(closure.var2_filter_elements);
									pos++;
									return true;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
					}
				} 
			} 
		
		/// <summary>
		/// A one-item sequence holding the parsed value of the first xsi:nil attribute, or false
		/// when there is none.
		/// </summary>
		private class seq16_if_exists : System.Collections.IEnumerable
			{
				System.Collections.IEnumerable var1_filter_attributes;
			
				public seq16_if_exists(System.Collections.IEnumerable var1_filter_attributes)
				{
					this.var1_filter_attributes = var1_filter_attributes;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq16_if_exists closure;
					
					public Enumerator(seq16_if_exists closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1:
									state = 0;
									if (!Functions.Exists(closure.var1_filter_attributes))
									{
										state = 2;
										goto case 2;
									}
									
									// Only the first attribute is parsed, through ParseBoolean.
									current = CoreTypes.ParseBoolean(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var1_filter_attributes)));
									pos++;
									return true;
								case 2:
									state = 0;
									// The default is also produced by ParseBoolean, so both
									// branches yield the same type.
									current = CoreTypes.ParseBoolean("false");
									pos++;
									return true;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
					}
				} 
			} 
		
		/// <summary>
		/// For each ProfessionalOfRecord child of the Management node, yields a
		/// ProfessionalOfRecord element containing Name and AreaOfResponsibility.
		/// </summary>
		private class seq17_map_filter_elements : System.Collections.IEnumerable
			{
				QName var1_create_qname;
				IMFNode var2_filter_elements;
			
				public seq17_map_filter_elements(QName var1_create_qname, IMFNode var2_filter_elements)
				{
					this.var1_create_qname = var1_create_qname;
					this.var2_filter_elements = var2_filter_elements;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq17_map_filter_elements closure;
					
					/// <summary>
					/// Live enumerator over the ProfessionalOfRecord children. It is null before
					/// the first MoveNext and after the end.
					/// </summary>
					private System.Collections.IEnumerator var3_filter_elements;
					private QName var4_create_qname;
					private QName var5_create_qname;
					private System.Collections.IEnumerable var6_filter_elements;
					private System.Collections.IEnumerable var7_filter_elements;
					
					public Enumerator(seq17_map_filter_elements closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1: // Iteration start
									state = 2;
									// Searches the Management node directly, because seq14_seq_
									// passes the node rather than a sequence, so no First or
									// emptiness check is involved.
									var3_filter_elements = Functions.FilterElements(closure.var1_create_qname, closure.var2_filter_elements).GetEnumerator();
									goto case 2;
								case 2: // Iteration loop
									state = 2;
									if (!var3_filter_elements.MoveNext())
									{
										state = 3;
										goto case 3;
									}
									
									// Fresh QNames and filters for each ProfessionalOfRecord,
									// captured by the seq18_seq_ built below.
									var4_create_qname = Functions.CreateQName("Name", "");
									
									var5_create_qname = Functions.CreateQName("AreaOfResponsibility", "");
									
									var6_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var5_create_qname, (IMFNode)var3_filter_elements.Current));
									
									var7_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var4_create_qname, (IMFNode)var3_filter_elements.Current));
									
									// Name comes before AreaOfResponsibility in the output.
									current = Functions.CreateElement(closure.var1_create_qname, new seq18_seq_(var7_filter_elements, var4_create_qname, var6_filter_elements, var5_create_qname));
									pos++;
									return true;
								case 3: // Iteration end
									state = 0;
									// Ends the sequence and releases the child enumerator.
									Altova.Mapforce.MFEnumerator.Dispose(var3_filter_elements);
									var3_filter_elements = null;
									return false;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
						Altova.Mapforce.MFEnumerator.Dispose(var3_filter_elements);
						var3_filter_elements = null;
					}
				} 
			} 
		
		/// <summary>
		/// Two optional text copies, in constructor order. Used for each ProfessionalOfRecord.
		/// </summary>
		private class seq18_seq_ : System.Collections.IEnumerable
			{
				System.Collections.IEnumerable var1_filter_elements;
				QName var2_create_qname;
				System.Collections.IEnumerable var3_filter_elements;
				QName var4_create_qname;
			
				public seq18_seq_(System.Collections.IEnumerable var1_filter_elements, QName var2_create_qname, System.Collections.IEnumerable var3_filter_elements, QName var4_create_qname)
				{
					this.var1_filter_elements = var1_filter_elements;
					this.var2_create_qname = var2_create_qname;
					this.var3_filter_elements = var3_filter_elements;
					this.var4_create_qname = var4_create_qname;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq18_seq_ closure;
					
					public Enumerator(seq18_seq_ closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1:
									state = 4;
									// With no Name, processing continues with AreaOfResponsibility
									// in the same call.
									if (!Functions.Exists(closure.var1_filter_elements))
									{
										state = 4;
										goto case 4;
									}
									
									current = Functions.CreateElement(closure.var2_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var1_filter_elements))));
									pos++;
									return true;
								case 4:
									state = 0;
									if (!Functions.Exists(closure.var3_filter_elements))
									{
										state = 0;
										return false;
									}
									
									current = Functions.CreateElement(closure.var4_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var3_filter_elements))));
									pos++;
									return true;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
					}
				} 
			} 
		
		/// <summary>
		/// ProjectBy content: FirmName from Firm and VendorNumber from Vendor. Each takes the text
		/// of the first match and is written only if present.
		/// </summary>
		private class seq19_seq_ : System.Collections.IEnumerable
			{
				System.Collections.IEnumerable var1_filter_elements;
				System.Collections.IEnumerable var2_filter_elements;
			
				public seq19_seq_(System.Collections.IEnumerable var1_filter_elements, System.Collections.IEnumerable var2_filter_elements)
				{
					this.var1_filter_elements = var1_filter_elements;
					this.var2_filter_elements = var2_filter_elements;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq19_seq_ closure;
					
					public Enumerator(seq19_seq_ closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1:
									state = 4;
									// With no Firm, processing continues with Vendor in the same
									// call.
									if (!Functions.Exists(closure.var1_filter_elements))
									{
										state = 4;
										goto case 4;
									}
									
									current = Functions.CreateElement(Functions.CreateQName("FirmName", ""), Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var1_filter_elements))));
									pos++;
									return true;
								case 4:
									state = 0;
									if (!Functions.Exists(closure.var2_filter_elements))
									{
										state = 0;
										return false;
									}
									
									current = Functions.CreateElement(Functions.CreateQName("VendorNumber", ""), Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var2_filter_elements))));
									pos++;
									return true;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
					}
				} 
			} 
		
		/// <summary>
		/// LocationAddress content: one Address element for each Address child of the first
		/// LocationAddress, each filled by seq21_seq_.
		/// </summary>
		private class seq20_map_filter_elements : System.Collections.IEnumerable
			{
				QName var1_create_qname;
				System.Collections.IEnumerable var2_filter_elements;
			
				public seq20_map_filter_elements(QName var1_create_qname, System.Collections.IEnumerable var2_filter_elements)
				{
					this.var1_create_qname = var1_create_qname;
					this.var2_filter_elements = var2_filter_elements;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq20_map_filter_elements closure;
					
					/// <summary>
					/// Live enumerator over the Address children. It is null before the first
					/// MoveNext and after the end.
					/// </summary>
					private System.Collections.IEnumerator var3_filter_elements;
					private QName var4_create_qname;
					private QName var5_create_qname;
					private QName var6_create_qname;
					private QName var7_create_qname;
					private QName var8_create_qname;
					private QName var9_create_qname;
					private QName var10_create_qname;
					private System.Collections.IEnumerable var11_filter_elements;
					private System.Collections.IEnumerable var12_filter_elements;
					private System.Collections.IEnumerable var13_filter_elements;
					private System.Collections.IEnumerable var14_filter_elements;
					private System.Collections.IEnumerable var15_filter_elements;
					private System.Collections.IEnumerable var16_filter_elements;
					private System.Collections.IEnumerable var17_filter_elements;
					
					public Enumerator(seq20_map_filter_elements closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1: // Iteration start
									state = 2;
									// Takes the first element of the LocationAddress sequence,
									// which seq1_seq_ checked before building this object.
									var3_filter_elements = Functions.FilterElements(closure.var1_create_qname, (IMFNode)Functions.First(closure.var2_filter_elements)).GetEnumerator();
									goto case 2;
								case 2: // Iteration loop
									state = 2;
									if (!var3_filter_elements.MoveNext())
									{
										state = 3;
										goto case 3;
									}
									
									// Seven QNames and filters are built for each Address. They
									// are fresh every time because seq21_seq_ keeps the references
									// it is given.
									var4_create_qname = Functions.CreateQName("ZipCode", "");
									
									var5_create_qname = Functions.CreateQName("City", "");
									
									var6_create_qname = Functions.CreateQName("Address3", "");
									
									var7_create_qname = Functions.CreateQName("State", "");
									
									var8_create_qname = Functions.CreateQName("County", "");
									
									var9_create_qname = Functions.CreateQName("Address2", "");
									
									var10_create_qname = Functions.CreateQName("Address1", "");
									
									var11_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var4_create_qname, (IMFNode)var3_filter_elements.Current));
									
									var12_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var7_create_qname, (IMFNode)var3_filter_elements.Current));
									
									var13_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var10_create_qname, (IMFNode)var3_filter_elements.Current));
									
									var14_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var5_create_qname, (IMFNode)var3_filter_elements.Current));
									
									var15_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var9_create_qname, (IMFNode)var3_filter_elements.Current));
									
									var16_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var6_create_qname, (IMFNode)var3_filter_elements.Current));
									
									var17_filter_elements = new Functions.SequenceCache(Functions.FilterElements(var8_create_qname, (IMFNode)var3_filter_elements.Current));
									
									// The output order Address1, Address2, Address3, City, County,
									// State, ZipCode is set by the pairs passed here.
									current = Functions.CreateElement(closure.var1_create_qname, new seq21_seq_(var13_filter_elements, var10_create_qname, var15_filter_elements, var9_create_qname, var16_filter_elements, var6_create_qname, var14_filter_elements, var5_create_qname, var17_filter_elements, var8_create_qname, var12_filter_elements, var7_create_qname, var11_filter_elements, var4_create_qname));
									pos++;
									return true;
								case 3: // Iteration end
									state = 0;
									// Ends the sequence and releases the Address enumerator.
									Altova.Mapforce.MFEnumerator.Dispose(var3_filter_elements);
									var3_filter_elements = null;
									return false;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
						Altova.Mapforce.MFEnumerator.Dispose(var3_filter_elements);
						var3_filter_elements = null;
					}
				} 
			} 
		
		/// <summary>
		/// Seven optional text copies, in constructor order, used for each Address. County is
		/// copied as plain text here, unlike the County of a Segment, which is normalised and
		/// looked up.
		/// </summary>
		private class seq21_seq_ : System.Collections.IEnumerable
			{
				System.Collections.IEnumerable var1_filter_elements;
				QName var2_create_qname;
				System.Collections.IEnumerable var3_filter_elements;
				QName var4_create_qname;
				System.Collections.IEnumerable var5_filter_elements;
				QName var6_create_qname;
				System.Collections.IEnumerable var7_filter_elements;
				QName var8_create_qname;
				System.Collections.IEnumerable var9_filter_elements;
				QName var10_create_qname;
				System.Collections.IEnumerable var11_filter_elements;
				QName var12_create_qname;
				System.Collections.IEnumerable var13_filter_elements;
				QName var14_create_qname;
			
				public seq21_seq_(System.Collections.IEnumerable var1_filter_elements, QName var2_create_qname, System.Collections.IEnumerable var3_filter_elements, QName var4_create_qname, System.Collections.IEnumerable var5_filter_elements, QName var6_create_qname, System.Collections.IEnumerable var7_filter_elements, QName var8_create_qname, System.Collections.IEnumerable var9_filter_elements, QName var10_create_qname, System.Collections.IEnumerable var11_filter_elements, QName var12_create_qname, System.Collections.IEnumerable var13_filter_elements, QName var14_create_qname)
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
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private seq21_seq_ closure;
					
					public Enumerator(seq21_seq_ closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1:
									state = 4;
									// With no Address1, processing continues with Address2 in the
									// same call. Each later state skips its element the same way.
									if (!Functions.Exists(closure.var1_filter_elements))
									{
										state = 4;
										goto case 4;
									}
									
									current = Functions.CreateElement(closure.var2_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var1_filter_elements))));
									pos++;
									return true;
								case 4:
									state = 7;
									if (!Functions.Exists(closure.var3_filter_elements))
									{
										state = 7;
										goto case 7;
									}
									
									current = Functions.CreateElement(closure.var4_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var3_filter_elements))));
									pos++;
									return true;
								case 7:
									state = 10;
									if (!Functions.Exists(closure.var5_filter_elements))
									{
										state = 10;
										goto case 10;
									}
									
									current = Functions.CreateElement(closure.var6_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var5_filter_elements))));
									pos++;
									return true;
								case 10:
									state = 13;
									if (!Functions.Exists(closure.var7_filter_elements))
									{
										state = 13;
										goto case 13;
									}
									
									current = Functions.CreateElement(closure.var8_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var7_filter_elements))));
									pos++;
									return true;
								case 13:
									state = 16;
									if (!Functions.Exists(closure.var9_filter_elements))
									{
										state = 16;
										goto case 16;
									}
									
									current = Functions.CreateElement(closure.var10_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var9_filter_elements))));
									pos++;
									return true;
								case 16:
									state = 19;
									if (!Functions.Exists(closure.var11_filter_elements))
									{
										state = 19;
										goto case 19;
									}
									
									current = Functions.CreateElement(closure.var12_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var11_filter_elements))));
									pos++;
									return true;
								case 19:
									// Last state: ZipCode. The state is set to 0 first, so the
									// sequence ends here either way.
									state = 0;
									if (!Functions.Exists(closure.var13_filter_elements))
									{
										state = 0;
										return false;
									}
									
									current = Functions.CreateElement(closure.var14_create_qname, Functions.Box(CoreTypes.NodeToString((IMFNode)Functions.First(closure.var13_filter_elements))));
									pos++;
									return true;
								default: break;
							}
						}
			
						return false;
					}
					
					public void Dispose()
					{
					}
				} 
			} 
		
		/// <summary>
		/// Yields each item of a main sequence over the same source node, one at a time. Run writes
		/// main directly, so this type repeats main's output through an extra enumerator.
		/// </summary>
		private class Outer : System.Collections.IEnumerable
			{
				IMFNode var1_instance_ProjectID321;
			
				public Outer(IMFNode var1_instance_ProjectID321)
				{
					this.var1_instance_ProjectID321 = var1_instance_ProjectID321;
				}
			
				public System.Collections.IEnumerator GetEnumerator()
				{
					return new Enumerator(this);
				}
			
				class Enumerator : IMFEnumerator
				{
					private object current;
					private int state;
					private int pos;
					private Outer closure;
					
					/// <summary>
					/// Enumerator of the inner main sequence. It is opened in state 1 and disposed
					/// at the end or in Dispose.
					/// </summary>
					private System.Collections.IEnumerator var2_create_element;
					
					public Enumerator(Outer closure)
					{
						this.closure = closure;
						this.state = 1;
					}
			
					public void Reset()
					{
						this.state = 0;
						this.pos = 0;
					}
					
					public int Position
					{
						get { return this.pos; }
					}
			
					public object Current
					{
						get { return current; }
					}
			
					public bool MoveNext()
					{
						while (state != 0)
						{
							switch (state)
							{
								case 1: // Iteration start
									state = 2;
									// A new main is built from the stored source node on each
									// pass, so the root element is produced afresh.
									var2_create_element = new main(closure.var1_instance_ProjectID321).GetEnumerator();
									goto case 2;
								case 2: // Iteration loop
									state = 2;
									if (!var2_create_element.MoveNext())
									{
										state = 3;
										goto case 3;
									}
									
									// Forwards the inner item unchanged. Position counts the
									// forwarded items.
									current = var2_create_element.Current;
									pos++;
									return true;
								case 3: // Iteration end
									state = 0;
									// Ends the sequence and releases the inner enumerator.
									Altova.Mapforce.MFEnumerator.Dispose(var2_create_element);
									var2_create_element = null;
									return false;
								default: break;
							}
						}
			
						return false;
					}
					
					/// <summary>
					/// Releases the inner enumerator when enumeration stops before the end.
					/// </summary>
					public void Dispose()
					{
						Altova.Mapforce.MFEnumerator.Dispose(var2_create_element);
						var2_create_element = null;
					}
				} 
			} 
		
	}

#pragma warning restore 183
}
