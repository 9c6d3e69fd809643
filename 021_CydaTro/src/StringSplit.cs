// .NET Framework 4.8 has no string.Split(string), which CydaTro.cs calls (it was written against the newer .NET): this
// splits on the whole separator, as that method does.
namespace CydaTro;

internal static class StringSplit
{
    public static string[] Split(this string text, string separator) => text.Split(new[] { separator }, System.StringSplitOptions.None);
}
