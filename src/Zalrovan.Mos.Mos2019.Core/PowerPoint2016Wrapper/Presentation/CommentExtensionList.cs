using P = DocumentFormat.OpenXml.Presentation;

namespace Zalrovan.Mos.Mos2019.Core.PowerPoint2016Wrapper.Presentation
{
    /// <summary>
    /// Wraps the extension list of a comment (p:extLst); its content is reached through Source.
    /// </summary>
    public class CommentExtensionList : Wrapper<P.CommentExtensionList>
    {
        public CommentExtensionList(PresentationDocument document, P.CommentExtensionList source) : base(document, source)
        {
        }
    }
}
