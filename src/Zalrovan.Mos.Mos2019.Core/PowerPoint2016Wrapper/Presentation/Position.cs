using P = DocumentFormat.OpenXml.Presentation;

namespace Zalrovan.Mos.Mos2019.Core.PowerPoint2016Wrapper.Presentation
{
    /// <summary>
    /// Wraps the position of a comment on its slide (p:pos).
    /// </summary>
    public class Position : Wrapper<P.Position>
    {
        public Position(PresentationDocument document, P.Position source) : base(document, source)
        {
        }

        public long X
        {
            get
            {
                // An absent coordinate reads as zero.
                return Source.X == null ? 0 : Source.X.Value;
            }
        }

        public long Y
        {
            get
            {
                return Source.Y == null ? 0 : Source.Y.Value;
            }
        }
    }
}
