/*
 * Two enums for equation parts: the kind of each component, and which arithmetic operator an
 * operator component stands for.
 */
namespace BelviRen.Equations
{
	public enum ComponentTypeEnum
	{
		Value,
		Operator,
		Function,
		PointRef,
		ParamRef,
		VarRef
	}
	
    public enum OperatorTypeEnum
    {
        /// <summary>
        /// The attribute gives each operator a display symbol that differs from its member name.
        /// </summary>
        [EnumDisplayValueOverride("+")] 
        Addition,
        [EnumDisplayValueOverride("-")] 
        Subtraction,
        [EnumDisplayValueOverride("*")] 
        Multiplication,
        [EnumDisplayValueOverride("/")] 
        Division,
        [EnumDisplayValueOverride("%")] 
        Modulus,
        [EnumDisplayValueOverride("^")] 
        Exponent
    }
}
