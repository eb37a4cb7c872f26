/*
 * Wraps an Open XML presentation comment and exposes its author id, index, text, position and
 * extension list. The text wrapper is built once in the constructor, while the position and
 * extension list wrappers are built on first read and then reused. Missing numeric attributes read
 * as 0.
 */
namespace Zalrovan.Mos.Mos2019.Core.PowerPoint2016Wrapper.Presentation
{
    public class Comment : Wrapper<DocumentFormat.OpenXml.Presentation.Comment>
    {
        #region private メンバ変数

        private readonly Text _text;
        private Position _position;
        private CommentExtensionList _commentExtensionList;

        #endregion

        #region コンストラクタ

        public Comment(PresentationDocument document, DocumentFormat.OpenXml.Presentation.Comment source)
            : base(document, source)
        {
            // Text stays null when the source comment has no text element, and it is never rebuilt
            // afterwards.
            if (source.Text != null) _text = new Text(document, source.Text);
        }

        #endregion

        public uint AuthorId
        {
            get
            {
                // A missing AuthorId attribute yields 0 rather than null.
                return Source.AuthorId == null ? 0 : Source.AuthorId.Value;
            }
        }

        public Text Text
        {
            get
            {
                return _text;
            }
        }

        public Position Position
        {
            get
            {
                if (Source.Position == null) return null;
                // A missing source position returns null without caching. Otherwise the first
                // wrapper built is returned on every later read.
                if (_position == null) _position = new Position(Document, Source.Position);
                return _position;
            }
        }

        public uint Index
        {
            get
            {
                return Source.Index == null ? 0 : Source.Index.Value;
            }
        }

        public CommentExtensionList CommentExtensionList
        {
            get
            {
                if (Source.CommentExtensionList == null) return null;
                // Same lazy caching as Position, so each read returns the same wrapper instance.
                if (_commentExtensionList == null) _commentExtensionList = new CommentExtensionList(Document, Source.CommentExtensionList);
                return _commentExtensionList;
            }
        }
    }
}
