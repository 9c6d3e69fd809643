/*
 * Holds an RPN program as a stack of operations and converts it between three forms: the live
 * Stack<RpnOperationBase>, an array for XML serialization, and one reference string. StackElements
 * is the shared path. Its array lists the top of the stack first, and both its setter and
 * FromReferenceString rebuild the stack so the first element is on top again. The XmlElement list
 * on StackElements names the concrete operation types that XmlSerializer can handle in that array.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Serialization;

using BelviRen.RpnCalc.Operations;
using SybeTraAppUtils.Strings;
using BelviRen.Enumerations;

namespace BelviRen.RpnCalc {
  [Serializable()]
  public class RpnStack {
    /// <summary>
    /// Stays null until GetStack or the StackElements setter creates it, and ToString and
    /// ToReferenceString treat null as no stack.
    /// </summary>
    private Stack<RpnOperationBase> _stack;
    /// <summary>
    /// Creates the stack on the first call, so callers get a non-null stack they can push to
    /// directly; SetStack can later replace it with any instance, including null.
    /// </summary>
    public Stack<RpnOperationBase> GetStack() {
      if(_stack == null) {
        _stack = new Stack<RpnOperationBase>();
      }
      
      return _stack;
    }
    public void SetStack(Stack<RpnOperationBase> stack) {
      _stack = stack;
    }

    [XmlElement(typeof(AntiLogarithm))]
    [XmlElement(typeof(SquareRoot))]
    [XmlElement(typeof(Squared))]
    [XmlElement(typeof(SlopeFromPoints))]
    [XmlElement(typeof(Sine))]
    [XmlElement(typeof(Reference))]
    [XmlElement(typeof(AngleFromTwoPoints))]
    [XmlElement(typeof(Reciprocal))]
    [XmlElement(typeof(ArcSine))]
    [XmlElement(typeof(ArcTangent))]
    [XmlElement(typeof(ArcTangent2))]
    [XmlElement(typeof(Cosine))]
    [XmlElement(typeof(RpnComment))]
    [XmlElement(typeof(CurrentSide))]
    [XmlElement(typeof(CurrentStation))]
    [XmlElement(typeof(DistanceBetweenPoints))]
    [XmlElement(typeof(Divide))]
    [XmlElement(typeof(Drop))]
    [XmlElement(typeof(Duplicate))]
    [XmlElement(typeof(e))]
    [XmlElement(typeof(Exp))]
    [XmlElement(typeof(FractionalPart))]
    [XmlElement(typeof(HalfPi))]
    [XmlElement(typeof(IntegralPart))]
    [XmlElement(typeof(LinearInterpolation))]
    [XmlElement(typeof(Logarithm))]
    [XmlElement(typeof(Modulo))]
    [XmlElement(typeof(Multiply))]
    [XmlElement(typeof(NaturalLogarithm))]
    [XmlElement(typeof(nthRoot))]
    [XmlElement(typeof(Scalar))]
    [XmlElement(typeof(Opposite))]
    [XmlElement(typeof(Pi))]
    [XmlElement(typeof(RpnConditionalBase))]
    [XmlElement(typeof(ArcCosine))]
    [XmlElement(typeof(AngleFromThreePoints))]
    [XmlElement(typeof(Add))]
    [XmlElement(typeof(AbsoluteValue))]
    [XmlElement(typeof(Subtract))]
    [XmlElement(typeof(SumStack))]
    [XmlElement(typeof(Swap))]
    [XmlElement(typeof(Tangent))]
    [XmlElement(typeof(TwoPi))]
    [XmlElement(typeof(WriteToParameter))]
    [XmlElement(typeof(WriteToVariable))]
    [XmlElement(typeof(YtoX))]
    [XmlElement(typeof(VectorLength))]
    [XmlElement(typeof(IsEqualTo))]
    [XmlElement(typeof(IsLessThanOrEqualTo))]
    [XmlElement(typeof(Operations.Random))]
    [XmlElement(typeof(IsGreaterThanOrEqualTo))]
    [XmlElement(typeof(IsLessThan))]
    [XmlElement(typeof(IsGreaterThan))]
    [XmlElement(typeof(IsNotEqualTo))]
    [XmlElement(typeof(IntersectPointSlopes))]
    public RpnOperationBase[] StackElements {
      get {
        // Stack.ToArray returns items in pop order, so index 0 is the top: pushing A then B gives
        // [B, A]. With no stack yet, an empty array comes back and no stack is created.
        return _stack == null ? new RpnOperationBase[0] : _stack.ToArray();
      }
      set {
        // A null value is ignored and leaves the current stack as it was.
        if(value != null)
        {
          if(_stack != null){
            _stack.Clear();
            _stack = null;
          }
          // The Stack constructor pushes in enumeration order, so reversing first puts value[0] on
          // top; [B, A] becomes a stack that pops B then A, the same order the getter produced.
          _stack = new Stack<RpnOperationBase>(value.Reverse());
        }
      }
    }

    public override string ToString() {
      // Reports -1 when the stack was never created, which tells it apart from an empty stack.
      return string.Format("RPN Stack(Count = {0})", _stack == null ? "-1" : _stack.Count.ToString());
    }


    #region reference transmission
    /// <summary>
    /// Writes the \\RPN: prefix and then each operation's ToString from top to bottom, separated by
    /// "||"; an empty or missing stack yields only the prefix. FromReferenceString reads this
    /// format back.
    /// </summary>
    public string ToReferenceString() {
      string strOut = null;
      StringBuilder sb = new StringBuilder("\\\\RPN:");
      if(_stack != null) {
        for(int i = 0; i < _stack.Count; i++) {
          if(i > 0) { sb.Append("||"); }
          sb.Append(_stack.ElementAt(i).ToString());
        }
      }
      strOut = sb.ToString();
      sb.Length = 0;
      sb = null;
      return strOut;
    }

    public void FromReferenceString(string refStr, int RefPtId, ToolFileUnitsEnum Units) {
      // Input without the prefix is ignored, and the current stack is kept.
      if(refStr.StartsWith(@"\\RPN:")) {
        var wkstr = refStr.Substring(@"\\RPN:".Length);
        string[] sa = wkstr.SplitByRegex("||");
        // Pieces that RpnUtils.ToOperationBase turns into null are dropped, so the rebuilt stack
        // can hold fewer operations than there were pieces.
        var enumerable = from item in sa
                         let op = RpnUtils.ToOperationBase(item, RefPtId, Units)
                         where op != null
                         select op;
        // Assigning through StackElements puts the first piece on top, in the same order
        // ToReferenceString wrote.
        this.StackElements = enumerable.ToArray();
      }
    }


    #endregion
  } /* cls */
} /* ns */
