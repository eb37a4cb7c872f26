/*
 * Opens the .pptx named by the single argument, walks its slides in slide-list order and prints
 * each slide's comments, text runs, diagrams and motion paths through the Core's PowerPoint
 * wrappers. Each wrapper is built from the shared Core document plus one Open XML element, so all
 * reading happens inside the using block while the document is open. Returns 1 for a wrong
 * argument count and 0 after every slide is printed.
 */
using System;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using A = DocumentFormat.OpenXml.Drawing;
using P = DocumentFormat.OpenXml.Presentation;
using Core = Zalrovan.Mos.Mos2019.Core.PowerPoint2016Wrapper;

namespace PptxExample
{
    /// <summary>
    /// Opens a .pptx through the Core and prints what the PowerPoint wrappers read from each slide.
    /// Usage: mono PptxExample.exe file.pptx
    /// </summary>
    internal static class Program
    {
        private static int Main(string[] args)
        {
            // Exactly one path is accepted; zero or two arguments print the usage line to standard
            // error and exit with code 1.
            if (args.Length != 1)
            {
                Console.Error.WriteLine("usage: PptxExample.exe <file.pptx>");
                return 1;
            }

            // Disposing the Core document at the end of the block disposes the underlying package,
            // and every wrapper below reads from it, so all output must happen inside.
            using (var document = new Core.PresentationDocument(args[0]))
            {
                var presentationPart = document.Document.PresentationPart;
                // The slide id list fixes the order in which slides appear in the deck, so slides
                // are numbered in that order rather than by part order in the package.
                var slideIds = presentationPart.Presentation.SlideIdList.Elements<P.SlideId>();
                var number = 0;
                foreach (var slideId in slideIds)
                {
                    // Each slide id points by relationship id to its part; the cast expects that
                    // target to be a slide part.
                    var slidePart = (SlidePart)presentationPart.GetPartById(slideId.RelationshipId);
                    // Pre-increment makes the numbering 1-based, so the first slide prints as
                    // "Slide 1".
                    Console.WriteLine("Slide {0}", ++number);

                    // A slide with no comments part, or a part with no comment list, falls back to
                    // an empty sequence instead of null, so the loop prints nothing for it.
                    var comments = slidePart.SlideCommentsPart?.CommentList?.Elements<P.Comment>()
                        ?? Enumerable.Empty<P.Comment>();
                    foreach (var source in comments)
                    {
                        var comment = new Core.Presentation.Comment(document, source);
                        Console.WriteLine("  comment: author {0}, index {1}, text \"{2}\"",
                            comment.AuthorId, comment.Index, comment.Text?.Value);
                    }

                    // Descendants finds runs at any depth, so runs nested inside groups or tables
                    // are printed too, in document order.
                    foreach (var source in slidePart.Slide.Descendants<A.Run>())
                    {
                        var run = new Core.Drawing.Run(document, source);
                        Console.WriteLine("  run: \"{0}\"", run.Text.Value);
                    }

                    foreach (var source in slidePart.Slide.Descendants<A.Diagram>())
                    {
                        var diagram = new Core.Drawing.Diagram(document, source);
                        Console.WriteLine("  diagram: id {0}, build step {1}", diagram.Id, diagram.BuildStep);
                    }

                    foreach (var source in slidePart.Slide.Descendants<P.AnimateMotion>())
                    {
                        var motion = new Core.Presentation.AnimateMotion(document, source);
                        Console.WriteLine("  motion path: \"{0}\"", motion.Path);
                    }
                }
            }
            return 0;
        }
    }
}
