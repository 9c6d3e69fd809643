/*
 * Parses single tokens into RPN operation objects and evaluates stacks of those operations to
 * numbers. ToOperationBase turns one typed token into an operation: scalar, reference, arithmetic,
 * function, constant, stack command, comparison or comment. CloneStack copies a stack so that
 * evaluation never consumes the caller's operations. The EvalRPN overloads all funnel into the
 * list-returning EvalRPN2. EvalRPN2 pops items from the top, lets each operation take its
 * arguments from the working stack, and pushes the operation's result back as a new Scalar. Each
 * Scalar reached this way is recorded as a result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using BelviRen;
using SybeTraAppUtils.CommonDialogs;
using SybeTraAppUtils.Conversion;
using BelviRen.GsaGeometry;
using Helper = BelviRen.GsaGeometry.GsaGeometryHelper;
using SybeTraAppUtils.IntelliassemblyUtilities;
using BelviRen.RpnCalc.Operations;
using Microsoft.Win32;

namespace BelviRen.RpnCalc
{
    public static class RpnUtils
    {
        /// <summary>
        /// Converts a string into an RpnOperation.
        /// This is the CORRECT WAY to create a new RpnOperation
        /// </summary>
        /// <param name="s">The string to be parsed</param>
        /// <param name="RefPtId">The Reference Point</param>
        /// <returns>An RpnOperation or Null if the String cannot be parsed</returns>
        public static RpnOperationBase ToOperationBase(this string s, int RefPtId, Enumerations.ToolFileUnitsEnum Units)
        {
            // Stays null when no branch matches, so an unrecognised token is reported to the
            // caller as null, not as an exception.
            RpnOperationBase res = null;
            double vTemp = double.NaN;

            // Matching uses a copy with all spaces removed and in lower case, so "SQRT", "Sq Rt"
            // and "sqrt" all select the same operation.
            string searchString = s.Replace(" ", string.Empty).ToLowerInvariant();
            string captilizedString = searchString.ToUpperInvariant();
            // The numeric test runs before any keyword, so any token the helper turns into a
            // parseable number becomes a Scalar. The Scalar keeps the original text s, not the
            // converted string.
            string convertedString = Helper.EvalLiteralValue(searchString, Units);
            if (ConversionUtils.TryParseDouble(convertedString, out vTemp))
            {
                // The branches are tested in order and the first match wins.
                res = new Scalar(RefPtId) { Value = s };
            }
            else if (captilizedString.StartsWith("REF:") || captilizedString.StartsWith("\\\\"))
            {
                // After the REF: prefix is cut from the original text, the remainder is trimmed. A
                // token starting with two backslashes keeps its whole text as the reference value.
                res = new Reference(RefPtId)
                {
                    Value = (captilizedString.StartsWith("REF:") ? s.Substring(4).Trim() : s)
                };
            }
            else if (searchString == "+") { res = new Add(RefPtId); }
            else if (searchString == "-") { res = new Subtract(RefPtId); }
            else if (searchString == "*") { res = new Multiply(RefPtId); }
            else if (searchString == "/") { res = new Divide(RefPtId); }
            else if (searchString == "%") { res = new Modulo(RefPtId); }
            else if (searchString == "+/-" || searchString == "+-") { res = new Opposite(RefPtId); }
            else if (searchString == "1/x") { res = new Reciprocal(RefPtId); }
            else if (searchString == "abs") { res = new AbsoluteValue(RefPtId); }
            else if (searchString == "^2" || searchString == "x^2" || searchString == "sq") { res = new Squared(RefPtId); }
            else if (searchString == "sqrt" || searchString == "^1/2" || searchString == "x^1/2") { res = new SquareRoot(RefPtId); }
            else if (searchString == "^" || searchString == "y^x" || searchString == "pow") { res = new YtoX(RefPtId); }
            else if (searchString == "nthroot") { res = new nthRoot(RefPtId); }
            else if (searchString == "log") { res = new Logarithm(RefPtId); }
            else if (searchString == "10^" || searchString == "10^x" || searchString == "log-1" || searchString == "log^-1" || searchString == "antilog") { res = new AntiLogarithm(RefPtId); }
            else if (searchString == "ln") { res = new NaturalLogarithm(RefPtId); }
            else if (searchString == "e^" || searchString == "e^x") { res = new Exp(RefPtId); }
            else if (searchString == "sin") { res = new Sine(RefPtId); }
            else if (searchString == "cos") { res = new Cosine(RefPtId); }
            else if (searchString == "tan") { res = new Tangent(RefPtId); }
            else if (searchString == "asin") { res = new ArcSine(RefPtId); }
            else if (searchString == "acos") { res = new ArcCosine(RefPtId); }
            else if (searchString == "atan") { res = new ArcTangent(RefPtId); }
            else if (searchString == "atan2") { res = new ArcTangent2(RefPtId); }
            else if (searchString == "sum" || searchString == "sumstack" || searchString == "sum stack") { res = new SumStack(RefPtId); }
            else if (searchString == "interp" || searchString == "interpolate") { res = new LinearInterpolation(RefPtId); }
            else if (searchString == "d" || searchString == "dist") { res = new DistanceBetweenPoints(RefPtId); }
            else if (searchString == "m" || searchString == "slope") { res = new SlopeFromPoints(RefPtId); }
            else if (searchString == "ang2" || searchString == "angle_2pts") { res = new AngleFromTwoPoints(RefPtId); }
            else if (searchString == "ang3" || searchString == "angle_3pts") { res = new AngleFromThreePoints(RefPtId); }
            else if (searchString == "ref" || searchString == "ref:") { res = new Reference(RefPtId); }
            else if (searchString == "side") { res = new CurrentSide(RefPtId); }
            else if (searchString == "sta") { res = new CurrentStation(RefPtId); }
            else if (searchString == "pi") { res = new Pi(RefPtId); }
            else if (searchString == "2pi" || searchString == "twopi") { res = new TwoPi(RefPtId); }
            else if (searchString == "pi/2" || searchString == "halfpi") { res = new HalfPi(RefPtId); }
            else if (searchString == "e") { res = new e(RefPtId); }
            else if (searchString == "dup") { res = new Duplicate(RefPtId); }
            else if (searchString == "drop") { res = new Drop(RefPtId); }
            else if (searchString == "swap" || searchString == "<>") { res = new Swap(RefPtId); }
            else if (searchString.StartsWith("writevar->")) { res = new WriteToVariable(RefPtId) { Value = s.Substring(10) }; }
            else if (searchString == "//") { res = new RpnComment(RefPtId); (res as RpnComment).Value = string.Empty; }
            else if (searchString.StartsWith("//")) { res = new RpnComment(RefPtId) { Value = s.Trim().Substring(2) }; }
            else if (searchString == "ip" || searchString == "integralpart") { res = new IntegralPart(RefPtId); }
            else if (searchString == "fp" || searchString == "fractionalpart") { res = new FractionalPart(RefPtId); }
            else if (searchString.StartsWith("writepar->")) { res = new WriteToParameter(RefPtId) { Value = s.Substring(10) }; }
            else if (searchString == "<") { res = new IsLessThan(RefPtId); }
            else if (searchString == "<=") { res = new IsLessThanOrEqualTo(RefPtId); }
            else if (searchString == ">") { res = new IsGreaterThan(RefPtId); }
            else if (searchString == ">=") { res = new IsGreaterThanOrEqualTo(RefPtId); }
            else if (searchString == "==") { res = new IsEqualTo(RefPtId); }
            else if (searchString == "!=" || searchString == "<>") { res = new IsNotEqualTo(RefPtId); }
            else if (searchString == "intersectps") { res = new IntersectPointSlopes(RefPtId); }
            else if (searchString == "random") { res = new Operations.Random(RefPtId); }

            // Returns null for unrecognised input; callers must check before use.
            return res;
        }

        /// <summary>
        /// Enumerating a Stack yields items top first. Reversing puts the bottom first, and the
        /// Stack constructor pushes in array order, so the original top ends on top again. For
        /// example, with A on top over B over C, Select gives [A,B,C], Reverse gives [C,B,A], and
        /// pushing those leaves A on top. Each item is cloned, so popping the copy leaves the
        /// caller's items unchanged. A null stack gives null.
        /// </summary>
        public static Stack<RpnOperationBase> CloneStack(Stack<RpnOperationBase> stack)
        {
            Stack<RpnOperationBase> res = stack == null ? null : new Stack<RpnOperationBase>(stack.Select(item => (RpnOperationBase)item.Clone()).Reverse().ToArray());
            return res;
        }

        /// <summary>
        /// Evaluates the passed RPN stack and returns its result
        /// </summary>
        /// <param name="rpnStack"></param>
        /// <returns></returns>
        public static double EvalRPN(RpnStack rpnStack, Subassembly ActiveSubassembly, Helper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // A null RpnStack is passed on as a null stack, which evaluates to no results.
            return EvalRPN(rpnStack == null ? null : rpnStack.GetStack(), ActiveSubassembly, SaRtUtils);
        }

        /// <summary>
        /// Evaluates the passed RPN stack and returns its result
        /// </summary>
        /// <param name="stack"></param>
        /// <returns></returns>
        public static double EvalRPN(Stack<RpnOperationBase> stack, Subassembly ActiveSubassembly, Helper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // Only the first result is used, which is the value of the first Scalar popped. An
            // empty result list gives NaN instead of throwing.
            IEnumerable<double> res = EvalRPN2(stack, ActiveSubassembly, SaRtUtils);
            if (res.Count() <= 0)
            {
                return double.NaN;
            }
            return res.First();
        }

        public static IEnumerable<double> EvalRPN2(RpnStack rpnStack, Subassembly ActiveSubassembly, Helper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // Same null handling as the single-result overload, but every value is kept.
            return EvalRPN2(rpnStack == null ? null : rpnStack.GetStack(), ActiveSubassembly, SaRtUtils);
        }

        /// <summary>
        /// Evaluates the passed RPN stack and returns its result
        /// </summary>
        /// <param name="stack"></param>
        /// <returns></returns>
        public static IEnumerable<double> EvalRPN2(Stack<RpnOperationBase> stack, Subassembly ActiveSubassembly, Helper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            // Evaluation works on a cloned stack, so the stack passed in can be evaluated again
            // with the same outcome.
            Stack<RpnOperationBase> work = CloneStack(stack);
            List<double> res = new List<double>();
            try
            {
                if (work != null && work.Count > 0)
                {
                    bool KeepCalcing = true;
                    do
                    {
                        // Items are taken from the top. A comment is skipped by popping the next
                        // item, and a comment on an otherwise empty stack ends the loop.
                        RpnOperationBase item = work.Pop();
                        if (item is RpnComment)
                        {
                            if (work.Count == 0)
                            {
                                KeepCalcing = false;
                            }
                            else
                            {
                                item = work.Pop();
                            }
                        }

                        if (KeepCalcing)
                        {
                            // A Scalar popped at this level is a finished value: whatever its Eval
                            // returns is appended to the results, and the loop continues while
                            // items remain.
                            if (item is Scalar)
                            {
                                res.Add(item.Eval(work, ActiveSubassembly, SaRtUtils));
                                KeepCalcing = (work.Count != 0);
                            }
                            else if (work.Where(item1 => !(item1 is RpnComment)).Count() >= item.NumArgs)
                            {
                                // The operation gets the working stack itself, after the argument
                                // count has been checked.
                                double val = item.Eval(work, ActiveSubassembly, SaRtUtils);
                                // Operations whose ResultExpected is false push nothing. NaN
                                // aborts with "Calculation failed!" and an infinite value aborts
                                // with "DivideByZero!".
                                if (item.ResultExpected)
                                {
                                    Exception ex = null;
                                    if (double.IsNaN(val))
                                    {
                                        ex = new InvalidOperationException("Calculation failed!");
                                    }
                                    else if (double.IsInfinity(val))
                                    {
                                        ex = new InvalidOperationException("DivideByZero!");
                                    }
                                    else
                                    {
                                        // The result goes back on top as a Scalar, so the next
                                        // pass pops it. For example, with an operation over two
                                        // values, the operation is popped, its result is pushed,
                                        // and that Scalar is then popped and added to the results.
                                        work.Push(new Scalar(val));
                                    }

                                    if (ex != null) { throw ex; }
                                }
                                KeepCalcing = (work.Count != 0);
                            }
                            else
                            {
                                throw new InvalidOperationException("Insufficient arguments in stack!");
                            }
                        }
                    } while (KeepCalcing);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            // Results appear in the order the Scalars were popped, so a stack holding several
            // independent values yields them from the top down.
            return res;
        }
    }
}
