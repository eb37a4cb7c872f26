/*
 * Wraps an Open XML drawing diagram element, reading its identifier and build step once at
 * construction into fields that the read-only properties return.
 */
using A = DocumentFormat.OpenXml.Drawing;


namespace Zalrovan.Mos.Mos2019.Core.PowerPoint2016Wrapper.Drawing
{
    public class Diagram : Wrapper<A.Diagram>
    {

        string _id;
        A.DiagramBuildStepValues _buildStep;

        public Diagram(PresentationDocument document, A.Diagram source) : base(document, source)
        {
            // Attributes missing from the source element leave _id null and _buildStep at its
            // type's default value.
            if (source.Id != null) _id = source.Id.Value;
            if (source.BuildStep != null) _buildStep = source.BuildStep.Value;
        }

        public string Id
        {
            get
            {
                return _id;
            }
        }

        public A.DiagramBuildStepValues BuildStep
        {
            get
            {
                return _buildStep;
            }
        }
    }
}
