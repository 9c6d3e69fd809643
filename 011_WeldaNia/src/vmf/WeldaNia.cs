/*
 * Turns short codes into display labels and reshapes an XML node's children into MapForce result
 * sequences. Each vmf class fills a static Hashtable once in its static constructor, and its
 * Create returns a one-item sequence holding the label for the given key. The two vmf classes
 * differ only on a missing key: the first yields "Unauthorized Type" and the second yields an
 * empty sequence. tbf1_ wraps an input node in a lazy sequence whose enumerator is a state machine
 * over that node's children. That enumerator rebuilds Name and AreaOfResponsibility elements from
 * their string values, using the two helper sequences, and passes other non-text, non-element
 * children through unchanged.
 */
namespace vmf
{
	public class vmf1_inputtoresult : Altova.TraceProvider
	{
		/// <summary>
		/// Filled only by the static constructor, so every Create call sees the complete table;
		/// keys are compared as ordinary case-sensitive strings, so "a" does not find "A".
		/// </summary>
		private static System.Collections.Hashtable hash = new System.Collections.Hashtable();
		
		public static System.Collections.IEnumerable Create(string var1_input)
		{
			// The Hashtable indexer returns null for an absent key rather than throwing, which is
			// what the null test below relies on; a null key itself throws ArgumentNullException.
			object hashed_object = hash[var1_input];
			if (hashed_object != null)
			{
				return new Altova.Mapforce.MFSingletonSequence(hashed_object);
			}
			// Unknown codes still produce exactly one item, the fixed text "Unauthorized Type";
			// for example "C" has no entry, so it maps to that text.
			return new Altova.Mapforce.MFSingletonSequence("Unauthorized Type");
		}
		
		/// <summary>
		/// Runs once, before the first Create call, so the lookup never sees a partly filled table;
		/// for example "A" yields "A: STATEWIDE".
		/// </summary>
		static vmf1_inputtoresult()
		{
			hash["A"] = "A: STATEWIDE";
			hash["B"] = "B: DISTRICT WIDE";
			hash["D"] = "D: DEFENSE ACCESS";
			hash["E"] = "E: EMERGENCY RELIEF";
			hash["F"] = "F: FOREST HIGHWAYS";
			hash["G"] = "G: SUPPORTIVE SERVICES (SSM)";
			hash["H"] = "H: HPR-HWY RESEARCH";
			hash["I"] = "I: INTERSTATE";
			hash["J"] = "J: RAIL PROCT.DEVICES (SP)";
			hash["K"] = "K: RAIL SAFETY (SR)";
			hash["L"] = "L: PAVEMENT MARKINGS";
			hash["M"] = "M: METRO PLANNING (PL)";
			hash["N"] = "N: NATIONAL HIGHWAYS (NH)";
			hash["O"] = "O: SAFETY OFF SYSTEMS";
			hash["P"] = "P: PRIMARY";
			hash["Q"] = "Q: ROADSIDE OBSTACLES";
			hash["R"] = "R: DEMOS";
			hash["S"] = "S: SECONDARY";
			hash["T"] = "T: RR-HWY. X-ING OFF-SYSTEM";
			hash["U"] = "U: URBAN";
			hash["V"] = "V: HIGH HAZARD SAFETY";
			hash["W"] = "W: STP";
			hash["X"] = "X: SAFETY-ISTEA\\TEA21 HWY ACT";
			hash["Y"] = "Y: DEMOS TURNPIKE";
			hash["Z"] = "Z: DELETED";
		}
		
		public vmf1_inputtoresult()
		{
		}
		
		private class Main : System.Collections.IEnumerable
		{
			private string var1_input;
			
			public Main(string var1_input)
			{
				this.var1_input = var1_input;
			}
			
			public System.Collections.IEnumerator GetEnumerator()
			{
				return Altova.Mapforce.MFEmptySequence.Instance.GetEnumerator();
			}
		}
	}
}

namespace vmf
{
	public class vmf2_inputtoresult : Altova.TraceProvider
	{
		private static System.Collections.Hashtable hash = new System.Collections.Hashtable();
		
		/// <summary>
		/// Same lookup as vmf1_inputtoresult.Create, for example "01" gives a one-item sequence
		/// holding "Charlotte".
		/// </summary>
		public static System.Collections.IEnumerable Create(string var1_input)
		{
			object hashed_object = hash[var1_input];
			if (hashed_object != null)
			{
				return new Altova.Mapforce.MFSingletonSequence(hashed_object);
			}
			// Here a missing code yields no item at all, so a caller mapping this result into a
			// target produces nothing for that code instead of a placeholder.
			return Altova.Mapforce.MFEmptySequence.Instance;
		}
		
		static vmf2_inputtoresult()
		{
			hash["01"] = "Charlotte";
			hash["02"] = "Citrus";
			hash["03"] = "Collier";
			hash["04"] = "DeSoto";
			hash["05"] = "Glades";
			hash["06"] = "Hardee";
			hash["07"] = "Hendry";
			hash["08"] = "Hernando";
			hash["09"] = "Highlands";
			hash["10"] = "Hillsborough";
			hash["11"] = "Lake";
			hash["12"] = "Lee";
			hash["13"] = "Manatee";
			hash["14"] = "Pasco";
			hash["15"] = "Pinellas";
			hash["16"] = "Polk";
			hash["17"] = "Sarasota";
			hash["18"] = "Sumter";
			// The codes are not contiguous, so values such as "19" through "25" are absent and
			// fall to the empty-sequence branch.
			hash["26"] = "Alachua";
			hash["27"] = "Baker";
			hash["28"] = "Bradford";
			hash["29"] = "Columbia";
			hash["30"] = "Dixie";
			hash["31"] = "Gilchrist";
			hash["32"] = "Hamilton";
			hash["33"] = "Lafayette";
			hash["34"] = "Levy";
			hash["35"] = "Madison";
			hash["36"] = "Marion";
			hash["37"] = "Suwannee";
			hash["38"] = "Taylor";
			hash["39"] = "Union";
			hash["46"] = "Bay";
			hash["47"] = "Calhoun";
			hash["48"] = "Escambia";
			hash["49"] = "Franklin";
			hash["50"] = "Gadsden";
			hash["51"] = "Gulf";
			hash["52"] = "Holmes";
			hash["53"] = "Jackson";
			hash["54"] = "Jefferson";
			hash["55"] = "Leon";
			hash["56"] = "Liberty";
			hash["57"] = "Okaloosa";
			hash["58"] = "Santa Rosa";
			hash["59"] = "Wakulla";
			hash["60"] = "Walton";
			hash["61"] = "Washington";
			hash["70"] = "Brevard";
			hash["71"] = "Clay";
			hash["72"] = "Duval";
			hash["73"] = "Flagler";
			hash["74"] = "Nassau";
			hash["75"] = "Orange";
			hash["76"] = "Putnam";
			hash["77"] = "Seminole";
			hash["78"] = "St. Johns";
			hash["79"] = "Volusia";
			hash["88"] = "Indian River";
			// The order in which entries are added does not matter to the lookup; "88" being set
			// before "86" changes nothing.
			hash["86"] = "Broward";
			hash["87"] = "Miami-Dade";
			hash["89"] = "Martin";
			hash["90"] = "Monroe";
			hash["91"] = "Okeechobee";
			hash["92"] = "Osceola";
			hash["93"] = "Palm Beach";
			hash["94"] = "St.Lucie";
		}
		
		public vmf2_inputtoresult()
		{
		}
		
		private class Main : System.Collections.IEnumerable
		{
			private string var1_input;
			
			public Main(string var1_input)
			{
				this.var1_input = var1_input;
			}
			
			public System.Collections.IEnumerator GetEnumerator()
			{
				return Altova.Mapforce.MFEmptySequence.Instance.GetEnumerator();
			}
		}
	}
}

namespace tbf
{
	public class tbf1_ : Altova.TraceProvider
	{
		/// <summary>
		/// Builds nothing up front; the child scan starts only when a caller enumerates the
		/// returned sequence.
		/// </summary>
		public static System.Collections.IEnumerable Create(Altova.Mapforce.IMFNode var1_input)
		{
			return new main(var1_input);
		}
		
		private class main : System.Collections.IEnumerable
		{
			private Altova.Mapforce.IMFNode var1_input;
			
			public main(Altova.Mapforce.IMFNode var1_input)
			{
				this.var1_input = var1_input;
			}
			
			public System.Collections.IEnumerator GetEnumerator()
			{
				return new Enumerator(this);
			}
			
			private class Enumerator : Altova.Mapforce.IMFEnumerator
			{
				private object current;
				private int pos = 0;
				/// <summary>
				/// Starts at 2 so the first MoveNext opens the child enumerator; state 0 means
				/// finished, and the while loop exits on it.
				/// </summary>
				private int state = 2;
				
				#region Initialization
				
				private main closure;
				/// <summary>
				/// Live enumerator over the input node's children, shared by all states; it is
				/// released at end of iteration or in Dispose.
				/// </summary>
				private System.Collections.IEnumerator var2_select_children;
				
				public Enumerator(main closure)
				{
					this.closure = closure;
				}
				
				public void Reset()
				{
					state = 0;
					pos = 0;
				}
				
				public int Position
				{
					get
					{
						return pos;
					}
				}
				
				public object Current
				{
					get
					{
						return current;
					}
				}
				#endregion
				
				#region Enumeration
				
				/// <summary>
				/// Each call runs states until one yields an item or the children run out. A child
				/// element visits state 6 (Name test) and then state 12 (AreaOfResponsibility test)
				/// before state 3 advances to the next child, so each child yields at most one
				/// rebuilt element.
				/// </summary>
				public bool MoveNext()
				{
					while (state != 0)
					{
						switch (state)
						{
						case 2:
							// "Invoke filter-step: select-children"
							state = 3; // "Iteration-Start-State"
							var2_select_children = Altova.Functions.Core.SelectChildren(closure.var1_input).GetEnumerator();
							break;
						case 3:
							// "Iterate"
							state = 6; // "Test-State"
							// Text children skip the node-kind test in state 5 and go straight to
							// the name tests in state 6; all other nodes go to state 5.
							if (!var2_select_children.MoveNext())
							{
								state = 4; // "Iteration-End-State"
							}
							else if (((Altova.Mapforce.IMFNode)(var2_select_children.Current)).NodeKind != Altova.Mapforce.MFNodeKind.Text)
							{
								state = 5; // Next-Choices-State
							}
							break;
						case 4:
							// "Iteration-End-State"
							state = 0; // "Uninitialized state"
							// Releases the child enumerator as soon as the scan ends, so it is not
							// held open until Dispose.
							if (!(var2_select_children == null))
							{
								Altova.Mapforce.MFEnumerator.Dispose(var2_select_children);
								var2_select_children = null;
							}
							return false;
						case 5:
							// "Test em:node-kind"
							state = 6; // "Test-State"
							// Elements continue to the name tests, while any other node kind goes
							// to state 7, which yields the node as-is.
							if (((Altova.Mapforce.IMFNode)(var2_select_children.Current)).NodeKind != Altova.Mapforce.MFNodeKind.Element)
							{
								state = 7; // "Copy-Continue-State"
							}
							break;
						case 6:
							// "Copy node"
							state = 12; // "Sequence-Next-State"
							// For a child such as <Name>Lee</Name>, this creates a new Name
							// element whose content is "Lee", the first item of seq1_seq_, and
							// Position becomes 1 after the first yield.
							if (Altova.Functions.Core.NodeNameEqual(Altova.Functions.Core.CreateQName("Name", ""), (Altova.Mapforce.IMFNode)(var2_select_children.Current)))
							{
								// "Copy element node"
								current = Altova.Functions.Core.CreateElement(Altova.Functions.Core.NodeName(((Altova.Mapforce.IMFNode)(var2_select_children.Current))), Altova.Functions.Core.Box((string)Altova.Functions.Core.First(new seq1_seq_(((Altova.Mapforce.IMFNode)(var2_select_children.Current))))));
								pos++;
								return true;
							}
							break;
						case 7:
							// "Invoke filter-step: select-children"
							state = 6; // "Test-State"
							// After yielding the node unchanged, the machine still goes on through
							// the name tests in states 6 and 12 for that same child.
							current = var2_select_children.Current;
							pos++;
							return true;
						case 12:
							// "Sequence-Next-State"
							state = 3; // "Iteration-Start-State"
							// Same rebuild as the Name case, but it uses seq2_seq_ and returns to
							// state 3 afterwards so that the next call moves to the next child.
							if (Altova.Functions.Core.NodeNameEqual(Altova.Functions.Core.CreateQName("AreaOfResponsibility", ""), (Altova.Mapforce.IMFNode)(var2_select_children.Current)))
							{
								// "Copy element node"
								current = Altova.Functions.Core.CreateElement(Altova.Functions.Core.NodeName(((Altova.Mapforce.IMFNode)(var2_select_children.Current))), Altova.Functions.Core.Box((string)Altova.Functions.Core.First(new seq2_seq_(((Altova.Mapforce.IMFNode)(var2_select_children.Current))))));
								pos++;
								return true;
							}
							break;
						default:
							break;
						}
					}
					return false;
				}
				
				/// <summary>
				/// Lets a caller who stops early release the child enumerator; the null check makes
				/// a second call harmless.
				/// </summary>
				public void Dispose()
				{
					if (!(var2_select_children == null))
					{
						Altova.Mapforce.MFEnumerator.Dispose(var2_select_children);
						var2_select_children = null;
					}
				}
				#endregion
			}
		}
		
		/// <summary>
		/// One-item sequence holding the string value of the node it is given; the enumerator takes
		/// its First to fill the rebuilt Name element.
		/// </summary>
		private class seq1_seq_ : System.Collections.IEnumerable
		{
			private Altova.Mapforce.IMFNode var1_current;
			
			public seq1_seq_(Altova.Mapforce.IMFNode var1_current)
			{
				this.var1_current = var1_current;
			}
			
			public System.Collections.IEnumerator GetEnumerator()
			{
				return new Enumerator(this);
			}
			
			private class Enumerator : Altova.Mapforce.IMFEnumerator
			{
				private object current;
				private int pos = 0;
				/// <summary>
				/// Begins in state 1, which yields one item and then moves to 0, so a second
				/// MoveNext returns false.
				/// </summary>
				private int state = 1;
				
				#region Initialization
				
				private seq1_seq_ closure;
				
				public Enumerator(seq1_seq_ closure)
				{
					this.closure = closure;
				}
				
				public void Reset()
				{
					state = 0;
					pos = 0;
				}
				
				public int Position
				{
					get
					{
						return pos;
					}
				}
				
				public object Current
				{
					get
					{
						return current;
					}
				}
				#endregion
				
				#region Enumeration
				
				public bool MoveNext()
				{
					while (state != 0)
					{
						switch (state)
						{
						// "Sequence-Next-State"
						case 1:
							// "Value-Of: eval"
							state = 0; // "Uninitialized state"
							// "Value-Of: eval" - select="current()/text()"
							current = Altova.CoreTypes.NodeToString(closure.var1_current);
							// Position counts yielded items, so it reads 1 after the single value.
							pos++;
							return true;
						}
					}
					return false;
				}
				
				public void Dispose()
				{
				}
				#endregion
			}
		}
		
		/// <summary>
		/// Identical in behavior to seq1_seq_; it supplies the content for rebuilt
		/// AreaOfResponsibility elements.
		/// </summary>
		private class seq2_seq_ : System.Collections.IEnumerable
		{
			private Altova.Mapforce.IMFNode var1_current;
			
			public seq2_seq_(Altova.Mapforce.IMFNode var1_current)
			{
				this.var1_current = var1_current;
			}
			
			public System.Collections.IEnumerator GetEnumerator()
			{
				return new Enumerator(this);
			}
			
			private class Enumerator : Altova.Mapforce.IMFEnumerator
			{
				private object current;
				private int pos = 0;
				private int state = 1;
				
				#region Initialization
				
				private seq2_seq_ closure;
				
				public Enumerator(seq2_seq_ closure)
				{
					this.closure = closure;
				}
				
				public void Reset()
				{
					state = 0;
					pos = 0;
				}
				
				public int Position
				{
					get
					{
						return pos;
					}
				}
				
				public object Current
				{
					get
					{
						return current;
					}
				}
				#endregion
				
				#region Enumeration
				
				public bool MoveNext()
				{
					while (state != 0)
					{
						switch (state)
						{
						// "Sequence-Next-State"
						case 1:
							// "Value-Of: eval"
							state = 0; // "Uninitialized state"
							// "Value-Of: eval" - select="current()/text()"
							current = Altova.CoreTypes.NodeToString(closure.var1_current);
							// After this single yield the state is 0, and the loop returns false
							// on the next call.
							pos++;
							return true;
						}
					}
					return false;
				}
				
				public void Dispose()
				{
				}
				#endregion
			}
		}
		
		public tbf1_()
		{
		}
	}
}
