using System;
using System.IO;
using System.Xml.Serialization;
using BelviRen.Enumerations;
using BelviRen.RpnCalc;
using Xunit;

public class RpnTests
{
    // A "\\RPN:" text lists the stack top first, as RpnStack.ToReferenceString writes it.
    static double Eval(string items, ToolFileUnitsEnum units = ToolFileUnitsEnum.foot)
    {
        RpnStack stack = new RpnStack();
        stack.FromReferenceString(@"\\RPN:" + items, -1, units);
        return RpnUtils.EvalRPN(stack, null, null);
    }

    [Theory]
    [InlineData("^||3||2", 8)]                 // YtoX: push 2, 3
    [InlineData("-||2||5", 3)]                 // Subtract: push 5, 2
    [InlineData("*||4||-||2||5", 12)]          // (5 - 2) * 4
    [InlineData("/||4||6", 1.5)]
    [InlineData("%||3||7", 1)]
    [InlineData("nthroot||3||-27", -3)]
    [InlineData("sin||30", 0.5)]               // degrees
    [InlineData("atan2||-1||1", 135)]          // y 1, x -1
    [InlineData("m||2||4||0||0", 0.5)]         // slope (0,0)->(4,2)
    [InlineData("dist||4||3||0||0", 5)]
    [InlineData("interp||2.5||2||10||0||0", 0.5)]
    [InlineData("ang3||1||0||0||0||0||1", 90)]
    [InlineData(">=||3||3", 1)]
    [InlineData("<||3||+||4||1", 0)]           // 1 + 4 < 3 is false: an operation takes its operands off the stack beneath it
    [InlineData("fp||-2.75", -0.75)]
    [InlineData("ip||-2.75", -2)]
    [InlineData("+||//a note||dup||1.5", 3)]   // a comment between operands takes no part
    public void EvaluatesStackTopFirst(string items, double expected)
    {
        Assert.Equal(expected, Eval(items), 9);
    }

    [Fact]
    public void ConstantsSwapAndDrop()
    {
        Assert.Equal(Math.PI / 2, Eval("pi/2"), 12);
        Assert.Equal(1, Eval("swap||2||1"), 12);     // the first result is the new top
        Assert.Equal(3, Eval("drop||100||3"), 12);
    }

    [Fact]
    public void UnitSuffixesAreReadInTheGivenUnits()
    {
        // A scalar keeps its text; with no subassembly it is read in feet: 6" is half a foot.
        Assert.Equal(1.5, Eval("+||6\"||1'"), 9);
    }

    [Fact]
    public void ErrorsStopTheCalculation()
    {
        Assert.Equal("Insufficient arguments in stack!", Assert.Throws<InvalidOperationException>(() => Eval("+||2")).Message);
        Assert.Equal("DivideByZero!", Assert.Throws<InvalidOperationException>(() => Eval("/||0||1")).Message);
        Assert.Equal("Calculation failed!", Assert.Throws<InvalidOperationException>(() => Eval("ln||-1")).Message);
    }

    [Fact]
    public void StackRoundTripsThroughTextAndXml()
    {
        RpnStack stack = new RpnStack();
        stack.FromReferenceString(@"\\RPN:*||>||1||2||+/-||e||//why", -1, ToolFileUnitsEnum.m);
        string text = stack.ToReferenceString();
        Assert.Equal(@"\\RPN:*||>||1||2||+/-||e||//why", text);

        XmlSerializer serializer = new XmlSerializer(typeof(RpnStack));
        StringWriter writer = new StringWriter();
        serializer.Serialize(writer, stack);
        RpnStack back = (RpnStack)serializer.Deserialize(new StringReader(writer.ToString()));

        Assert.Equal(text, back.ToReferenceString());
        Assert.Equal(-Math.E, RpnUtils.EvalRPN(back, null, null), 12);   // (2 > 1) * -e
    }
}
