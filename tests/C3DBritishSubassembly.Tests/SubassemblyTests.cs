/*
 * Runs each British subassembly class through the host's run path and checks the corridor geometry
 * it leaves behind. Run captures the console text into printed and returns the active document's
 * CorridorState. The helpers flatten that state into strings of points with their codes and of
 * links by point index. The theories cover mirroring by Side, the limits on the face inputs, and
 * recording an unknown type as an error instead of drawing.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.Runtime;
using C3DBritishSubassembly;
using Xunit;

namespace C3DBritishSubassembly.Tests
{
    /// <summary>Each subassembly run as the host runs it: a fresh corridor, the inputs set after
    /// GetInputParameters, then Draw.</summary>
    public class SubassemblyTests
    {
        /// <summary>
        /// Console text of the latest Run. Read it only after the Run whose output the test checks.
        /// </summary>
        private string printed;

        /// <summary>
        /// Inputs follow the class name as Name=value arguments, and the run must return 0. The
        /// console is restored in finally, so a failing run does not leave later tests writing into
        /// this StringWriter.
        /// </summary>
        private CorridorState Run(string className, params string[] inputs)
        {
            string dll = typeof(BritishKerbs).Assembly.Location;
            TextWriter console = Console.Out;
            var output = new StringWriter();
            Console.SetOut(output);
            try
            {
                // args[2] is the full class name, passed on its own as the class to run.
                string[] args = new[] { "run", dll, "C3DBritishSubassembly." + className }.Concat(inputs).ToArray();
                Assert.Equal(0, Host.SubassemblyRun.Run(dll, args[2], args));
            }
            finally { Console.SetOut(console); }
            printed = output.ToString();
            // The state is read from the active document after the run, so it holds what this run
            // drew.
            return CivilApplication.ActiveDocument.CorridorState;
        }

        /// <summary>
        /// Adding 0.0 turns an exact negative zero into positive zero before rounding to six
        /// places. The invariant culture keeps a dot as the decimal point, so -0.0230001 gives
        /// "-0.023".
        /// </summary>
        private static string N(double v) => Math.Round(v + 0.0, 6).ToString(CultureInfo.InvariantCulture);

        /// <summary>
        /// Formats each point as x,y[codes], for example "0,0[KerbChannel]", with spaces between
        /// points.
        /// </summary>
        private static string Points(CorridorState cs)
            => string.Join(" ", cs.Points.Select(p => N(p.X) + "," + N(p.Y) + "[" + string.Join(",", p.Codes) + "]"));

        /// <summary>
        /// Formats each link as startIndex-endIndex[codes], for example "0-1[Top,Kerb]".
        /// </summary>
        private static string Links(CorridorState cs)
            => string.Join(" ", cs.Links.Select(l => l.StartPoint.Index + "-" + l.EndPoint.Index + "[" + string.Join(",", l.Codes) + "]"));

        /// <summary>
        /// A closed part must form exactly one shape with the expected code, its links must be all
        /// links in the order drawn, and no errors may be recorded.
        /// </summary>
        private static void AssertShape(CorridorState cs, string code)
        {
            Assert.Equal(code, Assert.Single(cs.Shapes).Code);
            Assert.Equal(cs.Links.ToArray(), cs.Shapes[0].Links);
            Assert.Empty(cs.Errors);
        }

        [Fact]
        public void Kerbs_DrawsTheKerbOnTheLeftWithItsFaceAboveTheChannel()
        {
            CorridorState cs = Run("BritishKerbs");
            // The default is the left side, so the kerb runs towards negative X from the channel
            // point at the origin. Its top sits at 0.125, the KerbFace value printed with the
            // inputs.
            Assert.Equal("0,0[KerbChannel] -0.023,0.125[TopofKerb] -0.15,0.125[BackofKerb] -0.15,-0.18[] 0,-0.18[]", Points(cs));
            // The links close the outline back to point 0, and only the bottom link 3-4 carries
            // Datum.
            Assert.Equal("0-1[Top,Kerb] 1-2[Top,Kerb] 2-3[] 3-4[Datum] 4-0[]", Links(cs));
            AssertShape(cs, "Kerb");
            Assert.Contains("Point 1: -0.023, 0.125 [TopofKerb]", printed);
            Assert.Contains("Link 3: 3 - 4 [Datum]", printed);
            Assert.Contains("Shape Kerb: links 0, 1, 2, 3, 4", printed);
            Assert.Contains("Input KerbFace = 0.125", printed);
        }

        [Fact]
        public void ChannelBlocks_DrawsTheBlockBelowTheChannelOnTheLeft()
        {
            CorridorState cs = Run("BritishChannelBlocks");
            Assert.Equal("0,0[FrontChannel] -0.15,0[BackChannel] -0.15,-0.15[] 0,-0.15[]", Points(cs));
            Assert.Equal("0-1[Top,Channel] 1-2[] 2-3[] 3-0[]", Links(cs));
            AssertShape(cs, "Channel");
        }

        [Fact]
        public void FlatTopEdgings_DrawsTheEdgingWithItsFaceOnTheLeft()
        {
            CorridorState cs = Run("BritishFlatTopEdgings");
            // The edging's top rises 0.006 above the channel point. Point 3 at y=0 lies on the
            // back face between the top and the base at -0.144.
            Assert.Equal("0,0[EdgeChannel] 0,0.006[TopofEdge] -0.05,0.006[BackofEdge] -0.05,0[] -0.05,-0.144[] 0,-0.144[]", Points(cs));
            Assert.Equal("0-1[Top,EdgeFace] 1-2[Top,EdgeFace] 2-3[Top,EdgeFace] 3-4[EdgeFace] 4-5[Datum] 5-0[]", Links(cs));
            AssertShape(cs, "FlatEdge");
        }

        [Theory]
        [InlineData("BritishKerbs")]
        [InlineData("BritishChannelBlocks")]
        [InlineData("BritishFlatTopEdgings")]
        public void LeftSideIsTheRightSideMirrored(string className)
        {
            CorridorState left = Run(className);
            // Side=0 selects the right side: its points must equal the left points with X negated,
            // and the link order and codes stay the same.
            CorridorState right = Run(className, "Side=0");
            Assert.Equal(left.Points.Select(p => N(-p.X) + "," + N(p.Y)), right.Points.Select(p => N(p.X) + "," + N(p.Y)));
            // Keeps the mirroring check from passing when every point lies at X=0.
            Assert.Contains(right.Points, p => p.X > 0);
            Assert.Equal(Links(left), Links(right));
        }

        [Theory]
        [InlineData(0.2, 0.2)]
        [InlineData(0.5, 0.105)]
        [InlineData(0.05, 0.105)]
        public void KerbFaceIsUsedOnlyWithinTheKerbsFaceHeightAndDepth(double face, double expected)
        {
            // A KerbFace of 0.2 is kept. Both 0.5 and 0.05 fall outside the kerb's range and
            // become 0.105, and that value is written back into the parameters and printed.
            CorridorState cs = Run("BritishKerbs", "KerbFace=" + face.ToString(CultureInfo.InvariantCulture));
            Assert.Equal(expected, cs.Points[1].Y, 9);
            Assert.Equal(expected, cs.ParamsDouble.Value("KerbFace"), 9);
            Assert.Contains("Input KerbFace = " + N(expected), printed);
        }

        [Theory]
        [InlineData(0.01, 0.01)]
        [InlineData(0, 0.006)]
        public void EdgingFaceIsUsedWhenPositive(double face, double expected)
        {
            // A positive EdgingFace is used as given; zero falls back to 0.006, the height seen in
            // the default edging run.
            CorridorState cs = Run("BritishFlatTopEdgings", "EdgingFace=" + face.ToString(CultureInfo.InvariantCulture));
            Assert.Equal(expected, cs.Points[1].Y, 9);
            Assert.Equal(expected, cs.ParamsDouble.Value("EdgingFace"), 9);
        }

        [Theory]
        [InlineData("BritishKerbs", "KerbType")]
        [InlineData("BritishChannelBlocks", "ChannelType")]
        [InlineData("BritishFlatTopEdgings", "EdgingType")]
        public void AnUnknownTypeIsRecordedAsAnError(string className, string input)
        {
            // 99 is no member of the type enum, so nothing is drawn. Exactly one GeneralError is
            // recorded, at Error level, with the full class name as its source.
            CorridorState cs = Run(className, input + "=99");
            Assert.Empty(cs.Points);
            RecordedError error = Assert.Single(cs.Errors);
            Assert.Equal(CorridorError.GeneralError, error.Error);
            Assert.Equal(CorridorErrorLevel.Error, error.Level);
            Assert.Contains("enum", error.Message);
            Assert.Equal("C3DBritishSubassembly." + className, error.Source);
        }
    }
}
