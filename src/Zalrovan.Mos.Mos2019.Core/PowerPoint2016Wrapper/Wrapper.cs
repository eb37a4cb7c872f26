using DocumentFormat.OpenXml;

namespace Zalrovan.Mos.Mos2019.Core.PowerPoint2016Wrapper
{
    /// <summary>
    /// Base of every wrapper: keeps the owning document and the wrapped Open XML element.
    /// </summary>
    public abstract class Wrapper<T> where T : OpenXmlElement
    {
        private readonly PresentationDocument _document;
        private readonly T _source;

        protected Wrapper(PresentationDocument document, T source)
        {
            // The source may be null (e.g. a run without properties); derived wrappers then read
            // their values as null/zero.
            _document = document;
            _source = source;
        }

        public PresentationDocument Document
        {
            get
            {
                return _document;
            }
        }

        public T Source
        {
            get
            {
                return _source;
            }
        }
    }
}
