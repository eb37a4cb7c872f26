/*
 * Wraps a presentation motion-animation element. The constructor copies its origin, path, path
 * edit mode and point types into fields once, so later edits to the source element are not
 * reflected; the common-behavior wrapper is built lazily instead.
 */
using P = DocumentFormat.OpenXml.Presentation;
namespace Zalrovan.Mos.Mos2019.Core.PowerPoint2016Wrapper.Presentation
{
	public class AnimateMotion : Wrapper<P.AnimateMotion>
	{
		private CommonBehavior _commonBehavior;
		private DocumentFormat.OpenXml.Presentation.AnimateMotionBehaviorOriginValues _origin;
		private string _path;
		private DocumentFormat.OpenXml.Presentation.AnimateMotionPathEditModeValues _pathEditMode;
		private string _pointTypes;
		public AnimateMotion(PresentationDocument document, P.AnimateMotion source) : base(document, source)
		{
			// A missing attribute leaves its field at the default, so Path and PointTypes return
			// null and the other two give their type's default value.
			if(source.Origin!=null)
				_origin= source.Origin.Value;
			if(source.Path!=null)
				_path= source.Path.Value;
			if(source.PathEditMode!=null)
				_pathEditMode= source.PathEditMode.Value;
			if(source.PointTypes!=null)
				_pointTypes= source.PointTypes.Value;
		}
		public CommonBehavior CommonBehavior
		{
			get
			{
				// The source is checked on every call; a wrapper, once built, is cached.
				if(Source.CommonBehavior == null)
				return null;
				else if(_commonBehavior ==null)
				_commonBehavior = new CommonBehavior(Document, Source.CommonBehavior);
				return _commonBehavior;
			}
		}
		public P.AnimateMotionBehaviorOriginValues Origin
		{
			get
			{
				return _origin;
			}
		}
		public string Path
		{
			get
			{
				return _path;
			}
		}
		public P.AnimateMotionPathEditModeValues PathEditMode
		{
			get
			{
				return _pathEditMode;
			}
		}
		public string PointTypes
		{
			get
			{
				return _pointTypes;
			}
		}
	}
}
