using BelviRen;
using BelviRen.Enumerations;
using BelviRen.GsaGeometry;
using BelviRen.Parameters;
using BelviRen.Parameters.Modifiers;
using BelviRen.Parameters.Runtime;
using Xunit;

public class ParameterExpressionTests
{
    [Theory]
    [InlineData("250mm", ToolFileUnitsEnum.Metric, "0.25")]
    [InlineData("10cm", ToolFileUnitsEnum.Metric, "0.1")]
    [InlineData("6\"", ToolFileUnitsEnum.English, "0.5")]
    [InlineData("2m", ToolFileUnitsEnum.English, "6.56")]
    [InlineData("1:20", ToolFileUnitsEnum.m, "0.05")]
    [InlineData("20:1", ToolFileUnitsEnum.m, "0.05")]      // the smaller is divided by the larger
    [InlineData("5%", ToolFileUnitsEnum.m, "0.05")]
    [InlineData("3/4", ToolFileUnitsEnum.m, "0.75")]
    [InlineData("JUNCTION/GENERATION", ToolFileUnitsEnum.m, "JUNCTION/GENERATION")]
    public void LiteralsAreReadWithTheirUnits(string text, ToolFileUnitsEnum units, string expected)
    {
        Assert.Equal(expected, GsaGeometryHelper.EvalLiteralValue(text, units));
    }

    [Fact]
    public void TokensModifiersAndPointReferencesResolve()
    {
        Host host = new Host { Side = -1 };
        host.AddPoint(3, 2.0, 10.0);
        host.AddPoint(4, 6.0, 12.0);
        string Eval(string text) => GsaGeometryHelper.GetParamValueGseLayout(text, host.Subassembly,
            id => host.Points[id], SaMode.Runtime, host.Side);

        Assert.Equal("-125", Eval(@"\\MOD[INT()]-125.36"));
        Assert.Equal("9", Eval(@"\\MOD[X^2]3"));
        Assert.Equal("0.25", Eval(@"\\MOD[1/X]\\RPN:4"));
        Assert.Equal("-0.25", Eval(@"\\MOD[-1/X]\\RPN:4"));
        Assert.Equal("12", Eval(@"\\RPN:*||4||3"));
        Assert.Equal("-2", Eval(@"\\PT(3).OFFSET"));            // offsets are mirrored by side
        Assert.Equal("10", Eval(@"\\PT(3).ELEVATION"));
        Assert.Equal("0.5", Eval(@"\\SLOPE(3,4)"));
        Assert.Equal(@"\\XPWidth", Eval(@"@\\XPWidth"));         // "@" keeps the text as written
        Assert.Equal("_NULL", Eval(@"\\NULLCODE"));
    }

    class VariableReference : ParamVarReferenceBase
    {
        protected override bool IsInternal() => true;
        public override void ParseKey() { }
        protected override void OnDispose() { }
    }

    [Fact]
    public void VariableReferenceAppliesItsModifiers()
    {
        Subassembly sa = new Subassembly();
        sa.InternalParameters.AddParameter(new InputParameter { Name = "Width", RuntimeValue = "4" });
        VariableReference reference = new VariableReference { ParamName = "Width", modifiers = new ModifierBase[] { new Reciprocal() } };
        reference.SetParentSubassembly(sa);
        Assert.Equal("0.25", reference.GetValue().ToString());
    }

    [Theory]
    [InlineData("JA", true)]              // case does not matter
    [InlineData("No", false)]
    public void YesNoTextIsParsedAgainstTheDefaultTrueWords(string text, bool expected)
    {
        Assert.Equal(expected, GsaGeometryHelper.ParseBool(text, GsaGeometryHelper.GetDefaultTrueValStrings()));
    }
}
