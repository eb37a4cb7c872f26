using A = DocumentFormat.OpenXml.Drawing;

namespace Zalrovan.Mos.Mos2019.Core.PowerPoint2016Wrapper.Drawing
{
    /// <summary>
    /// Wraps the text of a run (a:t).
    /// </summary>
    public class Text : Wrapper<A.Text>
    {
        public Text(PresentationDocument document, A.Text source) : base(document, source)
        {
        }

        public string Value
        {
            get
            {
                // Read from the source on each call; null when the run has no text element.
                return Source == null ? null : Source.Text;
            }
        }
    }
}
