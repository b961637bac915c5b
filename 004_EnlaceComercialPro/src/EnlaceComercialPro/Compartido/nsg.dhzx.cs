/*
 * Piece of nsg while nsg.3.cs is out of the build: dhzx copied from nsg.3.cs. Delete this file
 * when nsg.3.cs comes in.
 */
internal static partial class nsg
{
    internal static System.Runtime.CompilerServices.CallSiteBinder dhzx(Microsoft.CSharp.RuntimeBinder.CSharpBinderFlags a, System.Linq.Expressions.ExpressionType b, System.Type c, System.Collections.Generic.IEnumerable<Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo> d, int e)
        => e switch
        {
            1 => Microsoft.CSharp.RuntimeBinder.Binder.BinaryOperation(a, b, c, d),
            _ => Microsoft.CSharp.RuntimeBinder.Binder.UnaryOperation(a, b, c, d),
        };
}
