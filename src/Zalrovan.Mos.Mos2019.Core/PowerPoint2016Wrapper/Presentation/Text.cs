using P = DocumentFormat.OpenXml.Presentation;

namespace Zalrovan.Mos.Mos2019.Core.PowerPoint2016Wrapper.Presentation
{
    /// <summary>
    /// Wraps the text of a comment (p:text).
    /// </summary>
    public class Text : Wrapper<P.Text>
    {
        public Text(PresentationDocument document, P.Text source) : base(document, source)
        {
        }

        public string Value
        {
            get
            {
                // Read from the source on each call.
                return Source == null ? null : Source.Text;
            }
        }
    }
}
