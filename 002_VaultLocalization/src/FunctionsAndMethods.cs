/*
 * Turns a piece of text into a resource key. Text starting with a digit gets a "k" prefix, and a
 * fixed set of punctuation and symbol strings and line breaks is deleted. "&&" becomes "AND", and
 * a result equal to one of several reserved words gets a "k" prefix. Blank input, and input that
 * cleaning would empty, is returned unchanged, so non-blank text never becomes an empty key.
 */
using System.Linq;

public static class FunctionsAndMethods
{
    /// <summary>
    /// This function will remove all special character, spaces and special numbers from a text string.
    /// </summary>
    /// <param name="TextString"></param>
    /// <returns></returns>
    public static string RemoveSpecialCharsFromKey(string TextString)
    {
        // The copy is taken before the digit prefix is added, so the fallback at the end hands
        // back exactly what was passed in.
        string orgTextString = TextString;
        // Empty or whitespace-only text is returned as given. A null argument throws here because
        // Trim is called on it.
        if (TextString.Trim() == string.Empty)
            return TextString;

        // Only the first character is tested, so "3D View" becomes "k3D View" while "View 3D" gets
        // no prefix.
        switch (Microsoft.VisualBasic.Information.IsNumeric(TextString.Substring(0, 1)))
        {
            case true:
                TextString = "k" + TextString;
                break;
        }
        //Remove Control characters
        TextString = TextString.Replace("-", string.Empty);
        TextString = TextString.Replace("%", string.Empty);
        TextString = TextString.Replace("(", string.Empty);
        TextString = TextString.Replace(")", string.Empty);
        TextString = TextString.Replace("}", string.Empty);
        TextString = TextString.Replace("{", string.Empty);
        TextString = TextString.Replace("*", string.Empty);
        TextString = TextString.Replace("'", string.Empty);
        TextString = TextString.Replace(".", string.Empty);
        TextString = TextString.Replace("...", string.Empty);
        TextString = TextString.Replace(":", string.Empty);
        TextString = TextString.Replace("?", string.Empty);
        TextString = TextString.Replace("+/-", string.Empty);
        TextString = TextString.Replace("<<", string.Empty);
        TextString = TextString.Replace(">>", string.Empty);
        TextString = TextString.Replace("©", string.Empty);
        TextString = TextString.Replace("@", string.Empty);
        TextString = TextString.Replace("/", string.Empty);
        TextString = TextString.Replace("!", string.Empty);
        TextString = TextString.Replace(",", string.Empty);
        TextString = TextString.Replace(";", string.Empty);
        TextString = TextString.Replace("\"", string.Empty);
        TextString = TextString.Replace("±", string.Empty);
        // Only the doubled form is replaced, so "A && B" becomes "A AND B", but a single "&" stays
        // in the key.
        TextString = TextString.Replace("&&", "AND");
        TextString = TextString.Replace(System.Environment.NewLine, string.Empty);

        //Taking in to account Keywords so adding a prefix "k" to them
        switch (TextString.ToUpperInvariant())
        {
            // The whole cleaned string is compared without regard to case, so "return" becomes
            // "kreturn" while "Returns" keeps no prefix.
            case "FUNCTION":
                TextString = "k" + TextString;
                break;
            case "NEW":
                TextString = "k" + TextString;
                break;
            case "NEXT":
                TextString = "k" + TextString;
                break;
            case "OPERATOR":
                TextString = "k" + TextString;
                break;
            case "RETURN":
                TextString = "k" + TextString;
                break;
            case "SELECT":
                TextString = "k" + TextString;
                break;
            case "STRING":
                TextString = "k" + TextString;
                break;
        }

        // If the removals emptied the text, as with "()", the original input is returned instead
        // of an empty string.
        if (TextString.Trim() != string.Empty)
            return TextString;
        else
            return orgTextString;
    }
}
