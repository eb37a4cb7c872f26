/*
 * Tests the Core's PowerPoint wrappers against a one-slide deck built with the Open XML SDK in a
 * temp file. The constructor writes and closes the package, reopens it through the Core's
 * PresentationDocument, and keeps its single slide part. Each test wraps one element of that slide
 * and checks attribute reads and the defaults for absent attributes. It also checks that child
 * wrappers are cached while their source element exists and follow removal or addition on the
 * source. Dispose closes the document, then deletes the file.
 */
using System;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using Xunit;
using A = DocumentFormat.OpenXml.Drawing;
using P = DocumentFormat.OpenXml.Presentation;
using Ppt = Zalrovan.Mos.Mos2019.Core.PowerPoint2016Wrapper;

namespace Zalrovan.Mos.Mos2019.Core.Tests
{
    /// <summary>
    /// Builds a one-slide presentation, opens it through the Core and checks the PowerPoint wrappers.
    /// </summary>
    public class PowerPointWrapperTests : IDisposable
    {
        /// <summary>
        /// xUnit creates a new instance for each test, so each test gets its own GUID-named file.
        /// </summary>
        private readonly string _path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".pptx");
        private readonly Ppt.PresentationDocument _document;
        private readonly SlidePart _slide;

        public PowerPointWrapperTests()
        {
            // The using block must end before the Core opens the path, so the package is fully
            // written and closed first.
            using (var package = DocumentFormat.OpenXml.Packaging.PresentationDocument.Create(_path, DocumentFormat.OpenXml.PresentationDocumentType.Presentation))
            {
                var presentationPart = package.AddPresentationPart();
                // The id rId1 must match the RelationshipId given to the SlideId below.
                var slidePart = presentationPart.AddNewPart<SlidePart>("rId1");
                // A motion path on a diagram element (p:graphicEl/a:dgm), and one without a common behavior.
                var diagram = new A.Diagram { Id = "{D1}", BuildStep = A.DiagramBuildStepValues.Background };
                var target = new P.TargetElement(new P.ShapeTarget(new P.GraphicElement(diagram)) { ShapeId = "4" });
                // The first motion has a common behavior with a target and the second has only a
                // path, so Motion(1) is the bare case.
                var motions = new P.ChildTimeNodeList(
                    new P.AnimateMotion(new P.CommonBehavior(new P.CommonTimeNode { Id = 2 }, target)) { Path = "M 0 0 L 0.5 0.5 E" },
                    new P.AnimateMotion { Path = "M 0 0 L 1 1 E" });
                var text = new P.TextBody(new A.BodyProperties(), new A.Paragraph(new A.Run(new A.Text("Run text"))));
                slidePart.Slide = new P.Slide(
                    new P.CommonSlideData(new P.ShapeTree(new P.Shape(text))),
                    new P.Timing(new P.TimeNodeList(new P.ParallelTimeNode(new P.CommonTimeNode(motions) { Id = 1 }))));
                // The first comment sets author, index and position; the second has only text, for
                // the default-value tests.
                slidePart.AddNewPart<SlideCommentsPart>().CommentList = new P.CommentList(
                    new P.Comment(new P.Position { X = 100, Y = 200 }, new P.Text("First")) { AuthorId = 3, Index = 2 },
                    new P.Comment(new P.Text("Second")));
                presentationPart.Presentation = new P.Presentation(new P.SlideIdList(new P.SlideId { Id = 256, RelationshipId = "rId1" }));
            }
            _document = new Ppt.PresentationDocument(_path);
            // Single also asserts that the built deck has exactly one slide part.
            _slide = _document.Document.PresentationPart.SlideParts.Single();
        }

        public void Dispose()
        {
            _document.Dispose();
            File.Delete(_path);
        }

        /// <summary>
        /// A new wrapper on each call, so a test that compares cached children must keep one
        /// instance.
        /// </summary>
        private Ppt.Presentation.Comment Comment(int index)
        {
            return new Ppt.Presentation.Comment(_document, _slide.SlideCommentsPart.CommentList.Elements<P.Comment>().ElementAt(index));
        }

        private Ppt.Presentation.AnimateMotion Motion(int index)
        {
            return new Ppt.Presentation.AnimateMotion(_document, _slide.Slide.Descendants<P.AnimateMotion>().ElementAt(index));
        }

        [Fact]
        public void Comment_ReadsAuthorIndexTextAndPosition()
        {
            var comment = Comment(0);
            Assert.Same(_document, comment.Document);
            // AuthorId and Index are unsigned, hence the 3u and 2u.
            Assert.Equal(3u, comment.AuthorId);
            Assert.Equal(2u, comment.Index);
            Assert.Equal("First", comment.Text.Value);
            Assert.Equal(100, comment.Position.X);
            Assert.Equal(200, comment.Position.Y);
            Assert.Null(comment.CommentExtensionList);
        }

        [Fact]
        public void Comment_AbsentValuesReadAsZeroAndPositionFollowsSource()
        {
            var comment = Comment(1);
            // The second comment has no authorId or idx attributes; the wrapper reads both as 0
            // instead of failing.
            Assert.Equal(0u, comment.AuthorId);
            Assert.Equal(0u, comment.Index);
            Assert.Equal("Second", comment.Text.Value);
            Assert.Null(comment.Position);

            // Adding a Position after wrapping shows that the wrapper reads its source on each
            // access; a Position with no attributes reads as 0, 0.
            comment.Source.Position = new P.Position();
            var position = comment.Position;
            Assert.NotNull(position);
            // A second read returns the same wrapper while the source element stays.
            Assert.Same(position, comment.Position);
            Assert.Equal(0, position.X);
            Assert.Equal(0, position.Y);

            // Once the element is removed, the cached wrapper is dropped and null comes back.
            comment.Source.Position.Remove();
            Assert.Null(comment.Position);
        }

        [Fact]
        public void Run_ReadsText()
        {
            var run = new Ppt.Drawing.Run(_document, _slide.Slide.Descendants<A.Run>().Single());
            Assert.Equal("Run text", run.Text.Value);
            // The run has no properties element, so RunProperties is a wrapper whose Source is
            // null, not a null wrapper.
            Assert.Null(run.RunProperties.Source);
        }

        [Fact]
        public void Diagram_ReadsIdAndBuildStep()
        {
            var diagram = new Ppt.Drawing.Diagram(_document, _slide.Slide.Descendants<A.Diagram>().Single());
            Assert.Equal("{D1}", diagram.Id);
            Assert.Equal(A.DiagramBuildStepValues.Background, diagram.BuildStep);

            // With no attributes set, Id reads as null and BuildStep as the enum's default value.
            var empty = new Ppt.Drawing.Diagram(_document, new A.Diagram());
            Assert.Null(empty.Id);
            Assert.Equal(default(A.DiagramBuildStepValues), empty.BuildStep);
        }

        [Fact]
        public void AnimateMotion_ReadsPathAndCommonBehaviorFollowsSource()
        {
            var motion = Motion(0);
            Assert.Equal("M 0 0 L 0.5 0.5 E", motion.Path);
            var behavior = motion.CommonBehavior;
            Assert.NotNull(behavior);
            Assert.Same(behavior, motion.CommonBehavior);
            // The wrapper's Source is the motion's own CommonBehavior element, not a copy.
            Assert.Same(motion.Source.CommonBehavior, behavior.Source);

            motion.Source.CommonBehavior.Remove();
            Assert.Null(motion.CommonBehavior);

            var bare = Motion(1);
            Assert.Equal("M 0 0 L 1 1 E", bare.Path);
            Assert.Null(bare.CommonBehavior);
        }
    }
}
