using P = DocumentFormat.OpenXml.Presentation;

namespace Zalrovan.Mos.Mos2019.Core.PowerPoint2016Wrapper.Presentation
{
    /// <summary>
    /// Wraps the common behavior of an animation (p:cBhvr); its content is reached through Source.
    /// </summary>
    public class CommonBehavior : Wrapper<P.CommonBehavior>
    {
        public CommonBehavior(PresentationDocument document, P.CommonBehavior source) : base(document, source)
        {
        }
    }
}
