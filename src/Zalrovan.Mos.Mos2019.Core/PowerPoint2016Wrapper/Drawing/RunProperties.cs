using A = DocumentFormat.OpenXml.Drawing;

namespace Zalrovan.Mos.Mos2019.Core.PowerPoint2016Wrapper.Drawing
{
    /// <summary>
    /// Wraps the properties of a text run (a:rPr); the source is null when the run has none.
    /// </summary>
    public class RunProperties : Wrapper<A.RunProperties>
    {
        public RunProperties(PresentationDocument document, A.RunProperties source) : base(document, source)
        {
        }
    }
}
