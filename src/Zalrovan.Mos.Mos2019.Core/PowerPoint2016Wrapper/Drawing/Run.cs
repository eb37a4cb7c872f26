/*
 * Wraps an OpenXML drawing run, building wrappers for its run properties and text once at
 * construction and exposing them through read-only properties.
 */
namespace Zalrovan.Mos.Mos2019.Core.PowerPoint2016Wrapper.Drawing
{
    public class Run : Wrapper<DocumentFormat.OpenXml.Drawing.Run> 
    {
        private readonly RunProperties _runProperties;

        private readonly Text _text;

        public Run(PresentationDocument document, DocumentFormat.OpenXml.Drawing.Run source) : base(document, source)
        {
            // The source's properties and text are read only here, so the getters return these
            // same wrapper instances rather than rereading the source.
            this._runProperties = new RunProperties(document, source.RunProperties);
            this._text = new Text(document, source.Text);
        }

        public RunProperties RunProperties
        {
            get { return this._runProperties; }
        }

        public Text Text
        {
            get { return this._text; }
        }
    }
}
