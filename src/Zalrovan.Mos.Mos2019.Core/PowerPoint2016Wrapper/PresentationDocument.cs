using System;

namespace Zalrovan.Mos.Mos2019.Core.PowerPoint2016Wrapper
{
    /// <summary>
    /// The Core's presentation: a .pptx opened read-only through the Open XML SDK.
    /// </summary>
    public class PresentationDocument : IDisposable
    {
        private readonly DocumentFormat.OpenXml.Packaging.PresentationDocument _document;

        public PresentationDocument(string path)
        {
            _document = DocumentFormat.OpenXml.Packaging.PresentationDocument.Open(path, false);
        }

        public static PresentationDocument Open(string path)
        {
            return new PresentationDocument(path);
        }

        /// <summary>
        /// The underlying Open XML document; valid until this object is disposed.
        /// </summary>
        public DocumentFormat.OpenXml.Packaging.PresentationDocument Document
        {
            get
            {
                return _document;
            }
        }

        public void Dispose()
        {
            _document.Dispose();
        }
    }
}
