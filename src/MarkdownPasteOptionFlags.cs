/*
 * Holds one named long option constant.
 */
namespace BRALATO
{
     public class MarkdownPasteOptionFlags
     {
          /// <summary>
          /// The value 0x1 sets only the lowest bit.
          /// </summary>
          public const long ConvertMathDelimiter=0x1L;
     }
}
